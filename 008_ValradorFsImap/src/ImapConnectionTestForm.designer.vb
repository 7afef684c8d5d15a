<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ImapConnectionTestForm
    Inherits System.Windows.Forms.Form

    'Form は dispose をオーバーライドしてコンポーネントの一覧をクリーンアップします。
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
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Label1 = New System.Windows.Forms.Label
        Me.UriTextBox = New System.Windows.Forms.TextBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.CertChainCheckBox = New System.Windows.Forms.CheckBox
        Me.CertAvailCheckBox = New System.Windows.Forms.CheckBox
        Me.CertNameCheckBox = New System.Windows.Forms.CheckBox
        Me.DetailTextBox = New System.Windows.Forms.TextBox
        Me.CapabilityDescTextBox = New System.Windows.Forms.TextBox
        Me.LISTCheck = New System.Windows.Forms.CheckBox
        Me.CapabilityCheck = New System.Windows.Forms.CheckBox
        Me.ValidURICheck = New System.Windows.Forms.CheckBox
        Me.OKButton = New System.Windows.Forms.Button
        Me.ResolveDNSCheck = New System.Windows.Forms.CheckBox
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Timer1
        '
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(24, 12)
        Me.Label1.TabIndex = 38
        Me.Label1.Text = "URI"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'UriTextBox
        '
        Me.UriTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UriTextBox.Location = New System.Drawing.Point(44, 8)
        Me.UriTextBox.Name = "UriTextBox"
        Me.UriTextBox.ReadOnly = True
        Me.UriTextBox.Size = New System.Drawing.Size(271, 19)
        Me.UriTextBox.TabIndex = 37
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.CertChainCheckBox)
        Me.GroupBox1.Controls.Add(Me.CertAvailCheckBox)
        Me.GroupBox1.Controls.Add(Me.CertNameCheckBox)
        Me.GroupBox1.Location = New System.Drawing.Point(220, 32)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(128, 96)
        Me.GroupBox1.TabIndex = 36
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Server Certificate"
        '
        'CertChainCheckBox
        '
        Me.CertChainCheckBox.AutoCheck = False
        Me.CertChainCheckBox.AutoSize = True
        Me.CertChainCheckBox.Location = New System.Drawing.Point(8, 24)
        Me.CertChainCheckBox.Name = "CertChainCheckBox"
        Me.CertChainCheckBox.Size = New System.Drawing.Size(53, 16)
        Me.CertChainCheckBox.TabIndex = 21
        Me.CertChainCheckBox.Text = "Chain"
        Me.CertChainCheckBox.UseVisualStyleBackColor = True
        '
        'CertAvailCheckBox
        '
        Me.CertAvailCheckBox.AutoCheck = False
        Me.CertAvailCheckBox.AutoSize = True
        Me.CertAvailCheckBox.Location = New System.Drawing.Point(8, 72)
        Me.CertAvailCheckBox.Name = "CertAvailCheckBox"
        Me.CertAvailCheckBox.Size = New System.Drawing.Size(81, 16)
        Me.CertAvailCheckBox.TabIndex = 22
        Me.CertAvailCheckBox.Text = "Availabitily"
        Me.CertAvailCheckBox.UseVisualStyleBackColor = True
        '
        'CertNameCheckBox
        '
        Me.CertNameCheckBox.AutoCheck = False
        Me.CertNameCheckBox.AutoSize = True
        Me.CertNameCheckBox.Location = New System.Drawing.Point(8, 48)
        Me.CertNameCheckBox.Name = "CertNameCheckBox"
        Me.CertNameCheckBox.Size = New System.Drawing.Size(53, 16)
        Me.CertNameCheckBox.TabIndex = 20
        Me.CertNameCheckBox.Text = "Name"
        Me.CertNameCheckBox.UseVisualStyleBackColor = True
        '
        'DetailTextBox
        '
        Me.DetailTextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DetailTextBox.Location = New System.Drawing.Point(12, 232)
        Me.DetailTextBox.Multiline = True
        Me.DetailTextBox.Name = "DetailTextBox"
        Me.DetailTextBox.ReadOnly = True
        Me.DetailTextBox.Size = New System.Drawing.Size(338, 75)
        Me.DetailTextBox.TabIndex = 35
        '
        'CapabilityDescTextBox
        '
        Me.CapabilityDescTextBox.Location = New System.Drawing.Point(28, 104)
        Me.CapabilityDescTextBox.Multiline = True
        Me.CapabilityDescTextBox.Name = "CapabilityDescTextBox"
        Me.CapabilityDescTextBox.ReadOnly = True
        Me.CapabilityDescTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.CapabilityDescTextBox.Size = New System.Drawing.Size(184, 96)
        Me.CapabilityDescTextBox.TabIndex = 34
        '
        'LISTCheck
        '
        Me.LISTCheck.AutoCheck = False
        Me.LISTCheck.AutoSize = True
        Me.LISTCheck.Location = New System.Drawing.Point(12, 208)
        Me.LISTCheck.Name = "LISTCheck"
        Me.LISTCheck.Size = New System.Drawing.Size(47, 16)
        Me.LISTCheck.TabIndex = 29
        Me.LISTCheck.Text = "LIST"
        Me.LISTCheck.UseVisualStyleBackColor = True
        '
        'CapabilityCheck
        '
        Me.CapabilityCheck.AutoCheck = False
        Me.CapabilityCheck.AutoSize = True
        Me.CapabilityCheck.Location = New System.Drawing.Point(12, 80)
        Me.CapabilityCheck.Name = "CapabilityCheck"
        Me.CapabilityCheck.Size = New System.Drawing.Size(89, 16)
        Me.CapabilityCheck.TabIndex = 33
        Me.CapabilityCheck.Text = "CAPABILITY"
        Me.CapabilityCheck.UseVisualStyleBackColor = True
        '
        'ValidURICheck
        '
        Me.ValidURICheck.AutoCheck = False
        Me.ValidURICheck.AutoSize = True
        Me.ValidURICheck.Location = New System.Drawing.Point(12, 32)
        Me.ValidURICheck.Name = "ValidURICheck"
        Me.ValidURICheck.Size = New System.Drawing.Size(73, 16)
        Me.ValidURICheck.TabIndex = 32
        Me.ValidURICheck.Text = "Valid URI"
        Me.ValidURICheck.UseVisualStyleBackColor = True
        '
        'OKButton
        '
        Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.OKButton.Location = New System.Drawing.Point(278, 315)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(72, 24)
        Me.OKButton.TabIndex = 31
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'ResolveDNSCheck
        '
        Me.ResolveDNSCheck.AutoCheck = False
        Me.ResolveDNSCheck.AutoSize = True
        Me.ResolveDNSCheck.Location = New System.Drawing.Point(12, 56)
        Me.ResolveDNSCheck.Name = "ResolveDNSCheck"
        Me.ResolveDNSCheck.Size = New System.Drawing.Size(92, 16)
        Me.ResolveDNSCheck.TabIndex = 30
        Me.ResolveDNSCheck.Text = "Resolve DNS"
        Me.ResolveDNSCheck.UseVisualStyleBackColor = True
        '
        'ImapConnectionTestForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(362, 347)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.UriTextBox)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.DetailTextBox)
        Me.Controls.Add(Me.CapabilityDescTextBox)
        Me.Controls.Add(Me.LISTCheck)
        Me.Controls.Add(Me.CapabilityCheck)
        Me.Controls.Add(Me.ValidURICheck)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.ResolveDNSCheck)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(378, 384)
        Me.Name = "ImapConnectionTestForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Connection Test"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents UriTextBox As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents CertChainCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents CertAvailCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents CertNameCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents DetailTextBox As System.Windows.Forms.TextBox
    Friend WithEvents CapabilityDescTextBox As System.Windows.Forms.TextBox
    Friend WithEvents LISTCheck As System.Windows.Forms.CheckBox
    Friend WithEvents CapabilityCheck As System.Windows.Forms.CheckBox
    Friend WithEvents ValidURICheck As System.Windows.Forms.CheckBox
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents ResolveDNSCheck As System.Windows.Forms.CheckBox
End Class
