' Drives the main list view, which shows the saved connection settings while disconnected and the
' entries of the current remote folder while connected, and turns menu and toolbar commands into
' calls on the file system layer. Most commands branch on IsConnected, and each row carries its
' model object in Tag: a ConnectionSettingBase when disconnected, a ResourceInfo when connected.
' Both image lists hold eight fixed images followed by one favicon per connection setting, and
' connection rows index into that tail. Cache change events are moved to the UI thread and patch
' pCurrentResourceInfoList and the rows in place instead of reloading the folder. Setting edits
' are written through SaveCurrentSetting, which lets the user retry, abort or ignore a failed
' save.
Imports System.IO
Imports Valrador.Fs
Imports System.Globalization

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region "Resource List View Lifecycle"

#Region "To Connection List"
    ''' <summary>
    ''' Fills the list with connection settings. With newsetting Nothing the list is rebuilt from
    ''' scratch; otherwise only newsetting is processed, and it is appended or, when oldsetting is
    ''' given, put in place of the row tagged with oldsetting so its position is kept. refresh
    ''' clears the search filter first, so a full refresh shows every setting. All row changes run
    ''' between BeginUpdate and EndUpdate, so the list repaints once.
    ''' </summary>
    Private Sub ShowConnectionSettings(Optional ByVal newsetting As ConnectionSettingBase = Nothing, Optional ByVal oldsetting As ConnectionSettingBase = Nothing, Optional ByVal refresh As Boolean = True)
        If refresh Then
            Me.pCurrentFilter = Nothing
            Me.SearchToolStripTextBox.Text = ""
            Me.SearchToolStripButton.Enabled = False
            Me.SearchToolStripButton.Image = Nothing
        End If
        Me.ResourceListView.BeginUpdate()

        ' A single-setting update keeps the other rows and only drops the selection, so the
        ' updated row ends up as the only selected one.
        If newsetting Is Nothing Then
            Me.ResourceListView.Items.Clear()
        Else
            Me.ResourceListView.SelectedItems.Clear()
        End If

        For i As Integer = 0 To Me.pSetting.ConnectionSettings.Count - 1
            If Not newsetting Is Nothing Then
                If Not Me.pSetting.ConnectionSettings(i) Is newsetting Then
                    Continue For
                End If
            End If
            ' Objects whose exact type is ConnectionSettingBase are skipped; only subclasses get a
            ' row.
            If Not Me.pSetting.ConnectionSettings(i).GetType() Is GetType(ConnectionSettingBase) Then
                Dim item As New ListViewItem
                Dim cs As ConnectionSettingBase = Me.pSetting.ConnectionSettings(i)
                ' With an active filter, a setting is listed only if its name contains the
                ' filter's OriginalString, using the case-sensitive String.Contains.
                If Not Me.pCurrentFilter Is Nothing Then
                    If Not cs.Name.Contains(Me.pCurrentFilter.OriginalString) Then
                        Continue For
                    End If
                End If

                item.Tag = cs
                item.Text = cs.Name
                item.SubItems.Add(cs.TargetUri.ToString())
                item.SubItems.Add("")
                item.SubItems.Add("")
                item.SubItems.Add("")
                ' The image index follows the image list layout built by InitImageList and
                ' UpdateImageList: eight fixed images, then one favicon per setting in list order.
                ' The setting at index 2 therefore uses image 10.
                item.ImageIndex = i + 8
                If cs.AutoSplit Then
                    item.ForeColor = SplitColor
                End If
                ' Checked after AutoSplit, so a setting that is both split and encrypted shows
                ' EncryptedColor.
                If cs.UseEncryption Then
                    item.ForeColor = EncryptedColor
                End If

                If oldsetting Is Nothing Then
                    Me.ResourceListView.Items.Add(item)
                Else
                    ' The old row is found by reference on its Tag and overwritten at the same
                    ' index. This matters because ShowConnectionSettingForm may hand back a
                    ' different object for an edited setting.
                    For oldindex As Integer = 0 To Me.ResourceListView.Items.Count - 1
                        If Me.ResourceListView.Items(oldindex).Tag Is oldsetting Then
                            Me.ResourceListView.Items(oldindex) = item
                            Exit For
                        End If
                    Next
                End If

                Me.ResourceListView.SetTileVisibleColumn(item.Index, 1)
                ' SecureType.None and SecureType.Warning both get the warning overlay; Secure gets
                ' none.
                Select Case cs.SecureType
                    Case SecureType.None
                        WallMarkListView.ListViewOverlay(item, WallMarkListView.MarkType.Warning)
                    Case SecureType.Secure
                        'NOP
                    Case SecureType.Warning
                        WallMarkListView.ListViewOverlay(item, WallMarkListView.MarkType.Warning)
                End Select

                If Not newsetting Is Nothing Then
                    item.Focused = True
                    item.Selected = True
                End If
            End If
        Next i

        Me.UpdateResourceListViewGroup()
        Me.UpdateResourceListViewView()

        ' After a single-setting update the first selected row is newsetting's row, so the list
        ' scrolls to it.
        If Me.ResourceListView.SelectedIndices.Count > 0 Then
            Me.ResourceListView.EnsureVisible(Me.ResourceListView.SelectedIndices(0))
        End If

        Me.ResourceListView.EndUpdate()
        Me.UpdateWindow()
    End Sub
#End Region

#Region "Image List initialization"
    ''' <summary>
    ''' Builds the fixed head of both image lists. Six named icons go to indices 0 to 5 (Collection,
    ''' Resource, Split Resource, Error, Security Overlay, Warning Overlay), then two blank bitmaps
    ''' fill 6 and 7, so each list holds exactly eight images before any favicon is added.
    ''' UpdateImageList trims back to these eight, and connection rows use index i + 8.
    ''' </summary>
    Private Sub InitImageList()
        ' Each resource icon is converted at the list's own image size, and the temporary Icon is
        ' disposed once its bitmap is taken.
        Using ico As New Icon(My.Resources.Collection, Me.LargeImageList.ImageSize)
            Me.LargeImageList.Images.Add("Collection", ico.ToBitmap())
        End Using

        Using ico As New Icon(My.Resources.Document, Me.LargeImageList.ImageSize)
            Me.LargeImageList.Images.Add("Resource", ico.ToBitmap())
        End Using

        Using ico As New Icon(My.Resources.Document_Split, Me.LargeImageList.ImageSize)
            Me.LargeImageList.Images.Add("Split Resource", ico.ToBitmap())
        End Using

        Using ico As New Icon(My.Resources._Error, Me.LargeImageList.ImageSize)
            Me.LargeImageList.Images.Add("Error", ico.ToBitmap())
        End Using

        Using ico As New Icon(My.Resources.Security_Overlay, Me.LargeImageList.ImageSize)
            Me.LargeImageList.Images.Add("Security Overlay", ico.ToBitmap())
        End Using

        Using ico As New Icon(My.Resources.Warning_Overlay, Me.LargeImageList.ImageSize)
            Me.LargeImageList.Images.Add("Warning Overlay", ico.ToBitmap())
        End Using

        Me.LargeImageList.Images.Add(New Bitmap(Me.LargeImageList.ImageSize.Width, Me.LargeImageList.ImageSize.Height))
        Me.LargeImageList.Images.Add(New Bitmap(Me.LargeImageList.ImageSize.Width, Me.LargeImageList.ImageSize.Height))


        Using ico As New Icon(My.Resources.Collection, Me.SmallImageList.ImageSize)
            Me.SmallImageList.Images.Add("Collection", ico.ToBitmap())
        End Using

        Using ico As New Icon(My.Resources.Document, Me.SmallImageList.ImageSize)
            Me.SmallImageList.Images.Add("Resource", ico.ToBitmap())
        End Using

        Using ico As New Icon(My.Resources.Document_Split, Me.SmallImageList.ImageSize)
            Me.SmallImageList.Images.Add("Split Resource", ico.ToBitmap())
        End Using

        Using ico As New Icon(My.Resources._Error, Me.SmallImageList.ImageSize)
            Me.SmallImageList.Images.Add("Error", ico.ToBitmap())
        End Using

        Using ico As New Icon(My.Resources.Security_Overlay, Me.SmallImageList.ImageSize)
            Me.SmallImageList.Images.Add("Security Overlay", ico.ToBitmap())
        End Using

        Using ico As New Icon(My.Resources.Warning_Overlay, Me.SmallImageList.ImageSize)
            Me.SmallImageList.Images.Add("Warning Overlay", ico.ToBitmap())
        End Using

        Me.SmallImageList.Images.Add(New Bitmap(Me.SmallImageList.ImageSize.Width, Me.SmallImageList.ImageSize.Height))
        Me.SmallImageList.Images.Add(New Bitmap(Me.SmallImageList.ImageSize.Width, Me.SmallImageList.ImageSize.Height))


        ' Registers image 4 (Security Overlay) and image 5 (Warning Overlay) as overlay images 1
        ' and 2 in both lists; these indices depend on the add order above.
        WallMarkListView.SetOverlayIcon(Me.LargeImageList, 4, 1)
        WallMarkListView.SetOverlayIcon(Me.LargeImageList, 5, 2)

        WallMarkListView.SetOverlayIcon(Me.SmallImageList, 4, 1)
        WallMarkListView.SetOverlayIcon(Me.SmallImageList, 5, 2)


    End Sub

    ''' <summary>
    ''' Rebuilds the favicon tail of both image lists from the current connection settings. Images
    ''' past the first eight are removed from the end and disposed, then one favicon per setting is
    ''' appended under the key i, so setting i lands at index i + 8 as ShowConnectionSettings
    ''' expects. With three settings, each list ends with eleven images.
    ''' </summary>
    Private Sub UpdateImageList()
        While (Me.LargeImageList.Images.Count > 8)
            Dim img As Image = Me.LargeImageList.Images.Item(Me.LargeImageList.Images.Count - 1)
            Me.LargeImageList.Images.RemoveAt(Me.LargeImageList.Images.Count - 1)
            img.Dispose()
        End While

        While (Me.SmallImageList.Images.Count > 8)
            Dim img As Image = Me.SmallImageList.Images.Item(Me.SmallImageList.Images.Count - 1)
            Me.SmallImageList.Images.RemoveAt(Me.SmallImageList.Images.Count - 1)
            img.Dispose()
        End While

        For i As Integer = 0 To Me.pSetting.ConnectionSettings.Count - 1
            ' One favicon is scaled once for each list, and the Using blocks dispose both the
            ' favicon and the scaled copies after their bitmaps are added.
            Using favicon As Icon = GetFavicon(Me.pSetting.ConnectionSettings(i))
                Using ico As New Icon(favicon, Me.LargeImageList.ImageSize)
                    Me.LargeImageList.Images.Add(i.ToString(CultureInfo.CurrentCulture), ico.ToBitmap())
                End Using

                Using ico As New Icon(favicon, Me.SmallImageList.ImageSize)
                    Me.SmallImageList.Images.Add(i.ToString(CultureInfo.CurrentCulture), ico.ToBitmap())
                End Using
            End Using

        Next
    End Sub
#End Region


#End Region

#Region "Resource Change Event"
    ''' <summary>
    ''' Applies a cache change to the open folder without reloading it. The handler runs on the UI
    ''' thread: a call from another thread is re-posted with BeginInvoke and returns at once.
    ''' Changes outside the current folder are ignored. For Delete, Create and PropertyUpdate it
    ''' keeps pCurrentResourceInfoList and the rows in step, and any exception is swallowed, so a
    ''' failed update leaves the view unchanged.
    ''' </summary>
    Private Sub Cache_RemoteResourceChanged(ByVal sender As Object, ByVal e As ResourceChangedEventArgs) Handles pCache.ResourceChanged
        If Me.InvokeRequired Then
            Me.BeginInvoke(Me.RemoteResourceChangedHandler, sender, e)
            Exit Sub
        End If

        Try
            ' ReturnedInfo is either a full ResourceInfo or only a ResourceId. If it is neither,
            ' id.Uri below throws and the Catch ends the handler with no change.
            Dim info As ResourceInfo = TryCast(e.ReturnedInfo, ResourceInfo)
            Dim id As ResourceId = TryCast(e.ReturnedInfo, ResourceId)

            ' With only an id, a placeholder ResourceInfo is built: its URI is forced to end with
            ' a slash, its size is -1 and its time is now.
            If info Is Nothing Then
                info = New ResourceInfo(id, Valrador.Fs.UriUtil.EndWithSlash(id.Uri), -1, DateTime.Now)
                ' A split id wraps another id, so encryption is read from its BaseId and the entry
                ' is flagged as split. A plain id is checked for encryption directly.
                Dim sid As AutoSplitFs.SplitId = TryCast(id, AutoSplitFs.SplitId)
                Dim encid As EncryptFs.EncryptId = Nothing
                If sid Is Nothing Then
                    encid = TryCast(id, EncryptFs.EncryptId)
                Else
                    encid = TryCast(sid.BaseId, EncryptFs.EncryptId)
                    info.IsSplitted = True
                End If
                If Not encid Is Nothing Then
                    info.IsEncrypted = encid.Encrypted
                End If
                ' The placeholder has no per-resource permissions, so its capabilities come from
                ' the connected file system's Ability flags.
                info.CanCopy = (Me.pFs.Ability And Valrador.Fs.FsAbility.Copy) <> Valrador.Fs.FsAbility.None
                info.CanDelete = (Me.pFs.Ability And Valrador.Fs.FsAbility.Delete) <> Valrador.Fs.FsAbility.None
                info.CanMove = (Me.pFs.Ability And Valrador.Fs.FsAbility.Move) <> Valrador.Fs.FsAbility.None
                info.CanRename = (Me.pFs.Ability And Valrador.Fs.FsAbility.Rename) <> Valrador.Fs.FsAbility.None
                info.CanSetInfo = (Me.pFs.Ability And Valrador.Fs.FsAbility.BasicProp) <> Valrador.Fs.FsAbility.None
            Else
                id = info.Id
            End If

            ' Only changes whose URI is a child of the current folder touch the view.
            If Not Valrador.Fs.UriUtil.IsChild(Me.CurrentId.Uri, id.Uri) Then
                Exit Sub
            End If
            ' The rows change, so the commands that follow them are updated at the next idle pass.
            Me.needUpdateWindow = True

            Select Case e.Type
                Case ResourceChangedEventArgs.ChangeType.Delete
                    ' The search starts at index 1, so the entry at index 0 of
                    ' pCurrentResourceInfoList is never removed or replaced by this handler. The
                    ' Create and PropertyUpdate loops work the same way.
                    For j As Integer = 1 To Me.pCurrentResourceInfoList.Count - 1
                        If Me.pCurrentResourceInfoList(j).Id.Uri = id.Uri Then
                            Me.pCurrentResourceInfoList.RemoveAt(j)
                            Exit For
                        End If
                    Next j
                    ' Rows are matched by URI, not by Tag reference, since the event's object need
                    ' not be the one stored in the row. After the row is removed the handler
                    ' returns without regrouping.
                    For i As Integer = 0 To Me.ResourceListView.Items.Count - 1
                        If CType(Me.ResourceListView.Items(i).Tag, ResourceInfo).Id.Uri = id.Uri Then 'if delete
                            Me.ResourceListView.Items.RemoveAt(i)
                            Exit Sub
                        End If
                    Next i
                Case ResourceChangedEventArgs.ChangeType.Create
                    ' Create first drops any existing entry and row with the same URI, so a
                    ' repeated Create event replaces the resource rather than duplicating it.
                    For j As Integer = 1 To Me.pCurrentResourceInfoList.Count - 1
                        If Me.pCurrentResourceInfoList(j).Id.Uri = id.Uri Then
                            Me.pCurrentResourceInfoList.RemoveAt(j)
                            Exit For
                        End If
                    Next j
                    For i As Integer = 0 To Me.ResourceListView.Items.Count - 1
                        If CType(Me.ResourceListView.Items(i).Tag, ResourceInfo).Id.Uri = id.Uri Then 'if exists
                            Me.ResourceListView.Items.RemoveAt(i)
                            Exit For
                        End If
                    Next i
                    Dim newli As ListViewItem = CreateListItemFromResource(info)
                    Me.ResourceListView.BeginUpdate()
                    Me.ResourceListView.Items.Add(newli)
                    Me.pCurrentResourceInfoList.Add(info)
                    ' In tile view, resource rows show columns 3 and 4 under the name, while
                    ' connection rows show column 1.
                    Me.ResourceListView.SetTileVisibleColumn(newli.Index, 3, 4)
                    If info.IsEncrypted Then
                        WallMarkListView.ListViewOverlay(newli, WallMarkListView.MarkType.Encrypt)
                    End If
                    Me.UpdateResourceListViewGroup()
                    Me.ResourceListView.EndUpdate()
                Case ResourceChangedEventArgs.ChangeType.PropertyUpdate
                    ' PropertyUpdate replaces the stored info only when the URI is already
                    ' present; an update for an unknown URI adds nothing.
                    For j As Integer = 1 To Me.pCurrentResourceInfoList.Count - 1 'if exists
                        If Me.pCurrentResourceInfoList(j).Id.Uri = id.Uri Then
                            Me.pCurrentResourceInfoList(j) = info
                            Exit For
                        End If
                    Next
                    For i As Integer = 0 To Me.ResourceListView.Items.Count - 1
                        If CType(Me.ResourceListView.Items(i).Tag, ResourceInfo).Id.Uri = id.Uri Then 'if update
                            ' The new ListViewItem does not carry the old row's selection, so that
                            ' state is copied onto it.
                            Dim selected As Boolean = Me.ResourceListView.Items(i).Selected
                            Dim newli As ListViewItem = CreateListItemFromResource(info)
                            Me.ResourceListView.BeginUpdate()
                            Me.ResourceListView.Items(i) = newli
                            Me.ResourceListView.Items(i).Selected = selected
                            Me.ResourceListView.SetTileVisibleColumn(newli.Index, 3, 4)
                            If info.IsEncrypted Then
                                WallMarkListView.ListViewOverlay(newli, WallMarkListView.MarkType.Encrypt)
                            End If
                            Me.UpdateResourceListViewGroup()
                            Me.ResourceListView.EndUpdate()
                            Exit Sub
                        End If
                    Next i
                ' PropertyChange leaves both the list and the rows untouched.
                Case ResourceChangedEventArgs.ChangeType.PropertyChange

            End Select

        Catch ignored As Exception
        End Try
    End Sub
#End Region

#Region "Folder Navigation Control"
    ''' <summary>
    ''' Passes the current folder id to ShowEntriesByParent, which shows its parent; nothing happens
    ''' when disconnected.
    ''' </summary>
    Private Sub GoToParentResource()
        Dim id As ResourceId
        If Not Me.IsConnected Then
            Exit Sub
        End If
        id = Me.CurrentId
        Me.ShowEntriesByParent(id, True)

        Return
    End Sub

    ''' <summary>
    ''' Runs when an item is activated, and only when exactly one row is selected. A ResourceInfo
    ''' row opens only if it is a collection, so activating a file does nothing. A
    ''' ConnectionSettingBase row connects with that setting.
    ''' </summary>
    Private Sub OpenResource() Handles ResourceListView.ItemActivate
        Dim i As Integer


        If Me.ResourceListView.SelectedIndices.Count <> 1 Then
            Exit Sub
        End If
        i = Me.ResourceListView.SelectedIndices()(0)
        Dim info As ResourceInfo = TryCast(Me.ResourceListView.Items(i).Tag, ResourceInfo)
        If Not info Is Nothing Then
            If info.IsCollection Then
                Me.ShowEntriesById(info.Id, True, Nothing)
            End If
            Exit Sub
        End If
        Dim setting As ConnectionSettingBase = TryCast(Me.ResourceListView.Items(i).Tag, ConnectionSettingBase)

        If Not setting Is Nothing Then
            Me.Connect(setting, False)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' A selection change only sets a flag, and the window state is refreshed later. This avoids
    ''' redoing the work for each of the many events a multi-select can raise.
    ''' </summary>
    Private Sub ResourceListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ResourceListView.SelectedIndexChanged
        Me.needUpdateWindow = True
    End Sub
#End Region

#Region "Transfer Control"
#Region "Open Dialog"
    ''' <summary>
    ''' Uploads one whole local folder into the current remote folder.
    ''' </summary>
    Private Sub OpenUploadFolderDialog()
        If Not Me.IsConnected Then
            Exit Sub
        End If

        Me.FolderBrowserDialog1.ShowNewFolderButton = False
        Me.FolderBrowserDialog1.Description = "Select a folder from which files will be uploaded."
        If Me.FolderBrowserDialog1.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            Me.Upload(New String() {Me.FolderBrowserDialog1.SelectedPath}, Me.CurrentId, Nothing, DragDropEffects.None)
        End If
    End Sub

    ''' <summary>
    ''' Several files may be picked, and all of them are uploaded into the current remote folder.
    ''' </summary>
    Private Sub OpenUploadDialog()
        If Not Me.IsConnected Then
            Exit Sub
        End If
        Me.OpenFileDialog1.Title = "Select Upload Files"
        Me.OpenFileDialog1.Multiselect = True
        Me.OpenFileDialog1.SupportMultiDottedExtensions = True
        Me.OpenFileDialog1.Filter = "All Files (*.*)|*.*"
        If Me.OpenFileDialog1.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            Me.Upload(Me.OpenFileDialog1.FileNames, Me.CurrentId, Nothing, DragDropEffects.None)
        End If
    End Sub

    ''' <summary>
    ''' Downloads every selected row into a local folder the user picks. It needs a connection and
    ''' at least one selected row. Rows are cast to ResourceInfo, which matches the connected list.
    ''' </summary>
    Private Sub OpenDownloadDialog()
        Dim ids() As ResourceId
        If Not Me.IsConnected Then
            Exit Sub
        End If
        If Me.ResourceListView.SelectedIndices.Count < 1 Then
            Exit Sub
        End If
        Me.FolderBrowserDialog1.ShowNewFolderButton = True
        Me.FolderBrowserDialog1.Description = "Select a folder to which files will be downloaded."
        If Me.FolderBrowserDialog1.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            ReDim ids(Me.ResourceListView.SelectedItems.Count - 1)
            For j As Integer = 0 To Me.ResourceListView.SelectedItems.Count - 1
                ids(j) = CType(Me.ResourceListView.SelectedItems(j).Tag, ResourceInfo).Id
            Next j
            ' Download chooses its transfer window from the URI of the first id.
            Me.Download(ids, Me.FolderBrowserDialog1.SelectedPath)
        End If
    End Sub

    ''' <summary>
    ''' Shows properties for the single selected row: resource properties when connected, the
    ''' setting editor when disconnected. With zero or several rows selected it does nothing.
    ''' </summary>
    Private Sub OpenPropertyDialog()
        If Me.IsConnected Then
            If Me.ResourceListView.SelectedItems.Count <> 1 Then
                Exit Sub
            End If
            Me.ShowPropertyForm(CType(Me.ResourceListView.SelectedItems(0).Tag, ResourceInfo))

        Else
            If Me.ResourceListView.SelectedIndices.Count <> 1 Then
                Exit Sub
            End If
            Me.ShowConnectionSettingForm(DirectCast(Me.ResourceListView.SelectedItems(0).Tag, ConnectionSettingBase))
        End If

    End Sub

    ''' <summary>
    ''' Edits a connection setting in its own dialog and stores the result. The dialog gets csb
    ''' through Tag and returns the edited setting through Tag, possibly as a new object. It reopens
    ''' until the name no longer clashes with another setting or the user cancels. If csb is in the
    ''' list it is replaced at its index; otherwise the result is appended and csb becomes Nothing,
    ''' so ShowConnectionSettings appends a row instead of replacing one.
    ''' </summary>
    Private Sub ShowConnectionSettingForm(ByVal csb As ConnectionSettingBase)
        Using setting As Form = csb.GetSettingForm()
            setting.Tag = csb

            While (setting.ShowDialog() = Windows.Forms.DialogResult.OK)

                Dim csb2 As ConnectionSettingBase = DirectCast(setting.Tag, ConnectionSettingBase)
                Dim newindex As Integer = -1
                ' Every setting is scanned. The one that is csb by reference gives the index to
                ' replace, and any other setting with csb2's name is a conflict, which shows a
                ' message and reopens the dialog.
                For i As Integer = 0 To Me.pSetting.ConnectionSettings.Count - 1
                    If Me.pSetting.ConnectionSettings(i) Is csb Then
                        newindex = i
                    ElseIf Me.pSetting.ConnectionSettings(i).Name = csb2.Name Then
                        MessageBox.Show("Setting name is conflicted. Use other name.")
                        Continue While
                    End If
                Next
                If newindex < 0 Then
                    csb = Nothing
                    Me.pSetting.ConnectionSettings.Add(csb2)
                Else
                    Me.pSetting.ConnectionSettings.Item(newindex) = csb2
                End If
                ' The save comes before the list update, so if a failed save is ignored the list
                ' still shows the new setting.
                Me.SaveCurrentSetting()
                Me.ShowConnectionSettings(csb2, csb, True)
                Exit While
            End While
        End Using

        Return
    End Sub
#End Region

    ''' <summary>
    ''' Deletes the selected rows. When connected, after confirmation, each selected resource goes
    ''' through Fs_Delete, stopping at the first one that returns False. When disconnected, after
    ''' confirmation, each selected setting is removed along with its favicon file and its row, and
    ''' the settings are then saved once.
    ''' </summary>
    Private Sub DeleteResources()
        If (Me.ResourceListView.SelectedIndices.Count < 1) Then
            Exit Sub
        End If

        If Me.IsConnected Then
            If MessageBox.Show("Selected resources will be deleted.", "Delete Confirm", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.OK Then
                Exit Sub
            End If

            ' The ids are copied out before any deletion, so the loop below never reads the
            ' selection while deletions run.
            Dim ids(Me.ResourceListView.SelectedItems.Count - 1) As ResourceId
            Dim items(Me.ResourceListView.SelectedItems.Count - 1) As ListViewItem
            For i As Integer = 0 To Me.ResourceListView.SelectedItems.Count - 1
                ids(i) = CType(Me.ResourceListView.SelectedItems(i).Tag, ResourceInfo).Id
            Next i
            Me.ResourceListView.SelectedItems.CopyTo(items, 0)
            ' One pair of prompt managers is shared by every deletion in the batch.
            Dim cpm As New ConflictPromptManager
            Dim epm As New ErrorPromptManager
            For i As Integer = 0 To ids.Length - 1
                If Not Me.Fs_Delete(ids(i), cpm, epm) Then
                    Exit For
                End If
            Next i
        Else
            If MessageBox.Show("Selected connection setting will be deleted", "Delete Confirm", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.OK Then
                Exit Sub
            End If
            ' Removing a row also removes it from the selection, so taking item 0 until none
            ' remain visits every selected row.
            While (Me.ResourceListView.SelectedIndices.Count > 0)
                Dim li As ListViewItem = Me.ResourceListView.SelectedItems(0)
                Dim css As ConnectionSettingBase = TryCast(li.Tag, ConnectionSettingBase)
                If Not css Is Nothing Then
                    'remove favicon
                    Try
                        Dim faviconname As String = css.FaviconName
                        If Not String.IsNullOrEmpty(faviconname) Then
                            File.Delete(Path.Combine(XmlSettingManager.FaviconFolder, faviconname))
                        End If
                    Catch ignored As Exception
                    End Try

                    For i As Integer = 0 To Me.pSetting.ConnectionSettings.Count - 1
                        If Me.pSetting.ConnectionSettings(i) Is css Then
                            Me.pSetting.ConnectionSettings.RemoveAt(i)
                            Exit For
                        End If
                    Next
                End If
                Me.ResourceListView.Items.Remove(li)
            End While
            Me.SaveCurrentSetting()
        End If
    End Sub

    ''' <summary>
    ''' Asks for a folder name and creates that folder in the current remote folder. Before that,
    ''' the name is normalised to the setting's Unicode form, the same form used for uploaded names.
    ''' </summary>
    Private Sub CreateCollection()
        If Not Me.IsConnected Then
            Exit Sub
        End If
        Dim folder As String
        Using f As New NewFolderForm()
            If Not f.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                Exit Sub
            End If
            folder = f.NewFolderName
        End Using
        If (Me.CurrentConnectionSetting.UploadFilenameNormalization <> UCSNormalization.None) Then
            folder = folder.Normalize(Me.CurrentConnectionSetting.UploadFilenameNormalization)
        End If
        Me.Fs_CreateCollection(Me.CurrentId, folder)

        Return
    End Sub

#End Region

#Region "Navigation Toolbar"

    ''' <summary>
    ''' When connected, reloads the current folder. When disconnected, rebuilds the whole settings
    ''' list and clears the search filter.
    ''' </summary>
    Private Sub RefreshResourceListView()
        If Me.IsConnected Then
            Me.ShowEntriesById(Me.CurrentId, False, Nothing)
        Else
            Me.ShowConnectionSettings(Nothing, Nothing, True)
        End If
    End Sub

    ''' <summary>
    ''' A temporary connection has no saved target, so home is built from the authority part of the
    ''' current URI. Otherwise home is the setting's TargetUri.
    ''' </summary>
    Private Sub GoToHomeUri()
        Dim target As Uri = Nothing
        If Not Me.IsConnected Then
            Exit Sub
        End If
        If Me.IsTemporaryConnection Then
            target = New Uri(Valrador.Fs.UriUtil.GetAuthority(CurrentId.Uri))
        Else
            target = Me.CurrentConnectionSetting.TargetUri
        End If

        Me.ShowEntriesByUri(target, True)
    End Sub

    Private Sub GoToTextBoxUri()
        Dim target As Uri = Nothing
        ' Only absolute URIs are accepted. Text such as a bare folder name fails here and shows an
        ' error.
        If Not Uri.TryCreate(Me.UriToolStripTextBox.Text, UriKind.Absolute, target) Then
            MessageBox.Show("Enter valid URI.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        Me.GoToUri(target)
    End Sub

#End Region

#Region "Rename"
    ''' <summary>
    ''' Starts in-place editing of the single selected row; the result is handled in
    ''' ResourceListView_AfterLabelEdit.
    ''' </summary>
    Private Sub StartRename()
        If Me.ResourceListView.SelectedItems.Count <> 1 Then
            Exit Sub
        End If

        Me.ResourceListView.SelectedItems(0).BeginEdit()
    End Sub

    ''' <summary>
    ''' Rename resource
    ''' </summary>
    ''' <param name="li">If <see cref="CarotDAV.MainForm.IsConnected"/>, <see cref=" Valrador.Fs.ResourceInfo"/> else <see cref="Valrador.Fs.ConnectionSettingBase"/></param>
    ''' <param name="newname">New Name</param>
    ''' <returns>Return true if sync operation is required to reflect listview</returns>
    ''' <remarks></remarks>
    Private Function RenameResource(ByVal li As ListViewItem, ByVal newname As String) As Boolean
        ' For a remote resource the new name is normalised the same way as uploads before
        ' Fs_Rename is called. False is returned whether or not the rename succeeds, so the list
        ' view discards its own edit.
        If Me.IsConnected Then
            Dim ri As ResourceInfo = CType(li.Tag, ResourceInfo)
            'cancel listview self renaming because this method calls listview sync rename
            If Not Me.CurrentConnectionSetting.UploadFilenameNormalization = UCSNormalization.None Then
                newname = newname.Normalize(Me.CurrentConnectionSetting.UploadFilenameNormalization)
            End If
            Dim renamed As Boolean = Me.Fs_Rename(ri.Id, newname)
            Return False
        Else 'Edit Connection Setting
            Dim ce As ConnectionSettingBase = CType(li.Tag, ConnectionSettingBase)
            ' Setting names must be unique. The setting being renamed is skipped, so keeping its
            ' current name passes.
            For i As Integer = 0 To Me.pSetting.ConnectionSettings.Count - 1
                If Me.pSetting.ConnectionSettings(i) Is ce Then
                    Continue For
                ElseIf pSetting.ConnectionSettings(i).Name = newname Then
                    MessageBox.Show("Cannot make Same name setting")
                    Return False
                End If
            Next i
            ' The setting object is renamed in place, and returning True keeps the edited label.
            ce.Name = newname
            Me.SaveCurrentSetting()
            Return True
        End If
    End Function

    Private Sub ResourceListView_AfterLabelEdit(ByVal sender As Object, ByVal e As LabelEditEventArgs) Handles ResourceListView.AfterLabelEdit
        ' Label is Nothing when the edit was cancelled, and in that case nothing is renamed.
        If e.Label Is Nothing Then Exit Sub
        ' CancelEdit is the inverse of RenameResource's result, so a rejected setting rename puts
        ' the old label back.
        e.CancelEdit = Not Me.RenameResource(Me.ResourceListView.Items(e.Item), e.Label)
    End Sub
#End Region

#Region "Transfer Start point"

    ''' <summary>
    ''' Hands the virtual file descriptors to the upload window chosen for the target URI.
    ''' </summary>
    Private Sub UploadDescriptors(ByVal vfinfos() As Valrador.Com.VirtualFileInfo, ByVal remotebaseid As ResourceId, ByVal dobj As IDataObject, ByVal finisheffect As DragDropEffects)
        Me.GetUpDownForm(remotebaseid.Uri, UpDownForm.TransferDirectionType.Upload).UploadDescriptors(vfinfos, remotebaseid, dobj, finisheffect)
    End Sub

    Private Sub Upload(ByVal localfiles() As String, _
                                  ByVal remotebaseid As ResourceId, _
                                  ByVal dobj As IDataObject, _
                                  ByVal finisheffect As DragDropEffects)
        ' Ignored when disconnected; otherwise GetUpDownForm picks the upload window for
        ' remotebaseid's URI.
        If Me.IsConnected Then
            Me.GetUpDownForm(remotebaseid.Uri, UpDownForm.TransferDirectionType.Upload).Upload(localfiles, remotebaseid, dobj, finisheffect)
        End If
    End Sub

    Private Sub Download(ByVal remoteids() As ResourceId, ByVal localdir As String)
        If Me.IsConnected Then
            ' At least one id is required, because the URI of the first id chooses the download
            ' window.
            Me.GetUpDownForm(remoteids(0).Uri, UpDownForm.TransferDirectionType.Download).Download(remoteids, localdir)
        End If
    End Sub


#End Region


    ''' <summary>
    ''' The clipboard state is read again each time the window is activated.
    ''' </summary>
    Private Sub MainForm_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Me.UpdateClipBoard()
    End Sub
#Region "Setting Manager"
    ''' <summary>
    ''' Writes the settings to XML and asks the user on failure. Retry tries again, Abort returns
    ''' False, and Ignore or any other answer returns True even though nothing was saved. Every call
    ''' in this file ignores the result.
    ''' </summary>
    Private Function SaveCurrentSetting() As Boolean
        While True
            Try
                XmlSettingManager.SaveSetting(Me.pSetting)
                Exit While
            Catch ex As Exception
                Select Case MessageBox.Show("Error occurred during saving settings", "Error", MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Error)
                    Case Windows.Forms.DialogResult.Retry
                        Continue While
                    Case Windows.Forms.DialogResult.Abort
                        Return False
                    Case Else
                        Exit While
                End Select
            End Try
        End While
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Reads a resource's info through the cache, with a retry loop the user controls.
    ''' EnterWaitState and LeaveWaitState bracket each attempt, including failed ones. On error the
    ''' exception is logged, the connection is reset and the user chooses: Retry tries again with
    ''' the same count, AutoRetry raises the count passed to the prompt (1, then 2, and so on), and
    ''' any other choice returns Nothing.
    ''' </summary>
    Friend Function Fs_GetInfo(ByVal id As Valrador.Fs.ResourceId, ByVal enablecache As Boolean) As ResourceInfo

        Dim retry As Integer = 1
        Dim info As ResourceInfo = Nothing

        While True
            Try
                Me.EnterWaitState()
                info = Me.pCache.GetInfo(Me.pFs, id, enablecache)
                Me.LeaveWaitState()
                Exit While
            Catch ex As Exception
                Me.LeaveWaitState()
                Me.WriteLineLog(ex.ToString)
                LogWriter.WriteException(ex)
                ' The connection is reset before the prompt, so a retry starts on a new
                ' connection.
                Me.pFs.ResetConnection()
                Select Case ErrorPromptForm.ShowDialog(Me, "Error occurred during retrieving properties.", id.ToString(), ex, ErrorPromptType.RetryCancel, retry, 0, 0).Action
                    Case ErrorAction.Retry
                        Continue While
                    Case ErrorAction.AutoRetry
                        retry += 1
                        Continue While
                    Case Else
                        Return Nothing
                End Select
            End Try
        End While

        ' After a successful read, auth info is persisted if the setting asks for it. The settings
        ' file is saved only for non-temporary connections.
        If Me.CurrentConnectionSetting.IsNeedPersist Then
            Me.CurrentConnectionSetting.PersistAuthInfo()
            If Not Me.IsTemporaryConnection Then
                Me.SaveCurrentSetting()
            End If
        End If
        Return info
    End Function


End Class
