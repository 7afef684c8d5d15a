Imports System.ComponentModel
Imports Valrador.Fs

Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' The view modes in the order of the View menus and the split button's drop-down.
    ''' </summary>
    Private Shared ReadOnly ViewModes() As View = {View.LargeIcon, View.SmallIcon, View.List, View.Tile, View.Details}

#Region "History"
    ''' <summary>
    ''' Nothing happens without a current history node or one before it; otherwise the previous node
    ''' is passed to ShowEntriesById together with its Id.
    ''' </summary>
    Private Sub BackToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BackToolStripMenuItem.Click, BackToolStripButton.Click
        If pCurrentHistoryNode Is Nothing OrElse pCurrentHistoryNode.Previous Is Nothing Then Exit Sub
        ShowEntriesById(pCurrentHistoryNode.Previous.Value.Id, True, pCurrentHistoryNode.Previous)
    End Sub

    ''' <summary>
    ''' The forward step mirrors Back, using the node after the current one.
    ''' </summary>
    Private Sub ForwardToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ForwardToolStripMenuItem.Click, ForwardToolStripButton.Click
        If pCurrentHistoryNode Is Nothing OrElse pCurrentHistoryNode.Next Is Nothing Then Exit Sub
        ShowEntriesById(pCurrentHistoryNode.Next.Value.Id, True, pCurrentHistoryNode.Next)
    End Sub

    Private Sub UriToolStripTextBox_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles UriToolStripTextBox.KeyPress
        ' Only Enter (carriage return) is taken here: it is marked handled so the box does not
        ' process the key further, and the typed URI is opened.
        If e.KeyChar = ControlChars.Cr Then
            e.Handled = True
            GoToTextBoxUri()
        End If
    End Sub
#End Region

#Region "View"
    Private Sub ViewModeToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _
        LargeIconToolStripMenuItem.Click, LargeIconToolStripMenuItem1.Click, LargeIconToolStripMenuItem2.Click, _
        SmallIconToolStripMenuItem.Click, SmallIconToolStripMenuItem1.Click, SmallIconToolStripMenuItem2.Click, _
        ListToolStripMenuItem.Click, ListToolStripMenuItem1.Click, ListToolStripMenuItem2.Click, _
        TileToolStripMenuItem.Click, TileToolStripMenuItem1.Click, TileToolStripMenuItem2.Click, _
        DetailToolStripMenuItem.Click, DetailToolStripMenuItem1.Click, DetailToolStripMenuItem2.Click
        ' The items come in groups of three, one group per view mode, in the same order as
        ' ViewModes, so index \ 3 picks the mode. For example, SmallIconToolStripMenuItem2 is at
        ' index 5, and 5 \ 3 = 1 gives View.SmallIcon.
        Dim items() As ToolStripItem = { _
            LargeIconToolStripMenuItem, LargeIconToolStripMenuItem1, LargeIconToolStripMenuItem2, _
            SmallIconToolStripMenuItem, SmallIconToolStripMenuItem1, SmallIconToolStripMenuItem2, _
            ListToolStripMenuItem, ListToolStripMenuItem1, ListToolStripMenuItem2, _
            TileToolStripMenuItem, TileToolStripMenuItem1, TileToolStripMenuItem2, _
            DetailToolStripMenuItem, DetailToolStripMenuItem1, DetailToolStripMenuItem2}
        pSetting.View = ViewModes(Array.IndexOf(items, sender) \ 3)
        UpdateResourceListViewView()
    End Sub

    ''' <summary>
    ''' The split button cycles through ViewModes and wraps at the end. For example, Details is at
    ''' index 4, and (4 + 1) Mod 5 = 0 gives LargeIcon. A stored mode missing from the array gives
    ''' an index of -1, which also leads to 0.
    ''' </summary>
    Private Sub ToolStripSplitButton1_ButtonClick(ByVal sender As Object, ByVal e As EventArgs) Handles ToolStripSplitButton1.ButtonClick
        ' The button itself steps on to the next view mode.
        pSetting.View = ViewModes((Array.IndexOf(ViewModes, pSetting.View) + 1) Mod ViewModes.Length)
        UpdateResourceListViewView()
    End Sub

    Private Sub AutoColumnWidthToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AutoColumnWidthToolStripMenuItem.Click, AutoColumnWidthToolStripMenuItem1.Click, AutoColumnWidthToolStripMenuItem2.Click
        ' The setting is flipped first, because UpdateResourceListViewView then applies it to the
        ' list.
        pSetting.AutoColumnWidth = Not pSetting.AutoColumnWidth
        UpdateResourceListViewView()
    End Sub

    Private Sub SortToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _
        SortNameToolStripMenuItem.Click, SortNameToolStripMenuItem1.Click, SortURIToolStripMenuItem.Click, SortURIToolStripMenuItem1.Click, _
        SortStatusToolStripMenuItem.Click, SortStatusToolStripMenuItem1.Click, SortLastModifiedDateToolStripMenuItem.Click, _
        SortLastModifiedDateToolStripMenuItem1.Click, SortCreationDateToolStripMenuItem.Click, SortCreationDateToolStripMenuItem1.Click
        ' Pairs in the order of ResourceListViewColumnNames; Size has a handler of its own.
        Dim items() As ToolStripItem = {SortNameToolStripMenuItem, SortNameToolStripMenuItem1, SortURIToolStripMenuItem, SortURIToolStripMenuItem1, _
            SortStatusToolStripMenuItem, SortStatusToolStripMenuItem1, Nothing, Nothing, SortLastModifiedDateToolStripMenuItem, _
            SortLastModifiedDateToolStripMenuItem1, SortCreationDateToolStripMenuItem, SortCreationDateToolStripMenuItem1}
        ' Integer division by 2 turns a menu position into a column index. The Nothing pair holds
        ' slot 3 for Size, so later entries stay aligned. For example,
        ' SortLastModifiedDateToolStripMenuItem1 is at index 9, and 9 \ 2 = 4.
        SortResourceListView(Array.IndexOf(items, sender) \ 2)
    End Sub

    Private Sub ResourceListView_ColumnClick(ByVal sender As Object, ByVal e As ColumnClickEventArgs) Handles ResourceListView.ColumnClick
        ' A header click passes the column index directly, which is the same index the sort menus
        ' compute.
        SortResourceListView(e.Column)
    End Sub

    Private Sub GroupToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _
        GroupNoneToolStripMenuItem.Click, GroupNoneToolStripMenuItem1.Click, GroupNameToolStripMenuItem.Click, GroupNameToolStripMenuItem1.Click, _
        GroupTypeToolStripMenuItem.Click, GroupTypeToolStripMenuItem1.Click, GroupSizeToolStripMenuItem.Click, GroupSizeToolStripMenuItem1.Click
        ' Pairs in the order of the values of WebDAVClientSetting.GroupType.
        Dim items() As ToolStripItem = {GroupNoneToolStripMenuItem, GroupNoneToolStripMenuItem1, GroupNameToolStripMenuItem, GroupNameToolStripMenuItem1, _
            GroupTypeToolStripMenuItem, GroupTypeToolStripMenuItem1, GroupSizeToolStripMenuItem, GroupSizeToolStripMenuItem1}
        ' Each GroupType value has two menu items, so index \ 2 is cast to the enum. For example,
        ' GroupTypeToolStripMenuItem1 is at index 5, and 5 \ 2 = 2 gives the third GroupType
        ' value.
        pSetting.Group = CType(Array.IndexOf(items, sender) \ 2, WebDAVClientSetting.GroupType)
        UpdateResourceListViewGroup()
    End Sub

    ''' <summary>
    ''' BeginInvoke needs a window handle, so changes made before the handle exists are not stored.
    ''' </summary>
    Private Sub ResourceListView_ColumnWidthChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ResourceListView.ColumnWidthChanged, ResourceListView.ColumnReordered
        ' ColumnReordered comes before the columns move, so the layout is read once they have.
        If IsHandleCreated Then BeginInvoke(New MethodInvoker(AddressOf StoreColumnLayout))
    End Sub

    ''' <summary>
    ''' StoreColumnLayout copies each column's display position and width into the setting. The
    ''' slots are indexed by the column's place in the Columns collection, not by its display order.
    ''' </summary>
    Private Sub StoreColumnLayout()
        For i As Integer = 0 To ResourceListView.Columns.Count - 1
            pSetting.ColumnIndexs(i) = ResourceListView.Columns(i).DisplayIndex
            pSetting.ColumnWidth(i) = ResourceListView.Columns(i).Width
        Next
    End Sub

    Private Sub StatusBarToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles StatusBarToolStripMenuItem.Click
        ' The new state is the opposite of the menu's current check mark.
        StatusBarChange(Not StatusBarToolStripMenuItem.Checked)
    End Sub

    Private Sub LogToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LogToolStripMenuItem.Click
        LogViewChange(Not LogToolStripMenuItem.Checked)
    End Sub

    Private Sub LogToFileToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LogToFileToolStripMenuItem.Click
        ' The setting is stored before FileLoggingChange is called, so both agree on the new
        ' state.
        pSetting.EnableFileLogging = Not LogToFileToolStripMenuItem.Checked
        FileLoggingChange(pSetting.EnableFileLogging)
    End Sub
#End Region

#Region "Search"
    Private Sub SearchToolStripTextBox_Validated(ByVal sender As Object, ByVal e As EventArgs) Handles SearchToolStripTextBox.Validated
        Dim text As String = SearchToolStripTextBox.Text
        ' No filter counts as an empty string, so validating unchanged text returns early and
        ' nothing is reloaded.
        If text = If(pCurrentFilter Is Nothing, "", pCurrentFilter.OriginalString) Then Exit Sub
        ' Empty text removes the filter instead of building a FilterCondition from "".
        pCurrentFilter = If(text = "", Nothing, New FilterCondition(text))
        SearchToolStripButton.Enabled = (pCurrentFilter IsNot Nothing)
        ' The button shows the cross image only while a filter is active, because clicking it
        ' clears the filter.
        SearchToolStripButton.Image = If(pCurrentFilter Is Nothing, Nothing, My.Resources.CrossHS)
        ' While connected, the resource list is refilled under the new filter. Otherwise the
        ' connection list is shown again.
        If IsConnected Then
            UpdateResourceListViewItem(Nothing, Nothing)
        Else
            ShowConnectionSettings(Nothing, Nothing, False)
        End If
        UpdateWindow()
    End Sub

    Private Sub SearchToolStripButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SearchToolStripButton.Click
        ' The validation handler is called directly, so the filter is dropped at once instead of
        ' waiting for the box to lose focus.
        SearchToolStripTextBox.Text = ""
        SearchToolStripTextBox_Validated(sender, e)
    End Sub
#End Region

#Region "Clipboard and Drop"
    Private Sub CopyURIContextMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CopyURIContextMenuItem.Click, CopyResourceNameContextMenuItem.Click
        Dim lines As New List(Of String)
        ' One handler serves both menu items: the sender decides between the full URI and the last
        ' name segment. Items whose Tag is not a ResourceInfo are skipped, and the lines are
        ' joined with CRLF.
        For Each item As ListViewItem In ResourceListView.SelectedItems
            Dim ri As ResourceInfo = TryCast(item.Tag, ResourceInfo)
            If ri Is Nothing Then Continue For
            lines.Add(If(sender Is CopyURIContextMenuItem, ri.Id.Uri.ToString(), UriUtil.GetLastName(ri.Id.Uri)))
        Next
        ' With nothing usable selected, the clipboard is left untouched.
        If lines.Count = 0 Then Exit Sub
        Clipboard.SetText(String.Join(vbCrLf, lines.ToArray()))
        ' The clipboard content has changed, so the paste commands are rechecked.
        UpdateClipBoard()
    End Sub

    ''' <summary>
    ''' Off Windows the clipboard keeps no objects, only data it can convert: it gets a mark by
    ''' which ExtractDataObject finds this window's last cut or copy.
    ''' </summary>
    Private Sub SetClipboardDataObject(ByVal dobj As CarotDAVDataObject)
        ' On Win32NT platforms the data object itself goes onto the clipboard.
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            Clipboard.SetDataObject(dobj)
        Else
            Clipboard.SetDataObject(New DataObject(GetType(CarotDAVDataObject).FullName, dobj.GetHashCode().ToString()))
        End If
    End Sub

    Private Sub ResourceListView_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles ResourceListView.DragEnter, Me.DragEnter
        ' The dropped data is extracted once on entry and kept in pCurrentExtractedData. DragOver
        ' is then run at once, so the effect is set before the pointer moves.
        pCurrentExtractedData = ExtractDataObject(e.Data, e.AllowedEffect)
        ResourceListView_DragOver(sender, e)
    End Sub

    Private Sub ResourceListView_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles ResourceListView.DragDrop, Me.DragDrop
        ' The highlighted folder is the target; without one, the folder shown.
        Dim target As ResourceId = CurrentId
        If pCurrentDropHilighted IsNot Nothing Then target = DirectCast(pCurrentDropHilighted.Tag, ResourceInfo).Id
        ' The target is taken before DragLeave is called. The fourth argument tells
        ' PerformDataTransfer whether pDraggingDataObject is set.
        ResourceListView_DragLeave(sender, e)
        PerformDataTransfer(e.Data, e.Effect, target, pDraggingDataObject IsNot Nothing, False)
        UpdateWindow()
    End Sub
#End Region

#Region "Connection Setting"
    Private Sub ExportToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ExportToolStripMenuItem.Click, ExportContextMenuItem.Click
        ' Export works only in the connection list (not connected) with exactly one item selected.
        ' That item's Tag is used as a ConnectionSettingBase.
        If IsConnected OrElse ResourceListView.SelectedItems.Count <> 1 Then Return
        Dim cs As ConnectionSettingBase = DirectCast(ResourceListView.SelectedItems(0).Tag, ConnectionSettingBase)

        Dim pDialog As New SaveFileDialog
        pDialog.Title = "Export Connection Setting"
        ' The suggested name comes from the connection name. DefaultExt adds .xml when the user
        ' types no extension.
        pDialog.FileName = cs.Name & ".xml"
        pDialog.DefaultExt = "xml"
        pDialog.Filter = "XML files (*.xml)|*.xml|Text files (*.txt)|*.txt|All files (*.*)|*.*"
        If pDialog.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then Return

        Try
            ' Any failure while exporting shows one generic message without details.
            XmlSettingManager.ExportSetting(cs, pDialog.FileName)
        Catch ex As Exception
            MessageBox.Show("Error occurred during exporting settings")
        End Try
    End Sub
#End Region

#Region "Help and Version"
    Private Sub AboutToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AboutToolStripMenuItem.Click
        ' Using disposes the About form once its modal dialog closes.
        Using f As New AboutForm
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub NewVersionToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles NewVersionToolStripMenuItem.Click
        ' If the browser fails to open, the error is ignored.
        Try
            UriUtil.OpenInBrowser(DownloadUri)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The version file names the newest version on its first line, as "2.1.5"; e.Result tells
    ''' whether it is newer than this program.
    ''' </summary>
    Private Sub pVersionChecker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles pVersionChecker.DoWork
        ' This runs on the BackgroundWorker thread, and a failed download ends up in e.Error.
        ' Splitting on both CR and LF isolates the first line for either line ending, for example
        ' "2.1.5" from "2.1.5\r\n...".
        Using wc As New System.Net.WebClient
            Dim line As String = wc.DownloadString(My.Settings.VersionCheckUri).Split(New Char() {ControlChars.Cr, ControlChars.Lf})(0)
            Dim latest As Version = Nothing
            ' Unparsable text gives False. A three-part version has an undefined revision, which
            ' compares below 0, so "2.1.5" is not newer than assembly version 2.1.5.0.
            e.Result = Version.TryParse(line.Trim(), latest) AndAlso latest > Reflection.Assembly.GetExecutingAssembly().GetName().Version
        End Using
    End Sub

    Private Sub pVersionChecker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles pVersionChecker.RunWorkerCompleted
        ' The field is cleared once the worker has finished. Errors are logged, and the menu item
        ' appears only for a True result.
        pVersionChecker = Nothing
        If e.Error IsNot Nothing Then
            LogWriter.WriteException(e.Error)
        ElseIf Not e.Cancelled AndAlso CBool(e.Result) Then
            NewVersionToolStripMenuItem.Visible = True
        End If
    End Sub
#End Region

End Class
