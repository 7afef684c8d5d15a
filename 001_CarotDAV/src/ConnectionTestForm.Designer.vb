<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConnectionTestForm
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

    Friend WithEvents OPTIONSCheck As System.Windows.Forms.CheckBox
    Friend WithEvents DAVClass1Check As System.Windows.Forms.CheckBox
    Friend WithEvents DAVClass2Check As System.Windows.Forms.CheckBox
    Friend WithEvents ResolveDNSCheck As System.Windows.Forms.CheckBox
    Friend WithEvents UriTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents OKButton As System.Windows.Forms.Button

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ConnectionTestForm))
        Me.OPTIONSCheck = New System.Windows.Forms.CheckBox
        Me.DAVClass1Check = New System.Windows.Forms.CheckBox
        Me.DAVClass2Check = New System.Windows.Forms.CheckBox
        Me.ResolveDNSCheck = New System.Windows.Forms.CheckBox
        Me.UriTextBox = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.OKButton = New System.Windows.Forms.Button
        Me.ValidURICheck = New System.Windows.Forms.CheckBox
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.HTTP11Check = New System.Windows.Forms.CheckBox
        Me.PROPFINDCheck = New System.Windows.Forms.CheckBox
        Me.OPTIONSAuthText = New System.Windows.Forms.TextBox
        Me.PROPFINDAuthText = New System.Windows.Forms.TextBox
        Me.DetailTextBox = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'OPTIONSCheck
        '
        Me.OPTIONSCheck.AutoCheck = False
        Me.OPTIONSCheck.AutoSize = True
        Me.OPTIONSCheck.Location = New System.Drawing.Point(16, 128)
        Me.OPTIONSCheck.Name = "OPTIONSCheck"
        Me.OPTIONSCheck.Size = New System.Drawing.Size(72, 16)
        Me.OPTIONSCheck.TabIndex = 0
        Me.OPTIONSCheck.Text = "OPTIONS"
        Me.OPTIONSCheck.UseVisualStyleBackColor = True
        '
        'DAVClass1Check
        '
        Me.DAVClass1Check.AutoCheck = False
        Me.DAVClass1Check.AutoSize = True
        Me.DAVClass1Check.Location = New System.Drawing.Point(32, 152)
        Me.DAVClass1Check.Name = "DAVClass1Check"
        Me.DAVClass1Check.Size = New System.Drawing.Size(89, 16)
        Me.DAVClass1Check.TabIndex = 1
        Me.DAVClass1Check.Text = "DAV class 1"
        Me.DAVClass1Check.UseVisualStyleBackColor = True
        '
        'DAVClass2Check
        '
        Me.DAVClass2Check.AutoCheck = False
        Me.DAVClass2Check.AutoSize = True
        Me.DAVClass2Check.Location = New System.Drawing.Point(32, 176)
        Me.DAVClass2Check.Name = "DAVClass2Check"
        Me.DAVClass2Check.Size = New System.Drawing.Size(89, 16)
        Me.DAVClass2Check.TabIndex = 2
        Me.DAVClass2Check.Text = "DAV class 2"
        Me.DAVClass2Check.UseVisualStyleBackColor = True
        '
        'ResolveDNSCheck
        '
        Me.ResolveDNSCheck.AutoCheck = False
        Me.ResolveDNSCheck.AutoSize = True
        Me.ResolveDNSCheck.Location = New System.Drawing.Point(16, 80)
        Me.ResolveDNSCheck.Name = "ResolveDNSCheck"
        Me.ResolveDNSCheck.Size = New System.Drawing.Size(92, 16)
        Me.ResolveDNSCheck.TabIndex = 6
        Me.ResolveDNSCheck.Text = "Resolve DNS"
        Me.ResolveDNSCheck.UseVisualStyleBackColor = True
        '
        'UriTextBox
        '
        Me.UriTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UriTextBox.Location = New System.Drawing.Point(8, 24)
        Me.UriTextBox.Name = "UriTextBox"
        Me.UriTextBox.ReadOnly = True
        Me.UriTextBox.Size = New System.Drawing.Size(272, 19)
        Me.UriTextBox.TabIndex = 7
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(102, 12)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Check Host Ability"
        '
        'OKButton
        '
        Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.OKButton.Location = New System.Drawing.Point(208, 288)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(72, 24)
        Me.OKButton.TabIndex = 12
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'ValidURICheck
        '
        Me.ValidURICheck.AutoCheck = False
        Me.ValidURICheck.AutoSize = True
        Me.ValidURICheck.Location = New System.Drawing.Point(16, 56)
        Me.ValidURICheck.Name = "ValidURICheck"
        Me.ValidURICheck.Size = New System.Drawing.Size(73, 16)
        Me.ValidURICheck.TabIndex = 13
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
        Me.HTTP11Check.Location = New System.Drawing.Point(16, 104)
        Me.HTTP11Check.Name = "HTTP11Check"
        Me.HTTP11Check.Size = New System.Drawing.Size(73, 16)
        Me.HTTP11Check.TabIndex = 14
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
        Me.PROPFINDCheck.TabIndex = 15
        Me.PROPFINDCheck.Text = "PROPFIND"
        Me.PROPFINDCheck.UseVisualStyleBackColor = True
        '
        'OPTIONSAuthText
        '
        Me.OPTIONSAuthText.Location = New System.Drawing.Point(104, 128)
        Me.OPTIONSAuthText.Name = "OPTIONSAuthText"
        Me.OPTIONSAuthText.ReadOnly = True
        Me.OPTIONSAuthText.Size = New System.Drawing.Size(104, 19)
        Me.OPTIONSAuthText.TabIndex = 16
        '
        'PROPFINDAuthText
        '
        Me.PROPFINDAuthText.Location = New System.Drawing.Point(104, 200)
        Me.PROPFINDAuthText.Name = "PROPFINDAuthText"
        Me.PROPFINDAuthText.ReadOnly = True
        Me.PROPFINDAuthText.Size = New System.Drawing.Size(104, 19)
        Me.PROPFINDAuthText.TabIndex = 18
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
        Me.DetailTextBox.Size = New System.Drawing.Size(264, 48)
        Me.DetailTextBox.TabIndex = 19
        '
        'ConnectionTestForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(288, 320)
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
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(304, 325)
        Me.Name = "ConnectionTestForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Connection Test"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ValidURICheck As System.Windows.Forms.CheckBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents HTTP11Check As System.Windows.Forms.CheckBox
    Friend WithEvents PROPFINDCheck As System.Windows.Forms.CheckBox
    Friend WithEvents OPTIONSAuthText As System.Windows.Forms.TextBox
    Friend WithEvents PROPFINDAuthText As System.Windows.Forms.TextBox
    Friend WithEvents DetailTextBox As System.Windows.Forms.TextBox
End Class
