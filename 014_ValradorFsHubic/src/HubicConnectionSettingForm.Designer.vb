Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HubicConnectionSettingForm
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
        Me.SettingNameTextBox = New System.Windows.Forms.TextBox
        Me.OKButton = New System.Windows.Forms.Button
        Me.m_CancelButton = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.TestButton = New System.Windows.Forms.Button
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.GeneralTabPage = New System.Windows.Forms.TabPage
        Me.DontSaveCheckBox = New System.Windows.Forms.CheckBox
        Me.URITextBox = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.EncodingTabPage = New System.Windows.Forms.TabPage
        Me.Label18 = New System.Windows.Forms.Label
        Me.Label19 = New System.Windows.Forms.Label
        Me.UploadFilenameNormalization2ComboBox = New System.Windows.Forms.ComboBox
        Me.DownloadFilenameNormalization2ComboBox = New System.Windows.Forms.ComboBox
        Me.AdvancedTabPage = New System.Windows.Forms.TabPage
        Me.CheckBoxDeleteSegments = New System.Windows.Forms.CheckBox
        Me.ComboBoxLargeObjectType = New System.Windows.Forms.ComboBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label16 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.ComboBoxSegmentSize = New System.Windows.Forms.ComboBox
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
        Me.SpecialTabPage = New System.Windows.Forms.TabPage
        Me.HideUnencDirCheckBox = New System.Windows.Forms.CheckBox
        Me.HideUnencFileCheckBox = New System.Windows.Forms.CheckBox
        Me.ComboBoxEscapeString = New System.Windows.Forms.ComboBox
        Me.Label20 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.EncryptKeyTextBox = New System.Windows.Forms.TextBox
        Me.EncryptionCheck = New System.Windows.Forms.CheckBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.SplitSizeComboBox = New System.Windows.Forms.ComboBox
        Me.AutoSplitCheckBox = New System.Windows.Forms.CheckBox
        Me.CheckBoxBrotli = New System.Windows.Forms.CheckBox
        Me.CheckBoxZip = New System.Windows.Forms.CheckBox
        Me.CheckBoxDeflate = New System.Windows.Forms.CheckBox
        Me.Label24 = New System.Windows.Forms.Label
        Me.TabControl1.SuspendLayout()
        Me.GeneralTabPage.SuspendLayout()
        Me.EncodingTabPage.SuspendLayout()
        Me.AdvancedTabPage.SuspendLayout()
        Me.ProxyTabPage.SuspendLayout()
        Me.TimeoutTabPage.SuspendLayout()
        Me.SpecialTabPage.SuspendLayout()
        Me.SuspendLayout()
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
        'OKButton
        '
        Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKButton.Location = New System.Drawing.Point(177, 297)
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
        Me.m_CancelButton.Location = New System.Drawing.Point(257, 297)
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
        'TestButton
        '
        Me.TestButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TestButton.Location = New System.Drawing.Point(97, 297)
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
        Me.TabControl1.Controls.Add(Me.EncodingTabPage)
        Me.TabControl1.Controls.Add(Me.AdvancedTabPage)
        Me.TabControl1.Controls.Add(Me.ProxyTabPage)
        Me.TabControl1.Controls.Add(Me.TimeoutTabPage)
        Me.TabControl1.Controls.Add(Me.SpecialTabPage)
        Me.TabControl1.Location = New System.Drawing.Point(8, 8)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(322, 283)
        Me.TabControl1.TabIndex = 0
        '
        'GeneralTabPage
        '
        Me.GeneralTabPage.Controls.Add(Me.DontSaveCheckBox)
        Me.GeneralTabPage.Controls.Add(Me.URITextBox)
        Me.GeneralTabPage.Controls.Add(Me.Label6)
        Me.GeneralTabPage.Controls.Add(Me.SettingNameTextBox)
        Me.GeneralTabPage.Controls.Add(Me.Label1)
        Me.GeneralTabPage.Location = New System.Drawing.Point(4, 22)
        Me.GeneralTabPage.Name = "GeneralTabPage"
        Me.GeneralTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.GeneralTabPage.Size = New System.Drawing.Size(314, 257)
        Me.GeneralTabPage.TabIndex = 0
        Me.GeneralTabPage.Text = "General"
        Me.GeneralTabPage.UseVisualStyleBackColor = True
        '
        'DontSaveCheckBox
        '
        Me.DontSaveCheckBox.AutoSize = True
        Me.DontSaveCheckBox.Location = New System.Drawing.Point(8, 96)
        Me.DontSaveCheckBox.Name = "DontSaveCheckBox"
        Me.DontSaveCheckBox.Size = New System.Drawing.Size(210, 16)
        Me.DontSaveCheckBox.TabIndex = 4
        Me.DontSaveCheckBox.Text = "Don't save Authorization Information"
        Me.DontSaveCheckBox.UseVisualStyleBackColor = True
        '
        'URITextBox
        '
        Me.URITextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.URITextBox.Location = New System.Drawing.Point(16, 64)
        Me.URITextBox.Name = "URITextBox"
        Me.URITextBox.Size = New System.Drawing.Size(280, 19)
        Me.URITextBox.TabIndex = 3
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(8, 48)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(258, 12)
        Me.Label6.TabIndex = 2
        Me.Label6.Text = "URI  hubic:/[container/][path/]"
        '
        'EncodingTabPage
        '
        Me.EncodingTabPage.Controls.Add(Me.Label18)
        Me.EncodingTabPage.Controls.Add(Me.Label19)
        Me.EncodingTabPage.Controls.Add(Me.UploadFilenameNormalization2ComboBox)
        Me.EncodingTabPage.Controls.Add(Me.DownloadFilenameNormalization2ComboBox)
        Me.EncodingTabPage.Location = New System.Drawing.Point(4, 22)
        Me.EncodingTabPage.Name = "EncodingTabPage"
        Me.EncodingTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.EncodingTabPage.Size = New System.Drawing.Size(314, 257)
        Me.EncodingTabPage.TabIndex = 6
        Me.EncodingTabPage.Text = "Encoding"
        Me.EncodingTabPage.UseVisualStyleBackColor = True
        '
        'Label18
        '
        Me.Label18.Location = New System.Drawing.Point(8, 48)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(144, 32)
        Me.Label18.TabIndex = 19
        Me.Label18.Text = "Upload Filename Normalization"
        '
        'Label19
        '
        Me.Label19.Location = New System.Drawing.Point(8, 16)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(144, 32)
        Me.Label19.TabIndex = 18
        Me.Label19.Text = "Download Filename Normalization"
        '
        'UploadFilenameNormalization2ComboBox
        '
        Me.UploadFilenameNormalization2ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.UploadFilenameNormalization2ComboBox.FormattingEnabled = True
        Me.UploadFilenameNormalization2ComboBox.Location = New System.Drawing.Point(160, 48)
        Me.UploadFilenameNormalization2ComboBox.Name = "UploadFilenameNormalization2ComboBox"
        Me.UploadFilenameNormalization2ComboBox.Size = New System.Drawing.Size(136, 20)
        Me.UploadFilenameNormalization2ComboBox.TabIndex = 17
        '
        'DownloadFilenameNormalization2ComboBox
        '
        Me.DownloadFilenameNormalization2ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DownloadFilenameNormalization2ComboBox.FormattingEnabled = True
        Me.DownloadFilenameNormalization2ComboBox.Location = New System.Drawing.Point(160, 16)
        Me.DownloadFilenameNormalization2ComboBox.Name = "DownloadFilenameNormalization2ComboBox"
        Me.DownloadFilenameNormalization2ComboBox.Size = New System.Drawing.Size(136, 20)
        Me.DownloadFilenameNormalization2ComboBox.TabIndex = 16
        '
        'AdvancedTabPage
        '
        Me.AdvancedTabPage.Controls.Add(Me.CheckBoxBrotli)
        Me.AdvancedTabPage.Controls.Add(Me.CheckBoxZip)
        Me.AdvancedTabPage.Controls.Add(Me.CheckBoxDeflate)
        Me.AdvancedTabPage.Controls.Add(Me.Label24)
        Me.AdvancedTabPage.Controls.Add(Me.CheckBoxDeleteSegments)
        Me.AdvancedTabPage.Controls.Add(Me.ComboBoxLargeObjectType)
        Me.AdvancedTabPage.Controls.Add(Me.Label7)
        Me.AdvancedTabPage.Controls.Add(Me.Label16)
        Me.AdvancedTabPage.Controls.Add(Me.Label8)
        Me.AdvancedTabPage.Controls.Add(Me.ComboBoxSegmentSize)
        Me.AdvancedTabPage.Location = New System.Drawing.Point(4, 22)
        Me.AdvancedTabPage.Name = "AdvancedTabPage"
        Me.AdvancedTabPage.Size = New System.Drawing.Size(314, 257)
        Me.AdvancedTabPage.TabIndex = 7
        Me.AdvancedTabPage.Text = "Advanced"
        Me.AdvancedTabPage.UseVisualStyleBackColor = True
        '
        'CheckBoxDeleteSegments
        '
        Me.CheckBoxDeleteSegments.AutoSize = True
        Me.CheckBoxDeleteSegments.Location = New System.Drawing.Point(168, 80)
        Me.CheckBoxDeleteSegments.Name = "CheckBoxDeleteSegments"
        Me.CheckBoxDeleteSegments.Size = New System.Drawing.Size(136, 16)
        Me.CheckBoxDeleteSegments.TabIndex = 5
        Me.CheckBoxDeleteSegments.Text = "Delete SLO Segments"
        Me.CheckBoxDeleteSegments.UseVisualStyleBackColor = True
        '
        'ComboBoxLargeObjectType
        '
        Me.ComboBoxLargeObjectType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxLargeObjectType.FormattingEnabled = True
        Me.ComboBoxLargeObjectType.Location = New System.Drawing.Point(168, 24)
        Me.ComboBoxLargeObjectType.Name = "ComboBoxLargeObjectType"
        Me.ComboBoxLargeObjectType.Size = New System.Drawing.Size(96, 20)
        Me.ComboBoxLargeObjectType.TabIndex = 1
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(272, 56)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(25, 12)
        Me.Label7.TabIndex = 4
        Me.Label7.Text = "MiB"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(16, 24)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(138, 12)
        Me.Label16.TabIndex = 0
        Me.Label16.Text = "Upload Large Object Type"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(16, 48)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(74, 12)
        Me.Label8.TabIndex = 2
        Me.Label8.Text = "Segment Size"
        '
        'ComboBoxSegmentSize
        '
        Me.ComboBoxSegmentSize.FormattingEnabled = True
        Me.ComboBoxSegmentSize.Location = New System.Drawing.Point(168, 48)
        Me.ComboBoxSegmentSize.Name = "ComboBoxSegmentSize"
        Me.ComboBoxSegmentSize.Size = New System.Drawing.Size(97, 20)
        Me.ComboBoxSegmentSize.TabIndex = 3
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
        Me.ProxyTabPage.Size = New System.Drawing.Size(314, 257)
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
        Me.TimeoutTabPage.Size = New System.Drawing.Size(314, 257)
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
        'SpecialTabPage
        '
        Me.SpecialTabPage.Controls.Add(Me.HideUnencDirCheckBox)
        Me.SpecialTabPage.Controls.Add(Me.HideUnencFileCheckBox)
        Me.SpecialTabPage.Controls.Add(Me.ComboBoxEscapeString)
        Me.SpecialTabPage.Controls.Add(Me.Label20)
        Me.SpecialTabPage.Controls.Add(Me.Label2)
        Me.SpecialTabPage.Controls.Add(Me.EncryptKeyTextBox)
        Me.SpecialTabPage.Controls.Add(Me.EncryptionCheck)
        Me.SpecialTabPage.Controls.Add(Me.Label9)
        Me.SpecialTabPage.Controls.Add(Me.Label3)
        Me.SpecialTabPage.Controls.Add(Me.SplitSizeComboBox)
        Me.SpecialTabPage.Controls.Add(Me.AutoSplitCheckBox)
        Me.SpecialTabPage.Location = New System.Drawing.Point(4, 22)
        Me.SpecialTabPage.Name = "SpecialTabPage"
        Me.SpecialTabPage.Size = New System.Drawing.Size(314, 257)
        Me.SpecialTabPage.TabIndex = 8
        Me.SpecialTabPage.Text = "Special"
        Me.SpecialTabPage.UseVisualStyleBackColor = True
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
        Me.ComboBoxEscapeString.TabIndex = 9
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(16, 184)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(76, 12)
        Me.Label20.TabIndex = 8
        Me.Label20.Text = "Escape String"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(64, 40)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(24, 12)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Key"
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
        Me.Label9.TabIndex = 14
        Me.Label9.Text = "MiB"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(24, 136)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(67, 12)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "greater than"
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
        'CheckBoxBrotli
        '
        Me.CheckBoxBrotli.AutoSize = True
        Me.CheckBoxBrotli.Location = New System.Drawing.Point(254, 120)
        Me.CheckBoxBrotli.Name = "CheckBoxBrotli"
        Me.CheckBoxBrotli.Size = New System.Drawing.Size(52, 16)
        Me.CheckBoxBrotli.TabIndex = 19
        Me.CheckBoxBrotli.Text = "Brotli"
        Me.CheckBoxBrotli.UseVisualStyleBackColor = True
        '
        'CheckBoxZip
        '
        Me.CheckBoxZip.AutoSize = True
        Me.CheckBoxZip.Location = New System.Drawing.Point(208, 120)
        Me.CheckBoxZip.Name = "CheckBoxZip"
        Me.CheckBoxZip.Size = New System.Drawing.Size(40, 16)
        Me.CheckBoxZip.TabIndex = 18
        Me.CheckBoxZip.Text = "Zip"
        Me.CheckBoxZip.UseVisualStyleBackColor = True
        '
        'CheckBoxDeflate
        '
        Me.CheckBoxDeflate.AutoSize = True
        Me.CheckBoxDeflate.Location = New System.Drawing.Point(147, 120)
        Me.CheckBoxDeflate.Name = "CheckBoxDeflate"
        Me.CheckBoxDeflate.Size = New System.Drawing.Size(61, 16)
        Me.CheckBoxDeflate.TabIndex = 17
        Me.CheckBoxDeflate.Text = "Deflate"
        Me.CheckBoxDeflate.UseVisualStyleBackColor = True
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(17, 120)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(124, 12)
        Me.Label24.TabIndex = 16
        Me.Label24.Text = "Download Compression"
        '
        'HubicConnectionSettingForm
        '
        Me.AcceptButton = Me.OKButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.m_CancelButton
        Me.ClientSize = New System.Drawing.Size(337, 329)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.TestButton)
        Me.Controls.Add(Me.m_CancelButton)
        Me.Controls.Add(Me.OKButton)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(353, 358)
        Me.Name = "HubicConnectionSettingForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Connection Setting"
        Me.TabControl1.ResumeLayout(False)
        Me.GeneralTabPage.ResumeLayout(False)
        Me.GeneralTabPage.PerformLayout()
        Me.EncodingTabPage.ResumeLayout(False)
        Me.AdvancedTabPage.ResumeLayout(False)
        Me.AdvancedTabPage.PerformLayout()
        Me.ProxyTabPage.ResumeLayout(False)
        Me.ProxyTabPage.PerformLayout()
        Me.TimeoutTabPage.ResumeLayout(False)
        Me.TimeoutTabPage.PerformLayout()
        Me.SpecialTabPage.ResumeLayout(False)
        Me.SpecialTabPage.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SettingNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents m_CancelButton As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TestButton As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents GeneralTabPage As System.Windows.Forms.TabPage
    Friend WithEvents ProxyTabPage As System.Windows.Forms.TabPage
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
    Friend WithEvents EncodingTabPage As System.Windows.Forms.TabPage
    Friend WithEvents AdvancedTabPage As System.Windows.Forms.TabPage
    Friend WithEvents URITextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents SpecialTabPage As System.Windows.Forms.TabPage
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents EncryptKeyTextBox As System.Windows.Forms.TextBox
    Friend WithEvents EncryptionCheck As System.Windows.Forms.CheckBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents SplitSizeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents AutoSplitCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents DontSaveCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents ComboBoxEscapeString As System.Windows.Forms.ComboBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents HideUnencDirCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents HideUnencFileCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents UploadFilenameNormalization2ComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents DownloadFilenameNormalization2ComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents ComboBoxSegmentSize As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBoxLargeObjectType As System.Windows.Forms.ComboBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents CheckBoxDeleteSegments As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxBrotli As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxZip As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxDeflate As System.Windows.Forms.CheckBox
    Friend WithEvents Label24 As System.Windows.Forms.Label
End Class
