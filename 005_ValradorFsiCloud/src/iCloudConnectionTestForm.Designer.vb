<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class iCloudConnectionTestForm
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
        Me.Label5 = New System.Windows.Forms.Label
        Me.AppleSigninCheckBox = New System.Windows.Forms.CheckBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.AppleSignInTextBox = New System.Windows.Forms.TextBox
        Me.TextBoxName = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.TextBoxEMail = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.dsidTextBox = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.TextBoxLocked = New System.Windows.Forms.TextBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.DriveWSTextBox = New System.Windows.Forms.TextBox
        Me.DocumentWSTextBox = New System.Windows.Forms.TextBox
        Me.iCloudLoginTextBox = New System.Windows.Forms.TextBox
        Me.iCloudSignInCheck = New System.Windows.Forms.CheckBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.DriveWSCheckBox = New System.Windows.Forms.CheckBox
        Me.DocWSCheckBox = New System.Windows.Forms.CheckBox
        Me.CheckBox1 = New System.Windows.Forms.CheckBox
        Me.CheckBox2 = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'OKButton
        '
        Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.OKButton.Location = New System.Drawing.Point(280, 383)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(72, 24)
        Me.OKButton.TabIndex = 25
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
        Me.DetailTextBox.Location = New System.Drawing.Point(16, 266)
        Me.DetailTextBox.Multiline = True
        Me.DetailTextBox.Name = "DetailTextBox"
        Me.DetailTextBox.ReadOnly = True
        Me.DetailTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.DetailTextBox.Size = New System.Drawing.Size(336, 109)
        Me.DetailTextBox.TabIndex = 24
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 107)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(70, 12)
        Me.Label5.TabIndex = 15
        Me.Label5.Text = "Account info"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'AppleSigninCheckBox
        '
        Me.AppleSigninCheckBox.AutoCheck = False
        Me.AppleSigninCheckBox.AutoSize = True
        Me.AppleSigninCheckBox.Enabled = False
        Me.AppleSigninCheckBox.Location = New System.Drawing.Point(112, 12)
        Me.AppleSigninCheckBox.Name = "AppleSigninCheckBox"
        Me.AppleSigninCheckBox.Size = New System.Drawing.Size(71, 16)
        Me.AppleSigninCheckBox.TabIndex = 4
        Me.AppleSigninCheckBox.Text = "Resolved"
        Me.AppleSigninCheckBox.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 15)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(87, 12)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Apple SignIn EP"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'AppleSignInTextBox
        '
        Me.AppleSignInTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AppleSignInTextBox.Location = New System.Drawing.Point(192, 12)
        Me.AppleSignInTextBox.Name = "AppleSignInTextBox"
        Me.AppleSignInTextBox.ReadOnly = True
        Me.AppleSignInTextBox.Size = New System.Drawing.Size(160, 19)
        Me.AppleSignInTextBox.TabIndex = 5
        '
        'TextBoxName
        '
        Me.TextBoxName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxName.Location = New System.Drawing.Point(192, 104)
        Me.TextBoxName.Name = "TextBoxName"
        Me.TextBoxName.ReadOnly = True
        Me.TextBoxName.Size = New System.Drawing.Size(160, 19)
        Me.TextBoxName.TabIndex = 17
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(149, 107)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(34, 12)
        Me.Label3.TabIndex = 16
        Me.Label3.Text = "Name"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TextBoxEMail
        '
        Me.TextBoxEMail.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxEMail.Location = New System.Drawing.Point(192, 128)
        Me.TextBoxEMail.Name = "TextBoxEMail"
        Me.TextBoxEMail.ReadOnly = True
        Me.TextBoxEMail.Size = New System.Drawing.Size(160, 19)
        Me.TextBoxEMail.TabIndex = 19
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(150, 131)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(33, 12)
        Me.Label6.TabIndex = 18
        Me.Label6.Text = "Email"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'dsidTextBox
        '
        Me.dsidTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dsidTextBox.Location = New System.Drawing.Point(192, 152)
        Me.dsidTextBox.Name = "dsidTextBox"
        Me.dsidTextBox.ReadOnly = True
        Me.dsidTextBox.Size = New System.Drawing.Size(160, 19)
        Me.dsidTextBox.TabIndex = 21
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(157, 155)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(26, 12)
        Me.Label7.TabIndex = 20
        Me.Label7.Text = "dsid"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TextBoxLocked
        '
        Me.TextBoxLocked.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxLocked.Location = New System.Drawing.Point(192, 81)
        Me.TextBoxLocked.Name = "TextBoxLocked"
        Me.TextBoxLocked.ReadOnly = True
        Me.TextBoxLocked.Size = New System.Drawing.Size(160, 19)
        Me.TextBoxLocked.TabIndex = 23
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(125, 84)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(58, 12)
        Me.Label8.TabIndex = 22
        Me.Label8.Text = "Auth Type"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'DriveWSTextBox
        '
        Me.DriveWSTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DriveWSTextBox.Location = New System.Drawing.Point(192, 176)
        Me.DriveWSTextBox.Name = "DriveWSTextBox"
        Me.DriveWSTextBox.ReadOnly = True
        Me.DriveWSTextBox.Size = New System.Drawing.Size(160, 19)
        Me.DriveWSTextBox.TabIndex = 11
        '
        'DocumentWSTextBox
        '
        Me.DocumentWSTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DocumentWSTextBox.Location = New System.Drawing.Point(192, 200)
        Me.DocumentWSTextBox.Name = "DocumentWSTextBox"
        Me.DocumentWSTextBox.ReadOnly = True
        Me.DocumentWSTextBox.Size = New System.Drawing.Size(160, 19)
        Me.DocumentWSTextBox.TabIndex = 14
        '
        'iCloudLoginTextBox
        '
        Me.iCloudLoginTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.iCloudLoginTextBox.Location = New System.Drawing.Point(192, 36)
        Me.iCloudLoginTextBox.Name = "iCloudLoginTextBox"
        Me.iCloudLoginTextBox.ReadOnly = True
        Me.iCloudLoginTextBox.Size = New System.Drawing.Size(160, 19)
        Me.iCloudLoginTextBox.TabIndex = 8
        '
        'iCloudSignInCheck
        '
        Me.iCloudSignInCheck.AutoCheck = False
        Me.iCloudSignInCheck.AutoSize = True
        Me.iCloudSignInCheck.Enabled = False
        Me.iCloudSignInCheck.Location = New System.Drawing.Point(112, 36)
        Me.iCloudSignInCheck.Name = "iCloudSignInCheck"
        Me.iCloudSignInCheck.Size = New System.Drawing.Size(71, 16)
        Me.iCloudSignInCheck.TabIndex = 7
        Me.iCloudSignInCheck.Text = "Resolved"
        Me.iCloudSignInCheck.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 39)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(86, 12)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "iCloud Login EP"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(16, 178)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(48, 12)
        Me.Label10.TabIndex = 9
        Me.Label10.Text = "drive ws"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(16, 203)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(72, 12)
        Me.Label11.TabIndex = 12
        Me.Label11.Text = "document ws"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'DriveWSCheckBox
        '
        Me.DriveWSCheckBox.AutoCheck = False
        Me.DriveWSCheckBox.AutoSize = True
        Me.DriveWSCheckBox.Enabled = False
        Me.DriveWSCheckBox.Location = New System.Drawing.Point(112, 178)
        Me.DriveWSCheckBox.Name = "DriveWSCheckBox"
        Me.DriveWSCheckBox.Size = New System.Drawing.Size(71, 16)
        Me.DriveWSCheckBox.TabIndex = 10
        Me.DriveWSCheckBox.Text = "Resolved"
        Me.DriveWSCheckBox.UseVisualStyleBackColor = True
        '
        'DocWSCheckBox
        '
        Me.DocWSCheckBox.AutoCheck = False
        Me.DocWSCheckBox.AutoSize = True
        Me.DocWSCheckBox.Enabled = False
        Me.DocWSCheckBox.Location = New System.Drawing.Point(112, 202)
        Me.DocWSCheckBox.Name = "DocWSCheckBox"
        Me.DocWSCheckBox.Size = New System.Drawing.Size(71, 16)
        Me.DocWSCheckBox.TabIndex = 13
        Me.DocWSCheckBox.Text = "Resolved"
        Me.DocWSCheckBox.UseVisualStyleBackColor = True
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoCheck = False
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Enabled = False
        Me.CheckBox1.Location = New System.Drawing.Point(112, 59)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(88, 16)
        Me.CheckBox1.TabIndex = 7
        Me.CheckBox1.Text = "Apple SignIn"
        Me.CheckBox1.UseVisualStyleBackColor = True
        '
        'CheckBox2
        '
        Me.CheckBox2.AutoCheck = False
        Me.CheckBox2.AutoSize = True
        Me.CheckBox2.Enabled = False
        Me.CheckBox2.Location = New System.Drawing.Point(112, 224)
        Me.CheckBox2.Name = "CheckBox2"
        Me.CheckBox2.Size = New System.Drawing.Size(98, 16)
        Me.CheckBox2.TabIndex = 7
        Me.CheckBox2.Text = "Authentication"
        Me.CheckBox2.UseVisualStyleBackColor = True
        '
        'iCloudConnectionTestForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(362, 417)
        Me.Controls.Add(Me.DocWSCheckBox)
        Me.Controls.Add(Me.DriveWSCheckBox)
        Me.Controls.Add(Me.CheckBox2)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.iCloudSignInCheck)
        Me.Controls.Add(Me.AppleSigninCheckBox)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.AppleSignInTextBox)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.DocumentWSTextBox)
        Me.Controls.Add(Me.TextBoxLocked)
        Me.Controls.Add(Me.dsidTextBox)
        Me.Controls.Add(Me.TextBoxEMail)
        Me.Controls.Add(Me.TextBoxName)
        Me.Controls.Add(Me.DriveWSTextBox)
        Me.Controls.Add(Me.iCloudLoginTextBox)
        Me.Controls.Add(Me.DetailTextBox)
        Me.Controls.Add(Me.OKButton)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(378, 408)
        Me.Name = "iCloudConnectionTestForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Connection Test"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents DetailTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents AppleSigninCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents AppleSignInTextBox As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxName As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TextBoxEMail As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents dsidTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents TextBoxLocked As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents DriveWSTextBox As System.Windows.Forms.TextBox
    Friend WithEvents DocumentWSTextBox As System.Windows.Forms.TextBox
    Friend WithEvents iCloudLoginTextBox As System.Windows.Forms.TextBox
    Friend WithEvents iCloudSignInCheck As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents DriveWSCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents DocWSCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox2 As System.Windows.Forms.CheckBox

End Class
