<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FileConnectionSettingForm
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
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.GeneralTabPage = New System.Windows.Forms.TabPage()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SettingNameTextBox = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.URITextBox = New System.Windows.Forms.TextBox()
        Me.BrowseButton = New System.Windows.Forms.Button()
        Me.SpecialTabPage = New System.Windows.Forms.TabPage()
        Me.EncryptionCheck = New System.Windows.Forms.CheckBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.EncryptKeyTextBox = New System.Windows.Forms.TextBox()
        Me.HideUnencFileCheckBox = New System.Windows.Forms.CheckBox()
        Me.HideUnencDirCheckBox = New System.Windows.Forms.CheckBox()
        Me.AutoSplitCheckBox = New System.Windows.Forms.CheckBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.SplitSizeComboBox = New System.Windows.Forms.ComboBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.ComboBoxEscapeString = New System.Windows.Forms.ComboBox()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.m_CancelButton = New System.Windows.Forms.Button()
        Me.TabControl1.SuspendLayout()
        Me.GeneralTabPage.SuspendLayout()
        Me.SpecialTabPage.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.GeneralTabPage)
        Me.TabControl1.Controls.Add(Me.SpecialTabPage)
        Me.TabControl1.Location = New System.Drawing.Point(8, 8)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(322, 259)
        Me.TabControl1.TabIndex = 0
        '
        'GeneralTabPage
        '
        Me.GeneralTabPage.Controls.Add(Me.Label1)
        Me.GeneralTabPage.Controls.Add(Me.SettingNameTextBox)
        Me.GeneralTabPage.Controls.Add(Me.Label2)
        Me.GeneralTabPage.Controls.Add(Me.URITextBox)
        Me.GeneralTabPage.Controls.Add(Me.BrowseButton)
        Me.GeneralTabPage.Location = New System.Drawing.Point(4, 22)
        Me.GeneralTabPage.Name = "GeneralTabPage"
        Me.GeneralTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.GeneralTabPage.Size = New System.Drawing.Size(314, 233)
        Me.GeneralTabPage.TabIndex = 0
        Me.GeneralTabPage.Text = "General"
        Me.GeneralTabPage.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(4, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Setting Name"
        '
        'SettingNameTextBox
        '
        Me.SettingNameTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SettingNameTextBox.Location = New System.Drawing.Point(16, 26)
        Me.SettingNameTextBox.Name = "SettingNameTextBox"
        Me.SettingNameTextBox.Size = New System.Drawing.Size(280, 19)
        Me.SettingNameTextBox.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(4, 50)
        Me.Label2.Name = "Label2"
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Folder (path or file:///path/)"
        '
        'URITextBox
        '
        Me.URITextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.URITextBox.Location = New System.Drawing.Point(16, 66)
        Me.URITextBox.Name = "URITextBox"
        Me.URITextBox.Size = New System.Drawing.Size(248, 19)
        Me.URITextBox.TabIndex = 3
        '
        'BrowseButton
        '
        Me.BrowseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BrowseButton.Location = New System.Drawing.Point(268, 64)
        Me.BrowseButton.Name = "BrowseButton"
        Me.BrowseButton.Size = New System.Drawing.Size(28, 23)
        Me.BrowseButton.TabIndex = 4
        Me.BrowseButton.Text = "..."
        Me.BrowseButton.UseVisualStyleBackColor = True
        '
        'SpecialTabPage
        '
        Me.SpecialTabPage.Controls.Add(Me.EncryptionCheck)
        Me.SpecialTabPage.Controls.Add(Me.Label3)
        Me.SpecialTabPage.Controls.Add(Me.EncryptKeyTextBox)
        Me.SpecialTabPage.Controls.Add(Me.HideUnencFileCheckBox)
        Me.SpecialTabPage.Controls.Add(Me.HideUnencDirCheckBox)
        Me.SpecialTabPage.Controls.Add(Me.AutoSplitCheckBox)
        Me.SpecialTabPage.Controls.Add(Me.Label6)
        Me.SpecialTabPage.Controls.Add(Me.SplitSizeComboBox)
        Me.SpecialTabPage.Controls.Add(Me.Label9)
        Me.SpecialTabPage.Controls.Add(Me.Label7)
        Me.SpecialTabPage.Controls.Add(Me.ComboBoxEscapeString)
        Me.SpecialTabPage.Location = New System.Drawing.Point(4, 22)
        Me.SpecialTabPage.Name = "SpecialTabPage"
        Me.SpecialTabPage.Size = New System.Drawing.Size(314, 233)
        Me.SpecialTabPage.TabIndex = 1
        Me.SpecialTabPage.Text = "Special"
        Me.SpecialTabPage.UseVisualStyleBackColor = True
        '
        'EncryptionCheck
        '
        Me.EncryptionCheck.AutoSize = True
        Me.EncryptionCheck.Location = New System.Drawing.Point(8, 16)
        Me.EncryptionCheck.Name = "EncryptionCheck"
        Me.EncryptionCheck.TabIndex = 0
        Me.EncryptionCheck.Text = "Encryption"
        Me.EncryptionCheck.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(64, 40)
        Me.Label3.Name = "Label3"
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Key"
        '
        'EncryptKeyTextBox
        '
        Me.EncryptKeyTextBox.Location = New System.Drawing.Point(96, 40)
        Me.EncryptKeyTextBox.Name = "EncryptKeyTextBox"
        Me.EncryptKeyTextBox.Size = New System.Drawing.Size(120, 19)
        Me.EncryptKeyTextBox.TabIndex = 2
        Me.EncryptKeyTextBox.UseSystemPasswordChar = True
        '
        'HideUnencFileCheckBox
        '
        Me.HideUnencFileCheckBox.AutoSize = True
        Me.HideUnencFileCheckBox.Location = New System.Drawing.Point(96, 64)
        Me.HideUnencFileCheckBox.Name = "HideUnencFileCheckBox"
        Me.HideUnencFileCheckBox.TabIndex = 3
        Me.HideUnencFileCheckBox.Text = "Hide Unencrypted File"
        Me.HideUnencFileCheckBox.UseVisualStyleBackColor = True
        '
        'HideUnencDirCheckBox
        '
        Me.HideUnencDirCheckBox.AutoSize = True
        Me.HideUnencDirCheckBox.Location = New System.Drawing.Point(96, 80)
        Me.HideUnencDirCheckBox.Name = "HideUnencDirCheckBox"
        Me.HideUnencDirCheckBox.TabIndex = 4
        Me.HideUnencDirCheckBox.Text = "Hide Unencrypted Directory"
        Me.HideUnencDirCheckBox.UseVisualStyleBackColor = True
        '
        'AutoSplitCheckBox
        '
        Me.AutoSplitCheckBox.AutoSize = True
        Me.AutoSplitCheckBox.Location = New System.Drawing.Point(8, 112)
        Me.AutoSplitCheckBox.Name = "AutoSplitCheckBox"
        Me.AutoSplitCheckBox.TabIndex = 5
        Me.AutoSplitCheckBox.Text = "Auto Split/Combine Files"
        Me.AutoSplitCheckBox.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(24, 136)
        Me.Label6.Name = "Label6"
        Me.Label6.TabIndex = 6
        Me.Label6.Text = "greater than"
        '
        'SplitSizeComboBox
        '
        Me.SplitSizeComboBox.FormattingEnabled = True
        Me.SplitSizeComboBox.Items.AddRange(New Object() {"1", "2", "5", "10", "20", "50", "100", "200", "500"})
        Me.SplitSizeComboBox.Location = New System.Drawing.Point(96, 136)
        Me.SplitSizeComboBox.Name = "SplitSizeComboBox"
        Me.SplitSizeComboBox.Size = New System.Drawing.Size(121, 20)
        Me.SplitSizeComboBox.TabIndex = 7
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(224, 136)
        Me.Label9.Name = "Label9"
        Me.Label9.TabIndex = 8
        Me.Label9.Text = "MiB"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(16, 184)
        Me.Label7.Name = "Label7"
        Me.Label7.TabIndex = 9
        Me.Label7.Text = "Escape String"
        '
        'ComboBoxEscapeString
        '
        Me.ComboBoxEscapeString.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxEscapeString.FormattingEnabled = True
        Me.ComboBoxEscapeString.Items.AddRange(New Object() {"^_", ":D", ";)", "T-T", "orz", "ノシ", "（´・ω・）"})
        Me.ComboBoxEscapeString.Location = New System.Drawing.Point(96, 184)
        Me.ComboBoxEscapeString.Name = "ComboBoxEscapeString"
        Me.ComboBoxEscapeString.Size = New System.Drawing.Size(121, 20)
        Me.ComboBoxEscapeString.TabIndex = 10
        '
        'OKButton
        '
        Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKButton.Location = New System.Drawing.Point(177, 273)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(72, 24)
        Me.OKButton.TabIndex = 1
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'm_CancelButton
        '
        Me.m_CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.m_CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.m_CancelButton.Location = New System.Drawing.Point(257, 273)
        Me.m_CancelButton.Name = "m_CancelButton"
        Me.m_CancelButton.Size = New System.Drawing.Size(72, 24)
        Me.m_CancelButton.TabIndex = 2
        Me.m_CancelButton.Text = "Cancel"
        Me.m_CancelButton.UseVisualStyleBackColor = True
        '
        'FileConnectionSettingForm
        '
        Me.AcceptButton = Me.OKButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.m_CancelButton
        Me.ClientSize = New System.Drawing.Size(337, 305)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.m_CancelButton)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(353, 343)
        Me.Name = "FileConnectionSettingForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Connection Setting"
        Me.TabControl1.ResumeLayout(False)
        Me.GeneralTabPage.ResumeLayout(False)
        Me.GeneralTabPage.PerformLayout()
        Me.SpecialTabPage.ResumeLayout(False)
        Me.SpecialTabPage.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents GeneralTabPage As System.Windows.Forms.TabPage
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents SettingNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents URITextBox As System.Windows.Forms.TextBox
    Friend WithEvents BrowseButton As System.Windows.Forms.Button
    Friend WithEvents SpecialTabPage As System.Windows.Forms.TabPage
    Friend WithEvents EncryptionCheck As System.Windows.Forms.CheckBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents EncryptKeyTextBox As System.Windows.Forms.TextBox
    Friend WithEvents HideUnencFileCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents HideUnencDirCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents AutoSplitCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents SplitSizeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents ComboBoxEscapeString As System.Windows.Forms.ComboBox
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents m_CancelButton As System.Windows.Forms.Button
End Class
