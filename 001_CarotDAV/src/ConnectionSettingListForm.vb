' Shows the connection settings held in a WebDAVClientSetting and lets the user add, edit, copy,
' delete, reorder, import and export them, then returns the chosen one. Setting must be assigned
' before the form loads, because Load reads the saved size and the list from it. Every change is
' made to both pSetting.ConnectionSettings and the ListBox items at the same index, so a ListBox
' index can address the settings list directly. IsUpdated tells the caller that something changed.
' Connecting records the chosen name in LastConnectionSetting and closes with OK.
Imports Valrador.Fs
Imports Valrador.Fs.Webdav

Public Class ConnectionSettingListForm

    ''' <summary>
    ''' Settings object supplied by the caller; its ConnectionSettings list is changed in place, so
    ''' the caller sees every edit.
    ''' </summary>
    Private pSetting As WebDAVClientSetting
    ''' <summary>
    ''' Set by any add, edit, copy, delete, move or import, and never cleared here.
    ''' </summary>
    Private pIsUpdated As Boolean
    ''' <summary>
    ''' Nesting counter; while it is above zero, SelectedIndexChanged skips UpdateWindow.
    ''' </summary>
    Private pInvokeCount As Integer

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property Setting() As WebDAVClientSetting
        Get
            Return pSetting
        End Get
        Set(ByVal value As WebDAVClientSetting)
            pSetting = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the item at SelectedIndex, so an item must be selected; UpdateWindow disables
    ''' ConnectButton and the editing buttons when none is.
    ''' </summary>
    Public ReadOnly Property SelectedConnectionSetting() As ConnectionSettingBase
        Get
            Return CType(Me.ConnectionSettingList.Items(Me.ConnectionSettingList.SelectedIndex), ConnectionSettingBase)
        End Get
    End Property

    Public ReadOnly Property IsUpdated() As Boolean
        Get
            Return pIsUpdated
        End Get
    End Property

    ''' <summary>
    ''' Fills the list, restores the selection and builds the add menu.
    ''' </summary>
    Private Sub ConnectionSettingListForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Restores the size that ResizeEnd stored in the setting.
        Me.Size = pSetting.ConnectionSettingListFormSize

        Me.ConnectionSettingList.BeginUpdate()
        ' Owner drawing lets DrawItem paint the favicon and security icons before each name.
        Me.ConnectionSettingList.DrawMode = DrawMode.OwnerDrawFixed
        Me.ConnectionSettingList.DisplayMember = "Name"

        Dim i As Integer
        ' Items are added in list order, so ListBox index i matches ConnectionSettings index i. If
        ' several entries share the LastConnectionSetting name, the last match stays selected.
        For i = 0 To pSetting.ConnectionSettings.Count - 1
            Dim d As ConnectionSettingBase = pSetting.ConnectionSettings.Item(i)
            Me.ConnectionSettingList.Items.Add(d)

            If Setting.LastConnectionSetting = d.Name Then
                Me.ConnectionSettingList.SelectedIndex = i
            End If
        Next
        Me.ConnectionSettingList.EndUpdate()

        ' Called directly because SelectedIndexChanged does not fire when nothing matched, and the
        ' buttons still need their state.
        UpdateWindow()

        ' Replaces the designer menu items with one item per file system type from FsManager. Each
        ' item's Tag holds the Type that ToolStripMenuItem_Click instantiates.
        Me.ContextMenuStrip1.Items.Clear()

        Dim itemClicked As EventHandler = AddressOf ToolStripMenuItem_Click

        Dim ts As FsManager.TypeNamePair() = FsManager.GetFsNameAndType()
        Dim j As Integer
        For j = 0 To ts.Length - 1
            Dim m As ToolStripMenuItem = New ToolStripMenuItem(ts(j).Name)
            m.Tag = ts(j).Type
            AddHandler m.Click, itemClicked
            Me.ContextMenuStrip1.Items.Add(m)
        Next
    End Sub

    ''' <summary>
    ''' Saved into the setting so the next Load restores this size.
    ''' </summary>
    Private Sub ConnectionSettingListForm_ResizeEnd(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        pSetting.ConnectionSettingListFormSize = Me.Size
    End Sub

    Private Sub ConnectionSettingList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConnectionSettingList.SelectedIndexChanged
        If pInvokeCount > 0 Then
            Return
        End If

        UpdateWindow()
    End Sub

    ''' <summary>
    ''' Same effect as ConnectButton, but double-clicking empty space can leave nothing selected,
    ''' hence the guard.
    ''' </summary>
    Private Sub ConnectionSettingList_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ConnectionSettingList.MouseDoubleClick
        If Me.ConnectionSettingList.SelectedIndex < 0 Then
            Return
        End If

        Me.DialogResult = DialogResult.OK
        Me.Setting.LastConnectionSetting = Me.SelectedConnectionSetting.Name
        Me.Close()
    End Sub

    ''' <summary>
    ''' Draws an optional 16 px favicon, then an optional 16 px lock or warning icon, then the name.
    ''' For example, with a favicon and SecureType.Secure the text starts at Bounds.Left + 32.
    ''' </summary>
    Private Sub ConnectionSettingList_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles ConnectionSettingList.DrawItem

        ' An index of -1 is passed when the list is empty; only the background and focus are
        ' drawn.
        If e.Index < 0 OrElse e.Index >= ConnectionSettingList.Items.Count Then
            e.DrawBackground()
            e.DrawFocusRectangle()
            Return
        End If

        Dim elem As ConnectionSettingBase = CType(ConnectionSettingList.Items(e.Index), ConnectionSettingBase)

        Dim offsetX As Integer = 0
        e.DrawBackground()

        If Not String.IsNullOrEmpty(elem.FaviconName) Then
            ' The bitmap converted from the icon is disposed after each paint.
            Using bmp As Bitmap = MainForm.GetFavicon(elem).ToBitmap
                e.Graphics.DrawImage(bmp, e.Bounds.Left, e.Bounds.Top, 16, 16)
            End Using
            offsetX += 16
        End If

        If elem.SecureType = SecureType.Secure Then
            e.Graphics.DrawImage(My.Resources.Lock, e.Bounds.Left + offsetX, e.Bounds.Top, 16, 16)
            offsetX += 16
        ElseIf elem.SecureType = SecureType.Warning Then
            e.Graphics.DrawImage(My.Resources.Warning, e.Bounds.Left + offsetX, e.Bounds.Top, 16, 16)
            offsetX += 16
        End If

        ' Centres the text in the 16 px icon row. For example, a font height of 13 gives (16 - 13)
        ' \ 2 = 1; fonts taller than 16 clamp to 0, so the text starts at the top.
        Dim center As Integer = ((16 - e.Font.Height) \ 2)
        If center < 0 Then
            center = 0
        End If

        Using br As SolidBrush = New SolidBrush(e.ForeColor)
            e.Graphics.DrawString(elem.Name, e.Font, br, e.Bounds.Left + offsetX, e.Bounds.Top + center)
        End Using

        e.DrawFocusRectangle()
    End Sub

    Private Sub ConnectButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConnectButton.Click
        Me.DialogResult = DialogResult.OK
        Me.Setting.LastConnectionSetting = Me.SelectedConnectionSetting.Name
        Me.Close()
    End Sub

    ''' <summary>
    ''' Handles both the designer items and the items added in Load. Only a Tag that is a Type
    ''' derived from ConnectionSettingBase leads to a new setting; any other Tag is ignored.
    ''' </summary>
    Private Sub ToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles WebDAVToolStripMenuItem.Click, FTPToolStripMenuItem.Click, SkyDriveToolStripMenuItem.Click, GoogleDocsToolStripMenuItem.Click, FileToolStripMenuItem.Click
        Dim t As ToolStripMenuItem = CType(sender, ToolStripMenuItem)

        Dim tp As System.Type = TryCast(t.Tag, Type)
        If tp Is Nothing Then
            Return
        End If

        If Not tp.IsSubclassOf(GetType(ConnectionSettingBase)) Then
            Return
        End If

        ' Creates the setting through its public parameterless constructor.
        Dim c As ConnectionSettingBase = CType(tp.InvokeMember(Nothing, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.CreateInstance, Nothing, Nothing, Nothing), ConnectionSettingBase)

        ' The type's own setting form receives the new instance through Tag and may replace it. On
        ' OK, whatever Tag holds is appended to both lists and selected.
        Using dlg As Form = c.GetSettingForm
            dlg.Tag = c
            If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Me.pSetting.ConnectionSettings.Add(CType(dlg.Tag, ConnectionSettingBase))
                Me.ConnectionSettingList.Items.Add(dlg.Tag)
                Me.ConnectionSettingList.SelectedIndex = Me.ConnectionSettingList.Items.Count - 1
                pIsUpdated = True
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The setting form may hand back a different object in Tag, so that object replaces the entry
    ''' at the same index in both lists.
    ''' </summary>
    Private Sub EditButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditButton.Click
        If Me.ConnectionSettingList.SelectedIndices.Count <= 0 Then
            Return
        End If

        Using dlg As Form = Me.SelectedConnectionSetting.GetSettingForm
            dlg.Tag = Me.SelectedConnectionSetting
            If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Me.pSetting.ConnectionSettings(Me.ConnectionSettingList.SelectedIndex) = CType(dlg.Tag, ConnectionSettingBase)
                Me.ConnectionSettingList.Items(Me.ConnectionSettingList.SelectedIndex) = dlg.Tag
                pIsUpdated = True
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The confirmation defaults to Cancel (Button2). After removal the item that moved into idx is
    ''' selected, or the new last item. For example, deleting index 2 of 3 selects index 1; deleting
    ''' the only item sets the index to -1, which disables the buttons.
    ''' </summary>
    Private Sub DeleteButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteButton.Click
        If Me.ConnectionSettingList.SelectedIndices.Count <= 0 Then
            Return
        End If

        Dim idx As Integer = Me.ConnectionSettingList.SelectedIndices(0)

        Dim r As DialogResult = MessageBox.Show("Selected connection setting will be deleted", "Delete", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2)
        If r <> DialogResult.OK Then
            Return
        End If

        Me.pSetting.ConnectionSettings.RemoveAt(idx)
        Me.ConnectionSettingList.Items.RemoveAt(idx)
        If idx < Me.ConnectionSettingList.Items.Count Then
            Me.ConnectionSettingList.SelectedIndex = idx
        Else
            Me.ConnectionSettingList.SelectedIndex = Me.ConnectionSettingList.Items.Count - 1
        End If
        pIsUpdated = True

        Me.DeleteButton.Focus()
    End Sub

    ''' <summary>
    ''' The copy returned by XmlSettingManager.CopyConnectionSetting is appended at the end of both
    ''' lists and selected.
    ''' </summary>
    Private Sub CopyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyButton.Click
        If Me.ConnectionSettingList.SelectedIndices.Count <= 0 Then
            Return
        End If

        Dim c As ConnectionSettingBase = XmlSettingManager.CopyConnectionSetting(SelectedConnectionSetting)
        Me.pSetting.ConnectionSettings.Add(c)
        Me.ConnectionSettingList.Items.Add(c)
        Me.ConnectionSettingList.SelectedIndex = Me.ConnectionSettingList.Items.Count - 1
        pIsUpdated = True
    End Sub

    ''' <summary>
    ''' Swaps the entries at idx-1 and idx in both collections. Replacing ListBox items raises
    ''' SelectedIndexChanged mid-swap, so pInvokeCount suppresses UpdateWindow until the swap is
    ''' done and it runs once at the end. For example, with idx 3, entries 2 and 3 are exchanged and
    ''' index 2 becomes selected.
    ''' </summary>
    Private Sub UpButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UpButton.Click
        If Me.ConnectionSettingList.SelectedIndices.Count <= 0 Then
            Return
        End If

        Dim idx As Integer = Me.ConnectionSettingList.SelectedIndex
        If idx <= 0 Then
            Return
        End If

        Me.ConnectionSettingList.BeginUpdate()
        pInvokeCount += 1
        Dim c As ConnectionSettingBase
        c = Me.pSetting.ConnectionSettings(idx - 1)
        Me.pSetting.ConnectionSettings(idx - 1) = Me.pSetting.ConnectionSettings(idx)
        Me.pSetting.ConnectionSettings(idx) = c

        Dim obj As Object = Me.ConnectionSettingList.Items(idx - 1)
        Me.ConnectionSettingList.Items(idx - 1) = Me.ConnectionSettingList.Items(idx)
        Me.ConnectionSettingList.Items(idx) = obj

        Me.ConnectionSettingList.SelectedIndex = idx - 1
        pIsUpdated = True
        pInvokeCount -= 1
        Me.ConnectionSettingList.EndUpdate()

        UpdateWindow()
    End Sub

    ''' <summary>
    ''' Mirror of UpButton_Click; the last item cannot move down.
    ''' </summary>
    Private Sub DownButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DownButton.Click
        If Me.ConnectionSettingList.SelectedIndices.Count <= 0 Then
            Return
        End If

        Dim idx As Integer = Me.ConnectionSettingList.SelectedIndex
        If idx >= Me.ConnectionSettingList.Items.Count - 1 Then
            Return
        End If

        Me.ConnectionSettingList.BeginUpdate()
        pInvokeCount += 1
        Dim c As ConnectionSettingBase
        c = Me.pSetting.ConnectionSettings(idx + 1)
        Me.pSetting.ConnectionSettings(idx + 1) = Me.pSetting.ConnectionSettings(idx)
        Me.pSetting.ConnectionSettings(idx) = c

        Dim obj As Object = Me.ConnectionSettingList.Items(idx + 1)
        Me.ConnectionSettingList.Items(idx + 1) = Me.ConnectionSettingList.Items(idx)
        Me.ConnectionSettingList.Items(idx) = obj

        Me.ConnectionSettingList.SelectedIndex = idx + 1
        pIsUpdated = True
        pInvokeCount -= 1
        Me.ConnectionSettingList.EndUpdate()

        UpdateWindow()
    End Sub

    ''' <summary>
    ''' Serialises the selected setting to a file the user chooses.
    ''' </summary>
    Private Sub ExportButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExportButton.Click
        If Me.ConnectionSettingList.SelectedItems.Count <= 0 Then
            Return
        End If

        SaveFileDialog1.Title = "Export Connection Setting"
        SaveFileDialog1.FileName = Me.SelectedConnectionSetting.Name & ".xml"
        SaveFileDialog1.DefaultExt = "xml"
        SaveFileDialog1.Filter = "XML files (*.xml)|*.xml|Text files (*.txt)|*.txt|All files (*.*)|*.*"

        If SaveFileDialog1.ShowDialog(Me) <> DialogResult.OK Then
            Return
        End If

        Try
            Dim f As String = SaveFileDialog1.FileName
            ' FsManager.FsTypes is passed as extra types so that derived settings can be written
            ' through the base type.
            Dim xS As Xml.Serialization.XmlSerializer = New Xml.Serialization.XmlSerializer(GetType(ConnectionSettingBase), FsManager.FsTypes)
            ' The XML is built in memory first, so the file is created only after serialisation
            ' has succeeded. Disposing the writer flushes it into ms before ToArray.
            Using ms As New System.IO.MemoryStream
                Using sw As System.IO.TextWriter = New System.IO.StreamWriter(ms)
                    xS.Serialize(sw, Me.SelectedConnectionSetting)
                End Using

                ' ファイルへ書き込む
                Using fs As New System.IO.FileStream(f, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                    Dim bytes As Byte() = ms.ToArray()
                    fs.Write(bytes, 0, bytes.Length)
                End Using
            End Using

        Catch ex As Exception
            ' Any failure in serialising or writing ends here with one generic message.
            MessageBox.Show("Error occurred during exporting settings")
        End Try
    End Sub

    ''' <summary>
    ''' Reads one setting from an XML file and appends it to both lists without selecting it.
    ''' </summary>
    Private Sub ImportButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ImportButton.Click
        OpenFileDialog1.Title = "Import Connection Setting"
        OpenFileDialog1.FileName = ""
        OpenFileDialog1.DefaultExt = "xml"
        OpenFileDialog1.Filter = "XML files (*.xml)|*.xml|Text files (*.txt)|*.txt|All files (*.*)|*.*"

        If OpenFileDialog1.ShowDialog(Me) <> DialogResult.OK Then
            Return
        End If
        Try
            Dim f As String = OpenFileDialog1.FileName

            ' Uses the same extra types as export so that any derived setting type written there
            ' can be read back.
            Dim xS As Xml.Serialization.XmlSerializer = New Xml.Serialization.XmlSerializer(GetType(ConnectionSettingBase), FsManager.FsTypes)
            Dim c As ConnectionSettingBase
            Using sr As System.IO.TextReader = New System.IO.StreamReader(f)
                Dim readerSettings As New Xml.XmlReaderSettings()
                ' DTDs are rejected and no resolver is set, so external references in the file are
                ' not fetched.
                readerSettings.DtdProcessing = Xml.DtdProcessing.Prohibit
                readerSettings.XmlResolver = Nothing
                Using xr As Xml.XmlReader = Xml.XmlReader.Create(sr, readerSettings)
                    c = CType(xS.Deserialize(xr), ConnectionSettingBase)
                End Using
            End Using

            ' Added only after deserialisation succeeds, so a failed import leaves both lists
            ' unchanged.
            Me.pSetting.ConnectionSettings.Add(c)
            Me.ConnectionSettingList.Items.Add(c)

            pIsUpdated = True
        Catch ex As Exception
            MessageBox.Show("Error occurred during importing settings")

        End Try
    End Sub

    ''' <summary>
    ''' Enables the action buttons only when something is selected. Up is disabled at index 0 and
    ''' Down at the last index, so with a single item both are off.
    ''' </summary>
    Private Sub UpdateWindow()
        If Me.ConnectionSettingList.SelectedItems.Count > 0 Then
            Me.ConnectButton.Enabled = True
            Me.DeleteButton.Enabled = True
            Me.EditButton.Enabled = True
            Me.CopyButton.Enabled = True
            Me.UpButton.Enabled = Me.ConnectionSettingList.SelectedIndex > 0
            Me.DownButton.Enabled = Me.ConnectionSettingList.SelectedIndex < Me.ConnectionSettingList.Items.Count - 1
            Me.ExportButton.Enabled = True
        Else
            Me.ConnectButton.Enabled = False
            Me.DeleteButton.Enabled = False
            Me.EditButton.Enabled = False
            Me.CopyButton.Enabled = False
            Me.UpButton.Enabled = False
            Me.DownButton.Enabled = False
            Me.ExportButton.Enabled = False
        End If
    End Sub
End Class
