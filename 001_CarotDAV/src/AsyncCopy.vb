' Copies files and folder trees between the local disk and a remote file system, in either
' direction, on a background thread, keeping all work as trees of tasks held in one flat list.
' Download, Upload and UploadDescriptors add root tasks under pLock, and DavCopyAsync starts
' Worker. On each pass Worker recounts totals, asks Worker_GetTask for the next task and sends it,
' by direction and state, to a step method that reads properties, settles a name conflict,
' transfers bytes or sets times. Conflicts and errors are raised as events on the worker thread,
' and the action the handler picks decides whether the step retries, renames, skips or cancels.
' pWorkerState and the task list are shared with the caller's thread under pLock, and completion
' is posted back through an AsyncOperation, which raises CopyCompleted.
Imports System.Threading
Imports System.Drawing
Imports System.IO
Imports System.ComponentModel

''' <summary>
''' SetClient must supply a file system before DavCopyAsync is called, because DavCopyAsync throws
''' InvalidOperationException while pFS is Nothing; progress is read by polling GetState rather than
''' through events.
''' </summary>
Public Class AsyncCopy
  Inherits System.ComponentModel.Component

#Region "Designer Code"

  <System.Diagnostics.DebuggerNonUserCode()> _
  Public Sub New(ByVal container As System.ComponentModel.IContainer)
    ' MyClass.New runs this class's parameterless constructor first, so every field is set up
    ' before the component is registered with a container that will dispose it along with its
    ' owner.
    MyClass.New()

    If Not (container Is Nothing) Then
      container.Add(Me)
    End If

  End Sub

  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    ' The designer container is released only on explicit disposal; the base Dispose sits in
    ' Finally so it runs even if releasing the container throws.
    Try
      If disposing Then
        If Not (components Is Nothing) Then
          components.Dispose()
        End If
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  Private components As System.ComponentModel.IContainer

  '
  'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
  'Windows フォーム デザイナーを使用して変更できます。  
  'コード エディターを使って変更しないでください。
  '
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    components = New System.ComponentModel.Container
  End Sub

#End Region

#Region "Event Declaration"
  ''' <summary>
  ''' Raised through OnServerResourceChanged, which swallows any exception a handler throws.
  ''' </summary>
  Public Event RemoteResourceChanged As EventHandler(Of ResourceChangedEventArgs)
  ''' <summary>
  ''' Raised on the thread of the synchronization context captured in DavCopyAsync after Worker ends
  ''' by finishing, cancelling or failing; Error carries any exception that escaped Worker, and
  ''' Cancelled reports pCancelled.
  ''' </summary>
  Public Event CopyCompleted As System.ComponentModel.AsyncCompletedEventHandler
  ''' <summary>
  ''' Raised synchronously on the worker thread, so a UI handler must marshal itself; the action
  ''' left in e.Result decides the step, and an untouched Result means Skip.
  ''' </summary>
  Public Event ConflictionOccurred As EventHandler(Of CopyConflictedEventArgs)
  ''' <summary>
  ''' Raised synchronously on the worker thread from every step's error handler; e.Result.Action
  ''' selects retry, auto retry with a larger count, ignore, or cancel, and any other value makes
  ''' the step leave the task in its current state.
  ''' </summary>
  Public Event ExceptionOccurred As EventHandler(Of ExceptionOccurredEventArgs)
#End Region

  ''' <summary>
  ''' Phase reported through GetState; each step method sets it before doing its work, so it shows
  ''' what the worker is doing right now.
  ''' </summary>
  Public Enum DavCopyStateType
    DownloadProperty
    ConfirmFolder
    SetFolderAttribute
    ConfirmFile
    DownloadFile
    SearchDirectory
    MakingCollection
    UploadFile
    UploadProperty
    Finished
  End Enum

  ''' <summary>
  ''' Container is used only by RootUploadTask, which groups the dropped items under one existing
  ''' remote folder.
  ''' </summary>
  Private Enum TaskContentType
    Unknown
    Folder
    File
    Container
  End Enum

  ''' <summary>
  ''' Task lifecycle: Initialized until its properties are known, then PropertyAcquired, then for
  ''' folders FolderConfirmed once the target folder exists, then Complete. Skipped and ErrorIgnore
  ''' are terminal like Complete, but Worker leaves them out of every total.
  ''' </summary>
  Private Enum TaskStateType
    Initialized
    PropertyAcquired
    FolderConfirmed
    Complete
    Skipped
    ErrorIgnore
  End Enum

  Private Enum TaskType
    Download
    Upload
  End Enum

#Region "Class StateContainer"
  ''' <summary>
  ''' Snapshot filled by GetState; any cost or progress of -1 means the value is not known yet.
  ''' </summary>
  Public Class StateContainer
    Public CurrentState As DavCopyStateType

    Public TotalCost As Long
    Public TotalProgress As Long
    Public TotalSeconds As Double
    Public CurrentCost As Long
    Public CurrentProgress As Long
    Public CurrentSeconds As Double
    Public CurrentDesc As String
    Public TotalFiles As Long
    Public TotalFolders As Long
    Public CurrentFiles As Long
    Public CurrentFolders As Long

  End Class
#End Region

#Region "Class EventArgs"
  ''' <summary>
  ''' Completion arguments that add byte totals and elapsed time to the error and cancelled flags;
  ''' the user state handed to the base class is always Nothing.
  ''' </summary>
  Public Class DavCopyCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private pTotalBytes As Long
    Private pTotalTime As TimeSpan
    Private pTransferBytes As Long

    Public Sub New( _
        ByVal [error] As System.Exception, _
        ByVal cancelled As Boolean, _
        ByVal total As Long, _
        ByVal transfer As Long, _
        ByVal elapsed As TimeSpan)
      MyBase.New([error], cancelled, Nothing)

      pTotalBytes = total
      pTransferBytes = transfer
      pTotalTime = elapsed
    End Sub

#Region " Properties "

    Public ReadOnly Property TotalBytes() As Long
      Get
        Return pTotalBytes
      End Get
    End Property

    Public ReadOnly Property TransferBytes() As Long
      Get
        Return pTransferBytes
      End Get
    End Property

    Public ReadOnly Property TotalTime() As TimeSpan
      Get
        Return pTotalTime
      End Get
    End Property

#End Region

  End Class

  Public Class CopyConflictedEventArgs
    Inherits EventArgs

    Private pSource As SimpleResourceInfo
    Private pDestination As SimpleResourceInfo
    Private pType As ConflictType
    Private pResult As ConflictPromptFormResult
    Private pEnableResume As Boolean
    Private pDestinationAbility As Valrador.Fs.FsAbility
    Private pUserRetryCount As Int32

    ''' <summary>
    ''' The result starts as Skip for this item only, so a handler that leaves Result alone skips
    ''' the conflicting item.
    ''' </summary>
    Public Sub New( _
        ByVal sourceinfo As SimpleResourceInfo, _
        ByVal destinationinfo As SimpleResourceInfo, _
        ByVal kind As ConflictType, ByVal canresume As Boolean, _
        ByVal destability As Valrador.Fs.FsAbility, _
        ByVal retrycount As Int32)

      pSource = sourceinfo
      pDestination = destinationinfo
      pType = kind
      pResult = New ConflictPromptFormResult()
      pResult.ToAll = False
      pResult.Action = ConflictAction.Skip
      pEnableResume = canresume
      pDestinationAbility = destability
      pUserRetryCount = retrycount
    End Sub

    Public ReadOnly Property Source() As SimpleResourceInfo
      Get
        Return pSource
      End Get
    End Property

    Public ReadOnly Property Destination() As SimpleResourceInfo
      Get
        Return pDestination
      End Get
    End Property

    Public ReadOnly Property Type() As ConflictType
      Get
        Return pType
      End Get
    End Property

    Public ReadOnly Property EnableResume() As Boolean
      Get
        Return pEnableResume
      End Get
    End Property

    Public ReadOnly Property DestinationAbility() As Valrador.Fs.FsAbility
      Get
        Return pDestinationAbility
      End Get
    End Property

    Public Property Result() As ConflictPromptFormResult
      Get
        Return pResult
      End Get
      Set(ByVal value As ConflictPromptFormResult)
        pResult = value
      End Set
    End Property

    Public ReadOnly Property UserRetryCount() As Int32
      Get
        Return pUserRetryCount
      End Get
    End Property
  End Class
#End Region

  ''' <summary>
  ''' pLock guards the task list, the worker state and the stop flag; rnd feeds the random back-off
  ''' in WaitIncRetryCount.
  ''' </summary>
  <System.Diagnostics.DebuggerNonUserCode()> _
  Public Sub New()
    MyBase.New()
    InitializeComponent()
    pLock = New Object
    pExpandedTaskList = New List(Of Task)
    pUploadFilenameNormalization = 0
    pDownloadFilenameNormalization = 0
    rnd = New Random()
  End Sub

  Private pLock As Object
  ''' <summary>
  ''' 0 is idle, 1 running and 2 cancel requested; DavCopyAsync and DavCopyAsyncCancel change it
  ''' under pLock, the copy loops read it, and only OnDavCopyCompleted returns it to 0.
  ''' </summary>
  Private pWorkerState As Integer
  ''' <summary>
  ''' When True, Worker ends before starting its next step, so the step already in progress is
  ''' allowed to finish.
  ''' </summary>
  Private pStopAfterFile As Boolean

  ''' <summary>
  ''' Every task of every tree in creation order, roots and descendants alike; Worker_GetTask scans
  ''' it from the front, so this order decides which pending task runs first.
  ''' </summary>
  Private pExpandedTaskList As List(Of Task)

  Private pFS As Valrador.Fs.FsBase
  Private pCache As CacheManager
  Private pUploadFilenameNormalization As Valrador.Fs.UCSNormalization
  Private pDownloadFilenameNormalization As Valrador.Fs.UCSNormalization

#Region "非同期ライン"
  Private pCompleteCallback As New SendOrPostCallback(AddressOf DavCopyCompletedCallback)
  Private Delegate Sub DavCopyWorkerDelegate(ByVal asyncop As AsyncOperation)
  ''' <summary>
  ''' Called through BeginInvoke, so Worker runs on a thread pool thread and DavCopyAsync returns at
  ''' once.
  ''' </summary>
  Private pDavCopyWorkerDelegate As New DavCopyWorkerDelegate(AddressOf Worker)
#End Region

#Region "処理用メンバ変数"

  Private Shared win32timeorigin As DateTime

  Private pCurrentState As DavCopyStateType
  ''' <summary>
  ''' Sum of the sizes of tasks that are not skipped, or -1 once any size is unknown; Download,
  ''' Upload, UploadDescriptors and Clear set it to -1 until Worker recounts.
  ''' </summary>
  Private pTotalCost As Long
  Private pTotalProgress As Long
  Private pTotalTransferSeconds As Double
  ''' <summary>
  ''' Byte count expected for the step in progress, or -1 while it is not known; the transfer
  ''' methods compare pCurrentProgress against it once the streams close.
  ''' </summary>
  Private pCurrentCost As Long
  Private pCurrentProgress As Long
  Private pCurrentSeconds As Double
  Private pCurrentDesc As String
  ' 現在存在するファイルの数
  Private pTotalFiles As Long
  ' 現在存在するフォルダの数
  Private pTotalFolders As Long
  ' 完了したファイルの数
  Private pCurrentFiles As Long
  ' 完了したフォルダの数
  Private pCurrentFolders As Long
  ''' <summary>
  ''' Set by Worker or by any step on cancel, stop or CancelAll; Worker exits on its next pass, and
  ''' the value is reported as Cancelled on completion.
  ''' </summary>
  Private pCancelled As Boolean
  Private pLastException As Exception
  Private pAsyncOp As AsyncOperation
#End Region

  ' 未実行のタスクの数を取得する．
  Public ReadOnly Property UncompleteTaskCount() As Integer
    Get
      SyncLock pLock
        Dim Count As Integer

        For Each t As Task In pExpandedTaskList
          If t.State <> TaskStateType.Complete AndAlso _
              t.State <> TaskStateType.ErrorIgnore AndAlso _
              t.State <> TaskStateType.Skipped Then
            Count += 1
          End If
        Next

        Return Count
      End SyncLock
    End Get
  End Property

#Region "Task"

  ''' <summary>
  ''' Node of a copy tree. The child constructor links the new task into its parent's subtasks and
  ''' into the shared flat list, so creating a task is all it takes to schedule it; the worker holds
  ''' pLock whenever it creates tasks that the caller's thread may be reading.
  ''' </summary>
  Private MustInherit Class Task

    Private pTaskType As TaskType
    Private pContentType As TaskContentType

    Private pParentTask As Task
    Private pSubTasks As New List(Of Task)
    ''' <summary>
    ''' Only a root owns a dictionary; every descendant reaches the root's dictionary through
    ''' UriDic.
    ''' </summary>
    Private pUriDic As Dictionary(Of Uri, Boolean)
    Private pAllTasks As List(Of Task)

    ''' <summary>
    ''' Outside code reads the state through State; in the code shown it is written only by the
    ''' transition methods below.
    ''' </summary>
    Public pState As TaskStateType

    ' ファイルの長さ -1Lは未取得
    Public Size As Long = -1L
    ''' <summary>
    ''' Seconds spent transferring this task; Worker adds it to the total once the task is Complete.
    ''' </summary>
    Public TransferSeconds As Double

    Public ReadOnly Property TaskType() As TaskType
      Get
        Return pTaskType
      End Get
    End Property


    Public ReadOnly Property ContentType() As TaskContentType
      Get
        Return pContentType
      End Get
    End Property

    Public ReadOnly Property ParentTask() As Task
      Get
        Return pParentTask
      End Get
    End Property

    Public ReadOnly Property IsRootTask() As Boolean
      Get
        Return pParentTask Is Nothing
      End Get
    End Property

    ''' <summary>
    ''' Returns a copy, so a caller can loop over it while the worker adds new subtasks to the list.
    ''' </summary>
    Public ReadOnly Property SubTasks() As Task()
      Get
        Return pSubTasks.ToArray()
      End Get
    End Property

    ''' <summary>
    ''' Walks up to the root, so a whole download tree shares one set of seen URIs, and a resource
    ''' that is listed twice never becomes two tasks.
    ''' </summary>
    Public ReadOnly Property UriDic() As Dictionary(Of Uri, Boolean)
      Get
        If IsRootTask = True Then
          Return pUriDic
        End If

        Return ParentTask.UriDic
      End Get
    End Property

    Public ReadOnly Property State() As TaskStateType
      Get
        Return Me.pState
      End Get
    End Property

    ''' <summary>
    ''' Child constructor: parent must not be Nothing. The task joins the parent's subtasks and the
    ''' shared list before OnSubTaskAdd is called on the parent.
    ''' </summary>
    Protected Sub New(ByVal ttype As TaskType, _
        ByVal parent As Task)
      Me.pTaskType = ttype
      Me.pContentType = TaskContentType.Unknown
      Me.pParentTask = parent
      Me.pSubTasks = New List(Of Task)
      Me.pParentTask.pSubTasks.Add(Me)
      Me.pAllTasks = pParentTask.pAllTasks
      Me.pAllTasks.Add(Me)

      Me.pState = TaskStateType.Initialized
      Me.Size = -1L
      Me.TransferSeconds = 0.0#

      Me.pParentTask.OnSubTaskAdd(Me)
    End Sub

    ''' <summary>
    ''' Root constructor: no parent, so this task owns a new URI dictionary and adds itself to the
    ''' list it is given.
    ''' </summary>
    Protected Sub New(ByVal ttype As TaskType, _
        ByVal alltasks As List(Of Task))
      Me.pTaskType = ttype
      Me.pContentType = TaskContentType.Unknown
      Me.pParentTask = Me.ParentTask
      Me.pSubTasks = New List(Of Task)
      Me.pParentTask = Nothing
      Me.pUriDic = New Dictionary(Of Uri, Boolean)
      Me.pAllTasks = alltasks
      Me.pAllTasks.Add(Me)

      Me.pState = TaskStateType.Initialized
      Me.Size = -1L
      Me.TransferSeconds = 0.0#
    End Sub

    ''' <summary>
    ''' Does nothing in Task; a subclass can override it to react when a child is attached.
    ''' </summary>
    Public Overridable Sub OnSubTaskAdd(ByVal t As Task)
    End Sub

    Public Overridable Sub SetContentType(ByVal Type As TaskContentType)
      Me.pContentType = Type
    End Sub

    Public Overridable Sub PropertyAcquired()
      Me.pState = TaskStateType.PropertyAcquired
    End Sub

    Public Overridable Sub FolderConfirmed()
      Me.pState = TaskStateType.FolderConfirmed
    End Sub

    Public Overridable Sub Complete()
      Me.pState = TaskStateType.Complete
    End Sub

    ''' <summary>
    ''' Terminal tasks are left unchanged. Otherwise every subtask is skipped first, depth first,
    ''' and then this task, so skipping a folder takes everything below it out of the totals and out
    ''' of Worker_GetTask's reach.
    ''' </summary>
    Public Overridable Sub SkipTask()
      Select Case Me.State
        Case TaskStateType.Complete, TaskStateType.Skipped, TaskStateType.ErrorIgnore
          Exit Select
        Case TaskStateType.Initialized, TaskStateType.PropertyAcquired, TaskStateType.FolderConfirmed
          For Each t As Task In SubTasks
            t.SkipTask()
          Next

          Me.pState = TaskStateType.Skipped
        Case Else
          Throw New Exception()
      End Select
    End Sub

    ''' <summary>
    ''' Same cascade as SkipTask, but it marks the whole subtree ErrorIgnore so the step that failed
    ''' is never retried.
    ''' </summary>
    Public Overridable Sub ErrorIgnore()
      Select Case Me.State
        Case TaskStateType.Complete, TaskStateType.Skipped, TaskStateType.ErrorIgnore
          Exit Select
        Case TaskStateType.Initialized, TaskStateType.PropertyAcquired, TaskStateType.FolderConfirmed
          For Each t As Task In SubTasks
            t.ErrorIgnore()
          Next

          Me.pState = TaskStateType.ErrorIgnore
        Case Else
          Throw New Exception()
      End Select
    End Sub

    ''' <summary>
    ''' Also True when there are no subtasks; a child that is Skipped or ErrorIgnore makes it False,
    ''' which stops a moved folder from being deleted locally.
    ''' </summary>
    Public ReadOnly Property IsSuccessfullyCompletedAllSubtask() As Boolean
      Get
        For Each t As Task In Me.SubTasks
          If t.State <> TaskStateType.Complete Then
            Return False
          End If
        Next
        Return True
      End Get
    End Property

  End Class

  Private Class DownloadTask
    Inherits Task

    ''' <summary>
    ''' Nothing until the folder is confirmed or the file is about to be written; for a folder it
    ''' then becomes the BaseLocalPath of its children.
    ''' </summary>
    Private pLocalPath As String
    Private pRemoteId As Valrador.Fs.ResourceId
    ''' <summary>
    ''' Used only by a root task; a child takes its base from its parent instead.
    ''' </summary>
    Private pBaseLocalPath As String

    ''' <summary>
    ''' Filled from the server listing and written back to the local file or folder through SetTimes
    ''' once its content is in place.
    ''' </summary>
    Public LastModifiedTime As DateTime
    Public Attribute As IO.FileAttributes
    Public CreationTime As DateTime
    Public LastAccessTime As DateTime
    Public Info As Valrador.Fs.ResourceInfo

    Public Property LocalPath() As String
      Get
        Return pLocalPath
      End Get
      Set(ByVal value As String)
        pLocalPath = value
      End Set
    End Property

    Public Property RemoteId() As Valrador.Fs.ResourceId
      Get
        Return pRemoteId
      End Get
      Set(ByVal value As Valrador.Fs.ResourceId)
        pRemoteId = value
      End Set
    End Property

    ''' <summary>
    ''' A child resolves against its parent's LocalPath, which stays Nothing until the parent is
    ''' FolderConfirmed; Worker_GetTask hands out PropertyAcquired children only beneath
    ''' FolderConfirmed folders, so the path is set by the time a child needs it.
    ''' </summary>
    Public ReadOnly Property BaseLocalPath() As String
      Get
        If Me.IsRootTask = True Then
          Return Me.pBaseLocalPath
        End If

        Return CType(Me.ParentTask, DownloadTask).pLocalPath
      End Get
    End Property

    Friend Sub New(ByVal alltask As List(Of Task), _
        ByVal id As Valrador.Fs.ResourceId, ByVal basepath As String)
      MyBase.New(TaskType.Download, alltask)
      pBaseLocalPath = basepath
      pRemoteId = id
      pLocalPath = Nothing
    End Sub

    Friend Sub New(ByVal id As Valrador.Fs.ResourceId, ByVal parent As Task)
      MyBase.New(TaskType.Download, parent)
      pLocalPath = Nothing
      pRemoteId = id
    End Sub

    ''' <summary>
    ''' Takes the last name of the remote URI and, when namecount is above zero, puts a counter
    ''' before the extension, so report.txt with a count of 2 becomes "report (2).txt". It then
    ''' applies the chosen Unicode normalization and returns only a name, which callers combine with
    ''' BaseLocalPath.
    ''' </summary>
    Public Function CalcLocalPathForDownload(ByVal normalization As Valrador.Fs.UCSNormalization, _
        ByVal namecount As Integer) As String
      Dim filename As String = Valrador.Fs.UriUtil.GetLastName(Me.pRemoteId.Uri)
      If namecount > 0 Then
        filename = String.Concat( _
          System.IO.Path.GetFileNameWithoutExtension(filename), _
          " ", _
          "(", _
          namecount.ToString(Globalization.CultureInfo.InvariantCulture), _
          ")", _
          System.IO.Path.GetExtension(filename))
      End If
      If normalization <> Valrador.Fs.UCSNormalization.None Then
        filename = filename.Normalize(normalization)
      End If
      Return filename
    End Function

    ''' <summary>
    ''' The full remote URI, used as the progress description and as the target named in error
    ''' prompts.
    ''' </summary>
    Public Function GetDownloadFileName() As String
      Return Me.RemoteId.Uri.ToString
    End Function
  End Class

  ''' <summary>
  ''' A local file or folder, or a virtual item taken from shell file descriptors, to be written
  ''' beneath ParentRemoteId.
  ''' </summary>
  Private Class UploadTask
    Inherits Task

    Private pVirtualFileInfo As Valrador.Com.VirtualFileInfo
    Private pIsVirtual As Boolean
    ''' <summary>
    ''' Holds the full local path for a real item, but only one path segment for a virtual item,
    ''' which is why it is compared against segments when the descriptor tree is built.
    ''' </summary>
    Private pLocalPath As String

    Public Attribute As IO.FileAttributes
    Public LastModifiedTime As DateTime
    Public CreationTime As DateTime
    Public LastAccessTime As DateTime
    ''' <summary>
    ''' Nothing until the remote folder exists or the file has been written; the children of a
    ''' folder use it as their ParentRemoteId.
    ''' </summary>
    Public RemoteId As Valrador.Fs.ResourceId

    Public ReadOnly Property LocalPath() As String
      Get
        Return pLocalPath
      End Get
    End Property

    Public ReadOnly Property VirtualFileInfo() As Valrador.Com.VirtualFileInfo
      Get
        Return pVirtualFileInfo
      End Get
    End Property

    Public ReadOnly Property IsVirtualFile() As Boolean
      Get
        Return pIsVirtual
      End Get
    End Property

    Public Sub New(ByVal filepath As String, _
        ByVal parent As Task)
      MyBase.New(TaskType.Upload, parent)
      Me.pLocalPath = filepath
      Me.RemoteId = Nothing
      Me.pIsVirtual = False
    End Sub

    ''' <summary>
    ''' Copies size, attributes and each time only when the matching descriptor flag is set, so
    ''' unflagged fields keep their defaults; a directory gets size 0. The task starts at
    ''' PropertyAcquired because there is nothing local to read.
    ''' </summary>
    Public Sub New(ByVal segment As String, ByVal vfinfo As Valrador.Com.VirtualFileInfo, _
        ByVal parent As Task)
      MyBase.New(TaskType.Upload, parent)

      Me.pLocalPath = segment
      Me.pVirtualFileInfo = vfinfo
      Me.RemoteId = Nothing
      Me.pIsVirtual = True

      Dim IsCollection As Boolean = _
        (vfinfo.FileAttributes And FileAttributes.Directory) <> 0
      If (vfinfo.Flags And Valrador.Com.FDFlags.FD_FILESIZE) <> 0 Then
        Me.Size = CLng(vfinfo.FileSize)
      End If
      If (vfinfo.Flags And Valrador.Com.FDFlags.FD_ATTRIBUTES) <> 0 Then
        Me.Attribute = vfinfo.FileAttributes
      End If
      If (vfinfo.Flags And Valrador.Com.FDFlags.FD_WRITESTIME) <> 0 Then
        Me.LastModifiedTime = vfinfo.LastWriteTime
      End If
      If (vfinfo.Flags And Valrador.Com.FDFlags.FD_CREATETIME) <> 0 Then
        Me.CreationTime = vfinfo.CreationTime
      End If
      If (vfinfo.Flags And Valrador.Com.FDFlags.FD_ACCESSTIME) <> 0 Then
        Me.LastAccessTime = vfinfo.LastAccessTime
      End If
      If IsCollection = True Then
        Me.Size = 0
        Me.SetContentType(TaskContentType.Folder)
      Else
        Me.SetContentType(TaskContentType.File)
      End If

      Me.PropertyAcquired()
    End Sub

    ''' <summary>
    ''' Builds an intermediate folder implied by a descriptor path. It has no descriptor and no
    ''' stream, its size is unknown and its times are MinValue, and it is ready for folder
    ''' confirmation straight away.
    ''' </summary>
    Public Shared Function CreateEmptyFolderTask(ByVal filepath As String, _
        ByVal parent As Task) As UploadTask
      Dim t As New UploadTask(filepath, parent)
      t.pIsVirtual = True
      t.Size = -1L
      t.Attribute = CType(-1, FileAttributes)
      t.LastModifiedTime = DateTime.MinValue
      t.CreationTime = DateTime.MinValue
      t.LastAccessTime = DateTime.MinValue

      t.SetContentType(TaskContentType.Folder)
      t.PropertyAcquired()
      Return t
    End Function

    ''' <summary>
    ''' Virtual streams are released before the task is marked finished; skip and error-ignore do
    ''' the same, so every terminal transition frees them.
    ''' </summary>
    Public Overrides Sub Complete()
      DeleteVirtualFile()

      MyBase.Complete()
    End Sub

    Public Overrides Sub SkipTask()
      DeleteVirtualFile()

      MyBase.SkipTask()
    End Sub

    Public Overrides Sub ErrorIgnore()
      DeleteVirtualFile()

      MyBase.ErrorIgnore()
    End Sub

    ''' <summary>
    ''' Setting each field to Nothing makes repeat calls do nothing, because several transitions can
    ''' reach the same task.
    ''' </summary>
    Private Sub DeleteVirtualFile()
      If pVirtualFileInfo Is Nothing Then
        Exit Sub
      End If

      If pVirtualFileInfo.IStreamCreator Is Nothing = False Then
        pVirtualFileInfo.IStreamCreator.Dispose()
        pVirtualFileInfo.IStreamCreator = Nothing
      End If

      If pVirtualFileInfo.ManageStream Is Nothing = False Then
        pVirtualFileInfo.ManageStream.Dispose()
        pVirtualFileInfo.ManageStream = Nothing
      End If

      pVirtualFileInfo = Nothing
    End Sub

    ''' <summary>
    ''' A top-level item's parent is the root's target folder; a deeper item uses the parent
    ''' UploadTask's RemoteId, which is Nothing until that folder has been confirmed.
    ''' </summary>
    Public ReadOnly Property ParentRemoteId() As Valrador.Fs.ResourceId
      Get
        Dim t As RootUploadTask = TryCast(Me.ParentTask, RootUploadTask)
        If t Is Nothing = False Then
          Return t.RemoteId
        End If
        Return CType(Me.ParentTask, UploadTask).RemoteId
      End Get
    End Property

    ''' <summary>
    ''' Walks up through the parent tasks until it reaches the root, which holds the effect
    ''' requested for the whole drop.
    ''' </summary>
    Public ReadOnly Property DragDropEffect() As DragDropEffects
      Get
        Dim t As RootUploadTask = TryCast(Me.ParentTask, RootUploadTask)
        If t Is Nothing = False Then
          Return t.DragDropEffect
        End If
        Return CType(Me.ParentTask, UploadTask).DragDropEffect
      End Get
    End Property

    ''' <summary>
    ''' With no name it returns the parent folder's URI, otherwise the parent URI combined with the
    ''' name; the result is used only for descriptions and error prompts.
    ''' </summary>
    Public Function GetUploadFileName(Optional ByVal name As String = Nothing) As String
      If String.IsNullOrEmpty(name) OrElse name Is Nothing Then
        Return Me.ParentRemoteId.Uri.ToString
      End If

      Return Valrador.Fs.UriUtil.CombineName(Me.ParentRemoteId.Uri, name).ToString
    End Function

    ''' <summary>
    ''' Uses the same counter and normalization rules as CalcLocalPathForDownload, but starts from
    ''' the file name of LocalPath; it returns a single name, which callers pair with
    ''' ParentRemoteId.
    ''' </summary>
    Public Function CalcRemoteUriForUpload(ByVal normalization As Valrador.Fs.UCSNormalization, _
        ByVal namecount As Integer) As String
      Dim filename As String = IO.Path.GetFileName(Me.LocalPath)
      If namecount > 0 Then
        filename = String.Concat( _
          System.IO.Path.GetFileNameWithoutExtension(filename), _
          " ", _
          "(", _
          namecount.ToString(Globalization.CultureInfo.InvariantCulture), _
          ")", _
          System.IO.Path.GetExtension(filename))
      End If
      If normalization <> Valrador.Fs.UCSNormalization.None Then
        filename = filename.Normalize(normalization)
      End If
      Return filename
    End Function
  End Class

  ''' <summary>
  ''' Root of one Upload or UploadDescriptors call; it already points at an existing remote folder
  ''' and keeps the shell data object so it can report the outcome once the whole tree is finished.
  ''' </summary>
  Private Class RootUploadTask
    Inherits Task

    Private pRemoteId As Valrador.Fs.ResourceId
    Private pDataObject As IDataObject
    Private pFinishEffect As DragDropEffects

    Public ReadOnly Property RemoteId() As Valrador.Fs.ResourceId
      Get
        Return Me.pRemoteId
      End Get
    End Property

    Public ReadOnly Property DragDropEffect() As DragDropEffects
      Get
        Return Me.pFinishEffect
      End Get
    End Property

    ''' <summary>
    ''' Creates one Initialized UploadTask per path and marks itself FolderConfirmed at once, since
    ''' its target already exists; the children then go through Worker_Upload_GetProperty.
    ''' </summary>
    Friend Sub New(ByVal alltask As List(Of Task), _
        ByVal id As Valrador.Fs.ResourceId, _
        ByVal localpaths As String(), ByVal dobj As IDataObject, _
        ByVal finisheffect As DragDropEffects)
      MyBase.New(TaskType.Upload, alltask)
      Me.SetContentType(TaskContentType.Container)
      Me.pRemoteId = id
      Me.pDataObject = dobj
      Me.pFinishEffect = finisheffect
      For i As Integer = 0 To localpaths.Length - 1
        Dim ut As UploadTask = _
        New UploadTask(localpaths(i), Me)
      Next
      Me.Size = 0
      Me.FolderConfirmed()
    End Sub

    ''' <summary>
    ''' Rebuilds the folder tree implied by the descriptors' relative names, so every descriptor
    ''' lands under its own parent folder.
    ''' </summary>
    Friend Sub New(ByVal alltask As List(Of Task), _
        ByVal id As Valrador.Fs.ResourceId, _
        ByVal vfinfos As Valrador.Com.VirtualFileInfo(), ByVal dobj As IDataObject, _
        ByVal finisheffect As DragDropEffects)
      MyBase.New(TaskType.Upload, alltask)
      Me.SetContentType(TaskContentType.Container)
      Me.pRemoteId = id
      Me.pDataObject = dobj
      Me.pFinishEffect = finisheffect

      For i As Integer = 0 To vfinfos.Length - 1
        Dim IsDirectory As Boolean = _
          (vfinfos(i).FileAttributes And FileAttributes.Directory) <> 0

        ' Both separators count and empty parts are dropped, so "a\b/c.txt" gives a, b and c.txt.
        Dim segments As String() = _
          vfinfos(i).FileName.Split(New Char() {CType("\", Char), CType("/", Char)}, _
          StringSplitOptions.RemoveEmptyEntries)
        Dim parent As Task = Me
        Dim tasks As Task() = Me.SubTasks
        ' Every segment but the last is a folder: an existing folder task with that name is
        ' reused, and a missing one is created as an empty virtual folder, so a and b above are
        ' made once and shared by all their descendants.
        For j As Integer = 0 To segments.Length - 2
          Dim f As UploadTask = Nothing
          For k As Integer = 0 To tasks.Length - 1
            If CType(tasks(k), UploadTask).LocalPath = segments(j) AndAlso _
                tasks(k).ContentType = TaskContentType.Folder Then
              f = CType(tasks(k), UploadTask)
              Exit For
            End If
          Next

          If f Is Nothing Then
            f = UploadTask.CreateEmptyFolderTask(segments(j), parent)
          End If
          parent = f
          tasks = f.SubTasks
        Next

        Dim index As Integer = segments.Length - 1

        Dim u As UploadTask = Nothing
        ' A leaf that already exists with the same name and kind is kept, so a repeated descriptor
        ' adds no second task, while a file and a folder of the same name both remain.
        For j As Integer = 0 To tasks.Length - 1
          If CType(tasks(j), UploadTask).LocalPath = segments(index) Then
            If tasks(j).ContentType = TaskContentType.File AndAlso _
                IsDirectory = False Then
              u = CType(tasks(j), UploadTask)
              Exit For
            ElseIf tasks(j).ContentType = TaskContentType.Folder AndAlso _
                IsDirectory = True Then
              u = CType(tasks(j), UploadTask)
              Exit For
            End If
          End If
        Next

        If u Is Nothing = True Then
          u = New UploadTask(segments(index), vfinfos(i), parent)
        End If
      Next
      ' No Initialized children are created here, so the tree is ready for Worker_GetTask's
      ' descent right away.
      Me.FolderConfirmed()
    End Sub

    ''' <summary>
    ''' The base runs first so that every subtask is in its final state before the data object is
    ''' told that the operation ended.
    ''' </summary>
    Public Overrides Sub Complete()
      MyBase.Complete()
      DeleteAndInformDataObject()
    End Sub

    Public Overrides Sub ErrorIgnore()
      MyBase.ErrorIgnore()
      DeleteAndInformDataObject()
    End Sub

    Public Overrides Sub SkipTask()
      MyBase.SkipTask()
      DeleteAndInformDataObject()
    End Sub

    ''' <summary>
    ''' Reports the outcome to the shell data object: performed effect None, logical effect as
    ''' requested, paste succeeded for a move, and then the end of the asynchronous operation. COM
    ''' failures are ignored and the reference is cleared, so this happens at most once.
    ''' </summary>
    Private Sub DeleteAndInformDataObject()
      If pDataObject Is Nothing = True Then
        Exit Sub
      End If

      Try
        Valrador.Com.DataObjectHelper.SetPerformedDragEffect(pDataObject, DragDropEffects.None)
        Valrador.Com.DataObjectHelper.SetLogicalPerformedDragEffect(pDataObject, pFinishEffect)
        If pFinishEffect = DragDropEffects.Move Then
          Valrador.Com.DataObjectHelper.SetPasteSucceeded(pDataObject, DragDropEffects.None)
        End If
        Valrador.Com.DataObjectHelper.EndAsyncOperation(pDataObject, pFinishEffect)
      Catch ex As System.Runtime.InteropServices.COMException
      End Try

      pDataObject = Nothing
    End Sub

  End Class
#End Region

#Region "Public Functions"
  ''' <summary>
  ''' Must be called before DavCopyAsync; the two normalization settings are used by the name
  ''' calculations in every later step.
  ''' </summary>
  Public Sub SetClient(ByVal fs As Valrador.Fs.FsBase, ByVal cm As CacheManager, _
      ByVal downnormalization As Valrador.Fs.UCSNormalization, _
      ByVal uploadnormalization As Valrador.Fs.UCSNormalization)

    Me.pFS = fs
    Me.pCache = cm
    Me.pDownloadFilenameNormalization = downnormalization
    Me.pUploadFilenameNormalization = uploadnormalization
  End Sub

  ''' <summary>
  ''' Adds one root DownloadTask per id, each targeting localdir. They start Initialized, and the
  ''' total cost becomes unknown until Worker recounts. It may be called while the worker is running
  ''' because the list is shared under pLock.
  ''' </summary>
  Public Sub Download(ByVal remoteids As Valrador.Fs.ResourceId(), ByVal localdir As String)
    SyncLock Me.pLock
      For Each id As Valrador.Fs.ResourceId In remoteids
        Dim t As New DownloadTask(Me.pExpandedTaskList, id, localdir)
      Next

      Me.pTotalCost = -1L
    End SyncLock
  End Sub

  ''' <summary>
  ''' Adds a single root whose children are the given local paths; the data object and the finish
  ''' effect are used once the whole tree is done.
  ''' </summary>
  Public Sub Upload(ByVal localfiles() As String, ByVal remoteid As Valrador.Fs.ResourceId, _
      ByVal dobj As IDataObject, ByVal finisheffect As DragDropEffects)
    SyncLock Me.pLock
      Dim t As Task = _
      New RootUploadTask(pExpandedTaskList, remoteid, localfiles, dobj, finisheffect)

      Me.pTotalCost = -1L
    End SyncLock
  End Sub

  Public Sub UploadDescriptors(ByVal vfinfos As Valrador.Com.VirtualFileInfo(), _
    ByVal remoteid As Valrador.Fs.ResourceId, ByVal dobj As IDataObject, ByVal finisheffect As DragDropEffects)
    SyncLock Me.pLock
      Dim t As Task = _
      New RootUploadTask(pExpandedTaskList, remoteid, vfinfos, dobj, finisheffect)

      Me.pTotalCost = -1L
    End SyncLock
  End Sub

  ''' <summary>
  ''' Empties the task list and marks the total cost unknown; roots removed this way never reach a
  ''' terminal state, so they never notify their data objects.
  ''' </summary>
  Public Sub Clear()
    SyncLock pLock
      Me.pTotalCost = -1L
      pExpandedTaskList.Clear()
    End SyncLock
  End Sub

  ''' <summary>
  ''' Claims the worker under pLock first so that two calls cannot both start; if no file system has
  ''' been set, the claim is undone before throwing. The AsyncOperation captures the caller's
  ''' synchronization context, so completion comes back to that thread.
  ''' </summary>
  Public Sub DavCopyAsync()
    SyncLock pLock
      If Me.pWorkerState <> 0 Then
        Throw New InvalidOperationException()
      End If
      Me.pWorkerState = 1
      Me.pCancelled = False
    End SyncLock

    If pFS Is Nothing Then
      SyncLock pLock
        Me.pWorkerState = 0
      End SyncLock
      Throw New InvalidOperationException
    End If

    Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(Me.pLock)
    Me.pDavCopyWorkerDelegate.BeginInvoke(asyncOp, Nothing, Nothing)
  End Sub

  Public ReadOnly Property IsBusy() As Boolean
    Get
      SyncLock Me.pLock
        Return Not (Me.pWorkerState = 0)
      End SyncLock
    End Get
  End Property

  Public Property StopAfterFile() As Boolean
    Get
      SyncLock Me.pLock
        Return Me.pStopAfterFile
      End SyncLock
    End Get
    Set(ByVal value As Boolean)
      SyncLock Me.pLock
        Me.pStopAfterFile = value
      End SyncLock
    End Set
  End Property

  ''' <summary>
  ''' Only a running worker moves to state 2. The copy loops check the state before each buffer and
  ''' Worker checks it before each step; the state returns to 0 only in OnDavCopyCompleted.
  ''' </summary>
  Public Sub DavCopyAsyncCancel()
    SyncLock Me.pLock
      If Me.pWorkerState <> 1 Then
        Exit Sub
      End If
      Me.pWorkerState = 2
    End SyncLock
  End Sub
#End Region

#Region "InvokeEvent"
  Protected Sub OnServerResourceChanged(ByVal e As ResourceChangedEventArgs)
    Try
      RaiseEvent RemoteResourceChanged(Nothing, e)
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' The state is reset first, so IsBusy turns False even if the connection reset or a handler
  ''' throws; such an exception is shown in a message box instead of propagating on the posting
  ''' thread.
  ''' </summary>
  Protected Sub OnDavCopyCompleted(ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    Try
      Me.pWorkerState = 0
      Me.pFS.ResetConnection()
      RaiseEvent CopyCompleted(Nothing, e)
    Catch ex As Exception
      MessageBox.Show("Error" + vbCrLf + ex.ToString(), "Error", _
        MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
    End Try
  End Sub
#End Region

  ''' <summary>
  ''' Reads the fields without pLock, so the values may come from slightly different moments. Totals
  ''' include the item in flight only when both sides are known: a total of 1000 and a current of
  ''' 250 give 1250, and a -1 on either side leaves the stored total.
  ''' </summary>
  Public Function GetState() As StateContainer
    Dim c As New StateContainer()
    c.CurrentState = Me.pCurrentState
    c.TotalCost = Me.pTotalCost
    c.TotalProgress = Me.pTotalProgress
    c.TotalSeconds = Me.pTotalTransferSeconds

    c.CurrentCost = Me.pCurrentCost
    c.CurrentProgress = Me.pCurrentProgress
    c.CurrentSeconds = Me.pCurrentSeconds
    c.CurrentDesc = Me.pCurrentDesc
    c.TotalFiles = Me.pTotalFiles
    c.TotalFolders = Me.pTotalFolders
    c.CurrentFiles = Me.pCurrentFiles
    c.CurrentFolders = Me.pCurrentFolders

    If c.CurrentProgress >= 0L AndAlso c.TotalProgress >= 0L Then
      c.TotalProgress += c.CurrentProgress
    End If
    If c.TotalSeconds >= 0.0# AndAlso c.CurrentSeconds >= 0.0# Then
      c.TotalSeconds += c.CurrentSeconds
    End If

    Return c
  End Function

  Private rnd As Random

  ''' <summary>
  ''' Random back-off used for HTTP 429 responses: the exponent is clamped to between 0 and 8, while
  ''' the returned count keeps growing.
  ''' </summary>
  Private Function WaitIncRetryCount(ByVal retrycount As Int32) As Int32
    Dim c As Int32 = retrycount
    If c > 8 Then
      c = 8
    End If
    If c < 0 Then
      c = 0
    End If
    ' Sleeps between 0 and 2^c seconds, so a count of 3 waits up to 8000 ms, and the clamp caps
    ' the wait at 256000 ms.
    Dim interval As Int32 = CType(rnd.NextDouble() * Math.Pow(2, c) * 1000, Int32)
    Thread.Sleep(interval)

    Return retrycount + 1
  End Function

  ''' <summary>
  ''' Each pass performs one step of one task, so cancel and stop are noticed between steps; the
  ''' loop ends when nothing is runnable, when a stop or cancel is seen, or when an exception
  ''' escapes a step.
  ''' </summary>
  Private Sub Worker(ByVal asyncop As AsyncOperation)
    Me.pLastException = Nothing
    Me.pAsyncOp = asyncop

    Dim t As Task = Nothing

    Try
      While True
        If Me.pWorkerState = 2 Then
          Me.pCancelled = True
        End If

        ' Read without pLock; once set, even an unfinished copy ends after the current step and is
        ' reported as cancelled.
        If Me.pStopAfterFile = True Then
          Me.pCancelled = True
        End If

        If Me.pCancelled = True Then
          Exit While
        End If

        ' Totals are rebuilt from scratch on every pass, so tasks added by listing or skipped
        ' since the last pass are counted; one unknown size makes cost -1 for the rest of the
        ' pass, so sizes 100, -1 and 50 give -1.
        Dim totalcost As Long = 0L
        Dim totalprogress As Long = 0L
        Dim totaltransfer As Double = 0.0#
        Dim totalfiles As Long = 0
        Dim totalfolders As Long = 0
        Dim currentfiles As Long = 0
        Dim currentfolders As Long = 0

        SyncLock pLock
          For Each t In pExpandedTaskList
            If t.State = TaskStateType.ErrorIgnore OrElse t.State = TaskStateType.Skipped Then
              Continue For
            End If

            If t.Size < 0L OrElse totalcost < 0L Then
              totalcost = -1L
            Else
              totalcost += t.Size
            End If

            Select Case t.ContentType
              Case TaskContentType.File
                totalfiles += 1L
              Case TaskContentType.Folder
                totalfolders += 1L
            End Select

            ' Only completed tasks add to progress, file and folder counts and transfer seconds;
            ' an unknown size among them makes progress -1 in the same way.
            If t.State = TaskStateType.Complete Then
              If t.Size < 0L OrElse totalprogress < 0L Then
                totalprogress = -1L
              Else
                totalprogress += t.Size
              End If

              Select Case t.ContentType
                Case TaskContentType.File
                  currentfiles += 1L
                Case TaskContentType.Folder
                  currentfolders += 1L
              End Select

              totaltransfer += t.TransferSeconds
            End If
          Next

          Me.pTotalCost = totalcost
          Me.pTotalProgress = totalprogress
          Me.pTotalTransferSeconds = totaltransfer
          Me.pTotalFiles = totalfiles
          Me.pTotalFolders = totalfolders
          Me.pCurrentFiles = currentfiles
          Me.pCurrentFolders = currentfolders
        End SyncLock

        t = Worker_GetTask()

        If t Is Nothing Then
          Exit While
        End If

        ' A download goes Initialized to GetProperty, then PropertyAcquired to a file download or
        ' folder confirmation, then FolderConfirmed to setting folder times. An upload follows the
        ' same shape, with its container completing at FolderConfirmed.
        Select Case t.TaskType
          Case TaskType.Download
            Dim dt As DownloadTask = CType(t, DownloadTask)
            Select Case t.State
              Case TaskStateType.Initialized
                Worker_Download_GetProperty(dt)
              Case TaskStateType.PropertyAcquired
                Select Case t.ContentType
                  Case TaskContentType.File
                    Worker_Download_DownloadFile(dt)
                  Case TaskContentType.Folder
                    Worker_Download_ConfirmFolder(dt)
                  Case Else
                    Throw New Exception()
                End Select
              Case TaskStateType.FolderConfirmed
                Worker_Download_SetFolderProperty(dt)
              Case Else
                Throw New Exception()
            End Select
          Case TaskType.Upload

            Select Case t.State
              Case TaskStateType.Initialized
                Worker_Upload_GetProperty(t)
              Case TaskStateType.PropertyAcquired
                Select Case t.ContentType
                  Case TaskContentType.File
                    Worker_Upload_UploadFile(t)
                  Case TaskContentType.Folder
                    Worker_Upload_ConfirmFolder(t)
                  Case Else
                    Throw New Exception()
                End Select
              Case TaskStateType.FolderConfirmed
                Select Case t.ContentType
                  Case TaskContentType.Container
                    ' Worker_GetTask returns the container only when nothing below it is pending,
                    ' so completing it here also informs the data object that the drop is
                    ' finished.
                    t.Complete()
                  Case TaskContentType.Folder
                    Worker_Upload_SetFolderProperty(t)
                  Case TaskContentType.File
                    Throw New Exception()
                  Case Else
                    Throw New Exception()
                End Select
              Case Else
                Throw New Exception()
            End Select
          Case Else
            Throw New Exception()
        End Select
      End While
    Catch ex As Exception
      ' Any exception that escapes a step, including the unexpected-state throws, ends the whole
      ' run and is reported as the completion error.
      Me.pLastException = ex
    End Try

    ' Posts to the context captured in DavCopyAsync, where OnDavCopyCompleted resets the worker
    ' state and raises CopyCompleted.
    Me.pAsyncOp.PostOperationCompleted(Me.pCompleteCallback, _
      New System.ComponentModel.AsyncCompletedEventArgs(Me.pLastException, Me.pCancelled, Nothing))
  End Sub

#Region "Worker_Task"
  Private Function Worker_GetTask() As Task
    SyncLock Me.pLock
      ' Any Initialized task anywhere comes first, so folder listings and local directory scans
      ' finish before transfers start and totals become known early.
      For Each t As Task In Me.pExpandedTaskList
        If t.State = TaskStateType.Initialized Then
          Return t
        End If
      Next

      For Each rootTask As Task In Me.pExpandedTaskList
        If rootTask.IsRootTask = False Then
          Continue For
        End If

        ' A root file download, or a root folder that has not been confirmed, is handled directly.
        If rootTask.State = TaskStateType.PropertyAcquired Then
          Return rootTask
        End If

        If rootTask.State = TaskStateType.FolderConfirmed Then
          ' Descends one FolderConfirmed level at a time; at each level a file ready to transfer
          ' wins, otherwise the walk enters the first confirmed subfolder.
          While True
            For Each t As Task In rootTask.SubTasks
              Select Case t.ContentType
                Case TaskContentType.Folder, TaskContentType.Container
                Case TaskContentType.File
                  If t.State = TaskStateType.PropertyAcquired Then
                    Return t
                  End If
                Case Else
                  Throw New Exception()
              End Select
            Next

            For Each t As Task In rootTask.SubTasks
              If t.State = TaskStateType.FolderConfirmed Then
                rootTask = t
                Continue While
              End If
            Next

            Exit While
          End While

          ' At the deepest confirmed level, whatever is still PropertyAcquired is a folder waiting
          ' for confirmation.
          For Each t As Task In rootTask.SubTasks
            If t.State = TaskStateType.PropertyAcquired Then
              Return t
            End If
          Next

          ' Nothing is left below this folder, so it is returned for its final step; its times are
          ' therefore set after all its contents are written, and a Move deletes the local folder
          ' only after its children.
          Return rootTask
        End If
      Next
    End SyncLock

    ' No runnable task remains in any tree, which makes Worker finish.
    Return Nothing
  End Function
#End Region

#Region "Worker_Download"
  Private Sub Worker_Download_GetProperty(ByVal dtask As DownloadTask)
    Dim infos As Valrador.Fs.ResourceInfo()
    Dim userretrycount As Integer = 1
    Me.pCurrentState = DavCopyStateType.DownloadProperty
    Me.pCurrentCost = -1L
    Me.pCurrentProgress = 0L
    Me.pCurrentDesc = dtask.GetDownloadFileName()
    While True
      Try
        If dtask.IsRootTask Then
          ' A root fetches its own info together with its entries, and infos(0) is taken below as
          ' the resource itself.
          infos = pCache.GetInfoAndEntries(Me.pFS, dtask.RemoteId, False)
          Exit While
        Else
          ' A child folder only needs its entries, because its own information came from its
          ' parent's listing.
          infos = Me.pCache.GetEntries(Me.pFS, dtask.RemoteId, False)
          Exit While
        End If
      Catch ex As Exception
        Me.pFS.ResetConnection()
        Dim e As New ExceptionOccurredEventArgs("Error occurred during downloading property.", _
          dtask.GetDownloadFileName(), ErrorPromptType.IgnoreAllIgnoreRetryCancel, ex, userretrycount)
        RaiseEvent ExceptionOccurred(Me, e)
        Select Case e.Result.Action
          Case ErrorAction.AutoRetry
            userretrycount += 1
            Continue While
          Case ErrorAction.Retry
            Continue While
          Case ErrorAction.Cancel
            Me.pCancelled = True
            Exit Sub
          Case ErrorAction.Ignore
            dtask.ErrorIgnore()
            Exit Sub
          ' Any other action leaves the task Initialized, so Worker selects it again on its next
          ' pass.
          Case Else
            Exit Sub
        End Select
      End Try
    End While

    ' The root's id is replaced by the one the server returned, and its URI is recorded so the
    ' listing does not add the root again as its own child.
    If dtask.IsRootTask Then
      dtask.RemoteId = infos(0).Id
      dtask.UriDic.Add(infos(0).Id.Uri, True)
      dtask.Info = infos(0)
      dtask.Attribute = infos(0).Attribute
      dtask.LastModifiedTime = infos(0).LastModifiedTime
      dtask.CreationTime = infos(0).CreationTime
      dtask.LastAccessTime = infos(0).LastAccessTime
      If infos(0).IsCollection = True Then
        dtask.SetContentType(TaskContentType.Folder)
        dtask.Size = 0L
      Else
        dtask.SetContentType(TaskContentType.File)
        dtask.Size = infos(0).Size
      End If
    End If

    dtask.PropertyAcquired()

    Dim i As Integer
    For i = 0 To infos.Length - 1
      ' Each entry is checked against the whole tree's seen URIs, so the folder itself or a
      ' resource reached twice is never added again.
      If dtask.UriDic.ContainsKey(infos(i).Id.Uri) = True Then
        Continue For
      End If

      dtask.UriDic.Add(infos(i).Id.Uri, True)

      ' Held while each child is built, because the caller's thread may be reading the shared list
      ' at the same time.
      SyncLock Me.pLock
        Dim t As New DownloadTask(infos(i).Id, dtask)
        t.Info = infos(i)
        t.Attribute = infos(i).Attribute
        t.LastModifiedTime = infos(i).LastModifiedTime
        t.CreationTime = infos(i).CreationTime
        t.LastAccessTime = infos(i).LastAccessTime

        ' Folders stay Initialized so their own entries are listed on a later pass, while files
        ' are marked ready to download at once.
        If infos(i).IsCollection = True Then
          t.SetContentType(TaskContentType.Folder)
          t.Size = 0L
        Else
          t.SetContentType(TaskContentType.File)
          t.Size = infos(i).Size

          t.PropertyAcquired()
        End If
      End SyncLock
    Next
  End Sub
  Private Sub Worker_Download_ConfirmFolder(ByVal dtask As DownloadTask)
    Dim namecount As Integer = 0
    Dim userretrycount As Integer = 1
    While True
      Dim localpath As String = _
        dtask.CalcLocalPathForDownload(Me.pDownloadFilenameNormalization, namecount)
      localpath = IO.Path.Combine(dtask.BaseLocalPath, localpath)
      Me.pCurrentState = DavCopyStateType.ConfirmFolder
      Me.pCurrentCost = -1L
      Me.pCurrentProgress = 0L
      Me.pCurrentDesc = dtask.GetDownloadFileName
      Try
        Dim local As SimpleResourceInfo = _
          SimpleResourceInfo.CreateLocal(localpath)
        Dim [ctype] As ConflictType
        If local Is Nothing = True Then
          [ctype] = ConflictType.NoConfliction
        Else
          ' On a renamed attempt an existing name just moves to the next counter without asking:
          ' if Photos exists and the user picks ChangeName, Photos (1) is tried, and if that
          ' exists too, Photos (2).
          If namecount > 0 Then
            namecount += 1
            Continue While
          Else
            If local.IsCollection = True Then
              [ctype] = ConflictType.FolderToFolder
            Else
              [ctype] = ConflictType.FolderToFile
            End If
          End If
        End If

        Dim cresult As ConflictAction
        If [ctype] = ConflictType.NoConfliction Then
          cresult = ConflictAction.NoConfliction
        Else
          Dim server As New SimpleResourceInfo( _
            dtask.GetDownloadFileName, dtask.Size, dtask.LastModifiedTime, True)
          Dim e As New CopyConflictedEventArgs(server, local, _
            [ctype], (Me.pFS.Ability And Valrador.Fs.FsAbility.PartialRead) > 0, _
            Valrador.Fs.FsAbility.All, userretrycount)
          RaiseEvent ConflictionOccurred(Me, e)
          cresult = e.Result.Action
        End If

        Select Case cresult
          Case ConflictAction.CancelAll
            Me.pCancelled = True
            Exit Sub
          Case ConflictAction.AutoRetry
            userretrycount += 1
            Continue While
          Case ConflictAction.Retry
            Continue While
          Case ConflictAction.Skip
            dtask.SkipTask()
            Exit Sub
          ' The conflicting file, or the whole conflicting folder tree, is removed and then an
          ' empty folder is created in its place.
          Case ConflictAction.DeleteTarget
            If [ctype] = ConflictType.FolderToFile Then
              IO.File.Delete(localpath)
            Else
              IO.Directory.Delete(localpath, True)
            End If
            IO.Directory.CreateDirectory(localpath)
          Case ConflictAction.ChangeName
            namecount += 1
            Continue While
          ' The existing folder is kept as it is, and the downloaded children are merged into it.
          Case ConflictAction.Integrate
          Case ConflictAction.NoConfliction
            IO.Directory.CreateDirectory(localpath)
          Case Else
            Throw New InvalidOperationException()
        End Select

        ' From here on the children resolve their paths against this folder.
        dtask.LocalPath = localpath
        dtask.FolderConfirmed()
        Exit While
      Catch ex As Exception
        Dim e As New ExceptionOccurredEventArgs("Error occurred during confirming folder property.", localpath, _
          ErrorPromptType.IgnoreAllIgnoreRetryCancel, ex, userretrycount)
        RaiseEvent ExceptionOccurred(Me, e)
        Select Case e.Result.Action
          Case ErrorAction.AutoRetry
            ' A retry starts again from the original name, so the conflict is detected and offered
            ' to the handler once more.
            namecount = 0
            userretrycount += 1
            Continue While
          Case ErrorAction.Retry
            namecount = 0
            Continue While
          Case ErrorAction.Cancel
            Me.pCancelled = True
            Exit Sub
          Case ErrorAction.Ignore
            dtask.ErrorIgnore()
            Exit Sub
          Case Else
            Exit Sub
        End Select

      End Try
    End While
  End Sub

  Private Sub Worker_Download_DownloadFile(ByVal dtask As DownloadTask)
    Dim namecount As Integer = 0
    Dim userretrycount As Integer = 1
    While True
      Dim localpath As String = _
        dtask.CalcLocalPathForDownload(Me.pDownloadFilenameNormalization, namecount)
      localpath = IO.Path.Combine(dtask.BaseLocalPath, localpath)
      ' Info: Downloadは既に通信しているので再取得の必要はない

      Me.pCurrentState = DavCopyStateType.ConfirmFile
      Me.pCurrentCost = -1L
      Me.pCurrentProgress = 0L
      Me.pCurrentDesc = dtask.GetDownloadFileName
      Try
        Dim [resume] As Long = 0L
        Dim iflocal As SimpleResourceInfo = _
          SimpleResourceInfo.CreateLocal(localpath)
        Dim [ctype] As ConflictType
        If iflocal Is Nothing = True Then
          [ctype] = ConflictType.NoConfliction
        Else
          If namecount > 0 Then
            namecount += 1
            Continue While
          Else
            If iflocal.IsCollection = True Then
              [ctype] = ConflictType.FileToFolder
            Else
              [ctype] = ConflictType.FileToFile
            End If
          End If
        End If

        Dim cresult As ConflictAction
        If [ctype] = ConflictType.NoConfliction Then
          cresult = ConflictAction.NoConfliction
        Else
          Dim ifserver As New SimpleResourceInfo( _
            dtask.GetDownloadFileName, dtask.Size, dtask.LastModifiedTime, False)
          Dim e As New CopyConflictedEventArgs(ifserver, iflocal, _
            [ctype], (Me.pFS.Ability And Valrador.Fs.FsAbility.PartialRead) > 0, _
            Valrador.Fs.FsAbility.All, userretrycount)
          RaiseEvent ConflictionOccurred(Me, e)
          cresult = e.Result.Action
        End If
        Select Case cresult
          Case ConflictAction.CancelAll
            Me.pCancelled = True
            Exit Sub
          Case ConflictAction.AutoRetry
            userretrycount += 1
            Continue While
          Case ConflictAction.Retry
            Continue While
          Case ConflictAction.Skip
            dtask.SkipTask()
            Exit While
          Case ConflictAction.DeleteTarget
            If [ctype] = ConflictType.FileToFile Then
              IO.File.Delete(localpath)
            Else
              IO.Directory.Delete(localpath, True)
            End If
          Case ConflictAction.ChangeName
            namecount += 1
            Continue While
          Case ConflictAction.Overwrite
          ' The download is skipped when the local copy's last write time is the same as or later
          ' than the server's modification time.
          Case ConflictAction.OverwriteNewer
            Dim localtime As DateTime = IO.File.GetLastWriteTime(localpath)
            If localtime >= dtask.Info.LastModifiedTime Then
              dtask.SkipTask()
              Exit While
            End If
          ' The local size becomes the resume offset: local 40000 bytes against a server size of
          ' 100000 resumes at 40000 with a cost of 60000, while a local copy that is at least as
          ' large is treated as already downloaded and skipped.
          Case ConflictAction.Resume
            If iflocal.Size < 0L OrElse dtask.Size < 0L Then
              Throw New InvalidOperationException("Cannot Resume.")
            End If

            If iflocal.Size >= dtask.Size Then
              '既に同じの落としてある模様
              dtask.SkipTask()
              Exit While
            End If

            [resume] = iflocal.Size
          Case ConflictAction.NoConfliction
          Case Else
            Throw New InvalidOperationException()
        End Select

        dtask.LocalPath = localpath


        ' Reused for every read of this attempt.
        Dim bytes(65536 - 1) As Byte '64kB buffer
        Dim starttime As DateTime = DateTime.Now


        Me.pCurrentCost = dtask.Size
        Me.pCurrentProgress = 0L
        Me.pCurrentState = DavCopyStateType.DownloadFile

        ' File.OpenWrite does not truncate an existing file. Resume keeps the bytes already on disk
        ' and writes after the seek; any other start empties the file first.
        Using targetstream As IO.Stream = IO.File.OpenWrite(dtask.LocalPath)
          If [resume] = 0L Then
            targetstream.SetLength(0L)
          End If
          Dim sourcestream As IO.Stream = pCache.OpenRead(Me.pFS, dtask.RemoteId, [resume], -1L)
          Dim readsize As Integer = -1

          Try
            If [resume] > 0 Then
              targetstream.Seek([resume], SeekOrigin.Begin)

              If dtask.Size >= 0L Then
                ' Cost becomes the remaining byte count, so the length check compares only the
                ' bytes received in this session.
                Me.pCurrentCost = dtask.Size - [resume]
              End If
            End If

            While True
              SyncLock Me.pLock
                ' Cancel is checked before each buffer; Exit Sub still closes the source in
                ' Finally and the target through Using, leaving a partial file on disk.
                If Me.pWorkerState = 2 Then
                  Me.pCancelled = True
                  readsize = -1
                  Exit Sub
                End If
              End SyncLock

              readsize = sourcestream.Read(bytes, 0, bytes.Length)
              If readsize = 0 Then
                Exit While
              End If

              targetstream.Write(bytes, 0, readsize)

              Me.pCurrentProgress += readsize

              Me.pCurrentSeconds = DateTime.Now.Subtract(starttime).TotalSeconds
            End While
          Finally
            ' Errors from closing are swallowed unless the read loop ended normally with readsize
            ' 0, so after a cancel or a failed read the original exit or exception wins.
            Try
              sourcestream.Close()
            Catch ex As Exception When readsize <> 0
            End Try
          End Try

        End Using

        ' Times are set before the length check, so a short file that fails the check still
        ' carries the server's times.
        SetTimes(dtask.LocalPath, dtask.LastModifiedTime, dtask.CreationTime, dtask.LastAccessTime)
        ' A mismatch such as a cost of 100000 against 99000 bytes received throws, which leads to
        ' the error prompt; on retry the partial file is found again and raises a new conflict.
        If Me.pCurrentCost >= 0L Then
          If Me.pCurrentProgress < Me.pCurrentCost Then
            Throw New ApplicationException("Cannot receive whole contents. Resource may be changed.")
          ElseIf Me.pCurrentProgress > Me.pCurrentCost Then
            Throw New ApplicationException("Received stream is too long. Resource may be changed.")
          End If
        End If

        dtask.Complete()
        Exit While
      Catch ex As Exception

        Me.pFS.ResetConnection()

        ' The streams are closed on cancel, which can make the read throw; that exception is not
        ' reported to the handler.
        If Me.pCancelled = True Then
          '例外を吐いたのは，Cancel時にストリームをクローズするため
          Exit Sub
        End If

        Dim e As New ExceptionOccurredEventArgs("Error occurred during downloading file.", _
              dtask.RemoteId.Uri.ToString, ErrorPromptType.IgnoreAllIgnoreRetryCancel, ex, userretrycount)
        RaiseEvent ExceptionOccurred(Me, e)
        Select Case e.Result.Action
          Case ErrorAction.AutoRetry
            userretrycount += 1
            Continue While
          Case ErrorAction.Retry
            Continue While
          Case ErrorAction.Cancel
            Me.pCancelled = True
            Exit Sub
          Case ErrorAction.Ignore
            dtask.ErrorIgnore()
            Exit Sub
          Case Else
            ' The task stays PropertyAcquired, so after the accounting below Worker selects it
            ' again.
            Exit While
        End Select
      End Try
    End While

    ' Seconds for this file are recorded on the task and in the running total, then cleared for
    ' the next step.
    dtask.TransferSeconds = Me.pCurrentSeconds
    Me.pTotalTransferSeconds += Me.pCurrentSeconds
    Me.pCurrentSeconds = 0.0#

    If dtask.State = TaskStateType.Skipped Then
      Me.pCurrentProgress = 0L
      Me.pCurrentCost = 0L
    Else
      ' Bytes are folded into the total only while it is known, and a skipped file contributes
      ' nothing.
      If Me.pTotalProgress >= 0L Then
        Me.pTotalProgress += Me.pCurrentProgress
        Me.pCurrentProgress = 0L
      End If
    End If
  End Sub

  ''' <summary>
  ''' Runs only after everything below the folder is done, so creating its children cannot change
  ''' the times set here.
  ''' </summary>
  Private Sub Worker_Download_SetFolderProperty(ByVal dtask As DownloadTask)
    Dim userretrycount As Integer = 1
    Me.pCurrentState = DavCopyStateType.SetFolderAttribute
    Me.pCurrentCost = -1L
    Me.pCurrentProgress = 0L
    Me.pCurrentDesc = dtask.GetDownloadFileName()
    While True
      Try
        SetTimes(dtask.LocalPath, dtask.LastModifiedTime, dtask.CreationTime, dtask.LastAccessTime)
        dtask.Complete()
        Exit While
      Catch ex As Exception
        Dim e As New ExceptionOccurredEventArgs("Error occurred during updating folder property.", dtask.LocalPath, _
          ErrorPromptType.IgnoreAllIgnoreRetryCancel, ex, userretrycount)
        RaiseEvent ExceptionOccurred(Me, e)
        Select Case e.Result.Action
          Case ErrorAction.AutoRetry
            userretrycount += 1
            Continue While
          Case ErrorAction.Retry
            Continue While
          Case ErrorAction.Cancel
            Me.pCancelled = True
            Exit Sub
          Case ErrorAction.Ignore
            dtask.ErrorIgnore()
            Exit Sub
          Case Else
            Exit Sub
        End Select
      End Try
    End While
  End Sub
#End Region

#Region "Worker_Upload"
  Private Sub Worker_Upload_GetProperty(ByVal task1 As Task)
    Dim userretrycount As Integer = 1
    Dim utask As UploadTask = CType(task1, UploadTask)
    While True

      Me.pCurrentCost = -1L
      Me.pCurrentProgress = 0L
      Me.pCurrentState = DavCopyStateType.SearchDirectory
      Me.pCurrentDesc = utask.LocalPath
      Try
        ' Virtual items are created already PropertyAcquired; one reaching here has nothing to
        ' read locally, so it goes to the error prompt.
        If utask.IsVirtualFile Then
          Throw New Exception()
        End If

        If File.Exists(utask.LocalPath) Then
          Dim f As New FileInfo(utask.LocalPath)
          utask.SetContentType(TaskContentType.File)
          utask.Size = f.Length
          utask.Attribute = f.Attributes
          utask.LastModifiedTime = f.LastWriteTime
          utask.CreationTime = f.CreationTime
          utask.LastAccessTime = f.LastAccessTime
          utask.PropertyAcquired()
          Exit While
        ElseIf Directory.Exists(utask.LocalPath) Then
          Dim d As New DirectoryInfo(utask.LocalPath)

          utask.SetContentType(TaskContentType.Folder)
          utask.Size = 0L
          utask.Attribute = d.Attributes
          utask.LastModifiedTime = d.LastWriteTime
          utask.CreationTime = d.CreationTime
          utask.LastAccessTime = d.LastAccessTime
          utask.PropertyAcquired()
          ' Each entry becomes an Initialized child, so subfolders are scanned on later passes
          ' before any file is uploaded.
          Dim files As FileSystemInfo() = d.GetFileSystemInfos()
          For Each fi As FileSystemInfo In files
            SyncLock Me.pLock
              Dim f As New UploadTask(fi.FullName, utask)
            End SyncLock
          Next

          Exit While
        Else
          ' A path that no longer exists as either a file or a folder is skipped rather than
          ' reported as an error.
          utask.SkipTask()
          Exit While
        End If

      Catch ex As Exception
        Dim e As New ExceptionOccurredEventArgs("Error occurred during reading file property.", utask.LocalPath, _
          ErrorPromptType.IgnoreAllIgnoreRetryCancel, ex, userretrycount)
        RaiseEvent ExceptionOccurred(Me, e)
        Select Case e.Result.Action
          Case ErrorAction.AutoRetry
            userretrycount += 1
            Continue While
          Case ErrorAction.Retry
            Continue While
          Case ErrorAction.Cancel
            Me.pCancelled = True
            Exit Sub
          Case ErrorAction.Ignore
            utask.ErrorIgnore()
            Exit Sub
          Case Else
            Exit Sub
        End Select
      End Try
    End While
  End Sub

  Private Sub Worker_Upload_ConfirmFolder(ByVal task1 As Task)
    Dim remotefileinfo As Valrador.Fs.ResourceInfo = Nothing
    Dim namecount As Integer = 0
    Dim userretrycount As Integer = 1
    While True
      Dim utask As UploadTask = CType(task1, UploadTask)
      Dim remoteuri As String
      remoteuri = _
      utask.CalcRemoteUriForUpload(Me.pUploadFilenameNormalization, namecount)

      Me.pCurrentCost = -1L
      Me.pCurrentProgress = 0L
      Me.pCurrentState = DavCopyStateType.MakingCollection
      Me.pCurrentDesc = utask.GetUploadFileName(remoteuri)
      Try
        Try
          remotefileinfo = _
          Me.pCache.GetInfo(Me.pFS, utask.ParentRemoteId, remoteuri, False)
        Catch ex As Valrador.Fs.RemoteResourceNotFoundException
          remotefileinfo = Nothing
        End Try

        Dim [ctype] As ConflictType
        Dim rid As Valrador.Fs.ResourceId
        If remotefileinfo Is Nothing Then
          [ctype] = ConflictType.NoConfliction
          rid = Nothing
        Else
          If namecount > 0 Then
            namecount += 1
            Continue While
          Else
            If remotefileinfo.IsCollection = True Then
              [ctype] = ConflictType.FolderToFolder
              rid = remotefileinfo.Id
            Else
              [ctype] = ConflictType.FolderToFile
              rid = remotefileinfo.Id
            End If
          End If
        End If

        Dim cresult As ConflictAction
        If [ctype] = ConflictType.NoConfliction Then
          cresult = ConflictAction.NoConfliction
        Else
          Dim ifLocal As New SimpleResourceInfo( _
            utask.LocalPath, utask.Size, utask.LastModifiedTime, True)
          Dim ifServer As New SimpleResourceInfo(remotefileinfo)
          Dim e As New CopyConflictedEventArgs(ifLocal, ifServer, _
            [ctype], (Me.pFS.Ability And Valrador.Fs.FsAbility.PartialWrite) > 0, _
            Me.pFS.Ability, userretrycount)

          RaiseEvent ConflictionOccurred(Me, e)

          cresult = e.Result.Action
        End If

        Select Case cresult
          Case ConflictAction.CancelAll
            Me.pCancelled = True
            Exit Sub
          Case ConflictAction.AutoRetry
            userretrycount += 1
            Continue While
          Case ConflictAction.Retry
            Continue While
          Case ConflictAction.Skip
            utask.SkipTask()
            Exit Sub
          Case ConflictAction.DeleteTarget
            Me.pCache.Delete(Me.pFS, remotefileinfo.Id)
            ' CreateCollection returns either full info or only an id, and both forms are accepted
            ' as the new folder's id.
            Dim remoteinfo2 As Valrador.Fs.ReturnedInfo = Me.pCache.CreateCollection(Me.pFS, utask.ParentRemoteId, remoteuri)
            remotefileinfo = TryCast(remoteinfo2, Valrador.Fs.ResourceInfo)
            If remotefileinfo Is Nothing = False Then
              rid = remotefileinfo.Id
            Else
              rid = CType(remoteinfo2, Valrador.Fs.ResourceId)
            End If

          Case ConflictAction.ChangeName
            namecount += 1
            Continue While
          ' The existing remote item's id is kept, so the children are uploaded into it.
          Case ConflictAction.Integrate

          Case ConflictAction.NoConfliction
            Dim remoteinfo2 As Valrador.Fs.ReturnedInfo = Me.pCache.CreateCollection(Me.pFS, utask.ParentRemoteId, remoteuri)
            remotefileinfo = TryCast(remoteinfo2, Valrador.Fs.ResourceInfo)
            If remotefileinfo Is Nothing = False Then
              rid = remotefileinfo.Id
            Else
              rid = CType(remoteinfo2, Valrador.Fs.ResourceId)
            End If
          Case Else
            Throw New InvalidOperationException()
        End Select

        ' Children take this id as their ParentRemoteId.
        utask.RemoteId = rid
        utask.FolderConfirmed()
        Exit While

      Catch ex As Exception
        Me.pFS.ResetConnection()
        Dim e As New ExceptionOccurredEventArgs("Error occurred during confirming collection.", _
          utask.GetUploadFileName(remoteuri), ErrorPromptType.IgnoreAllIgnoreRetryCancel, ex, userretrycount)
        RaiseEvent ExceptionOccurred(Me, e)
        Select Case e.Result.Action
          Case ErrorAction.AutoRetry
            namecount = 0
            userretrycount += 1
            Continue While
          Case ErrorAction.Retry
            namecount = 0
            Continue While
          Case ErrorAction.Cancel
            Me.pCancelled = True
            Exit Sub
          Case ErrorAction.Ignore
            task1.ErrorIgnore()
            Exit Sub
          Case Else
            Exit Sub
        End Select
      End Try
    End While
  End Sub

  Private Sub Worker_Upload_UploadFile(ByVal task1 As Task)
    Dim utask As UploadTask = CType(task1, UploadTask)
    Dim remoteinfo As Valrador.Fs.ResourceInfo = Nothing
    Dim namecount As Integer = 0
    Dim userretrycount As Integer = 1
    ' Counts 429 waits separately from user retries and keeps growing across attempts on this
    ' file, so each wait can be longer than the last.
    Dim h429count As Integer = 0
    Dim executionid As String = Nothing

    While True

      Dim remoteuri As String
      remoteuri = _
      utask.CalcRemoteUriForUpload(Me.pUploadFilenameNormalization, namecount)
      Me.pCurrentCost = -1L
      Me.pCurrentProgress = 0L
      Me.pCurrentState = DavCopyStateType.UploadFile
      Me.pCurrentDesc = utask.GetUploadFileName(remoteuri)
      Try
        Dim [resume] As Long = 0L
        Dim resumecheck As Boolean = False

        If resumecheck = False Then

          Try
            remoteinfo = Me.pCache.GetInfo(Me.pFS, utask.ParentRemoteId, remoteuri, False)
          Catch ex As Valrador.Fs.RemoteResourceNotFoundException
            remoteinfo = Nothing
          End Try

          Dim [ctype] As ConflictType
          If remoteinfo Is Nothing Then
            [ctype] = ConflictType.NoConfliction
          Else
            If namecount > 0 Then
              namecount += 1
              Continue While
            Else
              If remoteinfo.IsCollection = True Then
                [ctype] = ConflictType.FileToFolder
              Else
                [ctype] = ConflictType.FileToFile
              End If
            End If
          End If

          Dim cresult As ConflictAction
          If [ctype] = ConflictType.NoConfliction Then
            cresult = ConflictAction.NoConfliction
          Else
            Dim ifLocal As New SimpleResourceInfo( _
              utask.LocalPath, utask.Size, utask.LastModifiedTime, True)
            Dim ifServer As New SimpleResourceInfo(remoteinfo)
            Dim e As New CopyConflictedEventArgs(ifLocal, ifServer, _
              [ctype], (Me.pFS.Ability And Valrador.Fs.FsAbility.PartialWrite) > 0, _
              Me.pFS.Ability, userretrycount)

            RaiseEvent ConflictionOccurred(Me, e)

            cresult = e.Result.Action
          End If

          Select Case cresult
            Case ConflictAction.CancelAll
              Me.pCancelled = True
              Exit Sub
            Case ConflictAction.AutoRetry
              userretrycount += 1
              Continue While
            Case ConflictAction.Retry
              Continue While
            Case ConflictAction.Skip
              utask.SkipTask()
              Exit While
            Case ConflictAction.DeleteTarget
              Me.pCache.Delete(Me.pFS, remoteinfo.Id)
              remoteinfo = Nothing
            Case ConflictAction.ChangeName
              namecount += 1
              Continue While
            Case ConflictAction.Overwrite
            Case ConflictAction.OverwriteNewer
              ' A TimeSpan of 10000000 ticks is one second, so a local file up to a second newer
              ' than the server copy still counts as not newer: server 10:00:00 against local
              ' 10:00:00.6 is skipped.
              Dim t As New TimeSpan(10000000L)
              Dim servertime As DateTime = remoteinfo.LastModifiedTime.Add(t)
              Dim localtime As DateTime = If(utask.IsVirtualFile, utask.LastModifiedTime, _
                IO.File.GetLastWriteTime(utask.LocalPath))
              If servertime >= localtime Then
                utask.SkipTask()
                Exit While
              End If
            Case ConflictAction.Resume
              ' The remote size becomes the resume offset; a remote copy at least as large as the
              ' local one is treated as already uploaded.
              If remoteinfo.Size < 0L OrElse utask.Size < 0L Then
                Throw New InvalidOperationException("Cannot Resume.")
              End If

              If remoteinfo.Size >= utask.Size Then
                utask.SkipTask()
                Exit While
              End If

              [resume] = remoteinfo.Size
              If [resume] < 0L Then
                [resume] = 0L
              End If
            Case ConflictAction.NoConfliction
            Case Else
              Throw New InvalidOperationException()
          End Select

        End If

        ' With Overwrite or Resume the existing item's id is kept, so the write goes over that
        ' item instead of creating a new one by name.
        If remoteinfo Is Nothing = False Then
          utask.RemoteId = remoteinfo.Id
        End If

        Dim bytes(131072 - 1) As Byte '128kB buffer
        Dim starttime As DateTime = DateTime.Now
        Dim willreadsize As Long = utask.Size
        Dim p As Valrador.Fs.ResourceProperties

        ' Retries without asking the handler: once after a WebDAV 401 with empty-PUT mode switched
        ' on, and any number of times after an HTTP 429 with a random wait.
        While True
          Try
            p = New Valrador.Fs.ResourceProperties()
            ' Only the properties the file system can store are copied, so the server receives the
            ' source's times and attributes.
            If (Me.pFS.Ability And (Valrador.Fs.FsAbility.Attribute Or Valrador.Fs.FsAbility.LastModifiedTime Or _
                Valrador.Fs.FsAbility.CreationTime Or Valrador.Fs.FsAbility.LastAccessTime)) <> 0 Then
              If (Me.pFS.Ability And Valrador.Fs.FsAbility.Attribute) <> 0 Then
                p.Attributes = utask.Attribute
              End If
              If (Me.pFS.Ability And Valrador.Fs.FsAbility.LastModifiedTime) <> 0 Then
                p.LastModifiedTime = utask.LastModifiedTime
              End If
              If (Me.pFS.Ability And Valrador.Fs.FsAbility.CreationTime) <> 0 Then
                p.CreationTime = utask.CreationTime
              End If
              If (Me.pFS.Ability And Valrador.Fs.FsAbility.LastAccessTime) <> 0 Then
                p.LastAccessTime = utask.LastAccessTime
              End If
            End If

            Me.pCurrentCost = willreadsize
            Me.pCurrentProgress = 0L
            Me.pCurrentState = DavCopyStateType.UploadFile

            Using filesource As Stream = _
              If(utask.IsVirtualFile, Nothing, _
                System.IO.File.OpenRead(utask.LocalPath))
              ' The managed stream of a virtual file stays open for another pass and is released
              ' when the task ends.
              Dim sourcestream As Stream = _
                If(utask.IsVirtualFile, utask.VirtualFileInfo.ManageStream, filesource)
              ' A seekable virtual stream is rewound first, so a retry reads it again from the
              ' start.
              If utask.IsVirtualFile AndAlso sourcestream.CanSeek Then
                sourcestream.Seek(0L, SeekOrigin.Begin)
              End If
              Dim targetstream As IO.Stream
              If [resume] = 0 Then
                If utask.RemoteId Is Nothing = False Then
                  targetstream = Me.pCache.OpenWriteOver(Me.pFS, utask.RemoteId, willreadsize, p)
                Else
                  targetstream = Me.pCache.OpenWrite(Me.pFS, utask.ParentRemoteId, remoteuri, _
                    willreadsize, p)
                End If
              Else
                ' For an upload of 1000000 bytes with 300000 already on the server, 700000 bytes
                ' are written, starting after a source seek to 300000.
                If willreadsize >= 0L Then
                  willreadsize -= [resume]
                End If

                targetstream = Me.pCache.OpenWriteResume(Me.pFS, utask.RemoteId, [resume], _
                  willreadsize, p)
                sourcestream.Seek([resume], SeekOrigin.Begin)
                Me.pCurrentCost = willreadsize
              End If
              Dim c As Valrador.Fs.CloseNotifyStream = TryCast(targetstream, Valrador.Fs.CloseNotifyStream)
              If c Is Nothing = False Then
                executionid = c.UploadTag
              End If

              Dim readsize As Integer = -1

              Try
                While True
                  SyncLock Me.pLock
                    ' Exit Sub still closes the target in Finally and the file source through
                    ' Using; the cancelled upload is not committed through CloseWrite.
                    If Me.pWorkerState = 2 Then
                      Me.pCancelled = True
                      readsize = -1
                      Exit Sub
                    End If
                  End SyncLock
                  readsize = sourcestream.Read(bytes, 0, bytes.Length)
                  If readsize = 0 Then
                    Exit While
                  End If

                  targetstream.Write(bytes, 0, readsize)

                  Me.pCurrentProgress += readsize

                  Me.pCurrentSeconds = DateTime.Now.Subtract(starttime).TotalSeconds

                End While
              Finally
                ' Close errors are swallowed only after a cancel or a failed read; after a normal
                ' end they reach the handlers below, because closing is part of finishing the
                ' write.
                Try
                  targetstream.Close()
                Catch ex As Exception When readsize <> 0
                End Try
              End Try

              ' The final result is either full info or only an id; either one becomes the task's
              ' RemoteId.
              Dim r As Valrador.Fs.ReturnedInfo = Me.pCache.CloseWrite(Me.pFS, targetstream)
              remoteinfo = TryCast(r, Valrador.Fs.ResourceInfo)
              If remoteinfo Is Nothing = False Then
                utask.RemoteId = remoteinfo.Id
                Exit While
              End If
              utask.RemoteId = TryCast(r, Valrador.Fs.ResourceId)
              Exit While
            End Using
          Catch ex As Valrador.Fs.UnauthorizedException
            ' Non-WebDAV file systems, or a second 401 after empty-PUT mode is already on, rethrow
            ' to the outer handler and its prompt.
            Me.pFS.ResetConnection()
            Dim davfs As Valrador.Fs.Webdav.WebdavFs = TryCast(Me.pFS, Valrador.Fs.Webdav.WebdavFs)
            If davfs Is Nothing Then
              Throw
            End If

            If davfs.SendEmptyPUT = True Then
              Throw
            End If

            davfs.SendEmptyPUT = True
          Catch ex As Valrador.Fs.SimpleWebException When ex.StatusCode = 429
            h429count = Me.WaitIncRetryCount(h429count)
          End Try
        End While

        ' When NeedUpdate is True after the write, the properties are applied in a separate call,
        ' with the same 429 waits.
        If p.NeedUpdate = True Then
          While True
            Try
              Me.pCache.SetProperties(Me.pFS, utask.RemoteId, p)
              Exit While
            Catch ex As Valrador.Fs.SimpleWebException When ex.StatusCode = 429
              h429count = Me.WaitIncRetryCount(h429count)
            End Try
          End While
        End If

        ' Checked after the write is closed: a short or long transfer throws and goes to the error
        ' prompt, which may retry the file.
        If Me.pCurrentCost >= 0L Then
          If Me.pCurrentProgress < Me.pCurrentCost Then
            Throw New ApplicationException("Cannot send whole contents. Resource may be changed.")
          ElseIf Me.pCurrentProgress > Me.pCurrentCost Then
            Throw New ApplicationException("Send stream is too long. Resource may be changed.")
          End If
        End If

        ' A move removes the local source only for a real file that was uploaded in full; a failed
        ' delete is ignored.
        If utask.DragDropEffect = DragDropEffects.Move AndAlso _
            utask.IsVirtualFile = False Then
          Try
            'ここで送信済みのソースを消すために，DragDropEffectとIsVirtual
            'をここでチェックする．
            File.Delete(utask.LocalPath)
          Catch ex As Exception
          End Try
        End If
        utask.Complete()
        Exit While

      Catch ex As Exception

        Me.pFS.ResetConnection()
        If Me.pCancelled = True Then
          Exit Sub
        End If

        Dim e As New ExceptionOccurredEventArgs("Error occurred during uploading resource.", _
          utask.GetUploadFileName(remoteuri), ErrorPromptType.IgnoreAllIgnoreRetryCancel, ex, userretrycount)
        RaiseEvent ExceptionOccurred(Me, e)
        Select Case e.Result.Action
          Case ErrorAction.AutoRetry
            ' A retry starts again from the original name, so the existing remote item is checked
            ' once more.
            namecount = 0
            userretrycount += 1
            Continue While
          Case ErrorAction.Retry
            namecount = 0
            Continue While
          Case ErrorAction.Cancel
            Me.pCancelled = True
            Exit Sub
          Case ErrorAction.Ignore
            utask.ErrorIgnore()
            Exit Sub
          Case Else
            ' The task stays PropertyAcquired, so Worker selects it again after the accounting
            ' below.
            Exit While
        End Select
      End Try
    End While

    utask.TransferSeconds = Me.pCurrentSeconds
    Me.pTotalTransferSeconds += Me.pCurrentSeconds
    Me.pCurrentSeconds = 0.0#

    If utask.State = TaskStateType.Skipped Then
      Me.pCurrentProgress = 0L
      Me.pCurrentCost = 0L
    Else
      If Me.pTotalProgress >= 0L Then
        Me.pTotalProgress += Me.pCurrentProgress
        Me.pCurrentProgress = 0L
      End If
    End If
  End Sub

  Private Sub Worker_Upload_SetFolderProperty(ByVal task1 As Task)
    Dim utask As UploadTask = CType(task1, UploadTask)
    Dim userretrycount As Integer = 1
    Dim h429count As Integer = 0
    Me.pCurrentCost = -1L
    Me.pCurrentProgress = 0L
    Me.pCurrentState = DavCopyStateType.UploadProperty
    Me.pCurrentDesc = utask.GetUploadFileName()
    While True
      Try
        ' Properties are sent only when the server can store at least one of them.
        If (Me.pFS.Ability And (Valrador.Fs.FsAbility.Attribute Or Valrador.Fs.FsAbility.LastModifiedTime Or _
            Valrador.Fs.FsAbility.CreationTime Or Valrador.Fs.FsAbility.LastAccessTime)) <> 0 Then
          Dim p As New Valrador.Fs.ResourceProperties()
          If (Me.pFS.Ability And Valrador.Fs.FsAbility.Attribute) <> 0 Then
            p.Attributes = utask.Attribute
          End If
          If (Me.pFS.Ability And Valrador.Fs.FsAbility.LastModifiedTime) <> 0 Then
            p.LastModifiedTime = utask.LastModifiedTime
          End If
          If (Me.pFS.Ability And Valrador.Fs.FsAbility.CreationTime) <> 0 Then
            p.CreationTime = utask.CreationTime
          End If
          If (Me.pFS.Ability And Valrador.Fs.FsAbility.LastAccessTime) <> 0 Then
            p.LastAccessTime = utask.LastAccessTime
          End If
          Me.pCache.SetProperties(Me.pFS, utask.RemoteId, p)
        End If
        ' The local folder is removed only if every subtask completed; the delete is not
        ' recursive, so it also fails harmlessly while anything is left inside.
        If utask.DragDropEffect = DragDropEffects.Move AndAlso _
            utask.IsVirtualFile = False AndAlso _
            utask.IsSuccessfullyCompletedAllSubtask = True Then
          Try
            IO.Directory.Delete(utask.LocalPath, False)
          Catch ex As Exception
          End Try
        End If
        utask.Complete()
        Exit While

      Catch ex As Valrador.Fs.SimpleWebException When ex.StatusCode = 429
        h429count = Me.WaitIncRetryCount(h429count)

      Catch ex As Exception

        Me.pFS.ResetConnection()
        Dim e As New ExceptionOccurredEventArgs("Error occurred during updating collection property.", _
          utask.GetUploadFileName(), ErrorPromptType.IgnoreAllIgnoreRetryCancel, ex, userretrycount)
        RaiseEvent ExceptionOccurred(Me, e)
        Select Case e.Result.Action
          Case ErrorAction.AutoRetry
            userretrycount += 1
            Continue While
          Case ErrorAction.Retry
            Continue While
          Case ErrorAction.Cancel
            Me.pCancelled = True
            Exit Sub
          Case ErrorAction.Ignore
            utask.ErrorIgnore()
            Exit Sub
          Case Else
            Exit Sub
        End Select
      End Try
    End While
  End Sub
#End Region

  Private Sub ServerResourceChangedCallback(ByVal state As Object)
    OnServerResourceChanged(CType(state, ResourceChangedEventArgs))
  End Sub

  ''' <summary>
  ''' Runs on the thread of the captured synchronization context, from the completion posted at the
  ''' end of Worker.
  ''' </summary>
  Private Sub DavCopyCompletedCallback(ByVal state As Object)
    OnDavCopyCompleted(CType(state, System.ComponentModel.AsyncCompletedEventArgs))
  End Sub

  ''' <summary>
  ''' Closes any open connection when the component is disposed.
  ''' </summary>
  Private Sub AsyncCopy_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) _
      Handles Me.Disposed
    If Me.pFS Is Nothing = False Then
      Me.pFS.ResetConnection()
    End If
  End Sub

  Private Sub SetTimes(ByVal path As String, ByVal lastmodifiedtime As Date, _
      ByVal creationtime As Date, ByVal lastaccesstime As Date)
    ' The helper takes creation, access and then write time, in a different order from this
    ' method's parameters.
    Valrador.Fs.IO.FileSystem.SetFileTime(path, creationtime, lastaccesstime, lastmodifiedtime)
  End Sub

End Class
