' Runs the queued copy tasks on a worker thread as one loop. On each pass, under the shared lock,
' the loop re-sums the progress totals, picks the next step by a fixed priority and jumps to that
' step's block, which then hands control back to the loop. Local folders and remote collections
' are enumerated before any transfer starts; this adds child tasks both to the shared list and to
' their parent's Tasks. The tree is then walked depth-first through two stacks of entered folders,
' so folder timestamps are set only after all children finish. Conflicts and errors are settled
' through events and managers that remember choices, and progress and completion are posted
' through the AsyncOperation.
Imports System.ComponentModel
Imports Valrador.Net

Partial Public Class DavCopy
    Inherits System.ComponentModel.Component

    '/********************************************************
    ' * 
    ' * 実行時変数
    ' * 
    ' ********************************************************/
#Region "変数（私用）"

    '/********************************************************
    ' * 変数（内部管理用）
    ' ********************************************************/
    ''' <summary>内部処理し、排他制御するためのオブジェクト</summary>
    Private pLock As Object
    '''<summary>現在の動作状態</summary>
    Private pWorkerState As Integer '0 = idle, 1 = run, 2 = cancelling
    '''<summary>内部で処理するタスクリスト</summary>
    Private pTaskList As LinkedList(Of DavCopyTask)

    '/********************************************************
    ' * 変数（実行時統計用）
    ' ********************************************************/
    '''<summary>今回処理する総容量。</summary>
    Private pTotalCost As Long

    '/********************************************************
    ' * 変数（その他管理用）
    ' ********************************************************/
    ''' <summary>Errorの管理を行う。</summary>
    Private pErrorManager As ErrorPromptManager
    ''' <summary>コンフリクトの管理を行う。ローカル上</summary>
    Private pLocalConflictManager As ConflictPromptManager
    ''' <summary>コンフリクトの管理を行う。サーバー上</summary>
    Private pRemoteConflictManager As ConflictPromptManager
    '''<summary>通信に使用したホストの一覧。通信終了後リセットする。</summary>
    Private pUsedServicePoint As List(Of String)
    '''<summary>アクセスに使用するクライアント</summary>
    Private pClient As Valrador.Net.WebDAVClient

#End Region


    '/********************************************************
    ' * 
    ' * 実行時関数
    ' * 
    ' ********************************************************/
#Region "実行時委譲"


    ''' <summary>
    ''' Signature used to start DavCopyWorker through BeginInvoke. The argument is the
    ''' AsyncOperation created in DavCopyAsync.
    ''' </summary>
    Private Delegate Sub DavCopyWorkerDelegate(ByVal asyncop As AsyncOperation)

    ''' <summary>
    ''' Each pass of the outer Do takes the lock, stops if cancelling, rebuilds the totals and
    ''' chooses one step. The GoTo leaves the SyncLock block, which releases the lock, so disk and
    ''' network work runs unlocked. A step ends with Continue Do to reschedule, Exit Do to stop, or
    ''' a GoTo into a related step. Conflict and error events are raised directly on this worker
    ''' thread, with Me as sender.
    ''' </summary>
    Private Sub DavCopyWorker(ByVal asyncop As AsyncOperation)
        Dim Cancel As Boolean = False
        Dim e As Exception = Nothing

        '統計
        Dim DoneSize As Long = 0, DoneSeconds As Double = 0.0#
        ' CurrentCost and CurrentProgress are assigned only in the two file-transfer steps; the
        ' other steps report them as they currently stand.
        Dim CurrentCost As Long = 0, CurrentProgress As Long = 0, CurrentSeconds As Double = 0

        '作業中コレクション
        Dim MKDIRED As New LinkedList(Of DavCopyTask) 'ダウンロード時にローカルに作成したディレクトリ
        Dim MKCOLED As New LinkedList(Of DavCopyTask) 'アップロード時にサーバー上に作成したコレクション

        '非同期処理用デリゲート
        Dim ReportChange As System.Threading.SendOrPostCallback _
             = New System.Threading.SendOrPostCallback(AddressOf DavCopyProgressChangedCallback)
        ' Both callbacks run on the captured context. ReportFinish is used once, through
        ' PostOperationCompleted, which also ends the AsyncOperation.
        Dim ReportFinish As System.Threading.SendOrPostCallback _
             = New System.Threading.SendOrPostCallback(AddressOf DavCopyCompletedCallback)

        ' Holds the last PROPFIND result. The code treats element 0 as the requested resource
        ' itself and, for depth One, the later elements as its members.
        Dim Resources() As DavResourceInfo = Nothing

        Dim Task As LinkedListNode(Of DavCopyTask)
        Dim CurrentTask As DavCopyTask
        Dim NewTask As DavCopyTask

        'エラー、コンフリクト処理用
        Dim ErrAction As ErrorAction
        ' Filled by the error handlers; its Result tells the handler whether to retry, cancel or
        ' ignore.
        Dim ErrArgs As DavCopyExceptionOccurredEventArgs
        Dim ConflictAct As ConflictAction
        Dim Conflict As ConflictType
        Dim ConflictArgs As DavCopyConflictedEventArgs
        ' Work queue used to mark a folder task and all of its descendants, breadth-first, when
        ' that folder is skipped or fails.
        Dim PropagateList As LinkedList(Of DavCopyTask)
        Dim PropagateTask As DavCopyTask

        ' Any exception not handled inside a step ends the whole run and is passed to the
        ' completion event as its Error.
        Try
            Do
                SyncLock pLock
                    'キャンセルされていないかチェック
                    Select Case pWorkerState
                        ' State 2 means DavCopyAsyncCancel was called; Cancel becomes the
                        ' Cancelled flag of the completion args.
                        Case 2
                            Cancel = True
                            Exit Do
                    End Select

                    'WorkerがSyncLockを抜けた後にキャンセルした場合、例外が起きるまで止まらないこと
                    'になるし、抜け道も用意していないしーと悩んでいた問題がこれで解決できた。
                    'つまり、キャンセルしたことを動作開始前にテストする直前にSyncLockを掛ければいい

                    '統計を再計算する
                    pTotalCost = 0 'サイズ未定義を表す-1をクリアする
                    ' Totals are rebuilt from scratch on every pass because tasks are added,
                    ' skipped and finished between passes. Skipped and error-ignored tasks leave
                    ' both the total and the done figures. For example, files of 10, 20 and 30
                    ' bytes, with the 20-byte one finished and the 30-byte one skipped, give a
                    ' total of 30 and a done size of 20.
                    DoneSize = 0
                    DoneSeconds = 0.0#

                    Task = pTaskList.First
                    While Not Task Is Nothing
                        If Not Task.Value.ErrorIgnore AndAlso Not Task.Value.Skipped Then
                            pTotalCost += Task.Value.Length
                            If Task.Value.Complete Then
                                DoneSize += Task.Value.Length
                                DoneSeconds += Task.Value.TransferSeconds
                            End If
                        End If
                        Task = Task.Next
                    End While

                    '優先度 ローカルディレクトリのサーチ必須ディレクトリ
                    Task = pTaskList.First
                    ' Priority 1 is the first upload task not yet searched. This comes before
                    ' every other step, so the whole local tree is listed and sized before the
                    ' first byte is uploaded, and the total cost is complete early.
                    While Not Task Is Nothing
                        If Task.Value.Complete Then
                            Task = Task.Next
                        ElseIf (Task.Value.TaskType = DavCopyTaskType.Upload) AndAlso Not Task.Value.IsSearched Then
                            CurrentTask = Task.Value
                            GoTo UploadSearchFolder
                        Else
                            Task = Task.Next
                        End If
                    End While
                    '優先度 リモートディレクトリ要チェックファイル
                    Task = pTaskList.First
                    ' Priority 2 is any download task without resource info. Roots start without
                    ' it, child files get it from their parent's listing, and child collections do
                    ' not. This step therefore repeats until the whole remote tree has been
                    ' listed, before any folder is created.
                    While Not Task Is Nothing
                        If Task.Value.Complete Then
                            Task = Task.Next
                        ElseIf (Task.Value.TaskType = DavCopyTaskType.Download) AndAlso (Task.Value.Info Is Nothing) Then
                            CurrentTask = Task.Value
                            GoTo DownloadProperty
                        Else
                            Task = Task.Next
                        End If
                    End While
                    'ローカルディレクトリの更新日時を設定する
                    Task = MKDIRED.Last
                    If Not Task Is Nothing Then
                        CurrentTask = Task.Value
                        GoTo DownloadSetFolderAttribute
                    End If
                    'リモートコレクションの更新日時を設定する
                    Task = MKCOLED.Last
                    If Not Task Is Nothing Then
                        CurrentTask = Task.Value
                        GoTo UploadSetCollectionAttribute
                    End If
                    '優先度 ローカルディレクトリ確認/作成必須ディレクトリ
                    Task = pTaskList.First
                    ' Priority 5 is the first unfinished download root. Children are never picked
                    ' here; they are reached from their parent's directory step. A root that is a
                    ' file passes straight on to the file download.
                    While Not Task Is Nothing
                        If Task.Value.Complete Then
                            Task = Task.Next
                        ElseIf (Task.Value.TaskType = DavCopyTaskType.Download) AndAlso Task.Value.IsRoot Then
                            Exit While
                        Else
                            Task = Task.Next
                        End If
                    End While
                    If Not Task Is Nothing Then
                        CurrentTask = Task.Value
                        GoTo DownloadConfirmFolder
                    End If
                    '優先度 リモートコレクション確認/作成必須ディレクトリ
                    Task = pTaskList.First
                    ' Priority 6 does the same for upload roots. Their step checks or creates the
                    ' remote collection, or uploads the single file.
                    While Not Task Is Nothing
                        If Task.Value.Complete Then
                            Task = Task.Next
                        ElseIf (Task.Value.TaskType = DavCopyTaskType.Upload) AndAlso Task.Value.IsRoot Then
                            Exit While
                        Else
                            Task = Task.Next
                        End If
                    End While
                    If Not Task Is Nothing Then
                        CurrentTask = Task.Value
                        GoTo UploadCheckCollection
                    End If

                    '処理するものがない
                    Exit Do
                End SyncLock

UploadSearchFolder:     'Upload時 ローカルディレクトリを再帰検索する。こうすることでキャンセル時に余計な処理をしない
                While True
                    ' The progress report is posted again on every retry of this step.
                    asyncop.Post(ReportChange, New DavCopyProgressChangedEventArgs(DavCopyStateType.SearchDirectory, pTotalCost, DoneSize, CurrentCost, CurrentProgress, CurrentTask.LocalPath))
                    Try
                        If System.IO.File.Exists(CurrentTask.LocalPath) Then
                            Dim FileInfo As New System.IO.FileInfo(CurrentTask.LocalPath)
                            CurrentTask.CreationDate = FileInfo.CreationTime
                            CurrentTask.LastModified = FileInfo.LastWriteTime
                            CurrentTask.Length = FileInfo.Length
                            CurrentTask.IsCollection = False
                            CurrentTask.Uri = New Uri(CurrentTask.UploadUri, Uri.EscapeDataString(System.IO.Path.GetFileName(CurrentTask.LocalPath)))
                            CurrentTask.IsSearched = True
                            Continue Do
                        End If
                        ' A directory gets length 0 and creation and write times from the disk.
                        ' Every entry found in it becomes an unsearched child upload task, and
                        ' later passes search those children in turn through priority 1.
                        If System.IO.Directory.Exists(CurrentTask.LocalPath) Then
                            Dim DirInfo As New System.IO.DirectoryInfo(CurrentTask.LocalPath)
                            CurrentTask.CreationDate = DirInfo.CreationTime
                            CurrentTask.LastModified = DirInfo.LastWriteTime
                            CurrentTask.Length = 0
                            CurrentTask.IsCollection = True
                            ' The trailing slash matters. Children resolve their names against
                            ' this URI through New Uri, and without the slash the last segment
                            ' would be replaced instead of extended.
                            CurrentTask.Uri = UriUtil.AddLastSlash(UriUtil.CombineSegment(CurrentTask.UploadUri, System.IO.Path.GetFileName(CurrentTask.LocalPath)))
                            CurrentTask.IsSearched = True
                            Dim Infos() As System.IO.FileSystemInfo = DirInfo.GetFileSystemInfos()
                            For Each Info As System.IO.FileSystemInfo In Infos
                                NewTask = New DavCopyTask(DavCopyTaskType.Upload)
                                NewTask.LocalPath = Info.FullName
                                NewTask.UploadUri = CurrentTask.Uri
                                CurrentTask.Tasks.Add(NewTask)
                                ' The shared list is appended under the lock because the public
                                ' count properties read it from other threads.
                                SyncLock pLock
                                    pTaskList.AddLast(NewTask)
                                End SyncLock
                            Next
                        End If
                        Continue Do
                    Catch ex As Exception
                        ' The same error pattern recurs in later steps. If the manager reports
                        ' IgnoreAll, the error is ignored without an event. Otherwise the event is
                        ' raised, its Result is registered with the manager, and that Result's
                        ' action is used.
                        If pErrorManager.IgnoreAll() Then
                            ErrAction = ErrorAction.Ignore
                        Else
                            ' If no handler changes it, Result keeps the default action Ignore set
                            ' by the event args constructor.
                            ErrArgs = New DavCopyExceptionOccurredEventArgs("Error occurred during reading file property.", CurrentTask.LocalPath, ErrorPromptType.IgnoreAllIgnoreRetryCancel, ex)
                            RaiseEvent DavCopyExceptionOccurred(Me, ErrArgs)
                            pErrorManager.RegisterAction(ErrArgs.Result)
                            ErrAction = ErrArgs.Result.Action
                        End If
                        ' Retry repeats this step for the same task; Cancel stops the whole run.
                        If ErrAction = ErrorAction.Retry Then
                            Continue While
                        End If
                        If ErrAction = ErrorAction.Cancel Then
                            Cancel = True
                            Exit Do
                        End If
                        ' Ignoring marks the task as error-ignored and complete, so the scheduler
                        ' passes it by and its length leaves the totals.
                        CurrentTask.ErrorIgnore = True
                        CurrentTask.Complete = True
                        Continue Do
                    End Try
                End While

UploadCheckCollection:  'Upload時 コレクションであればサーバー上のコレクションを確認し、必要ならMKCOLする
                ' Only collections are handled here; a file task goes on to UploadFile. The
                ' collection is pushed on the stack before any server call, so later passes resume
                ' it for its children and timestamps.
                If Not CurrentTask.IsCollection Then
                    GoTo UploadFile
                End If
                MKCOLED.AddLast(CurrentTask)
                asyncop.Post(ReportChange, New DavCopyProgressChangedEventArgs(DavCopyStateType.MakingCollection, pTotalCost, DoneSize, CurrentCost, CurrentProgress, UriUtil.GetReadableAbsolutePath(CurrentTask.Uri)))
                While True
                    Try
                        Try
                            ' A depth-zero PROPFIND that fails with 404 Not Found is taken to mean
                            ' the collection is absent. Any other web error goes to the error
                            ' handler below.
                            Resources = Client.GetResourceInfo(CurrentTask.Uri, WebDAVClient.DepthType.Zero)
                        Catch wex As System.Net.WebException
                            If wex.Status = System.Net.WebExceptionStatus.ProtocolError AndAlso DirectCast(wex.Response, System.Net.HttpWebResponse).StatusCode = System.Net.HttpStatusCode.NotFound Then
                                Resources = New DavResourceInfo() {}
                            Else
                                Throw wex
                            End If
                        End Try

                        ' No resource means no conflict, an existing collection means folder over
                        ' folder, and anything else means a file is in the way.
                        If Resources.Length = 0 Then
                            Conflict = ConflictType.NoConfliction
                        ElseIf Resources(0).IsCollection Then
                            Conflict = ConflictType.FolderToFolder
                        Else
                            Conflict = ConflictType.FolderToFile
                        End If
                        ' A conflict type already registered with the remote manager reuses its
                        ' stored action. Otherwise the event is raised and its result registered,
                        ' with Skip as the default action when no handler changes it.
                        If pRemoteConflictManager.IsRegistered(Conflict) Then
                            ConflictAct = pRemoteConflictManager.GetAction(Conflict)
                        Else
                            ConflictArgs = New DavCopyConflictedEventArgs(CurrentTask.LocalPath, CurrentTask.Uri.ToString, Conflict)
                            RaiseEvent DavCopyConflicted(Me, ConflictArgs)
                            pRemoteConflictManager.RegisterAction(ConflictArgs.Result)
                            ConflictAct = ConflictArgs.Result.Action
                        End If
                        Select Case ConflictAct
                            Case ConflictAction.CancelAll
                                Cancel = True
                                Exit Do
                            Case ConflictAction.Retry
                                Continue While
                            Case ConflictAction.Skip
                                ' Skipping marks this collection and every descendant as skipped
                                ' and complete, breadth-first through Tasks. The scheduler then
                                ' never visits them and their sizes leave the total. The
                                ' collection is also taken off the stack so its timestamps are not
                                ' set.
                                PropagateList = New LinkedList(Of DavCopyTask)
                                PropagateList.AddLast(CurrentTask)
                                While PropagateList.Count > 0
                                    PropagateTask = PropagateList.First.Value
                                    PropagateList.RemoveFirst()
                                    PropagateTask.Skipped = True
                                    PropagateTask.Complete = True
                                    For Each ChildTask As DavCopyTask In PropagateTask.Tasks
                                        PropagateList.AddLast(ChildTask)
                                    Next
                                End While
                                MKCOLED.Remove(CurrentTask)
                                Continue Do
                            Case ConflictAction.DeleteTarget
                                ' DeleteTarget removes whatever is at the URI and then creates an
                                ' empty collection in its place.
                                Client.Delete(CurrentTask.Uri)
                                Client.CreateCollection(CurrentTask.Uri)
                                Continue Do
                            ' Integrate keeps the existing collection and uploads the children
                            ' into it.
                            Case ConflictAction.Integrate
                                Continue Do
                            Case ConflictAction.NoConfliction
                                Client.CreateCollection(CurrentTask.Uri)
                                Continue Do
                            ' Any other action, such as Overwrite, does not apply to a collection.
                            ' It throws here, and the Catch below treats it like any other error.
                            Case Else
                                Throw New InvalidOperationException
                        End Select
                    Catch ex As Exception
                        If pErrorManager.IgnoreAll() Then
                            ErrAction = ErrorAction.Ignore
                        Else
                            ErrArgs = New DavCopyExceptionOccurredEventArgs("Error occurred during confirming collection property.", CurrentTask.Uri, ErrorPromptType.IgnoreAllIgnoreRetryCancel, ex)
                            RaiseEvent DavCopyExceptionOccurred(Me, ErrArgs)
                            pErrorManager.RegisterAction(ErrArgs.Result)
                            ErrAction = ErrArgs.Result.Action
                        End If
                        If ErrAction = ErrorAction.Retry Then
                            Continue While
                        End If
                        If ErrAction = ErrorAction.Cancel Then
                            Cancel = True
                            Exit Do
                        End If
                        ' On ignore, the whole subtree is marked error-ignored and complete, in
                        ' the same breadth-first way as Skip, so none of its children are
                        ' uploaded.
                        PropagateList = New LinkedList(Of DavCopyTask)
                        PropagateList.AddLast(CurrentTask)
                        While PropagateList.Count > 0
                            PropagateTask = PropagateList.First.Value
                            PropagateList.RemoveFirst()
                            PropagateTask.ErrorIgnore = True
                            PropagateTask.Complete = True
                            For Each ChildTask As DavCopyTask In PropagateTask.Tasks
                                PropagateList.AddLast(ChildTask)
                            Next
                        End While
                        MKCOLED.Remove(CurrentTask)
                        Continue Do
                    End Try
                End While

UploadSetCollectionAttribute:   'Upload時 子タスクが全て完了したコレクションの更新日時を設定する
                ' Children are checked in list order. The first unfinished one becomes the current
                ' task and goes through the collection step, so the walk goes depth-first and the
                ' parent is finalised only after all children are complete.
                For Each ChildTask As DavCopyTask In CurrentTask.Tasks
                    If Not ChildTask.Complete Then
                        CurrentTask = ChildTask
                        GoTo UploadCheckCollection
                    End If
                Next
                ' By this point every child is complete, so only the collection's own times remain
                ' to be set.
                asyncop.Post(ReportChange, New DavCopyProgressChangedEventArgs(DavCopyStateType.UploadProperty, pTotalCost, DoneSize, CurrentCost, CurrentProgress, UriUtil.GetReadableAbsolutePath(CurrentTask.Uri)))
                While True
                    Try
                        ' The local folder's creation and last-modified times are copied to the
                        ' server; DateTime.MinValue is passed as the third argument.
                        Client.SetResourceTimes(CurrentTask.Uri, CurrentTask.CreationDate, DateTime.MinValue, CurrentTask.LastModified)
                        Exit While
                    Catch ex As Exception
                        If pErrorManager.IgnoreAll() Then
                            ErrAction = ErrorAction.Ignore
                        Else
                            ErrArgs = New DavCopyExceptionOccurredEventArgs("Error occurred during updating collection property.", CurrentTask.Uri, ErrorPromptType.IgnoreAllIgnoreRetryCancel, ex)
                            RaiseEvent DavCopyExceptionOccurred(Me, ErrArgs)
                            pErrorManager.RegisterAction(ErrArgs.Result)
                            ErrAction = ErrArgs.Result.Action
                        End If
                        If ErrAction = ErrorAction.Retry Then
                            Continue While
                        End If
                        If ErrAction = ErrorAction.Cancel Then
                            Cancel = True
                            Exit Do
                        End If
                        CurrentTask.ErrorIgnore = True
                        CurrentTask.Complete = True
                        Exit While
                    End Try
                End While
                ' Reached after success or after an ignored error. Either way the collection is
                ' finished and leaves the stack.
                CurrentTask.Complete = True
                MKCOLED.Remove(CurrentTask)
                Continue Do

UploadFile:     'Upload時 ファイルをアップロードする
                While True
                    Try
                        Try
                            ' In this step, both 404 and 403 from the depth-zero PROPFIND count as
                            ' no existing resource.
                            Resources = Client.GetResourceInfo(CurrentTask.Uri, WebDAVClient.DepthType.Zero)
                        Catch wex As System.Net.WebException
                            If wex.Status = System.Net.WebExceptionStatus.ProtocolError Then
                                If DirectCast(wex.Response, System.Net.HttpWebResponse).StatusCode = System.Net.HttpStatusCode.NotFound Then
                                    Resources = New DavResourceInfo() {}
                                ElseIf DirectCast(wex.Response, System.Net.HttpWebResponse).StatusCode = System.Net.HttpStatusCode.Forbidden Then
                                    Resources = New DavResourceInfo() {}
                                Else
                                    Throw wex
                                End If
                            Else
                                Throw wex
                            End If
                        End Try

                        ' An existing collection at the target means a file over a folder; an
                        ' existing non-collection means file over file.
                        If Resources.Length = 0 Then
                            Conflict = ConflictType.NoConfliction
                        ElseIf Resources(0).IsCollection Then
                            Conflict = ConflictType.FileToFolder
                        Else
                            Conflict = ConflictType.FileToFile
                        End If
                        ' Same remote manager as the collection step, so a choice registered for a
                        ' conflict type is reused for every later file with that conflict.
                        If pRemoteConflictManager.IsRegistered(Conflict) Then
                            ConflictAct = pRemoteConflictManager.GetAction(Conflict)
                        Else
                            ConflictArgs = New DavCopyConflictedEventArgs(CurrentTask.LocalPath, CurrentTask.Uri.ToString, Conflict)
                            RaiseEvent DavCopyConflicted(Me, ConflictArgs)
                            pRemoteConflictManager.RegisterAction(ConflictArgs.Result)
                            ConflictAct = ConflictArgs.Result.Action
                        End If
                        Select Case ConflictAct
                            Case ConflictAction.CancelAll
                                Cancel = True
                                Exit Do
                            Case ConflictAction.Retry
                                Continue While
                            ' Skip marks only this file. Exit While leaves the step and goes to
                            ' the common completion code below.
                            Case ConflictAction.Skip
                                CurrentTask.Skipped = True
                                Exit While
                            ' DeleteTarget deletes the remote resource and then carries on to the
                            ' upload below. Overwrite and NoConfliction go straight to the upload.
                            Case ConflictAction.DeleteTarget
                                Client.Delete(CurrentTask.Uri)
                            Case ConflictAction.Overwrite
                            Case ConflictAction.OverwriteNewer
                                ' The file is skipped when the remote time plus one second is at
                                ' or after the local write time. For example, remote 10:00:00 and
                                ' local 10:00:00.8 give 10:00:01 ≥ 10:00:00.8, so the file is
                                ' skipped.
                                If Resources(0).MappedLastModifiedTime.AddSeconds(1) >= System.IO.File.GetLastWriteTime(CurrentTask.LocalPath) Then
                                    CurrentTask.Skipped = True
                                    Exit While
                                End If
                            Case ConflictAction.NoConfliction
                            Case Else
                                Throw New InvalidOperationException
                        End Select

                        ' The transfer buffer is 1,048,576 bytes (1 MiB).
                        Dim BufferSize As Integer = 1048576
                        Dim Buffer(BufferSize - 1) As Byte
                        Dim StartTime As DateTime = DateTime.Now
                        ' The inner loop restarts the whole file from byte 0 after one
                        ' UnauthorizedWebException, with AuthRetried passed to OpenWrite. A second
                        ' one is rethrown to the outer handler.
                        Dim AuthRetried As Boolean = False
                        Dim ReadSize As Integer
                        While True
                            Try
                                CurrentCost = CurrentTask.Length
                                CurrentProgress = 0
                                asyncop.Post(ReportChange, New DavCopyProgressChangedEventArgs(DavCopyStateType.UploadFile, pTotalCost, DoneSize + CurrentProgress, CurrentCost, CurrentProgress, UriUtil.GetReadableAbsolutePath(CurrentTask.Uri)))
                                Using LocalStream As System.IO.Stream = System.IO.File.OpenRead(CurrentTask.LocalPath)
                                    ' The declared length is handed to OpenWrite, taken from the
                                    ' size the search step read from disk.
                                    Using RemoteStream As System.IO.Stream = Client.OpenWrite(CurrentTask.Uri, CurrentTask.Length, AuthRetried)
                                        Do
                                            ' The cancel flag is checked under the lock before
                                            ' each buffer. On cancel, the remote stream is closed
                                            ' and Cancel is set. From there, either an exception
                                            ' reaches the outer handler, which sees Cancel and
                                            ' stops without a prompt, or the step ends and the
                                            ' next pass sees the cancelling state.
                                            SyncLock pLock
                                                If pWorkerState = 2 Then
                                                    Cancel = True
                                                    RemoteStream.Close()
                                                End If
                                            End SyncLock
                                            ' Each call reads at most BufferSize - 1 bytes; a
                                            ' return of zero marks the end of the local file.
                                            ReadSize = LocalStream.Read(Buffer, 0, BufferSize - 1)
                                            If ReadSize = 0 Then
                                                Exit Do
                                            End If
                                            RemoteStream.Write(Buffer, 0, ReadSize)
                                            ' CurrentSeconds is measured from StartTime, which was
                                            ' set before the authentication retry loop.
                                            CurrentProgress += ReadSize
                                            CurrentSeconds = DateTime.Now.Subtract(StartTime).TotalSeconds
                                            ' The total rate is (DoneSize + CurrentProgress) /
                                            ' (DoneSeconds + CurrentSeconds). With 10,485,760
                                            ' bytes done in 5 s before this file and 2,097,152
                                            ' bytes of it sent in 1 s, that is 12,582,912 / 6 =
                                            ' 2,097,152 bytes per second, and the current rate is
                                            ' 2,097,152 / 1.
                                            asyncop.Post(ReportChange, New DavCopyProgressChangedEventArgs(DavCopyStateType.UploadFile, pTotalCost, DoneSize + CurrentProgress, CurrentCost, CurrentProgress, UriUtil.GetReadableAbsolutePath(CurrentTask.Uri), (DoneSize + CurrentProgress) / (DoneSeconds + CurrentSeconds), CurrentProgress / CurrentSeconds))
                                        Loop
                                    End Using
                                    Exit While
                                End Using
                            Catch uex As WebDAVClient.UnauthorizedWebException
                                If AuthRetried Then
                                    Throw uex
                                End If
                                AuthRetried = True
                            End Try
                        End While
                        ' Remote times are set only after the Using blocks have finished writing
                        ' and closed the upload stream.
                        Client.SetResourceTimes(CurrentTask.Uri, CurrentTask.CreationDate, DateTime.MinValue, CurrentTask.LastModified)
                        Exit While
                    Catch ex As Exception
                        ' When a cancel caused the failure, the run stops with no error prompt.
                        If Cancel Then
                            Exit Do
                        End If
                        If pErrorManager.IgnoreAll() Then
                            ErrAction = ErrorAction.Ignore
                        Else
                            ErrArgs = New DavCopyExceptionOccurredEventArgs("Error occurred during uploading resource.", CurrentTask.Uri, ErrorPromptType.IgnoreAllIgnoreRetryCancel, ex)
                            RaiseEvent DavCopyExceptionOccurred(Me, ErrArgs)
                            pErrorManager.RegisterAction(ErrArgs.Result)
                            ErrAction = ErrArgs.Result.Action
                        End If
                        If ErrAction = ErrorAction.Retry Then
                            Continue While
                        End If
                        If ErrAction = ErrorAction.Cancel Then
                            Cancel = True
                            Exit Do
                        End If
                        CurrentTask.ErrorIgnore = True
                        CurrentTask.Complete = True
                        Exit While
                    End Try
                End While
                ' This is the common end for success, skip and ignore. A skipped file reports zero
                ' cost and progress so the final report does not count its bytes. The done totals
                ' are rebuilt from the task flags on the next pass anyway.
                CurrentTask.Complete = True
                CurrentTask.TransferSeconds = CurrentSeconds
                ' TransferSeconds of finished tasks is summed into DoneSeconds on later passes and
                ' feeds the total rate.
                If CurrentTask.Skipped Then
                    CurrentProgress = 0
                    CurrentCost = 0
                End If
                asyncop.Post(ReportChange, New DavCopyProgressChangedEventArgs(DavCopyStateType.UploadFile, pTotalCost, DoneSize + CurrentProgress, CurrentCost, CurrentProgress, UriUtil.GetReadableAbsolutePath(CurrentTask.Uri), (DoneSize + CurrentProgress) / (DoneSeconds + CurrentSeconds), CurrentProgress / CurrentSeconds))
                Continue Do

DownloadProperty:   'Download時 対象の情報を取得する
                While True
                    asyncop.Post(ReportChange, New DavCopyProgressChangedEventArgs(DavCopyStateType.DownloadProperty, pTotalCost, DoneSize, CurrentCost, CurrentProgress, UriUtil.GetReadableAbsolutePath(CurrentTask.Uri)))
                    Try
                        ' Depth One lists the resource and its direct members in a single request.
                        Resources = Client.GetResourceInfo(CurrentTask.Uri, WebDAVClient.DepthType.One)
                        Exit While
                    Catch ex As Exception
                        If pErrorManager.IgnoreAll() Then
                            ErrAction = ErrorAction.Ignore
                        Else
                            ErrArgs = New DavCopyExceptionOccurredEventArgs("Error occurred during downloading property.", CurrentTask.Uri, ErrorPromptType.IgnoreAllIgnoreRetryCancel, ex)
                            RaiseEvent DavCopyExceptionOccurred(Me, ErrArgs)
                            pErrorManager.RegisterAction(ErrArgs.Result)
                            ErrAction = ErrArgs.Result.Action
                        End If
                        If ErrAction = ErrorAction.Retry Then
                            Continue While
                        End If
                        If ErrAction = ErrorAction.Cancel Then
                            Cancel = True
                            Exit Do
                        End If
                        CurrentTask.ErrorIgnore = True
                        CurrentTask.Complete = True
                        Continue Do
                    End Try
                End While
                ' The code treats element 0 as the task itself and copies its info, times, length
                ' and type onto the task.
                CurrentTask.Info = Resources(0)
                CurrentTask.CreationDate = Resources(0).MappedCreationTime
                CurrentTask.LastModified = Resources(0).MappedLastModifiedTime
                CurrentTask.Length = Resources(0).GetContentLength
                CurrentTask.IsCollection = Resources(0).IsCollection
                If CurrentTask.IsCollection Then
                    ' Members become child tasks, with files added before collections, so the
                    ' folder step downloads a folder's files before descending into its
                    ' subfolders. File children get their info from this listing and need no
                    ' PROPFIND of their own. Collection children get only their URI and type and
                    ' are listed on a later pass.
                    If Resources.Length > 1 Then
                        'ファイルを先に追加する
                        For Index As Integer = 1 To Resources.Length - 1
                            If Resources(Index).IsCollection Then
                                Continue For
                            End If
                            NewTask = New DavCopyTask(DavCopyTaskType.Download)
                            NewTask.Uri = Resources(Index).Location
                            NewTask.Info = Resources(Index)
                            NewTask.CreationDate = Resources(Index).MappedCreationTime
                            NewTask.LastModified = Resources(Index).MappedLastModifiedTime
                            NewTask.Length = Resources(Index).GetContentLength
                            NewTask.IsCollection = False
                            CurrentTask.Tasks.Add(NewTask)
                            SyncLock pLock
                                pTaskList.AddLast(NewTask)
                            End SyncLock
                        Next
                        'コレクションを追加する
                        For Index As Integer = 1 To Resources.Length - 1
                            If Not Resources(Index).IsCollection Then
                                Continue For
                            End If
                            NewTask = New DavCopyTask(DavCopyTaskType.Download)
                            NewTask.Uri = Resources(Index).Location
                            NewTask.IsCollection = True
                            CurrentTask.Tasks.Add(NewTask)
                            SyncLock pLock
                                pTaskList.AddLast(NewTask)
                            End SyncLock
                        Next
                    End If
                End If
                Continue Do

DownloadConfirmFolder:  'Download時 ダウンロードする場所の存在確認及びディレクトリの作成を行う
                ' Only collections are handled here; a file goes on to DownloadFile. The directory
                ' is pushed on the stack first so later passes return to it for its children and
                ' timestamps.
                If Not CurrentTask.IsCollection Then
                    GoTo DownloadFile
                End If
                MKDIRED.AddLast(CurrentTask)
                asyncop.Post(ReportChange, New DavCopyProgressChangedEventArgs(DavCopyStateType.ConfirmFolder, pTotalCost, DoneSize, CurrentCost, CurrentProgress, UriUtil.GetReadableAbsolutePath(CurrentTask.Uri)))
                While True
                    Try
                        ' A file at the local path means a folder over a file, and an existing
                        ' directory means folder over folder.
                        If System.IO.File.Exists(CurrentTask.LocalPath) Then
                            Conflict = ConflictType.FolderToFile
                        ElseIf System.IO.Directory.Exists(CurrentTask.LocalPath) Then
                            Conflict = ConflictType.FolderToFolder
                        Else
                            Conflict = ConflictType.NoConfliction
                        End If
                        If pLocalConflictManager.IsRegistered(Conflict) Then
                            ConflictAct = pLocalConflictManager.GetAction(Conflict)
                        Else
                            ' Here the source is the URI and the destination the local path, the
                            ' reverse of the upload steps. The local manager keeps these choices
                            ' apart from the remote ones.
                            ConflictArgs = New DavCopyConflictedEventArgs(CurrentTask.Uri.ToString, CurrentTask.LocalPath, Conflict)
                            RaiseEvent DavCopyConflicted(Me, ConflictArgs)
                            pLocalConflictManager.RegisterAction(ConflictArgs.Result)
                            ConflictAct = ConflictArgs.Result.Action
                        End If
                        Select Case ConflictAct
                            Case ConflictAction.CancelAll
                                Cancel = True
                                Exit Do
                            Case ConflictAction.Retry
                                Continue While
                            ' Skip marks the directory and every descendant as skipped and
                            ' complete, and takes the directory off the stack so its timestamps
                            ' are not set.
                            Case ConflictAction.Skip
                                PropagateList = New LinkedList(Of DavCopyTask)
                                PropagateList.AddLast(CurrentTask)
                                While PropagateList.Count > 0
                                    PropagateTask = PropagateList.First.Value
                                    PropagateList.RemoveFirst()
                                    PropagateTask.Skipped = True
                                    PropagateTask.Complete = True
                                    For Each ChildTask As DavCopyTask In PropagateTask.Tasks
                                        PropagateList.AddLast(ChildTask)
                                    Next
                                End While
                                MKDIRED.Remove(CurrentTask)
                                Continue Do
                            Case ConflictAction.DeleteTarget
                                ' DeleteTarget deletes the file at the path and creates a
                                ' directory there instead.
                                System.IO.File.Delete(CurrentTask.LocalPath)
                                System.IO.Directory.CreateDirectory(CurrentTask.LocalPath)
                            ' Integrate keeps the existing directory and downloads into it.
                            Case ConflictAction.Integrate
                            Case ConflictAction.NoConfliction
                                System.IO.Directory.CreateDirectory(CurrentTask.LocalPath)
                            Case Else
                                Throw New InvalidOperationException
                        End Select
                        '子タスクのローカルパスを決定する
                        For Each ChildTask As DavCopyTask In CurrentTask.Tasks
                            ' Children get their local paths only now, once the parent directory
                            ' is settled.
                            ChildTask.LocalPath = System.IO.Path.Combine(CurrentTask.LocalPath, UriUtil.GetLastname(ChildTask.Uri))
                            ' A child whose combined path does not land directly inside this
                            ' directory is marked error-ignored and complete, so it is never
                            ' written. For example, a name of ..\x under C:\dl\a resolves to
                            ' C:\dl\x and is dropped.
                            If Not IsDirectChildPath(CurrentTask.LocalPath, ChildTask.LocalPath) Then
                                ChildTask.ErrorIgnore = True
                                ChildTask.Complete = True
                            End If
                        Next
                        Continue Do
                    Catch ex As Exception
                        If pErrorManager.IgnoreAll() Then
                            ErrAction = ErrorAction.Ignore
                        Else
                            ErrArgs = New DavCopyExceptionOccurredEventArgs("Error occurred during confirming folder property.", CurrentTask.LocalPath, ErrorPromptType.IgnoreAllIgnoreRetryCancel, ex)
                            RaiseEvent DavCopyExceptionOccurred(Me, ErrArgs)
                            pErrorManager.RegisterAction(ErrArgs.Result)
                            ErrAction = ErrArgs.Result.Action
                        End If
                        If ErrAction = ErrorAction.Retry Then
                            Continue While
                        End If
                        If ErrAction = ErrorAction.Cancel Then
                            Cancel = True
                            Exit Do
                        End If
                        ' On ignore, the whole subtree is marked error-ignored and complete, so no
                        ' file inside it is attempted.
                        PropagateList = New LinkedList(Of DavCopyTask)
                        PropagateList.AddLast(CurrentTask)
                        While PropagateList.Count > 0
                            PropagateTask = PropagateList.First.Value
                            PropagateList.RemoveFirst()
                            PropagateTask.ErrorIgnore = True
                            PropagateTask.Complete = True
                            For Each ChildTask As DavCopyTask In PropagateTask.Tasks
                                PropagateList.AddLast(ChildTask)
                            Next
                        End While
                        MKDIRED.Remove(CurrentTask)
                        Continue Do
                    End Try
                End While

DownloadSetFolderAttribute:     'Download時 子タスクが全て完了したディレクトリの更新日時の更新を行う
                ' This mirrors the upload collection walk: the first unfinished child is taken
                ' through the folder step, and the directory itself is finalised only when all of
                ' its children are complete.
                For Each ChildTask As DavCopyTask In CurrentTask.Tasks
                    If Not ChildTask.Complete Then
                        CurrentTask = ChildTask
                        GoTo DownloadConfirmFolder
                    End If
                Next
                asyncop.Post(ReportChange, New DavCopyProgressChangedEventArgs(DavCopyStateType.SetFolderAttribute, pTotalCost, DoneSize, CurrentCost, CurrentProgress, UriUtil.GetReadableAbsolutePath(CurrentTask.Uri)))
                While True
                    Try
                        ' Times are set only after every child is complete, since writing files
                        ' into a directory changes its last write time.
                        System.IO.Directory.SetCreationTime(CurrentTask.LocalPath, CurrentTask.CreationDate)
                        System.IO.Directory.SetLastWriteTime(CurrentTask.LocalPath, CurrentTask.LastModified)
                        Exit While
                    Catch ex As Exception
                        If pErrorManager.IgnoreAll() Then
                            ErrAction = ErrorAction.Ignore
                        Else
                            ErrArgs = New DavCopyExceptionOccurredEventArgs("Error occurred during updating folder property.", CurrentTask.LocalPath, ErrorPromptType.IgnoreAllIgnoreRetryCancel, ex)
                            RaiseEvent DavCopyExceptionOccurred(Me, ErrArgs)
                            pErrorManager.RegisterAction(ErrArgs.Result)
                            ErrAction = ErrArgs.Result.Action
                        End If
                        If ErrAction = ErrorAction.Retry Then
                            Continue While
                        End If
                        If ErrAction = ErrorAction.Cancel Then
                            Cancel = True
                            Exit Do
                        End If
                        CurrentTask.ErrorIgnore = True
                        CurrentTask.Complete = True
                        Exit While
                    End Try
                End While
                CurrentTask.Complete = True
                MKDIRED.Remove(CurrentTask)
                Continue Do

DownloadFile:   'Download時 ファイルの時はダウンロードを開始する
                While True
                    Try
                        ' An existing file means file over file, and an existing directory means
                        ' the file would replace a folder.
                        If System.IO.File.Exists(CurrentTask.LocalPath) Then
                            Conflict = ConflictType.FileToFile
                        ElseIf System.IO.Directory.Exists(CurrentTask.LocalPath) Then
                            Conflict = ConflictType.FileToFolder
                        Else
                            Conflict = ConflictType.NoConfliction
                        End If
                        If pLocalConflictManager.IsRegistered(Conflict) Then
                            ConflictAct = pLocalConflictManager.GetAction(Conflict)
                        Else
                            ConflictArgs = New DavCopyConflictedEventArgs(CurrentTask.Uri.ToString, CurrentTask.LocalPath, Conflict)
                            RaiseEvent DavCopyConflicted(Me, ConflictArgs)
                            pLocalConflictManager.RegisterAction(ConflictArgs.Result)
                            ConflictAct = ConflictArgs.Result.Action
                        End If
                        Select Case ConflictAct
                            Case ConflictAction.CancelAll
                                Cancel = True
                                Exit Do
                            Case ConflictAction.Retry
                                Continue While
                            Case ConflictAction.Skip
                                CurrentTask.Skipped = True
                                Exit While
                            Case ConflictAction.DeleteTarget
                                ' DeleteTarget deletes the directory tree at the path and then
                                ' carries on to create the file. Overwrite and NoConfliction
                                ' download directly.
                                System.IO.Directory.Delete(CurrentTask.LocalPath, True)
                            Case ConflictAction.Overwrite
                            Case ConflictAction.OverwriteNewer
                                ' Unlike the upload side there is no one-second margin here. A
                                ' local file with a write time equal to or later than the remote
                                ' one is skipped.
                                If System.IO.File.GetLastWriteTime(CurrentTask.LocalPath) >= CurrentTask.Info.MappedLastModifiedTime Then
                                    CurrentTask.Skipped = True
                                    Exit While
                                End If
                            Case ConflictAction.NoConfliction
                            Case Else
                                Throw New InvalidOperationException
                        End Select

                        ' The buffer is 1 MiB. Cost and progress are reset so the first report for
                        ' this file starts at zero.
                        Dim BufferSize As Integer = 1048576
                        Dim Buffer(BufferSize - 1) As Byte
                        Dim StartTime As DateTime = DateTime.Now
                        Dim ReadSize As Integer
                        CurrentCost = CurrentTask.Length
                        CurrentProgress = 0
                        asyncop.Post(ReportChange, New DavCopyProgressChangedEventArgs(DavCopyStateType.DownloadFile, pTotalCost, DoneSize + CurrentProgress, CurrentCost, CurrentProgress, UriUtil.GetReadableAbsolutePath(CurrentTask.Uri)))
                        ' File.Create makes the local file, truncating any file already at that
                        ' path, before the first byte is read.
                        Using RemoteStream As System.IO.Stream = Client.OpenRead(CurrentTask.Uri)
                            Using LocalStream As System.IO.Stream = System.IO.File.Create(CurrentTask.LocalPath)
                                Do
                                    SyncLock pLock
                                        ' On cancel, the remote stream is closed and an exception
                                        ' is thrown on purpose. The handler below sees Cancel and
                                        ' ends the run without a prompt.
                                        If pWorkerState = 2 Then
                                            Cancel = True
                                            RemoteStream.Close()
                                            Throw New Exception
                                        End If
                                    End SyncLock
                                    ' Each call reads at most BufferSize - 1 bytes. A return of
                                    ' zero ends the file, and the progress report after each write
                                    ' uses the same rate formulas as the upload.
                                    ReadSize = RemoteStream.Read(Buffer, 0, BufferSize - 1)
                                    If ReadSize = 0 Then
                                        Exit Do
                                    End If
                                    LocalStream.Write(Buffer, 0, ReadSize)
                                    CurrentProgress += ReadSize
                                    CurrentSeconds = DateTime.Now.Subtract(StartTime).TotalSeconds
                                    asyncop.Post(ReportChange, New DavCopyProgressChangedEventArgs(DavCopyStateType.DownloadFile, pTotalCost, DoneSize + CurrentProgress, CurrentCost, CurrentProgress, UriUtil.GetReadableAbsolutePath(CurrentTask.Uri), (DoneSize + CurrentProgress) / (DoneSeconds + CurrentSeconds), CurrentProgress / CurrentSeconds))
                                Loop
                            End Using
                        End Using
                        ' The file times are applied only after the Using blocks have closed the
                        ' local file.
                        System.IO.File.SetCreationTime(CurrentTask.LocalPath, CurrentTask.CreationDate)
                        System.IO.File.SetLastWriteTime(CurrentTask.LocalPath, CurrentTask.LastModified)
                        Exit While
                    Catch ex As Exception
                        ' When a cancel caused the failure, the run stops here with no error
                        ' prompt.
                        If Cancel Then
                            Exit Do
                        End If
                        If pErrorManager.IgnoreAll() Then
                            ErrAction = ErrorAction.Ignore
                        Else
                            ErrArgs = New DavCopyExceptionOccurredEventArgs("Error occurred during downloading file.", CurrentTask.Uri, ErrorPromptType.IgnoreAllIgnoreRetryCancel, ex)
                            RaiseEvent DavCopyExceptionOccurred(Me, ErrArgs)
                            pErrorManager.RegisterAction(ErrArgs.Result)
                            ErrAction = ErrArgs.Result.Action
                        End If
                        If ErrAction = ErrorAction.Retry Then
                            Continue While
                        End If
                        If ErrAction = ErrorAction.Cancel Then
                            Cancel = True
                            Exit Do
                        End If
                        CurrentTask.ErrorIgnore = True
                        CurrentTask.Complete = True
                        Exit While
                    End Try
                End While
                ' Common completion, as in the upload step. A skipped file posts zero cost and
                ' progress, and TransferSeconds is kept for the next pass's totals.
                CurrentTask.Complete = True
                CurrentTask.TransferSeconds = CurrentSeconds
                If CurrentTask.Skipped Then
                    CurrentProgress = 0
                    CurrentCost = 0
                End If
                asyncop.Post(ReportChange, New DavCopyProgressChangedEventArgs(DavCopyStateType.DownloadFile, pTotalCost, DoneSize + CurrentProgress, CurrentCost, CurrentProgress, UriUtil.GetReadableAbsolutePath(CurrentTask.Uri), (DoneSize + CurrentProgress) / (DoneSeconds + CurrentSeconds), CurrentProgress / CurrentSeconds))
            Loop
        Catch ex As Exception
            ' An exception that escapes a step's own handler, such as one thrown by an event
            ' handler called from a Catch block, ends the run here and becomes the completion
            ' Error.
            e = ex
        End Try

        ' Always posted, whether the run finished, was cancelled or failed; Cancel becomes the
        ' Cancelled flag.
        asyncop.PostOperationCompleted(ReportFinish, New AsyncCompletedEventArgs(e, Cancel, Nothing))
    End Sub

    ''' <summary>
    ''' Runs on the captured context and unwraps the posted state for OnDavCopyProgressChanged.
    ''' </summary>
    Private Sub DavCopyProgressChangedCallback(ByVal state As Object)
        OnDavCopyProgressChanged(DirectCast(state, DavCopyProgressChangedEventArgs))
    End Sub

    ''' <summary>
    ''' Runs on the captured context. OnDavCopyCompleted resets the state and connections before
    ''' raising the event.
    ''' </summary>
    Private Sub DavCopyCompletedCallback(ByVal state As Object)
        OnDavCopyCompleted(DirectCast(state, System.ComponentModel.AsyncCompletedEventArgs))
    End Sub

    '''<summary>childがparentの直下のパスであるかを返す</summary>
    Private Shared Function IsDirectChildPath(ByVal parent As String, ByVal child As String) As Boolean
        ' Both separator characters are trimmed so trailing separators do not affect the
        ' comparison.
        Dim Separators() As Char = {System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar}
        Dim ParentFull As String = System.IO.Path.GetFullPath(parent).TrimEnd(Separators)
        ' GetFullPath removes . and .. segments before the parent directory is taken. For example,
        ' C:\dl\a\..\x becomes C:\dl\x, whose directory C:\dl differs from C:\dl\a.
        Dim ChildDir As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(child))
        ' A child path with no parent directory, such as a drive root, is never treated as a
        ' direct child.
        If ChildDir Is Nothing Then
            Return False
        End If
        ' The comparison ignores case, so C:\dl\A\f.txt counts as directly inside C:\dl\a.
        Return String.Equals(ChildDir.TrimEnd(Separators), ParentFull, StringComparison.OrdinalIgnoreCase)
    End Function

#End Region


    '/********************************************************
    ' * 
    ' * 非同期用イベント引数
    ' * 
    ' ********************************************************/
#Region "非同期用イベント引数"

    ''' <summary>処理中の状態</summary>
    Public Enum DavCopyStateType As Integer
        ''' <summary>
        ''' Each value names the step a progress report comes from. The worker posts all of them
        ''' except Finished.
        ''' </summary>
        DownloadProperty = 0
        ConfirmFolder = 1
        SetFolderAttribute = 2
        DownloadFile = 3
        SearchDirectory = 4
        MakingCollection = 5
        UploadFile = 6
        UploadProperty = 7
        Finished = 8
    End Enum

    ''' <summary>進捗イベント引数</summary>
    Public Class DavCopyProgressChangedEventArgs
        Inherits System.ComponentModel.ProgressChangedEventArgs

        ''' <summary>
        ''' State, totals and rates are fixed at construction; the properties below only read them.
        ''' </summary>
        Private pState As DavCopyStateType '現在の処理状態
        Private pTotalCost As Long '総容量
        Private pTotalProgress As Long '処理済み容量
        Private pTotalRate As Double '秒間処理容量

        Private pCurrentCost As Long '現在処理容量
        Private pCurrentProgress As Long '現在の位置
        Private pCurrentRate As Double '秒間処理容量の現在比

        Private pTarget As String

        Public Sub New(ByVal state As DavCopyStateType, _
                       ByVal totalcost As Long, _
                       ByVal totalprogress As Long, _
                       ByVal currentcost As Long, _
                       ByVal currentprogress As Long, _
                       ByVal target As String, _
                       Optional ByVal totalrate As Double = Double.NaN, _
                       Optional ByVal currentrate As Double = Double.NaN)
            ' The percent is totalprogress * 100 / totalcost, rounded by CInt: 250 of 1000 gives
            ' 25, and 2 of 3 gives 66.67, which rounds to 67. IIf evaluates both branches, but "/"
            ' on Long values is floating-point division, so a zero total does not throw, and any
            ' total at or below zero gives 0 percent.
            MyBase.New(CInt(IIf(totalcost <= 0, 0, totalprogress * 100 / totalcost)), Nothing)

            pState = state
            pTotalCost = totalcost
            pTotalProgress = totalprogress
            pCurrentCost = currentcost
            pCurrentProgress = currentprogress
            pTarget = target
            ' Both rates stay NaN for reports that pass no rate, such as the ones posted before
            ' any bytes have moved.
            pCurrentRate = currentrate
            pTotalRate = totalrate
        End Sub

        '現在の処理状態
        Public ReadOnly Property State() As DavCopyStateType
            Get
                Return pState
            End Get
        End Property
        '処理対象容量
        Public ReadOnly Property TotalCost() As Long
            Get
                Return pTotalCost
            End Get
        End Property
        '処理済み容量
        Public ReadOnly Property TotalProgress() As Long
            Get
                Return pTotalProgress
            End Get
        End Property
        '秒間処理容量
        Public ReadOnly Property TotalRate() As Double
            Get
                Return pTotalRate
            End Get
        End Property

        '現在処理容量
        Public ReadOnly Property CurrentCost() As Long
            Get
                Return pCurrentCost
            End Get
        End Property
        '現在の位置
        Public ReadOnly Property CurrentProgress() As Long
            Get
                Return pCurrentProgress
            End Get
        End Property
        '秒間処理容量の現在比
        Public ReadOnly Property CurrentRate() As Double
            Get
                Return pCurrentRate
            End Get
        End Property

        '処理中のURIまたはファイルパス
        Public ReadOnly Property Target() As String
            Get
                Return pTarget
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Completion args carrying byte counts and elapsed time besides the base error and cancel
    ''' flags. The base user state is always null.
    ''' </summary>
    Public Class DavCopyCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Total bytes handled, as passed to the constructor.
        ''' </summary>
        Private pTotalBytes As Long
        Private pTotalTime As TimeSpan '処理にかかった時間
        Private pTransferBytes As Long 'サーバーからダウンロードしたバイト数


        Public Sub New(ByVal [error] As System.Exception, _
                       ByVal cancelled As Boolean, _
                       ByVal total As Long, _
                       ByVal transfer As Long, _
                       ByVal totaltime As TimeSpan)
            MyBase.New([error], cancelled, Nothing)

            pTotalBytes = total
            pTransferBytes = transfer
            pTotalTime = totaltime
        End Sub

        '処理した総バイト数
        Public ReadOnly Property TotalBytes() As Long
            Get
                Return pTotalBytes
            End Get
        End Property
        'サーバーからダウンロードしたバイト数
        Public ReadOnly Property TransferBytes() As Long
            Get
                Return pTransferBytes
            End Get
        End Property
        '処理にかかった時間
        Public ReadOnly Property TotalTime() As TimeSpan
            Get
                Return pTotalTime
            End Get
        End Property


    End Class

    Public Class DavCopyConflictedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Source and destination are plain strings. Upload steps pass the local path first;
        ''' download steps pass the URI first.
        ''' </summary>
        Private pSource As String
        Private pDestination As String
        Private pType As ConflictType
        Private pResult As ConflictPromptFormResult

        ''' <summary>
        ''' Result starts as Skip with ToAll False. A handler that leaves it unchanged therefore
        ''' makes the worker skip, and the manager receives that default.
        ''' </summary>
        Public Sub New(ByVal source As String, ByVal destination As String, ByVal type As ConflictType)
            pSource = source
            pDestination = destination
            pType = type
            pResult = New ConflictPromptFormResult
            pResult.ToAll = False
            pResult.Action = ConflictAction.Skip
        End Sub

        Public ReadOnly Property Source() As String
            Get
                Return pSource
            End Get
        End Property

        Public ReadOnly Property Destination() As String
            Get
                Return pDestination
            End Get
        End Property

        Public ReadOnly Property Type() As ConflictType
            Get
                Return pType
            End Get
        End Property

        ''' <summary>
        ''' Handlers may replace the whole result object instead of editing it; the worker reads
        ''' whatever is here after the event returns.
        ''' </summary>
        Public Property Result() As ConflictPromptFormResult
            Get
                Return pResult
            End Get
            Set(ByVal value As ConflictPromptFormResult)
                pResult = value
            End Set
        End Property

    End Class

    Public Class DavCopyExceptionOccurredEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Message, target and exception describe the failure; Type tells the handler which choices
        ''' the prompt offers.
        ''' </summary>
        Private pMessage As String
        Private pTarget As String
        Private pException As Exception
        Private pType As ErrorPromptType
        Private pResult As ErrorPromptFormResult


        ''' <summary>
        ''' Result starts as Ignore with ToAll False, which is the action the worker takes when no
        ''' handler changes it.
        ''' </summary>
        Public Sub New(ByVal message As String, ByVal target As String, ByVal type As ErrorPromptType, ByVal ex As Exception)
            pMessage = message
            pException = ex
            pType = type
            pTarget = target
            pResult = New ErrorPromptFormResult
            pResult.ToAll = False
            pResult.Action = ErrorAction.Ignore
        End Sub
        ''' <summary>
        ''' URI targets are stored in their string form, so handlers always receive a string.
        ''' </summary>
        Public Sub New(ByVal message As String, ByVal target As Uri, ByVal type As ErrorPromptType, ByVal ex As Exception)
            Me.New(message, target.ToString, type, ex)
        End Sub


        Public ReadOnly Property Message() As String
            Get
                Return pMessage
            End Get
        End Property
        Public ReadOnly Property Target() As String
            Get
                Return pTarget
            End Get
        End Property
        Public ReadOnly Property Type() As ErrorPromptType
            Get
                Return pType
            End Get
        End Property
        Public ReadOnly Property Exception() As Exception
            Get
                Return pException
            End Get
        End Property
        Public Property Result() As ErrorPromptFormResult
            Get
                Return pResult
            End Get
            Set(ByVal value As ErrorPromptFormResult)
                pResult = value
            End Set
        End Property

    End Class

#End Region


    '/********************************************************
    ' * 
    ' * 内部タスクリスト
    ' * 
    ' ********************************************************/
    Private Enum DavCopyTaskType As Integer
        '1ファイルのダウンロード
        Download = 0
        '1ファイルのアップロード
        Upload = 1
    End Enum

    '''<summary>コピー処理の1タスクを表します。</summary>
    Private Class DavCopyTask

        '/********************************************************
        ' * 
        ' * 変数
        ' * 
        ' ********************************************************/
#Region "変数"

        '/********************************************************
        ' * 不変変数
        ' ********************************************************/
        '''<summary>ローカルパス</summary>
        Private pLocalPath As String
        '''<summary>WebDAV URI</summary>
        Private pUri As Uri
        ''' <summary>アップロード先コレクションのURI</summary>
        Public UploadUri As Uri
        '''<summary>呼び出し元から直接追加されたタスクかを意味する</summary>
        Private pIsRoot As Boolean

        '/********************************************************
        ' * 変数
        ' ********************************************************/
        '''<summary>完了しているかを意味する</summary>
        Private pComplete As Boolean
        '''<summary>スキップされたかを意味する</summary>
        Private pSkipped As Boolean
        '''<summary>エラーを無視したかを意味する</summary>
        Private pErrorIgnore As Boolean
        '''<summary>ローカルの情報を検索済みかを意味する</summary>
        Private pIsSearched As Boolean

        '/********************************************************
        ' * Property
        ' ********************************************************/
        '''<summary>リソース情報</summary>
        Private pInfo As DavResourceInfo
        '''<summary>子タスク一覧</summary>
        Private pTasks As List(Of DavCopyTask)

#Region "前get時定義のみ参照可能"

        ''' <summary>
        ''' Fixed at construction. The scheduler uses it to keep the upload and download steps
        ''' apart.
        ''' </summary>
        Private pTaskType As DavCopyTaskType
        '''<summary>コレクションであるかを意味する</summary>
        Private pIsCollection As Boolean
        '''<summary>コンテンツの長さ</summary>
        Private pLength As Long
        '''<summary>コンテンツの作成日時</summary>
        Private pCreationDate As DateTime
        '''<summary>コンテンツの最終更新日時</summary>
        Private pLastModified As DateTime
        '''<summary>転送にかかった秒数</summary>
        Private pTransferSeconds As Double

#End Region
#End Region

        ''' <summary>タスクを生成する。</summary>
        Friend Sub New(ByVal type As DavCopyTaskType)
            ' Tasks starts empty rather than null, so the propagation and folder-walk loops
            ' iterate it without checks.
            pTasks = New List(Of DavCopyTask)
            pTaskType = type
        End Sub

        '/********************************************************
        ' * 
        ' * ReadOnly
        ' * 
        ' ********************************************************/
#Region "ReadOnly"

        ''' <summary>
        ''' Set only through the constructor; there is no setter.
        ''' </summary>
        Public ReadOnly Property TaskType() As DavCopyTaskType
            Get
                Return pTaskType
            End Get
        End Property

        '''<summary>処理が完了したことを表す。</summary>
        Public Property Complete() As Boolean
            Get
                ' Set alike for success, skip and ignored errors. This is the flag that makes the
                ' scheduler pass a task by.
                Return pComplete
            End Get
            Set(ByVal value As Boolean)
                pComplete = value
            End Set
        End Property
        '''<summary>エラーは無視されたことを表す。</summary>
        Public Property ErrorIgnore() As Boolean
            Get
                ' Together with Skipped, removes the task's length from the total and done
                ' figures.
                Return pErrorIgnore
            End Get
            Set(ByVal value As Boolean)
                pErrorIgnore = value
            End Set
        End Property
        '''<summary>転送中にスキップされたことを表す</summary>
        Public Property Skipped() As Boolean
            Get
                ' Set by a Skip conflict choice, either on a single file or on a whole skipped
                ' subtree.
                Return pSkipped
            End Get
            Set(ByVal value As Boolean)
                pSkipped = value
            End Set
        End Property

        '''<summary>呼び出し元から直接追加されたタスクかを取得する。</summary>
        Public Property IsRoot() As Boolean
            Get
                ' Only roots are picked directly by the scheduler's folder and collection
                ' priorities; children are reached through their parent's walk.
                Return pIsRoot
            End Get
            Set(ByVal value As Boolean)
                pIsRoot = value
            End Set
        End Property

        '/********************************************************
        ' * 全時参照可能
        ' ********************************************************/
        '''<summary>ローカルのファイルパス</summary>
        Public Property LocalPath() As String
            Get
                ' Set up front for roots and upload children. Download children get it when their
                ' parent's folder step runs.
                Return pLocalPath
            End Get
            Set(ByVal value As String)
                pLocalPath = value
            End Set
        End Property
        '''<summary>WebDAV_URI</summary>
        Public Property Uri() As Uri
            Get
                ' Download tasks get it at creation, and upload tasks get it in the search step.
                Return pUri
            End Get
            Set(ByVal value As Uri)
                pUri = value
            End Set
        End Property

        ''' <summary>コンテンツの長さ</summary>
        Public Property Length() As Long
            Get
                ' Zero for folders. It is summed into the total only when the task is neither
                ' skipped nor error-ignored.
                Return pLength
            End Get
            Set(ByVal value As Long)
                pLength = value
            End Set
        End Property
        ''' <summary>コンテンツの最終更新日時</summary>
        Public Property LastModified() As DateTime
            Get
                ' Applied to the target file or folder after its transfer or once its children
                ' finish.
                Return pLastModified
            End Get
            Set(ByVal value As DateTime)
                pLastModified = value
            End Set
        End Property
        ''' <summary>コンテンツの作成日時</summary>
        Public Property CreationDate() As DateTime
            Get
                ' Copied to the target together with LastModified.
                Return pCreationDate
            End Get
            Set(ByVal value As DateTime)
                pCreationDate = value
            End Set
        End Property

        '''<summary>ローカルの情報を検索済みかを意味する</summary>
        Public Property IsSearched() As Boolean
            Get
                ' Only upload tasks use this; the search step sets it so priority 1 picks each
                ' task once.
                Return pIsSearched
            End Get
            Set(ByVal value As Boolean)
                pIsSearched = value
            End Set
        End Property
        '''<summary>コレクションであるか</summary>
        Public Property IsCollection() As Boolean
            Get
                ' Known only after the search step for uploads, or after the listing for
                ' downloads.
                Return pIsCollection
            End Get
            Set(ByVal value As Boolean)
                pIsCollection = value
            End Set
        End Property
        '''<summary>転送にかかった秒数</summary>
        Public Property TransferSeconds() As Double
            Get
                ' Elapsed seconds of the task's transfer, summed into DoneSeconds once the task is
                ' complete.
                Return pTransferSeconds
            End Get
            Set(ByVal value As Double)
                pTransferSeconds = value
            End Set
        End Property
        ''' <summary>リソース情報</summary>
        Public Property Info() As DavResourceInfo
            Get
                ' Null marks a download task whose properties still have to be fetched; the
                ' download OverwriteNewer check reads its modified time.
                Return pInfo
            End Get
            Set(ByVal value As DavResourceInfo)
                pInfo = value
            End Set
        End Property
        ''' <summary>子タスク一覧</summary>
        Public ReadOnly Property Tasks() As List(Of DavCopyTask)
            Get
                ' Child links used for the depth-first folder walk and for marking a whole subtree
                ' when a folder is skipped or fails.
                Return pTasks
            End Get
        End Property

#End Region


    End Class

End Class
