<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SugarSyncConnectionTestForm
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
        Me.components = New System.ComponentModel.Container()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.DetailTextBox = New System.Windows.Forms.TextBox()
        Me.CheckBoxApiUri = New System.Windows.Forms.CheckBox()
        Me.TextBoxApiUri = New System.Windows.Forms.TextBox()
        Me.TextBoxUserName = New System.Windows.Forms.TextBox()
        Me.TextBoxNickname = New System.Windows.Forms.TextBox()
        Me.TextBoxQLimit = New System.Windows.Forms.TextBox()
        Me.TextBoxQUsage = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'OKButton
        '
        Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.OKButton.Location = New System.Drawing.Point(369, 328)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(72, 24)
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
        Me.DetailTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.DetailTextBox.Size = New System.Drawing.Size(425, 160)
        '
        'CheckBoxApiUri
        '
        Me.CheckBoxApiUri.AutoCheck = False
        Me.CheckBoxApiUri.AutoSize = True
        Me.CheckBoxApiUri.Location = New System.Drawing.Point(112, 8)
        Me.CheckBoxApiUri.Name = "CheckBoxApiUri"
        Me.CheckBoxApiUri.Text = "Resolved"
        Me.CheckBoxApiUri.UseVisualStyleBackColor = True
        '
        'Rows: a label and a read-only text box each
        '
        Dim rows() As System.Windows.Forms.TextBox = {Me.TextBoxApiUri, Me.TextBoxUserName, Me.TextBoxNickname, Me.TextBoxQLimit, Me.TextBoxQUsage}
        Dim titles() As String = {"API Uri", "User Name", "Nickname", "Quota Limit", "Quota Usage"}
        For i As Integer = 0 To rows.Length - 1
            Dim y As Integer = If(i = 0, 8, 16 + 24 * i)
            Dim lbl As New System.Windows.Forms.Label()
            lbl.AutoSize = True
            lbl.Location = New System.Drawing.Point(16, y)
            lbl.Text = titles(i)
            Me.Controls.Add(lbl)
            rows(i).Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            rows(i).Location = New System.Drawing.Point(192, y)
            rows(i).ReadOnly = True
            rows(i).Size = New System.Drawing.Size(247, 19)
            Me.Controls.Add(rows(i))
        Next
        '
        'SugarSyncConnectionTestForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(449, 360)
        Me.Controls.Add(Me.CheckBoxApiUri)
        Me.Controls.Add(Me.DetailTextBox)
        Me.Controls.Add(Me.OKButton)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(378, 336)
        Me.Name = "SugarSyncConnectionTestForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Connection Test"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents DetailTextBox As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxApiUri As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxApiUri As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxUserName As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxNickname As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxQLimit As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxQUsage As System.Windows.Forms.TextBox

End Class
