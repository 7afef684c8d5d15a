<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CopyConnectionSettingForm
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.GeneralTabPage = New System.Windows.Forms.TabPage()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SettingNameTextBox = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.URITextBox = New System.Windows.Forms.TextBox()
        Me.DontSaveCheckBox = New System.Windows.Forms.CheckBox()
        Me.AuthStateLabel = New System.Windows.Forms.Label()
        Me.AuthButton = New System.Windows.Forms.Button()
        Me.ClearButton = New System.Windows.Forms.Button()
        Me.ProxyTabPage = New System.Windows.Forms.TabPage()
        Me.DefaultProxyRadio = New System.Windows.Forms.RadioButton()
        Me.SpecifyProxyRadio = New System.Windows.Forms.RadioButton()
        Me.NoProxyRadio = New System.Windows.Forms.RadioButton()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.ProxyURITextBox = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.ProxyBypassListTextBox = New System.Windows.Forms.TextBox()
        Me.ProxyBypassLocalCheckBox = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.ProxyUsernameTextBox = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.ProxyPasswordTextBox = New System.Windows.Forms.TextBox()
        Me.TimeoutTabPage = New System.Windows.Forms.TabPage()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.ConnectionTimeoutComboBox = New System.Windows.Forms.ComboBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.StreamTimeoutComboBox = New System.Windows.Forms.ComboBox()
        Me.SpecialTabPage = New System.Windows.Forms.TabPage()
        Me.EncryptionCheck = New System.Windows.Forms.CheckBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.EncryptKeyTextBox = New System.Windows.Forms.TextBox()
        Me.HideUnencFileCheckBox = New System.Windows.Forms.CheckBox()
        Me.HideUnencDirCheckBox = New System.Windows.Forms.CheckBox()
        Me.AutoSplitCheckBox = New System.Windows.Forms.CheckBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.SplitSizeComboBox = New System.Windows.Forms.ComboBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.ComboBoxEscapeString = New System.Windows.Forms.ComboBox()
        Me.TestButton = New System.Windows.Forms.Button()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.m_CancelButton = New System.Windows.Forms.Button()
        Me.TabControl1.SuspendLayout()
        Me.GeneralTabPage.SuspendLayout()
        Me.ProxyTabPage.SuspendLayout()
        Me.TimeoutTabPage.SuspendLayout()
        Me.SpecialTabPage.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.GeneralTabPage)
        Me.TabControl1.Controls.Add(Me.ProxyTabPage)
        Me.TabControl1.Controls.Add(Me.TimeoutTabPage)
        Me.TabControl1.Controls.Add(Me.SpecialTabPage)
        Me.TabControl1.Location = New System.Drawing.Point(8, 8)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(322, 259)
        Me.TabControl1.TabIndex = 0
        '
        'GeneralTabPage
        '
        Me.GeneralTabPage.Controls.Add(Me.Label1)
        Me.GeneralTabPage.Controls.Add(Me.SettingNameTextBox)
        Me.GeneralTabPage.Controls.Add(Me.Label2)
        Me.GeneralTabPage.Controls.Add(Me.URITextBox)
        Me.GeneralTabPage.Controls.Add(Me.DontSaveCheckBox)
        Me.GeneralTabPage.Controls.Add(Me.AuthStateLabel)
        Me.GeneralTabPage.Controls.Add(Me.AuthButton)
        Me.GeneralTabPage.Controls.Add(Me.ClearButton)
        Me.GeneralTabPage.Location = New System.Drawing.Point(4, 22)
        Me.GeneralTabPage.Name = "GeneralTabPage"
        Me.GeneralTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.GeneralTabPage.Size = New System.Drawing.Size(314, 233)
        Me.GeneralTabPage.TabIndex = 0
        Me.GeneralTabPage.Text = "General"
        Me.GeneralTabPage.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(4, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "Setting Name"
        Me.Label1.TabIndex = 0
        '
        'SettingNameTextBox
        '
        Me.SettingNameTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SettingNameTextBox.Location = New System.Drawing.Point(16, 26)
        Me.SettingNameTextBox.Name = "SettingNameTextBox"
        Me.SettingNameTextBox.Size = New System.Drawing.Size(280, 19)
        Me.SettingNameTextBox.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(4, 50)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "URI  copy:/[path/]"
        Me.Label2.TabIndex = 2
        '
        'URITextBox
        '
        Me.URITextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.URITextBox.Location = New System.Drawing.Point(16, 66)
        Me.URITextBox.Name = "URITextBox"
        Me.URITextBox.Size = New System.Drawing.Size(280, 19)
        Me.URITextBox.TabIndex = 3
        '
        'DontSaveCheckBox
        '
        Me.DontSaveCheckBox.AutoSize = True
        Me.DontSaveCheckBox.Location = New System.Drawing.Point(8, 96)
        Me.DontSaveCheckBox.Name = "DontSaveCheckBox"
        Me.DontSaveCheckBox.Text = "Don't save Authorization Information"
        Me.DontSaveCheckBox.UseVisualStyleBackColor = True
        Me.DontSaveCheckBox.TabIndex = 4
        '
        'AuthStateLabel
        '
        Me.AuthStateLabel.AutoSize = True
        Me.AuthStateLabel.Location = New System.Drawing.Point(16, 128)
        Me.AuthStateLabel.Name = "AuthStateLabel"
        Me.AuthStateLabel.Text = "Not authorized"
        Me.AuthStateLabel.TabIndex = 5
        '
        'AuthButton
        '
        Me.AuthButton.Location = New System.Drawing.Point(140, 122)
        Me.AuthButton.Name = "AuthButton"
        Me.AuthButton.Size = New System.Drawing.Size(76, 24)
        Me.AuthButton.Text = "Authorize"
        Me.AuthButton.UseVisualStyleBackColor = True
        Me.AuthButton.TabIndex = 6
        '
        'ClearButton
        '
        Me.ClearButton.Location = New System.Drawing.Point(224, 122)
        Me.ClearButton.Name = "ClearButton"
        Me.ClearButton.Size = New System.Drawing.Size(72, 24)
        Me.ClearButton.Text = "Clear"
        Me.ClearButton.UseVisualStyleBackColor = True
        Me.ClearButton.TabIndex = 7
        '
        'ProxyTabPage
        '
        Me.ProxyTabPage.Controls.Add(Me.DefaultProxyRadio)
        Me.ProxyTabPage.Controls.Add(Me.SpecifyProxyRadio)
        Me.ProxyTabPage.Controls.Add(Me.NoProxyRadio)
        Me.ProxyTabPage.Controls.Add(Me.Label3)
        Me.ProxyTabPage.Controls.Add(Me.ProxyURITextBox)
        Me.ProxyTabPage.Controls.Add(Me.Label4)
        Me.ProxyTabPage.Controls.Add(Me.ProxyBypassListTextBox)
        Me.ProxyTabPage.Controls.Add(Me.ProxyBypassLocalCheckBox)
        Me.ProxyTabPage.Controls.Add(Me.Label5)
        Me.ProxyTabPage.Controls.Add(Me.ProxyUsernameTextBox)
        Me.ProxyTabPage.Controls.Add(Me.Label6)
        Me.ProxyTabPage.Controls.Add(Me.ProxyPasswordTextBox)
        Me.ProxyTabPage.Location = New System.Drawing.Point(4, 22)
        Me.ProxyTabPage.Name = "ProxyTabPage"
        Me.ProxyTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.ProxyTabPage.Size = New System.Drawing.Size(314, 233)
        Me.ProxyTabPage.TabIndex = 1
        Me.ProxyTabPage.Text = "Proxy"
        Me.ProxyTabPage.UseVisualStyleBackColor = True
        '
        'DefaultProxyRadio
        '
        Me.DefaultProxyRadio.AutoSize = True
        Me.DefaultProxyRadio.Location = New System.Drawing.Point(8, 8)
        Me.DefaultProxyRadio.Name = "DefaultProxyRadio"
        Me.DefaultProxyRadio.Text = "Default Proxy"
        Me.DefaultProxyRadio.UseVisualStyleBackColor = True
        Me.DefaultProxyRadio.TabIndex = 0
        '
        'SpecifyProxyRadio
        '
        Me.SpecifyProxyRadio.AutoSize = True
        Me.SpecifyProxyRadio.Location = New System.Drawing.Point(8, 28)
        Me.SpecifyProxyRadio.Name = "SpecifyProxyRadio"
        Me.SpecifyProxyRadio.Text = "Specify Proxy"
        Me.SpecifyProxyRadio.UseVisualStyleBackColor = True
        Me.SpecifyProxyRadio.TabIndex = 1
        '
        'NoProxyRadio
        '
        Me.NoProxyRadio.AutoSize = True
        Me.NoProxyRadio.Location = New System.Drawing.Point(8, 48)
        Me.NoProxyRadio.Name = "NoProxyRadio"
        Me.NoProxyRadio.Text = "No Proxy"
        Me.NoProxyRadio.UseVisualStyleBackColor = True
        Me.NoProxyRadio.TabIndex = 2
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(24, 76)
        Me.Label3.Name = "Label3"
        Me.Label3.Text = "Proxy URL"
        Me.Label3.TabIndex = 3
        '
        'ProxyURITextBox
        '
        Me.ProxyURITextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProxyURITextBox.Location = New System.Drawing.Point(96, 72)
        Me.ProxyURITextBox.Name = "ProxyURITextBox"
        Me.ProxyURITextBox.Size = New System.Drawing.Size(200, 19)
        Me.ProxyURITextBox.TabIndex = 4
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(24, 100)
        Me.Label4.Name = "Label4"
        Me.Label4.Text = "Bypass list"
        Me.Label4.TabIndex = 5
        '
        'ProxyBypassListTextBox
        '
        Me.ProxyBypassListTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProxyBypassListTextBox.Location = New System.Drawing.Point(96, 96)
        Me.ProxyBypassListTextBox.Name = "ProxyBypassListTextBox"
        Me.ProxyBypassListTextBox.Size = New System.Drawing.Size(200, 19)
        Me.ProxyBypassListTextBox.TabIndex = 6
        '
        'ProxyBypassLocalCheckBox
        '
        Me.ProxyBypassLocalCheckBox.AutoSize = True
        Me.ProxyBypassLocalCheckBox.Location = New System.Drawing.Point(96, 120)
        Me.ProxyBypassLocalCheckBox.Name = "ProxyBypassLocalCheckBox"
        Me.ProxyBypassLocalCheckBox.Text = "Bypass local"
        Me.ProxyBypassLocalCheckBox.UseVisualStyleBackColor = True
        Me.ProxyBypassLocalCheckBox.TabIndex = 7
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(24, 148)
        Me.Label5.Name = "Label5"
        Me.Label5.Text = "Username"
        Me.Label5.TabIndex = 8
        '
        'ProxyUsernameTextBox
        '
        Me.ProxyUsernameTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProxyUsernameTextBox.Location = New System.Drawing.Point(96, 144)
        Me.ProxyUsernameTextBox.Name = "ProxyUsernameTextBox"
        Me.ProxyUsernameTextBox.Size = New System.Drawing.Size(200, 19)
        Me.ProxyUsernameTextBox.TabIndex = 9
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(24, 172)
        Me.Label6.Name = "Label6"
        Me.Label6.Text = "Password"
        Me.Label6.TabIndex = 10
        '
        'ProxyPasswordTextBox
        '
        Me.ProxyPasswordTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProxyPasswordTextBox.Location = New System.Drawing.Point(96, 168)
        Me.ProxyPasswordTextBox.Name = "ProxyPasswordTextBox"
        Me.ProxyPasswordTextBox.Size = New System.Drawing.Size(200, 19)
        Me.ProxyPasswordTextBox.UseSystemPasswordChar = True
        Me.ProxyPasswordTextBox.TabIndex = 11
        '
        'TimeoutTabPage
        '
        Me.TimeoutTabPage.Controls.Add(Me.Label7)
        Me.TimeoutTabPage.Controls.Add(Me.ConnectionTimeoutComboBox)
        Me.TimeoutTabPage.Controls.Add(Me.Label8)
        Me.TimeoutTabPage.Controls.Add(Me.StreamTimeoutComboBox)
        Me.TimeoutTabPage.Location = New System.Drawing.Point(4, 22)
        Me.TimeoutTabPage.Name = "TimeoutTabPage"
        Me.TimeoutTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.TimeoutTabPage.Size = New System.Drawing.Size(314, 233)
        Me.TimeoutTabPage.TabIndex = 2
        Me.TimeoutTabPage.Text = "Timeout"
        Me.TimeoutTabPage.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(8, 16)
        Me.Label7.Name = "Label7"
        Me.Label7.Text = "Connection Timeout [s]"
        Me.Label7.TabIndex = 0
        '
        'ConnectionTimeoutComboBox
        '
        Me.ConnectionTimeoutComboBox.FormattingEnabled = True
        Me.ConnectionTimeoutComboBox.Items.AddRange(New Object() {"1", "2", "5", "10", "20", "30", "60", "120", "300", "600", "1800"})
        Me.ConnectionTimeoutComboBox.Location = New System.Drawing.Point(176, 12)
        Me.ConnectionTimeoutComboBox.Name = "ConnectionTimeoutComboBox"
        Me.ConnectionTimeoutComboBox.Size = New System.Drawing.Size(80, 20)
        Me.ConnectionTimeoutComboBox.TabIndex = 1
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(8, 44)
        Me.Label8.Name = "Label8"
        Me.Label8.Text = "Stream Read Write Timeout [s]"
        Me.Label8.TabIndex = 2
        '
        'StreamTimeoutComboBox
        '
        Me.StreamTimeoutComboBox.FormattingEnabled = True
        Me.StreamTimeoutComboBox.Items.AddRange(New Object() {"1", "2", "5", "10", "20", "30", "60", "120", "300", "600", "1800"})
        Me.StreamTimeoutComboBox.Location = New System.Drawing.Point(176, 40)
        Me.StreamTimeoutComboBox.Name = "StreamTimeoutComboBox"
        Me.StreamTimeoutComboBox.Size = New System.Drawing.Size(80, 20)
        Me.StreamTimeoutComboBox.TabIndex = 3
        '
        'SpecialTabPage
        '
        Me.SpecialTabPage.Controls.Add(Me.EncryptionCheck)
        Me.SpecialTabPage.Controls.Add(Me.Label9)
        Me.SpecialTabPage.Controls.Add(Me.EncryptKeyTextBox)
        Me.SpecialTabPage.Controls.Add(Me.HideUnencFileCheckBox)
        Me.SpecialTabPage.Controls.Add(Me.HideUnencDirCheckBox)
        Me.SpecialTabPage.Controls.Add(Me.AutoSplitCheckBox)
        Me.SpecialTabPage.Controls.Add(Me.Label10)
        Me.SpecialTabPage.Controls.Add(Me.SplitSizeComboBox)
        Me.SpecialTabPage.Controls.Add(Me.Label11)
        Me.SpecialTabPage.Controls.Add(Me.Label12)
        Me.SpecialTabPage.Controls.Add(Me.ComboBoxEscapeString)
        Me.SpecialTabPage.Location = New System.Drawing.Point(4, 22)
        Me.SpecialTabPage.Name = "SpecialTabPage"
        Me.SpecialTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.SpecialTabPage.Size = New System.Drawing.Size(314, 233)
        Me.SpecialTabPage.TabIndex = 3
        Me.SpecialTabPage.Text = "Special"
        Me.SpecialTabPage.UseVisualStyleBackColor = True
        '
        'EncryptionCheck
        '
        Me.EncryptionCheck.AutoSize = True
        Me.EncryptionCheck.Location = New System.Drawing.Point(8, 16)
        Me.EncryptionCheck.Name = "EncryptionCheck"
        Me.EncryptionCheck.Text = "Encryption"
        Me.EncryptionCheck.UseVisualStyleBackColor = True
        Me.EncryptionCheck.TabIndex = 0
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(64, 40)
        Me.Label9.Name = "Label9"
        Me.Label9.Text = "Key"
        Me.Label9.TabIndex = 1
        '
        'EncryptKeyTextBox
        '
        Me.EncryptKeyTextBox.Location = New System.Drawing.Point(96, 40)
        Me.EncryptKeyTextBox.Name = "EncryptKeyTextBox"
        Me.EncryptKeyTextBox.Size = New System.Drawing.Size(120, 19)
        Me.EncryptKeyTextBox.UseSystemPasswordChar = True
        Me.EncryptKeyTextBox.TabIndex = 2
        '
        'HideUnencFileCheckBox
        '
        Me.HideUnencFileCheckBox.AutoSize = True
        Me.HideUnencFileCheckBox.Location = New System.Drawing.Point(96, 64)
        Me.HideUnencFileCheckBox.Name = "HideUnencFileCheckBox"
        Me.HideUnencFileCheckBox.Text = "Hide Unencrypted File"
        Me.HideUnencFileCheckBox.UseVisualStyleBackColor = True
        Me.HideUnencFileCheckBox.TabIndex = 3
        '
        'HideUnencDirCheckBox
        '
        Me.HideUnencDirCheckBox.AutoSize = True
        Me.HideUnencDirCheckBox.Location = New System.Drawing.Point(96, 80)
        Me.HideUnencDirCheckBox.Name = "HideUnencDirCheckBox"
        Me.HideUnencDirCheckBox.Text = "Hide Unencrypted Directory"
        Me.HideUnencDirCheckBox.UseVisualStyleBackColor = True
        Me.HideUnencDirCheckBox.TabIndex = 4
        '
        'AutoSplitCheckBox
        '
        Me.AutoSplitCheckBox.AutoSize = True
        Me.AutoSplitCheckBox.Location = New System.Drawing.Point(8, 112)
        Me.AutoSplitCheckBox.Name = "AutoSplitCheckBox"
        Me.AutoSplitCheckBox.Text = "Auto Split/Combine Files"
        Me.AutoSplitCheckBox.UseVisualStyleBackColor = True
        Me.AutoSplitCheckBox.TabIndex = 5
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(24, 136)
        Me.Label10.Name = "Label10"
        Me.Label10.Text = "greater than"
        Me.Label10.TabIndex = 6
        '
        'SplitSizeComboBox
        '
        Me.SplitSizeComboBox.FormattingEnabled = True
        Me.SplitSizeComboBox.Items.AddRange(New Object() {"1", "2", "5", "10", "20", "50", "100", "200", "500"})
        Me.SplitSizeComboBox.Location = New System.Drawing.Point(96, 136)
        Me.SplitSizeComboBox.Name = "SplitSizeComboBox"
        Me.SplitSizeComboBox.Size = New System.Drawing.Size(80, 20)
        Me.SplitSizeComboBox.TabIndex = 7
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(184, 136)
        Me.Label11.Name = "Label11"
        Me.Label11.Text = "MiB"
        Me.Label11.TabIndex = 8
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(16, 184)
        Me.Label12.Name = "Label12"
        Me.Label12.Text = "Escape String"
        Me.Label12.TabIndex = 9
        '
        'ComboBoxEscapeString
        '
        Me.ComboBoxEscapeString.FormattingEnabled = True
        Me.ComboBoxEscapeString.Items.AddRange(New Object() {"^_", ":D", ";)", "T-T", "orz", "ノシ", "（´・ω・）"})
        Me.ComboBoxEscapeString.Location = New System.Drawing.Point(96, 184)
        Me.ComboBoxEscapeString.Name = "ComboBoxEscapeString"
        Me.ComboBoxEscapeString.Size = New System.Drawing.Size(80, 20)
        Me.ComboBoxEscapeString.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxEscapeString.TabIndex = 10
        '
        'TestButton
        '
        Me.TestButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.TestButton.Location = New System.Drawing.Point(8, 273)
        Me.TestButton.Name = "TestButton"
        Me.TestButton.Size = New System.Drawing.Size(72, 24)
        Me.TestButton.Text = "Test"
        Me.TestButton.UseVisualStyleBackColor = True
        Me.TestButton.TabIndex = 1
        '
        'OKButton
        '
        Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKButton.Location = New System.Drawing.Point(177, 273)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(72, 24)
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        Me.OKButton.TabIndex = 2
        '
        'm_CancelButton
        '
        Me.m_CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.m_CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.m_CancelButton.Location = New System.Drawing.Point(257, 273)
        Me.m_CancelButton.Name = "m_CancelButton"
        Me.m_CancelButton.Size = New System.Drawing.Size(72, 24)
        Me.m_CancelButton.Text = "Cancel"
        Me.m_CancelButton.UseVisualStyleBackColor = True
        Me.m_CancelButton.TabIndex = 3
        '
        'CopyConnectionSettingForm
        '
        Me.AcceptButton = Me.OKButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.m_CancelButton
        Me.ClientSize = New System.Drawing.Size(337, 305)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.TestButton)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.m_CancelButton)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(353, 343)
        Me.Name = "CopyConnectionSettingForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Connection Setting"
        Me.TabControl1.ResumeLayout(False)
        Me.GeneralTabPage.ResumeLayout(False)
        Me.GeneralTabPage.PerformLayout()
        Me.ProxyTabPage.ResumeLayout(False)
        Me.ProxyTabPage.PerformLayout()
        Me.TimeoutTabPage.ResumeLayout(False)
        Me.TimeoutTabPage.PerformLayout()
        Me.SpecialTabPage.ResumeLayout(False)
        Me.SpecialTabPage.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents GeneralTabPage As System.Windows.Forms.TabPage
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents SettingNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents URITextBox As System.Windows.Forms.TextBox
    Friend WithEvents DontSaveCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents AuthStateLabel As System.Windows.Forms.Label
    Friend WithEvents AuthButton As System.Windows.Forms.Button
    Friend WithEvents ClearButton As System.Windows.Forms.Button
    Friend WithEvents ProxyTabPage As System.Windows.Forms.TabPage
    Friend WithEvents DefaultProxyRadio As System.Windows.Forms.RadioButton
    Friend WithEvents SpecifyProxyRadio As System.Windows.Forms.RadioButton
    Friend WithEvents NoProxyRadio As System.Windows.Forms.RadioButton
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents ProxyURITextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents ProxyBypassListTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ProxyBypassLocalCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents ProxyUsernameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents ProxyPasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents TimeoutTabPage As System.Windows.Forms.TabPage
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents ConnectionTimeoutComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents StreamTimeoutComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents SpecialTabPage As System.Windows.Forms.TabPage
    Friend WithEvents EncryptionCheck As System.Windows.Forms.CheckBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents EncryptKeyTextBox As System.Windows.Forms.TextBox
    Friend WithEvents HideUnencFileCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents HideUnencDirCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents AutoSplitCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents SplitSizeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents ComboBoxEscapeString As System.Windows.Forms.ComboBox
    Friend WithEvents TestButton As System.Windows.Forms.Button
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents m_CancelButton As System.Windows.Forms.Button
End Class
