<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConnectionSettingForm
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SettingNameTextBox = New System.Windows.Forms.TextBox
        Me.URITextBox = New System.Windows.Forms.TextBox
        Me.OKButton = New System.Windows.Forms.Button
        Me.m_CancelButton = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.UserNameTextBox = New System.Windows.Forms.TextBox
        Me.PasswordTextBox = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.DontSaveCheckBox = New System.Windows.Forms.CheckBox
        Me.TestButton = New System.Windows.Forms.Button
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.GeneralTabPage = New System.Windows.Forms.TabPage
        Me.UseDefaultCredentialCheckBox = New System.Windows.Forms.CheckBox
        Me.AuthTabPage = New System.Windows.Forms.TabPage
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.ClientCertificateListBox = New System.Windows.Forms.ListBox
        Me.SelectClientCertButton = New System.Windows.Forms.Button
        Me.GroupBoxTLS = New System.Windows.Forms.GroupBox
        Me.CheckBoxTLS12 = New System.Windows.Forms.CheckBox
        Me.CheckBoxTLS11 = New System.Windows.Forms.CheckBox
        Me.CheckBoxTLS10 = New System.Windows.Forms.CheckBox
        Me.CheckBoxSSL30 = New System.Windows.Forms.CheckBox
        Me.GroupBoxAuthMethods = New System.Windows.Forms.GroupBox
        Me.CheckBoxAuthPassport = New System.Windows.Forms.CheckBox
        Me.CheckBoxAuthWSSE = New System.Windows.Forms.CheckBox
        Me.CheckBoxAuthNegotiate = New System.Windows.Forms.CheckBox
        Me.CheckBoxAuthKerberos = New System.Windows.Forms.CheckBox
        Me.CheckBoxAuthNTLM = New System.Windows.Forms.CheckBox
        Me.CheckBoxAuthDigest = New System.Windows.Forms.CheckBox
        Me.CheckBoxAuthBasic = New System.Windows.Forms.CheckBox
        Me.PreAuthWSSECheckBox = New System.Windows.Forms.CheckBox
        Me.PreAuthBasicCheckBox = New System.Windows.Forms.CheckBox
        Me.EncodingTab = New System.Windows.Forms.TabPage
        Me.Label17 = New System.Windows.Forms.Label
        Me.Label16 = New System.Windows.Forms.Label
        Me.UploadFilenameNormalizationComboBox = New System.Windows.Forms.ComboBox
        Me.DownloadFilenameNormalizationComboBox = New System.Windows.Forms.ComboBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.CredentialEncodingComboBox = New System.Windows.Forms.ComboBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.ResponseEncodingComboBox = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.RequestEncodingComboBox = New System.Windows.Forms.ComboBox
        Me.AdvancedTabPage = New System.Windows.Forms.TabPage
        Me.DisableUploadResumeCheckBox = New System.Windows.Forms.CheckBox
        Me.RequestWithoutLastSlash = New System.Windows.Forms.CheckBox
        Me.RedirectionCollectionOnly = New System.Windows.Forms.CheckBox
        Me.NotVeryfyRange = New System.Windows.Forms.CheckBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.UploadCompressionComboBox = New System.Windows.Forms.ComboBox
        Me.FullUriDestCheckBox = New System.Windows.Forms.CheckBox
        Me.DontUpdatePropertyCheckBox = New System.Windows.Forms.CheckBox
        Me.NotExpect100CheckBox = New System.Windows.Forms.CheckBox
        Me.EmptyPUTCheckBox = New System.Windows.Forms.CheckBox
        Me.SendTranslateFCheckBox = New System.Windows.Forms.CheckBox
        Me.CheckBox2 = New System.Windows.Forms.CheckBox
        Me.CheckBox1 = New System.Windows.Forms.CheckBox
        Me.ProxyTabPage = New System.Windows.Forms.TabPage
        Me.ProxyUseDefaultCredential = New System.Windows.Forms.CheckBox
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label14 = New System.Windows.Forms.Label
        Me.Label13 = New System.Windows.Forms.Label
        Me.Label12 = New System.Windows.Forms.Label
        Me.ProxyPasswordTextBox = New System.Windows.Forms.TextBox
        Me.ProxyUsernameTextBox = New System.Windows.Forms.TextBox
        Me.ProxyBypassListTextBox = New System.Windows.Forms.TextBox
        Me.ProxyBypassLocalCheckBox = New System.Windows.Forms.CheckBox
        Me.ProxyURITextBox = New System.Windows.Forms.TextBox
        Me.NoProxyRadio = New System.Windows.Forms.RadioButton
        Me.SpecifyProxyRadio = New System.Windows.Forms.RadioButton
        Me.DefaultProxyRadio = New System.Windows.Forms.RadioButton
        Me.TimeoutTabPage = New System.Windows.Forms.TabPage
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.StreamTimeoutComboBox = New System.Windows.Forms.ComboBox
        Me.ConnectionTimeoutComboBox = New System.Windows.Forms.ComboBox
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.HideUnencDirCheckBox = New System.Windows.Forms.CheckBox
        Me.HideUnencFileCheckBox = New System.Windows.Forms.CheckBox
        Me.ComboBoxEscapeString = New System.Windows.Forms.ComboBox
        Me.Label19 = New System.Windows.Forms.Label
        Me.EncryptKeyTextBox = New System.Windows.Forms.TextBox
        Me.EncryptionCheck = New System.Windows.Forms.CheckBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label20 = New System.Windows.Forms.Label
        Me.Label18 = New System.Windows.Forms.Label
        Me.SplitSizeComboBox = New System.Windows.Forms.ComboBox
        Me.AutoSplitCheckBox = New System.Windows.Forms.CheckBox
        Me.CheckBoxDeflate = New System.Windows.Forms.CheckBox
        Me.Label21 = New System.Windows.Forms.Label
        Me.CheckBoxZip = New System.Windows.Forms.CheckBox
        Me.CheckBoxBrotli = New System.Windows.Forms.CheckBox
        Me.TabControl1.SuspendLayout()
        Me.GeneralTabPage.SuspendLayout()
        Me.AuthTabPage.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBoxTLS.SuspendLayout()
        Me.GroupBoxAuthMethods.SuspendLayout()
        Me.EncodingTab.SuspendLayout()
        Me.AdvancedTabPage.SuspendLayout()
        Me.ProxyTabPage.SuspendLayout()
        Me.TimeoutTabPage.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.SuspendLayout()
        '
        'SettingNameTextBox
        '
        Me.SettingNameTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SettingNameTextBox.Location = New System.Drawing.Point(16, 24)
        Me.SettingNameTextBox.Name = "SettingNameTextBox"
        Me.SettingNameTextBox.Size = New System.Drawing.Size(321, 19)
        Me.SettingNameTextBox.TabIndex = 1
        '
        'URITextBox
        '
        Me.URITextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.URITextBox.Location = New System.Drawing.Point(16, 64)
        Me.URITextBox.Name = "URITextBox"
        Me.URITextBox.Size = New System.Drawing.Size(321, 19)
        Me.URITextBox.TabIndex = 3
        '
        'OKButton
        '
        Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKButton.Location = New System.Drawing.Point(216, 360)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(72, 24)
        Me.OKButton.TabIndex = 2
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'm_CancelButton
        '
        Me.m_CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.m_CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.m_CancelButton.Location = New System.Drawing.Point(296, 360)
        Me.m_CancelButton.Name = "m_CancelButton"
        Me.m_CancelButton.Size = New System.Drawing.Size(72, 24)
        Me.m_CancelButton.TabIndex = 3
        Me.m_CancelButton.Text = "Cancel"
        Me.m_CancelButton.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(74, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Setting Name"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(8, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(224, 12)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "URI  (http|https)://hostname[:port]/[path/]"
        '
        'UserNameTextBox
        '
        Me.UserNameTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UserNameTextBox.Location = New System.Drawing.Point(16, 160)
        Me.UserNameTextBox.Name = "UserNameTextBox"
        Me.UserNameTextBox.Size = New System.Drawing.Size(321, 19)
        Me.UserNameTextBox.TabIndex = 7
        '
        'PasswordTextBox
        '
        Me.PasswordTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PasswordTextBox.Location = New System.Drawing.Point(16, 200)
        Me.PasswordTextBox.Name = "PasswordTextBox"
        Me.PasswordTextBox.Size = New System.Drawing.Size(321, 19)
        Me.PasswordTextBox.TabIndex = 9
        Me.PasswordTextBox.UseSystemPasswordChar = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(8, 144)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(163, 12)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Username  [domain\]username"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(8, 184)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(54, 12)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Password"
        '
        'DontSaveCheckBox
        '
        Me.DontSaveCheckBox.AutoSize = True
        Me.DontSaveCheckBox.Location = New System.Drawing.Point(8, 120)
        Me.DontSaveCheckBox.Name = "DontSaveCheckBox"
        Me.DontSaveCheckBox.Size = New System.Drawing.Size(208, 16)
        Me.DontSaveCheckBox.TabIndex = 5
        Me.DontSaveCheckBox.Text = "Don't save Username and Password"
        Me.DontSaveCheckBox.UseVisualStyleBackColor = True
        '
        'TestButton
        '
        Me.TestButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TestButton.Location = New System.Drawing.Point(136, 360)
        Me.TestButton.Name = "TestButton"
        Me.TestButton.Size = New System.Drawing.Size(72, 24)
        Me.TestButton.TabIndex = 1
        Me.TestButton.Text = "Test"
        Me.TestButton.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.GeneralTabPage)
        Me.TabControl1.Controls.Add(Me.AuthTabPage)
        Me.TabControl1.Controls.Add(Me.EncodingTab)
        Me.TabControl1.Controls.Add(Me.AdvancedTabPage)
        Me.TabControl1.Controls.Add(Me.ProxyTabPage)
        Me.TabControl1.Controls.Add(Me.TimeoutTabPage)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Location = New System.Drawing.Point(8, 8)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(362, 346)
        Me.TabControl1.TabIndex = 0
        '
        'GeneralTabPage
        '
        Me.GeneralTabPage.Controls.Add(Me.UseDefaultCredentialCheckBox)
        Me.GeneralTabPage.Controls.Add(Me.URITextBox)
        Me.GeneralTabPage.Controls.Add(Me.SettingNameTextBox)
        Me.GeneralTabPage.Controls.Add(Me.DontSaveCheckBox)
        Me.GeneralTabPage.Controls.Add(Me.Label1)
        Me.GeneralTabPage.Controls.Add(Me.Label5)
        Me.GeneralTabPage.Controls.Add(Me.Label2)
        Me.GeneralTabPage.Controls.Add(Me.Label4)
        Me.GeneralTabPage.Controls.Add(Me.PasswordTextBox)
        Me.GeneralTabPage.Controls.Add(Me.UserNameTextBox)
        Me.GeneralTabPage.Location = New System.Drawing.Point(4, 22)
        Me.GeneralTabPage.Name = "GeneralTabPage"
        Me.GeneralTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.GeneralTabPage.Size = New System.Drawing.Size(354, 320)
        Me.GeneralTabPage.TabIndex = 0
        Me.GeneralTabPage.Text = "General"
        Me.GeneralTabPage.UseVisualStyleBackColor = True
        '
        'UseDefaultCredentialCheckBox
        '
        Me.UseDefaultCredentialCheckBox.AutoSize = True
        Me.UseDefaultCredentialCheckBox.Location = New System.Drawing.Point(8, 96)
        Me.UseDefaultCredentialCheckBox.Name = "UseDefaultCredentialCheckBox"
        Me.UseDefaultCredentialCheckBox.Size = New System.Drawing.Size(201, 16)
        Me.UseDefaultCredentialCheckBox.TabIndex = 4
        Me.UseDefaultCredentialCheckBox.Text = "Integrated Windows Authentication"
        Me.UseDefaultCredentialCheckBox.UseVisualStyleBackColor = True
        '
        'AuthTabPage
        '
        Me.AuthTabPage.Controls.Add(Me.GroupBox1)
        Me.AuthTabPage.Controls.Add(Me.GroupBoxTLS)
        Me.AuthTabPage.Controls.Add(Me.GroupBoxAuthMethods)
        Me.AuthTabPage.Controls.Add(Me.PreAuthWSSECheckBox)
        Me.AuthTabPage.Controls.Add(Me.PreAuthBasicCheckBox)
        Me.AuthTabPage.Location = New System.Drawing.Point(4, 22)
        Me.AuthTabPage.Name = "AuthTabPage"
        Me.AuthTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.AuthTabPage.Size = New System.Drawing.Size(354, 320)
        Me.AuthTabPage.TabIndex = 1
        Me.AuthTabPage.Text = "Auth"
        Me.AuthTabPage.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.ClientCertificateListBox)
        Me.GroupBox1.Controls.Add(Me.SelectClientCertButton)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 184)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(336, 104)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Client Certificate"
        '
        'ClientCertificateListBox
        '
        Me.ClientCertificateListBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ClientCertificateListBox.FormattingEnabled = True
        Me.ClientCertificateListBox.HorizontalScrollbar = True
        Me.ClientCertificateListBox.ItemHeight = 12
        Me.ClientCertificateListBox.Location = New System.Drawing.Point(8, 24)
        Me.ClientCertificateListBox.Name = "ClientCertificateListBox"
        Me.ClientCertificateListBox.SelectionMode = System.Windows.Forms.SelectionMode.None
        Me.ClientCertificateListBox.Size = New System.Drawing.Size(320, 40)
        Me.ClientCertificateListBox.TabIndex = 0
        '
        'SelectClientCertButton
        '
        Me.SelectClientCertButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SelectClientCertButton.Location = New System.Drawing.Point(264, 72)
        Me.SelectClientCertButton.Name = "SelectClientCertButton"
        Me.SelectClientCertButton.Size = New System.Drawing.Size(64, 23)
        Me.SelectClientCertButton.TabIndex = 1
        Me.SelectClientCertButton.Text = "Select"
        Me.SelectClientCertButton.UseVisualStyleBackColor = True
        '
        'GroupBoxTLS
        '
        Me.GroupBoxTLS.Controls.Add(Me.CheckBoxTLS12)
        Me.GroupBoxTLS.Controls.Add(Me.CheckBoxTLS11)
        Me.GroupBoxTLS.Controls.Add(Me.CheckBoxTLS10)
        Me.GroupBoxTLS.Controls.Add(Me.CheckBoxSSL30)
        Me.GroupBoxTLS.Location = New System.Drawing.Point(208, 56)
        Me.GroupBoxTLS.Name = "GroupBoxTLS"
        Me.GroupBoxTLS.Size = New System.Drawing.Size(136, 120)
        Me.GroupBoxTLS.TabIndex = 3
        Me.GroupBoxTLS.TabStop = False
        Me.GroupBoxTLS.Text = "TLS/SSL"
        '
        'CheckBoxTLS12
        '
        Me.CheckBoxTLS12.AutoSize = True
        Me.CheckBoxTLS12.Location = New System.Drawing.Point(16, 96)
        Me.CheckBoxTLS12.Name = "CheckBoxTLS12"
        Me.CheckBoxTLS12.Size = New System.Drawing.Size(100, 16)
        Me.CheckBoxTLS12.TabIndex = 3
        Me.CheckBoxTLS12.Text = "Disable TLS1.2"
        Me.CheckBoxTLS12.UseVisualStyleBackColor = True
        '
        'CheckBoxTLS11
        '
        Me.CheckBoxTLS11.AutoSize = True
        Me.CheckBoxTLS11.Location = New System.Drawing.Point(16, 72)
        Me.CheckBoxTLS11.Name = "CheckBoxTLS11"
        Me.CheckBoxTLS11.Size = New System.Drawing.Size(100, 16)
        Me.CheckBoxTLS11.TabIndex = 2
        Me.CheckBoxTLS11.Text = "Disable TLS1.1"
        Me.CheckBoxTLS11.UseVisualStyleBackColor = True
        '
        'CheckBoxTLS10
        '
        Me.CheckBoxTLS10.AutoSize = True
        Me.CheckBoxTLS10.Location = New System.Drawing.Point(16, 48)
        Me.CheckBoxTLS10.Name = "CheckBoxTLS10"
        Me.CheckBoxTLS10.Size = New System.Drawing.Size(100, 16)
        Me.CheckBoxTLS10.TabIndex = 1
        Me.CheckBoxTLS10.Text = "Disable TLS1.0"
        Me.CheckBoxTLS10.UseVisualStyleBackColor = True
        '
        'CheckBoxSSL30
        '
        Me.CheckBoxSSL30.AutoSize = True
        Me.CheckBoxSSL30.Location = New System.Drawing.Point(16, 24)
        Me.CheckBoxSSL30.Name = "CheckBoxSSL30"
        Me.CheckBoxSSL30.Size = New System.Drawing.Size(100, 16)
        Me.CheckBoxSSL30.TabIndex = 0
        Me.CheckBoxSSL30.Text = "Disable SSL3.0"
        Me.CheckBoxSSL30.UseVisualStyleBackColor = True
        '
        'GroupBoxAuthMethods
        '
        Me.GroupBoxAuthMethods.Controls.Add(Me.CheckBoxAuthPassport)
        Me.GroupBoxAuthMethods.Controls.Add(Me.CheckBoxAuthWSSE)
        Me.GroupBoxAuthMethods.Controls.Add(Me.CheckBoxAuthNegotiate)
        Me.GroupBoxAuthMethods.Controls.Add(Me.CheckBoxAuthKerberos)
        Me.GroupBoxAuthMethods.Controls.Add(Me.CheckBoxAuthNTLM)
        Me.GroupBoxAuthMethods.Controls.Add(Me.CheckBoxAuthDigest)
        Me.GroupBoxAuthMethods.Controls.Add(Me.CheckBoxAuthBasic)
        Me.GroupBoxAuthMethods.Location = New System.Drawing.Point(8, 56)
        Me.GroupBoxAuthMethods.Name = "GroupBoxAuthMethods"
        Me.GroupBoxAuthMethods.Size = New System.Drawing.Size(192, 120)
        Me.GroupBoxAuthMethods.TabIndex = 2
        Me.GroupBoxAuthMethods.TabStop = False
        Me.GroupBoxAuthMethods.Text = "Authentication Methods"
        '
        'CheckBoxAuthPassport
        '
        Me.CheckBoxAuthPassport.AutoSize = True
        Me.CheckBoxAuthPassport.Location = New System.Drawing.Point(112, 72)
        Me.CheckBoxAuthPassport.Name = "CheckBoxAuthPassport"
        Me.CheckBoxAuthPassport.Size = New System.Drawing.Size(69, 16)
        Me.CheckBoxAuthPassport.TabIndex = 6
        Me.CheckBoxAuthPassport.Text = "Passport"
        Me.CheckBoxAuthPassport.UseVisualStyleBackColor = True
        '
        'CheckBoxAuthWSSE
        '
        Me.CheckBoxAuthWSSE.AutoSize = True
        Me.CheckBoxAuthWSSE.Location = New System.Drawing.Point(112, 48)
        Me.CheckBoxAuthWSSE.Name = "CheckBoxAuthWSSE"
        Me.CheckBoxAuthWSSE.Size = New System.Drawing.Size(54, 16)
        Me.CheckBoxAuthWSSE.TabIndex = 5
        Me.CheckBoxAuthWSSE.Text = "WSSE"
        Me.CheckBoxAuthWSSE.UseVisualStyleBackColor = True
        '
        'CheckBoxAuthNegotiate
        '
        Me.CheckBoxAuthNegotiate.AutoSize = True
        Me.CheckBoxAuthNegotiate.Location = New System.Drawing.Point(112, 24)
        Me.CheckBoxAuthNegotiate.Name = "CheckBoxAuthNegotiate"
        Me.CheckBoxAuthNegotiate.Size = New System.Drawing.Size(73, 16)
        Me.CheckBoxAuthNegotiate.TabIndex = 4
        Me.CheckBoxAuthNegotiate.Text = "Negotiate"
        Me.CheckBoxAuthNegotiate.UseVisualStyleBackColor = True
        '
        'CheckBoxAuthKerberos
        '
        Me.CheckBoxAuthKerberos.AutoSize = True
        Me.CheckBoxAuthKerberos.Location = New System.Drawing.Point(16, 96)
        Me.CheckBoxAuthKerberos.Name = "CheckBoxAuthKerberos"
        Me.CheckBoxAuthKerberos.Size = New System.Drawing.Size(69, 16)
        Me.CheckBoxAuthKerberos.TabIndex = 3
        Me.CheckBoxAuthKerberos.Text = "Kerberos"
        Me.CheckBoxAuthKerberos.UseVisualStyleBackColor = True
        '
        'CheckBoxAuthNTLM
        '
        Me.CheckBoxAuthNTLM.AutoSize = True
        Me.CheckBoxAuthNTLM.Location = New System.Drawing.Point(16, 72)
        Me.CheckBoxAuthNTLM.Name = "CheckBoxAuthNTLM"
        Me.CheckBoxAuthNTLM.Size = New System.Drawing.Size(54, 16)
        Me.CheckBoxAuthNTLM.TabIndex = 2
        Me.CheckBoxAuthNTLM.Text = "NTLM"
        Me.CheckBoxAuthNTLM.UseVisualStyleBackColor = True
        '
        'CheckBoxAuthDigest
        '
        Me.CheckBoxAuthDigest.AutoSize = True
        Me.CheckBoxAuthDigest.Location = New System.Drawing.Point(16, 48)
        Me.CheckBoxAuthDigest.Name = "CheckBoxAuthDigest"
        Me.CheckBoxAuthDigest.Size = New System.Drawing.Size(57, 16)
        Me.CheckBoxAuthDigest.TabIndex = 1
        Me.CheckBoxAuthDigest.Text = "Digest"
        Me.CheckBoxAuthDigest.UseVisualStyleBackColor = True
        '
        'CheckBoxAuthBasic
        '
        Me.CheckBoxAuthBasic.AutoSize = True
        Me.CheckBoxAuthBasic.Location = New System.Drawing.Point(16, 24)
        Me.CheckBoxAuthBasic.Name = "CheckBoxAuthBasic"
        Me.CheckBoxAuthBasic.Size = New System.Drawing.Size(53, 16)
        Me.CheckBoxAuthBasic.TabIndex = 0
        Me.CheckBoxAuthBasic.Text = "Basic"
        Me.CheckBoxAuthBasic.UseVisualStyleBackColor = True
        '
        'PreAuthWSSECheckBox
        '
        Me.PreAuthWSSECheckBox.AutoSize = True
        Me.PreAuthWSSECheckBox.Location = New System.Drawing.Point(8, 32)
        Me.PreAuthWSSECheckBox.Name = "PreAuthWSSECheckBox"
        Me.PreAuthWSSECheckBox.Size = New System.Drawing.Size(180, 16)
        Me.PreAuthWSSECheckBox.TabIndex = 1
        Me.PreAuthWSSECheckBox.Text = "Use WSSE PRE authentication"
        Me.PreAuthWSSECheckBox.UseVisualStyleBackColor = True
        '
        'PreAuthBasicCheckBox
        '
        Me.PreAuthBasicCheckBox.AutoSize = True
        Me.PreAuthBasicCheckBox.Location = New System.Drawing.Point(8, 8)
        Me.PreAuthBasicCheckBox.Name = "PreAuthBasicCheckBox"
        Me.PreAuthBasicCheckBox.Size = New System.Drawing.Size(179, 16)
        Me.PreAuthBasicCheckBox.TabIndex = 0
        Me.PreAuthBasicCheckBox.Text = "Use Basic PRE authentication"
        Me.PreAuthBasicCheckBox.UseVisualStyleBackColor = True
        '
        'EncodingTab
        '
        Me.EncodingTab.Controls.Add(Me.Label17)
        Me.EncodingTab.Controls.Add(Me.Label16)
        Me.EncodingTab.Controls.Add(Me.UploadFilenameNormalizationComboBox)
        Me.EncodingTab.Controls.Add(Me.DownloadFilenameNormalizationComboBox)
        Me.EncodingTab.Controls.Add(Me.Label7)
        Me.EncodingTab.Controls.Add(Me.CredentialEncodingComboBox)
        Me.EncodingTab.Controls.Add(Me.Label6)
        Me.EncodingTab.Controls.Add(Me.ResponseEncodingComboBox)
        Me.EncodingTab.Controls.Add(Me.Label3)
        Me.EncodingTab.Controls.Add(Me.RequestEncodingComboBox)
        Me.EncodingTab.Location = New System.Drawing.Point(4, 22)
        Me.EncodingTab.Name = "EncodingTab"
        Me.EncodingTab.Padding = New System.Windows.Forms.Padding(3)
        Me.EncodingTab.Size = New System.Drawing.Size(354, 320)
        Me.EncodingTab.TabIndex = 2
        Me.EncodingTab.Text = "Encoding"
        Me.EncodingTab.UseVisualStyleBackColor = True
        '
        'Label17
        '
        Me.Label17.Location = New System.Drawing.Point(8, 160)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(144, 32)
        Me.Label17.TabIndex = 9
        Me.Label17.Text = "Upload Filename Normalization"
        '
        'Label16
        '
        Me.Label16.Location = New System.Drawing.Point(8, 128)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(144, 32)
        Me.Label16.TabIndex = 8
        Me.Label16.Text = "Download Filename Normalization"
        '
        'UploadFilenameNormalizationComboBox
        '
        Me.UploadFilenameNormalizationComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.UploadFilenameNormalizationComboBox.FormattingEnabled = True
        Me.UploadFilenameNormalizationComboBox.Location = New System.Drawing.Point(160, 160)
        Me.UploadFilenameNormalizationComboBox.Name = "UploadFilenameNormalizationComboBox"
        Me.UploadFilenameNormalizationComboBox.Size = New System.Drawing.Size(136, 20)
        Me.UploadFilenameNormalizationComboBox.TabIndex = 7
        '
        'DownloadFilenameNormalizationComboBox
        '
        Me.DownloadFilenameNormalizationComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DownloadFilenameNormalizationComboBox.FormattingEnabled = True
        Me.DownloadFilenameNormalizationComboBox.Location = New System.Drawing.Point(160, 128)
        Me.DownloadFilenameNormalizationComboBox.Name = "DownloadFilenameNormalizationComboBox"
        Me.DownloadFilenameNormalizationComboBox.Size = New System.Drawing.Size(136, 20)
        Me.DownloadFilenameNormalizationComboBox.TabIndex = 6
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(8, 64)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(240, 32)
        Me.Label7.TabIndex = 4
        Me.Label7.Text = "Username and Password encoding" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " (for Basic/WSSE Preauthentication)"
        '
        'CredentialEncodingComboBox
        '
        Me.CredentialEncodingComboBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.CredentialEncodingComboBox.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.CredentialEncodingComboBox.FormattingEnabled = True
        Me.CredentialEncodingComboBox.Items.AddRange(New Object() {"EUC-jp", "Shift-JIS", "UTF-8"})
        Me.CredentialEncodingComboBox.Location = New System.Drawing.Point(160, 96)
        Me.CredentialEncodingComboBox.Name = "CredentialEncodingComboBox"
        Me.CredentialEncodingComboBox.Size = New System.Drawing.Size(136, 20)
        Me.CredentialEncodingComboBox.Sorted = True
        Me.CredentialEncodingComboBox.TabIndex = 5
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(8, 40)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(141, 12)
        Me.Label6.TabIndex = 2
        Me.Label6.Text = "URI encoding for response"
        '
        'ResponseEncodingComboBox
        '
        Me.ResponseEncodingComboBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.ResponseEncodingComboBox.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.ResponseEncodingComboBox.FormattingEnabled = True
        Me.ResponseEncodingComboBox.Items.AddRange(New Object() {"EUC-jp", "Shift-JIS", "UTF-8"})
        Me.ResponseEncodingComboBox.Location = New System.Drawing.Point(160, 40)
        Me.ResponseEncodingComboBox.Name = "ResponseEncodingComboBox"
        Me.ResponseEncodingComboBox.Size = New System.Drawing.Size(136, 20)
        Me.ResponseEncodingComboBox.Sorted = True
        Me.ResponseEncodingComboBox.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(8, 16)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(133, 12)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "URI encoding for request"
        '
        'RequestEncodingComboBox
        '
        Me.RequestEncodingComboBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.RequestEncodingComboBox.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.RequestEncodingComboBox.FormattingEnabled = True
        Me.RequestEncodingComboBox.Items.AddRange(New Object() {"EUC-jp", "Shift-JIS", "UTF-8"})
        Me.RequestEncodingComboBox.Location = New System.Drawing.Point(160, 16)
        Me.RequestEncodingComboBox.Name = "RequestEncodingComboBox"
        Me.RequestEncodingComboBox.Size = New System.Drawing.Size(136, 20)
        Me.RequestEncodingComboBox.Sorted = True
        Me.RequestEncodingComboBox.TabIndex = 1
        '
        'AdvancedTabPage
        '
        Me.AdvancedTabPage.Controls.Add(Me.CheckBoxBrotli)
        Me.AdvancedTabPage.Controls.Add(Me.CheckBoxZip)
        Me.AdvancedTabPage.Controls.Add(Me.CheckBoxDeflate)
        Me.AdvancedTabPage.Controls.Add(Me.DisableUploadResumeCheckBox)
        Me.AdvancedTabPage.Controls.Add(Me.RequestWithoutLastSlash)
        Me.AdvancedTabPage.Controls.Add(Me.RedirectionCollectionOnly)
        Me.AdvancedTabPage.Controls.Add(Me.NotVeryfyRange)
        Me.AdvancedTabPage.Controls.Add(Me.Label21)
        Me.AdvancedTabPage.Controls.Add(Me.Label8)
        Me.AdvancedTabPage.Controls.Add(Me.UploadCompressionComboBox)
        Me.AdvancedTabPage.Controls.Add(Me.FullUriDestCheckBox)
        Me.AdvancedTabPage.Controls.Add(Me.DontUpdatePropertyCheckBox)
        Me.AdvancedTabPage.Controls.Add(Me.NotExpect100CheckBox)
        Me.AdvancedTabPage.Controls.Add(Me.EmptyPUTCheckBox)
        Me.AdvancedTabPage.Controls.Add(Me.SendTranslateFCheckBox)
        Me.AdvancedTabPage.Controls.Add(Me.CheckBox2)
        Me.AdvancedTabPage.Controls.Add(Me.CheckBox1)
        Me.AdvancedTabPage.Location = New System.Drawing.Point(4, 22)
        Me.AdvancedTabPage.Name = "AdvancedTabPage"
        Me.AdvancedTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.AdvancedTabPage.Size = New System.Drawing.Size(354, 320)
        Me.AdvancedTabPage.TabIndex = 3
        Me.AdvancedTabPage.Text = "Advanced"
        Me.AdvancedTabPage.UseVisualStyleBackColor = True
        '
        'DisableUploadResumeCheckBox
        '
        Me.DisableUploadResumeCheckBox.AutoSize = True
        Me.DisableUploadResumeCheckBox.Location = New System.Drawing.Point(6, 198)
        Me.DisableUploadResumeCheckBox.Name = "DisableUploadResumeCheckBox"
        Me.DisableUploadResumeCheckBox.Size = New System.Drawing.Size(146, 16)
        Me.DisableUploadResumeCheckBox.TabIndex = 9
        Me.DisableUploadResumeCheckBox.Text = "Disable Upload Resume"
        Me.DisableUploadResumeCheckBox.UseVisualStyleBackColor = True
        '
        'RequestWithoutLastSlash
        '
        Me.RequestWithoutLastSlash.AutoSize = True
        Me.RequestWithoutLastSlash.Location = New System.Drawing.Point(6, 174)
        Me.RequestWithoutLastSlash.Name = "RequestWithoutLastSlash"
        Me.RequestWithoutLastSlash.Size = New System.Drawing.Size(219, 16)
        Me.RequestWithoutLastSlash.TabIndex = 7
        Me.RequestWithoutLastSlash.Text = "Request without last slash on MKCOL"
        Me.RequestWithoutLastSlash.UseVisualStyleBackColor = True
        '
        'RedirectionCollectionOnly
        '
        Me.RedirectionCollectionOnly.AutoSize = True
        Me.RedirectionCollectionOnly.Location = New System.Drawing.Point(6, 150)
        Me.RedirectionCollectionOnly.Name = "RedirectionCollectionOnly"
        Me.RedirectionCollectionOnly.Size = New System.Drawing.Size(211, 16)
        Me.RedirectionCollectionOnly.TabIndex = 6
        Me.RedirectionCollectionOnly.Text = "Follow redirection only for collection"
        Me.RedirectionCollectionOnly.UseVisualStyleBackColor = True
        '
        'NotVeryfyRange
        '
        Me.NotVeryfyRange.AutoSize = True
        Me.NotVeryfyRange.Location = New System.Drawing.Point(6, 126)
        Me.NotVeryfyRange.Name = "NotVeryfyRange"
        Me.NotVeryfyRange.Size = New System.Drawing.Size(203, 16)
        Me.NotVeryfyRange.TabIndex = 5
        Me.NotVeryfyRange.Text = "Don't verify Content-Range header"
        Me.NotVeryfyRange.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(8, 223)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(110, 12)
        Me.Label8.TabIndex = 10
        Me.Label8.Text = "Upload Compression"
        '
        'UploadCompressionComboBox
        '
        Me.UploadCompressionComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.UploadCompressionComboBox.FormattingEnabled = True
        Me.UploadCompressionComboBox.Location = New System.Drawing.Point(124, 220)
        Me.UploadCompressionComboBox.Name = "UploadCompressionComboBox"
        Me.UploadCompressionComboBox.Size = New System.Drawing.Size(121, 20)
        Me.UploadCompressionComboBox.TabIndex = 11
        '
        'FullUriDestCheckBox
        '
        Me.FullUriDestCheckBox.AutoSize = True
        Me.FullUriDestCheckBox.Location = New System.Drawing.Point(6, 102)
        Me.FullUriDestCheckBox.Name = "FullUriDestCheckBox"
        Me.FullUriDestCheckBox.Size = New System.Drawing.Size(217, 16)
        Me.FullUriDestCheckBox.TabIndex = 4
        Me.FullUriDestCheckBox.Text = "Send full URI in ""Destination"" header"
        Me.FullUriDestCheckBox.UseVisualStyleBackColor = True
        '
        'DontUpdatePropertyCheckBox
        '
        Me.DontUpdatePropertyCheckBox.AutoSize = True
        Me.DontUpdatePropertyCheckBox.Location = New System.Drawing.Point(6, 78)
        Me.DontUpdatePropertyCheckBox.Name = "DontUpdatePropertyCheckBox"
        Me.DontUpdatePropertyCheckBox.Size = New System.Drawing.Size(134, 16)
        Me.DontUpdatePropertyCheckBox.TabIndex = 3
        Me.DontUpdatePropertyCheckBox.Text = "Don't update property"
        Me.DontUpdatePropertyCheckBox.UseVisualStyleBackColor = True
        '
        'NotExpect100CheckBox
        '
        Me.NotExpect100CheckBox.AutoSize = True
        Me.NotExpect100CheckBox.Location = New System.Drawing.Point(6, 30)
        Me.NotExpect100CheckBox.Name = "NotExpect100CheckBox"
        Me.NotExpect100CheckBox.Size = New System.Drawing.Size(256, 16)
        Me.NotExpect100CheckBox.TabIndex = 1
        Me.NotExpect100CheckBox.Text = "Don't request ""Expect: 100-Continue"" header"
        Me.NotExpect100CheckBox.UseVisualStyleBackColor = True
        '
        'EmptyPUTCheckBox
        '
        Me.EmptyPUTCheckBox.AutoSize = True
        Me.EmptyPUTCheckBox.Location = New System.Drawing.Point(6, 54)
        Me.EmptyPUTCheckBox.Name = "EmptyPUTCheckBox"
        Me.EmptyPUTCheckBox.Size = New System.Drawing.Size(245, 16)
        Me.EmptyPUTCheckBox.TabIndex = 2
        Me.EmptyPUTCheckBox.Text = "Always send empty PUT befor actural PUT"
        Me.EmptyPUTCheckBox.UseVisualStyleBackColor = True
        '
        'SendTranslateFCheckBox
        '
        Me.SendTranslateFCheckBox.AutoSize = True
        Me.SendTranslateFCheckBox.Location = New System.Drawing.Point(6, 6)
        Me.SendTranslateFCheckBox.Name = "SendTranslateFCheckBox"
        Me.SendTranslateFCheckBox.Size = New System.Drawing.Size(161, 16)
        Me.SendTranslateFCheckBox.TabIndex = 0
        Me.SendTranslateFCheckBox.Text = "Send ""Translate: f"" header"
        Me.SendTranslateFCheckBox.UseVisualStyleBackColor = True
        '
        'CheckBox2
        '
        Me.CheckBox2.AutoSize = True
        Me.CheckBox2.Location = New System.Drawing.Point(190, 94)
        Me.CheckBox2.Name = "CheckBox2"
        Me.CheckBox2.Size = New System.Drawing.Size(156, 16)
        Me.CheckBox2.TabIndex = 0
        Me.CheckBox2.Text = "Don't use LOCK/UNLOCK"
        Me.CheckBox2.UseVisualStyleBackColor = True
        Me.CheckBox2.Visible = False
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Location = New System.Drawing.Point(190, 70)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(198, 16)
        Me.CheckBox1.TabIndex = 16
        Me.CheckBox1.Text = "Don't send with chunked encoding"
        Me.CheckBox1.UseVisualStyleBackColor = True
        Me.CheckBox1.Visible = False
        '
        'ProxyTabPage
        '
        Me.ProxyTabPage.Controls.Add(Me.ProxyUseDefaultCredential)
        Me.ProxyTabPage.Controls.Add(Me.Label15)
        Me.ProxyTabPage.Controls.Add(Me.Label14)
        Me.ProxyTabPage.Controls.Add(Me.Label13)
        Me.ProxyTabPage.Controls.Add(Me.Label12)
        Me.ProxyTabPage.Controls.Add(Me.ProxyPasswordTextBox)
        Me.ProxyTabPage.Controls.Add(Me.ProxyUsernameTextBox)
        Me.ProxyTabPage.Controls.Add(Me.ProxyBypassListTextBox)
        Me.ProxyTabPage.Controls.Add(Me.ProxyBypassLocalCheckBox)
        Me.ProxyTabPage.Controls.Add(Me.ProxyURITextBox)
        Me.ProxyTabPage.Controls.Add(Me.NoProxyRadio)
        Me.ProxyTabPage.Controls.Add(Me.SpecifyProxyRadio)
        Me.ProxyTabPage.Controls.Add(Me.DefaultProxyRadio)
        Me.ProxyTabPage.Location = New System.Drawing.Point(4, 22)
        Me.ProxyTabPage.Name = "ProxyTabPage"
        Me.ProxyTabPage.Size = New System.Drawing.Size(354, 320)
        Me.ProxyTabPage.TabIndex = 4
        Me.ProxyTabPage.Text = "Proxy"
        Me.ProxyTabPage.UseVisualStyleBackColor = True
        '
        'ProxyUseDefaultCredential
        '
        Me.ProxyUseDefaultCredential.AutoSize = True
        Me.ProxyUseDefaultCredential.Location = New System.Drawing.Point(96, 136)
        Me.ProxyUseDefaultCredential.Name = "ProxyUseDefaultCredential"
        Me.ProxyUseDefaultCredential.Size = New System.Drawing.Size(201, 16)
        Me.ProxyUseDefaultCredential.TabIndex = 12
        Me.ProxyUseDefaultCredential.Text = "Integrated Windows Authentication"
        Me.ProxyUseDefaultCredential.UseVisualStyleBackColor = True
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(24, 64)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(60, 12)
        Me.Label15.TabIndex = 11
        Me.Label15.Text = "Proxy URL"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(24, 112)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(63, 12)
        Me.Label14.TabIndex = 10
        Me.Label14.Text = "Bypass list"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(24, 184)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(54, 12)
        Me.Label13.TabIndex = 9
        Me.Label13.Text = "Password"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(24, 160)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(56, 12)
        Me.Label12.TabIndex = 8
        Me.Label12.Text = "Username"
        '
        'ProxyPasswordTextBox
        '
        Me.ProxyPasswordTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProxyPasswordTextBox.Location = New System.Drawing.Point(96, 184)
        Me.ProxyPasswordTextBox.Name = "ProxyPasswordTextBox"
        Me.ProxyPasswordTextBox.Size = New System.Drawing.Size(233, 19)
        Me.ProxyPasswordTextBox.TabIndex = 7
        '
        'ProxyUsernameTextBox
        '
        Me.ProxyUsernameTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProxyUsernameTextBox.Location = New System.Drawing.Point(96, 160)
        Me.ProxyUsernameTextBox.Name = "ProxyUsernameTextBox"
        Me.ProxyUsernameTextBox.Size = New System.Drawing.Size(233, 19)
        Me.ProxyUsernameTextBox.TabIndex = 6
        '
        'ProxyBypassListTextBox
        '
        Me.ProxyBypassListTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProxyBypassListTextBox.Location = New System.Drawing.Point(96, 112)
        Me.ProxyBypassListTextBox.Name = "ProxyBypassListTextBox"
        Me.ProxyBypassListTextBox.Size = New System.Drawing.Size(233, 19)
        Me.ProxyBypassListTextBox.TabIndex = 5
        '
        'ProxyBypassLocalCheckBox
        '
        Me.ProxyBypassLocalCheckBox.AutoSize = True
        Me.ProxyBypassLocalCheckBox.Location = New System.Drawing.Point(96, 88)
        Me.ProxyBypassLocalCheckBox.Name = "ProxyBypassLocalCheckBox"
        Me.ProxyBypassLocalCheckBox.Size = New System.Drawing.Size(90, 16)
        Me.ProxyBypassLocalCheckBox.TabIndex = 4
        Me.ProxyBypassLocalCheckBox.Text = "Bypass local"
        Me.ProxyBypassLocalCheckBox.UseVisualStyleBackColor = True
        '
        'ProxyURITextBox
        '
        Me.ProxyURITextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProxyURITextBox.Location = New System.Drawing.Point(96, 64)
        Me.ProxyURITextBox.Name = "ProxyURITextBox"
        Me.ProxyURITextBox.Size = New System.Drawing.Size(233, 19)
        Me.ProxyURITextBox.TabIndex = 3
        '
        'NoProxyRadio
        '
        Me.NoProxyRadio.AutoSize = True
        Me.NoProxyRadio.Location = New System.Drawing.Point(16, 208)
        Me.NoProxyRadio.Name = "NoProxyRadio"
        Me.NoProxyRadio.Size = New System.Drawing.Size(70, 16)
        Me.NoProxyRadio.TabIndex = 2
        Me.NoProxyRadio.Text = "No Proxy"
        Me.NoProxyRadio.UseVisualStyleBackColor = True
        '
        'SpecifyProxyRadio
        '
        Me.SpecifyProxyRadio.AutoSize = True
        Me.SpecifyProxyRadio.Location = New System.Drawing.Point(16, 40)
        Me.SpecifyProxyRadio.Name = "SpecifyProxyRadio"
        Me.SpecifyProxyRadio.Size = New System.Drawing.Size(94, 16)
        Me.SpecifyProxyRadio.TabIndex = 1
        Me.SpecifyProxyRadio.Text = "Specify Proxy"
        Me.SpecifyProxyRadio.UseVisualStyleBackColor = True
        '
        'DefaultProxyRadio
        '
        Me.DefaultProxyRadio.AutoSize = True
        Me.DefaultProxyRadio.Checked = True
        Me.DefaultProxyRadio.Location = New System.Drawing.Point(16, 16)
        Me.DefaultProxyRadio.Name = "DefaultProxyRadio"
        Me.DefaultProxyRadio.Size = New System.Drawing.Size(93, 16)
        Me.DefaultProxyRadio.TabIndex = 0
        Me.DefaultProxyRadio.TabStop = True
        Me.DefaultProxyRadio.Text = "Default Proxy"
        Me.DefaultProxyRadio.UseVisualStyleBackColor = True
        '
        'TimeoutTabPage
        '
        Me.TimeoutTabPage.Controls.Add(Me.Label11)
        Me.TimeoutTabPage.Controls.Add(Me.Label10)
        Me.TimeoutTabPage.Controls.Add(Me.StreamTimeoutComboBox)
        Me.TimeoutTabPage.Controls.Add(Me.ConnectionTimeoutComboBox)
        Me.TimeoutTabPage.Location = New System.Drawing.Point(4, 22)
        Me.TimeoutTabPage.Name = "TimeoutTabPage"
        Me.TimeoutTabPage.Size = New System.Drawing.Size(354, 320)
        Me.TimeoutTabPage.TabIndex = 5
        Me.TimeoutTabPage.Text = "Timeout"
        Me.TimeoutTabPage.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(16, 64)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(164, 12)
        Me.Label11.TabIndex = 2
        Me.Label11.Text = "Stream Read Write Timeout [s]"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(16, 16)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(125, 12)
        Me.Label10.TabIndex = 0
        Me.Label10.Text = "Connection Timeout [s]"
        '
        'StreamTimeoutComboBox
        '
        Me.StreamTimeoutComboBox.FormattingEnabled = True
        Me.StreamTimeoutComboBox.Location = New System.Drawing.Point(72, 80)
        Me.StreamTimeoutComboBox.Name = "StreamTimeoutComboBox"
        Me.StreamTimeoutComboBox.Size = New System.Drawing.Size(121, 20)
        Me.StreamTimeoutComboBox.TabIndex = 3
        '
        'ConnectionTimeoutComboBox
        '
        Me.ConnectionTimeoutComboBox.FormattingEnabled = True
        Me.ConnectionTimeoutComboBox.Location = New System.Drawing.Point(72, 32)
        Me.ConnectionTimeoutComboBox.Name = "ConnectionTimeoutComboBox"
        Me.ConnectionTimeoutComboBox.Size = New System.Drawing.Size(121, 20)
        Me.ConnectionTimeoutComboBox.TabIndex = 1
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.HideUnencDirCheckBox)
        Me.TabPage1.Controls.Add(Me.HideUnencFileCheckBox)
        Me.TabPage1.Controls.Add(Me.ComboBoxEscapeString)
        Me.TabPage1.Controls.Add(Me.Label19)
        Me.TabPage1.Controls.Add(Me.EncryptKeyTextBox)
        Me.TabPage1.Controls.Add(Me.EncryptionCheck)
        Me.TabPage1.Controls.Add(Me.Label9)
        Me.TabPage1.Controls.Add(Me.Label20)
        Me.TabPage1.Controls.Add(Me.Label18)
        Me.TabPage1.Controls.Add(Me.SplitSizeComboBox)
        Me.TabPage1.Controls.Add(Me.AutoSplitCheckBox)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(354, 320)
        Me.TabPage1.TabIndex = 6
        Me.TabPage1.Text = "Special"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'HideUnencDirCheckBox
        '
        Me.HideUnencDirCheckBox.AutoSize = True
        Me.HideUnencDirCheckBox.Location = New System.Drawing.Point(96, 80)
        Me.HideUnencDirCheckBox.Name = "HideUnencDirCheckBox"
        Me.HideUnencDirCheckBox.Size = New System.Drawing.Size(166, 16)
        Me.HideUnencDirCheckBox.TabIndex = 4
        Me.HideUnencDirCheckBox.Text = "Hide Unencrypted Directory"
        Me.HideUnencDirCheckBox.UseVisualStyleBackColor = True
        '
        'HideUnencFileCheckBox
        '
        Me.HideUnencFileCheckBox.AutoSize = True
        Me.HideUnencFileCheckBox.Location = New System.Drawing.Point(96, 64)
        Me.HideUnencFileCheckBox.Name = "HideUnencFileCheckBox"
        Me.HideUnencFileCheckBox.Size = New System.Drawing.Size(138, 16)
        Me.HideUnencFileCheckBox.TabIndex = 3
        Me.HideUnencFileCheckBox.Text = "Hide Unencrypted File"
        Me.HideUnencFileCheckBox.UseVisualStyleBackColor = True
        '
        'ComboBoxEscapeString
        '
        Me.ComboBoxEscapeString.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxEscapeString.FormattingEnabled = True
        Me.ComboBoxEscapeString.Items.AddRange(New Object() {"^_", ":D", ";)", "T-T", "orz", "ノシ", "（´・ω・）"})
        Me.ComboBoxEscapeString.Location = New System.Drawing.Point(96, 184)
        Me.ComboBoxEscapeString.Name = "ComboBoxEscapeString"
        Me.ComboBoxEscapeString.Size = New System.Drawing.Size(121, 20)
        Me.ComboBoxEscapeString.TabIndex = 10
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(64, 40)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(24, 12)
        Me.Label19.TabIndex = 1
        Me.Label19.Text = "Key"
        '
        'EncryptKeyTextBox
        '
        Me.EncryptKeyTextBox.Location = New System.Drawing.Point(96, 40)
        Me.EncryptKeyTextBox.Name = "EncryptKeyTextBox"
        Me.EncryptKeyTextBox.Size = New System.Drawing.Size(120, 19)
        Me.EncryptKeyTextBox.TabIndex = 2
        Me.EncryptKeyTextBox.UseSystemPasswordChar = True
        '
        'EncryptionCheck
        '
        Me.EncryptionCheck.AutoSize = True
        Me.EncryptionCheck.Location = New System.Drawing.Point(8, 16)
        Me.EncryptionCheck.Name = "EncryptionCheck"
        Me.EncryptionCheck.Size = New System.Drawing.Size(78, 16)
        Me.EncryptionCheck.TabIndex = 0
        Me.EncryptionCheck.Text = "Encryption"
        Me.EncryptionCheck.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(224, 136)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(25, 12)
        Me.Label9.TabIndex = 8
        Me.Label9.Text = "MiB"
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(16, 184)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(76, 12)
        Me.Label20.TabIndex = 9
        Me.Label20.Text = "Escape String"
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(24, 136)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(67, 12)
        Me.Label18.TabIndex = 6
        Me.Label18.Text = "greater than"
        '
        'SplitSizeComboBox
        '
        Me.SplitSizeComboBox.FormattingEnabled = True
        Me.SplitSizeComboBox.Location = New System.Drawing.Point(96, 136)
        Me.SplitSizeComboBox.Name = "SplitSizeComboBox"
        Me.SplitSizeComboBox.Size = New System.Drawing.Size(121, 20)
        Me.SplitSizeComboBox.TabIndex = 7
        '
        'AutoSplitCheckBox
        '
        Me.AutoSplitCheckBox.AutoSize = True
        Me.AutoSplitCheckBox.Location = New System.Drawing.Point(8, 112)
        Me.AutoSplitCheckBox.Name = "AutoSplitCheckBox"
        Me.AutoSplitCheckBox.Size = New System.Drawing.Size(154, 16)
        Me.AutoSplitCheckBox.TabIndex = 5
        Me.AutoSplitCheckBox.Text = "Auto Split/Combine Files"
        Me.AutoSplitCheckBox.UseVisualStyleBackColor = True
        '
        'CheckBoxDeflate
        '
        Me.CheckBoxDeflate.AutoSize = True
        Me.CheckBoxDeflate.Location = New System.Drawing.Point(138, 250)
        Me.CheckBoxDeflate.Name = "CheckBoxDeflate"
        Me.CheckBoxDeflate.Size = New System.Drawing.Size(61, 16)
        Me.CheckBoxDeflate.TabIndex = 13
        Me.CheckBoxDeflate.Text = "Deflate"
        Me.CheckBoxDeflate.UseVisualStyleBackColor = True
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(8, 250)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(124, 12)
        Me.Label21.TabIndex = 12
        Me.Label21.Text = "Download Compression"
        '
        'CheckBoxZip
        '
        Me.CheckBoxZip.AutoSize = True
        Me.CheckBoxZip.Location = New System.Drawing.Point(199, 250)
        Me.CheckBoxZip.Name = "CheckBoxZip"
        Me.CheckBoxZip.Size = New System.Drawing.Size(40, 16)
        Me.CheckBoxZip.TabIndex = 14
        Me.CheckBoxZip.Text = "Zip"
        Me.CheckBoxZip.UseVisualStyleBackColor = True
        '
        'CheckBoxBrotli
        '
        Me.CheckBoxBrotli.AutoSize = True
        Me.CheckBoxBrotli.Location = New System.Drawing.Point(245, 250)
        Me.CheckBoxBrotli.Name = "CheckBoxBrotli"
        Me.CheckBoxBrotli.Size = New System.Drawing.Size(52, 16)
        Me.CheckBoxBrotli.TabIndex = 15
        Me.CheckBoxBrotli.Text = "Brotli"
        Me.CheckBoxBrotli.UseVisualStyleBackColor = True
        '
        'ConnectionSettingForm
        '
        Me.AcceptButton = Me.OKButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.m_CancelButton
        Me.ClientSize = New System.Drawing.Size(377, 392)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.TestButton)
        Me.Controls.Add(Me.m_CancelButton)
        Me.Controls.Add(Me.OKButton)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(393, 431)
        Me.Name = "ConnectionSettingForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Connection Setting"
        Me.TabControl1.ResumeLayout(False)
        Me.GeneralTabPage.ResumeLayout(False)
        Me.GeneralTabPage.PerformLayout()
        Me.AuthTabPage.ResumeLayout(False)
        Me.AuthTabPage.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBoxTLS.ResumeLayout(False)
        Me.GroupBoxTLS.PerformLayout()
        Me.GroupBoxAuthMethods.ResumeLayout(False)
        Me.GroupBoxAuthMethods.PerformLayout()
        Me.EncodingTab.ResumeLayout(False)
        Me.EncodingTab.PerformLayout()
        Me.AdvancedTabPage.ResumeLayout(False)
        Me.AdvancedTabPage.PerformLayout()
        Me.ProxyTabPage.ResumeLayout(False)
        Me.ProxyTabPage.PerformLayout()
        Me.TimeoutTabPage.ResumeLayout(False)
        Me.TimeoutTabPage.PerformLayout()
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SettingNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents URITextBox As System.Windows.Forms.TextBox
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents m_CancelButton As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents UserNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents PasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents DontSaveCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents TestButton As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents GeneralTabPage As System.Windows.Forms.TabPage
    Friend WithEvents AdvancedTabPage As System.Windows.Forms.TabPage
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox2 As System.Windows.Forms.CheckBox
    Friend WithEvents SendTranslateFCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents EmptyPUTCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents AuthTabPage As System.Windows.Forms.TabPage
    Friend WithEvents PreAuthBasicCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents EncodingTab As System.Windows.Forms.TabPage
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents ResponseEncodingComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents RequestEncodingComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents PreAuthWSSECheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents CredentialEncodingComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents ProxyTabPage As System.Windows.Forms.TabPage
    Friend WithEvents UseDefaultCredentialCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents NotExpect100CheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents TimeoutTabPage As System.Windows.Forms.TabPage
    Friend WithEvents ConnectionTimeoutComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents StreamTimeoutComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents NoProxyRadio As System.Windows.Forms.RadioButton
    Friend WithEvents SpecifyProxyRadio As System.Windows.Forms.RadioButton
    Friend WithEvents DefaultProxyRadio As System.Windows.Forms.RadioButton
    Friend WithEvents ProxyBypassLocalCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents ProxyURITextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents ProxyPasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ProxyUsernameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ProxyBypassListTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ProxyUseDefaultCredential As System.Windows.Forms.CheckBox
    Friend WithEvents DontUpdatePropertyCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents FullUriDestCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents UploadFilenameNormalizationComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents DownloadFilenameNormalizationComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents CheckBoxAuthWSSE As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxAuthNegotiate As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxAuthKerberos As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxAuthNTLM As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxAuthDigest As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxAuthBasic As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBoxAuthMethods As System.Windows.Forms.GroupBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents UploadCompressionComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents NotVeryfyRange As System.Windows.Forms.CheckBox
    Friend WithEvents RedirectionCollectionOnly As System.Windows.Forms.CheckBox
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents SplitSizeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents AutoSplitCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents EncryptKeyTextBox As System.Windows.Forms.TextBox
    Friend WithEvents EncryptionCheck As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxAuthPassport As System.Windows.Forms.CheckBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents ComboBoxEscapeString As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBoxTLS As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxTLS12 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxTLS11 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxTLS10 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxSSL30 As System.Windows.Forms.CheckBox
    Friend WithEvents HideUnencDirCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents HideUnencFileCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents SelectClientCertButton As System.Windows.Forms.Button
    Friend WithEvents ClientCertificateListBox As System.Windows.Forms.ListBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents RequestWithoutLastSlash As System.Windows.Forms.CheckBox
    Friend WithEvents DisableUploadResumeCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxDeflate As System.Windows.Forms.CheckBox
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents CheckBoxZip As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxBrotli As System.Windows.Forms.CheckBox
End Class
