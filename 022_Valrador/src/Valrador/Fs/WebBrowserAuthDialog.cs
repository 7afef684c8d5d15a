/*
 * A dialog hosts a browser that opens the authorization page itself and reports each page it
 * reaches to the caller. On Load the browser goes to the public AuthorizationEndpoint field, so
 * that field must be set before the form is shown. Every completed navigation wraps the new URL in
 * NavigateEventArgs and raises Navigated; a subscriber decides when authorization is done by
 * setting Quit, and may pass back a string in Tag. The form then copies that Tag into its own Tag
 * and closes with OK; without it, only the window's close box ends the dialog.
 */
namespace Valrador.Fs
{
  using Microsoft.VisualBasic.CompilerServices;
  using System;
  using System.ComponentModel;
  using System.Diagnostics;
  using System.Drawing;
  using System.Runtime.CompilerServices;
  using System.Windows.Forms;

  [DesignerGenerated]
  public class WebBrowserAuthDialog : Form
  {
    private IContainer components;
    [AccessedThroughProperty("Label1")]
    private Label _Label1;
    [AccessedThroughProperty("RememberCheckBox")]
    private CheckBox _RememberCheckBox;
    [AccessedThroughProperty("Timer1")]
    private System.Windows.Forms.Timer _Timer1;
    [AccessedThroughProperty("UriTextBox")]
    private TextBox _UriTextBox;
    [AccessedThroughProperty("WebBrowser1")]
    private WebBrowser _WebBrowser1;
    /// <summary>
    /// Read only once, when Load navigates; changing it afterwards does not move the browser.
    /// </summary>
    public string AuthorizationEndpoint;
    private NavigatedEventHandler NavigatedEvent;

    /// <summary>
    /// Add and remove lock the form instance, so subscriptions from different threads cannot lose
    /// each other's combined delegates.
    /// </summary>
    public event NavigatedEventHandler Navigated
    {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add
      {
        this.NavigatedEvent = (NavigatedEventHandler) Delegate.Combine(this.NavigatedEvent, value);
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove
      {
        this.NavigatedEvent = (NavigatedEventHandler) Delegate.Remove(this.NavigatedEvent, value);
      }
    }

    public WebBrowserAuthDialog()
    {
      this.Load += new EventHandler(this.WebBrowserAuthDialog_Load);
      this.InitializeComponent();
    }

    [DebuggerNonUserCode]
    protected override void Dispose(bool disposing)
    {
      try
      {
        if (disposing && (this.components != null))
        {
          this.components.Dispose();
        }
      }
      finally
      {
        base.Dispose(disposing);
      }
    }

    [DebuggerStepThrough]
    private void InitializeComponent()
    {
      this.components = new Container();
      this.UriTextBox = new TextBox();
      this.Label1 = new Label();
      this.WebBrowser1 = new WebBrowser();
      this.RememberCheckBox = new CheckBox();
      this.Timer1 = new System.Windows.Forms.Timer(this.components);
      base.SuspendLayout();
      this.UriTextBox.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
      this.UriTextBox.Location = new Point(8, 0x18);
      this.UriTextBox.Multiline = true;
      this.UriTextBox.Name = "UriTextBox";
      this.UriTextBox.ReadOnly = true;
      this.UriTextBox.Size = new Size(0x220, 0x13);
      this.UriTextBox.TabIndex = 1;
      this.UriTextBox.TabStop = false;
      this.Label1.AutoSize = true;
      this.Label1.Location = new Point(8, 8);
      this.Label1.Name = "Label1";
      this.Label1.Size = new Size(90, 12);
      this.Label1.TabIndex = 0;
      this.Label1.Text = "Authorization for";
      this.WebBrowser1.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
      this.WebBrowser1.Location = new Point(8, 0x48);
      this.WebBrowser1.MinimumSize = new Size(20, 20);
      this.WebBrowser1.Name = "WebBrowser1";
      this.WebBrowser1.ScriptErrorsSuppressed = true;
      this.WebBrowser1.Size = new Size(0x220, 0x1c8);
      this.WebBrowser1.TabIndex = 3;
      this.RememberCheckBox.AutoSize = true;
      this.RememberCheckBox.Location = new Point(8, 0x30);
      this.RememberCheckBox.MinimumSize = new Size(0xd6, 0x10);
      this.RememberCheckBox.Name = "RememberCheckBox";
      this.RememberCheckBox.Size = new Size(0xd6, 0x10);
      this.RememberCheckBox.TabIndex = 2;
      this.RememberCheckBox.Text = "Remember Authorization Info";
      this.RememberCheckBox.UseVisualStyleBackColor = true;
      this.Timer1.Enabled = true;
      this.Timer1.Interval = 0x3e8;
      this.AutoScaleDimensions = new SizeF(6f, 12f);
      this.AutoScaleMode = AutoScaleMode.Font;
      base.ClientSize = new Size(560, 0x218);
      this.Controls.Add(this.RememberCheckBox);
      this.Controls.Add(this.WebBrowser1);
      this.Controls.Add(this.UriTextBox);
      this.Controls.Add(this.Label1);
      base.MinimumSize = new Size(0x240, 0x23e);
      base.Name = "WebBrowserAuthDialog";
      this.Text = "Web Authorization";
      base.ResumeLayout(false);
      base.PerformLayout();
    }

    private void WebBrowser1_Navigated(object sender, WebBrowserNavigatedEventArgs e)
    {
      // One args object is shared by all subscribers, so a later handler sees and can overwrite
      // the Quit and Tag set by an earlier one.
      NavigateEventArgs args = new NavigateEventArgs(e.Url);
      // Copying to a local first means a handler removed between the null check and the call
      // cannot leave a null delegate to invoke.
      NavigatedEventHandler navigatedEvent = this.NavigatedEvent;
      if (navigatedEvent != null)
      {
        navigatedEvent(this, args);
      }
      // Checked only after every subscriber has run; with no subscribers Quit stays false and
      // navigation simply continues.
      if (args.Quit)
      {
        // The result travels in the form's Tag, so the caller reads Tag after ShowDialog returns
        // OK.
        this.Tag = args.Tag;
        base.DialogResult = DialogResult.OK;
      }
    }

    private void WebBrowserAuthDialog_Load(object sender, EventArgs e)
    {
      this.Icon = My.Resources.Resources.security;
      // Navigation starts here, when the form loads, and not in the constructor.
      this.WebBrowser1.Navigate(this.AuthorizationEndpoint);
    }

    internal virtual Label Label1
    {
      get
      {
        return this._Label1;
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      set
      {
        this._Label1 = value;
      }
    }

    internal virtual CheckBox RememberCheckBox
    {
      get
      {
        return this._RememberCheckBox;
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      set
      {
        this._RememberCheckBox = value;
      }
    }

    internal virtual System.Windows.Forms.Timer Timer1
    {
      get
      {
        return this._Timer1;
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      set
      {
        this._Timer1 = value;
      }
    }

    internal virtual TextBox UriTextBox
    {
      get
      {
        return this._UriTextBox;
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      set
      {
        this._UriTextBox = value;
      }
    }

    internal virtual WebBrowser WebBrowser1
    {
      get
      {
        return this._WebBrowser1;
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      set
      {
        // Rewires WebBrowser1_Navigated onto whichever browser is assigned, as the button and link
        // setters do for their events.
        WebBrowserNavigatedEventHandler handler = new WebBrowserNavigatedEventHandler(this.WebBrowser1_Navigated);
        if (this._WebBrowser1 != null)
        {
          this._WebBrowser1.Navigated -= handler;
        }
        this._WebBrowser1 = value;
        if (this._WebBrowser1 != null)
        {
          this._WebBrowser1.Navigated += handler;
        }
      }
    }

    public bool Remember
    {
      get
      {
        return this.RememberCheckBox.Checked;
      }
      set
      {
        this.RememberCheckBox.Checked = value;
      }
    }

    public bool ShowRememberCheckBox
    {
      get
      {
        return this.RememberCheckBox.Visible;
      }
      set
      {
        this.RememberCheckBox.Visible = value;
      }
    }

    public string Target
    {
      get
      {
        return this.UriTextBox.Text;
      }
      set
      {
        this.UriTextBox.Text = value;
      }
    }

    /// <summary>
    /// Created per navigation with the reached URL; Quit defaults to false and Tag to null until a
    /// handler sets them.
    /// </summary>
    public class NavigateEventArgs : EventArgs
    {
      private bool pQuit;
      private string pTag;
      private Uri pUri;

      public NavigateEventArgs(Uri u)
      {
        this.pUri = u;
      }

      public bool Quit
      {
        get
        {
          return this.pQuit;
        }
        set
        {
          this.pQuit = value;
        }
      }

      public string Tag
      {
        get
        {
          return this.pTag;
        }
        set
        {
          this.pTag = value;
        }
      }

      /// <summary>
      /// Read-only, so handlers can inspect the reached address but not change it.
      /// </summary>
      public Uri Uri
      {
        get
        {
          return this.pUri;
        }
      }
    }

    public delegate void NavigatedEventHandler(object sender, NavigateEventArgs e);
  }
}
