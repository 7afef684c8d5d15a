<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SwiftTestForm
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
        Me.RequestTokenCheck = New System.Windows.Forms.CheckBox()
        Me.AuthEndpointResolvedCheck = New System.Windows.Forms.CheckBox()
        Me.AuthEndpointTextBox = New System.Windows.Forms.TextBox()
        Me.SwiftEndpointTextBox = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SwiftEndpointResolvedCheckBox = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TokenTextBox = New System.Windows.Forms.TextBox()
        Me.ExpiresTextBox = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.TextBoxRealSwiftEndoPoint = New System.Windows.Forms.TextBox()
        Me.CheckBoxContainerListing = New System.Windows.Forms.CheckBox()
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
        'Timer1
        '
        '
        'DetailTextBox
        '
        Me.DetailTextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DetailTextBox.Location = New System.Drawing.Point(16, 208)
        Me.DetailTextBox.Multiline = True
        Me.DetailTextBox.Name = "DetailTextBox"
        Me.DetailTextBox.ReadOnly = True
        Me.DetailTextBox.Size = New System.Drawing.Size(441, 121)
        Me.DetailTextBox.TabIndex = 15
        '
        'RequestTokenCheck
        '
        Me.RequestTokenCheck.AutoCheck = False
        Me.RequestTokenCheck.AutoSize = True
        Me.RequestTokenCheck.Location = New System.Drawing.Point(160, 40)
        Me.RequestTokenCheck.Name = "RequestTokenCheck"
        Me.RequestTokenCheck.Size = New System.Drawing.Size(15, 14)
        Me.RequestTokenCheck.TabIndex = 19
        Me.RequestTokenCheck.UseVisualStyleBackColor = True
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
        'SwiftEndpointTextBox
        '
        Me.SwiftEndpointTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SwiftEndpointTextBox.Location = New System.Drawing.Point(240, 64)
        Me.SwiftEndpointTextBox.Name = "SwiftEndpointTextBox"
        Me.SwiftEndpointTextBox.ReadOnly = True
        Me.SwiftEndpointTextBox.Size = New System.Drawing.Size(216, 19)
        Me.SwiftEndpointTextBox.TabIndex = 20
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(8, 40)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(82, 12)
        Me.Label4.TabIndex = 21
        Me.Label4.Text = "Request Token"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(77, 12)
        Me.Label1.TabIndex = 21
        Me.Label1.Text = "Auth Endpoint"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SwiftEndpointResolvedCheckBox
        '
        Me.SwiftEndpointResolvedCheckBox.AutoCheck = False
        Me.SwiftEndpointResolvedCheckBox.AutoSize = True
        Me.SwiftEndpointResolvedCheckBox.Location = New System.Drawing.Point(160, 144)
        Me.SwiftEndpointResolvedCheckBox.Name = "SwiftEndpointResolvedCheckBox"
        Me.SwiftEndpointResolvedCheckBox.Size = New System.Drawing.Size(71, 16)
        Me.SwiftEndpointResolvedCheckBox.TabIndex = 19
        Me.SwiftEndpointResolvedCheckBox.Text = "Resolved"
        Me.SwiftEndpointResolvedCheckBox.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(8, 144)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(79, 12)
        Me.Label2.TabIndex = 21
        Me.Label2.Text = "Swift Endpoint"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TokenTextBox
        '
        Me.TokenTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TokenTextBox.Location = New System.Drawing.Point(240, 88)
        Me.TokenTextBox.Name = "TokenTextBox"
        Me.TokenTextBox.ReadOnly = True
        Me.TokenTextBox.Size = New System.Drawing.Size(216, 19)
        Me.TokenTextBox.TabIndex = 20
        '
        'ExpiresTextBox
        '
        Me.ExpiresTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ExpiresTextBox.Location = New System.Drawing.Point(240, 112)
        Me.ExpiresTextBox.Name = "ExpiresTextBox"
        Me.ExpiresTextBox.ReadOnly = True
        Me.ExpiresTextBox.Size = New System.Drawing.Size(216, 19)
        Me.ExpiresTextBox.TabIndex = 20
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(136, 88)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(36, 12)
        Me.Label7.TabIndex = 21
        Me.Label7.Text = "Token"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(136, 112)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(43, 12)
        Me.Label8.TabIndex = 21
        Me.Label8.Text = "Expires"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(136, 64)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(80, 12)
        Me.Label9.TabIndex = 21
        Me.Label9.Text = "Swift EndPoint"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TextBoxRealSwiftEndoPoint
        '
        Me.TextBoxRealSwiftEndoPoint.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxRealSwiftEndoPoint.Location = New System.Drawing.Point(240, 144)
        Me.TextBoxRealSwiftEndoPoint.Name = "TextBoxRealSwiftEndoPoint"
        Me.TextBoxRealSwiftEndoPoint.ReadOnly = True
        Me.TextBoxRealSwiftEndoPoint.Size = New System.Drawing.Size(216, 19)
        Me.TextBoxRealSwiftEndoPoint.TabIndex = 20
        '
        'CheckBoxContainerListing
        '
        Me.CheckBoxContainerListing.AutoCheck = False
        Me.CheckBoxContainerListing.AutoSize = True
        Me.CheckBoxContainerListing.Location = New System.Drawing.Point(160, 176)
        Me.CheckBoxContainerListing.Name = "CheckBoxContainerListing"
        Me.CheckBoxContainerListing.Size = New System.Drawing.Size(111, 16)
        Me.CheckBoxContainerListing.TabIndex = 19
        Me.CheckBoxContainerListing.Text = "Container Listing"
        Me.CheckBoxContainerListing.UseVisualStyleBackColor = True
        '
        'SwiftTestForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(465, 369)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.CheckBoxContainerListing)
        Me.Controls.Add(Me.SwiftEndpointResolvedCheckBox)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.RequestTokenCheck)
        Me.Controls.Add(Me.AuthEndpointResolvedCheck)
        Me.Controls.Add(Me.AuthEndpointTextBox)
        Me.Controls.Add(Me.ExpiresTextBox)
        Me.Controls.Add(Me.TokenTextBox)
        Me.Controls.Add(Me.TextBoxRealSwiftEndoPoint)
        Me.Controls.Add(Me.SwiftEndpointTextBox)
        Me.Controls.Add(Me.DetailTextBox)
        Me.Controls.Add(Me.OKButton)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(408, 384)
        Me.Name = "SwiftTestForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Connection Test"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents DetailTextBox As System.Windows.Forms.TextBox
    Friend WithEvents RequestTokenCheck As System.Windows.Forms.CheckBox
    Friend WithEvents AuthEndpointResolvedCheck As System.Windows.Forms.CheckBox
    Friend WithEvents AuthEndpointTextBox As System.Windows.Forms.TextBox
    Friend WithEvents SwiftEndpointTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents SwiftEndpointResolvedCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TokenTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ExpiresTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents TextBoxRealSwiftEndoPoint As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxContainerListing As System.Windows.Forms.CheckBox
End Class
