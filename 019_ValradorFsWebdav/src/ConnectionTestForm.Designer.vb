<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ConnectionTestForm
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
        Me.components = New System.ComponentModel.Container()
        Me.OPTIONSCheck = New System.Windows.Forms.CheckBox()
        Me.DAVClass1Check = New System.Windows.Forms.CheckBox()
        Me.DAVClass2Check = New System.Windows.Forms.CheckBox()
        Me.ResolveDNSCheck = New System.Windows.Forms.CheckBox()
        Me.UriTextBox = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.ValidURICheck = New System.Windows.Forms.CheckBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.HTTP11Check = New System.Windows.Forms.CheckBox()
        Me.PROPFINDCheck = New System.Windows.Forms.CheckBox()
        Me.OPTIONSAuthText = New System.Windows.Forms.TextBox()
        Me.PROPFINDAuthText = New System.Windows.Forms.TextBox()
        Me.DetailTextBox = New System.Windows.Forms.TextBox()
        Me.CertAvailCheckBox = New System.Windows.Forms.CheckBox()
        Me.CertChainCheckBox = New System.Windows.Forms.CheckBox()
        Me.CertNameCheckBox = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TextBoxSSLVersion = New System.Windows.Forms.TextBox()
        Me.DAVClass3Check = New System.Windows.Forms.CheckBox()
        Me.MethodsTextBox = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'OPTIONSCheck
        '
        Me.OPTIONSCheck.AutoCheck = False
        Me.OPTIONSCheck.AutoSize = True
        Me.OPTIONSCheck.Location = New System.Drawing.Point(16, 104)
        Me.OPTIONSCheck.Name = "OPTIONSCheck"
        Me.OPTIONSCheck.Size = New System.Drawing.Size(72, 16)
        Me.OPTIONSCheck.TabIndex = 5
        Me.OPTIONSCheck.Text = "OPTIONS"
        Me.OPTIONSCheck.UseVisualStyleBackColor = True
        '
        'DAVClass1Check
        '
        Me.DAVClass1Check.AutoCheck = False
        Me.DAVClass1Check.AutoSize = True
        Me.DAVClass1Check.Location = New System.Drawing.Point(32, 128)
        Me.DAVClass1Check.Name = "DAVClass1Check"
        Me.DAVClass1Check.Size = New System.Drawing.Size(89, 16)
        Me.DAVClass1Check.TabIndex = 7
        Me.DAVClass1Check.Text = "DAV class 1"
        Me.DAVClass1Check.UseVisualStyleBackColor = True
        '
        'DAVClass2Check
        '
        Me.DAVClass2Check.AutoCheck = False
        Me.DAVClass2Check.AutoSize = True
        Me.DAVClass2Check.Location = New System.Drawing.Point(32, 152)
        Me.DAVClass2Check.Name = "DAVClass2Check"
        Me.DAVClass2Check.Size = New System.Drawing.Size(89, 16)
        Me.DAVClass2Check.TabIndex = 8
        Me.DAVClass2Check.Text = "DAV class 2"
        Me.DAVClass2Check.UseVisualStyleBackColor = True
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
        'OKButton
        '
        Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.OKButton.Location = New System.Drawing.Point(312, 314)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(72, 24)
        Me.OKButton.TabIndex = 16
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
        'HTTP11Check
        '
        Me.HTTP11Check.AutoCheck = False
        Me.HTTP11Check.AutoSize = True
        Me.HTTP11Check.Location = New System.Drawing.Point(16, 80)
        Me.HTTP11Check.Name = "HTTP11Check"
        Me.HTTP11Check.Size = New System.Drawing.Size(73, 16)
        Me.HTTP11Check.TabIndex = 4
        Me.HTTP11Check.Text = "HTTP/1.1"
        Me.HTTP11Check.UseVisualStyleBackColor = True
        '
        'PROPFINDCheck
        '
        Me.PROPFINDCheck.AutoCheck = False
        Me.PROPFINDCheck.AutoSize = True
        Me.PROPFINDCheck.Location = New System.Drawing.Point(16, 200)
        Me.PROPFINDCheck.Name = "PROPFINDCheck"
        Me.PROPFINDCheck.Size = New System.Drawing.Size(80, 16)
        Me.PROPFINDCheck.TabIndex = 12
        Me.PROPFINDCheck.Text = "PROPFIND"
        Me.PROPFINDCheck.UseVisualStyleBackColor = True
        '
        'OPTIONSAuthText
        '
        Me.OPTIONSAuthText.Location = New System.Drawing.Point(104, 104)
        Me.OPTIONSAuthText.Name = "OPTIONSAuthText"
        Me.OPTIONSAuthText.ReadOnly = True
        Me.OPTIONSAuthText.Size = New System.Drawing.Size(104, 19)
        Me.OPTIONSAuthText.TabIndex = 6
        '
        'PROPFINDAuthText
        '
        Me.PROPFINDAuthText.Location = New System.Drawing.Point(104, 200)
        Me.PROPFINDAuthText.Name = "PROPFINDAuthText"
        Me.PROPFINDAuthText.ReadOnly = True
        Me.PROPFINDAuthText.Size = New System.Drawing.Size(104, 19)
        Me.PROPFINDAuthText.TabIndex = 13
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
        Me.DetailTextBox.TabIndex = 15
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
        Me.GroupBox1.TabIndex = 14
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
        'DAVClass3Check
        '
        Me.DAVClass3Check.AutoCheck = False
        Me.DAVClass3Check.AutoSize = True
        Me.DAVClass3Check.Location = New System.Drawing.Point(32, 176)
        Me.DAVClass3Check.Name = "DAVClass3Check"
        Me.DAVClass3Check.Size = New System.Drawing.Size(89, 16)
        Me.DAVClass3Check.TabIndex = 9
        Me.DAVClass3Check.Text = "DAV class 3"
        Me.DAVClass3Check.UseVisualStyleBackColor = True
        '
        'MethodsTextBox
        '
        Me.MethodsTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MethodsTextBox.Location = New System.Drawing.Point(152, 176)
        Me.MethodsTextBox.Name = "MethodsTextBox"
        Me.MethodsTextBox.ReadOnly = True
        Me.MethodsTextBox.Size = New System.Drawing.Size(232, 19)
        Me.MethodsTextBox.TabIndex = 11
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(152, 160)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(48, 12)
        Me.Label2.TabIndex = 10
        Me.Label2.Text = "Methods"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ConnectionTestForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(392, 346)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.MethodsTextBox)
        Me.Controls.Add(Me.DAVClass3Check)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.DetailTextBox)
        Me.Controls.Add(Me.PROPFINDAuthText)
        Me.Controls.Add(Me.OPTIONSAuthText)
        Me.Controls.Add(Me.DAVClass2Check)
        Me.Controls.Add(Me.DAVClass1Check)
        Me.Controls.Add(Me.OPTIONSCheck)
        Me.Controls.Add(Me.PROPFINDCheck)
        Me.Controls.Add(Me.HTTP11Check)
        Me.Controls.Add(Me.ValidURICheck)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.UriTextBox)
        Me.Controls.Add(Me.ResolveDNSCheck)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(408, 384)
        Me.Name = "ConnectionTestForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Connection Test"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OPTIONSCheck As System.Windows.Forms.CheckBox
    Friend WithEvents DAVClass1Check As System.Windows.Forms.CheckBox
    Friend WithEvents DAVClass2Check As System.Windows.Forms.CheckBox
    Friend WithEvents ResolveDNSCheck As System.Windows.Forms.CheckBox
    Friend WithEvents UriTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents ValidURICheck As System.Windows.Forms.CheckBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents HTTP11Check As System.Windows.Forms.CheckBox
    Friend WithEvents PROPFINDCheck As System.Windows.Forms.CheckBox
    Friend WithEvents OPTIONSAuthText As System.Windows.Forms.TextBox
    Friend WithEvents PROPFINDAuthText As System.Windows.Forms.TextBox
    Friend WithEvents DetailTextBox As System.Windows.Forms.TextBox
    Friend WithEvents CertAvailCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents CertChainCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents CertNameCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents DAVClass3Check As System.Windows.Forms.CheckBox
    Friend WithEvents MethodsTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TextBoxSSLVersion As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
End Class
