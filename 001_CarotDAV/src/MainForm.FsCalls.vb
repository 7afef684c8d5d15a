' These are the main form's wrappers around the remote file system and its cache, plus the click
' handlers for its toolbar and menu items. Each Fs_ method runs one cache operation between
' EnterWaitState and LeaveWaitState. On failure it logs the exception, resets the connection and
' shows a prompt whose answer decides whether to jump back to the RETRY label, give up or carry
' on. After a success, any pending authentication data is persisted, and it is saved to the
' settings file only for non-temporary connections. Move and copy also handle name conflicts: they
' first try automatic copy names, then ask the user or reuse an action the conflict manager has
' already recorded. The handlers mostly delegate to form methods, except duplicating and importing
' connection settings, which pick a free name first.
Imports System.Runtime.InteropServices
Imports System.Reflection

Imports Valrador.Fs
Imports Valrador.Fs.Webdav
Imports Valrador.Net.HttpServer


Partial Public Class MainForm
    Inherits Form

#Region "Fileserver"


    ''' <summary>
    ''' Chooses its source by precedence: uri if given, else id, else the parent of parentid.
    ''' Returns Nothing when the user cancels or authorization is declined. On success it returns
    ''' the cached or freshly fetched info-and-entries array.
    ''' </summary>
    Friend Function Fs_GetInfoAndInnerEntries(uri As Uri, id As ResourceId, parentid As ResourceId, enablecache As Boolean) As ResourceInfo()

        ' Set before each cache call so that every error prompt can show the address being read,
        ' even when the call throws.
        Dim tmpuri As Uri = Nothing
        Dim pRet As ResourceInfo()
        ' Counts attempts made through AutoRetry and is passed to the prompt forms. It starts at 1
        ' and grows by one for each automatic retry.
        Dim pAuthAttempts As Integer = 1

' All retry paths jump back here, so the wait state is entered again and the cache call repeats
' with any settings changed in between.
RETRY:

        Try
            EnterWaitState()

            If uri IsNot Nothing Then
                tmpuri = uri
                pRet = pCache.GetInfoAndEntries(pFs, uri, enablecache)
            ElseIf id IsNot Nothing Then
                tmpuri = id.Uri
                pRet = pCache.GetInfoAndEntries(pFs, id, enablecache)
            Else
                tmpuri = parentid.Uri
                pRet = pCache.GetParentInfoAndEntries(pFs, parentid, enablecache)
            End If

            LeaveWaitState()

        Catch ex As RemoteCertificateErrorException

            LeaveWaitState()
            WriteLineLog(ex.ToString)
            LogWriter.WriteException(ex)

            ' The connection is reset before the user is prompted, so a retry starts on a fresh
            ' connection.
            pFs.ResetConnection()

            ' prompt to select action for error

            Select Case ServerCertErrorPromptForm.ShowDialog(Me, Nothing, ex.Errors, tmpuri.ToString)
                Case Windows.Forms.DialogResult.Ignore
                    ' Ignore records the reported certificate errors as accepted in the connection
                    ' setting, so the retried request will not raise the same exception again.
                    pFs.ConnectionSetting.CertErrorIgnores = ex.Errors
                    GoTo RETRY
                Case Windows.Forms.DialogResult.Retry
                    GoTo RETRY
                Case Else
                    Return Nothing
            End Select

        Catch ex As UnauthorizedException When ex.CanRetry

            LeaveWaitState()
            WriteLineLog(ex.ToString)
            LogWriter.WriteException(ex)

            pFs.ResetConnection()

' A failed authorization dialog jumps back here, so Retry repeats only the credential prompt and
' does not repeat the request.
RETRY_AUTH:

            Try
                ' The third argument is true only for non-temporary connections. If authorization
                ' succeeds, the whole request is retried; if it is declined, execution falls to
                ' the Return Nothing below.
                If CurrentConnectionSetting.DoAuthorization(Me, tmpuri, Not IsTemporaryConnection) Then
                    GoTo RETRY
                End If

            Catch ex2 As Exception

                Dim errresult As ErrorPromptFormResult = ErrorPromptForm.ShowDialog(Me, "Error occurred during authorizing.", tmpuri.ToString, ex2, ErrorPromptType.RetryCancel, pAuthAttempts, 0, 0)

                Select Case errresult.Action
                    Case ErrorAction.Retry
                        GoTo RETRY_AUTH
                    ' AutoRetry skips the credential prompt and retries the request directly, with
                    ' the attempt count raised by one.
                    Case ErrorAction.AutoRetry
                        pAuthAttempts += 1
                        GoTo RETRY
                    Case Else
                        Return Nothing
                End Select

            End Try

            Return Nothing


        Catch ex As Exception

            LeaveWaitState()
            WriteLineLog(ex.ToString)
            LogWriter.WriteException(ex)

            pFs.ResetConnection()

            ' prompt to select action for error

            Dim errresult As ErrorPromptFormResult = ErrorPromptForm.ShowDialog(Me, "Error occurred during retrieving properties.", tmpuri.ToString, ex, ErrorPromptType.RetryCancel, pAuthAttempts, 0, 0)

            Select Case errresult.Action
                Case ErrorAction.Retry
                    GoTo RETRY
                Case ErrorAction.AutoRetry
                    pAuthAttempts += 1
                    GoTo RETRY
                Case Else
                    Return Nothing
            End Select

        End Try

        ' Reached only after a successful call. Credentials gathered during this request are
        ' persisted, but the settings file is written only when the connection is not temporary.
        If CurrentConnectionSetting.IsNeedPersist Then
            CurrentConnectionSetting.PersistAuthInfo()
            If Not IsTemporaryConnection Then
                SaveCurrentSetting()
            End If
        End If

        Return pRet

    End Function

    ''' <summary>
    ''' Creates a collection named name under parentid through the cache. Returns True on success
    ''' and False when the user cancels the error prompt.
    ''' </summary>
    Friend Function Fs_CreateCollection(parentid As ResourceId, name As String) As Boolean

        Dim pAuthAttempts As Integer = 1

RETRY:

        Try
            EnterWaitState()
            pCache.CreateCollection(pFs, parentid, name)

            LeaveWaitState()

        Catch ex As Exception

            LeaveWaitState()
            WriteLineLog(ex.ToString)
            LogWriter.WriteException(ex)

            pFs.ResetConnection()

            ' prompt to select action for error

            Dim errresult As ErrorPromptFormResult = ErrorPromptForm.ShowDialog(Me, "Error occurred during creating collection.", UriUtil.CombineName(parentid.Uri, name).ToString, ex, ErrorPromptType.RetryCancel, pAuthAttempts, 0, 0)

            Select Case errresult.Action
                Case ErrorAction.Retry
                    GoTo RETRY
                Case ErrorAction.AutoRetry
                    pAuthAttempts += 1
                    GoTo RETRY
                Case Else
                    Return False
            End Select

        End Try

        If CurrentConnectionSetting.IsNeedPersist Then
            CurrentConnectionSetting.PersistAuthInfo()
            If Not IsTemporaryConnection Then
                SaveCurrentSetting()
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Deletes one resource. The error manager em lets a batch caller stop prompting once the user
    ''' has chosen to ignore all errors; cm is accepted but not used here.
    ''' </summary>
    Friend Function Fs_Delete(id As ResourceId, cm As ConflictPromptManager, em As ErrorPromptManager) As Boolean

        Dim pAuthAttempts As Integer = 1

RETRY:

        Try
            EnterWaitState()
            pCache.Delete(pFs, id)
            LeaveWaitState()

        Catch ex As Exception

            LeaveWaitState()
            WriteLineLog(ex.ToString)
            LogWriter.WriteException(ex)

            pFs.ResetConnection()

            ' prompt to select action for error

            If em.IgnoreAll Then
            Else
                Dim errresult As ErrorPromptFormResult = ErrorPromptForm.ShowDialog(Me, "Error occurred during deleting resource.", id.ToString, ex, ErrorPromptType.IgnoreRetryCancel, pAuthAttempts, 0, 0)
                Cursor = Cursor
                ' The answer is registered with the error manager before it is acted on, so a
                ' choice such as ignore-all applies to later calls that share the same manager.
                em.RegisterAction(errresult)
                ' This prompt type offers Ignore. An Ignore answer matches no case, falls out of
                ' the Select and reaches the success path, which returns True.
                Select Case errresult.Action
                    Case ErrorAction.Retry
                        GoTo RETRY
                    Case ErrorAction.AutoRetry
                        pAuthAttempts += 1
                        GoTo RETRY
                    Case ErrorAction.Cancel
                        Return False
                End Select
            End If

        End Try

        If CurrentConnectionSetting.IsNeedPersist Then
            CurrentConnectionSetting.PersistAuthInfo()
            If Not IsTemporaryConnection Then
                SaveCurrentSetting()
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Renames in place: the cache Move gets no destination, the new name and overwrite set to
    ''' false.
    ''' </summary>
    Friend Function Fs_Rename(id As ResourceId, newname As String) As Boolean

        Dim pAuthAttempts As Integer = 1

RETRY:

        Try
            EnterWaitState()
            pCache.Move(pFs, id, Nothing, newname, False)
            LeaveWaitState()

        Catch ex As Exception

            LeaveWaitState()
            WriteLineLog(ex.ToString)
            LogWriter.WriteException(ex)

            pFs.ResetConnection()

            ' prompt to select action for error
            Dim errresult As ErrorPromptFormResult = ErrorPromptForm.ShowDialog(Me, "Error occurred during renaming resource.", id.ToString, ex, ErrorPromptType.RetryCancel, pAuthAttempts, 0, 0)
            Cursor = Cursor
            Select Case errresult.Action
                Case ErrorAction.Retry
                    GoTo RETRY
                Case ErrorAction.AutoRetry
                    pAuthAttempts += 1
                    GoTo RETRY
                Case ErrorAction.Cancel
                    Return False
                ' Any answer other than retry, auto retry or cancel raises an exception to the
                ' caller instead of returning.
                Case Else
                    Throw New Exception
            End Select

        End Try

        If CurrentConnectionSetting.IsNeedPersist Then
            CurrentConnectionSetting.PersistAuthInfo()
            If Not IsTemporaryConnection Then
                SaveCurrentSetting()
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Moves id into destinationid, or renames it within its parent when destinationid is Nothing,
    ''' optionally under newname. A name conflict is settled by automatic renaming, by an action
    ''' recorded in cm or by a conflict prompt. Other errors go through em and the error prompt.
    ''' Returns False when the user cancels.
    ''' </summary>
    Friend Function Fs_Move(id As ResourceId, destinationid As ResourceId, newname As String, cm As ConflictPromptManager, em As ErrorPromptManager) As Boolean

        ' Once set by an Overwrite choice, the next attempt asks the cache to overwrite, and the
        ' inner catch filter stops matching conflicts.
        Dim p_overwrite As Boolean = False
        ' Counts automatic renames after conflicts, which caps the unprompted copy-name attempts.
        Dim p_overwrite_count As Integer = 0
        Dim pAuthAttempts As Integer = 1

RETRY:

        Try
            Try
                EnterWaitState()
                pCache.Move(pFs, id, destinationid, newname, p_overwrite)
                LeaveWaitState()

            Catch ex As DestinationAlreadyExistsException When Not p_overwrite
                LeaveWaitState()
                WriteLineLog(ex.ToString)
                LogWriter.WriteException(ex)
                ' Only an explicit new name is varied automatically. Counts 1 to 19 each retry
                ' with the next copy name, so after 19 renames the 20th conflict falls through to
                ' the conflict handling below.
                If newname IsNot Nothing Then
                    p_overwrite_count += 1
                    If p_overwrite_count < 20 Then
                        newname = UriUtil.CreateNextCopyName(newname)
                        GoTo RETRY
                    End If
                End If
                ' Failures inside conflict handling, such as a failed lookup or delete, are
                ' swallowed by the empty catch below. The original conflict exception is then
                ' rethrown to the outer handler.
                Try

                    ' prompt to select conflict action
                    Dim pConflictAction As ConflictAction
                    Dim pConflictRes As ResourceInfo = Nothing

                    ' When the user already chose an action for all move conflicts, it is reused
                    ' without a prompt. The conflicting resource is looked up only if that action
                    ' needs it, that is, for DeleteTarget.
                    If cm.IsRegistered(ConflictType.Move) Then

                        ' get conflict action from conflict manager

                        pConflictAction = cm.GetAction(ConflictType.Move)
                        If pConflictAction = ConflictAction.DeleteTarget Then
                            ' The conflicting target is found in the same way in both branches.
                            ' With no destination it is newname in the source's own parent. With
                            ' no new name it is the source's last name in the destination.
                            ' Otherwise it is newname in the destination.
                            If destinationid Is Nothing Then
                                pConflictRes = pFs.GetInfo(UriUtil.CombineName(UriUtil.GetParent(id.Uri), newname))
                            ElseIf newname Is Nothing Then
                                pConflictRes = pFs.GetInfo(destinationid, UriUtil.GetLastName(id.Uri))
                            Else
                                pConflictRes = pFs.GetInfo(destinationid, newname)
                            End If
                        End If

                    Else

                        ' show prompt form to get conflict action

                        Dim pSourceRes As ResourceInfo = pFs.GetInfo(id)

                        If destinationid Is Nothing Then
                            pConflictRes = pFs.GetInfo(UriUtil.CombineName(UriUtil.GetParent(id.Uri), newname))
                        ElseIf newname Is Nothing Then
                            pConflictRes = pFs.GetInfo(destinationid, UriUtil.GetLastName(id.Uri))
                        Else
                            pConflictRes = pFs.GetInfo(destinationid, newname)
                        End If

                        Dim pRet As ConflictPromptFormResult = ConflictPromptForm.ShowDialog(Me, _
                                                                                     New SimpleResourceInfo(pSourceRes), _
                                                                                     New SimpleResourceInfo(pConflictRes), _
                                                                                     ConflictType.Move, _
                                                                                     False, _
                                                                                     pFs.Ability, _
                                                                                     pAuthAttempts, _
                                                                                     0, _
                                                                                     -1)
                        Cursor = Cursor
                        ' Registering the prompt result lets the conflict manager answer later
                        ' conflicts of the same type without showing the prompt again.
                        cm.RegisterAction(pRet)
                        pConflictAction = pRet.Action
                    End If

                    If pConflictAction = ConflictAction.Retry Then
                        GoTo RETRY
                    ElseIf pConflictAction = ConflictAction.AutoRetry Then
                        pAuthAttempts += 1
                        GoTo RETRY
                    ElseIf pConflictAction = ConflictAction.Overwrite Then
                        p_overwrite = True
                        GoTo RETRY
                    ElseIf pConflictAction = ConflictAction.CancelAll Then
                        ' The function returns Boolean, so Nothing here yields False.
                        Return Nothing
                    ElseIf pConflictAction = ConflictAction.ChangeName Then
                        ' The fresh name comes from the source's last name, not from the newname
                        ' tried last.
                        newname = UriUtil.CreateNextCopyName(UriUtil.GetLastName(id.Uri))
                        GoTo RETRY
                    ElseIf pConflictAction = ConflictAction.DeleteTarget Then
                        ' The existing target is deleted directly on the file system and not
                        ' through the cache, then the move is attempted again.
                        pFs.Delete(pConflictRes.Id)
                        GoTo RETRY
                    End If

                Catch ex2 As Exception
                End Try

                ' Reached for any conflict action not handled above. Rethrowing the conflict
                ' exception sends it to the outer handler and its error prompt.
                Throw

            End Try

        Catch ex As Exception

            LeaveWaitState()
            WriteLineLog(ex.ToString)
            LogWriter.WriteException(ex)

            pFs.ResetConnection()

            ' prompt to select action for error
            If em.IgnoreAll Then
            Else
                Dim errresult As ErrorPromptFormResult = ErrorPromptForm.ShowDialog(Me, "Error occurred during moving resource.", id.ToString, ex, ErrorPromptType.RetryCancel, pAuthAttempts, 0, 0)
                Cursor = Cursor
                em.RegisterAction(errresult)
                Select Case errresult.Action
                    Case ErrorAction.Retry
                        GoTo RETRY
                    Case ErrorAction.AutoRetry
                        pAuthAttempts += 1
                        GoTo RETRY
                    Case ErrorAction.Cancel
                        Return False
                End Select
            End If
        End Try

        If CurrentConnectionSetting.IsNeedPersist Then
            CurrentConnectionSetting.PersistAuthInfo()
            If Not IsTemporaryConnection Then
                SaveCurrentSetting()
            End If
        End If

        Return True

    End Function


    ''' <summary>
    ''' Works like Fs_Move, but calls the cache Copy, and conflict actions are looked up and
    ''' registered under the Copy conflict type. Conflict resolution, automatic renaming and the
    ''' IgnoreAll behaviour follow the same steps.
    ''' </summary>
    Friend Function Fs_Copy(id As ResourceId, destinationid As ResourceId, newname As String, cm As ConflictPromptManager, em As ErrorPromptManager) As Boolean

        Dim p_overwrite As Boolean = False
        Dim p_overwrite_count As Integer = 0
        Dim pAuthAttempts As Integer = 1

RETRY:

        Try
            Try
                EnterWaitState()
                pCache.Copy(pFs, id, destinationid, newname, p_overwrite)
                LeaveWaitState()

            Catch ex As DestinationAlreadyExistsException When Not p_overwrite

                LeaveWaitState()
                WriteLineLog(ex.ToString)
                LogWriter.WriteException(ex)

                If newname IsNot Nothing Then
                    p_overwrite_count += 1
                    ' For example, with an explicit newname, conflicts one through nineteen each
                    ' retry under the next copy name, and the twentieth goes to the prompt or the
                    ' registered action.
                    If p_overwrite_count < 20 Then
                        newname = UriUtil.CreateNextCopyName(newname)
                        GoTo RETRY
                    End If
                End If

                Try

                    ' prompt to select conflict action
                    Dim pConflictAction As ConflictAction
                    Dim pConflictRes As ResourceInfo = Nothing

                    ' The Copy conflict type keeps copy decisions separate from move decisions in
                    ' the shared conflict manager.
                    If cm.IsRegistered(ConflictType.Copy) Then

                        ' get conflict action from conflict manager

                        pConflictAction = cm.GetAction(ConflictType.Copy)
                        If pConflictAction = ConflictAction.DeleteTarget Then
                            If destinationid Is Nothing Then
                                pConflictRes = pFs.GetInfo(UriUtil.CombineName(UriUtil.GetParent(id.Uri), newname))
                            ElseIf newname Is Nothing Then
                                pConflictRes = pFs.GetInfo(destinationid, UriUtil.GetLastName(id.Uri))
                            Else
                                pConflictRes = pFs.GetInfo(destinationid, newname)
                            End If
                        End If

                    Else

                        ' show prompt form to get conflict action

                        Dim pSourceRes As ResourceInfo = pFs.GetInfo(id)

                        If destinationid Is Nothing Then
                            pConflictRes = pFs.GetInfo(UriUtil.CombineName(UriUtil.GetParent(id.Uri), newname))
                        ElseIf newname Is Nothing Then
                            pConflictRes = pFs.GetInfo(destinationid, UriUtil.GetLastName(id.Uri))
                        Else
                            pConflictRes = pFs.GetInfo(destinationid, newname)
                        End If

                        Dim pRet As ConflictPromptFormResult = ConflictPromptForm.ShowDialog(Me, _
                                                                                     New SimpleResourceInfo(pSourceRes), _
                                                                                     New SimpleResourceInfo(pConflictRes), _
                                                                                     ConflictType.Copy, _
                                                                                     False, _
                                                                                     pFs.Ability, _
                                                                                     pAuthAttempts, _
                                                                                     0, _
                                                                                     -1)
                        Cursor = Cursor
                        cm.RegisterAction(pRet)
                        pConflictAction = pRet.Action
                    End If

                    If pConflictAction = ConflictAction.Retry Then
                        GoTo RETRY
                    ElseIf pConflictAction = ConflictAction.AutoRetry Then
                        pAuthAttempts += 1
                        GoTo RETRY
                    ElseIf pConflictAction = ConflictAction.Overwrite Then
                        p_overwrite = True
                        GoTo RETRY
                    ElseIf pConflictAction = ConflictAction.CancelAll Then
                        ' The function returns Boolean, so Nothing here yields False.
                        Return Nothing
                    ElseIf pConflictAction = ConflictAction.ChangeName Then
                        newname = UriUtil.CreateNextCopyName(UriUtil.GetLastName(id.Uri))
                        GoTo RETRY
                    ElseIf pConflictAction = ConflictAction.DeleteTarget Then
                        ' The conflicting target is deleted directly on the file system, and the
                        ' copy is attempted again with the same name.
                        pFs.Delete(pConflictRes.Id)
                        GoTo RETRY
                    End If

                Catch ex2 As Exception
                End Try

                ' Unhandled conflict actions, and failures raised while handling the conflict, end
                ' here, and the original conflict exception is rethrown to the outer handler.
                Throw

            End Try

        Catch ex As Exception

            LeaveWaitState()
            WriteLineLog(ex.ToString)
            LogWriter.WriteException(ex)

            pFs.ResetConnection()

            ' prompt to select action for error
            If em.IgnoreAll Then
            Else
                Dim errresult As ErrorPromptFormResult = ErrorPromptForm.ShowDialog(Me, "Error occurred during moving resource.", id.ToString, ex, ErrorPromptType.RetryCancel, pAuthAttempts, 0, 0)
                Cursor = Cursor
                em.RegisterAction(errresult)
                Select Case errresult.Action
                    Case ErrorAction.Retry
                        GoTo RETRY
                    Case ErrorAction.AutoRetry
                        pAuthAttempts += 1
                        GoTo RETRY
                    Case ErrorAction.Cancel
                        Return False
                End Select
            End If
        End Try

        If CurrentConnectionSetting.IsNeedPersist Then
            CurrentConnectionSetting.PersistAuthInfo()
            If Not IsTemporaryConnection Then
                SaveCurrentSetting()
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Writes changed resource info through the cache, passing the original info along with the new
    ''' one. Returns the cache's result, or Nothing when the user cancels.
    ''' </summary>
    Friend Function Fs_SetResourceInfo(newinfo As ResourceInfo, originalinfo As ResourceInfo) As ReturnedInfo

        Dim pAuthAttempts As Integer = 1
        Dim pRet As ReturnedInfo

RETRY:

        Try
            EnterWaitState()
            pRet = pCache.SetResourceInfo(pFs, newinfo, originalinfo)
            LeaveWaitState()

        Catch ex As Exception

            LeaveWaitState()
            WriteLineLog(ex.ToString)
            LogWriter.WriteException(ex)

            pFs.ResetConnection()

            ' prompt to select action for error
            Dim errresult As ErrorPromptFormResult = ErrorPromptForm.ShowDialog(Me, "Error occurred during updating properties.", newinfo.Id.Uri.ToString, ex, ErrorPromptType.RetryCancel, pAuthAttempts, 0, 0)
            Select Case errresult.Action
                Case ErrorAction.Retry
                    GoTo RETRY
                Case ErrorAction.AutoRetry
                    pAuthAttempts += 1
                    GoTo RETRY
                Case Else
                    Return Nothing
            End Select

        End Try

        If CurrentConnectionSetting.IsNeedPersist Then
            CurrentConnectionSetting.PersistAuthInfo()
            If Not IsTemporaryConnection Then
                SaveCurrentSetting()
            End If
        End If

        Return pRet

    End Function

    ''' <summary>
    ''' Sets properties on the resource id through the cache, with the same retry prompt and
    ''' persistence steps. Returns Nothing when the user cancels.
    ''' </summary>
    Friend Function Fs_SetProperties(id As ResourceId, prop As ResourceProperties) As ReturnedInfo

        Dim pAuthAttempts As Integer = 1
        Dim pRet As ReturnedInfo

RETRY:

        Try
            EnterWaitState()
            pRet = pCache.SetProperties(pFs, id, prop)
            LeaveWaitState()

        Catch ex As Exception

            LeaveWaitState()
            WriteLineLog(ex.ToString)
            LogWriter.WriteException(ex)

            pFs.ResetConnection()

            ' prompt to select action for error
            Dim errresult As ErrorPromptFormResult = ErrorPromptForm.ShowDialog(Me, "Error occurred during updating properties.", id.ToString, ex, ErrorPromptType.RetryCancel, pAuthAttempts, 0, 0)
            Select Case errresult.Action
                Case ErrorAction.Retry
                    GoTo RETRY
                Case ErrorAction.AutoRetry
                    pAuthAttempts += 1
                    GoTo RETRY
                Case Else
                    Return Nothing
            End Select

        End Try

        If CurrentConnectionSetting.IsNeedPersist Then
            CurrentConnectionSetting.PersistAuthInfo()
            If Not IsTemporaryConnection Then
                SaveCurrentSetting()
            End If
        End If

        Return pRet

    End Function

    ''' <summary>
    ''' Drops the connection state: resets the file system connection, resets the connection setting
    ''' and empties the cache, so later calls fetch fresh data. It does nothing before a file system
    ''' exists.
    ''' </summary>
    Friend Sub Fs_Reset()

        If pFs Is Nothing Then
            Return
        End If

        pFs.ResetConnection()
        CurrentConnectionSetting.Reset()
        pCache.Clear()

    End Sub

#End Region


#Region "Tool strip items"

    ''' <summary>
    ''' All connect buttons and menu items route through Disconnect.
    ''' </summary>
    Private Sub ConnectToolStripItem_Click(sender As Object, e As EventArgs) Handles ConnectToolStripButton.Click, ConnectToolStripMenuItem.Click
        Disconnect()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub GoToParentToolStripItem_Click(sender As Object, e As EventArgs) Handles GoToParentToolStripButton.Click, GoToParentContextMenuItem.Click, GoToParentToolStripMenuItem.Click
        GoToParentResource()
    End Sub

    Private Sub RefreshToolStripItem_Click(sender As Object, e As EventArgs) Handles RefreshToolStripButton.Click, RefreshContextMenuItem.Click, RefreshToolStripMenuItem.Click
        RefreshResourceListView()
    End Sub

    Private Sub NewFolderToolStripItem_Click(sender As Object, e As EventArgs) Handles NewFolderToolStripButton.Click, NewFolderToolStripMenuItem.Click, NewFolderContextMenuItem.Click
        CreateCollection()
    End Sub

    Private Sub UploadFolderToolStripItem_Click(sender As Object, e As EventArgs) Handles UploadFolderToolStripButton.Click, UploadFolderToolStripMenuItem.Click
        OpenUploadFolderDialog()
    End Sub

    Private Sub UploadToolStripItem_Click(sender As Object, e As EventArgs) Handles UploadToolStripButton.Click, UploadToolStripMenuItem.Click
        OpenUploadDialog()
    End Sub

    Private Sub DownloadToolStripItem_Click(sender As Object, e As EventArgs) Handles DownloadToolStripButton.Click, DownloadToolStripMenuItem.Click, DownloadContextMenuItem.Click
        OpenDownloadDialog()
    End Sub

    Private Sub DeleteToolStripItem_Click(sender As Object, e As EventArgs) Handles DeleteToolStripButton.Click, DeleteToolStripMenuItem.Click, DeleteContextMenuItem.Click
        DeleteResources()
    End Sub

    Private Sub RenameToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RenameToolStripMenuItem.Click, RenameContextMenuItem.Click
        StartRename()
    End Sub

    Private Sub SelectAllToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SelectAllToolStripMenuItem.Click
        ' The count is read once, then every item in the list is marked as selected.
        Dim count As Integer = ResourceListView.Items.Count
        For i As Integer = 0 To count - 1
            ResourceListView.Items(i).Selected = True
        Next
    End Sub

    ''' <summary>
    ''' The clicked menu item's Tag is expected to hold a Type. Anything that is not a subclass of
    ''' ConnectionSettingBase is ignored, as is any click while connected.
    ''' </summary>
    Private Sub AddNewSettingToolStripMenuItem_Click(sender As Object, e As EventArgs)

        Dim pMenuItem As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        Dim pType As Type = TryCast(pMenuItem.Tag, Type)

        If pType Is Nothing Then
            Return
        End If

        If Not pType.IsSubclassOf(GetType(ConnectionSettingBase)) Then
            Return
        End If

        If IsConnected Then
            Return
        End If

        ' Creates the setting through its public parameterless constructor by reflection and opens
        ' the setting form for it.
        ShowConnectionSettingForm(DirectCast(pType.InvokeMember(Nothing, BindingFlags.CreateInstance Or BindingFlags.Instance Or BindingFlags.Public, Nothing, Nothing, Nothing, System.Globalization.CultureInfo.InvariantCulture), ConnectionSettingBase))

    End Sub

    ''' <summary>
    ''' Works only on exactly one selected item while disconnected. The selected item's Tag is
    ''' treated as a connection setting.
    ''' </summary>
    Private Sub DuplicateToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DuplicateContextMenuItem.Click, DuplicateToolStripMenuItem.Click

        If ResourceListView.SelectedIndices.Count <> 1 Then
            Return
        End If

        If IsConnected Then
            Return
        End If

        Dim pBaseSetting As ConnectionSettingBase = DirectCast(ResourceListView.SelectedItems(0).Tag, ConnectionSettingBase)
        Dim pCopy As Integer = 1

        ' The copy comes from the settings manager, so editing the duplicate does not change the
        ' original.
        Dim pDupSetting As ConnectionSettingBase = XmlSettingManager.CopyConnectionSetting(pBaseSetting)

' The name search starts over after every clash. The first candidate is "Name (copy)", then "Name
' (copy 2)", "Name (copy 3)" and so on, until no existing setting has the same name.
LOOPSTART:

        If pCopy = 1 Then
            pDupSetting.Name = pBaseSetting.Name & " (copy)"
        Else
            pDupSetting.Name = pBaseSetting.Name & String.Format(System.Globalization.CultureInfo.InvariantCulture, " (copy {0})", pCopy.ToString("#", Globalization.CultureInfo.InvariantCulture))
        End If

        For i As Integer = 0 To pSetting.ConnectionSettings.Count - 1
            If pSetting.ConnectionSettings.Item(i).Name = pDupSetting.Name Then
                pCopy += 1
                GoTo LOOPSTART
            End If
        Next

        ' The favicon name is cleared so the duplicate does not share the original's favicon
        ' entry.
        pDupSetting.FaviconName = Nothing

        ShowConnectionSettingForm(pDupSetting)

    End Sub

    Private Sub PropertyToolStripItem_Click(sender As Object, e As EventArgs) Handles PropertyToolStripButton.Click, PropertyToolStripMenuItem.Click, PropertyContextMenuItem.Click
        OpenPropertyDialog()
    End Sub

    Private Sub FaviconToolStripButton_Click(sender As Object, e As EventArgs) Handles FaviconToolStripButton.Click, GoToHomeToolStripMenuItem.Click
        GoToHomeUri()
    End Sub

    Private Sub ToolStripGoButton_Click(sender As Object, e As EventArgs) Handles ToolStripGoButton.Click
        GoToTextBoxUri()
    End Sub

    ''' <summary>
    ''' Import is offered only while disconnected. Any failure while reading the chosen file shows a
    ''' message and aborts the import.
    ''' </summary>
    Private Sub ImportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ImportContextMenuItem.Click, ImportToolStripMenuItem.Click

        If IsConnected Then
            Return
        End If

        Dim pDialog As New OpenFileDialog
        pDialog.Title = "Import Connection Setting"
        pDialog.FileName = ""
        pDialog.DefaultExt = "xml"
        pDialog.Filter = "XML files (*.xml)|*.xml|Text files (*.txt)|*.txt|All files (*.*)|*.*"

        If pDialog.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then
            Return
        End If

        Dim imported As ConnectionSettingBase
        Try
            imported = XmlSettingManager.ImportSetting(pDialog.FileName)
        Catch ex As Exception
            MessageBox.Show("Error occurred during importing settings")
            Return
        End Try

        ' The imported name is kept if it is free. Otherwise suffixes are tried in order, "
        ' (import 1)", " (import 2)" and so on, always added to the original name, and the scan
        ' restarts after each clash.
        Dim pCount As Integer = 0
        Dim pOriginalName As String = imported.Name

LOOPSTART:

        If pCount > 0 Then
            imported.Name = pOriginalName & String.Format(System.Globalization.CultureInfo.InvariantCulture, " (import {0})", pCount.ToString("#", Globalization.CultureInfo.InvariantCulture))
        End If

        For i As Integer = 0 To Me.pSetting.ConnectionSettings.Count - 1
            If Me.pSetting.ConnectionSettings.Item(i).Name = imported.Name Then
                pCount += 1
                GoTo LOOPSTART
            End If
        Next

        ' The imported setting is only shown in the setting form here; it is not added to the
        ' list.
        Me.ShowConnectionSettingForm(imported)

    End Sub

#End Region

End Class
