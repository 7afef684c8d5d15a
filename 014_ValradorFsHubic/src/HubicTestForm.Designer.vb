<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HubicTestForm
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

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.OKButton = New System.Windows.Forms.Button
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.DetailTextBox = New System.Windows.Forms.TextBox
        Me.TokenEndpointResolvedCheck = New System.Windows.Forms.CheckBox
        Me.AuthEndpointResolvedCheck = New System.Windows.Forms.CheckBox
        Me.AuthEndpointTextBox = New System.Windows.Forms.TextBox
        Me.TokenEndpointTextBox = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.RedirectUriTextBox = New System.Windows.Forms.TextBox
        Me.RedirectUriResolvedCheckBox = New System.Windows.Forms.CheckBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.ApiUriTextBox = New System.Windows.Forms.TextBox
        Me.ApiUriResolvedCheckBox = New System.Windows.Forms.CheckBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.AccountInfoCheckBox = New System.Windows.Forms.CheckBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.FileApiCredentialCheckBox = New System.Windows.Forms.CheckBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'OKButton
        '
        Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.OKButton.Location = New System.Drawing.Point(385, 337)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(72, 24)
        Me.OKButton.TabIndex = 16
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'DetailTextBox
        '
        Me.DetailTextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DetailTextBox.Location = New System.Drawing.Point(16, 160)
        Me.DetailTextBox.Multiline = True
        Me.DetailTextBox.Name = "DetailTextBox"
        Me.DetailTextBox.ReadOnly = True
        Me.DetailTextBox.Size = New System.Drawing.Size(441, 169)
        Me.DetailTextBox.TabIndex = 15
        '
        'TokenEndpointResolvedCheck
        '
        Me.TokenEndpointResolvedCheck.AutoCheck = False
        Me.TokenEndpointResolvedCheck.AutoSize = True
        Me.TokenEndpointResolvedCheck.Location = New System.Drawing.Point(160, 32)
        Me.TokenEndpointResolvedCheck.Name = "TokenEndpointResolvedCheck"
        Me.TokenEndpointResolvedCheck.Size = New System.Drawing.Size(71, 16)
        Me.TokenEndpointResolvedCheck.TabIndex = 19
        Me.TokenEndpointResolvedCheck.Text = "Resolved"
        Me.TokenEndpointResolvedCheck.UseVisualStyleBackColor = True
        '
        'AuthEndpointResolvedCheck
        '
        Me.AuthEndpointResolvedCheck.AutoCheck = False
        Me.AuthEndpointResolvedCheck.AutoSize = True
        Me.AuthEndpointResolvedCheck.Location = New System.Drawing.Point(160, 8)
        Me.AuthEndpointResolvedCheck.Name = "AuthEndpointResolvedCheck"
        Me.AuthEndpointResolvedCheck.Size = New System.Drawing.Size(71, 16)
        Me.AuthEndpointResolvedCheck.TabIndex = 17
        Me.AuthEndpointResolvedCheck.Text = "Resolved"
        Me.AuthEndpointResolvedCheck.UseVisualStyleBackColor = True
        '
        'AuthEndpointTextBox
        '
        Me.AuthEndpointTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AuthEndpointTextBox.Location = New System.Drawing.Point(240, 8)
        Me.AuthEndpointTextBox.Name = "AuthEndpointTextBox"
        Me.AuthEndpointTextBox.ReadOnly = True
        Me.AuthEndpointTextBox.Size = New System.Drawing.Size(216, 19)
        Me.AuthEndpointTextBox.TabIndex = 18
        '
        'TokenEndpointTextBox
        '
        Me.TokenEndpointTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TokenEndpointTextBox.Location = New System.Drawing.Point(240, 32)
        Me.TokenEndpointTextBox.Name = "TokenEndpointTextBox"
        Me.TokenEndpointTextBox.ReadOnly = True
        Me.TokenEndpointTextBox.Size = New System.Drawing.Size(216, 19)
        Me.TokenEndpointTextBox.TabIndex = 20
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(8, 32)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(113, 12)
        Me.Label4.TabIndex = 21
        Me.Label4.Text = "OAuthTokenEndPoint"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(106, 12)
        Me.Label1.TabIndex = 21
        Me.Label1.Text = "OAuthAuthEndPoint"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'RedirectUriTextBox
        '
        Me.RedirectUriTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RedirectUriTextBox.Location = New System.Drawing.Point(240, 56)
        Me.RedirectUriTextBox.Name = "RedirectUriTextBox"
        Me.RedirectUriTextBox.ReadOnly = True
        Me.RedirectUriTextBox.Size = New System.Drawing.Size(216, 19)
        Me.RedirectUriTextBox.TabIndex = 20
        '
        'RedirectUriResolvedCheckBox
        '
        Me.RedirectUriResolvedCheckBox.AutoCheck = False
        Me.RedirectUriResolvedCheckBox.AutoSize = True
        Me.RedirectUriResolvedCheckBox.Location = New System.Drawing.Point(160, 56)
        Me.RedirectUriResolvedCheckBox.Name = "RedirectUriResolvedCheckBox"
        Me.RedirectUriResolvedCheckBox.Size = New System.Drawing.Size(71, 16)
        Me.RedirectUriResolvedCheckBox.TabIndex = 19
        Me.RedirectUriResolvedCheckBox.Text = "Resolved"
        Me.RedirectUriResolvedCheckBox.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(8, 56)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(95, 12)
        Me.Label2.TabIndex = 21
        Me.Label2.Text = "OAuthRedirectUri"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ApiUriTextBox
        '
        Me.ApiUriTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ApiUriTextBox.Location = New System.Drawing.Point(240, 80)
        Me.ApiUriTextBox.Name = "ApiUriTextBox"
        Me.ApiUriTextBox.ReadOnly = True
        Me.ApiUriTextBox.Size = New System.Drawing.Size(216, 19)
        Me.ApiUriTextBox.TabIndex = 20
        '
        'ApiUriResolvedCheckBox
        '
        Me.ApiUriResolvedCheckBox.AutoCheck = False
        Me.ApiUriResolvedCheckBox.AutoSize = True
        Me.ApiUriResolvedCheckBox.Location = New System.Drawing.Point(160, 80)
        Me.ApiUriResolvedCheckBox.Name = "ApiUriResolvedCheckBox"
        Me.ApiUriResolvedCheckBox.Size = New System.Drawing.Size(71, 16)
        Me.ApiUriResolvedCheckBox.TabIndex = 19
        Me.ApiUriResolvedCheckBox.Text = "Resolved"
        Me.ApiUriResolvedCheckBox.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(8, 80)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(46, 12)
        Me.Label3.TabIndex = 21
        Me.Label3.Text = "API URI"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'AccountInfoCheckBox
        '
        Me.AccountInfoCheckBox.AutoCheck = False
        Me.AccountInfoCheckBox.AutoSize = True
        Me.AccountInfoCheckBox.Location = New System.Drawing.Point(160, 104)
        Me.AccountInfoCheckBox.Name = "AccountInfoCheckBox"
        Me.AccountInfoCheckBox.Size = New System.Drawing.Size(15, 14)
        Me.AccountInfoCheckBox.TabIndex = 19
        Me.AccountInfoCheckBox.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(8, 104)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(70, 12)
        Me.Label5.TabIndex = 21
        Me.Label5.Text = "Account Info"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FileApiCredentialCheckBox
        '
        Me.FileApiCredentialCheckBox.AutoCheck = False
        Me.FileApiCredentialCheckBox.AutoSize = True
        Me.FileApiCredentialCheckBox.Location = New System.Drawing.Point(160, 128)
        Me.FileApiCredentialCheckBox.Name = "FileApiCredentialCheckBox"
        Me.FileApiCredentialCheckBox.Size = New System.Drawing.Size(15, 14)
        Me.FileApiCredentialCheckBox.TabIndex = 19
        Me.FileApiCredentialCheckBox.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(8, 128)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(108, 12)
        Me.Label6.TabIndex = 21
        Me.Label6.Text = "File API Credentials"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'HubicTestForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(465, 369)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.FileApiCredentialCheckBox)
        Me.Controls.Add(Me.AccountInfoCheckBox)
        Me.Controls.Add(Me.ApiUriResolvedCheckBox)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.RedirectUriResolvedCheckBox)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.TokenEndpointResolvedCheck)
        Me.Controls.Add(Me.ApiUriTextBox)
        Me.Controls.Add(Me.AuthEndpointResolvedCheck)
        Me.Controls.Add(Me.RedirectUriTextBox)
        Me.Controls.Add(Me.AuthEndpointTextBox)
        Me.Controls.Add(Me.TokenEndpointTextBox)
        Me.Controls.Add(Me.DetailTextBox)
        Me.Controls.Add(Me.OKButton)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(408, 384)
        Me.Name = "HubicTestForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Connection Test"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents DetailTextBox As System.Windows.Forms.TextBox
    Friend WithEvents TokenEndpointResolvedCheck As System.Windows.Forms.CheckBox
    Friend WithEvents AuthEndpointResolvedCheck As System.Windows.Forms.CheckBox
    Friend WithEvents AuthEndpointTextBox As System.Windows.Forms.TextBox
    Friend WithEvents TokenEndpointTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents RedirectUriTextBox As System.Windows.Forms.TextBox
    Friend WithEvents RedirectUriResolvedCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ApiUriTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ApiUriResolvedCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents AccountInfoCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents FileApiCredentialCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Label6 As System.Windows.Forms.Label

End Class
