<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GoogledriveConnectionTestForm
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
        Me.ApiUriTextBox = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.OAuthApiUriResolvedCheck = New System.Windows.Forms.CheckBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.OAuthApiUriTextBox = New System.Windows.Forms.TextBox()
        Me.ApiUriResolvedCheck = New System.Windows.Forms.CheckBox()
        Me.TextBoxName = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TextBoxEMail = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.TextBoxQTrash = New System.Windows.Forms.TextBox()
        Me.TextBoxQUsed = New System.Windows.Forms.TextBox()
        Me.TextBoxQTotal = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'OKButton
        '
        Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.OKButton.Location = New System.Drawing.Point(369, 376)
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
        Me.DetailTextBox.Location = New System.Drawing.Point(16, 264)
        Me.DetailTextBox.Multiline = True
        Me.DetailTextBox.Name = "DetailTextBox"
        Me.DetailTextBox.ReadOnly = True
        Me.DetailTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.DetailTextBox.Size = New System.Drawing.Size(425, 102)
        Me.DetailTextBox.TabIndex = 17
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 40)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(42, 12)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "API Uri"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ApiUriTextBox
        '
        Me.ApiUriTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ApiUriTextBox.Location = New System.Drawing.Point(192, 40)
        Me.ApiUriTextBox.Name = "ApiUriTextBox"
        Me.ApiUriTextBox.ReadOnly = True
        Me.ApiUriTextBox.Size = New System.Drawing.Size(247, 19)
        Me.ApiUriTextBox.TabIndex = 5
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(16, 88)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(70, 12)
        Me.Label5.TabIndex = 6
        Me.Label5.Text = "Account info"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'OAuthApiUriResolvedCheck
        '
        Me.OAuthApiUriResolvedCheck.AutoCheck = False
        Me.OAuthApiUriResolvedCheck.AutoSize = True
        Me.OAuthApiUriResolvedCheck.Location = New System.Drawing.Point(112, 16)
        Me.OAuthApiUriResolvedCheck.Name = "OAuthApiUriResolvedCheck"
        Me.OAuthApiUriResolvedCheck.Size = New System.Drawing.Size(71, 16)
        Me.OAuthApiUriResolvedCheck.TabIndex = 1
        Me.OAuthApiUriResolvedCheck.Text = "Resolved"
        Me.OAuthApiUriResolvedCheck.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(16, 16)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(78, 12)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "OAuth API Uri"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'OAuthApiUriTextBox
        '
        Me.OAuthApiUriTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OAuthApiUriTextBox.Location = New System.Drawing.Point(192, 16)
        Me.OAuthApiUriTextBox.Name = "OAuthApiUriTextBox"
        Me.OAuthApiUriTextBox.ReadOnly = True
        Me.OAuthApiUriTextBox.Size = New System.Drawing.Size(247, 19)
        Me.OAuthApiUriTextBox.TabIndex = 2
        '
        'ApiUriResolvedCheck
        '
        Me.ApiUriResolvedCheck.AutoCheck = False
        Me.ApiUriResolvedCheck.AutoSize = True
        Me.ApiUriResolvedCheck.Location = New System.Drawing.Point(112, 40)
        Me.ApiUriResolvedCheck.Name = "ApiUriResolvedCheck"
        Me.ApiUriResolvedCheck.Size = New System.Drawing.Size(71, 16)
        Me.ApiUriResolvedCheck.TabIndex = 4
        Me.ApiUriResolvedCheck.Text = "Resolved"
        Me.ApiUriResolvedCheck.UseVisualStyleBackColor = True
        '
        'TextBoxName
        '
        Me.TextBoxName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxName.Location = New System.Drawing.Point(192, 88)
        Me.TextBoxName.Name = "TextBoxName"
        Me.TextBoxName.ReadOnly = True
        Me.TextBoxName.Size = New System.Drawing.Size(247, 19)
        Me.TextBoxName.TabIndex = 8
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(152, 88)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(34, 12)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Name"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'TextBoxEMail
        '
        Me.TextBoxEMail.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxEMail.Location = New System.Drawing.Point(192, 112)
        Me.TextBoxEMail.Name = "TextBoxEMail"
        Me.TextBoxEMail.ReadOnly = True
        Me.TextBoxEMail.Size = New System.Drawing.Size(247, 19)
        Me.TextBoxEMail.TabIndex = 10
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(153, 112)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(33, 12)
        Me.Label6.TabIndex = 9
        Me.Label6.Text = "Email"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(152, 184)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(34, 12)
        Me.Label11.TabIndex = 15
        Me.Label11.Text = "Trash"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(111, 160)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(75, 12)
        Me.Label10.TabIndex = 13
        Me.Label10.Text = "Used In Drive"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(156, 136)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(30, 12)
        Me.Label9.TabIndex = 11
        Me.Label9.Text = "Limit"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'TextBoxQTrash
        '
        Me.TextBoxQTrash.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxQTrash.Location = New System.Drawing.Point(192, 184)
        Me.TextBoxQTrash.Name = "TextBoxQTrash"
        Me.TextBoxQTrash.ReadOnly = True
        Me.TextBoxQTrash.Size = New System.Drawing.Size(247, 19)
        Me.TextBoxQTrash.TabIndex = 16
        '
        'TextBoxQUsed
        '
        Me.TextBoxQUsed.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxQUsed.Location = New System.Drawing.Point(192, 160)
        Me.TextBoxQUsed.Name = "TextBoxQUsed"
        Me.TextBoxQUsed.ReadOnly = True
        Me.TextBoxQUsed.Size = New System.Drawing.Size(247, 19)
        Me.TextBoxQUsed.TabIndex = 14
        '
        'TextBoxQTotal
        '
        Me.TextBoxQTotal.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxQTotal.Location = New System.Drawing.Point(192, 136)
        Me.TextBoxQTotal.Name = "TextBoxQTotal"
        Me.TextBoxQTotal.ReadOnly = True
        Me.TextBoxQTotal.Size = New System.Drawing.Size(247, 19)
        Me.TextBoxQTotal.TabIndex = 12
        '
        'GoogledriveConnectionTestForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(449, 408)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.TextBoxQTrash)
        Me.Controls.Add(Me.TextBoxQUsed)
        Me.Controls.Add(Me.TextBoxQTotal)
        Me.Controls.Add(Me.ApiUriResolvedCheck)
        Me.Controls.Add(Me.OAuthApiUriResolvedCheck)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.OAuthApiUriTextBox)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TextBoxEMail)
        Me.Controls.Add(Me.TextBoxName)
        Me.Controls.Add(Me.ApiUriTextBox)
        Me.Controls.Add(Me.DetailTextBox)
        Me.Controls.Add(Me.OKButton)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(378, 384)
        Me.Name = "GoogledriveConnectionTestForm"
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
    Friend WithEvents ApiUriTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents OAuthApiUriResolvedCheck As System.Windows.Forms.CheckBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents OAuthApiUriTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ApiUriResolvedCheck As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxName As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TextBoxEMail As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label11 As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents Label9 As Label
    Friend WithEvents TextBoxQTrash As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxQUsed As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxQTotal As System.Windows.Forms.TextBox
End Class
