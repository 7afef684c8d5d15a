<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ErrorPromptForm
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
        Me.m_CancelButton = New System.Windows.Forms.Button()
        Me.RetryButton = New System.Windows.Forms.Button()
        Me.IgnoreButton = New System.Windows.Forms.Button()
        Me.DescLabel = New System.Windows.Forms.Label()
        Me.IgnoreAllButton = New System.Windows.Forms.Button()
        Me.MessageLabel = New System.Windows.Forms.Label()
        Me.DescTextBox = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TargetTextBox = New System.Windows.Forms.TextBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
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
        Me.RetryButton.Location = New System.Drawing.Point(184, 152)
        Me.RetryButton.Name = "RetryButton"
        Me.RetryButton.Size = New System.Drawing.Size(96, 24)
        Me.RetryButton.TabIndex = 7
        Me.RetryButton.Text = "Retry"
        Me.RetryButton.UseVisualStyleBackColor = True
        '
        'IgnoreButton
        '
        Me.IgnoreButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.IgnoreButton.Location = New System.Drawing.Point(104, 152)
        Me.IgnoreButton.Name = "IgnoreButton"
        Me.IgnoreButton.Size = New System.Drawing.Size(72, 25)
        Me.IgnoreButton.TabIndex = 6
        Me.IgnoreButton.Text = "Ignore"
        Me.IgnoreButton.UseVisualStyleBackColor = True
        '
        'DescLabel
        '
        Me.DescLabel.AutoSize = True
        Me.DescLabel.Location = New System.Drawing.Point(8, 80)
        Me.DescLabel.Name = "DescLabel"
        Me.DescLabel.Size = New System.Drawing.Size(65, 12)
        Me.DescLabel.TabIndex = 3
        Me.DescLabel.Text = "Description:"
        '
        'IgnoreAllButton
        '
        Me.IgnoreAllButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.IgnoreAllButton.Location = New System.Drawing.Point(24, 152)
        Me.IgnoreAllButton.Name = "IgnoreAllButton"
        Me.IgnoreAllButton.Size = New System.Drawing.Size(72, 24)
        Me.IgnoreAllButton.TabIndex = 5
        Me.IgnoreAllButton.Text = "Ignore All"
        Me.IgnoreAllButton.UseVisualStyleBackColor = True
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
        'DescTextBox
        '
        Me.DescTextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DescTextBox.Location = New System.Drawing.Point(8, 96)
        Me.DescTextBox.Multiline = True
        Me.DescTextBox.Name = "DescTextBox"
        Me.DescTextBox.ReadOnly = True
        Me.DescTextBox.Size = New System.Drawing.Size(352, 48)
        Me.DescTextBox.TabIndex = 4
        Me.DescTextBox.TabStop = False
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
        'Timer1
        '
        '
        'ErrorPromptForm
        '
        Me.AcceptButton = Me.RetryButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.m_CancelButton
        Me.ClientSize = New System.Drawing.Size(368, 184)
        Me.Controls.Add(Me.TargetTextBox)
        Me.Controls.Add(Me.RetryButton)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.m_CancelButton)
        Me.Controls.Add(Me.DescTextBox)
        Me.Controls.Add(Me.DescLabel)
        Me.Controls.Add(Me.MessageLabel)
        Me.Controls.Add(Me.IgnoreButton)
        Me.Controls.Add(Me.IgnoreAllButton)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(384, 222)
        Me.Name = "ErrorPromptForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Error"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents m_CancelButton As System.Windows.Forms.Button
    Friend WithEvents IgnoreButton As System.Windows.Forms.Button
    Friend WithEvents DescLabel As System.Windows.Forms.Label
    Friend WithEvents IgnoreAllButton As System.Windows.Forms.Button
    Friend WithEvents MessageLabel As System.Windows.Forms.Label
    Friend WithEvents DescTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TargetTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Private WithEvents RetryButton As System.Windows.Forms.Button
End Class
