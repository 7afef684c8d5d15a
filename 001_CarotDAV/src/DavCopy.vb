' Queues WebDAV download and upload jobs and runs them on a background thread. Download and Upload
' turn each given URI or local path into a root task in a shared list and mark the total size as
' unknown, while AddServicePoint records each server authority involved. DavCopyAsync moves the
' worker state from idle (0) to running (1) and starts the worker, and DavCopyAsyncCancel moves it
' to cancelling (2). OnDavCopyCompleted returns the state to idle, resets the recorded connections
' and raises the completion event. The task list and authority list are guarded by one lock
' object, which the worker also takes.
Imports System.ComponentModel
Imports Valrador.Net

''' <summary>任意のWebDAVコレクションをローカルにダウンロード、あるいはWebDAVサーバーにアップロードします。</summary>
Partial Public Class DavCopy
    Inherits System.ComponentModel.Component

    '/********************************************************
    ' * 
    ' * コンストラクタ
    ' * 
    ' ********************************************************/
#Region "コンストラクタ"

    ''' <summary>
    ''' Designer constructor. It runs the parameterless constructor first so every field exists,
    ''' then joins the given container so that disposing the container also disposes this component.
    ''' A null container is allowed and is simply not joined.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        'Windows フォーム デザイナーでは、System.ComponentModel.Component を実装する
        'クラスでこの呼び出しが必要です。
        If container IsNot Nothing Then
            container.Add(Me)
        End If
    End Sub

    ''' <summary>
    ''' Creates the lock, the empty task and authority lists, and the error and conflict managers.
    ''' The managers are built only here; neither Clear nor a new run replaces them, so a choice
    ''' they have registered carries over to later runs of the same instance. Remote and local
    ''' conflicts get separate managers, so a choice made for server-side conflicts is never reused
    ''' for conflicts on the local disk.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        'この呼び出しは Windows フォーム デザイナーで必要です。
        InitializeComponent()

        '初期化する
        pLock = New Object
        pTaskList = New LinkedList(Of DavCopyTask)
        pUsedServicePoint = New List(Of String)

        'エラーマネージャ、コンフリクトマネージャを用意する
        '一般に、Client環境では全て共有するべきなので、ClientクラスにBindすることは行わない
        pErrorManager = New ErrorPromptManager
        pRemoteConflictManager = New ConflictPromptManager
        pLocalConflictManager = New ConflictPromptManager
    End Sub

    'Component は、コンポーネント一覧に後処理を実行するために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The designer container is disposed only on the Dispose path (disposing True). The base
        ' call sits in Finally so it still runs if that disposal throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'コンポーネント デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region


    '/********************************************************
    ' * 
    ' * イベント
    ' * 
    ' ********************************************************/
#Region "イベント"

    '''<summary>進捗を報告する</summary>
    Public Event DavCopyProgressChanged As EventHandler(Of DavCopy.DavCopyProgressChangedEventArgs)

    '''<summary>操作が完了した時に発生する</summary>
    Public Event DavCopyCompleted As System.ComponentModel.AsyncCompletedEventHandler

    '''<summary>コンフリクトが起きた時に発生する</summary>
    Public Event DavCopyConflicted As EventHandler(Of DavCopy.DavCopyConflictedEventArgs)

    '''<summary>何かしらの理由で例外が発生した時</summary>
    Public Event DavCopyExceptionOccurred As EventHandler(Of DavCopy.DavCopyExceptionOccurredEventArgs)

#End Region


    '/********************************************************
    ' * 
    ' * プロパティ
    ' * 
    ' ********************************************************/
#Region "プロパティ"

    '''<summary>タスクの数を返す</summary>
    Public ReadOnly Property TaskCount() As Integer
        Get
            Dim count As Integer
            ' The count is copied under the lock because the worker thread appends child tasks to
            ' this list while it runs.
            SyncLock pLock
                count = pTaskList.Count
            End SyncLock
            Return count
        End Get
    End Property

    '''<summary>未完了のタスクの数を返す</summary>
    Public ReadOnly Property UncompleteTaskCount() As Integer
        Get
            Dim count As Integer
            SyncLock pLock
                ' The count covers the child tasks the worker added as well as the roots from
                ' Download and Upload. Skipped and error-ignored tasks are also marked Complete,
                ' so they are not counted as unfinished.
                For Each Task As DavCopyTask In pTaskList
                    If Not Task.Complete Then
                        count += 1
                    End If
                Next
            End SyncLock
            Return count
        End Get
    End Property

    '''<summary>完了したタスクの数を返す</summary>
    Public ReadOnly Property FinishedTaskCount() As Integer
        Get
            Dim count As Integer
            ' This is computed in its own lock, so together with UncompleteTaskCount it can differ
            ' from TaskCount if the worker adds tasks between the two calls.
            SyncLock pLock
                For Each Task As DavCopyTask In pTaskList
                    If Task.Complete Then
                        count += 1
                    End If
                Next
            End SyncLock
            Return count
        End Get
    End Property

    '''<summary>アクセスに使用するクライアント</summary>
    Public Property Client() As Valrador.Net.WebDAVClient
        Get
            ' The worker and OnDavCopyCompleted call methods on this client without a null check,
            ' so it has to be set before DavCopyAsync is called.
            Return pClient
        End Get
        Set(ByVal value As Valrador.Net.WebDAVClient)
            pClient = value
        End Set
    End Property

#End Region


    '/********************************************************
    ' * 
    ' * idle関数
    ' * 
    ' ********************************************************/
#Region "idle関数"
    '''<summary>複数のリモートリソースをダウンロードする</summary>
    '''<param name="remoteuris">リモートリソースのURI。</param>
    '''<param name="localdir">ローカルの出力先ディレクトリパス</param>
    Public Sub Download(ByVal remoteuris As Uri(), ByVal localdir As String)
        ' Each URI becomes one root download task. Its local path is localdir, a directory
        ' separator and whatever UriUtil.GetLastname returns for the URI. Roots start without
        ' resource info, so the worker first fetches their properties to learn whether each one is
        ' a file or a collection.
        Dim Task As DavCopyTask
        For Each Uri As Uri In remoteuris
            AddServicePoint(Uri)
        Next

        ' A total of -1 means the size is unknown. The progress args turn any total at or below
        ' zero into 0 percent, and the worker resets the total to 0 and re-sums it on every
        ' scheduling pass.
        SyncLock pLock
            For Each Uri As Uri In remoteuris
                Task = New DavCopyTask(DavCopyTaskType.Download)
                Task.LocalPath = localdir & System.IO.Path.DirectorySeparatorChar & UriUtil.GetLastname(Uri)
                Task.Uri = Uri
                Task.IsRoot = True
                pTaskList.AddLast(Task)
            Next

            'サイズ未定義にする
            pTotalCost = -1
        End SyncLock
    End Sub

    '''<summary>複数のローカルファイルをアップロードする</summary>
    '''<param name="localfiles">アップロードするパス</param>
    '''<param name="remoteuri">アップロード先コレクションのURI</param>
    Public Sub Upload(ByVal localfiles As String(), ByVal remoteuri As Uri)
        ' Only the destination authority is recorded, since all these files go to one server. Each
        ' local path becomes a root upload task with only LocalPath and the destination collection
        ' set. The worker's search step later fills in type, size, times and the target URI.
        AddServicePoint(remoteuri)

        Dim Task As DavCopyTask
        SyncLock pLock
            For Each File As String In localfiles
                Task = New DavCopyTask(DavCopyTaskType.Upload)
                Task.LocalPath = File
                Task.UploadUri = remoteuri
                Task.IsRoot = True
                pTaskList.AddLast(Task)
            Next

            'サイズ未定義にする
            pTotalCost = -1
        End SyncLock
    End Sub

    '''<summary>ServicePointに登録します。</summary>
    '''<param name="target">登録するServicePoint</param>
    Public Sub AddServicePoint(ByVal target As Uri)
        ' Authorities are kept as distinct strings so OnDavCopyCompleted resets each server's
        ' connections once. Adding a host that is already listed changes nothing.
        SyncLock pLock
            If Not pUsedServicePoint.Contains(UriUtil.GetAuthority(target)) Then
                pUsedServicePoint.Add(UriUtil.GetAuthority(target))
            End If
        End SyncLock
    End Sub

    '''<summary>内部でスタックしているタスクリストを全て破棄します。</summary>
    Public Sub Clear()
        ' Drops every queued task, finished or not, and marks the total as unknown. The authority
        ' list and the error and conflict managers are left unchanged.
        SyncLock pLock
            'すべてを破棄する
            pTotalCost = -1
            pTaskList.Clear()
        End SyncLock
    End Sub

#End Region


    '/********************************************************
    ' * 
    ' * Async
    ' * 
    ' ********************************************************/
#Region "Async"

    '''<summary>内部でスタックしているタスクを非同期で処理する</summary>
    Public Sub DavCopyAsync()
        ' The state test and the switch to 1 happen under one lock, so two concurrent calls cannot
        ' both start a worker. A call made while running or cancelling throws
        ' InvalidOperationException.
        SyncLock pLock
            If pWorkerState <> 0 Then
                Throw New InvalidOperationException
            Else
                pWorkerState = 1
            End If
        End SyncLock

        ' CreateOperation captures the calling thread's SynchronizationContext. Progress and
        ' completion callbacks posted through it later run on that thread, for example a UI
        ' thread, rather than on the worker thread.
        Dim ao As AsyncOperation = AsyncOperationManager.CreateOperation(pLock)

        Dim DeleteFromServerAsyncWorkerDelegate As New DavCopyWorkerDelegate(AddressOf DavCopyWorker)
        ' BeginInvoke runs the worker on a thread-pool thread and returns at once. No callback or
        ' EndInvoke is used, so results arrive only through the posted completion event.
        DeleteFromServerAsyncWorkerDelegate.BeginInvoke(ao, Nothing, Nothing)
    End Sub

    '''<summary>現在非同期関数を実行中かを返す</summary>
    Public ReadOnly Property IsBusy() As Boolean
        Get
            ' True both while running (1) and while a cancel is pending (2). It turns False only
            ' when OnDavCopyCompleted resets the state.
            SyncLock pLock
                Return pWorkerState <> 0
            End SyncLock
        End Get
    End Property

    '''<summary>行われている操作を止める</summary>
    Public Sub DavCopyAsyncCancel()
        ' Only a running worker (state 1) moves to cancelling. Calls made while idle or already
        ' cancelling return with no effect. The worker notices the flag at its next scheduling
        ' pass or before the next buffer of a transfer.
        SyncLock pLock
            If pWorkerState <> 1 Then
                Return
            End If
            pWorkerState = 2
        End SyncLock
    End Sub

#End Region


    '/********************************************************
    ' * 
    ' * イベントin
    ' * 
    ' ********************************************************/
#Region "イベントin"

    '''<summary>進捗報告イベントを発生させる</summary>
    Protected Sub OnDavCopyProgressChanged(ByVal e As DavCopy.DavCopyProgressChangedEventArgs)
        ' Raised with a null sender. The worker reaches this only through the AsyncOperation post,
        ' so handlers run on the context that called DavCopyAsync.
        RaiseEvent DavCopyProgressChanged(Nothing, e)
    End Sub

    '''<summary>完了イベントを発生させる</summary>
    Protected Sub OnDavCopyCompleted(ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        ' The state returns to idle before the event is raised, so a handler may call DavCopyAsync
        ' again straight away.
        pWorkerState = 0

        SyncLock pLock
            For Each Authority As String In pUsedServicePoint
                ' Connections to each authority used in the run are reset through the client, and
                ' the list is then emptied so the next run records its hosts afresh.
                Client.ResetConnection(New Uri(Authority))
            Next
            pUsedServicePoint.Clear()
        End SyncLock

        RaiseEvent DavCopyCompleted(Nothing, e)
    End Sub

#End Region

End Class
