' Handles drag and drop onto and out of the resource list, clipboard cut, copy and paste, the
' lifetime of the transfer and property child windows, and the log pane. ItemDrag keeps the
' outgoing data object in pDraggingDataObject while the drag runs, so DragOver can tell a drag
' from this list apart from outside data and can highlight the drop target through
' pCurrentDropHilighted. Cut and Copy put a new CarotDAVDataObject on the clipboard and into the
' locked pDataObjectList, and retire the previous clipboard object once nothing else holds it.
' Transfer windows are kept one per connection setting and direction, and property windows one per
' resource id; each window leaves its collection and is disposed when it closes. Client log
' messages can arrive on any thread and are moved to the UI thread before they are written.
Imports System.Runtime.InteropServices

Imports Valrador.Fs

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Handles both the list and the form, so the effect and the highlight stay current over the
    ''' whole window. Any exception is swallowed, so an error here only leaves the previous feedback
    ''' in place.
    ''' </summary>
    Private Sub ResourceListView_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles ResourceListView.DragOver, Me.DragOver
        Try
            Dim ClientPoint As Point = ResourceListView.PointToClient(New Point(e.X, e.Y))
            Dim DropPointItem As ListViewItem = ResourceListView.GetItemAt(ClientPoint.X, ClientPoint.Y)
            e.Effect = CalcDataTransferEffect(pCurrentExtractedData, e.KeyState, pDraggingDataObject IsNot Nothing)
            If pDraggingDataObject IsNot Nothing Then
                '同一コネクションの転送中のとき
                If e.Effect = DragDropEffects.Copy AndAlso pDraggingDataObject.CanCopyInternally Then
                    ' An internal copy or move may only land on an unselected collection. Dragging
                    ' folders A and B onto A, onto a file or onto empty space gives None, so a
                    ' folder is never dropped into itself.
                    If DropPointItem Is Nothing OrElse DropPointItem.Selected OrElse Not CType(DropPointItem.Tag, ResourceInfo).IsCollection Then
                        e.Effect = DragDropEffects.None
                        DropPointItem = Nothing
                    End If
                ElseIf e.Effect = DragDropEffects.Move AndAlso pDraggingDataObject.CanMoveInternally Then
                    If DropPointItem Is Nothing OrElse DropPointItem.Selected OrElse Not CType(DropPointItem.Tag, ResourceInfo).IsCollection Then
                        e.Effect = DragDropEffects.None
                        DropPointItem = Nothing
                    End If
                Else
                    ' Link, or a copy or move that this connection cannot do internally, is
                    ' refused for a drag from this list.
                    e.Effect = DragDropEffects.None
                End If
            Else
                '別コネクションからの転送
                If e.Effect = DragDropEffects.Copy OrElse e.Effect = DragDropEffects.Move Then
                    ' Unlike the internal case, the effect is kept and only the target item is
                    ' dropped, so outside data can still be dropped on the list itself.
                    If DropPointItem Is Nothing OrElse DropPointItem.Selected OrElse Not CType(DropPointItem.Tag, ResourceInfo).IsCollection Then
                        DropPointItem = Nothing
                    End If
                Else
                    e.Effect = DragDropEffects.None
                End If
            End If

            ' The highlight is only redrawn when the item under the pointer changes, not on every
            ' DragOver.
            If DropPointItem Is pCurrentDropHilighted Then Exit Try

            ' The previously highlighted item may have been removed from the list since it was
            ' marked, and then its state is not touched.
            If pCurrentDropHilighted IsNot Nothing AndAlso pCurrentDropHilighted.ListView IsNot Nothing Then
                WallMarkListView.ListViewItemSetStateDropHilited(pCurrentDropHilighted, False)
            End If
            If DropPointItem IsNot Nothing Then
                WallMarkListView.ListViewItemSetStateDropHilited(DropPointItem, True)
            End If
            pCurrentDropHilighted = DropPointItem
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Clears the highlight and the cached extracted data, so a later drag starts without a stale
    ''' target.
    ''' </summary>
    Private Sub ResourceListView_DragLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ResourceListView.DragLeave, Me.DragLeave
        If pCurrentDropHilighted IsNot Nothing Then
            If pCurrentDropHilighted.ListView IsNot Nothing Then
                WallMarkListView.ListViewItemSetStateDropHilited(pCurrentDropHilighted, False)
            End If
            pCurrentDropHilighted = Nothing
        End If
        pCurrentExtractedData = Nothing
    End Sub

    ''' <summary>
    ''' Move is offered only if the file system supports Move and every selected resource reports
    ''' CanMove. With three items where one has CanMove False, the effect is Copy Or Link.
    ''' </summary>
    Private Sub ResourceListView_ItemDrag(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles ResourceListView.ItemDrag
        If Not IsConnected Then Exit Sub

        Dim CanMove As Boolean = ((pFs.Ability And FsAbility.Move) <> 0)
        Dim ResourceInfos(ResourceListView.SelectedItems.Count - 1) As ResourceInfo
        Dim i As Integer
        For i = 0 To ResourceListView.SelectedItems.Count - 1
            ResourceInfos(i) = CType(ResourceListView.SelectedItems(i).Tag, ResourceInfo)
            If Not ResourceInfos(i).CanMove Then CanMove = False
        Next i

        Dim Effect As DragDropEffects = DragDropEffects.Copy Or DragDropEffects.Link

        If CanMove Then
            Effect = Effect Or DragDropEffects.Move
        End If
        Dim DataObject As CarotDAVDataObject = New CarotDAVDataObject(CurrentConnectionSetting, ResourceInfos, CarotDAVDataObject.CarotDAVDataObjectType.DragDrop, pCache)
        Try
            AddHandler DataObject.Release, AddressOf DataObject_Release
            DataObject.SetInDragLoop(True)
            ' pDraggingDataObject is set only while DoDragDrop blocks, so DragOver treats this
            ' drag as internal. When DoDragDrop returns, the result is stored in the object.
            pDraggingDataObject = DataObject
            DataObject.SetDragDropResult(ResourceListView.DoDragDrop(DataObject, Effect))
            pDraggingDataObject = Nothing
            ' A transfer still running after the drop keeps the object alive in pDataObjectList.
            ' Otherwise the object is disposed at once.
            If DataObject.IsInOperation Then
                SyncLock pDataObjectList
                    pDataObjectList.Add(DataObject)
                End SyncLock
            Else
                DataObject.Dispose()
            End If
        Catch ex As Exception
            ' The data object is disposed and the exception goes on to the caller.
            If DataObject IsNot Nothing Then
                DataObject.Dispose()
                DataObject = Nothing
            End If
            Throw
        End Try
    End Sub

    Private Sub ResourceListView_QueryContinueDrag(ByVal sender As System.Object, ByVal e As System.Windows.Forms.QueryContinueDragEventArgs) Handles ResourceListView.QueryContinueDrag
        ' Following the DragEventArgs KeyState mouse bits, the masks 3, 17 and 18 each mean two
        ' mouse buttons are held together, which cancels the drag.
        If (e.KeyState And 3) = 3 OrElse _
            (e.KeyState And 17) = 17 OrElse _
            (e.KeyState And 18) = 18 Then
            e.Action = DragAction.Cancel
        ElseIf e.Action = DragAction.Drop Then
            ' On a drop, the data object is told that the drag loop has ended.
            pDraggingDataObject.SetInDragLoop(False)
        End If
    End Sub

    ''' <summary>
    ''' The whole cut is abandoned if any selected item cannot be deleted or has an error.
    ''' </summary>
    Private Sub CutToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CutToolStripMenuItem.Click, CutContextMenuItem.Click, CutToolStripButton.Click
        For i As Integer = 0 To ResourceListView.SelectedItems.Count - 1
            Dim ri As ResourceInfo = CType(ResourceListView.SelectedItems(i).Tag, ResourceInfo)
            If ri.CanDelete = False Then Exit Sub
            If ri.HasError Then Exit Sub
        Next


        ' Cut marks are cleared on every item and then set on the selection, so only the current
        ' cut set is shown as cut.
        ResourceListView.BeginUpdate()
        For i As Integer = 0 To ResourceListView.Items.Count - 1
            WallMarkListView.ListViewItemSetStateCut(ResourceListView.Items(i), False)
        Next i
        Dim ResourceInfos(ResourceListView.SelectedItems.Count - 1) As ResourceInfo
        For i As Integer = 0 To ResourceListView.SelectedItems.Count - 1
            ResourceInfos(i) = CType(ResourceListView.SelectedItems(i).Tag, ResourceInfo)
            WallMarkListView.ListViewItemSetStateCut(ResourceListView.SelectedItems(i), True)
        Next i
        ResourceListView.EndUpdate()

        Dim DataObject As CarotDAVDataObject = New CarotDAVDataObject(CurrentConnectionSetting, ResourceInfos, CarotDAVDataObject.CarotDAVDataObjectType.Cut, pCache)
        Dim OldDataObject As CarotDAVDataObject = pLastCopyCutDataObject

        Try
            AddHandler DataObject.Release, AddressOf DataObject_Release

            DataObject.AsyncSupported = True

            ' The new object becomes the last copy or cut object before it is placed on the
            ' clipboard, so OldDataObject still points to the previous one.
            pLastCopyCutDataObject = DataObject
            SetClipboardDataObject(DataObject)

            SyncLock pDataObjectList
                pDataObjectList.Add(DataObject)

                ' GetIUnknownForObject adds a COM reference and Release removes it, so rest is the
                ' count that other holders still keep. If that count is zero or less and the form
                ' no longer uses the old object, its Release handling is run directly.
                If pDataObjectList.Contains(OldDataObject) Then
                    Dim rest As Integer = Marshal.Release(Marshal.GetIUnknownForObject(OldDataObject))
                    If OldDataObject.IsInUsebymyself = False AndAlso rest <= 0 Then
                        DataObject_Release(OldDataObject, EventArgs.Empty)
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            ' On failure the new object is disposed and a message is shown. Exit Sub skips
            ' UpdateClipBoard.
            If DataObject IsNot Nothing Then
                DataObject.Dispose()
                DataObject = Nothing
            End If
            MessageBox.Show("Cannot Set Data to Clipboard" & vbCrLf & ex.ToString())
            Exit Sub
        End Try

        UpdateClipBoard()
    End Sub

    ''' <summary>
    ''' Unlike Cut, items without a ResourceInfo tag are skipped, deletability is not checked, and
    ''' all cut marks are only cleared. With nothing to copy the clipboard is left alone, but
    ''' UpdateClipBoard still runs.
    ''' </summary>
    Private Sub CopyToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CopyToolStripMenuItem.Click, CopyContextMenuItem.Click, CopyToolStripButton.Click
        For i As Integer = 0 To ResourceListView.SelectedItems.Count - 1
            Dim ri As ResourceInfo = TryCast(ResourceListView.SelectedItems(i).Tag, ResourceInfo)
            If ri Is Nothing Then Continue For
            If ri.HasError Then Exit Sub
        Next

        ResourceListView.BeginUpdate()
        For i As Integer = 0 To ResourceListView.Items.Count - 1
            WallMarkListView.ListViewItemSetStateCut(ResourceListView.Items(i), False)
        Next i
        Dim SelRIs As New List(Of ResourceInfo)
        For i As Integer = 0 To ResourceListView.SelectedItems.Count - 1
            Dim ri As ResourceInfo = TryCast(ResourceListView.SelectedItems(i).Tag, ResourceInfo)
            If ri IsNot Nothing Then SelRIs.Add(ri)
        Next i
        ResourceListView.EndUpdate()

        If SelRIs.Count > 0 Then
            Dim DataObject As CarotDAVDataObject = New CarotDAVDataObject(CurrentConnectionSetting, SelRIs.ToArray(), CarotDAVDataObject.CarotDAVDataObjectType.Copy, pCache)
            Dim OldDataObject As CarotDAVDataObject = pLastCopyCutDataObject

            Try
                AddHandler DataObject.Release, AddressOf DataObject_Release

                DataObject.AsyncSupported = True

                pLastCopyCutDataObject = DataObject
                SetClipboardDataObject(DataObject)

                SyncLock pDataObjectList
                    pDataObjectList.Add(DataObject)

                    If pDataObjectList.Contains(OldDataObject) Then
                        Dim rest As Integer = Marshal.Release(Marshal.GetIUnknownForObject(OldDataObject))
                        If OldDataObject.IsInUsebymyself = False AndAlso rest <= 0 Then
                            DataObject_Release(OldDataObject, EventArgs.Empty)
                        End If
                    End If
                End SyncLock
            Catch ex As Exception
                If DataObject IsNot Nothing Then
                    DataObject.Dispose()
                    DataObject = Nothing
                End If
                MessageBox.Show("Cannot Set Data to Clipboard" & vbCrLf & ex.ToString())
                Exit Sub
            End Try

        End If

        UpdateClipBoard()
    End Sub

    ''' <summary>
    ''' Extracts the clipboard data for every effect. A key state of 0 makes CalcDataTransferEffect
    ''' choose without modifier keys, and the transfer goes into CurrentId.
    ''' </summary>
    Private Sub PasteToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PasteToolStripMenuItem.Click, PasteContextMenuItem.Click, PasteToolStripButton.Click
        Dim DataObject As IDataObject = Clipboard.GetDataObject()
        Dim ExtractedData As ExtractedData = ExtractDataObject(DataObject, DragDropEffects.All)

        Dim Effect As DragDropEffects = CalcDataTransferEffect(ExtractedData, 0, False)
        Dim Result As DragDropEffects = PerformDataTransfer(DataObject, Effect, CurrentId, False, True)

        UpdateWindow()
    End Sub

    ''' <summary>
    ''' Returns the transfer window for the current connection setting and direction, creating it on
    ''' first use with its own client whose log messages come to this form. Every call shows and
    ''' focuses the window.
    ''' </summary>
    Private Function GetUpDownForm(ByVal target As Uri, ByVal direction As UpDownForm.TransferDirectionType) As UpDownForm
        Dim ConSetting As ConnectionSettingBase = CurrentConnectionSetting
        Dim pForms As Dictionary(Of ConnectionSettingBase, UpDownForm)
        If direction = UpDownForm.TransferDirectionType.Download Then
            pForms = pDownForms
        Else
            pForms = pUpForms
        End If

        If Not pForms.ContainsKey(ConSetting) Then
            Dim UpDownForm As UpDownForm = New UpDownForm()
            Try
                AddHandler UpDownForm.FormClosed, AddressOf UpDownForm_FormClosed
                AddHandler UpDownForm.TransferFinished, AddressOf UpDownForm_TransferFinished
                AddHandler UpDownForm.RemoteResourceChanged, RemoteResourceChangedHandler

                UpDownForm.MainForm = Me
                UpDownForm.Title = UriUtil.GetAuthority(target)
                Dim Client As FsBase = ConSetting.GetClient()
                AddHandler Client.LogMessage, AddressOf Client_OnMessage
                Client.GroupName = GroupNameUpDown
                UpDownForm.SetClient(direction, Client, pCache, ConSetting.DownloadFilenameNormalization, ConSetting.UploadFilenameNormalization)

                Dim FormPosition As Point
                Dim WorkingArea As Rectangle = Screen.GetWorkingArea(Me)

                ' The window is placed at the main form's bottom right, moved 32 pixels more for
                ' each window already open. With Right 1000, width 400 and two open windows, X is
                ' 696; in a working area ending at 1024, 696 + 400 passes 1024, so X is clamped to
                ' 624.
                FormPosition = New Point(Me.Right - UpDownForm.Width + 32 * pForms.Count + 32, Me.Bottom - UpDownForm.Height + 32 * pForms.Count + 32)
                If WorkingArea.Right < FormPosition.X + UpDownForm.Width Then FormPosition.X = WorkingArea.Right - UpDownForm.Width
                If WorkingArea.Bottom < FormPosition.Y + UpDownForm.Height Then FormPosition.Y = WorkingArea.Bottom - UpDownForm.Height
                If WorkingArea.Left > FormPosition.X Then FormPosition.X = WorkingArea.Left
                If WorkingArea.Top > FormPosition.Y Then FormPosition.Y = WorkingArea.Top
                UpDownForm.Location = FormPosition
            Catch ex As Exception
                ' A window that fails setup is disposed and never added to the dictionary.
                UpDownForm.Dispose()
                Throw
            End Try
            pForms.Add(ConSetting, UpDownForm)
        End If

        pForms(ConSetting).Show()
        pForms(ConSetting).Focus()

        Return pForms(ConSetting)
    End Function


    Private Sub UpDownForm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
        Dim UpDownForm As UpDownForm = DirectCast(sender, UpDownForm)
        ' Exit For is required because removing a key while enumerating Keys would break the
        ' enumeration on the next step.
        For Each cs As ConnectionSettingBase In pDownForms.Keys
            If pDownForms(cs) Is UpDownForm Then
                pDownForms.Remove(cs)
                Exit For
            End If
        Next cs
        For Each cs As ConnectionSettingBase In pUpForms.Keys
            If pUpForms(cs) Is UpDownForm Then
                pUpForms.Remove(cs)
                Exit For
            End If
        Next cs
        UpDownForm.Dispose()
    End Sub

    Private Sub UpDownForm_TransferFinished(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' The windows are copied to an array first, because each Close raises FormClosed, which
    ''' removes that window from the dictionary. A window that cancels its close stays, and then the
    ''' result is False.
    ''' </summary>
    Private Function TryCloseUpDownForms() As Boolean
        Dim frm(pDownForms.Count - 1) As UpDownForm
        pDownForms.Values.CopyTo(frm, 0)
        For Each d As UpDownForm In frm
            d.Close()
        Next d
        frm = New UpDownForm(pUpForms.Count - 1) {}
        pUpForms.Values.CopyTo(frm, 0)
        For Each d As UpDownForm In frm
            d.Close()
        Next d
        If pUpForms.Count + pDownForms.Count > 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' A window already open for the same resource id is brought forward instead of opening a
    ''' second one.
    ''' </summary>
    Private Sub ShowPropertyForm(ByVal ri As ResourceInfo)
        For i As Integer = 0 To pPropertyForms.Count - 1
            If pPropertyForms(i).Target = ri.Id Then
                pPropertyForms(i).Show()
                pPropertyForms(i).Focus()
                Exit Sub
            End If
        Next i

        Dim pf As PropertyForm = New PropertyForm()
        AddHandler pf.FormClosed, AddressOf PropertyForm_FormClosed
        AddHandler pf.PropertyUpdated, AddressOf PropertyForm_PropertyUpdated

        pf.MainForm = Me
        pf.Target = ri.Id
        pf.ResourceInfo = ri
        pf.Fs = pFs
        pPropertyForms.Add(pf)

        pf.Show()
        pf.Focus()
    End Sub

    Private Sub PropertyForm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
        Dim PropertyForm As PropertyForm = DirectCast(sender, PropertyForm)
        pPropertyForms.Remove(PropertyForm)
        PropertyForm.Dispose()
    End Sub

    Private Sub PropertyForm_PropertyUpdated(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' Same snapshot pattern as TryCloseUpDownForms: it returns False if any property window stayed
    ''' open.
    ''' </summary>
    Private Function TryClosePropertyForms() As Boolean
        Dim frm(pPropertyForms.Count - 1) As PropertyForm
        pPropertyForms.CopyTo(frm, 0)
        For Each f As PropertyForm In frm
            f.Close()
        Next f
        If pPropertyForms.Count > 0 Then Return False
        Return True
    End Function

    Private Sub Client_OnMessage(ByVal sender As Object, ByVal e As Valrador.Fs.LogMessageEventArgs) Handles DavServer1.LogMessage
        ' Calls from other threads are posted with BeginInvoke and return at once. If posting
        ' throws, for example while the form has no window handle, the message is dropped.
        If Me.InvokeRequired Then
            Try
                Me.BeginInvoke(New EventHandler(Of Valrador.Fs.LogMessageEventArgs)(AddressOf Client_OnMessage), sender, e)
            Catch ex As Exception
            End Try
        Else
            If pSetting.ShowLogWindow Then
                WriteLineLog(e.Message)
            End If
            ' The message always goes to LogWriter under "http", even when the log pane is hidden.
            LogWriter.WriteMessage("http", e.Message)
        End If
    End Sub

    ''' <summary>
    ''' Calls made off the UI thread return without writing anything.
    ''' </summary>
    Private Sub WriteLineLog(ByVal str As String)
        If pSetting.ShowLogWindow = False Then Exit Sub
        If Me.InvokeRequired Then Exit Sub
        Dim s As String = String.Join("", New String() {LogTextBox.Text, str, vbCrLf})
        ' Only the last 30000 characters are kept. With 29990 existing characters, a 20-character
        ' message and a 2-character line break, the total is 30012, so the first 12 characters are
        ' dropped.
        If s.Length > 30000 Then
            s = s.Substring(s.Length - 30000, 30000)
        End If
        LogTextBox.Text = s
        ' The caret goes to the end and the box scrolls, so the newest line stays visible.
        LogTextBox.Select(s.Length - 1, 0)
        LogTextBox.ScrollToCaret()
    End Sub

    Private Sub FileLoggingChange(ByVal enable As Boolean)
        LogWriter.Enabled = enable
        LogToFileToolStripMenuItem.Checked = enable
    End Sub

    Private Sub LogViewChange(ByVal show As Boolean)
        If show = True Then
            ' The text is cleared both when the pane is shown and when it is hidden, so a reopened
            ' pane starts empty.
            LogTextBox.Text = ""
        End If
        LogToolStripMenuItem.Checked = show
        SplitContainer1.Panel2Collapsed = Not show
        pSetting.ShowLogWindow = show
        If show = False Then
            LogTextBox.Text = ""
        End If
    End Sub

    Private Sub StatusBarChange(ByVal show As Boolean)
        ' Keeps the menu check, the strip's visibility and the saved setting in step.
        StatusBarToolStripMenuItem.Checked = show
        StatusStrip1.Visible = show
        pSetting.ShowStatusBar = show
    End Sub

End Class
