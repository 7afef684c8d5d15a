/*
 * Two modal dialogs collect web authorization for a target: the one below shows the authorization
 * link for the user to open and ends when they press OK or Cancel. The caller fills Target,
 * AuthorizationEndpoint and the remember options through the public properties, shows the form,
 * then reads DialogResult and Remember. The public properties hold no state of their own and read
 * and write the controls directly. Clicking the link hands its text to the shell, and OK sets
 * DialogResult to OK, which closes a modal form.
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
  public class WebAuthDialog : Form
  {
    private IContainer components;
    [AccessedThroughProperty("ButtonCancel")]
    private Button _ButtonCancel;
    [AccessedThroughProperty("ButtonOK")]
    private Button _ButtonOK;
    [AccessedThroughProperty("Label1")]
    private Label _Label1;
    [AccessedThroughProperty("Label3")]
    private Label _Label3;
    [AccessedThroughProperty("Label4")]
    private Label _Label4;
    [AccessedThroughProperty("Label5")]
    private Label _Label5;
    [AccessedThroughProperty("LinkLabel1")]
    private LinkLabel _LinkLabel1;
    [AccessedThroughProperty("RememberCheckBox")]
    private CheckBox _RememberCheckBox;
    [AccessedThroughProperty("UriTextBox")]
    private TextBox _UriTextBox;

    public WebAuthDialog()
    {
      // Load is hooked before the controls are built, and it only sets the window icon.
      this.Load += new EventHandler(this.WebAuthDialog_Load);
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
      this.ButtonOK = new Button();
      this.ButtonCancel = new Button();
      this.LinkLabel1 = new LinkLabel();
      this.Label3 = new Label();
      this.Label4 = new Label();
      this.UriTextBox = new TextBox();
      this.Label1 = new Label();
      this.RememberCheckBox = new CheckBox();
      this.Label5 = new Label();
      base.SuspendLayout();
      this.ButtonOK.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
      this.ButtonOK.Location = new Point(0x80, 0x98);
      this.ButtonOK.Name = "ButtonOK";
      this.ButtonOK.Size = new Size(0x48, 0x18);
      this.ButtonOK.TabIndex = 7;
      this.ButtonOK.Text = "OK";
      this.ButtonOK.UseVisualStyleBackColor = true;
      this.ButtonCancel.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
      this.ButtonCancel.DialogResult = DialogResult.Cancel;
      this.ButtonCancel.Location = new Point(0xd0, 0x98);
      this.ButtonCancel.Name = "ButtonCancel";
      this.ButtonCancel.Size = new Size(0x48, 0x18);
      this.ButtonCancel.TabIndex = 8;
      this.ButtonCancel.Text = "Cancel";
      this.ButtonCancel.UseVisualStyleBackColor = true;
      this.LinkLabel1.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
      this.LinkLabel1.Location = new Point(40, 0x40);
      this.LinkLabel1.Name = "LinkLabel1";
      this.LinkLabel1.Size = new Size(0xef, 0x10);
      this.LinkLabel1.TabIndex = 3;
      this.LinkLabel1.TabStop = true;
      this.LinkLabel1.Text = "LinkLabel1";
      this.LinkLabel1.TextAlign = ContentAlignment.MiddleLeft;
      this.Label3.AutoSize = true;
      this.Label3.Location = new Point(8, 0x30);
      this.Label3.Name = "Label3";
      this.Label3.Size = new Size(0x7e, 12);
      this.Label3.TabIndex = 2;
      this.Label3.Text = "Step1: Open Link Below";
      this.Label4.AutoSize = true;
      this.Label4.Location = new Point(8, 0x58);
      this.Label4.Name = "Label4";
      this.Label4.Size = new Size(0xcb, 12);
      this.Label4.TabIndex = 4;
      this.Label4.Text = "Step2: Authorize CarotDAV on the site";
      this.UriTextBox.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
      this.UriTextBox.Location = new Point(8, 0x18);
      this.UriTextBox.Multiline = true;
      this.UriTextBox.Name = "UriTextBox";
      this.UriTextBox.ReadOnly = true;
      this.UriTextBox.Size = new Size(0x110, 0x13);
      this.UriTextBox.TabIndex = 1;
      this.UriTextBox.TabStop = false;
      this.Label1.AutoSize = true;
      this.Label1.Location = new Point(8, 8);
      this.Label1.Name = "Label1";
      this.Label1.Size = new Size(90, 12);
      this.Label1.TabIndex = 0;
      this.Label1.Text = "Authorization for";
      this.RememberCheckBox.AutoSize = true;
      this.RememberCheckBox.Location = new Point(8, 0x80);
      this.RememberCheckBox.MinimumSize = new Size(0xd6, 0x10);
      this.RememberCheckBox.Name = "RememberCheckBox";
      this.RememberCheckBox.Size = new Size(0xd6, 0x10);
      this.RememberCheckBox.TabIndex = 6;
      this.RememberCheckBox.Text = "Remember Authorization Info";
      this.RememberCheckBox.UseVisualStyleBackColor = true;
      this.Label5.AutoSize = true;
      this.Label5.Location = new Point(8, 0x68);
      this.Label5.Name = "Label5";
      this.Label5.Size = new Size(0x61, 12);
      this.Label5.TabIndex = 5;
      this.Label5.Text = "Step3: Click \"OK\"";
      this.AcceptButton = this.ButtonOK;
      this.AutoScaleDimensions = new SizeF(6f, 12f);
      this.AutoScaleMode = AutoScaleMode.Font;
      this.CancelButton = this.ButtonCancel;
      base.ClientSize = new Size(0x120, 0xb8);
      this.Controls.Add(this.RememberCheckBox);
      this.Controls.Add(this.UriTextBox);
      this.Controls.Add(this.Label1);
      this.Controls.Add(this.LinkLabel1);
      this.Controls.Add(this.ButtonCancel);
      this.Controls.Add(this.ButtonOK);
      this.Controls.Add(this.Label5);
      this.Controls.Add(this.Label4);
      this.Controls.Add(this.Label3);
      base.MinimumSize = new Size(0x130, 0xde);
      base.Name = "WebAuthDialog";
      this.Text = "Web Authorization";
      base.ResumeLayout(false);
      base.PerformLayout();
    }

    /// <summary>
    /// OK has no DialogResult of its own, so this handler is what closes the form with OK, whether
    /// clicked or triggered by Enter through AcceptButton.
    /// </summary>
    private void ButtonOK_Click(object sender, EventArgs e)
    {
      base.DialogResult = DialogResult.OK;
    }

    private void LinkLabel1_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
    {
      // The link's text is the whole input: whatever string AuthorizationEndpoint set is passed to
      // the shell to open with its default handler.
      Process.Start(this.LinkLabel1.Text);
    }

    private void WebAuthDialog_Load(object sender, EventArgs e)
    {
      this.Icon = My.Resources.Resources.security;
    }

    internal virtual Button ButtonCancel
    {
      get
      {
        return this._ButtonCancel;
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      set
      {
        this._ButtonCancel = value;
      }
    }

    internal virtual Button ButtonOK
    {
      get
      {
        return this._ButtonOK;
      }
      // Locks the form instance, so concurrent assignments cannot interleave the detach and attach
      // steps.
      [MethodImpl(MethodImplOptions.Synchronized)]
      set
      {
        // A fresh delegate still removes the earlier subscription because delegates to the same
        // method on the same target compare equal.
        EventHandler handler = new EventHandler(this.ButtonOK_Click);
        // On the first assignment the field is null, so there is nothing to detach; assigning null
        // detaches and attaches nothing.
        if (this._ButtonOK != null)
        {
          this._ButtonOK.Click -= handler;
        }
        this._ButtonOK = value;
        if (this._ButtonOK != null)
        {
          this._ButtonOK.Click += handler;
        }
      }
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

    internal virtual Label Label3
    {
      get
      {
        return this._Label3;
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      set
      {
        this._Label3 = value;
      }
    }

    internal virtual Label Label4
    {
      get
      {
        return this._Label4;
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      set
      {
        this._Label4 = value;
      }
    }

    internal virtual Label Label5
    {
      get
      {
        return this._Label5;
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      set
      {
        this._Label5 = value;
      }
    }

    internal virtual LinkLabel LinkLabel1
    {
      get
      {
        return this._LinkLabel1;
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      set
      {
        // Same rewiring as ButtonOK: the old link loses the handler, the new one gains it.
        LinkLabelLinkClickedEventHandler handler = new LinkLabelLinkClickedEventHandler(this.LinkLabel1_LinkClicked);
        if (this._LinkLabel1 != null)
        {
          this._LinkLabel1.LinkClicked -= handler;
        }
        this._LinkLabel1 = value;
        if (this._LinkLabel1 != null)
        {
          this._LinkLabel1.LinkClicked += handler;
        }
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

    /// <summary>
    /// Displayed text and opened address are one value, so what the user sees is exactly what a
    /// click opens.
    /// </summary>
    public string AuthorizationEndpoint
    {
      get
      {
        return this.LinkLabel1.Text;
      }
      set
      {
        this.LinkLabel1.Text = value;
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

    /// <summary>
    /// Hides the checkbox without changing its Checked state, so Remember still returns whatever
    /// was set.
    /// </summary>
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

    /// <summary>
    /// Shown in a read-only box that is skipped by Tab, so the user can copy the value but not edit
    /// it.
    /// </summary>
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
  }
}
