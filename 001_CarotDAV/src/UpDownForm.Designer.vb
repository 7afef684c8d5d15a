<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UpDownForm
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.DescTextBox = New System.Windows.Forms.TextBox
        Me.CurrentProgressBar = New System.Windows.Forms.ProgressBar
        Me.CurrentLabel = New System.Windows.Forms.Label
        Me.TotalProgressBar = New System.Windows.Forms.ProgressBar
        Me.TotalLabel = New System.Windows.Forms.Label
        Me.StopAfterFileCheckBox = New System.Windows.Forms.CheckBox
        Me.m_CancelButton = New System.Windows.Forms.Button
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.AsyncCopy1 = New CarotDAV.AsyncCopy(Me.components)
        Me.SuspendLayout()
        '
        'DescTextBox
        '
        Me.DescTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DescTextBox.Location = New System.Drawing.Point(8, 8)
        Me.DescTextBox.Name = "DescTextBox"
        Me.DescTextBox.ReadOnly = True
        Me.DescTextBox.Size = New System.Drawing.Size(368, 19)
        Me.DescTextBox.TabIndex = 0
        '
        'CurrentProgressBar
        '
        Me.CurrentProgressBar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CurrentProgressBar.Location = New System.Drawing.Point(8, 32)
        Me.CurrentProgressBar.Maximum = 1000
        Me.CurrentProgressBar.Name = "CurrentProgressBar"
        Me.CurrentProgressBar.Size = New System.Drawing.Size(368, 16)
        Me.CurrentProgressBar.TabIndex = 1
        '
        'CurrentLabel
        '
        Me.CurrentLabel.AutoSize = True
        Me.CurrentLabel.Location = New System.Drawing.Point(8, 52)
        Me.CurrentLabel.Name = "CurrentLabel"
        Me.CurrentLabel.Size = New System.Drawing.Size(0, 12)
        Me.CurrentLabel.TabIndex = 2
        '
        'TotalProgressBar
        '
        Me.TotalProgressBar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TotalProgressBar.Location = New System.Drawing.Point(8, 72)
        Me.TotalProgressBar.Maximum = 1000
        Me.TotalProgressBar.Name = "TotalProgressBar"
        Me.TotalProgressBar.Size = New System.Drawing.Size(368, 16)
        Me.TotalProgressBar.TabIndex = 3
        '
        'TotalLabel
        '
        Me.TotalLabel.AutoSize = True
        Me.TotalLabel.Location = New System.Drawing.Point(8, 92)
        Me.TotalLabel.Name = "TotalLabel"
        Me.TotalLabel.Size = New System.Drawing.Size(0, 12)
        Me.TotalLabel.TabIndex = 4
        '
        'StopAfterFileCheckBox
        '
        Me.StopAfterFileCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.StopAfterFileCheckBox.AutoSize = True
        Me.StopAfterFileCheckBox.Location = New System.Drawing.Point(8, 120)
        Me.StopAfterFileCheckBox.Name = "StopAfterFileCheckBox"
        Me.StopAfterFileCheckBox.Size = New System.Drawing.Size(160, 16)
        Me.StopAfterFileCheckBox.TabIndex = 5
        Me.StopAfterFileCheckBox.Text = "Stop after the current file"
        Me.StopAfterFileCheckBox.UseVisualStyleBackColor = True
        '
        'm_CancelButton
        '
        Me.m_CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.m_CancelButton.Location = New System.Drawing.Point(304, 116)
        Me.m_CancelButton.Name = "m_CancelButton"
        Me.m_CancelButton.Size = New System.Drawing.Size(72, 24)
        Me.m_CancelButton.TabIndex = 6
        Me.m_CancelButton.Text = "Cancel"
        Me.m_CancelButton.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        Me.Timer1.Interval = 500
        '
        'UpDownForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 148)
        Me.Controls.Add(Me.m_CancelButton)
        Me.Controls.Add(Me.StopAfterFileCheckBox)
        Me.Controls.Add(Me.TotalLabel)
        Me.Controls.Add(Me.TotalProgressBar)
        Me.Controls.Add(Me.CurrentLabel)
        Me.Controls.Add(Me.CurrentProgressBar)
        Me.Controls.Add(Me.DescTextBox)
        Me.MinimumSize = New System.Drawing.Size(300, 180)
        Me.Name = "UpDownForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Transfer"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents DescTextBox As System.Windows.Forms.TextBox
    Friend WithEvents CurrentProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents CurrentLabel As System.Windows.Forms.Label
    Friend WithEvents TotalProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents TotalLabel As System.Windows.Forms.Label
    Friend WithEvents StopAfterFileCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents m_CancelButton As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents AsyncCopy1 As CarotDAV.AsyncCopy
End Class
