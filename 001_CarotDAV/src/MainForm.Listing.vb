Imports System.Globalization
Imports Valrador.Fs

Partial Public Class MainForm
    Inherits Form

#Region "Layout"
    ''' <summary>
    ''' Mono's ToolStripPanel puts the designer's three strips into one row, under each other; off
    ''' Windows they are docked to the top of the form instead, in the same order.
    ''' </summary>
    Private Sub MainForm_ArrangeToolStrips(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then Exit Sub
        Me.SuspendLayout()
        For Each ts As ToolStrip In New ToolStrip() {ExpandToolStrip1, ToolStrip1, MenuStrip1}
            ts.Dock = DockStyle.Top
            Me.Controls.Add(ts)
        Next
        ' Its bottom panel makes no room for the status bar shown later; that goes to the form too.
        StatusStrip1.Dock = DockStyle.Bottom
        Me.Controls.Add(StatusStrip1)
        ' Mono lays a hosted control out at its preferred size, 0 wide for a TextBox; 100 is the
        ' designer's width.
        SearchToolStripTextBox.TextBox.MinimumSize = New Size(100, 0)
        Me.ResumeLayout()
    End Sub
#End Region

#Region "Connection"
    Private Sub Disconnect()
        InnerDisconnect()
        Me.Text = Application.ProductName
        ShowConnectionSettings(Nothing, Nothing, True)
        UpdateFavicon()
        UpdateClipBoard()
        UpdateWindow()
    End Sub

    ''' <summary>
    ''' Drops the client, the listing and the history of the current connection.
    ''' </summary>
    Private Sub InnerDisconnect()
        If pFs IsNot Nothing Then
            RemoveHandler pFs.LogMessage, AddressOf Client_OnMessage
            pFs.ResetConnection()
        End If
        pFs = Nothing
        pCurrentConnectionSetting = Nothing
        pIsTemporaryConnection = False
        pCurrentResourceInfoList.Clear()
        pUriHistory.Clear()
        pCurrentHistoryNode = Nothing
        pCache.Clear()
    End Sub
#End Region

#Region "Show Entries"
    Private Function ShowEntriesByUri(ByVal target As Uri, ByVal enablecache As Boolean) As Boolean
        Return ShowEntries(Fs_GetInfoAndInnerEntries(target, Nothing, Nothing, enablecache), Nothing)
    End Function

    ''' <summary>
    ''' historynode is the entry of the back/forward history to show; Nothing adds a new entry.
    ''' </summary>
    Private Function ShowEntriesById(ByVal id As ResourceId, ByVal enablecache As Boolean, ByVal historynode As LinkedListNode(Of HistoryNode)) As Boolean
        Return ShowEntries(Fs_GetInfoAndInnerEntries(Nothing, id, Nothing, enablecache), historynode)
    End Function

    Private Function ShowEntriesByParent(ByVal id As ResourceId, ByVal enablecache As Boolean) As Boolean
        Return ShowEntries(Fs_GetInfoAndInnerEntries(Nothing, Nothing, id, enablecache), Nothing)
    End Function

    ''' <summary>
    ''' Shows a listing (the folder first, then its entries). Nothing, as on cancel, changes nothing
    ''' and gives False.
    ''' </summary>
    Private Function ShowEntries(ByVal ris() As ResourceInfo, ByVal historynode As LinkedListNode(Of HistoryNode)) As Boolean
        If ris Is Nothing OrElse ris.Length = 0 Then Return False

        pCurrentResourceInfoList.Clear()
        pCurrentResourceInfoList.AddRange(ris)

        If historynode IsNot Nothing Then
            pCurrentHistoryNode = historynode
        ElseIf pCurrentHistoryNode Is Nothing OrElse pCurrentHistoryNode.Value.Id <> ris(0).Id Then
            ' A new location drops the entries ahead of the current one.
            While pCurrentHistoryNode IsNot Nothing AndAlso pCurrentHistoryNode.Next IsNot Nothing
                pUriHistory.Remove(pCurrentHistoryNode.Next)
            End While
            pCurrentHistoryNode = pUriHistory.AddLast(New HistoryNode(ris(0).Id))
        End If

        UriToolStripTextBox.Text = ris(0).Id.Uri.ToString()
        UpdateResourceListViewItem(Nothing, Nothing)
        UpdateWindow()
        Return True
    End Function
#End Region

#Region "Resource List View"
    ''' <summary>
    ''' Without newinfo the rows are rebuilt from the current listing (entry 0, the folder itself,
    ''' is left out) through the search filter. With newinfo only that row is added, or replaces
    ''' the row of oldinfo.
    ''' </summary>
    Private Sub UpdateResourceListViewItem(ByVal newinfo As ResourceInfo, ByVal oldinfo As ResourceInfo)
        If Not IsConnected Then Exit Sub
        ResourceListView.BeginUpdate()
        If newinfo Is Nothing Then ResourceListView.Items.Clear()
        For i As Integer = 1 To pCurrentResourceInfoList.Count - 1
            Dim ri As ResourceInfo = pCurrentResourceInfoList(i)
            If newinfo IsNot Nothing AndAlso ri IsNot newinfo Then Continue For
            Dim item As ListViewItem = CreateListItemFromResource(ri)
            If pCurrentFilter IsNot Nothing AndAlso Not item.Text.Contains(pCurrentFilter.OriginalString) Then Continue For
            Dim replaced As Boolean = False
            If oldinfo IsNot Nothing Then
                For j As Integer = 0 To ResourceListView.Items.Count - 1
                    If ResourceListView.Items(j).Tag Is oldinfo Then
                        ResourceListView.Items(j) = item
                        replaced = True
                        Exit For
                    End If
                Next
            End If
            If Not replaced Then ResourceListView.Items.Add(item)
            ResourceListView.SetTileVisibleColumn(item.Index, 3, 4)
            If ri.IsEncrypted Then
                WallMarkListView.ListViewOverlay(item, WallMarkListView.MarkType.Encrypt)
            End If
        Next
        UpdateResourceListViewGroup()
        UpdateResourceListViewView()
        ResourceListView.EndUpdate()
    End Sub

    ''' <summary>
    ''' A row for a remote resource: the sub-items follow ResourceListViewColumnNames, the image is
    ''' Collection, Resource, Split Resource or Error (0 to 3), and the colour marks minor,
    ''' compressed, split and encrypted resources, the last one winning.
    ''' </summary>
    Private Function CreateListItemFromResource(ByVal ri As ResourceInfo) As ListViewItem
        Dim item As New ListViewItem
        item.Tag = ri
        item.Text = UriUtil.GetLastName(ri.Id.Uri)
        item.SubItems.Add(ri.Id.Uri.ToString())
        item.SubItems.Add(ri.StatusDescription)
        item.SubItems.Add(If(ri.IsCollection OrElse ri.Size < 0, "", ri.Size.ToString("#,0", CultureInfo.CurrentCulture)))
        item.SubItems.Add(If(ri.LastModifiedTime = DateTime.MinValue, "", ri.LastModifiedTime.ToString(CultureInfo.CurrentCulture)))
        item.SubItems.Add(If(ri.CreationTime = DateTime.MinValue, "", ri.CreationTime.ToString(CultureInfo.CurrentCulture)))
        If ri.HasError Then
            item.ImageIndex = 3
        ElseIf ri.IsCollection Then
            item.ImageIndex = 0
        ElseIf ri.IsSplitted Then
            item.ImageIndex = 2
        Else
            item.ImageIndex = 1
        End If
        If ri.IsMinor Then item.ForeColor = MinorColor
        If (ri.Attribute And System.IO.FileAttributes.Compressed) <> 0 Then item.ForeColor = CompressedColor
        If ri.IsSplitted Then item.ForeColor = SplitColor
        If ri.IsEncrypted Then item.ForeColor = EncryptedColor
        Return item
    End Function

    ''' <summary>
    ''' Puts the rows into the groups of pSetting.Group: first letter of the name, size range or
    ''' type (a connection's type, a file's extension); folders and connections have no size and go
    ''' to "Other".
    ''' </summary>
    Private Sub UpdateResourceListViewGroup()
        ResourceListView.BeginUpdate()
        ResourceListView.Groups.Clear()
        Dim group As WebDAVClientSetting.GroupType = pSetting.Group
        GroupNoneToolStripMenuItem.Checked = (group = WebDAVClientSetting.GroupType.None)
        GroupNoneToolStripMenuItem1.Checked = GroupNoneToolStripMenuItem.Checked
        GroupNameToolStripMenuItem.Checked = (group = WebDAVClientSetting.GroupType.Name)
        GroupNameToolStripMenuItem1.Checked = GroupNameToolStripMenuItem.Checked
        GroupSizeToolStripMenuItem.Checked = (group = WebDAVClientSetting.GroupType.Size)
        GroupSizeToolStripMenuItem1.Checked = GroupSizeToolStripMenuItem.Checked
        GroupTypeToolStripMenuItem.Checked = (group = WebDAVClientSetting.GroupType.Type)
        GroupTypeToolStripMenuItem1.Checked = GroupTypeToolStripMenuItem.Checked
        ResourceListView.ShowGroups = (group <> WebDAVClientSetting.GroupType.None)
        If group <> WebDAVClientSetting.GroupType.None Then
            Dim groups As New Dictionary(Of String, ListViewGroup)
            For Each item As ListViewItem In ResourceListView.Items
                Dim key As String = GetGroupName(item, group)
                If Not groups.ContainsKey(key) Then
                    groups.Add(key, New ListViewGroup(key, key))
                End If
            Next
            Dim order As New List(Of String)(groups.Keys)
            Dim fixedorder() As String = If(group = WebDAVClientSetting.GroupType.Name, pNameGroupList, If(group = WebDAVClientSetting.GroupType.Size, pSizeGroupList, Nothing))
            If fixedorder Is Nothing Then
                order.Sort(StringComparer.CurrentCultureIgnoreCase)
            Else
                order.Sort(Function(a, b) Array.IndexOf(fixedorder, a).CompareTo(Array.IndexOf(fixedorder, b)))
            End If
            For Each key As String In order
                ResourceListView.Groups.Add(groups(key))
            Next
            ' Mono takes an item into a group only once the group is in the list.
            For Each item As ListViewItem In ResourceListView.Items
                item.Group = groups(GetGroupName(item, group))
            Next
        End If
        ResourceListView.EndUpdate()
    End Sub

    Private Shared Function GetGroupName(ByVal item As ListViewItem, ByVal group As WebDAVClientSetting.GroupType) As String
        Dim ri As ResourceInfo = TryCast(item.Tag, ResourceInfo)
        Select Case group
            Case WebDAVClientSetting.GroupType.Name
                Dim c As Char = If(item.Text.Length > 0, Char.ToUpperInvariant(item.Text(0)), " "c)
                If c >= "0"c AndAlso c <= "9"c Then Return pNameGroupList(0)
                If c >= "A"c AndAlso c <= "H"c Then Return pNameGroupList(1)
                If c >= "I"c AndAlso c <= "P"c Then Return pNameGroupList(2)
                If c >= "Q"c AndAlso c <= "Z"c Then Return pNameGroupList(3)
                Return pNameGroupList(4)
            Case WebDAVClientSetting.GroupType.Size
                If ri Is Nothing OrElse ri.IsCollection OrElse ri.Size < 0 Then Return pSizeGroupList(6)
                Dim limits() As Long = {10L << 10, 100L << 10, 1L << 20, 16L << 20, 128L << 20}
                For i As Integer = 0 To limits.Length - 1
                    If ri.Size < limits(i) Then Return pSizeGroupList(i)
                Next
                Return pSizeGroupList(5)
            Case Else
                If ri Is Nothing Then
                    For Each pair As FsManager.TypeNamePair In FsManager.GetFsNameAndType()
                        If pair.Type Is item.Tag.GetType() Then Return pair.Name
                    Next
                    Return item.Tag.GetType().Name
                End If
                If ri.IsCollection Then Return "Folder"
                Dim ext As String = System.IO.Path.GetExtension(item.Text)
                Return If(String.IsNullOrEmpty(ext), "File", ext.ToUpperInvariant())
        End Select
    End Function

    ''' <summary>
    ''' Applies pSetting.View and AutoColumnWidth, with the check marks of the three View menus.
    ''' </summary>
    Private Sub UpdateResourceListViewView()
        ResourceListView.View = pSetting.View
        Dim marks()() As ToolStripMenuItem = { _
            New ToolStripMenuItem() {LargeIconToolStripMenuItem, LargeIconToolStripMenuItem1, LargeIconToolStripMenuItem2}, _
            New ToolStripMenuItem() {SmallIconToolStripMenuItem, SmallIconToolStripMenuItem1, SmallIconToolStripMenuItem2}, _
            New ToolStripMenuItem() {ListToolStripMenuItem, ListToolStripMenuItem1, ListToolStripMenuItem2}, _
            New ToolStripMenuItem() {TileToolStripMenuItem, TileToolStripMenuItem1, TileToolStripMenuItem2}, _
            New ToolStripMenuItem() {DetailToolStripMenuItem, DetailToolStripMenuItem1, DetailToolStripMenuItem2}}
        Dim views() As View = {View.LargeIcon, View.SmallIcon, View.List, View.Tile, View.Details}
        For i As Integer = 0 To views.Length - 1
            For Each m As ToolStripMenuItem In marks(i)
                m.Checked = (views(i) = pSetting.View)
            Next
        Next
        AutoColumnWidthToolStripMenuItem.Checked = pSetting.AutoColumnWidth
        AutoColumnWidthToolStripMenuItem1.Checked = pSetting.AutoColumnWidth
        AutoColumnWidthToolStripMenuItem2.Checked = pSetting.AutoColumnWidth
        If pSetting.AutoColumnWidth AndAlso pSetting.View = View.Details AndAlso ResourceListView.Items.Count > 0 Then
            ResourceListView.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)
        End If
    End Sub

    Private Sub SortSizeToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SortSizeToolStripMenuItem.Click
        SortResourceListView(3)
    End Sub

    ''' <summary>
    ''' Sorts by a column of ResourceListViewColumnNames; the same one again reverses the order.
    ''' </summary>
    Private Sub SortResourceListView(ByVal column As Integer)
        Dim s As String = ResourceListViewColumnNames(column)
        pSetting.SortString = If(pSetting.SortString = s, "-" & s, s)
        ResourceListView.ListViewItemSorter = New ResourceListViewItemComparer(pSetting.SortString)
        ResourceListView.Sort()
    End Sub
#End Region

#Region "Data Transfer"
    ''' <summary>
    ''' Finds what clipboard or drag data offers: the resources of a CarotDAVDataObject, or local
    ''' files. Nothing when it offers neither.
    ''' </summary>
    Private Function ExtractDataObject(ByVal d As IDataObject, ByVal allowed As DragDropEffects) As ExtractedData
        If d Is Nothing Then Return Nothing
        Try
            Dim x As New ExtractedData
            x.AllowedEffect = allowed
            x.DataObject = FindCarotDAVDataObject(d)
            ' Off Windows the clipboard holds the mark SetClipboardDataObject left instead.
            If x.DataObject Is Nothing AndAlso pLastCopyCutDataObject IsNot Nothing AndAlso TryCast(d.GetData(GetType(CarotDAVDataObject).FullName), String) = pLastCopyCutDataObject.GetHashCode().ToString() Then
                x.DataObject = pLastCopyCutDataObject
            End If
            If x.DataObject IsNot Nothing Then
                x.Type = ExtractedData.DataType.CarotDAV
                x.PreferredEffect = x.DataObject.GetPreferredDropEffect()
                Return x
            End If
            If d.GetDataPresent(DataFormats.FileDrop) Then
                x.Type = ExtractedData.DataType.FileDrop
                x.Files = TryCast(d.GetData(DataFormats.FileDrop), String())
                Dim ms As System.IO.MemoryStream = TryCast(d.GetData(Valrador.Com.ShellClipboardFormats.PreferredDropEffect), System.IO.MemoryStream)
                If ms IsNot Nothing AndAlso ms.Length >= 4 Then
                    x.PreferredEffect = CType(BitConverter.ToInt32(ms.ToArray(), 0), DragDropEffects)
                End If
                If x.Files IsNot Nothing AndAlso x.Files.Length > 0 Then Return x
            End If
        Catch ex As Exception
            LogWriter.WriteException(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The data object of this program behind d: Windows wraps it in objects that keep it in a
    ''' field named innerData; Mono stores it under its type name.
    ''' </summary>
    Private Shared Function FindCarotDAVDataObject(ByVal d As IDataObject) As CarotDAVDataObject
        Dim o As Object = d
        While o IsNot Nothing AndAlso Not TypeOf o Is CarotDAVDataObject
            Dim f As Reflection.FieldInfo = o.GetType().GetField("innerData", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            If f Is Nothing Then Exit While
            o = f.GetValue(o)
        End While
        If TypeOf o Is CarotDAVDataObject Then Return DirectCast(o, CarotDAVDataObject)
        If d.GetDataPresent(GetType(CarotDAVDataObject).FullName) Then
            Return TryCast(d.GetData(GetType(CarotDAVDataObject).FullName), CarotDAVDataObject)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The effect a drop or paste into the current folder has. Ctrl copies and Shift moves;
    ''' without keys the source's preferred effect applies, else a move inside this window and a
    ''' copy otherwise. Resources of this connection move or copy on the server, those of another
    ''' connection can only be copied, local files either. Nothing goes into a file system that cannot write.
    ''' </summary>
    Private Function CalcDataTransferEffect(ByVal x As ExtractedData, ByVal keystate As Integer, ByVal internal As Boolean) As DragDropEffects
        If x Is Nothing OrElse Not IsConnected OrElse (pFs.Ability And FsAbility.Write) = FsAbility.None Then Return DragDropEffects.None
        Dim possible As DragDropEffects = DragDropEffects.None
        If x.Type = ExtractedData.DataType.CarotDAV Then
            If x.DataObject.ConnectionSetting Is CurrentConnectionSetting Then
                If x.DataObject.CanCopyInternally Then possible = possible Or DragDropEffects.Copy
                If x.DataObject.CanMoveInternally Then possible = possible Or DragDropEffects.Move
            Else
                possible = DragDropEffects.Copy
            End If
        Else
            possible = DragDropEffects.Copy Or DragDropEffects.Move
        End If
        possible = possible And x.AllowedEffect

        Dim wanted As DragDropEffects
        If (keystate And 8) <> 0 Then
            wanted = DragDropEffects.Copy
        ElseIf (keystate And 4) <> 0 Then
            wanted = DragDropEffects.Move
        ElseIf x.PreferredEffect <> DragDropEffects.None Then
            wanted = x.PreferredEffect
        ElseIf internal Then
            wanted = DragDropEffects.Move
        Else
            wanted = DragDropEffects.Copy
        End If
        If (possible And wanted And DragDropEffects.Move) <> 0 Then Return DragDropEffects.Move
        If (possible And DragDropEffects.Copy) <> 0 Then Return DragDropEffects.Copy
        If (possible And DragDropEffects.Move) <> 0 Then Return DragDropEffects.Move
        Return DragDropEffects.None
    End Function

    ''' <summary>
    ''' Carries out a drop or paste into target: resources of this connection are copied or moved
    ''' on the server, those of another connection uploaded as virtual files, local files uploaded.
    ''' Returns the effect performed.
    ''' </summary>
    Private Function PerformDataTransfer(ByVal d As IDataObject, ByVal effect As DragDropEffects, ByVal target As ResourceId, ByVal internaldrag As Boolean, ByVal paste As Boolean) As DragDropEffects
        If effect = DragDropEffects.None OrElse target Is Nothing OrElse Not IsConnected Then Return DragDropEffects.None
        Dim x As ExtractedData = ExtractDataObject(d, effect)
        If x Is Nothing Then Return DragDropEffects.None
        If x.Type = ExtractedData.DataType.FileDrop Then
            Upload(x.Files, target, d, effect)
            Return effect
        End If
        If x.DataObject.ConnectionSetting IsNot CurrentConnectionSetting Then
            Dim vfinfos() As Valrador.Com.VirtualFileInfo = x.DataObject.GetVirtualFiles(True)
            If vfinfos Is Nothing Then Return DragDropEffects.None
            UploadDescriptors(vfinfos, target, Nothing, DragDropEffects.Copy)
            Return DragDropEffects.Copy
        End If
        Dim cm As New ConflictPromptManager
        Dim em As New ErrorPromptManager
        For Each ri As ResourceInfo In x.DataObject.Resources
            If effect = DragDropEffects.Move Then
                ' A move into the folder it already is in changes nothing.
                If UriUtil.IsChild(target.Uri, ri.Id.Uri) Then Continue For
                If Not Fs_Move(ri.Id, target, Nothing, cm, em) Then Exit For
            ElseIf Not Fs_Copy(ri.Id, target, Nothing, cm, em) Then
                Exit For
            End If
        Next
        If effect = DragDropEffects.Move Then
            x.DataObject.MovedByTarget = True
            ' The clipboard would point at resources that are gone.
            If paste Then Clipboard.Clear()
        End If
        Return effect
    End Function

    Private Sub DataObject_Release(ByVal sender As Object, ByVal e As EventArgs)
        Dim dobj As CarotDAVDataObject = TryCast(sender, CarotDAVDataObject)
        If dobj Is Nothing Then Exit Sub
        SyncLock pDataObjectList
            pDataObjectList.Remove(dobj)
        End SyncLock
        If pLastCopyCutDataObject Is dobj Then pLastCopyCutDataObject = Nothing
        RemoveHandler dobj.Release, AddressOf DataObject_Release
        dobj.Dispose()
    End Sub

    ''' <summary>
    ''' Before the window closes: while another program still transfers from one of its data
    ''' objects the user decides; then the clipboard is emptied if it holds this window's data,
    ''' and every data object is released.
    ''' </summary>
    Private Function TryDisconnectOLE() As Boolean
        Dim dataObjects() As CarotDAVDataObject
        SyncLock pDataObjectList
            dataObjects = pDataObjectList.ToArray()
        End SyncLock
        For Each dobj As CarotDAVDataObject In dataObjects
            If dobj.IsInOperation OrElse dobj.IsInUsebymyself Then
                If MessageBox.Show(Me, "Files are still being transferred to other programs. Close anyway?", Application.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
                    Return False
                End If
                Exit For
            End If
        Next
        If pLastCopyCutDataObject IsNot Nothing Then
            Try
                Dim x As ExtractedData = ExtractDataObject(Clipboard.GetDataObject(), DragDropEffects.All)
                If x IsNot Nothing AndAlso x.DataObject Is pLastCopyCutDataObject Then Clipboard.Clear()
            Catch ex As Exception
                LogWriter.WriteException(ex)
            End Try
        End If
        For Each dobj As CarotDAVDataObject In dataObjects
            DataObject_Release(dobj, EventArgs.Empty)
        Next
        Return True
    End Function
#End Region

End Class
