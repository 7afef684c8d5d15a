<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DropBoxConnectionTestForm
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
		Me.components = New System.ComponentModel.Container()
		Me.OKButton = New System.Windows.Forms.Button()
		Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
		Me.DetailTextBox = New System.Windows.Forms.TextBox()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.ContentUriTextBox = New System.Windows.Forms.TextBox()
		Me.Label5 = New System.Windows.Forms.Label()
		Me.ApiUriCheckBox = New System.Windows.Forms.CheckBox()
		Me.Label4 = New System.Windows.Forms.Label()
		Me.ApiUriTextBox = New System.Windows.Forms.TextBox()
		Me.ContentUriResolvedCheck = New System.Windows.Forms.CheckBox()
		Me.TextBoxName = New System.Windows.Forms.TextBox()
		Me.Label3 = New System.Windows.Forms.Label()
		Me.TextBoxEMail = New System.Windows.Forms.TextBox()
		Me.Label6 = New System.Windows.Forms.Label()
		Me.TextBoxUID = New System.Windows.Forms.TextBox()
		Me.Label7 = New System.Windows.Forms.Label()
		Me.TextBoxCountry = New System.Windows.Forms.TextBox()
		Me.Label8 = New System.Windows.Forms.Label()
		Me.TextBoxUri = New System.Windows.Forms.TextBox()
		Me.Label2 = New System.Windows.Forms.Label()
		Me.OAuthUriTextBox = New System.Windows.Forms.TextBox()
		Me.Label12 = New System.Windows.Forms.Label()
		Me.OAuthUriCheckBox = New System.Windows.Forms.CheckBox()
		Me.TextBoxLocale = New System.Windows.Forms.TextBox()
		Me.Label9 = New System.Windows.Forms.Label()
		Me.SuspendLayout()
		'
		'OKButton
		'
		Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.OKButton.Location = New System.Drawing.Point(280, 336)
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
		Me.DetailTextBox.Location = New System.Drawing.Point(16, 224)
		Me.DetailTextBox.Multiline = True
		Me.DetailTextBox.Name = "DetailTextBox"
		Me.DetailTextBox.ReadOnly = True
		Me.DetailTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
		Me.DetailTextBox.Size = New System.Drawing.Size(336, 104)
		Me.DetailTextBox.TabIndex = 26
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.Location = New System.Drawing.Point(16, 56)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(90, 12)
		Me.Label1.TabIndex = 6
		Me.Label1.Text = "API Content URI"
		Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'ContentUriTextBox
		'
		Me.ContentUriTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ContentUriTextBox.Location = New System.Drawing.Point(192, 56)
		Me.ContentUriTextBox.Name = "ContentUriTextBox"
		Me.ContentUriTextBox.ReadOnly = True
		Me.ContentUriTextBox.Size = New System.Drawing.Size(160, 19)
		Me.ContentUriTextBox.TabIndex = 8
		'
		'Label5
		'
		Me.Label5.AutoSize = True
		Me.Label5.Location = New System.Drawing.Point(16, 80)
		Me.Label5.Name = "Label5"
		Me.Label5.Size = New System.Drawing.Size(70, 12)
		Me.Label5.TabIndex = 9
		Me.Label5.Text = "Account info"
		Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'ApiUriCheckBox
		'
		Me.ApiUriCheckBox.AutoCheck = False
		Me.ApiUriCheckBox.AutoSize = True
		Me.ApiUriCheckBox.Location = New System.Drawing.Point(112, 32)
		Me.ApiUriCheckBox.Name = "ApiUriCheckBox"
		Me.ApiUriCheckBox.Size = New System.Drawing.Size(71, 16)
		Me.ApiUriCheckBox.TabIndex = 4
		Me.ApiUriCheckBox.Text = "Resolved"
		Me.ApiUriCheckBox.UseVisualStyleBackColor = True
		'
		'Label4
		'
		Me.Label4.AutoSize = True
		Me.Label4.Location = New System.Drawing.Point(16, 32)
		Me.Label4.Name = "Label4"
		Me.Label4.Size = New System.Drawing.Size(45, 12)
		Me.Label4.TabIndex = 3
		Me.Label4.Text = "Api URI"
		Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'ApiUriTextBox
		'
		Me.ApiUriTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ApiUriTextBox.Location = New System.Drawing.Point(192, 32)
		Me.ApiUriTextBox.Name = "ApiUriTextBox"
		Me.ApiUriTextBox.ReadOnly = True
		Me.ApiUriTextBox.Size = New System.Drawing.Size(160, 19)
		Me.ApiUriTextBox.TabIndex = 5
		'
		'ContentUriResolvedCheck
		'
		Me.ContentUriResolvedCheck.AutoCheck = False
		Me.ContentUriResolvedCheck.AutoSize = True
		Me.ContentUriResolvedCheck.Location = New System.Drawing.Point(112, 56)
		Me.ContentUriResolvedCheck.Name = "ContentUriResolvedCheck"
		Me.ContentUriResolvedCheck.Size = New System.Drawing.Size(71, 16)
		Me.ContentUriResolvedCheck.TabIndex = 7
		Me.ContentUriResolvedCheck.Text = "Resolved"
		Me.ContentUriResolvedCheck.UseVisualStyleBackColor = True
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
		'TextBoxEMail
		'
		Me.TextBoxEMail.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.TextBoxEMail.Location = New System.Drawing.Point(192, 128)
		Me.TextBoxEMail.Name = "TextBoxEMail"
		Me.TextBoxEMail.ReadOnly = True
		Me.TextBoxEMail.Size = New System.Drawing.Size(160, 19)
		Me.TextBoxEMail.TabIndex = 15
		'
		'Label6
		'
		Me.Label6.AutoSize = True
		Me.Label6.Location = New System.Drawing.Point(143, 128)
		Me.Label6.Name = "Label6"
		Me.Label6.Size = New System.Drawing.Size(33, 12)
		Me.Label6.TabIndex = 14
		Me.Label6.Text = "Email"
		Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'TextBoxUID
		'
		Me.TextBoxUID.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.TextBoxUID.Location = New System.Drawing.Point(192, 152)
		Me.TextBoxUID.Name = "TextBoxUID"
		Me.TextBoxUID.ReadOnly = True
		Me.TextBoxUID.Size = New System.Drawing.Size(160, 19)
		Me.TextBoxUID.TabIndex = 17
		'
		'Label7
		'
		Me.Label7.AutoSize = True
		Me.Label7.Location = New System.Drawing.Point(120, 152)
		Me.Label7.Name = "Label7"
		Me.Label7.Size = New System.Drawing.Size(58, 12)
		Me.Label7.TabIndex = 16
		Me.Label7.Text = "account_id"
		Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'TextBoxCountry
		'
		Me.TextBoxCountry.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.TextBoxCountry.Location = New System.Drawing.Point(192, 176)
		Me.TextBoxCountry.Name = "TextBoxCountry"
		Me.TextBoxCountry.ReadOnly = True
		Me.TextBoxCountry.Size = New System.Drawing.Size(160, 19)
		Me.TextBoxCountry.TabIndex = 19
		'
		'Label8
		'
		Me.Label8.AutoSize = True
		Me.Label8.Location = New System.Drawing.Point(131, 176)
		Me.Label8.Name = "Label8"
		Me.Label8.Size = New System.Drawing.Size(45, 12)
		Me.Label8.TabIndex = 18
		Me.Label8.Text = "Country"
		Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'TextBoxUri
		'
		Me.TextBoxUri.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.TextBoxUri.Location = New System.Drawing.Point(192, 80)
		Me.TextBoxUri.Name = "TextBoxUri"
		Me.TextBoxUri.ReadOnly = True
		Me.TextBoxUri.Size = New System.Drawing.Size(160, 19)
		Me.TextBoxUri.TabIndex = 11
		'
		'Label2
		'
		Me.Label2.AutoSize = True
		Me.Label2.Location = New System.Drawing.Point(152, 80)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(24, 12)
		Me.Label2.TabIndex = 10
		Me.Label2.Text = "URI"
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
		'Label12
		'
		Me.Label12.AutoSize = True
		Me.Label12.Location = New System.Drawing.Point(16, 8)
		Me.Label12.Name = "Label12"
		Me.Label12.Size = New System.Drawing.Size(77, 12)
		Me.Label12.TabIndex = 0
		Me.Label12.Text = "Auth Endpoint"
		Me.Label12.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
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
		'TextBoxLocale
		'
		Me.TextBoxLocale.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.TextBoxLocale.Location = New System.Drawing.Point(192, 200)
		Me.TextBoxLocale.Name = "TextBoxLocale"
		Me.TextBoxLocale.ReadOnly = True
		Me.TextBoxLocale.Size = New System.Drawing.Size(160, 19)
		Me.TextBoxLocale.TabIndex = 19
		'
		'Label9
		'
		Me.Label9.AutoSize = True
		Me.Label9.Location = New System.Drawing.Point(131, 200)
		Me.Label9.Name = "Label9"
		Me.Label9.Size = New System.Drawing.Size(38, 12)
		Me.Label9.TabIndex = 18
		Me.Label9.Text = "Locale"
		Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'DropBoxConnectionTestForm
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(362, 370)
		Me.Controls.Add(Me.ContentUriResolvedCheck)
		Me.Controls.Add(Me.OAuthUriCheckBox)
		Me.Controls.Add(Me.ApiUriCheckBox)
		Me.Controls.Add(Me.Label9)
		Me.Controls.Add(Me.Label8)
		Me.Controls.Add(Me.Label7)
		Me.Controls.Add(Me.Label6)
		Me.Controls.Add(Me.Label3)
		Me.Controls.Add(Me.Label2)
		Me.Controls.Add(Me.Label5)
		Me.Controls.Add(Me.Label12)
		Me.Controls.Add(Me.OAuthUriTextBox)
		Me.Controls.Add(Me.Label4)
		Me.Controls.Add(Me.ApiUriTextBox)
		Me.Controls.Add(Me.Label1)
		Me.Controls.Add(Me.TextBoxLocale)
		Me.Controls.Add(Me.TextBoxCountry)
		Me.Controls.Add(Me.TextBoxUID)
		Me.Controls.Add(Me.TextBoxEMail)
		Me.Controls.Add(Me.TextBoxName)
		Me.Controls.Add(Me.TextBoxUri)
		Me.Controls.Add(Me.ContentUriTextBox)
		Me.Controls.Add(Me.DetailTextBox)
		Me.Controls.Add(Me.OKButton)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.MinimumSize = New System.Drawing.Size(378, 408)
		Me.Name = "DropBoxConnectionTestForm"
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "Connection Test"
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents OKButton As System.Windows.Forms.Button
	Friend WithEvents Timer1 As System.Windows.Forms.Timer
	Friend WithEvents DetailTextBox As System.Windows.Forms.TextBox
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents ContentUriTextBox As System.Windows.Forms.TextBox
	Friend WithEvents Label5 As System.Windows.Forms.Label
	Friend WithEvents ApiUriCheckBox As System.Windows.Forms.CheckBox
	Friend WithEvents Label4 As System.Windows.Forms.Label
	Friend WithEvents ApiUriTextBox As System.Windows.Forms.TextBox
	Friend WithEvents ContentUriResolvedCheck As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxName As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TextBoxEMail As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents TextBoxUID As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents TextBoxCountry As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents TextBoxUri As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents OAuthUriTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents OAuthUriCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxLocale As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
End Class
