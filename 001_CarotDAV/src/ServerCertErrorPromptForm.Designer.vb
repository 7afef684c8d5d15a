<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ServerCertErrorPromptForm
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
        Me.m_CancelButton = New System.Windows.Forms.Button
        Me.RetryButton = New System.Windows.Forms.Button
        Me.IgnoreButton = New System.Windows.Forms.Button
        Me.MessageLabel = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.TargetTextBox = New System.Windows.Forms.TextBox
        Me.ChainErrorLabel = New System.Windows.Forms.Label
        Me.NameMismatchLabel = New System.Windows.Forms.Label
        Me.NotAvailableLabel = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'm_CancelButton
        '
        Me.m_CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.m_CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.m_CancelButton.Location = New System.Drawing.Point(288, 152)
        Me.m_CancelButton.Name = "m_CancelButton"
        Me.m_CancelButton.Size = New System.Drawing.Size(72, 24)
        Me.m_CancelButton.TabIndex = 8
        Me.m_CancelButton.Text = "Cancel"
        Me.m_CancelButton.UseVisualStyleBackColor = True
        '
        'RetryButton
        '
        Me.RetryButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RetryButton.Location = New System.Drawing.Point(208, 152)
        Me.RetryButton.Name = "RetryButton"
        Me.RetryButton.Size = New System.Drawing.Size(72, 24)
        Me.RetryButton.TabIndex = 7
        Me.RetryButton.Text = "Retry"
        Me.RetryButton.UseVisualStyleBackColor = True
        '
        'IgnoreButton
        '
        Me.IgnoreButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.IgnoreButton.Location = New System.Drawing.Point(128, 152)
        Me.IgnoreButton.Name = "IgnoreButton"
        Me.IgnoreButton.Size = New System.Drawing.Size(72, 25)
        Me.IgnoreButton.TabIndex = 6
        Me.IgnoreButton.Text = "Ignore"
        Me.IgnoreButton.UseVisualStyleBackColor = True
        '
        'MessageLabel
        '
        Me.MessageLabel.AutoSize = True
        Me.MessageLabel.Location = New System.Drawing.Point(8, 8)
        Me.MessageLabel.Name = "MessageLabel"
        Me.MessageLabel.Size = New System.Drawing.Size(79, 12)
        Me.MessageLabel.TabIndex = 0
        Me.MessageLabel.Text = "Error Message"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(38, 12)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Target"
        '
        'TargetTextBox
        '
        Me.TargetTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TargetTextBox.Location = New System.Drawing.Point(8, 40)
        Me.TargetTextBox.Multiline = True
        Me.TargetTextBox.Name = "TargetTextBox"
        Me.TargetTextBox.ReadOnly = True
        Me.TargetTextBox.Size = New System.Drawing.Size(352, 32)
        Me.TargetTextBox.TabIndex = 2
        Me.TargetTextBox.TabStop = False
        '
        'ChainErrorLabel
        '
        Me.ChainErrorLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ChainErrorLabel.Location = New System.Drawing.Point(32, 80)
        Me.ChainErrorLabel.Name = "ChainErrorLabel"
        Me.ChainErrorLabel.Size = New System.Drawing.Size(328, 16)
        Me.ChainErrorLabel.TabIndex = 3
        Me.ChainErrorLabel.Text = "-"
        '
        'NameMismatchLabel
        '
        Me.NameMismatchLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.NameMismatchLabel.Location = New System.Drawing.Point(32, 104)
        Me.NameMismatchLabel.Name = "NameMismatchLabel"
        Me.NameMismatchLabel.Size = New System.Drawing.Size(328, 16)
        Me.NameMismatchLabel.TabIndex = 4
        Me.NameMismatchLabel.Text = "-"
        '
        'NotAvailableLabel
        '
        Me.NotAvailableLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.NotAvailableLabel.Location = New System.Drawing.Point(32, 128)
        Me.NotAvailableLabel.Name = "NotAvailableLabel"
        Me.NotAvailableLabel.Size = New System.Drawing.Size(328, 16)
        Me.NotAvailableLabel.TabIndex = 5
        Me.NotAvailableLabel.Text = "-"
        '
        'ServerCertErrorPromptForm
        '
        Me.AcceptButton = Me.RetryButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.m_CancelButton
        Me.ClientSize = New System.Drawing.Size(368, 184)
        Me.Controls.Add(Me.NotAvailableLabel)
        Me.Controls.Add(Me.NameMismatchLabel)
        Me.Controls.Add(Me.ChainErrorLabel)
        Me.Controls.Add(Me.TargetTextBox)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.MessageLabel)
        Me.Controls.Add(Me.IgnoreButton)
        Me.Controls.Add(Me.m_CancelButton)
        Me.Controls.Add(Me.RetryButton)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(384, 221)
        Me.Name = "ServerCertErrorPromptForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Server Certificate Error"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents m_CancelButton As System.Windows.Forms.Button
    Friend WithEvents RetryButton As System.Windows.Forms.Button
    Friend WithEvents IgnoreButton As System.Windows.Forms.Button
    Friend WithEvents MessageLabel As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TargetTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ChainErrorLabel As System.Windows.Forms.Label
    Friend WithEvents NameMismatchLabel As System.Windows.Forms.Label
    Friend WithEvents NotAvailableLabel As System.Windows.Forms.Label
End Class
