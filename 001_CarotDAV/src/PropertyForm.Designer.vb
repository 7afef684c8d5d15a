<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PropertyForm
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
        Me.OKButton = New System.Windows.Forms.Button
        Me.m_CancelButton = New System.Windows.Forms.Button
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.CheckBoxArchive = New System.Windows.Forms.CheckBox
        Me.CheckBoxDirectory = New System.Windows.Forms.CheckBox
        Me.CheckBoxSystem = New System.Windows.Forms.CheckBox
        Me.CheckBoxHidden = New System.Windows.Forms.CheckBox
        Me.CheckBoxReadOnly = New System.Windows.Forms.CheckBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.TextBoxLastAccessTime = New System.Windows.Forms.TextBox
        Me.TextBoxLastModifiedTime = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.TextBoxCreationTime = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.SizeTextBox = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.TextBoxName = New System.Windows.Forms.TextBox
        Me.UriTextBox = New System.Windows.Forms.TextBox
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.PropListView = New System.Windows.Forms.ListView
        Me.NameColumnHeader = New System.Windows.Forms.ColumnHeader
        Me.ValueColumnHeader = New System.Windows.Forms.ColumnHeader
        Me.StatusColumnHeader = New System.Windows.Forms.ColumnHeader
        Me.PropAddButton = New System.Windows.Forms.Button
        Me.PropDelButton = New System.Windows.Forms.Button
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.ElementValueTextBox = New System.Windows.Forms.TextBox
        Me.ElementNameTextBox = New System.Windows.Forms.TextBox
        Me.ApplyButton = New System.Windows.Forms.Button
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.SuspendLayout()
        '
        'OKButton
        '
        Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKButton.Location = New System.Drawing.Point(64, 303)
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
        Me.m_CancelButton.Location = New System.Drawing.Point(144, 303)
        Me.m_CancelButton.Name = "m_CancelButton"
        Me.m_CancelButton.Size = New System.Drawing.Size(72, 24)
        Me.m_CancelButton.TabIndex = 2
        Me.m_CancelButton.Text = "Cancel"
        Me.m_CancelButton.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(8, 8)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(288, 287)
        Me.TabControl1.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.CheckBoxArchive)
        Me.TabPage1.Controls.Add(Me.CheckBoxDirectory)
        Me.TabPage1.Controls.Add(Me.CheckBoxSystem)
        Me.TabPage1.Controls.Add(Me.CheckBoxHidden)
        Me.TabPage1.Controls.Add(Me.CheckBoxReadOnly)
        Me.TabPage1.Controls.Add(Me.Label7)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.Label5)
        Me.TabPage1.Controls.Add(Me.TextBoxLastAccessTime)
        Me.TabPage1.Controls.Add(Me.TextBoxLastModifiedTime)
        Me.TabPage1.Controls.Add(Me.Label4)
        Me.TabPage1.Controls.Add(Me.TextBoxCreationTime)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.SizeTextBox)
        Me.TabPage1.Controls.Add(Me.Label6)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.TextBoxName)
        Me.TabPage1.Controls.Add(Me.UriTextBox)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(280, 261)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "General"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'CheckBoxArchive
        '
        Me.CheckBoxArchive.AutoSize = True
        Me.CheckBoxArchive.Enabled = False
        Me.CheckBoxArchive.Location = New System.Drawing.Point(136, 232)
        Me.CheckBoxArchive.Name = "CheckBoxArchive"
        Me.CheckBoxArchive.Size = New System.Drawing.Size(63, 16)
        Me.CheckBoxArchive.TabIndex = 16
        Me.CheckBoxArchive.Text = "Archive"
        Me.CheckBoxArchive.UseVisualStyleBackColor = True
        '
        'CheckBoxDirectory
        '
        Me.CheckBoxDirectory.AutoSize = True
        Me.CheckBoxDirectory.Enabled = False
        Me.CheckBoxDirectory.Location = New System.Drawing.Point(136, 216)
        Me.CheckBoxDirectory.Name = "CheckBoxDirectory"
        Me.CheckBoxDirectory.Size = New System.Drawing.Size(71, 16)
        Me.CheckBoxDirectory.TabIndex = 15
        Me.CheckBoxDirectory.Text = "Directory"
        Me.CheckBoxDirectory.UseVisualStyleBackColor = True
        '
        'CheckBoxSystem
        '
        Me.CheckBoxSystem.AutoSize = True
        Me.CheckBoxSystem.Enabled = False
        Me.CheckBoxSystem.Location = New System.Drawing.Point(136, 200)
        Me.CheckBoxSystem.Name = "CheckBoxSystem"
        Me.CheckBoxSystem.Size = New System.Drawing.Size(62, 16)
        Me.CheckBoxSystem.TabIndex = 14
        Me.CheckBoxSystem.Text = "System"
        Me.CheckBoxSystem.UseVisualStyleBackColor = True
        '
        'CheckBoxHidden
        '
        Me.CheckBoxHidden.AutoSize = True
        Me.CheckBoxHidden.Enabled = False
        Me.CheckBoxHidden.Location = New System.Drawing.Point(136, 184)
        Me.CheckBoxHidden.Name = "CheckBoxHidden"
        Me.CheckBoxHidden.Size = New System.Drawing.Size(59, 16)
        Me.CheckBoxHidden.TabIndex = 13
        Me.CheckBoxHidden.Text = "Hidden"
        Me.CheckBoxHidden.UseVisualStyleBackColor = True
        '
        'CheckBoxReadOnly
        '
        Me.CheckBoxReadOnly.AutoSize = True
        Me.CheckBoxReadOnly.Enabled = False
        Me.CheckBoxReadOnly.Location = New System.Drawing.Point(136, 168)
        Me.CheckBoxReadOnly.Name = "CheckBoxReadOnly"
        Me.CheckBoxReadOnly.Size = New System.Drawing.Size(73, 16)
        Me.CheckBoxReadOnly.TabIndex = 12
        Me.CheckBoxReadOnly.Text = "ReadOnly"
        Me.CheckBoxReadOnly.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(16, 168)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(56, 12)
        Me.Label7.TabIndex = 10
        Me.Label7.Text = "Attributes"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 136)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(98, 12)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "Last Access Time"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(16, 112)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(103, 12)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Last Modified Time"
        '
        'TextBoxLastAccessTime
        '
        Me.TextBoxLastAccessTime.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxLastAccessTime.Location = New System.Drawing.Point(136, 136)
        Me.TextBoxLastAccessTime.Name = "TextBoxLastAccessTime"
        Me.TextBoxLastAccessTime.ReadOnly = True
        Me.TextBoxLastAccessTime.Size = New System.Drawing.Size(128, 19)
        Me.TextBoxLastAccessTime.TabIndex = 11
        Me.TextBoxLastAccessTime.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'TextBoxLastModifiedTime
        '
        Me.TextBoxLastModifiedTime.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxLastModifiedTime.Location = New System.Drawing.Point(136, 112)
        Me.TextBoxLastModifiedTime.Name = "TextBoxLastModifiedTime"
        Me.TextBoxLastModifiedTime.ReadOnly = True
        Me.TextBoxLastModifiedTime.Size = New System.Drawing.Size(128, 19)
        Me.TextBoxLastModifiedTime.TabIndex = 9
        Me.TextBoxLastModifiedTime.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(16, 88)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(77, 12)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Creation Time"
        '
        'TextBoxCreationTime
        '
        Me.TextBoxCreationTime.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxCreationTime.Location = New System.Drawing.Point(136, 88)
        Me.TextBoxCreationTime.Name = "TextBoxCreationTime"
        Me.TextBoxCreationTime.ReadOnly = True
        Me.TextBoxCreationTime.Size = New System.Drawing.Size(128, 19)
        Me.TextBoxCreationTime.TabIndex = 7
        Me.TextBoxCreationTime.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(16, 64)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(26, 12)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Size"
        '
        'SizeTextBox
        '
        Me.SizeTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SizeTextBox.Location = New System.Drawing.Point(136, 64)
        Me.SizeTextBox.Name = "SizeTextBox"
        Me.SizeTextBox.ReadOnly = True
        Me.SizeTextBox.Size = New System.Drawing.Size(128, 19)
        Me.SizeTextBox.TabIndex = 5
        Me.SizeTextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(16, 40)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(34, 12)
        Me.Label6.TabIndex = 2
        Me.Label6.Text = "Name"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 16)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(24, 12)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "URI"
        '
        'TextBoxName
        '
        Me.TextBoxName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxName.Location = New System.Drawing.Point(136, 40)
        Me.TextBoxName.Name = "TextBoxName"
        Me.TextBoxName.ReadOnly = True
        Me.TextBoxName.Size = New System.Drawing.Size(128, 19)
        Me.TextBoxName.TabIndex = 3
        '
        'UriTextBox
        '
        Me.UriTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UriTextBox.Location = New System.Drawing.Point(136, 16)
        Me.UriTextBox.Name = "UriTextBox"
        Me.UriTextBox.ReadOnly = True
        Me.UriTextBox.Size = New System.Drawing.Size(128, 19)
        Me.UriTextBox.TabIndex = 1
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.PropListView)
        Me.TabPage2.Controls.Add(Me.PropAddButton)
        Me.TabPage2.Controls.Add(Me.PropDelButton)
        Me.TabPage2.Controls.Add(Me.Label9)
        Me.TabPage2.Controls.Add(Me.Label10)
        Me.TabPage2.Controls.Add(Me.ElementValueTextBox)
        Me.TabPage2.Controls.Add(Me.ElementNameTextBox)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(280, 261)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Custom"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'PropListView
        '
        Me.PropListView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PropListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.NameColumnHeader, Me.ValueColumnHeader, Me.StatusColumnHeader})
        Me.PropListView.FullRowSelect = True
        Me.PropListView.Location = New System.Drawing.Point(16, 120)
        Me.PropListView.MultiSelect = False
        Me.PropListView.Name = "PropListView"
        Me.PropListView.Size = New System.Drawing.Size(248, 127)
        Me.PropListView.TabIndex = 6
        Me.PropListView.UseCompatibleStateImageBehavior = False
        Me.PropListView.View = System.Windows.Forms.View.Details
        '
        'NameColumnHeader
        '
        Me.NameColumnHeader.Text = "Name"
        '
        'ValueColumnHeader
        '
        Me.ValueColumnHeader.Text = "Value"
        '
        'StatusColumnHeader
        '
        Me.StatusColumnHeader.Text = "Status"
        '
        'PropAddButton
        '
        Me.PropAddButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PropAddButton.Location = New System.Drawing.Point(128, 88)
        Me.PropAddButton.Name = "PropAddButton"
        Me.PropAddButton.Size = New System.Drawing.Size(64, 24)
        Me.PropAddButton.TabIndex = 4
        Me.PropAddButton.Text = "Add"
        Me.PropAddButton.UseVisualStyleBackColor = True
        '
        'PropDelButton
        '
        Me.PropDelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PropDelButton.Location = New System.Drawing.Point(200, 88)
        Me.PropDelButton.Name = "PropDelButton"
        Me.PropDelButton.Size = New System.Drawing.Size(64, 24)
        Me.PropDelButton.TabIndex = 5
        Me.PropDelButton.Text = "Delete"
        Me.PropDelButton.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(16, 32)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(81, 12)
        Me.Label9.TabIndex = 2
        Me.Label9.Text = "Property Value"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(16, 8)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(81, 12)
        Me.Label10.TabIndex = 0
        Me.Label10.Text = "Property Name"
        '
        'ElementValueTextBox
        '
        Me.ElementValueTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ElementValueTextBox.Location = New System.Drawing.Point(104, 32)
        Me.ElementValueTextBox.Multiline = True
        Me.ElementValueTextBox.Name = "ElementValueTextBox"
        Me.ElementValueTextBox.Size = New System.Drawing.Size(160, 48)
        Me.ElementValueTextBox.TabIndex = 3
        '
        'ElementNameTextBox
        '
        Me.ElementNameTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ElementNameTextBox.Location = New System.Drawing.Point(104, 8)
        Me.ElementNameTextBox.Name = "ElementNameTextBox"
        Me.ElementNameTextBox.Size = New System.Drawing.Size(160, 19)
        Me.ElementNameTextBox.TabIndex = 1
        '
        'ApplyButton
        '
        Me.ApplyButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ApplyButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ApplyButton.Enabled = False
        Me.ApplyButton.Location = New System.Drawing.Point(224, 303)
        Me.ApplyButton.Name = "ApplyButton"
        Me.ApplyButton.Size = New System.Drawing.Size(72, 24)
        Me.ApplyButton.TabIndex = 3
        Me.ApplyButton.Text = "Apply"
        Me.ApplyButton.UseVisualStyleBackColor = True
        '
        'PropertyForm
        '
        Me.AcceptButton = Me.OKButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.m_CancelButton
        Me.ClientSize = New System.Drawing.Size(304, 335)
        Me.Controls.Add(Me.ApplyButton)
        Me.Controls.Add(Me.m_CancelButton)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.TabControl1)
        Me.MinimumSize = New System.Drawing.Size(320, 373)
        Me.Name = "PropertyForm"
        Me.Text = "PropertyForm"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents m_CancelButton As System.Windows.Forms.Button
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents TextBoxLastModifiedTime As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TextBoxCreationTime As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents SizeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents UriTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ElementValueTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ElementNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents PropAddButton As System.Windows.Forms.Button
    Friend WithEvents PropDelButton As System.Windows.Forms.Button
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents PropListView As System.Windows.Forms.ListView
    Friend WithEvents NameColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents ValueColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents StatusColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents ApplyButton As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TextBoxLastAccessTime As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxReadOnly As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxHidden As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxDirectory As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxSystem As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxArchive As System.Windows.Forms.CheckBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents TextBoxName As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label

End Class
