<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AboutForm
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

    Friend WithEvents lblSoftwareName As System.Windows.Forms.Label
    Friend WithEvents lblCopy As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents EnvironmentLabel As System.Windows.Forms.Label
    Friend WithEvents SupportLinkLabel As System.Windows.Forms.LinkLabel

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblSoftwareName = New System.Windows.Forms.Label
        Me.lblCopy = New System.Windows.Forms.Label
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.SupportLinkLabel = New System.Windows.Forms.LinkLabel
        Me.EnvironmentLabel = New System.Windows.Forms.Label
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblSoftwareName
        '
        Me.lblSoftwareName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSoftwareName.BackColor = System.Drawing.Color.Transparent
        Me.lblSoftwareName.ForeColor = System.Drawing.Color.Black
        Me.lblSoftwareName.Location = New System.Drawing.Point(8, 4)
        Me.lblSoftwareName.Name = "lblSoftwareName"
        Me.lblSoftwareName.Size = New System.Drawing.Size(238, 16)
        Me.lblSoftwareName.TabIndex = 0
        Me.lblSoftwareName.Text = "Software Name"
        '
        'lblCopy
        '
        Me.lblCopy.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCopy.BackColor = System.Drawing.Color.Transparent
        Me.lblCopy.ForeColor = System.Drawing.Color.Black
        Me.lblCopy.Location = New System.Drawing.Point(8, 24)
        Me.lblCopy.Name = "lblCopy"
        Me.lblCopy.Size = New System.Drawing.Size(238, 16)
        Me.lblCopy.TabIndex = 1
        Me.lblCopy.Text = "Copyright"
        '
        'PictureBox1
        '
        Me.PictureBox1.Cursor = System.Windows.Forms.Cursors.Hand
        Me.PictureBox1.Image = Global.CarotDAV.My.Resources.Resources.logo_w
        Me.PictureBox1.Location = New System.Drawing.Point(248, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(100, 82)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 5
        Me.PictureBox1.TabStop = False
        '
        'SupportLinkLabel
        '
        Me.SupportLinkLabel.ForeColor = System.Drawing.Color.Black
        Me.SupportLinkLabel.Location = New System.Drawing.Point(8, 44)
        Me.SupportLinkLabel.Name = "SupportLinkLabel"
        Me.SupportLinkLabel.Size = New System.Drawing.Size(104, 16)
        Me.SupportLinkLabel.TabIndex = 2
        Me.SupportLinkLabel.TabStop = True
        Me.SupportLinkLabel.Text = "Support URI"
        '
        'EnvironmentLabel
        '
        Me.EnvironmentLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.EnvironmentLabel.BackColor = System.Drawing.Color.Transparent
        Me.EnvironmentLabel.ForeColor = System.Drawing.Color.Black
        Me.EnvironmentLabel.Location = New System.Drawing.Point(8, 64)
        Me.EnvironmentLabel.Name = "EnvironmentLabel"
        Me.EnvironmentLabel.Size = New System.Drawing.Size(240, 16)
        Me.EnvironmentLabel.TabIndex = 6
        '
        'AboutForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(354, 82)
        Me.Controls.Add(Me.EnvironmentLabel)
        Me.Controls.Add(Me.SupportLinkLabel)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.lblCopy)
        Me.Controls.Add(Me.lblSoftwareName)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AboutForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "About"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
