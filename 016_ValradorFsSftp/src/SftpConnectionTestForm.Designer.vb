<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SftpConnectionTestForm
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
        Me.components = New System.ComponentModel.Container
        Me.OKButton = New System.Windows.Forms.Button
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.DetailTextBox = New System.Windows.Forms.TextBox
        Me.ValidURICheck = New System.Windows.Forms.CheckBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.UriTextBox = New System.Windows.Forms.TextBox
        Me.ResolveDNSCheck = New System.Windows.Forms.CheckBox
        Me.CheckBoxConnectSSHServer = New System.Windows.Forms.CheckBox
        Me.TextBoxServerId = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.CheckBoxKeyExchange = New System.Windows.Forms.CheckBox
        Me.TextBoxKeyExchange = New System.Windows.Forms.TextBox
        Me.CheckBoxHostKey = New System.Windows.Forms.CheckBox
        Me.TextBoxHostKey = New System.Windows.Forms.TextBox
        Me.TextBoxHostKeyFingerPrint = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.TextBoxSFTPVersion = New System.Windows.Forms.TextBox
        Me.CheckBoxConnectSFTPServer = New System.Windows.Forms.CheckBox
        Me.TextBoxKexInfoSelected = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'OKButton
        '
        Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.OKButton.Location = New System.Drawing.Point(385, 481)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(72, 24)
        Me.OKButton.TabIndex = 18
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        '
        'DetailTextBox
        '
        Me.DetailTextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DetailTextBox.Location = New System.Drawing.Point(10, 425)
        Me.DetailTextBox.Multiline = True
        Me.DetailTextBox.Name = "DetailTextBox"
        Me.DetailTextBox.ReadOnly = True
        Me.DetailTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.DetailTextBox.Size = New System.Drawing.Size(447, 50)
        Me.DetailTextBox.TabIndex = 17
        '
        'ValidURICheck
        '
        Me.ValidURICheck.AutoCheck = False
        Me.ValidURICheck.AutoSize = True
        Me.ValidURICheck.Location = New System.Drawing.Point(10, 36)
        Me.ValidURICheck.Name = "ValidURICheck"
        Me.ValidURICheck.Size = New System.Drawing.Size(73, 16)
        Me.ValidURICheck.TabIndex = 2
        Me.ValidURICheck.Text = "Valid URI"
        Me.ValidURICheck.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(24, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "URI"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'UriTextBox
        '
        Me.UriTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UriTextBox.Location = New System.Drawing.Point(42, 12)
        Me.UriTextBox.Name = "UriTextBox"
        Me.UriTextBox.ReadOnly = True
        Me.UriTextBox.Size = New System.Drawing.Size(415, 19)
        Me.UriTextBox.TabIndex = 1
        '
        'ResolveDNSCheck
        '
        Me.ResolveDNSCheck.AutoCheck = False
        Me.ResolveDNSCheck.AutoSize = True
        Me.ResolveDNSCheck.Location = New System.Drawing.Point(10, 60)
        Me.ResolveDNSCheck.Name = "ResolveDNSCheck"
        Me.ResolveDNSCheck.Size = New System.Drawing.Size(92, 16)
        Me.ResolveDNSCheck.TabIndex = 3
        Me.ResolveDNSCheck.Text = "Resolve DNS"
        Me.ResolveDNSCheck.UseVisualStyleBackColor = True
        '
        'CheckBoxConnectSSHServer
        '
        Me.CheckBoxConnectSSHServer.AutoCheck = False
        Me.CheckBoxConnectSSHServer.AutoSize = True
        Me.CheckBoxConnectSSHServer.Location = New System.Drawing.Point(10, 82)
        Me.CheckBoxConnectSSHServer.Name = "CheckBoxConnectSSHServer"
        Me.CheckBoxConnectSSHServer.Size = New System.Drawing.Size(129, 16)
        Me.CheckBoxConnectSSHServer.TabIndex = 4
        Me.CheckBoxConnectSSHServer.Text = "Connect SSH Server"
        Me.CheckBoxConnectSSHServer.UseVisualStyleBackColor = True
        '
        'TextBoxServerId
        '
        Me.TextBoxServerId.Location = New System.Drawing.Point(225, 80)
        Me.TextBoxServerId.Name = "TextBoxServerId"
        Me.TextBoxServerId.ReadOnly = True
        Me.TextBoxServerId.Size = New System.Drawing.Size(165, 19)
        Me.TextBoxServerId.TabIndex = 6
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(166, 83)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 12)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Server ID"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CheckBoxKeyExchange
        '
        Me.CheckBoxKeyExchange.AutoCheck = False
        Me.CheckBoxKeyExchange.AutoSize = True
        Me.CheckBoxKeyExchange.Location = New System.Drawing.Point(10, 104)
        Me.CheckBoxKeyExchange.Name = "CheckBoxKeyExchange"
        Me.CheckBoxKeyExchange.Size = New System.Drawing.Size(96, 16)
        Me.CheckBoxKeyExchange.TabIndex = 7
        Me.CheckBoxKeyExchange.Text = "Key Exchange"
        Me.CheckBoxKeyExchange.UseVisualStyleBackColor = True
        '
        'TextBoxKeyExchange
        '
        Me.TextBoxKeyExchange.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxKeyExchange.Location = New System.Drawing.Point(28, 126)
        Me.TextBoxKeyExchange.Multiline = True
        Me.TextBoxKeyExchange.Name = "TextBoxKeyExchange"
        Me.TextBoxKeyExchange.ReadOnly = True
        Me.TextBoxKeyExchange.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TextBoxKeyExchange.Size = New System.Drawing.Size(429, 66)
        Me.TextBoxKeyExchange.TabIndex = 8
        '
        'CheckBoxHostKey
        '
        Me.CheckBoxHostKey.AutoCheck = False
        Me.CheckBoxHostKey.AutoSize = True
        Me.CheckBoxHostKey.Location = New System.Drawing.Point(10, 256)
        Me.CheckBoxHostKey.Name = "CheckBoxHostKey"
        Me.CheckBoxHostKey.Size = New System.Drawing.Size(71, 16)
        Me.CheckBoxHostKey.TabIndex = 10
        Me.CheckBoxHostKey.Text = "Host Key"
        Me.CheckBoxHostKey.UseVisualStyleBackColor = True
        '
        'TextBoxHostKey
        '
        Me.TextBoxHostKey.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxHostKey.Location = New System.Drawing.Point(28, 297)
        Me.TextBoxHostKey.Multiline = True
        Me.TextBoxHostKey.Name = "TextBoxHostKey"
        Me.TextBoxHostKey.ReadOnly = True
        Me.TextBoxHostKey.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TextBoxHostKey.Size = New System.Drawing.Size(429, 66)
        Me.TextBoxHostKey.TabIndex = 13
        '
        'TextBoxHostKeyFingerPrint
        '
        Me.TextBoxHostKeyFingerPrint.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxHostKeyFingerPrint.Location = New System.Drawing.Point(97, 272)
        Me.TextBoxHostKeyFingerPrint.Name = "TextBoxHostKeyFingerPrint"
        Me.TextBoxHostKeyFingerPrint.ReadOnly = True
        Me.TextBoxHostKeyFingerPrint.Size = New System.Drawing.Size(360, 19)
        Me.TextBoxHostKeyFingerPrint.TabIndex = 12
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(26, 275)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(65, 12)
        Me.Label3.TabIndex = 11
        Me.Label3.Text = "Finger Print"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(157, 372)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(81, 12)
        Me.Label4.TabIndex = 15
        Me.Label4.Text = "Server Version"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TextBoxSFTPVersion
        '
        Me.TextBoxSFTPVersion.Location = New System.Drawing.Point(244, 369)
        Me.TextBoxSFTPVersion.Name = "TextBoxSFTPVersion"
        Me.TextBoxSFTPVersion.ReadOnly = True
        Me.TextBoxSFTPVersion.Size = New System.Drawing.Size(165, 19)
        Me.TextBoxSFTPVersion.TabIndex = 16
        '
        'CheckBoxConnectSFTPServer
        '
        Me.CheckBoxConnectSFTPServer.AutoCheck = False
        Me.CheckBoxConnectSFTPServer.AutoSize = True
        Me.CheckBoxConnectSFTPServer.Location = New System.Drawing.Point(10, 369)
        Me.CheckBoxConnectSFTPServer.Name = "CheckBoxConnectSFTPServer"
        Me.CheckBoxConnectSFTPServer.Size = New System.Drawing.Size(135, 16)
        Me.CheckBoxConnectSFTPServer.TabIndex = 14
        Me.CheckBoxConnectSFTPServer.Text = "Connect SFTP Server"
        Me.CheckBoxConnectSFTPServer.UseVisualStyleBackColor = True
        '
        'TextBoxKexInfoSelected
        '
        Me.TextBoxKexInfoSelected.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxKexInfoSelected.Location = New System.Drawing.Point(28, 198)
        Me.TextBoxKexInfoSelected.Multiline = True
        Me.TextBoxKexInfoSelected.Name = "TextBoxKexInfoSelected"
        Me.TextBoxKexInfoSelected.ReadOnly = True
        Me.TextBoxKexInfoSelected.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TextBoxKexInfoSelected.Size = New System.Drawing.Size(429, 50)
        Me.TextBoxKexInfoSelected.TabIndex = 9
        '
        'SftpConnectionTestForm
        '
        Me.AcceptButton = Me.OKButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(465, 513)
        Me.Controls.Add(Me.CheckBoxConnectSFTPServer)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.TextBoxSFTPVersion)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TextBoxHostKeyFingerPrint)
        Me.Controls.Add(Me.TextBoxServerId)
        Me.Controls.Add(Me.ValidURICheck)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.UriTextBox)
        Me.Controls.Add(Me.CheckBoxHostKey)
        Me.Controls.Add(Me.CheckBoxKeyExchange)
        Me.Controls.Add(Me.CheckBoxConnectSSHServer)
        Me.Controls.Add(Me.ResolveDNSCheck)
        Me.Controls.Add(Me.TextBoxHostKey)
        Me.Controls.Add(Me.TextBoxKexInfoSelected)
        Me.Controls.Add(Me.TextBoxKeyExchange)
        Me.Controls.Add(Me.DetailTextBox)
        Me.Controls.Add(Me.OKButton)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(408, 384)
        Me.Name = "SftpConnectionTestForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Connection Test"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents DetailTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ValidURICheck As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents UriTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ResolveDNSCheck As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxConnectSSHServer As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxServerId As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents CheckBoxKeyExchange As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxKeyExchange As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxHostKey As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxHostKey As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxHostKeyFingerPrint As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TextBoxSFTPVersion As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxConnectSFTPServer As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxKexInfoSelected As System.Windows.Forms.TextBox

End Class
