<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WebDAVClientSettingForm
    Inherits System.Windows.Forms.Form

    'Form は Dispose をオーバーライドして、コンポーネントの一覧をクリーンアップします。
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

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.m_CancelButton = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.GeneralTabPage = New System.Windows.Forms.TabPage()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.MasterPasswordTextBox = New System.Windows.Forms.TextBox()
        Me.BackgroundImagepathTextBox = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.SetMasterPasswordButton = New System.Windows.Forms.Button()
        Me.ClearFaviconButton = New System.Windows.Forms.Button()
        Me.ClearJumpListButton = New System.Windows.Forms.Button()
        Me.BackgroundImageButton = New System.Windows.Forms.Button()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.MaxSizeUpDown = New System.Windows.Forms.NumericUpDown()
        Me.MaxSizeChangeButton = New System.Windows.Forms.Button()
        Me.RebootWebClientButton = New System.Windows.Forms.Button()
        Me.AutoMoundFolderCheckBox = New System.Windows.Forms.CheckBox()
        Me.AutoMoundDriveLetterComboBox = New System.Windows.Forms.ComboBox()
        Me.AutoMoundDriveCheckBox = New System.Windows.Forms.CheckBox()
        Me.ServerAutoEnableCheckBox = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ServerPortTextBox = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ServerIPTextBox = New System.Windows.Forms.TextBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.TabControl1.SuspendLayout()
        Me.GeneralTabPage.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.MaxSizeUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'OKButton
        '
        Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKButton.Location = New System.Drawing.Point(216, 312)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(72, 24)
        Me.OKButton.TabIndex = 1
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'm_CancelButton
        '
        Me.m_CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.m_CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.m_CancelButton.Location = New System.Drawing.Point(296, 312)
        Me.m_CancelButton.Name = "m_CancelButton"
        Me.m_CancelButton.Size = New System.Drawing.Size(72, 24)
        Me.m_CancelButton.TabIndex = 2
        Me.m_CancelButton.Text = "Cancel"
        Me.m_CancelButton.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.GeneralTabPage)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Location = New System.Drawing.Point(8, 8)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(362, 298)
        Me.TabControl1.TabIndex = 0
        '
        'GeneralTabPage
        '
        Me.GeneralTabPage.Controls.Add(Me.Label7)
        Me.GeneralTabPage.Controls.Add(Me.Label6)
        Me.GeneralTabPage.Controls.Add(Me.Label5)
        Me.GeneralTabPage.Controls.Add(Me.MasterPasswordTextBox)
        Me.GeneralTabPage.Controls.Add(Me.BackgroundImagepathTextBox)
        Me.GeneralTabPage.Controls.Add(Me.Label4)
        Me.GeneralTabPage.Controls.Add(Me.SetMasterPasswordButton)
        Me.GeneralTabPage.Controls.Add(Me.ClearFaviconButton)
        Me.GeneralTabPage.Controls.Add(Me.ClearJumpListButton)
        Me.GeneralTabPage.Controls.Add(Me.BackgroundImageButton)
        Me.GeneralTabPage.Location = New System.Drawing.Point(4, 22)
        Me.GeneralTabPage.Name = "GeneralTabPage"
        Me.GeneralTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.GeneralTabPage.Size = New System.Drawing.Size(354, 272)
        Me.GeneralTabPage.TabIndex = 0
        Me.GeneralTabPage.Text = "General"
        Me.GeneralTabPage.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(32, 136)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(81, 12)
        Me.Label7.TabIndex = 5
        Me.Label7.Text = "Favicon Cache"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(59, 96)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(56, 12)
        Me.Label6.TabIndex = 5
        Me.Label6.Text = "Jump List"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(22, 56)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(93, 12)
        Me.Label5.TabIndex = 5
        Me.Label5.Text = "Master Password"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'MasterPasswordTextBox
        '
        Me.MasterPasswordTextBox.Location = New System.Drawing.Point(120, 56)
        Me.MasterPasswordTextBox.Name = "MasterPasswordTextBox"
        Me.MasterPasswordTextBox.ReadOnly = True
        Me.MasterPasswordTextBox.Size = New System.Drawing.Size(168, 19)
        Me.MasterPasswordTextBox.TabIndex = 4
        Me.MasterPasswordTextBox.UseSystemPasswordChar = True
        '
        'BackgroundImagepathTextBox
        '
        Me.BackgroundImagepathTextBox.Location = New System.Drawing.Point(120, 16)
        Me.BackgroundImagepathTextBox.Name = "BackgroundImagepathTextBox"
        Me.BackgroundImagepathTextBox.Size = New System.Drawing.Size(168, 19)
        Me.BackgroundImagepathTextBox.TabIndex = 4
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(16, 16)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(99, 12)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Background Image"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'SetMasterPasswordButton
        '
        Me.SetMasterPasswordButton.Location = New System.Drawing.Point(296, 56)
        Me.SetMasterPasswordButton.Name = "SetMasterPasswordButton"
        Me.SetMasterPasswordButton.Size = New System.Drawing.Size(48, 24)
        Me.SetMasterPasswordButton.TabIndex = 2
        Me.SetMasterPasswordButton.Text = "Set"
        Me.SetMasterPasswordButton.UseVisualStyleBackColor = True
        '
        'ClearFaviconButton
        '
        Me.ClearFaviconButton.Location = New System.Drawing.Point(120, 136)
        Me.ClearFaviconButton.Name = "ClearFaviconButton"
        Me.ClearFaviconButton.Size = New System.Drawing.Size(72, 24)
        Me.ClearFaviconButton.TabIndex = 1
        Me.ClearFaviconButton.Text = "Clear"
        Me.ClearFaviconButton.UseVisualStyleBackColor = True
        '
        'ClearJumpListButton
        '
        Me.ClearJumpListButton.Location = New System.Drawing.Point(120, 96)
        Me.ClearJumpListButton.Name = "ClearJumpListButton"
        Me.ClearJumpListButton.Size = New System.Drawing.Size(72, 24)
        Me.ClearJumpListButton.TabIndex = 1
        Me.ClearJumpListButton.Text = "Clear"
        Me.ClearJumpListButton.UseVisualStyleBackColor = True
        '
        'BackgroundImageButton
        '
        Me.BackgroundImageButton.Location = New System.Drawing.Point(296, 16)
        Me.BackgroundImageButton.Name = "BackgroundImageButton"
        Me.BackgroundImageButton.Size = New System.Drawing.Size(48, 23)
        Me.BackgroundImageButton.TabIndex = 0
        Me.BackgroundImageButton.Text = "..."
        Me.BackgroundImageButton.UseVisualStyleBackColor = True
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.Label9)
        Me.TabPage1.Controls.Add(Me.GroupBox1)
        Me.TabPage1.Controls.Add(Me.RebootWebClientButton)
        Me.TabPage1.Controls.Add(Me.AutoMoundFolderCheckBox)
        Me.TabPage1.Controls.Add(Me.AutoMoundDriveLetterComboBox)
        Me.TabPage1.Controls.Add(Me.AutoMoundDriveCheckBox)
        Me.TabPage1.Controls.Add(Me.ServerAutoEnableCheckBox)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.ServerPortTextBox)
        Me.TabPage1.Controls.Add(Me.Label10)
        Me.TabPage1.Controls.Add(Me.Label8)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.ServerIPTextBox)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(354, 272)
        Me.TabPage1.TabIndex = 1
        Me.TabPage1.Text = "DAV Server"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(160, 24)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(192, 32)
        Me.Label9.TabIndex = 10
        Me.Label9.Text = "2000: port 80 and Folder" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "XP: (port 80 and Drive) or ( Folder )"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.MaxSizeUpDown)
        Me.GroupBox1.Controls.Add(Me.MaxSizeChangeButton)
        Me.GroupBox1.Location = New System.Drawing.Point(16, 208)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(328, 56)
        Me.GroupBox1.TabIndex = 9
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Registry Setting"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(56, 24)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(74, 12)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Max File Size"
        '
        'MaxSizeUpDown
        '
        Me.MaxSizeUpDown.Increment = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.MaxSizeUpDown.Location = New System.Drawing.Point(136, 24)
        Me.MaxSizeUpDown.Maximum = New Decimal(New Integer() {-1, 0, 0, 0})
        Me.MaxSizeUpDown.Name = "MaxSizeUpDown"
        Me.MaxSizeUpDown.Size = New System.Drawing.Size(96, 19)
        Me.MaxSizeUpDown.TabIndex = 1
        Me.MaxSizeUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.MaxSizeUpDown.ThousandsSeparator = True
        '
        'MaxSizeChangeButton
        '
        Me.MaxSizeChangeButton.Location = New System.Drawing.Point(240, 16)
        Me.MaxSizeChangeButton.Name = "MaxSizeChangeButton"
        Me.MaxSizeChangeButton.Size = New System.Drawing.Size(72, 23)
        Me.MaxSizeChangeButton.TabIndex = 2
        Me.MaxSizeChangeButton.Text = "Change"
        Me.MaxSizeChangeButton.UseVisualStyleBackColor = True
        '
        'RebootWebClientButton
        '
        Me.RebootWebClientButton.Location = New System.Drawing.Point(208, 144)
        Me.RebootWebClientButton.Name = "RebootWebClientButton"
        Me.RebootWebClientButton.Size = New System.Drawing.Size(72, 23)
        Me.RebootWebClientButton.TabIndex = 2
        Me.RebootWebClientButton.Text = "Reboot"
        Me.RebootWebClientButton.UseVisualStyleBackColor = True
        '
        'AutoMoundFolderCheckBox
        '
        Me.AutoMoundFolderCheckBox.AutoSize = True
        Me.AutoMoundFolderCheckBox.Location = New System.Drawing.Point(48, 176)
        Me.AutoMoundFolderCheckBox.Name = "AutoMoundFolderCheckBox"
        Me.AutoMoundFolderCheckBox.Size = New System.Drawing.Size(191, 16)
        Me.AutoMoundFolderCheckBox.TabIndex = 8
        Me.AutoMoundFolderCheckBox.Text = "Auto Mount/Unmount WebFolder"
        Me.AutoMoundFolderCheckBox.UseVisualStyleBackColor = True
        '
        'AutoMoundDriveLetterComboBox
        '
        Me.AutoMoundDriveLetterComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.AutoMoundDriveLetterComboBox.FormattingEnabled = True
        Me.AutoMoundDriveLetterComboBox.Location = New System.Drawing.Point(136, 120)
        Me.AutoMoundDriveLetterComboBox.Name = "AutoMoundDriveLetterComboBox"
        Me.AutoMoundDriveLetterComboBox.Size = New System.Drawing.Size(48, 20)
        Me.AutoMoundDriveLetterComboBox.TabIndex = 7
        '
        'AutoMoundDriveCheckBox
        '
        Me.AutoMoundDriveCheckBox.AutoSize = True
        Me.AutoMoundDriveCheckBox.Location = New System.Drawing.Point(48, 96)
        Me.AutoMoundDriveCheckBox.Name = "AutoMoundDriveCheckBox"
        Me.AutoMoundDriveCheckBox.Size = New System.Drawing.Size(165, 16)
        Me.AutoMoundDriveCheckBox.TabIndex = 5
        Me.AutoMoundDriveCheckBox.Text = "Auto Mount/Unmount Drive"
        Me.AutoMoundDriveCheckBox.UseVisualStyleBackColor = True
        '
        'ServerAutoEnableCheckBox
        '
        Me.ServerAutoEnableCheckBox.AutoSize = True
        Me.ServerAutoEnableCheckBox.Location = New System.Drawing.Point(48, 72)
        Me.ServerAutoEnableCheckBox.Name = "ServerAutoEnableCheckBox"
        Me.ServerAutoEnableCheckBox.Size = New System.Drawing.Size(151, 16)
        Me.ServerAutoEnableCheckBox.TabIndex = 4
        Me.ServerAutoEnableCheckBox.Text = "Auto Enable DAV Server"
        Me.ServerAutoEnableCheckBox.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 40)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(26, 12)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Port"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'ServerPortTextBox
        '
        Me.ServerPortTextBox.Location = New System.Drawing.Point(48, 40)
        Me.ServerPortTextBox.Name = "ServerPortTextBox"
        Me.ServerPortTextBox.Size = New System.Drawing.Size(100, 19)
        Me.ServerPortTextBox.TabIndex = 3
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(64, 152)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(138, 12)
        Me.Label10.TabIndex = 6
        Me.Label10.Text = "Reboot WebClient Service"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(64, 120)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(66, 12)
        Me.Label8.TabIndex = 6
        Me.Label8.Text = "Drive Letter"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(27, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(15, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "IP"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'ServerIPTextBox
        '
        Me.ServerIPTextBox.Location = New System.Drawing.Point(48, 16)
        Me.ServerIPTextBox.Name = "ServerIPTextBox"
        Me.ServerIPTextBox.Size = New System.Drawing.Size(100, 19)
        Me.ServerIPTextBox.TabIndex = 1
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'WebDAVClientSettingForm
        '
        Me.AcceptButton = Me.OKButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.m_CancelButton
        Me.ClientSize = New System.Drawing.Size(377, 344)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.m_CancelButton)
        Me.Controls.Add(Me.OKButton)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(393, 382)
        Me.Name = "WebDAVClientSettingForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Setting and Tool"
        Me.TabControl1.ResumeLayout(False)
        Me.GeneralTabPage.ResumeLayout(False)
        Me.GeneralTabPage.PerformLayout()
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.MaxSizeUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents m_CancelButton As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents GeneralTabPage As System.Windows.Forms.TabPage
    Friend WithEvents BackgroundImageButton As System.Windows.Forms.Button
    Friend WithEvents ClearJumpListButton As System.Windows.Forms.Button
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents ServerAutoEnableCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ServerPortTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ServerIPTextBox As System.Windows.Forms.TextBox
    Friend WithEvents MaxSizeUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents MaxSizeChangeButton As System.Windows.Forms.Button
    Friend WithEvents SetMasterPasswordButton As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents BackgroundImagepathTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents MasterPasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ClearFaviconButton As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents AutoMoundFolderCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents AutoMoundDriveCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents AutoMoundDriveLetterComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents RebootWebClientButton As System.Windows.Forms.Button
    Friend WithEvents Label10 As System.Windows.Forms.Label

End Class
