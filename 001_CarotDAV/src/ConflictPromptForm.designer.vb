<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConflictPromptForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.OverwriteRadio = New System.Windows.Forms.RadioButton
        Me.OverwriteNewerRadio = New System.Windows.Forms.RadioButton
        Me.SkipRadio = New System.Windows.Forms.RadioButton
        Me.SourceTextBox = New System.Windows.Forms.TextBox
        Me.m_CancelButton = New System.Windows.Forms.Button
        Me.OKButton = New System.Windows.Forms.Button
        Me.IntegrateRadio = New System.Windows.Forms.RadioButton
        Me.DeleteRadio = New System.Windows.Forms.RadioButton
        Me.ToAllCheck = New System.Windows.Forms.CheckBox
        Me.RetryButton = New System.Windows.Forms.Button
        Me.DestinationTextBox = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.MessageTextBox = New System.Windows.Forms.TextBox
        Me.ChangeNameRadio = New System.Windows.Forms.RadioButton
        Me.ResumeRadio = New System.Windows.Forms.RadioButton
        Me.DestInfoTextBox = New System.Windows.Forms.TextBox
        Me.SourceInfoTextBox = New System.Windows.Forms.TextBox
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'OverwriteRadio
        '
        Me.OverwriteRadio.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.OverwriteRadio.AutoSize = True
        Me.OverwriteRadio.Location = New System.Drawing.Point(8, 216)
        Me.OverwriteRadio.Name = "OverwriteRadio"
        Me.OverwriteRadio.Size = New System.Drawing.Size(92, 16)
        Me.OverwriteRadio.TabIndex = 7
        Me.OverwriteRadio.TabStop = True
        Me.OverwriteRadio.Text = "Overwrite (&O)"
        Me.OverwriteRadio.UseVisualStyleBackColor = True
        '
        'OverwriteNewerRadio
        '
        Me.OverwriteNewerRadio.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.OverwriteNewerRadio.AutoSize = True
        Me.OverwriteNewerRadio.Location = New System.Drawing.Point(8, 240)
        Me.OverwriteNewerRadio.Name = "OverwriteNewerRadio"
        Me.OverwriteNewerRadio.Size = New System.Drawing.Size(137, 16)
        Me.OverwriteNewerRadio.TabIndex = 8
        Me.OverwriteNewerRadio.TabStop = True
        Me.OverwriteNewerRadio.Text = "Overwrite if newer (&N)"
        Me.OverwriteNewerRadio.UseVisualStyleBackColor = True
        '
        'SkipRadio
        '
        Me.SkipRadio.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.SkipRadio.AutoSize = True
        Me.SkipRadio.Location = New System.Drawing.Point(168, 240)
        Me.SkipRadio.Name = "SkipRadio"
        Me.SkipRadio.Size = New System.Drawing.Size(64, 16)
        Me.SkipRadio.TabIndex = 12
        Me.SkipRadio.TabStop = True
        Me.SkipRadio.Text = "Skip (&S)"
        Me.SkipRadio.UseVisualStyleBackColor = True
        '
        'SourceTextBox
        '
        Me.SourceTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SourceTextBox.Location = New System.Drawing.Point(8, 48)
        Me.SourceTextBox.Multiline = True
        Me.SourceTextBox.Name = "SourceTextBox"
        Me.SourceTextBox.ReadOnly = True
        Me.SourceTextBox.Size = New System.Drawing.Size(312, 40)
        Me.SourceTextBox.TabIndex = 2
        Me.SourceTextBox.TabStop = False
        '
        'm_CancelButton
        '
        Me.m_CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.m_CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.m_CancelButton.Location = New System.Drawing.Point(248, 352)
        Me.m_CancelButton.Name = "m_CancelButton"
        Me.m_CancelButton.Size = New System.Drawing.Size(72, 24)
        Me.m_CancelButton.TabIndex = 17
        Me.m_CancelButton.Text = "Cancel All"
        Me.m_CancelButton.UseVisualStyleBackColor = True
        '
        'OKButton
        '
        Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKButton.Location = New System.Drawing.Point(168, 352)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(72, 24)
        Me.OKButton.TabIndex = 16
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'IntegrateRadio
        '
        Me.IntegrateRadio.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.IntegrateRadio.AutoSize = True
        Me.IntegrateRadio.Location = New System.Drawing.Point(168, 216)
        Me.IntegrateRadio.Name = "IntegrateRadio"
        Me.IntegrateRadio.Size = New System.Drawing.Size(83, 16)
        Me.IntegrateRadio.TabIndex = 11
        Me.IntegrateRadio.TabStop = True
        Me.IntegrateRadio.Text = "Integrate (&I)"
        Me.IntegrateRadio.UseVisualStyleBackColor = True
        '
        'DeleteRadio
        '
        Me.DeleteRadio.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.DeleteRadio.AutoSize = True
        Me.DeleteRadio.Location = New System.Drawing.Point(8, 288)
        Me.DeleteRadio.Name = "DeleteRadio"
        Me.DeleteRadio.Size = New System.Drawing.Size(127, 16)
        Me.DeleteRadio.TabIndex = 10
        Me.DeleteRadio.TabStop = True
        Me.DeleteRadio.Text = "Delete and write (&D)"
        Me.DeleteRadio.UseVisualStyleBackColor = True
        '
        'ToAllCheck
        '
        Me.ToAllCheck.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ToAllCheck.AutoSize = True
        Me.ToAllCheck.Location = New System.Drawing.Point(8, 320)
        Me.ToAllCheck.Name = "ToAllCheck"
        Me.ToAllCheck.Size = New System.Drawing.Size(73, 16)
        Me.ToAllCheck.TabIndex = 14
        Me.ToAllCheck.Text = "To all (&A)"
        Me.ToAllCheck.UseVisualStyleBackColor = True
        '
        'RetryButton
        '
        Me.RetryButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RetryButton.Location = New System.Drawing.Point(64, 352)
        Me.RetryButton.Name = "RetryButton"
        Me.RetryButton.Size = New System.Drawing.Size(96, 24)
        Me.RetryButton.TabIndex = 15
        Me.RetryButton.Text = "Retry"
        Me.RetryButton.UseVisualStyleBackColor = True
        '
        'DestinationTextBox
        '
        Me.DestinationTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DestinationTextBox.Location = New System.Drawing.Point(8, 136)
        Me.DestinationTextBox.Multiline = True
        Me.DestinationTextBox.Name = "DestinationTextBox"
        Me.DestinationTextBox.ReadOnly = True
        Me.DestinationTextBox.Size = New System.Drawing.Size(312, 40)
        Me.DestinationTextBox.TabIndex = 5
        Me.DestinationTextBox.TabStop = False
        '
        'Label1
        '
        Me.Label1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 32)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(40, 12)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Source"
        '
        'Label2
        '
        Me.Label2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(8, 120)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(63, 12)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Destination"
        '
        'MessageTextBox
        '
        Me.MessageTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MessageTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.MessageTextBox.Location = New System.Drawing.Point(8, 8)
        Me.MessageTextBox.Name = "MessageTextBox"
        Me.MessageTextBox.ReadOnly = True
        Me.MessageTextBox.Size = New System.Drawing.Size(312, 12)
        Me.MessageTextBox.TabIndex = 0
        Me.MessageTextBox.TabStop = False
        Me.MessageTextBox.Text = "Message"
        '
        'ChangeNameRadio
        '
        Me.ChangeNameRadio.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ChangeNameRadio.AutoSize = True
        Me.ChangeNameRadio.Location = New System.Drawing.Point(168, 264)
        Me.ChangeNameRadio.Name = "ChangeNameRadio"
        Me.ChangeNameRadio.Size = New System.Drawing.Size(114, 16)
        Me.ChangeNameRadio.TabIndex = 13
        Me.ChangeNameRadio.TabStop = True
        Me.ChangeNameRadio.Text = "Change Name (&C)"
        Me.ChangeNameRadio.UseVisualStyleBackColor = True
        '
        'ResumeRadio
        '
        Me.ResumeRadio.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ResumeRadio.AutoSize = True
        Me.ResumeRadio.Location = New System.Drawing.Point(8, 264)
        Me.ResumeRadio.Name = "ResumeRadio"
        Me.ResumeRadio.Size = New System.Drawing.Size(136, 16)
        Me.ResumeRadio.TabIndex = 9
        Me.ResumeRadio.TabStop = True
        Me.ResumeRadio.Text = "Resume if smaller (&R)"
        Me.ResumeRadio.UseVisualStyleBackColor = True
        '
        'DestInfoTextBox
        '
        Me.DestInfoTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DestInfoTextBox.Location = New System.Drawing.Point(136, 176)
        Me.DestInfoTextBox.Multiline = True
        Me.DestInfoTextBox.Name = "DestInfoTextBox"
        Me.DestInfoTextBox.ReadOnly = True
        Me.DestInfoTextBox.Size = New System.Drawing.Size(184, 32)
        Me.DestInfoTextBox.TabIndex = 6
        Me.DestInfoTextBox.TabStop = False
        Me.DestInfoTextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'SourceInfoTextBox
        '
        Me.SourceInfoTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SourceInfoTextBox.Location = New System.Drawing.Point(136, 88)
        Me.SourceInfoTextBox.Multiline = True
        Me.SourceInfoTextBox.Name = "SourceInfoTextBox"
        Me.SourceInfoTextBox.ReadOnly = True
        Me.SourceInfoTextBox.Size = New System.Drawing.Size(184, 32)
        Me.SourceInfoTextBox.TabIndex = 3
        Me.SourceInfoTextBox.TabStop = False
        Me.SourceInfoTextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Timer1
        '
        '
        'ConflictPromptForm
        '
        Me.AcceptButton = Me.OKButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.m_CancelButton
        Me.ClientSize = New System.Drawing.Size(328, 384)
        Me.Controls.Add(Me.DestInfoTextBox)
        Me.Controls.Add(Me.SourceInfoTextBox)
        Me.Controls.Add(Me.ResumeRadio)
        Me.Controls.Add(Me.ChangeNameRadio)
        Me.Controls.Add(Me.MessageTextBox)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.DestinationTextBox)
        Me.Controls.Add(Me.RetryButton)
        Me.Controls.Add(Me.ToAllCheck)
        Me.Controls.Add(Me.DeleteRadio)
        Me.Controls.Add(Me.IntegrateRadio)
        Me.Controls.Add(Me.m_CancelButton)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.SourceTextBox)
        Me.Controls.Add(Me.SkipRadio)
        Me.Controls.Add(Me.OverwriteNewerRadio)
        Me.Controls.Add(Me.OverwriteRadio)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(344, 422)
        Me.Name = "ConflictPromptForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Confliction"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OverwriteRadio As System.Windows.Forms.RadioButton
    Friend WithEvents OverwriteNewerRadio As System.Windows.Forms.RadioButton
    Friend WithEvents SkipRadio As System.Windows.Forms.RadioButton
    Friend WithEvents SourceTextBox As System.Windows.Forms.TextBox
    Friend WithEvents m_CancelButton As System.Windows.Forms.Button
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents IntegrateRadio As System.Windows.Forms.RadioButton
    Friend WithEvents DeleteRadio As System.Windows.Forms.RadioButton
    Friend WithEvents ToAllCheck As System.Windows.Forms.CheckBox
    Friend WithEvents RetryButton As System.Windows.Forms.Button
    Friend WithEvents DestinationTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents MessageTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ChangeNameRadio As System.Windows.Forms.RadioButton
    Friend WithEvents ResumeRadio As System.Windows.Forms.RadioButton
    Friend WithEvents DestInfoTextBox As System.Windows.Forms.TextBox
    Friend WithEvents SourceInfoTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer

End Class
