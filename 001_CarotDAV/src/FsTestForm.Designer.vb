Partial Class FsTestForm
    Inherits System.Windows.Forms.Form

    'メモ: 以下のプロシージャは Windows フォーム デザイナー で必要です。
    'Windows フォーム デザイナー を使用して変更できます。  
    'コード エディター を使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ButtonClose = New System.Windows.Forms.Button
        Me.ButtonGetInfoBasic = New System.Windows.Forms.Button
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.ButtonGetEntries = New System.Windows.Forms.Button
        Me.TextBox2 = New System.Windows.Forms.TextBox
        Me.ButtonClear = New System.Windows.Forms.Button
        Me.ButtonGetInfoRoot = New System.Windows.Forms.Button
        Me.ButtonCreate = New System.Windows.Forms.Button
        Me.ButtonCopy = New System.Windows.Forms.Button
        Me.ButtonMove = New System.Windows.Forms.Button
        Me.ButtonWrite = New System.Windows.Forms.Button
        Me.ButtonWriteResume = New System.Windows.Forms.Button
        Me.ButtonRead = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.ButtonDelete = New System.Windows.Forms.Button
        Me.CheckBoxF4 = New System.Windows.Forms.CheckBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.CheckBoxF6 = New System.Windows.Forms.CheckBox
        Me.CheckBoxF1 = New System.Windows.Forms.CheckBox
        Me.CheckBoxF5 = New System.Windows.Forms.CheckBox
        Me.CheckBoxF2 = New System.Windows.Forms.CheckBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.CheckBoxE1 = New System.Windows.Forms.CheckBox
        Me.CheckBoxE2 = New System.Windows.Forms.CheckBox
        Me.CheckBoxE4 = New System.Windows.Forms.CheckBox
        Me.CheckBoxE6 = New System.Windows.Forms.CheckBox
        Me.CheckBoxF3 = New System.Windows.Forms.CheckBox
        Me.CheckBoxF7 = New System.Windows.Forms.CheckBox
        Me.CheckBoxE5 = New System.Windows.Forms.CheckBox
        Me.CheckBoxR3 = New System.Windows.Forms.CheckBox
        Me.CheckBoxR1 = New System.Windows.Forms.CheckBox
        Me.CheckBoxR2 = New System.Windows.Forms.CheckBox
        Me.CheckBoxF8 = New System.Windows.Forms.CheckBox
        Me.TextBoxExceptChar = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.TextBoxFileSize = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.CheckBoxL = New System.Windows.Forms.CheckBox
        Me.CheckBoxR = New System.Windows.Forms.CheckBox
        Me.CheckBoxW = New System.Windows.Forms.CheckBox
        Me.CheckBoxC = New System.Windows.Forms.CheckBox
        Me.CheckBoxCP = New System.Windows.Forms.CheckBox
        Me.CheckBoxMV = New System.Windows.Forms.CheckBox
        Me.CheckBoxRN = New System.Windows.Forms.CheckBox
        Me.CheckBoxLO = New System.Windows.Forms.CheckBox
        Me.CheckBoxLMT = New System.Windows.Forms.CheckBox
        Me.CheckBoxCT = New System.Windows.Forms.CheckBox
        Me.CheckBoxLAT = New System.Windows.Forms.CheckBox
        Me.CheckBoxPR = New System.Windows.Forms.CheckBox
        Me.CheckBoxPW = New System.Windows.Forms.CheckBox
        Me.CheckBoxPP = New System.Windows.Forms.CheckBox
        Me.CheckBoxIG = New System.Windows.Forms.CheckBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.CheckBoxF9 = New System.Windows.Forms.CheckBox
        Me.CheckBoxE3 = New System.Windows.Forms.CheckBox
        Me.CheckBoxE0 = New System.Windows.Forms.CheckBox
        Me.ButtonWriteOver = New System.Windows.Forms.Button
        Me.CheckBoxOW = New System.Windows.Forms.CheckBox
        Me.ButtonSetTimes = New System.Windows.Forms.Button
        Me.CheckBoxFT = New System.Windows.Forms.CheckBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.ButtonCopyOverWrite = New System.Windows.Forms.Button
        Me.ButtonMoveOverWrite = New System.Windows.Forms.Button
        Me.CheckBoxMoveOver = New System.Windows.Forms.CheckBox
        Me.CheckBoxCopyOver = New System.Windows.Forms.CheckBox
        Me.CheckBoxSameName = New System.Windows.Forms.CheckBox
        Me.Button1 = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'ButtonClose
        '
        Me.ButtonClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonClose.Location = New System.Drawing.Point(680, 489)
        Me.ButtonClose.Name = "ButtonClose"
        Me.ButtonClose.Size = New System.Drawing.Size(72, 24)
        Me.ButtonClose.TabIndex = 65
        Me.ButtonClose.Text = "Close"
        Me.ButtonClose.UseVisualStyleBackColor = True
        '
        'ButtonGetInfoBasic
        '
        Me.ButtonGetInfoBasic.Location = New System.Drawing.Point(8, 80)
        Me.ButtonGetInfoBasic.Name = "ButtonGetInfoBasic"
        Me.ButtonGetInfoBasic.Size = New System.Drawing.Size(104, 24)
        Me.ButtonGetInfoBasic.TabIndex = 3
        Me.ButtonGetInfoBasic.Text = "GetInfo Basic"
        Me.ButtonGetInfoBasic.UseVisualStyleBackColor = True
        '
        'TextBox1
        '
        Me.TextBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBox1.Location = New System.Drawing.Point(8, 301)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TextBox1.Size = New System.Drawing.Size(744, 180)
        Me.TextBox1.TabIndex = 63
        '
        'ButtonGetEntries
        '
        Me.ButtonGetEntries.Location = New System.Drawing.Point(8, 112)
        Me.ButtonGetEntries.Name = "ButtonGetEntries"
        Me.ButtonGetEntries.Size = New System.Drawing.Size(104, 24)
        Me.ButtonGetEntries.TabIndex = 4
        Me.ButtonGetEntries.Text = "GetEntries"
        Me.ButtonGetEntries.UseVisualStyleBackColor = True
        '
        'TextBox2
        '
        Me.TextBox2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBox2.Location = New System.Drawing.Point(8, 24)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(744, 19)
        Me.TextBox2.TabIndex = 1
        '
        'ButtonClear
        '
        Me.ButtonClear.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonClear.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonClear.Location = New System.Drawing.Point(600, 489)
        Me.ButtonClear.Name = "ButtonClear"
        Me.ButtonClear.Size = New System.Drawing.Size(72, 24)
        Me.ButtonClear.TabIndex = 64
        Me.ButtonClear.Text = "Clear"
        Me.ButtonClear.UseVisualStyleBackColor = True
        '
        'ButtonGetInfoRoot
        '
        Me.ButtonGetInfoRoot.Location = New System.Drawing.Point(8, 48)
        Me.ButtonGetInfoRoot.Name = "ButtonGetInfoRoot"
        Me.ButtonGetInfoRoot.Size = New System.Drawing.Size(104, 24)
        Me.ButtonGetInfoRoot.TabIndex = 2
        Me.ButtonGetInfoRoot.Text = "GetInfo Root"
        Me.ButtonGetInfoRoot.UseVisualStyleBackColor = True
        '
        'ButtonCreate
        '
        Me.ButtonCreate.Location = New System.Drawing.Point(136, 48)
        Me.ButtonCreate.Name = "ButtonCreate"
        Me.ButtonCreate.Size = New System.Drawing.Size(104, 24)
        Me.ButtonCreate.TabIndex = 9
        Me.ButtonCreate.Text = "Create"
        Me.ButtonCreate.UseVisualStyleBackColor = True
        '
        'ButtonCopy
        '
        Me.ButtonCopy.Location = New System.Drawing.Point(136, 240)
        Me.ButtonCopy.Name = "ButtonCopy"
        Me.ButtonCopy.Size = New System.Drawing.Size(48, 24)
        Me.ButtonCopy.TabIndex = 16
        Me.ButtonCopy.Text = "Copy"
        Me.ButtonCopy.UseVisualStyleBackColor = True
        '
        'ButtonMove
        '
        Me.ButtonMove.Location = New System.Drawing.Point(136, 208)
        Me.ButtonMove.Name = "ButtonMove"
        Me.ButtonMove.Size = New System.Drawing.Size(48, 24)
        Me.ButtonMove.TabIndex = 14
        Me.ButtonMove.Text = "Move"
        Me.ButtonMove.UseVisualStyleBackColor = True
        '
        'ButtonWrite
        '
        Me.ButtonWrite.Location = New System.Drawing.Point(136, 112)
        Me.ButtonWrite.Name = "ButtonWrite"
        Me.ButtonWrite.Size = New System.Drawing.Size(104, 24)
        Me.ButtonWrite.TabIndex = 11
        Me.ButtonWrite.Text = "Write"
        Me.ButtonWrite.UseVisualStyleBackColor = True
        '
        'ButtonWriteResume
        '
        Me.ButtonWriteResume.Location = New System.Drawing.Point(136, 176)
        Me.ButtonWriteResume.Name = "ButtonWriteResume"
        Me.ButtonWriteResume.Size = New System.Drawing.Size(104, 24)
        Me.ButtonWriteResume.TabIndex = 13
        Me.ButtonWriteResume.Text = "*WriteResume"
        Me.ButtonWriteResume.UseVisualStyleBackColor = True
        '
        'ButtonRead
        '
        Me.ButtonRead.Location = New System.Drawing.Point(8, 144)
        Me.ButtonRead.Name = "ButtonRead"
        Me.ButtonRead.Size = New System.Drawing.Size(104, 24)
        Me.ButtonRead.TabIndex = 5
        Me.ButtonRead.Text = "Read"
        Me.ButtonRead.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(50, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Base Uri"
        '
        'ButtonDelete
        '
        Me.ButtonDelete.Location = New System.Drawing.Point(136, 80)
        Me.ButtonDelete.Name = "ButtonDelete"
        Me.ButtonDelete.Size = New System.Drawing.Size(104, 24)
        Me.ButtonDelete.TabIndex = 10
        Me.ButtonDelete.Text = "Delete"
        Me.ButtonDelete.UseVisualStyleBackColor = True
        '
        'CheckBoxF4
        '
        Me.CheckBoxF4.AutoSize = True
        Me.CheckBoxF4.Checked = True
        Me.CheckBoxF4.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxF4.Location = New System.Drawing.Point(264, 120)
        Me.CheckBoxF4.Name = "CheckBoxF4"
        Me.CheckBoxF4.Size = New System.Drawing.Size(149, 16)
        Me.CheckBoxF4.TabIndex = 23
        Me.CheckBoxF4.Text = "symbol1 !$'()+,-.;=@[]^_`{}"
        Me.CheckBoxF4.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(248, 56)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(105, 12)
        Me.Label2.TabIndex = 19
        Me.Label2.Text = "Filename Charactor"
        '
        'CheckBoxF6
        '
        Me.CheckBoxF6.AutoSize = True
        Me.CheckBoxF6.Checked = True
        Me.CheckBoxF6.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxF6.Location = New System.Drawing.Point(264, 168)
        Me.CheckBoxF6.Name = "CheckBoxF6"
        Me.CheckBoxF6.Size = New System.Drawing.Size(71, 16)
        Me.CheckBoxF6.TabIndex = 26
        Me.CheckBoxF6.Text = "Unicode1"
        Me.CheckBoxF6.UseVisualStyleBackColor = True
        '
        'CheckBoxF1
        '
        Me.CheckBoxF1.AutoSize = True
        Me.CheckBoxF1.Checked = True
        Me.CheckBoxF1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxF1.Location = New System.Drawing.Point(264, 72)
        Me.CheckBoxF1.Name = "CheckBoxF1"
        Me.CheckBoxF1.Size = New System.Drawing.Size(60, 16)
        Me.CheckBoxF1.TabIndex = 20
        Me.CheckBoxF1.Text = "abc012"
        Me.CheckBoxF1.UseVisualStyleBackColor = True
        '
        'CheckBoxF5
        '
        Me.CheckBoxF5.AutoSize = True
        Me.CheckBoxF5.Location = New System.Drawing.Point(264, 152)
        Me.CheckBoxF5.Name = "CheckBoxF5"
        Me.CheckBoxF5.Size = New System.Drawing.Size(122, 16)
        Me.CheckBoxF5.TabIndex = 25
        Me.CheckBoxF5.Text = "*symbol3 ""*/:<>?\|"
        Me.CheckBoxF5.UseVisualStyleBackColor = True
        '
        'CheckBoxF2
        '
        Me.CheckBoxF2.AutoSize = True
        Me.CheckBoxF2.Checked = True
        Me.CheckBoxF2.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxF2.Location = New System.Drawing.Point(264, 88)
        Me.CheckBoxF2.Name = "CheckBoxF2"
        Me.CheckBoxF2.Size = New System.Drawing.Size(54, 16)
        Me.CheckBoxF2.TabIndex = 21
        Me.CheckBoxF2.Text = "space"
        Me.CheckBoxF2.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(416, 56)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(55, 12)
        Me.Label3.TabIndex = 31
        Me.Label3.Text = "Extension"
        '
        'CheckBoxE1
        '
        Me.CheckBoxE1.AutoSize = True
        Me.CheckBoxE1.Checked = True
        Me.CheckBoxE1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxE1.Location = New System.Drawing.Point(424, 88)
        Me.CheckBoxE1.Name = "CheckBoxE1"
        Me.CheckBoxE1.Size = New System.Drawing.Size(107, 16)
        Me.CheckBoxE1.TabIndex = 33
        Me.CheckBoxE1.Text = ".txt .doc .xls .pdf"
        Me.CheckBoxE1.UseVisualStyleBackColor = True
        '
        'CheckBoxE2
        '
        Me.CheckBoxE2.AutoSize = True
        Me.CheckBoxE2.Checked = True
        Me.CheckBoxE2.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxE2.Location = New System.Drawing.Point(424, 104)
        Me.CheckBoxE2.Name = "CheckBoxE2"
        Me.CheckBoxE2.Size = New System.Drawing.Size(60, 16)
        Me.CheckBoxE2.TabIndex = 34
        Me.CheckBoxE2.Text = ".zip .rar"
        Me.CheckBoxE2.UseVisualStyleBackColor = True
        '
        'CheckBoxE4
        '
        Me.CheckBoxE4.AutoSize = True
        Me.CheckBoxE4.Checked = True
        Me.CheckBoxE4.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxE4.Location = New System.Drawing.Point(424, 136)
        Me.CheckBoxE4.Name = "CheckBoxE4"
        Me.CheckBoxE4.Size = New System.Drawing.Size(114, 16)
        Me.CheckBoxE4.TabIndex = 36
        Me.CheckBoxE4.Text = ".exe .com .db .info"
        Me.CheckBoxE4.UseVisualStyleBackColor = True
        '
        'CheckBoxE6
        '
        Me.CheckBoxE6.AutoSize = True
        Me.CheckBoxE6.Checked = True
        Me.CheckBoxE6.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxE6.Location = New System.Drawing.Point(424, 168)
        Me.CheckBoxE6.Name = "CheckBoxE6"
        Me.CheckBoxE6.Size = New System.Drawing.Size(49, 16)
        Me.CheckBoxE6.TabIndex = 38
        Me.CheckBoxE6.Text = "multi"
        Me.CheckBoxE6.UseVisualStyleBackColor = True
        '
        'CheckBoxF3
        '
        Me.CheckBoxF3.AutoSize = True
        Me.CheckBoxF3.Checked = True
        Me.CheckBoxF3.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxF3.Location = New System.Drawing.Point(264, 104)
        Me.CheckBoxF3.Name = "CheckBoxF3"
        Me.CheckBoxF3.Size = New System.Drawing.Size(67, 16)
        Me.CheckBoxF3.TabIndex = 22
        Me.CheckBoxF3.Text = "long asc"
        Me.CheckBoxF3.UseVisualStyleBackColor = True
        '
        'CheckBoxF7
        '
        Me.CheckBoxF7.AutoSize = True
        Me.CheckBoxF7.Checked = True
        Me.CheckBoxF7.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxF7.Location = New System.Drawing.Point(264, 184)
        Me.CheckBoxF7.Name = "CheckBoxF7"
        Me.CheckBoxF7.Size = New System.Drawing.Size(66, 16)
        Me.CheckBoxF7.TabIndex = 27
        Me.CheckBoxF7.Text = "long Uni"
        Me.CheckBoxF7.UseVisualStyleBackColor = True
        '
        'CheckBoxE5
        '
        Me.CheckBoxE5.AutoSize = True
        Me.CheckBoxE5.Checked = True
        Me.CheckBoxE5.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxE5.Location = New System.Drawing.Point(424, 152)
        Me.CheckBoxE5.Name = "CheckBoxE5"
        Me.CheckBoxE5.Size = New System.Drawing.Size(71, 16)
        Me.CheckBoxE5.TabIndex = 37
        Me.CheckBoxE5.Text = "Unicode1"
        Me.CheckBoxE5.UseVisualStyleBackColor = True
        '
        'CheckBoxR3
        '
        Me.CheckBoxR3.AutoSize = True
        Me.CheckBoxR3.Location = New System.Drawing.Point(8, 216)
        Me.CheckBoxR3.Name = "CheckBoxR3"
        Me.CheckBoxR3.Size = New System.Drawing.Size(136, 16)
        Me.CheckBoxR3.TabIndex = 8
        Me.CheckBoxR3.Text = "*check other property"
        Me.CheckBoxR3.UseVisualStyleBackColor = True
        '
        'CheckBoxR1
        '
        Me.CheckBoxR1.AutoSize = True
        Me.CheckBoxR1.Checked = True
        Me.CheckBoxR1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxR1.Location = New System.Drawing.Point(8, 184)
        Me.CheckBoxR1.Name = "CheckBoxR1"
        Me.CheckBoxR1.Size = New System.Drawing.Size(80, 16)
        Me.CheckBoxR1.TabIndex = 6
        Me.CheckBoxR1.Text = "check date"
        Me.CheckBoxR1.UseVisualStyleBackColor = True
        '
        'CheckBoxR2
        '
        Me.CheckBoxR2.AutoSize = True
        Me.CheckBoxR2.Checked = True
        Me.CheckBoxR2.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxR2.Location = New System.Drawing.Point(8, 200)
        Me.CheckBoxR2.Name = "CheckBoxR2"
        Me.CheckBoxR2.Size = New System.Drawing.Size(89, 16)
        Me.CheckBoxR2.TabIndex = 7
        Me.CheckBoxR2.Text = "check ability"
        Me.CheckBoxR2.UseVisualStyleBackColor = True
        '
        'CheckBoxF8
        '
        Me.CheckBoxF8.AutoSize = True
        Me.CheckBoxF8.Checked = True
        Me.CheckBoxF8.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxF8.Location = New System.Drawing.Point(264, 136)
        Me.CheckBoxF8.Name = "CheckBoxF8"
        Me.CheckBoxF8.Size = New System.Drawing.Size(94, 16)
        Me.CheckBoxF8.TabIndex = 24
        Me.CheckBoxF8.Text = "symbol2 #%&&~"
        Me.CheckBoxF8.UseVisualStyleBackColor = True
        '
        'TextBoxExceptChar
        '
        Me.TextBoxExceptChar.Location = New System.Drawing.Point(264, 240)
        Me.TextBoxExceptChar.Name = "TextBoxExceptChar"
        Me.TextBoxExceptChar.Size = New System.Drawing.Size(100, 19)
        Me.TextBoxExceptChar.TabIndex = 30
        Me.TextBoxExceptChar.Text = "'"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(256, 224)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(98, 12)
        Me.Label4.TabIndex = 29
        Me.Label4.Text = "Except charactors"
        '
        'TextBoxFileSize
        '
        Me.TextBoxFileSize.Location = New System.Drawing.Point(424, 240)
        Me.TextBoxFileSize.Name = "TextBoxFileSize"
        Me.TextBoxFileSize.Size = New System.Drawing.Size(100, 19)
        Me.TextBoxFileSize.TabIndex = 42
        Me.TextBoxFileSize.Text = "250"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(416, 224)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(91, 12)
        Me.Label5.TabIndex = 41
        Me.Label5.Text = "File Size [kByte]"
        '
        'CheckBoxL
        '
        Me.CheckBoxL.AutoSize = True
        Me.CheckBoxL.Enabled = False
        Me.CheckBoxL.Location = New System.Drawing.Point(592, 72)
        Me.CheckBoxL.Name = "CheckBoxL"
        Me.CheckBoxL.Size = New System.Drawing.Size(58, 16)
        Me.CheckBoxL.TabIndex = 44
        Me.CheckBoxL.Text = "Listing"
        Me.CheckBoxL.UseVisualStyleBackColor = True
        '
        'CheckBoxR
        '
        Me.CheckBoxR.AutoSize = True
        Me.CheckBoxR.Enabled = False
        Me.CheckBoxR.Location = New System.Drawing.Point(592, 88)
        Me.CheckBoxR.Name = "CheckBoxR"
        Me.CheckBoxR.Size = New System.Drawing.Size(50, 16)
        Me.CheckBoxR.TabIndex = 45
        Me.CheckBoxR.Text = "Read"
        Me.CheckBoxR.UseVisualStyleBackColor = True
        '
        'CheckBoxW
        '
        Me.CheckBoxW.AutoSize = True
        Me.CheckBoxW.Enabled = False
        Me.CheckBoxW.Location = New System.Drawing.Point(592, 104)
        Me.CheckBoxW.Name = "CheckBoxW"
        Me.CheckBoxW.Size = New System.Drawing.Size(50, 16)
        Me.CheckBoxW.TabIndex = 46
        Me.CheckBoxW.Text = "Write"
        Me.CheckBoxW.UseVisualStyleBackColor = True
        '
        'CheckBoxC
        '
        Me.CheckBoxC.AutoSize = True
        Me.CheckBoxC.Enabled = False
        Me.CheckBoxC.Location = New System.Drawing.Point(592, 120)
        Me.CheckBoxC.Name = "CheckBoxC"
        Me.CheckBoxC.Size = New System.Drawing.Size(75, 16)
        Me.CheckBoxC.TabIndex = 47
        Me.CheckBoxC.Text = "CreateCol"
        Me.CheckBoxC.UseVisualStyleBackColor = True
        '
        'CheckBoxCP
        '
        Me.CheckBoxCP.AutoSize = True
        Me.CheckBoxCP.Enabled = False
        Me.CheckBoxCP.Location = New System.Drawing.Point(592, 136)
        Me.CheckBoxCP.Name = "CheckBoxCP"
        Me.CheckBoxCP.Size = New System.Drawing.Size(50, 16)
        Me.CheckBoxCP.TabIndex = 48
        Me.CheckBoxCP.Text = "Copy"
        Me.CheckBoxCP.UseVisualStyleBackColor = True
        '
        'CheckBoxMV
        '
        Me.CheckBoxMV.AutoSize = True
        Me.CheckBoxMV.Enabled = False
        Me.CheckBoxMV.Location = New System.Drawing.Point(592, 152)
        Me.CheckBoxMV.Name = "CheckBoxMV"
        Me.CheckBoxMV.Size = New System.Drawing.Size(51, 16)
        Me.CheckBoxMV.TabIndex = 49
        Me.CheckBoxMV.Text = "Move"
        Me.CheckBoxMV.UseVisualStyleBackColor = True
        '
        'CheckBoxRN
        '
        Me.CheckBoxRN.AutoSize = True
        Me.CheckBoxRN.Enabled = False
        Me.CheckBoxRN.Location = New System.Drawing.Point(592, 168)
        Me.CheckBoxRN.Name = "CheckBoxRN"
        Me.CheckBoxRN.Size = New System.Drawing.Size(65, 16)
        Me.CheckBoxRN.TabIndex = 50
        Me.CheckBoxRN.Text = "Rename"
        Me.CheckBoxRN.UseVisualStyleBackColor = True
        '
        'CheckBoxLO
        '
        Me.CheckBoxLO.AutoSize = True
        Me.CheckBoxLO.Enabled = False
        Me.CheckBoxLO.Location = New System.Drawing.Point(592, 184)
        Me.CheckBoxLO.Name = "CheckBoxLO"
        Me.CheckBoxLO.Size = New System.Drawing.Size(48, 16)
        Me.CheckBoxLO.TabIndex = 51
        Me.CheckBoxLO.Text = "Lock"
        Me.CheckBoxLO.UseVisualStyleBackColor = True
        '
        'CheckBoxLMT
        '
        Me.CheckBoxLMT.AutoSize = True
        Me.CheckBoxLMT.Enabled = False
        Me.CheckBoxLMT.Location = New System.Drawing.Point(672, 72)
        Me.CheckBoxLMT.Name = "CheckBoxLMT"
        Me.CheckBoxLMT.Size = New System.Drawing.Size(46, 16)
        Me.CheckBoxLMT.TabIndex = 56
        Me.CheckBoxLMT.Text = "LMT"
        Me.CheckBoxLMT.UseVisualStyleBackColor = True
        '
        'CheckBoxCT
        '
        Me.CheckBoxCT.AutoSize = True
        Me.CheckBoxCT.Enabled = False
        Me.CheckBoxCT.Location = New System.Drawing.Point(672, 88)
        Me.CheckBoxCT.Name = "CheckBoxCT"
        Me.CheckBoxCT.Size = New System.Drawing.Size(39, 16)
        Me.CheckBoxCT.TabIndex = 57
        Me.CheckBoxCT.Text = "CT"
        Me.CheckBoxCT.UseVisualStyleBackColor = True
        '
        'CheckBoxLAT
        '
        Me.CheckBoxLAT.AutoSize = True
        Me.CheckBoxLAT.Enabled = False
        Me.CheckBoxLAT.Location = New System.Drawing.Point(672, 104)
        Me.CheckBoxLAT.Name = "CheckBoxLAT"
        Me.CheckBoxLAT.Size = New System.Drawing.Size(45, 16)
        Me.CheckBoxLAT.TabIndex = 58
        Me.CheckBoxLAT.Text = "LAT"
        Me.CheckBoxLAT.UseVisualStyleBackColor = True
        '
        'CheckBoxPR
        '
        Me.CheckBoxPR.AutoSize = True
        Me.CheckBoxPR.Enabled = False
        Me.CheckBoxPR.Location = New System.Drawing.Point(672, 120)
        Me.CheckBoxPR.Name = "CheckBoxPR"
        Me.CheckBoxPR.Size = New System.Drawing.Size(83, 16)
        Me.CheckBoxPR.TabIndex = 59
        Me.CheckBoxPR.Text = "PartialRead"
        Me.CheckBoxPR.UseVisualStyleBackColor = True
        '
        'CheckBoxPW
        '
        Me.CheckBoxPW.AutoSize = True
        Me.CheckBoxPW.Enabled = False
        Me.CheckBoxPW.Location = New System.Drawing.Point(672, 136)
        Me.CheckBoxPW.Name = "CheckBoxPW"
        Me.CheckBoxPW.Size = New System.Drawing.Size(83, 16)
        Me.CheckBoxPW.TabIndex = 60
        Me.CheckBoxPW.Text = "PartialWrite"
        Me.CheckBoxPW.UseVisualStyleBackColor = True
        '
        'CheckBoxPP
        '
        Me.CheckBoxPP.AutoSize = True
        Me.CheckBoxPP.Enabled = False
        Me.CheckBoxPP.Location = New System.Drawing.Point(672, 152)
        Me.CheckBoxPP.Name = "CheckBoxPP"
        Me.CheckBoxPP.Size = New System.Drawing.Size(67, 16)
        Me.CheckBoxPP.TabIndex = 61
        Me.CheckBoxPP.Text = "Property"
        Me.CheckBoxPP.UseVisualStyleBackColor = True
        '
        'CheckBoxIG
        '
        Me.CheckBoxIG.AutoSize = True
        Me.CheckBoxIG.Enabled = False
        Me.CheckBoxIG.Location = New System.Drawing.Point(672, 168)
        Me.CheckBoxIG.Name = "CheckBoxIG"
        Me.CheckBoxIG.Size = New System.Drawing.Size(81, 16)
        Me.CheckBoxIG.TabIndex = 62
        Me.CheckBoxIG.Text = "IgnoreCase"
        Me.CheckBoxIG.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(584, 56)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(56, 12)
        Me.Label6.TabIndex = 43
        Me.Label6.Text = "FS Ability"
        '
        'CheckBoxF9
        '
        Me.CheckBoxF9.AutoSize = True
        Me.CheckBoxF9.Location = New System.Drawing.Point(264, 200)
        Me.CheckBoxF9.Name = "CheckBoxF9"
        Me.CheckBoxF9.Size = New System.Drawing.Size(110, 16)
        Me.CheckBoxF9.TabIndex = 28
        Me.CheckBoxF9.Text = "begin with space"
        Me.CheckBoxF9.UseVisualStyleBackColor = True
        '
        'CheckBoxE3
        '
        Me.CheckBoxE3.AutoSize = True
        Me.CheckBoxE3.Checked = True
        Me.CheckBoxE3.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxE3.Location = New System.Drawing.Point(424, 120)
        Me.CheckBoxE3.Name = "CheckBoxE3"
        Me.CheckBoxE3.Size = New System.Drawing.Size(66, 16)
        Me.CheckBoxE3.TabIndex = 35
        Me.CheckBoxE3.Text = ".dat .cpp"
        Me.CheckBoxE3.UseVisualStyleBackColor = True
        '
        'CheckBoxE0
        '
        Me.CheckBoxE0.AutoSize = True
        Me.CheckBoxE0.Checked = True
        Me.CheckBoxE0.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxE0.Location = New System.Drawing.Point(424, 72)
        Me.CheckBoxE0.Name = "CheckBoxE0"
        Me.CheckBoxE0.Size = New System.Drawing.Size(48, 16)
        Me.CheckBoxE0.TabIndex = 32
        Me.CheckBoxE0.Text = "none"
        Me.CheckBoxE0.UseVisualStyleBackColor = True
        '
        'ButtonWriteOver
        '
        Me.ButtonWriteOver.Location = New System.Drawing.Point(136, 144)
        Me.ButtonWriteOver.Name = "ButtonWriteOver"
        Me.ButtonWriteOver.Size = New System.Drawing.Size(104, 24)
        Me.ButtonWriteOver.TabIndex = 12
        Me.ButtonWriteOver.Text = "*WriteOver"
        Me.ButtonWriteOver.UseVisualStyleBackColor = True
        '
        'CheckBoxOW
        '
        Me.CheckBoxOW.AutoSize = True
        Me.CheckBoxOW.Enabled = False
        Me.CheckBoxOW.Location = New System.Drawing.Point(592, 200)
        Me.CheckBoxOW.Name = "CheckBoxOW"
        Me.CheckBoxOW.Size = New System.Drawing.Size(74, 16)
        Me.CheckBoxOW.TabIndex = 52
        Me.CheckBoxOW.Text = "OverWrite"
        Me.CheckBoxOW.UseVisualStyleBackColor = True
        '
        'ButtonSetTimes
        '
        Me.ButtonSetTimes.Location = New System.Drawing.Point(136, 272)
        Me.ButtonSetTimes.Name = "ButtonSetTimes"
        Me.ButtonSetTimes.Size = New System.Drawing.Size(104, 24)
        Me.ButtonSetTimes.TabIndex = 18
        Me.ButtonSetTimes.Text = "*SetProp"
        Me.ButtonSetTimes.UseVisualStyleBackColor = True
        '
        'CheckBoxFT
        '
        Me.CheckBoxFT.AutoSize = True
        Me.CheckBoxFT.Location = New System.Drawing.Point(426, 198)
        Me.CheckBoxFT.Name = "CheckBoxFT"
        Me.CheckBoxFT.Size = New System.Drawing.Size(86, 16)
        Me.CheckBoxFT.TabIndex = 40
        Me.CheckBoxFT.Text = "Future Time"
        Me.CheckBoxFT.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(414, 186)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(30, 12)
        Me.Label7.TabIndex = 39
        Me.Label7.Text = "Time"
        '
        'ButtonCopyOverWrite
        '
        Me.ButtonCopyOverWrite.Location = New System.Drawing.Point(192, 240)
        Me.ButtonCopyOverWrite.Name = "ButtonCopyOverWrite"
        Me.ButtonCopyOverWrite.Size = New System.Drawing.Size(48, 24)
        Me.ButtonCopyOverWrite.TabIndex = 17
        Me.ButtonCopyOverWrite.Text = "*Copy"
        Me.ButtonCopyOverWrite.UseVisualStyleBackColor = True
        '
        'ButtonMoveOverWrite
        '
        Me.ButtonMoveOverWrite.Location = New System.Drawing.Point(192, 208)
        Me.ButtonMoveOverWrite.Name = "ButtonMoveOverWrite"
        Me.ButtonMoveOverWrite.Size = New System.Drawing.Size(48, 24)
        Me.ButtonMoveOverWrite.TabIndex = 15
        Me.ButtonMoveOverWrite.Text = "*Move"
        Me.ButtonMoveOverWrite.UseVisualStyleBackColor = True
        '
        'CheckBoxMoveOver
        '
        Me.CheckBoxMoveOver.AutoSize = True
        Me.CheckBoxMoveOver.Enabled = False
        Me.CheckBoxMoveOver.Location = New System.Drawing.Point(592, 216)
        Me.CheckBoxMoveOver.Name = "CheckBoxMoveOver"
        Me.CheckBoxMoveOver.Size = New System.Drawing.Size(75, 16)
        Me.CheckBoxMoveOver.TabIndex = 53
        Me.CheckBoxMoveOver.Text = "MoveOver"
        Me.CheckBoxMoveOver.UseVisualStyleBackColor = True
        '
        'CheckBoxCopyOver
        '
        Me.CheckBoxCopyOver.AutoSize = True
        Me.CheckBoxCopyOver.Enabled = False
        Me.CheckBoxCopyOver.Location = New System.Drawing.Point(592, 232)
        Me.CheckBoxCopyOver.Name = "CheckBoxCopyOver"
        Me.CheckBoxCopyOver.Size = New System.Drawing.Size(74, 16)
        Me.CheckBoxCopyOver.TabIndex = 54
        Me.CheckBoxCopyOver.Text = "CopyOver"
        Me.CheckBoxCopyOver.UseVisualStyleBackColor = True
        '
        'CheckBoxSameName
        '
        Me.CheckBoxSameName.AutoSize = True
        Me.CheckBoxSameName.Enabled = False
        Me.CheckBoxSameName.Location = New System.Drawing.Point(592, 248)
        Me.CheckBoxSameName.Name = "CheckBoxSameName"
        Me.CheckBoxSameName.Size = New System.Drawing.Size(81, 16)
        Me.CheckBoxSameName.TabIndex = 55
        Me.CheckBoxSameName.Text = "SameName"
        Me.CheckBoxSameName.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(519, 490)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 66
        Me.Button1.Text = "Button1"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'FsTestForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtonClose
        Me.ClientSize = New System.Drawing.Size(761, 522)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.CheckBoxIG)
        Me.Controls.Add(Me.CheckBoxPP)
        Me.Controls.Add(Me.CheckBoxPW)
        Me.Controls.Add(Me.CheckBoxPR)
        Me.Controls.Add(Me.CheckBoxLAT)
        Me.Controls.Add(Me.CheckBoxCT)
        Me.Controls.Add(Me.CheckBoxLMT)
        Me.Controls.Add(Me.CheckBoxFT)
        Me.Controls.Add(Me.CheckBoxSameName)
        Me.Controls.Add(Me.CheckBoxCopyOver)
        Me.Controls.Add(Me.CheckBoxMoveOver)
        Me.Controls.Add(Me.CheckBoxOW)
        Me.Controls.Add(Me.CheckBoxLO)
        Me.Controls.Add(Me.CheckBoxRN)
        Me.Controls.Add(Me.CheckBoxMV)
        Me.Controls.Add(Me.CheckBoxCP)
        Me.Controls.Add(Me.CheckBoxC)
        Me.Controls.Add(Me.CheckBoxW)
        Me.Controls.Add(Me.CheckBoxR)
        Me.Controls.Add(Me.CheckBoxL)
        Me.Controls.Add(Me.TextBoxFileSize)
        Me.Controls.Add(Me.TextBoxExceptChar)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.CheckBoxF5)
        Me.Controls.Add(Me.CheckBoxF7)
        Me.Controls.Add(Me.CheckBoxF6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.CheckBoxF3)
        Me.Controls.Add(Me.CheckBoxF9)
        Me.Controls.Add(Me.CheckBoxF2)
        Me.Controls.Add(Me.CheckBoxE6)
        Me.Controls.Add(Me.CheckBoxE5)
        Me.Controls.Add(Me.CheckBoxE4)
        Me.Controls.Add(Me.CheckBoxE3)
        Me.Controls.Add(Me.CheckBoxE2)
        Me.Controls.Add(Me.CheckBoxE0)
        Me.Controls.Add(Me.CheckBoxE1)
        Me.Controls.Add(Me.CheckBoxR2)
        Me.Controls.Add(Me.CheckBoxR1)
        Me.Controls.Add(Me.CheckBoxR3)
        Me.Controls.Add(Me.CheckBoxF1)
        Me.Controls.Add(Me.CheckBoxF8)
        Me.Controls.Add(Me.CheckBoxF4)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ButtonRead)
        Me.Controls.Add(Me.ButtonWriteResume)
        Me.Controls.Add(Me.ButtonWriteOver)
        Me.Controls.Add(Me.ButtonWrite)
        Me.Controls.Add(Me.ButtonMoveOverWrite)
        Me.Controls.Add(Me.ButtonMove)
        Me.Controls.Add(Me.ButtonDelete)
        Me.Controls.Add(Me.ButtonCreate)
        Me.Controls.Add(Me.ButtonCopyOverWrite)
        Me.Controls.Add(Me.ButtonSetTimes)
        Me.Controls.Add(Me.ButtonCopy)
        Me.Controls.Add(Me.ButtonClear)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.ButtonGetEntries)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.ButtonGetInfoRoot)
        Me.Controls.Add(Me.ButtonGetInfoBasic)
        Me.Controls.Add(Me.ButtonClose)
        Me.Name = "FsTestForm"
        Me.Text = "FsTestForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
