<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FtpConnectionTestForm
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
        Me.LISTCheck = New System.Windows.Forms.CheckBox
        Me.ResolveDNSCheck = New System.Windows.Forms.CheckBox
        Me.OKButton = New System.Windows.Forms.Button
        Me.ValidURICheck = New System.Windows.Forms.CheckBox
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.FEATCheck = New System.Windows.Forms.CheckBox
        Me.DetailTextBox = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.UriTextBox = New System.Windows.Forms.TextBox
        Me.FeatDescTextBox = New System.Windows.Forms.TextBox
        Me.UTF8Check = New System.Windows.Forms.CheckBox
        Me.ModeZCheck = New System.Windows.Forms.CheckBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.TextBoxSSLVersion = New System.Windows.Forms.TextBox
        Me.CertChainCheckBox = New System.Windows.Forms.CheckBox
        Me.CertAvailCheckBox = New System.Windows.Forms.CheckBox
        Me.CertNameCheckBox = New System.Windows.Forms.CheckBox
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'LISTCheck
        '
        Me.LISTCheck.AutoCheck = False
        Me.LISTCheck.AutoSize = True
        Me.LISTCheck.Location = New System.Drawing.Point(16, 208)
        Me.LISTCheck.Name = "LISTCheck"
        Me.LISTCheck.Size = New System.Drawing.Size(47, 16)
        Me.LISTCheck.TabIndex = 8
        Me.LISTCheck.Text = "LIST"
        Me.LISTCheck.UseVisualStyleBackColor = True
        '
        'ResolveDNSCheck
        '
        Me.ResolveDNSCheck.AutoCheck = False
        Me.ResolveDNSCheck.AutoSize = True
        Me.ResolveDNSCheck.Location = New System.Drawing.Point(16, 56)
        Me.ResolveDNSCheck.Name = "ResolveDNSCheck"
        Me.ResolveDNSCheck.Size = New System.Drawing.Size(92, 16)
        Me.ResolveDNSCheck.TabIndex = 3
        Me.ResolveDNSCheck.Text = "Resolve DNS"
        Me.ResolveDNSCheck.UseVisualStyleBackColor = True
        '
        'OKButton
        '
        Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.OKButton.Location = New System.Drawing.Point(312, 314)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(72, 24)
        Me.OKButton.TabIndex = 11
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'ValidURICheck
        '
        Me.ValidURICheck.AutoCheck = False
        Me.ValidURICheck.AutoSize = True
        Me.ValidURICheck.Location = New System.Drawing.Point(16, 32)
        Me.ValidURICheck.Name = "ValidURICheck"
        Me.ValidURICheck.Size = New System.Drawing.Size(73, 16)
        Me.ValidURICheck.TabIndex = 2
        Me.ValidURICheck.Text = "Valid URI"
        Me.ValidURICheck.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        '
        'FEATCheck
        '
        Me.FEATCheck.AutoCheck = False
        Me.FEATCheck.AutoSize = True
        Me.FEATCheck.Location = New System.Drawing.Point(16, 80)
        Me.FEATCheck.Name = "FEATCheck"
        Me.FEATCheck.Size = New System.Drawing.Size(53, 16)
        Me.FEATCheck.TabIndex = 4
        Me.FEATCheck.Text = "FEAT"
        Me.FEATCheck.UseVisualStyleBackColor = True
        '
        'DetailTextBox
        '
        Me.DetailTextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DetailTextBox.Location = New System.Drawing.Point(16, 232)
        Me.DetailTextBox.Multiline = True
        Me.DetailTextBox.Name = "DetailTextBox"
        Me.DetailTextBox.ReadOnly = True
        Me.DetailTextBox.Size = New System.Drawing.Size(368, 74)
        Me.DetailTextBox.TabIndex = 10
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(24, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "URI"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'UriTextBox
        '
        Me.UriTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UriTextBox.Location = New System.Drawing.Point(48, 8)
        Me.UriTextBox.Name = "UriTextBox"
        Me.UriTextBox.ReadOnly = True
        Me.UriTextBox.Size = New System.Drawing.Size(336, 19)
        Me.UriTextBox.TabIndex = 1
        '
        'FeatDescTextBox
        '
        Me.FeatDescTextBox.Location = New System.Drawing.Point(32, 104)
        Me.FeatDescTextBox.Multiline = True
        Me.FeatDescTextBox.Name = "FeatDescTextBox"
        Me.FeatDescTextBox.ReadOnly = True
        Me.FeatDescTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.FeatDescTextBox.Size = New System.Drawing.Size(176, 72)
        Me.FeatDescTextBox.TabIndex = 5
        '
        'UTF8Check
        '
        Me.UTF8Check.AutoCheck = False
        Me.UTF8Check.AutoSize = True
        Me.UTF8Check.Location = New System.Drawing.Point(16, 184)
        Me.UTF8Check.Name = "UTF8Check"
        Me.UTF8Check.Size = New System.Drawing.Size(112, 16)
        Me.UTF8Check.TabIndex = 6
        Me.UTF8Check.Text = "UTF8 negotiation"
        Me.UTF8Check.UseVisualStyleBackColor = True
        '
        'ModeZCheck
        '
        Me.ModeZCheck.AutoCheck = False
        Me.ModeZCheck.AutoSize = True
        Me.ModeZCheck.Location = New System.Drawing.Point(136, 184)
        Me.ModeZCheck.Name = "ModeZCheck"
        Me.ModeZCheck.Size = New System.Drawing.Size(62, 16)
        Me.ModeZCheck.TabIndex = 7
        Me.ModeZCheck.Text = "Mode Z"
        Me.ModeZCheck.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.TextBoxSSLVersion)
        Me.GroupBox1.Controls.Add(Me.CertChainCheckBox)
        Me.GroupBox1.Controls.Add(Me.CertAvailCheckBox)
        Me.GroupBox1.Controls.Add(Me.CertNameCheckBox)
        Me.GroupBox1.Location = New System.Drawing.Point(216, 32)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(168, 136)
        Me.GroupBox1.TabIndex = 15
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Security"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(8, 96)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(68, 12)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "SSL Version"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TextBoxSSLVersion
        '
        Me.TextBoxSSLVersion.Location = New System.Drawing.Point(8, 112)
        Me.TextBoxSSLVersion.Name = "TextBoxSSLVersion"
        Me.TextBoxSSLVersion.ReadOnly = True
        Me.TextBoxSSLVersion.Size = New System.Drawing.Size(152, 19)
        Me.TextBoxSSLVersion.TabIndex = 3
        '
        'CertChainCheckBox
        '
        Me.CertChainCheckBox.AutoCheck = False
        Me.CertChainCheckBox.AutoSize = True
        Me.CertChainCheckBox.Location = New System.Drawing.Point(8, 24)
        Me.CertChainCheckBox.Name = "CertChainCheckBox"
        Me.CertChainCheckBox.Size = New System.Drawing.Size(111, 16)
        Me.CertChainCheckBox.TabIndex = 0
        Me.CertChainCheckBox.Text = "Certificate Chain"
        Me.CertChainCheckBox.UseVisualStyleBackColor = True
        '
        'CertAvailCheckBox
        '
        Me.CertAvailCheckBox.AutoCheck = False
        Me.CertAvailCheckBox.AutoSize = True
        Me.CertAvailCheckBox.Location = New System.Drawing.Point(8, 72)
        Me.CertAvailCheckBox.Name = "CertAvailCheckBox"
        Me.CertAvailCheckBox.Size = New System.Drawing.Size(139, 16)
        Me.CertAvailCheckBox.TabIndex = 2
        Me.CertAvailCheckBox.Text = "Certificate Availabitily"
        Me.CertAvailCheckBox.UseVisualStyleBackColor = True
        '
        'CertNameCheckBox
        '
        Me.CertNameCheckBox.AutoCheck = False
        Me.CertNameCheckBox.AutoSize = True
        Me.CertNameCheckBox.Location = New System.Drawing.Point(8, 48)
        Me.CertNameCheckBox.Name = "CertNameCheckBox"
        Me.CertNameCheckBox.Size = New System.Drawing.Size(111, 16)
        Me.CertNameCheckBox.TabIndex = 1
        Me.CertNameCheckBox.Text = "Certificate Name"
        Me.CertNameCheckBox.UseVisualStyleBackColor = True
        '
        'FtpConnectionTestForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(392, 346)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.ModeZCheck)
        Me.Controls.Add(Me.UTF8Check)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.UriTextBox)
        Me.Controls.Add(Me.DetailTextBox)
        Me.Controls.Add(Me.FeatDescTextBox)
        Me.Controls.Add(Me.LISTCheck)
        Me.Controls.Add(Me.FEATCheck)
        Me.Controls.Add(Me.ValidURICheck)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.ResolveDNSCheck)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(408, 384)
        Me.Name = "FtpConnectionTestForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Connection Test"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LISTCheck As System.Windows.Forms.CheckBox
    Friend WithEvents ResolveDNSCheck As System.Windows.Forms.CheckBox
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents ValidURICheck As System.Windows.Forms.CheckBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents FEATCheck As System.Windows.Forms.CheckBox
    Friend WithEvents DetailTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents UriTextBox As System.Windows.Forms.TextBox
    Friend WithEvents FeatDescTextBox As System.Windows.Forms.TextBox
    Friend WithEvents UTF8Check As System.Windows.Forms.CheckBox
    Friend WithEvents ModeZCheck As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TextBoxSSLVersion As System.Windows.Forms.TextBox
    Friend WithEvents CertChainCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents CertAvailCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents CertNameCheckBox As System.Windows.Forms.CheckBox
End Class
