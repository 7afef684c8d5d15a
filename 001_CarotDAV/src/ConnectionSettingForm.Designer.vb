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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ConnectionSettingForm))
        Me.SettingNameTextBox = New System.Windows.Forms.TextBox()
        Me.URITextBox = New System.Windows.Forms.TextBox()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.m_CancelButton = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.UserNameTextBox = New System.Windows.Forms.TextBox()
        Me.PasswordTextBox = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.DontSaveCheckBox = New System.Windows.Forms.CheckBox()
        Me.TestButton = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.GeneralTabPage = New System.Windows.Forms.TabPage()
        Me.UseDefaultCredentialCheckBox = New System.Windows.Forms.CheckBox()
        Me.AuthTabPage = New System.Windows.Forms.TabPage()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.AuthModuleTextBox = New System.Windows.Forms.TextBox()
        Me.PreAuthWSSECheckBox = New System.Windows.Forms.CheckBox()
        Me.PreAuthBasicCheckBox = New System.Windows.Forms.CheckBox()
        Me.EncodingTab = New System.Windows.Forms.TabPage()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.CredentialEncodingComboBox = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.ResponseEncodingComboBox = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.RequestEncodingComboBox = New System.Windows.Forms.ComboBox()
        Me.AdvancedTabPage = New System.Windows.Forms.TabPage()
        Me.DontUpdatePropertyCheckBox = New System.Windows.Forms.CheckBox()
        Me.NotExpect100CheckBox = New System.Windows.Forms.CheckBox()
        Me.NotReqDeflateCheckBox = New System.Windows.Forms.CheckBox()
        Me.EmptyPUTCheckBox = New System.Windows.Forms.CheckBox()
        Me.SendTranslateFCheckBox = New System.Windows.Forms.CheckBox()
        Me.NotReqGzipCheckBox = New System.Windows.Forms.CheckBox()
        Me.CheckBox2 = New System.Windows.Forms.CheckBox()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.ProxyTabPage = New System.Windows.Forms.TabPage()
        Me.ProxyUseDefaultCredential = New System.Windows.Forms.CheckBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.ProxyPasswordTextBox = New System.Windows.Forms.TextBox()
        Me.ProxyUsernameTextBox = New System.Windows.Forms.TextBox()
        Me.ProxyBypassListTextBox = New System.Windows.Forms.TextBox()
        Me.ProxyBypassLocalCheckBox = New System.Windows.Forms.CheckBox()
        Me.ProxyURITextBox = New System.Windows.Forms.TextBox()
        Me.NoProxyRadio = New System.Windows.Forms.RadioButton()
        Me.SpecifyProxyRadio = New System.Windows.Forms.RadioButton()
        Me.DefaultProxyRadio = New System.Windows.Forms.RadioButton()
        Me.TimeoutTabPage = New System.Windows.Forms.TabPage()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.StreamTimeoutComboBox = New System.Windows.Forms.ComboBox()
        Me.ConnectionTimeoutComboBox = New System.Windows.Forms.ComboBox()
        Me.FullUriDestCheckBox = New System.Windows.Forms.CheckBox()
        Me.TabControl1.SuspendLayout()
        Me.GeneralTabPage.SuspendLayout()
        Me.AuthTabPage.SuspendLayout()
        Me.EncodingTab.SuspendLayout()
        Me.AdvancedTabPage.SuspendLayout()
        Me.ProxyTabPage.SuspendLayout()
        Me.TimeoutTabPage.SuspendLayout()
        Me.SuspendLayout()
        '
        'SettingNameTextBox
        '
        Me.SettingNameTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SettingNameTextBox.Location = New System.Drawing.Point(16, 26)
        Me.SettingNameTextBox.Name = "SettingNameTextBox"
        Me.SettingNameTextBox.Size = New System.Drawing.Size(272, 19)
        Me.SettingNameTextBox.TabIndex = 1
        '
        'URITextBox
        '
        Me.URITextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.URITextBox.Location = New System.Drawing.Point(16, 66)
        Me.URITextBox.Name = "URITextBox"
        Me.URITextBox.Size = New System.Drawing.Size(272, 19)
        Me.URITextBox.TabIndex = 3
        '
        'OKButton
        '
        Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKButton.Location = New System.Drawing.Point(168, 272)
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
        Me.m_CancelButton.Location = New System.Drawing.Point(248, 272)
        Me.m_CancelButton.Name = "m_CancelButton"
        Me.m_CancelButton.Size = New System.Drawing.Size(72, 24)
        Me.m_CancelButton.TabIndex = 3
        Me.m_CancelButton.Text = "Cancel"
        Me.m_CancelButton.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(4, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(74, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Setting Name"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(4, 50)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(186, 12)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "URI  (http|https)://hostname/path/"
        '
        'UserNameTextBox
        '
        Me.UserNameTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UserNameTextBox.Location = New System.Drawing.Point(16, 160)
        Me.UserNameTextBox.Name = "UserNameTextBox"
        Me.UserNameTextBox.Size = New System.Drawing.Size(272, 19)
        Me.UserNameTextBox.TabIndex = 7
        '
        'PasswordTextBox
        '
        Me.PasswordTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PasswordTextBox.Location = New System.Drawing.Point(16, 200)
        Me.PasswordTextBox.Name = "PasswordTextBox"
        Me.PasswordTextBox.Size = New System.Drawing.Size(272, 19)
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
        Me.TestButton.Location = New System.Drawing.Point(88, 272)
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
        Me.TabControl1.Location = New System.Drawing.Point(8, 8)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(313, 258)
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
        Me.GeneralTabPage.Size = New System.Drawing.Size(305, 232)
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
        Me.AuthTabPage.Controls.Add(Me.Label9)
        Me.AuthTabPage.Controls.Add(Me.Label8)
        Me.AuthTabPage.Controls.Add(Me.AuthModuleTextBox)
        Me.AuthTabPage.Controls.Add(Me.PreAuthWSSECheckBox)
        Me.AuthTabPage.Controls.Add(Me.PreAuthBasicCheckBox)
        Me.AuthTabPage.Location = New System.Drawing.Point(4, 22)
        Me.AuthTabPage.Name = "AuthTabPage"
        Me.AuthTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.AuthTabPage.Size = New System.Drawing.Size(305, 232)
        Me.AuthTabPage.TabIndex = 1
        Me.AuthTabPage.Text = "Auth"
        Me.AuthTabPage.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(16, 112)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(240, 112)
        Me.Label9.TabIndex = 4
        Me.Label9.Text = "Auth module name list." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Empty means all auth modules." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "V" & _
            "alid auth module names are:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " Basic Digest NTLM Kerberos Negotiate" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Example:" & _
            Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " (Empty)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " Basic Digest" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " Negotiate NTLM" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " "
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(8, 72)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(142, 12)
        Me.Label8.TabIndex = 2
        Me.Label8.Text = "Authentication Module List"
        '
        'AuthModuleTextBox
        '
        Me.AuthModuleTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AuthModuleTextBox.Location = New System.Drawing.Point(16, 88)
        Me.AuthModuleTextBox.Name = "AuthModuleTextBox"
        Me.AuthModuleTextBox.Size = New System.Drawing.Size(272, 19)
        Me.AuthModuleTextBox.TabIndex = 3
        '
        'PreAuthWSSECheckBox
        '
        Me.PreAuthWSSECheckBox.AutoSize = True
        Me.PreAuthWSSECheckBox.Location = New System.Drawing.Point(8, 40)
        Me.PreAuthWSSECheckBox.Name = "PreAuthWSSECheckBox"
        Me.PreAuthWSSECheckBox.Size = New System.Drawing.Size(180, 16)
        Me.PreAuthWSSECheckBox.TabIndex = 1
        Me.PreAuthWSSECheckBox.Text = "Use WSSE PRE authentication"
        Me.PreAuthWSSECheckBox.UseVisualStyleBackColor = True
        '
        'PreAuthBasicCheckBox
        '
        Me.PreAuthBasicCheckBox.AutoSize = True
        Me.PreAuthBasicCheckBox.Location = New System.Drawing.Point(8, 16)
        Me.PreAuthBasicCheckBox.Name = "PreAuthBasicCheckBox"
        Me.PreAuthBasicCheckBox.Size = New System.Drawing.Size(179, 16)
        Me.PreAuthBasicCheckBox.TabIndex = 0
        Me.PreAuthBasicCheckBox.Text = "Use Basic PRE authentication"
        Me.PreAuthBasicCheckBox.UseVisualStyleBackColor = True
        '
        'EncodingTab
        '
        Me.EncodingTab.Controls.Add(Me.Label7)
        Me.EncodingTab.Controls.Add(Me.CredentialEncodingComboBox)
        Me.EncodingTab.Controls.Add(Me.Label6)
        Me.EncodingTab.Controls.Add(Me.ResponseEncodingComboBox)
        Me.EncodingTab.Controls.Add(Me.Label3)
        Me.EncodingTab.Controls.Add(Me.RequestEncodingComboBox)
        Me.EncodingTab.Location = New System.Drawing.Point(4, 22)
        Me.EncodingTab.Name = "EncodingTab"
        Me.EncodingTab.Padding = New System.Windows.Forms.Padding(3)
        Me.EncodingTab.Size = New System.Drawing.Size(305, 232)
        Me.EncodingTab.TabIndex = 2
        Me.EncodingTab.Text = "Encoding"
        Me.EncodingTab.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(16, 112)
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
        Me.CredentialEncodingComboBox.Location = New System.Drawing.Point(104, 144)
        Me.CredentialEncodingComboBox.Name = "CredentialEncodingComboBox"
        Me.CredentialEncodingComboBox.Size = New System.Drawing.Size(136, 20)
        Me.CredentialEncodingComboBox.Sorted = True
        Me.CredentialEncodingComboBox.TabIndex = 5
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(16, 64)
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
        Me.ResponseEncodingComboBox.Location = New System.Drawing.Point(104, 80)
        Me.ResponseEncodingComboBox.Name = "ResponseEncodingComboBox"
        Me.ResponseEncodingComboBox.Size = New System.Drawing.Size(136, 20)
        Me.ResponseEncodingComboBox.Sorted = True
        Me.ResponseEncodingComboBox.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(16, 16)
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
        Me.RequestEncodingComboBox.Location = New System.Drawing.Point(104, 32)
        Me.RequestEncodingComboBox.Name = "RequestEncodingComboBox"
        Me.RequestEncodingComboBox.Size = New System.Drawing.Size(136, 20)
        Me.RequestEncodingComboBox.Sorted = True
        Me.RequestEncodingComboBox.TabIndex = 1
        '
        'AdvancedTabPage
        '
        Me.AdvancedTabPage.Controls.Add(Me.FullUriDestCheckBox)
        Me.AdvancedTabPage.Controls.Add(Me.DontUpdatePropertyCheckBox)
        Me.AdvancedTabPage.Controls.Add(Me.NotExpect100CheckBox)
        Me.AdvancedTabPage.Controls.Add(Me.NotReqDeflateCheckBox)
        Me.AdvancedTabPage.Controls.Add(Me.EmptyPUTCheckBox)
        Me.AdvancedTabPage.Controls.Add(Me.SendTranslateFCheckBox)
        Me.AdvancedTabPage.Controls.Add(Me.NotReqGzipCheckBox)
        Me.AdvancedTabPage.Controls.Add(Me.CheckBox2)
        Me.AdvancedTabPage.Controls.Add(Me.CheckBox1)
        Me.AdvancedTabPage.Location = New System.Drawing.Point(4, 22)
        Me.AdvancedTabPage.Name = "AdvancedTabPage"
        Me.AdvancedTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.AdvancedTabPage.Size = New System.Drawing.Size(305, 232)
        Me.AdvancedTabPage.TabIndex = 3
        Me.AdvancedTabPage.Text = "Advanced"
        Me.AdvancedTabPage.UseVisualStyleBackColor = True
        '
        'DontUpdatePropertyCheckBox
        '
        Me.DontUpdatePropertyCheckBox.AutoSize = True
        Me.DontUpdatePropertyCheckBox.Location = New System.Drawing.Point(8, 136)
        Me.DontUpdatePropertyCheckBox.Name = "DontUpdatePropertyCheckBox"
        Me.DontUpdatePropertyCheckBox.Size = New System.Drawing.Size(137, 16)
        Me.DontUpdatePropertyCheckBox.TabIndex = 7
        Me.DontUpdatePropertyCheckBox.Text = "Don't Update Property"
        Me.DontUpdatePropertyCheckBox.UseVisualStyleBackColor = True
        '
        'NotExpect100CheckBox
        '
        Me.NotExpect100CheckBox.AutoSize = True
        Me.NotExpect100CheckBox.Location = New System.Drawing.Point(8, 88)
        Me.NotExpect100CheckBox.Name = "NotExpect100CheckBox"
        Me.NotExpect100CheckBox.Size = New System.Drawing.Size(256, 16)
        Me.NotExpect100CheckBox.TabIndex = 3
        Me.NotExpect100CheckBox.Text = "Don't request ""Expect: 100-Continue"" header"
        Me.NotExpect100CheckBox.UseVisualStyleBackColor = True
        '
        'NotReqDeflateCheckBox
        '
        Me.NotReqDeflateCheckBox.AutoSize = True
        Me.NotReqDeflateCheckBox.Location = New System.Drawing.Point(8, 40)
        Me.NotReqDeflateCheckBox.Name = "NotReqDeflateCheckBox"
        Me.NotReqDeflateCheckBox.Size = New System.Drawing.Size(197, 16)
        Me.NotReqDeflateCheckBox.TabIndex = 1
        Me.NotReqDeflateCheckBox.Text = "Don't request deflate (zlib) coding"
        Me.NotReqDeflateCheckBox.UseVisualStyleBackColor = True
        '
        'EmptyPUTCheckBox
        '
        Me.EmptyPUTCheckBox.AutoSize = True
        Me.EmptyPUTCheckBox.Location = New System.Drawing.Point(8, 112)
        Me.EmptyPUTCheckBox.Name = "EmptyPUTCheckBox"
        Me.EmptyPUTCheckBox.Size = New System.Drawing.Size(246, 16)
        Me.EmptyPUTCheckBox.TabIndex = 4
        Me.EmptyPUTCheckBox.Text = "Always Send empty PUT befor actural PUT"
        Me.EmptyPUTCheckBox.UseVisualStyleBackColor = True
        '
        'SendTranslateFCheckBox
        '
        Me.SendTranslateFCheckBox.AutoSize = True
        Me.SendTranslateFCheckBox.Location = New System.Drawing.Point(8, 64)
        Me.SendTranslateFCheckBox.Name = "SendTranslateFCheckBox"
        Me.SendTranslateFCheckBox.Size = New System.Drawing.Size(161, 16)
        Me.SendTranslateFCheckBox.TabIndex = 2
        Me.SendTranslateFCheckBox.Text = "Send ""Translate: f"" header"
        Me.SendTranslateFCheckBox.UseVisualStyleBackColor = True
        '
        'NotReqGzipCheckBox
        '
        Me.NotReqGzipCheckBox.AutoSize = True
        Me.NotReqGzipCheckBox.Location = New System.Drawing.Point(8, 16)
        Me.NotReqGzipCheckBox.Name = "NotReqGzipCheckBox"
        Me.NotReqGzipCheckBox.Size = New System.Drawing.Size(153, 16)
        Me.NotReqGzipCheckBox.TabIndex = 0
        Me.NotReqGzipCheckBox.Text = "Don't request gzip coding"
        Me.NotReqGzipCheckBox.UseVisualStyleBackColor = True
        '
        'CheckBox2
        '
        Me.CheckBox2.AutoSize = True
        Me.CheckBox2.Location = New System.Drawing.Point(8, 208)
        Me.CheckBox2.Name = "CheckBox2"
        Me.CheckBox2.Size = New System.Drawing.Size(156, 16)
        Me.CheckBox2.TabIndex = 6
        Me.CheckBox2.Text = "Don't use LOCK/UNLOCK"
        Me.CheckBox2.UseVisualStyleBackColor = True
        Me.CheckBox2.Visible = False
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Location = New System.Drawing.Point(8, 184)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(198, 16)
        Me.CheckBox1.TabIndex = 5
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
        Me.ProxyTabPage.Size = New System.Drawing.Size(305, 232)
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
        Me.ProxyPasswordTextBox.Size = New System.Drawing.Size(184, 19)
        Me.ProxyPasswordTextBox.TabIndex = 7
        '
        'ProxyUsernameTextBox
        '
        Me.ProxyUsernameTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProxyUsernameTextBox.Location = New System.Drawing.Point(96, 160)
        Me.ProxyUsernameTextBox.Name = "ProxyUsernameTextBox"
        Me.ProxyUsernameTextBox.Size = New System.Drawing.Size(184, 19)
        Me.ProxyUsernameTextBox.TabIndex = 6
        '
        'ProxyBypassListTextBox
        '
        Me.ProxyBypassListTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProxyBypassListTextBox.Location = New System.Drawing.Point(96, 112)
        Me.ProxyBypassListTextBox.Name = "ProxyBypassListTextBox"
        Me.ProxyBypassListTextBox.Size = New System.Drawing.Size(184, 19)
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
        Me.ProxyURITextBox.Size = New System.Drawing.Size(184, 19)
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
        Me.TimeoutTabPage.Size = New System.Drawing.Size(305, 232)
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
        Me.StreamTimeoutComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.StreamTimeoutComboBox.FormattingEnabled = True
        Me.StreamTimeoutComboBox.Location = New System.Drawing.Point(72, 80)
        Me.StreamTimeoutComboBox.Name = "StreamTimeoutComboBox"
        Me.StreamTimeoutComboBox.Size = New System.Drawing.Size(121, 20)
        Me.StreamTimeoutComboBox.TabIndex = 3
        '
        'ConnectionTimeoutComboBox
        '
        Me.ConnectionTimeoutComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ConnectionTimeoutComboBox.FormattingEnabled = True
        Me.ConnectionTimeoutComboBox.Location = New System.Drawing.Point(72, 32)
        Me.ConnectionTimeoutComboBox.Name = "ConnectionTimeoutComboBox"
        Me.ConnectionTimeoutComboBox.Size = New System.Drawing.Size(121, 20)
        Me.ConnectionTimeoutComboBox.TabIndex = 1
        '
        'FullUriDestCheckBox
        '
        Me.FullUriDestCheckBox.AutoSize = True
        Me.FullUriDestCheckBox.Location = New System.Drawing.Point(8, 160)
        Me.FullUriDestCheckBox.Name = "FullUriDestCheckBox"
        Me.FullUriDestCheckBox.Size = New System.Drawing.Size(217, 16)
        Me.FullUriDestCheckBox.TabIndex = 8
        Me.FullUriDestCheckBox.Text = "Send full URI in ""Destination"" header"
        Me.FullUriDestCheckBox.UseVisualStyleBackColor = True
        '
        'ConnectionSettingForm
        '
        Me.AcceptButton = Me.OKButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.m_CancelButton
        Me.ClientSize = New System.Drawing.Size(328, 304)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.TestButton)
        Me.Controls.Add(Me.m_CancelButton)
        Me.Controls.Add(Me.OKButton)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(304, 341)
        Me.Name = "ConnectionSettingForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Connection Setting"
        Me.TabControl1.ResumeLayout(False)
        Me.GeneralTabPage.ResumeLayout(False)
        Me.GeneralTabPage.PerformLayout()
        Me.AuthTabPage.ResumeLayout(False)
        Me.AuthTabPage.PerformLayout()
        Me.EncodingTab.ResumeLayout(False)
        Me.EncodingTab.PerformLayout()
        Me.AdvancedTabPage.ResumeLayout(False)
        Me.AdvancedTabPage.PerformLayout()
        Me.ProxyTabPage.ResumeLayout(False)
        Me.ProxyTabPage.PerformLayout()
        Me.TimeoutTabPage.ResumeLayout(False)
        Me.TimeoutTabPage.PerformLayout()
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
    Friend WithEvents NotReqGzipCheckBox As System.Windows.Forms.CheckBox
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
    Friend WithEvents NotReqDeflateCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents UseDefaultCredentialCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents AuthModuleTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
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
End Class
