<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SkyDriveConnectionTestForm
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
        Me.Label4 = New System.Windows.Forms.Label
        Me.TokenUriTextBox = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.ApiUriTextBox = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.OAuthUriTextBox = New System.Windows.Forms.TextBox
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label12 = New System.Windows.Forms.Label
        Me.TextBoxUpdate = New System.Windows.Forms.TextBox
        Me.TextBoxLocale = New System.Windows.Forms.TextBox
        Me.TextBoxGender = New System.Windows.Forms.TextBox
        Me.TextBoxLink = New System.Windows.Forms.TextBox
        Me.TextBoxLastName = New System.Windows.Forms.TextBox
        Me.TextBoxFirstName = New System.Windows.Forms.TextBox
        Me.TextBoxName = New System.Windows.Forms.TextBox
        Me.TextBoxId = New System.Windows.Forms.TextBox
        Me.TokenUriCheckBox = New System.Windows.Forms.CheckBox
        Me.OAuthUriCheckBox = New System.Windows.Forms.CheckBox
        Me.ApiUriCheckBox = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'OKButton
        '
        Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.OKButton.Location = New System.Drawing.Point(282, 314)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(72, 24)
        Me.OKButton.TabIndex = 27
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
        Me.DetailTextBox.Location = New System.Drawing.Point(16, 272)
        Me.DetailTextBox.Multiline = True
        Me.DetailTextBox.Name = "DetailTextBox"
        Me.DetailTextBox.ReadOnly = True
        Me.DetailTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.DetailTextBox.Size = New System.Drawing.Size(338, 34)
        Me.DetailTextBox.TabIndex = 26
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(16, 8)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(52, 12)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Auth URI"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TokenUriTextBox
        '
        Me.TokenUriTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TokenUriTextBox.Location = New System.Drawing.Point(192, 32)
        Me.TokenUriTextBox.Name = "TokenUriTextBox"
        Me.TokenUriTextBox.ReadOnly = True
        Me.TokenUriTextBox.Size = New System.Drawing.Size(160, 19)
        Me.TokenUriTextBox.TabIndex = 5
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 32)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(59, 12)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Token URI"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ApiUriTextBox
        '
        Me.ApiUriTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ApiUriTextBox.Location = New System.Drawing.Point(192, 56)
        Me.ApiUriTextBox.Name = "ApiUriTextBox"
        Me.ApiUriTextBox.ReadOnly = True
        Me.ApiUriTextBox.Size = New System.Drawing.Size(160, 19)
        Me.ApiUriTextBox.TabIndex = 8
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 56)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(45, 12)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Api URI"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'OAuthUriTextBox
        '
        Me.OAuthUriTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OAuthUriTextBox.Location = New System.Drawing.Point(192, 8)
        Me.OAuthUriTextBox.Name = "OAuthUriTextBox"
        Me.OAuthUriTextBox.ReadOnly = True
        Me.OAuthUriTextBox.Size = New System.Drawing.Size(160, 19)
        Me.OAuthUriTextBox.TabIndex = 2
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(104, 248)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(70, 12)
        Me.Label11.TabIndex = 24
        Me.Label11.Text = "Update Time"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(138, 224)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(38, 12)
        Me.Label10.TabIndex = 22
        Me.Label10.Text = "Locale"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(135, 200)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(41, 12)
        Me.Label9.TabIndex = 20
        Me.Label9.Text = "Gender"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(150, 176)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(26, 12)
        Me.Label8.TabIndex = 18
        Me.Label8.Text = "Link"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(116, 152)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(60, 12)
        Me.Label7.TabIndex = 16
        Me.Label7.Text = "Last Name"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(114, 128)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(62, 12)
        Me.Label6.TabIndex = 14
        Me.Label6.Text = "First Name"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(142, 104)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(34, 12)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "Name"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(160, 80)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(16, 12)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "ID"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(16, 80)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(70, 12)
        Me.Label12.TabIndex = 9
        Me.Label12.Text = "Account info"
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TextBoxUpdate
        '
        Me.TextBoxUpdate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxUpdate.Location = New System.Drawing.Point(192, 248)
        Me.TextBoxUpdate.Name = "TextBoxUpdate"
        Me.TextBoxUpdate.ReadOnly = True
        Me.TextBoxUpdate.Size = New System.Drawing.Size(160, 19)
        Me.TextBoxUpdate.TabIndex = 25
        '
        'TextBoxLocale
        '
        Me.TextBoxLocale.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxLocale.Location = New System.Drawing.Point(192, 224)
        Me.TextBoxLocale.Name = "TextBoxLocale"
        Me.TextBoxLocale.ReadOnly = True
        Me.TextBoxLocale.Size = New System.Drawing.Size(160, 19)
        Me.TextBoxLocale.TabIndex = 23
        '
        'TextBoxGender
        '
        Me.TextBoxGender.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxGender.Location = New System.Drawing.Point(192, 200)
        Me.TextBoxGender.Name = "TextBoxGender"
        Me.TextBoxGender.ReadOnly = True
        Me.TextBoxGender.Size = New System.Drawing.Size(160, 19)
        Me.TextBoxGender.TabIndex = 21
        '
        'TextBoxLink
        '
        Me.TextBoxLink.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxLink.Location = New System.Drawing.Point(192, 176)
        Me.TextBoxLink.Name = "TextBoxLink"
        Me.TextBoxLink.ReadOnly = True
        Me.TextBoxLink.Size = New System.Drawing.Size(160, 19)
        Me.TextBoxLink.TabIndex = 19
        '
        'TextBoxLastName
        '
        Me.TextBoxLastName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxLastName.Location = New System.Drawing.Point(192, 152)
        Me.TextBoxLastName.Name = "TextBoxLastName"
        Me.TextBoxLastName.ReadOnly = True
        Me.TextBoxLastName.Size = New System.Drawing.Size(160, 19)
        Me.TextBoxLastName.TabIndex = 17
        '
        'TextBoxFirstName
        '
        Me.TextBoxFirstName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxFirstName.Location = New System.Drawing.Point(192, 128)
        Me.TextBoxFirstName.Name = "TextBoxFirstName"
        Me.TextBoxFirstName.ReadOnly = True
        Me.TextBoxFirstName.Size = New System.Drawing.Size(160, 19)
        Me.TextBoxFirstName.TabIndex = 15
        '
        'TextBoxName
        '
        Me.TextBoxName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxName.Location = New System.Drawing.Point(192, 104)
        Me.TextBoxName.Name = "TextBoxName"
        Me.TextBoxName.ReadOnly = True
        Me.TextBoxName.Size = New System.Drawing.Size(160, 19)
        Me.TextBoxName.TabIndex = 13
        '
        'TextBoxId
        '
        Me.TextBoxId.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxId.Location = New System.Drawing.Point(192, 80)
        Me.TextBoxId.Name = "TextBoxId"
        Me.TextBoxId.ReadOnly = True
        Me.TextBoxId.Size = New System.Drawing.Size(160, 19)
        Me.TextBoxId.TabIndex = 11
        '
        'TokenUriCheckBox
        '
        Me.TokenUriCheckBox.AutoCheck = False
        Me.TokenUriCheckBox.AutoSize = True
        Me.TokenUriCheckBox.Location = New System.Drawing.Point(112, 32)
        Me.TokenUriCheckBox.Name = "TokenUriCheckBox"
        Me.TokenUriCheckBox.Size = New System.Drawing.Size(71, 16)
        Me.TokenUriCheckBox.TabIndex = 4
        Me.TokenUriCheckBox.Text = "Resolved"
        Me.TokenUriCheckBox.UseVisualStyleBackColor = True
        '
        'OAuthUriCheckBox
        '
        Me.OAuthUriCheckBox.AutoCheck = False
        Me.OAuthUriCheckBox.AutoSize = True
        Me.OAuthUriCheckBox.Location = New System.Drawing.Point(112, 8)
        Me.OAuthUriCheckBox.Name = "OAuthUriCheckBox"
        Me.OAuthUriCheckBox.Size = New System.Drawing.Size(71, 16)
        Me.OAuthUriCheckBox.TabIndex = 1
        Me.OAuthUriCheckBox.Text = "Resolved"
        Me.OAuthUriCheckBox.UseVisualStyleBackColor = True
        '
        'ApiUriCheckBox
        '
        Me.ApiUriCheckBox.AutoCheck = False
        Me.ApiUriCheckBox.AutoSize = True
        Me.ApiUriCheckBox.Location = New System.Drawing.Point(112, 56)
        Me.ApiUriCheckBox.Name = "ApiUriCheckBox"
        Me.ApiUriCheckBox.Size = New System.Drawing.Size(71, 16)
        Me.ApiUriCheckBox.TabIndex = 7
        Me.ApiUriCheckBox.Text = "Resolved"
        Me.ApiUriCheckBox.UseVisualStyleBackColor = True
        '
        'SkyDriveConnectionTestForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(362, 346)
        Me.Controls.Add(Me.ApiUriCheckBox)
        Me.Controls.Add(Me.TokenUriCheckBox)
        Me.Controls.Add(Me.OAuthUriCheckBox)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.TextBoxUpdate)
        Me.Controls.Add(Me.TextBoxLocale)
        Me.Controls.Add(Me.TextBoxGender)
        Me.Controls.Add(Me.TextBoxLink)
        Me.Controls.Add(Me.TextBoxLastName)
        Me.Controls.Add(Me.TextBoxFirstName)
        Me.Controls.Add(Me.TextBoxName)
        Me.Controls.Add(Me.TextBoxId)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.OAuthUriTextBox)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.ApiUriTextBox)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TokenUriTextBox)
        Me.Controls.Add(Me.DetailTextBox)
        Me.Controls.Add(Me.OKButton)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(378, 384)
        Me.Name = "SkyDriveConnectionTestForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Connection Test"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents DetailTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TokenUriTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ApiUriTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents OAuthUriTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents TextBoxUpdate As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxLocale As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxGender As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxLink As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxLastName As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxFirstName As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxName As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxId As System.Windows.Forms.TextBox
    Friend WithEvents TokenUriCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents OAuthUriCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents ApiUriCheckBox As System.Windows.Forms.CheckBox
End Class
