Imports System.Threading
Imports Valrador.Com
Imports Valrador.Fs

''' <summary>
''' The data object of cut, copy and drag from the list: it offers the selected remote resources
''' as virtual files (FileGroupDescriptorW and FileContents read through OleStream), listed on the
''' first request, and deletes the sources when a target reports a move.
''' </summary>
Public Class CarotDAVDataObject
    Inherits Valrador.Com.DataObject

    ''' <summary>
    ''' Cut and DragDrop decide which path deletes the sources after a move: PasteSucceeded for Cut,
    ''' the drop result for DragDrop. Copy never deletes.
    ''' </summary>
    Public Enum CarotDAVDataObjectType
        DragDrop
        Cut
        Copy
    End Enum

    ''' <summary>
    ''' Raised when an asynchronous transfer by the target has ended and the object can go.
    ''' </summary>
    Public Event Release As EventHandler

    ' Listing progress, read by ResouceListingForm.
    Friend syncobject As New Object
    ''' <summary>
    ''' The resource being listed. The worker writes it under syncobject for the listing window to
    ''' read.
    ''' </summary>
    Friend targetid As ResourceId
    Friend files As Integer
    Friend folders As Integer
    ''' <summary>
    ''' Queue length before each item is taken. It is set to 0 when listing ends.
    ''' </summary>
    Friend restfolders As Integer
    ''' <summary>
    ''' Sum of the known file sizes. It is added with Interlocked because the listing window reads
    ''' it from another thread.
    ''' </summary>
    Friend sizes As Long

    ''' <summary>
    ''' Set when this program already moved the resources itself, so a Move result deletes nothing.
    ''' </summary>
    Friend MovedByTarget As Boolean

    Private pSetting As ConnectionSettingBase
    Private pResources() As ResourceInfo
    Private pType As CarotDAVDataObjectType
    Private pCache As CacheManager
    ''' <summary>
    ''' A client of its own, taken from the connection setting in New. It is used for listing and
    ''' deleting, and it is reset on Dispose.
    ''' </summary>
    Private pClient As FsBase
    Private pErrorManager As New ErrorPromptManager
    ''' <summary>
    ''' Set once the virtual files are in place, so listing happens only once. A cancelled listing
    ''' leaves it False, and the next request lists again.
    ''' </summary>
    Private pDescriptorsSet As Boolean
    ''' <summary>
    ''' A counter rather than a flag, so overlapping GetVirtualFiles calls keep IsInUsebymyself True
    ''' until the last one ends.
    ''' </summary>
    Private pInUse As Integer
    ''' <summary>
    ''' Set by the UI thread or by the worker after an error prompt. The worker reads it before each
    ''' item and stops.
    ''' </summary>
    Private pCancelListing As Boolean

    Public Sub New(ByVal cs As ConnectionSettingBase, ByVal ris() As ResourceInfo, ByVal type As CarotDAVDataObjectType, ByVal cache As CacheManager)
        pSetting = cs
        pResources = ris
        pType = type
        pCache = cache
        pClient = cs.GetClient()
        pClient.GroupName = MainForm.GroupNameUpDown
        ' A drag sets no preferred effect, so the drop target's own rule decides.
        If type <> CarotDAVDataObjectType.DragDrop Then SetPreferredDropEffect(If(type = CarotDAVDataObjectType.Cut, DragDropEffects.Move, DragDropEffects.Copy))
    End Sub

    Public ReadOnly Property ConnectionSetting() As ConnectionSettingBase
        Get
            Return pSetting
        End Get
    End Property

    Public ReadOnly Property Resources() As ResourceInfo()
        Get
            Return pResources
        End Get
    End Property

    Public ReadOnly Property ObjectType() As CarotDAVDataObjectType
        Get
            Return pType
        End Get
    End Property

    ''' <summary>
    ''' True while this program itself reads the object (listing its resources).
    ''' </summary>
    Public ReadOnly Property IsInUsebymyself() As Boolean
        Get
            Return Thread.VolatileRead(pInUse) > 0
        End Get
    End Property

    Public ReadOnly Property CanCopyInternally() As Boolean
        Get
            ' Without the client's Copy ability nothing can be copied. Otherwise every resource
            ' must allow it, so an empty selection gives True.
            If (pClient.Ability And FsAbility.Copy) = FsAbility.None Then Return False
            For Each ri As ResourceInfo In pResources
                If Not ri.CanCopy Then Return False
            Next
            Return True
        End Get
    End Property

    Public ReadOnly Property CanMoveInternally() As Boolean
        Get
            If (pClient.Ability And FsAbility.Move) = FsAbility.None Then Return False
            For Each ri As ResourceInfo In pResources
                If Not ri.CanMove Then Return False
            Next
            Return True
        End Get
    End Property

    Public Overrides Function SupportedFormats() As System.Runtime.InteropServices.ComTypes.FORMATETC()
        Dim f As System.Runtime.InteropServices.ComTypes.FORMATETC
        ' Only the descriptor is advertised. lindex -1 asks for all of the data, and TYMED_HGLOBAL
        ' hands it over in global memory.
        f.cfFormat = MakecfFormat(ShellClipboardFormats.FileGroupDescriptorW)
        f.dwAspect = System.Runtime.InteropServices.ComTypes.DVASPECT.DVASPECT_CONTENT
        f.lindex = -1
        f.tymed = System.Runtime.InteropServices.ComTypes.TYMED.TYMED_HGLOBAL
        Return New System.Runtime.InteropServices.ComTypes.FORMATETC() {f}
    End Function

    Protected Overrides Sub OnDataRequested(ByVal e As DataEventArgs)
        ' Listing waits for the first request for either virtual-file format, so a copy that is
        ' never pasted lists nothing.
        If Not pDescriptorsSet AndAlso (e.Format.cfFormat = MakecfFormat(ShellClipboardFormats.FileGroupDescriptorW) OrElse e.Format.cfFormat = MakecfFormat(ShellClipboardFormats.FileContents)) Then
            Dim vfinfos() As VirtualFileInfo = GetVirtualFiles(False)
            If vfinfos IsNot Nothing Then
                ' Listed without readers, so each entry carries only its stream creator.
                SetVirtualFiles(vfinfos, True)
                pDescriptorsSet = True
            End If
        End If
        MyBase.OnDataRequested(e)
    End Sub

    Protected Overrides Sub OnDataStored(ByVal e As DataEventArgs)
        ' The base call runs first, and only then is the PasteSucceeded format checked.
        MyBase.OnDataStored(e)
        ' A target that pasted a cut moves the files by copying; the sources are deleted here.
        If pType = CarotDAVDataObjectType.Cut AndAlso e.Format.cfFormat = MakecfFormat(ShellClipboardFormats.PasteSucceeded) _
            AndAlso GetPasteSucceeded() = DragDropEffects.Move Then
            DeleteSources()
        End If
    End Sub

    Protected Overrides Sub OnAsyncOperationFinished(ByVal e As AsyncOperationFinishedEventArgs)
        MyBase.OnAsyncOperationFinished(e)
        ' A Result of zero is S_OK. A failed or non-move asynchronous drop deletes nothing, and a
        ' Cut is handled by PasteSucceeded instead. Release is raised in every case.
        If e.Result = IntPtr.Zero AndAlso e.Effect = DragDropEffects.Move AndAlso pType = CarotDAVDataObjectType.DragDrop Then
            DeleteSources()
        End If
        RaiseEvent Release(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The result of DoDragDrop. A target that took a move by copying leaves the deletion to the
    ''' source; an asynchronous target reports it later through EndOperation.
    ''' </summary>
    Public Sub SetDragDropResult(ByVal effect As DragDropEffects)
        ' While IsInOperation is True, the target is still working asynchronously, and
        ' OnAsyncOperationFinished decides later.
        If effect = DragDropEffects.Move AndAlso Not IsInOperation AndAlso Not MovedByTarget Then
            DeleteSources()
        End If
    End Sub

    Private Sub DeleteSources()
        ' Each resource is deleted on its own, and a failure is logged while the rest are still
        ' deleted. Going through pCache forgets them in the cache and raises ResourceChanged.
        For Each ri As ResourceInfo In pResources
            Try
                pCache.Delete(pClient, ri.Id)
            Catch ex As Exception
                LogWriter.WriteException(ex)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Lists the resources and everything below them as virtual files, each with its own stream
    ''' creator. On the UI thread a progress window lets the user cancel; Nothing then.
    ''' </summary>
    Public Function GetVirtualFiles(ByVal withstreams As Boolean) As VirtualFileInfo()
        ' Incremented before the worker starts and decremented in Finally, so IsInUsebymyself
        ' stays True for the whole listing, even when it throws or is cancelled.
        Interlocked.Increment(pInUse)
        Try
            Dim list As New List(Of VirtualFileInfo)
            ' Reset on each call, so a cancel from an earlier listing does not stop this one.
            pCancelListing = False
            Dim worker As New Thread(Sub() ListResources(list, withstreams))
            worker.IsBackground = True
            worker.Start()
            ' The modal progress window is shown only on the thread of an open form. Elsewhere the
            ' caller just blocks in Join until listing ends.
            If Application.OpenForms.Count > 0 AndAlso Not Application.OpenForms(0).InvokeRequired Then
                Using f As New ResouceListingForm
                    f.pDataObject = Me
                    f.Thread = worker
                    ' Any result but OK cancels. The worker sees pCancelListing before its next
                    ' item, and Join waits for it to stop.
                    If f.ShowDialog() <> DialogResult.OK Then
                        pCancelListing = True
                    End If
                End Using
            End If
            worker.Join()
            ' A cancel chosen in an error prompt inside the worker also ends here, so a partial
            ' list is never returned.
            If pCancelListing Then Return Nothing
            Return list.ToArray()
        Finally
            Interlocked.Decrement(pInUse)
        End Try
    End Function

    Private Sub ListResources(ByVal list As List(Of VirtualFileInfo), ByVal withstreams As Boolean)
        ' Breadth first: each item pairs a resource with the path prefix of its folder, which is
        ' empty for the selected resources. A selected folder "a" holding "b.txt" gives "a", then
        ' "a\b.txt".
        Dim pending As New Queue(Of KeyValuePair(Of String, ResourceInfo))
        For Each ri As ResourceInfo In pResources
            pending.Enqueue(New KeyValuePair(Of String, ResourceInfo)("", ri))
        Next
        files = 0
        folders = 0
        sizes = 0
        While pending.Count > 0 AndAlso Not pCancelListing
            restfolders = pending.Count
            Dim item As KeyValuePair(Of String, ResourceInfo) = pending.Dequeue()
            Dim ri As ResourceInfo = item.Value
            SyncLock syncobject
                targetid = ri.Id
            End SyncLock
            Dim name As String = UriUtil.GetLastName(ri.Id.Uri)
            If pSetting.DownloadFilenameNormalization <> UCSNormalization.None Then
                name = name.Normalize(pSetting.DownloadFilenameNormalization)
            End If
            Dim vf As New VirtualFileInfo
            vf.FileName = item.Key & name
            vf.Flags = FDFlags.FD_ATTRIBUTES Or FDFlags.FD_WRITESTIME
            vf.LastWriteTime = ri.LastModifiedTime
            ' A creation time is given only when it is later than DateTime.MinValue.
            If ri.CreationTime > DateTime.MinValue Then
                vf.Flags = vf.Flags Or FDFlags.FD_CREATETIME
                vf.CreationTime = ri.CreationTime
            End If
            If ri.IsCollection Then
                vf.FileAttributes = System.IO.FileAttributes.Directory
                folders += 1
                Dim entries() As ResourceInfo = Nothing
                Dim retry As Integer = 1
                While entries Is Nothing AndAlso Not pCancelListing
                    Try
                        ' The cache is not read, so the listing is fresh, but the result is still
                        ' stored in the cache.
                        entries = pCache.GetEntries(pClient, ri.Id, False)
                    Catch ex As Exception
                        pClient.ResetConnection()
                        Dim r As ErrorPromptFormResult = ErrorPromptForm.ShowDialog(Nothing, "Error occurred during listing resources.", ri.Id.ToString, ex, ErrorPromptType.RetryCancel, retry, 0, 0)
                        ' AutoRetry raises the retry count passed to the next prompt, and Retry
                        ' tries again with the same count. Any other answer cancels the whole
                        ' listing.
                        If r.Action = ErrorAction.AutoRetry Then
                            retry += 1
                        ElseIf r.Action <> ErrorAction.Retry Then
                            pCancelListing = True
                        End If
                    End Try
                End While
                ' After a cancel, entries stays Nothing, and the folder is still listed without
                ' children.
                If entries IsNot Nothing Then
                    For Each child As ResourceInfo In entries
                        pending.Enqueue(New KeyValuePair(Of String, ResourceInfo)(vf.FileName & "\", child))
                    Next
                End If
            Else
                ' An Attribute of 0 is given as Normal.
                vf.FileAttributes = If(ri.Attribute = 0, System.IO.FileAttributes.Normal, ri.Attribute)
                ' A negative Size leaves FD_FILESIZE unset and adds nothing to sizes.
                If ri.Size >= 0 Then
                    vf.Flags = vf.Flags Or FDFlags.FD_FILESIZE
                    vf.FileSize = CULng(ri.Size)
                    Interlocked.Add(sizes, ri.Size)
                End If
                Dim creator As New OleStreamCreator(ri, name, pClient, pErrorManager)
                AddHandler creator.ExceptionOccurred, AddressOf Stream_ExceptionOccurred
                vf.IStreamCreator = creator
                ' A reader is made now only when withstreams is True. Otherwise the entry carries
                ' just its creator.
                If withstreams Then vf.ManageStream = New OleStreamReader(creator, ri.Size)
                files += 1
            End If
            list.Add(vf)
        End While
        restfolders = 0
    End Sub

    Private Sub Stream_ExceptionOccurred(ByVal sender As Object, ByVal e As ExceptionOccurredEventArgs)
        ' The prompt's answer is handed back to the stream in e.Result. The prompt has no owner
        ' window.
        e.Result = ErrorPromptForm.ShowDialog(Nothing, e.Message, e.Target, e.Exception, e.Type, e.UserRetryCount, 0, 0)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Only the managed path resets the client created in New.
        If disposing Then pClient.ResetConnection()
        MyBase.Dispose(disposing)
    End Sub
End Class
