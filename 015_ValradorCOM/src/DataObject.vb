' Implements an OLE data object that holds clipboard and drag-and-drop payloads in memory and
' serves them to COM callers. Each payload is an entry keyed by clipboard format, aspect and
' lindex. It holds either a byte array that is copied into and out of global memory, or an IStream
' source. IndexOf is the one lookup that QueryGetData, GetData, GetDataHere, SetData and the
' Remove methods share. Managed callers fill the list through typed helpers such as SetText,
' SetFileDropList and SetVirtualFiles, which all go through SetHGlobal and SetObjectEntry, while
' COM callers write through SetData. Events fire around queries, requests and stores, and the
' IAsyncOperation members track a single in-operation flag under a lock.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Public Class DataObject
    Implements System.Runtime.InteropServices.ComTypes.IDataObject
    Implements IDisposable
    Implements IAsyncOperation

    ''' <summary>
    ''' Native entry points used below: the clipboard ownership check, medium release in SetData,
    ''' and global memory size, lock and unlock for HGLOBAL copies.
    ''' </summary>
    <Runtime.InteropServices.DllImport("ole32.dll")> _
    Friend Shared Function OleIsCurrentClipboard(ByVal pDataObject As System.Runtime.InteropServices.ComTypes.IDataObject) As Int32
    End Function
    <Runtime.InteropServices.DllImport("OLE32.DLL")> _
    Friend Shared Sub ReleaseStgMedium(ByRef medium As System.Runtime.InteropServices.ComTypes.STGMEDIUM)
    End Sub

    <Runtime.InteropServices.DllImport("Kernel32.dll")> _
    Friend Shared Function GlobalSize(ByVal handle As IntPtr) As Int32
    End Function
    <Runtime.InteropServices.DllImport("Kernel32.dll")> _
    Friend Shared Function GlobalLock(ByVal handle As IntPtr) As IntPtr
    End Function
    <Runtime.InteropServices.DllImport("Kernel32.dll")> _
    Friend Shared Function GlobalUnlock(ByVal handle As IntPtr) As Boolean
    End Function
    <Runtime.InteropServices.DllImport("Kernel32.dll")> _
    Friend Shared Function GlobalFree(ByVal handle As IntPtr) As IntPtr
    End Function

#Region "HRESULT wrapper"
    ''' <summary>
    ''' HRESULT values returned to or thrown at COM callers; Marshal.ThrowExceptionForHR turns a
    ''' failure code into an exception that COM interop reports back to the caller as that same
    ''' code.
    ''' </summary>
    Public Const S_OK As Int32 = 0
    Public Const S_FALSE As Int32 = 1
    Public Const E_FAIL As Int32 = &H80004005
    Public Const E_UNEXPECTED As Int32 = &H8000FFFF
    Public Const E_NOTIMPL As Int32 = &H80004001
    Public Const E_INVALIDARG As Int32 = &H80000003
    Public Const OLE_E_ADVISENOTSUPPORTED As Int32 = &H80040003
    Private Const DV_E_LINDEX As Int32 = &H80040068
    Private Const DV_E_FORMATETC As Int32 = &H80040064
    Private Const DV_E_TYMED As Int32 = &H80040069
    Private Const DV_E_DVASPECT As Int32 = &H8004006B
    Private Const DV_E_DVTARGETDEVICE As Int32 = &H80040065
    Private Const STG_E_MEDIUMFULL As Int32 = &H80030070
#End Region

    ''' <summary>
    ''' Byte prefix written ahead of the serialized payload in SetManagedObject.
    ''' </summary>
    Private Shared ReadOnly serializedObjectID() As Byte

    'Any object can be stored in the clipboard/working set. Just use Tag.
    Public Tag As Object

    ''' <summary>
    ''' Stored payloads in insertion order; replacing an entry removes it and appends the new one,
    ''' and this order is also the order in which EnumFormatEtc reports stored formats.
    ''' </summary>
    Private pData As New List(Of ObjectEntry)
    Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには
    ''' <summary>
    ''' Value reported by GetAsyncMode; it stays false unless changed through AsyncSupported or
    ''' SetAsyncMode.
    ''' </summary>
    Private pAsyncSupported As Boolean

    Private ReadOnly Property Data() As List(Of ObjectEntry)
        Get
            Return pData
        End Get
    End Property

    Public Sub New()
        pAsyncSupported = False
    End Sub

    '' In default implemantation, Data object support any kind of Windows Clipboard format.
    Public Overridable Function SupportedFormats() As System.Runtime.InteropServices.ComTypes.FORMATETC()
        ' An empty array means EnumFormatEtc lists only stored entries; overrides can advertise
        ' formats before any entry exists, but GetData still needs an entry for them by the time
        ' it does its lookup.
        Return {}
    End Function

    ' この Visual Basic コードは、Dispose パターンを正しく実装するために追加されました。
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Each entry releases its received stream if the wrapper implements IDisposable and
        ' disposes its stream creator, the same per-entry work RemoveAt does, and the list is then
        ' emptied.
        If Not Me.disposedValue Then
            If disposing Then
                For i = 0 To Data.Count - 1
                    Dim disobj As IDisposable = TryCast(Data(i).receivedistream, IDisposable)
                    If disobj IsNot Nothing Then
                        disobj.Dispose()
                    End If
                    If Data(i).istreamcreator IsNot Nothing Then
                        Data(i).istreamcreator.Dispose()
                    End If
                Next
                Data.Clear()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Visual Basic でこのコードは、破棄可能パターンを正しく実装するために追加されました。
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Function DAdvise(ByRef pFormatetc As System.Runtime.InteropServices.ComTypes.FORMATETC, ByVal advf As System.Runtime.InteropServices.ComTypes.ADVF, ByVal adviseSink As System.Runtime.InteropServices.ComTypes.IAdviseSink, ByRef connection As Integer) As Integer Implements System.Runtime.InteropServices.ComTypes.IDataObject.DAdvise
        ' Advise connections are not supported, so no IAdviseSink is ever kept.
        Return OLE_E_ADVISENOTSUPPORTED
    End Function

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Sub DUnadvise(ByVal connection As Integer) Implements System.Runtime.InteropServices.ComTypes.IDataObject.DUnadvise
        ' DUnadvise has no return value, so the same code reaches the caller as a thrown HRESULT.
        Runtime.InteropServices.Marshal.ThrowExceptionForHR(OLE_E_ADVISENOTSUPPORTED)
    End Sub

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Function EnumDAdvise(ByRef enumAdvise As System.Runtime.InteropServices.ComTypes.IEnumSTATDATA) As Integer Implements System.Runtime.InteropServices.ComTypes.IDataObject.EnumDAdvise
        Return OLE_E_ADVISENOTSUPPORTED
    End Function

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetCanonicalFormatEtc(ByRef formatIn As System.Runtime.InteropServices.ComTypes.FORMATETC, ByRef formatOut As System.Runtime.InteropServices.ComTypes.FORMATETC) As Integer Implements System.Runtime.InteropServices.ComTypes.IDataObject.GetCanonicalFormatEtc
        ' The input is echoed to the output while the call reports DV_E_FORMATETC, so no canonical
        ' mapping is offered.
        formatOut = formatIn
        Return DV_E_FORMATETC
    End Function

    ''' <summary>
    ''' Returns the list index of the entry matching cfFormat, aspect and lindex, or a negative
    ''' HRESULT; callers test the sign to tell the two apart. Only content-aspect requests without a
    ''' target device get past the first two checks.
    ''' </summary>
    Protected Function IndexOf(ByVal format As Runtime.InteropServices.ComTypes.FORMATETC) As Integer
        If format.ptd <> IntPtr.Zero Then Return DV_E_DVTARGETDEVICE
        If format.dwAspect <> Runtime.InteropServices.ComTypes.DVASPECT.DVASPECT_CONTENT Then Return DV_E_DVASPECT
        For i As Integer = 0 To Data.Count - 1
            If Data(i).Format.cfFormat = format.cfFormat AndAlso Data(i).Format.dwAspect = format.dwAspect _
                AndAlso Data(i).Format.lindex = format.lindex Then
                ' tymed is a bit mask, so any shared bit counts: stored HGLOBAL (1) against a
                ' request for HGLOBAL or ISTREAM (5) gives 1 and returns the index, while a
                ' request for ISTREAM alone (4) gives 0 and returns DV_E_TYMED without looking at
                ' later entries.
                If (Data(i).Format.tymed And format.tymed) Then
                    Return i
                Else
                    Return Me.DV_E_TYMED
                End If
            End If
        Next
        Return Me.DV_E_FORMATETC
    End Function

    <Diagnostics.DebuggerStepThrough()> _
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Overridable Function QueryGetData(ByRef format As Runtime.InteropServices.ComTypes.FORMATETC) As Integer _
        Implements Runtime.InteropServices.ComTypes.IDataObject.QueryGetData

        ' Handlers of DataQueried may set QueryResult; Exists and None answer directly, and the
        ' default FromData falls through to the stored lookup.
        Dim args As DataEventArgs = New DataEventArgs(format)
        OnDataQueried(args)
        If args.QueryResult = QueryGetDataResultType.Exists Then
            Return S_OK
        ElseIf args.QueryResult = QueryGetDataResultType.None Then
            Return S_FALSE
        End If
        ' An index of 0 or more maps to S_OK; a negative lookup result is already an HRESULT and
        ' is returned unchanged.
        Dim index As Integer = IndexOf(format)
        If index >= 0 Then Return S_OK
        Return index
    End Function

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    <Diagnostics.DebuggerStepThrough()> _
    Public Overridable Sub GetData(ByRef format As Runtime.InteropServices.ComTypes.FORMATETC, ByRef medium As Runtime.InteropServices.ComTypes.STGMEDIUM) _
            Implements Runtime.InteropServices.ComTypes.IDataObject.GetData
        ' Only HGLOBAL and ISTREAM media are served; a request allowing neither fails before any
        ' event is raised.
        If (format.tymed And (Runtime.InteropServices.ComTypes.TYMED.TYMED_HGLOBAL Or Runtime.InteropServices.ComTypes.TYMED.TYMED_ISTREAM)) = 0 _
            Then Runtime.InteropServices.Marshal.ThrowExceptionForHR(Me.E_NOTIMPL)

        ' DataRequested runs before the lookup, so a handler can add or replace the entry being
        ' asked for; any exception from it reaches the caller as E_UNEXPECTED.
        Try
            OnDataRequested(New DataEventArgs(format))
        Catch ex As Exception
            Runtime.InteropServices.Marshal.ThrowExceptionForHR(Me.E_UNEXPECTED)
        End Try

        Dim index As Integer = IndexOf(format)
        If index < 0 Then Runtime.InteropServices.Marshal.ThrowExceptionForHR(index)

        Dim entry As ObjectEntry = Data(index)
        ' The medium carries the stored entry's single tymed, not the caller's mask, and
        ' pUnkForRelease is cleared so the receiver frees the medium itself.
        medium.tymed = entry.Format.tymed
        medium.pUnkForRelease = Nothing

        Select Case entry.Format.tymed
            Case Runtime.InteropServices.ComTypes.TYMED.TYMED_HGLOBAL
                ' Each call allocates a fresh global block and copies the stored bytes into it, so
                ' the stored array itself never leaves this object.
                medium.unionmember = Runtime.InteropServices.Marshal.AllocHGlobal(entry.hglobal.Length)
                Runtime.InteropServices.Marshal.Copy(entry.hglobal, 0, medium.unionmember, entry.hglobal.Length)
            Case Runtime.InteropServices.ComTypes.TYMED.TYMED_ISTREAM
                Dim istm As Runtime.InteropServices.ComTypes.IStream = Nothing
                ' A creator yields a new stream on each call; a stream received through SetData is
                ' cloned so each caller gets its own seek position over the same content.
                If entry.istreamcreator IsNot Nothing Then
                    istm = entry.istreamcreator.Create()
                Else
                    entry.receivedistream.Clone(istm)
                End If
                ' The returned interface pointer carries a reference that the receiver releases.
                medium.unionmember = Runtime.InteropServices.Marshal.GetIUnknownForObject(istm)
        End Select

    End Sub

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    <Diagnostics.DebuggerStepThrough()> _
    Public Overridable Sub GetDataHere(ByRef format As System.Runtime.InteropServices.ComTypes.FORMATETC, ByRef medium As System.Runtime.InteropServices.ComTypes.STGMEDIUM) Implements System.Runtime.InteropServices.ComTypes.IDataObject.GetDataHere
        If (format.tymed And (Runtime.InteropServices.ComTypes.TYMED.TYMED_HGLOBAL Or Runtime.InteropServices.ComTypes.TYMED.TYMED_ISTREAM)) = 0 _
            Then Runtime.InteropServices.Marshal.ThrowExceptionForHR(Me.E_NOTIMPL)
        ' Here the caller supplies the storage, so its tymed must equal the requested one exactly.
        If format.tymed <> medium.tymed Then Runtime.InteropServices.Marshal.ThrowExceptionForHR(Me.DV_E_FORMATETC)

        OnDataRequested(New DataEventArgs(format))

        Dim index As Integer = IndexOf(format)
        If index < 0 Then Runtime.InteropServices.Marshal.ThrowExceptionForHR(index)

        Dim entry As ObjectEntry = Data(index)
        medium.tymed = entry.Format.tymed
        medium.pUnkForRelease = Nothing

        Select Case entry.Format.tymed
            Case Runtime.InteropServices.ComTypes.TYMED.TYMED_HGLOBAL
                ' The caller's block must hold the whole payload: a 10-byte payload into an 8-byte
                ' block throws STG_E_MEDIUMFULL, while a larger block is filled from its start and
                ' the rest is left as it was.
                Dim bs As Integer = GlobalSize(medium.unionmember)
                If bs < entry.hglobal.Length Then Runtime.InteropServices.Marshal.ThrowExceptionForHR(STG_E_MEDIUMFULL)
                Dim hp As IntPtr = GlobalLock(medium.unionmember)
                Try
                    Runtime.InteropServices.Marshal.Copy(entry.hglobal, 0, hp, entry.hglobal.Length)
                Finally
                    ' Unlocking in Finally keeps the lock count balanced even if the copy throws.
                    GlobalUnlock(medium.unionmember)
                End Try
            Case Runtime.InteropServices.ComTypes.TYMED.TYMED_ISTREAM
                ' Writing into a caller-supplied stream is not implemented.
                Runtime.InteropServices.Marshal.ThrowExceptionForHR(Me.E_NOTIMPL)
        End Select

    End Sub

    <Diagnostics.DebuggerStepThrough()> _
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Overridable Sub SetData(<Runtime.InteropServices.[In]()> ByRef format As System.Runtime.InteropServices.ComTypes.FORMATETC, <Runtime.InteropServices.[In]()> ByRef medium As System.Runtime.InteropServices.ComTypes.STGMEDIUM, ByVal release As Boolean) Implements System.Runtime.InteropServices.ComTypes.IDataObject.SetData
        ' x And (x - 1) clears the lowest set bit, so it is non-zero only when more than one
        ' medium type is set: 5 And 4 = 4 is rejected, while 4 And 3 = 0 passes.
        If medium.tymed And (medium.tymed - 1) Then Runtime.InteropServices.Marshal.ThrowExceptionForHR(Me.DV_E_TYMED)
        If format.tymed <> medium.tymed Then Runtime.InteropServices.Marshal.ThrowExceptionForHR(Me.DV_E_FORMATETC)
        If medium.tymed <> Runtime.InteropServices.ComTypes.TYMED.TYMED_HGLOBAL AndAlso medium.tymed <> Runtime.InteropServices.ComTypes.TYMED.TYMED_ISTREAM Then Runtime.InteropServices.Marshal.ThrowExceptionForHR(Me.E_NOTIMPL)
        ' A zero handle or pointer cannot be read, so it is refused before any existing entry is
        ' touched.
        If medium.unionmember = IntPtr.Zero Then Runtime.InteropServices.Marshal.ThrowExceptionForHR(Me.E_INVALIDARG)

        ' An entry with the same key and an overlapping tymed is replaced; RemoveAt disposes its
        ' stream resources first.
        Dim index As Integer = IndexOf(format)
        If index >= 0 Then RemoveAt(index)

        Dim entry As New ObjectEntry(format)

        Select Case entry.Format.tymed
            Case Runtime.InteropServices.ComTypes.TYMED.TYMED_HGLOBAL
                Dim hg As IntPtr
                ' The copy takes the full size GlobalSize reports for the block, and that length
                ' is what GetData and GetDataHere later reproduce.
                Dim SIZE As Integer = GlobalSize(medium.unionmember)
                ReDim entry.hglobal(SIZE - 1)
                hg = GlobalLock(medium.unionmember)
                Runtime.InteropServices.Marshal.Copy(hg, entry.hglobal, 0, SIZE)
                GlobalUnlock(medium.unionmember)
            Case Runtime.InteropServices.ComTypes.TYMED.TYMED_ISTREAM
                ' The stream is kept as a runtime wrapper; GetData later clones it, and Dispose or
                ' RemoveAt releases it.
                entry.receivedistream = Runtime.InteropServices.Marshal.GetTypedObjectForIUnknown(medium.unionmember, GetType(Runtime.InteropServices.ComTypes.IStream))
        End Select

        ' With release true, this object owns the medium and frees it once its content has been
        ' copied or wrapped; otherwise the caller keeps ownership.
        If release Then
            ReleaseStgMedium(medium)
        End If
        Data.Add(entry)
        ' DataStored fires only after the entry is in the list, so handlers see the new data.
        OnDataStored(New DataEventArgs(format))
    End Sub

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    <Diagnostics.DebuggerStepThrough()> _
    Public Overridable Function EnumFormatEtc(ByVal direction As Runtime.InteropServices.ComTypes.DATADIR) As Runtime.InteropServices.ComTypes.IEnumFORMATETC _
           Implements Runtime.InteropServices.ComTypes.IDataObject.EnumFormatEtc

        ' Only the get direction can be enumerated; a DATADIR_SET request is refused with
        ' OLE_E_ADVISENOTSUPPORTED.
        If direction = Runtime.InteropServices.ComTypes.DATADIR.DATADIR_SET Then Runtime.InteropServices.Marshal.ThrowExceptionForHR(Me.OLE_E_ADVISENOTSUPPORTED)
        Dim retEnum As _EnumFormatEtc
        Dim tempfmt As Runtime.InteropServices.ComTypes.FORMATETC
        Dim finl As New List(Of Runtime.InteropServices.ComTypes.FORMATETC)
        Dim supl As Runtime.InteropServices.ComTypes.FORMATETC() = SupportedFormats()
        Dim exist As Boolean
        ' Advertised formats are merged first: formats sharing cfFormat and aspect become one item
        ' whose tymed is the OR of both, and each new item gets lindex -1 and no target device.
        For i As Integer = 0 To supl.Length - 1
            exist = False
            For j As Integer = 0 To finl.Count - 1
                If finl(j).cfFormat = supl(i).cfFormat AndAlso finl(j).dwAspect = supl(i).dwAspect Then
                    exist = True
                    tempfmt = finl(j)
                    tempfmt.tymed = finl(j).tymed Or supl(i).tymed
                    finl(j) = tempfmt
                    Exit For
                End If
            Next
            If Not exist Then
                tempfmt = supl(i)
                tempfmt.lindex = -1
                tempfmt.ptd = Nothing
                finl.Add(tempfmt)
            End If
        Next

        Dim hasdata As Boolean
        ' Stored entries are merged the same way, so two FileContents streams with lindex 0 and 1
        ' appear as one item with lindex -1, and a format advertised as HGLOBAL (1) but stored as
        ' ISTREAM (4) appears with tymed 5.
        For i As Integer = 0 To Data.Count - 1
            hasdata = False
            For j As Integer = 0 To finl.Count - 1
                If finl(j).cfFormat = Data(i).Format.cfFormat AndAlso finl(j).dwAspect = Data(i).Format.dwAspect Then
                    hasdata = True
                    tempfmt = finl(j)
                    tempfmt.tymed = finl(j).tymed Or Data(i).Format.tymed
                    finl(j) = tempfmt
                    Exit For
                End If
            Next
            If Not hasdata Then
                tempfmt = Data(i).Format
                tempfmt.lindex = -1
                tempfmt.ptd = Nothing
                finl.Add(tempfmt)
            End If
        Next

        ' The enumerator gets the array built here and starts at position 0.
        retEnum = New _EnumFormatEtc(finl.ToArray(), direction, 0)
        Return retEnum
    End Function

    Public Property AsyncSupported() As Boolean
        Get
            Return pAsyncSupported
        End Get
        Set(ByVal value As Boolean)
            pAsyncSupported = value
        End Set
    End Property
    ''' <summary>
    ''' Reads the flag through InOperation, so it takes the same lock as StartOperation and
    ''' EndOperation.
    ''' </summary>
    Public ReadOnly Property IsInOperation As Boolean
        Get
            Dim ret As Boolean
            InOperation(ret)
            Return ret
        End Get
    End Property
    Public ReadOnly Property IsCurrentClipboard() As Boolean
        Get
            ' OleIsCurrentClipboard returns S_OK only when this object is the one on the
            ' clipboard; any other result, such as S_FALSE, gives false.
            Return OleIsCurrentClipboard(Me) = S_OK
        End Get
    End Property

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Sub GetAsyncMode(ByRef pfIsOpAsync As Boolean) Implements IAsyncOperation.GetAsyncMode
        pfIsOpAsync = AsyncSupported
    End Sub

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Sub SetAsyncMode(ByVal fDoOpAsync As Boolean) Implements IAsyncOperation.SetAsyncMode
        AsyncSupported = fDoOpAsync
    End Sub

    Private pInOperationLock As New Object
    Private pInOperation As Boolean = False
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Sub StartOperation(ByVal pbcReserved As System.IntPtr) Implements IAsyncOperation.StartOperation
        Dim triggerAsyncEvent As Boolean = False
        ' The flag changes from false to true under the lock, and only the call that makes that
        ' change raises AsyncOperationStart, so repeated starts raise it once.
        SyncLock pInOperationLock
            If Not pInOperation Then
                pInOperation = True
                triggerAsyncEvent = True
            End If
        End SyncLock
        ' Call User method after release lock
        If triggerAsyncEvent Then
            ' Because the handler runs outside the lock, it can call IsInOperation or InOperation
            ' without waiting on the same lock object.
            OnAsyncOperationStart()
        End If
    End Sub

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Sub EndOperation(ByVal hResult As System.IntPtr, ByVal pbcReserved As System.IntPtr, ByVal dwEffects As Int32) Implements IAsyncOperation.EndOperation
        Dim triggerAsyncEvent As Boolean = False
        SyncLock pInOperationLock
            ' Only a call that finds an operation running clears the flag and raises
            ' AsyncOperationFinished; an EndOperation without a matching start raises nothing.
            If pInOperation Then
                pInOperation = False
                triggerAsyncEvent = True
            End If
        End SyncLock
        ' Call User method after release lock
        If triggerAsyncEvent Then
            OnAsyncOperationFinished(New AsyncOperationFinishedEventArgs(hResult, dwEffects))
        End If
        ' A failure result is rethrown to the caller after handlers have already seen it in the
        ' event arguments.
        If hResult.ToInt32 <> 0 Then
            Runtime.InteropServices.Marshal.ThrowExceptionForHR(hResult.ToInt32)
        End If
    End Sub

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Sub InOperation(ByRef pfInAsyncOp As Boolean) Implements IAsyncOperation.InOperation
        SyncLock pInOperationLock
            pfInAsyncOp = pInOperation
        End SyncLock
    End Sub

    Public Shared Function FormatToString(ByVal format As Runtime.InteropServices.ComTypes.FORMATETC) As String
        Dim fid As Integer
        ' cfFormat is a signed 16-bit value, so registered format ids above 32767 arrive negative;
        ' adding 65536 restores them, so -16000 becomes 49536.
        If format.cfFormat >= 0 Then
            fid = format.cfFormat
        Else
            fid = CInt(format.cfFormat) + 65536
        End If
        ' The text has the form name(id) / aspects / lindex media; for example, a Unicode text
        ' entry with content aspect, lindex -1 and HGLOBAL gives "UnicodeText(13) / CONTENT / -1
        ' HGLOBAL ".
        Dim formatstr As String = System.Windows.Forms.DataFormats.GetFormat(fid).Name & "(" & fid.ToString() & ") / "
        If (format.dwAspect And Runtime.InteropServices.ComTypes.DVASPECT.DVASPECT_CONTENT) Then formatstr &= "CONTENT "
        If (format.dwAspect And Runtime.InteropServices.ComTypes.DVASPECT.DVASPECT_DOCPRINT) Then formatstr &= "DOCPRINT "
        If (format.dwAspect And Runtime.InteropServices.ComTypes.DVASPECT.DVASPECT_ICON) Then formatstr &= "ICON "
        If (format.dwAspect And Runtime.InteropServices.ComTypes.DVASPECT.DVASPECT_THUMBNAIL) Then formatstr &= "THUMBNAIL "
        formatstr &= "/ " & format.lindex.ToString() & " "
        If (format.tymed And Runtime.InteropServices.ComTypes.TYMED.TYMED_ENHMF) Then formatstr &= "ENHMF "
        If (format.tymed And Runtime.InteropServices.ComTypes.TYMED.TYMED_FILE) Then formatstr &= "FILE "
        If (format.tymed And Runtime.InteropServices.ComTypes.TYMED.TYMED_GDI) Then formatstr &= "GDI "
        If (format.tymed And Runtime.InteropServices.ComTypes.TYMED.TYMED_HGLOBAL) Then formatstr &= "HGLOBAL "
        If (format.tymed And Runtime.InteropServices.ComTypes.TYMED.TYMED_ISTORAGE) Then formatstr &= "ISTORAGE "
        If (format.tymed And Runtime.InteropServices.ComTypes.TYMED.TYMED_ISTREAM) Then formatstr &= "ISTREAM "
        If (format.tymed And Runtime.InteropServices.ComTypes.TYMED.TYMED_MFPICT) Then formatstr &= "MFPICT "
        ' TYMED_NULL is zero, so it is tested by equality, since no And test can detect it.
        If format.tymed = Runtime.InteropServices.ComTypes.TYMED.TYMED_NULL Then formatstr &= "NULL "
        Return formatstr
    End Function
    ''' <summary>
    ''' Describes a medium by its tymed, its handle value and the type of its release object, or
    ''' null when it has none.
    ''' </summary>
    Private Shared Function FormatToString(ByVal medium As Runtime.InteropServices.ComTypes.STGMEDIUM) As String
        If medium.pUnkForRelease Is Nothing Then
            Return "medium(" & medium.tymed.ToString() & "[" & medium.unionmember.ToString() & "] null"
        Else
            Return "medium(" & medium.tymed.ToString() & "[" & medium.unionmember.ToString() & "] " & medium.pUnkForRelease.GetType().ToString()
        End If
    End Function

    Public Shared Function MakecfFormat(ByVal format As String) As Int16
        Dim f As System.Windows.Forms.DataFormats.Format = System.Windows.Forms.DataFormats.GetFormat(format)
        ' This is the inverse of the mapping in FormatToString: id 49536 is above Int16.MaxValue
        ' and becomes -16000, which fits FORMATETC.cfFormat. DataFormats.GetFormat registers a
        ' name it does not yet know, so any string yields an id.
        If f.Id > Int16.MaxValue Then
            Return CShort(f.Id - 65536)
        Else
            Return CShort(f.Id)
        End If
    End Function

    ''' <summary>
    ''' Looks up an HGLOBAL content entry with lindex -1 by format name and returns the stored array
    ''' itself, so changes to the returned array change the stored data; it returns Nothing when the
    ''' lookup fails.
    ''' </summary>
    Public Function GetHGlobal(ByVal [format] As String) As Byte()
        Dim fetc As Runtime.InteropServices.ComTypes.FORMATETC
        fetc.lindex = -1
        fetc.dwAspect = Runtime.InteropServices.ComTypes.DVASPECT.DVASPECT_CONTENT
        fetc.tymed = Runtime.InteropServices.ComTypes.TYMED.TYMED_HGLOBAL
        fetc.cfFormat = MakecfFormat(format)
        Dim index As Integer = IndexOf(fetc)
        If index < 0 Then Return Nothing
        Return Data(index).hglobal
    End Function

    Public Function GetPreferredDropEffect() As DragDropEffects
        ' The effect is the first four bytes of the stored block read as an Int32; with no stored
        ' block the result is None.
        Dim [global] As Byte() = GetHGlobal(ShellClipboardFormats.PreferredDropEffect)
        If [global] Is Nothing Then Return DragDropEffects.None
        Return CType(BitConverter.ToInt32([global], 0), DragDropEffects)
    End Function

    Public Function GetPerformedDropEffect() As DragDropEffects
        ' Same four-byte read as GetPreferredDropEffect, under the PerformedDropEffect format.
        Dim [global] As Byte() = GetHGlobal(ShellClipboardFormats.PerformedDropEffect) 'hglobal
        If [global] Is Nothing Then Return DragDropEffects.None
        Return CType(BitConverter.ToInt32([global], 0), DragDropEffects)
    End Function

    Public Function GetLogicalPerformedDropEffect() As DragDropEffects
        ' Same four-byte read, under the LogicalPerformedDropEffect format.
        Dim [global] As Byte() = GetHGlobal(ShellClipboardFormats.LogicalPerformedDropEffect) 'hglobal
        If [global] Is Nothing Then Return DragDropEffects.None
        Return CType(BitConverter.ToInt32([global], 0), DragDropEffects)
    End Function

    Public Function GetPasteSucceeded() As DragDropEffects
        ' Same four-byte read, under the PasteSucceeded format.
        Dim [global] As Byte() = GetHGlobal(ShellClipboardFormats.PasteSucceeded)
        If [global] Is Nothing Then Return DragDropEffects.None
        Return CType(BitConverter.ToInt32([global], 0), DragDropEffects)
    End Function

    Public Function GetTargetCLSID() As Guid
        ' The stored block goes to the Guid constructor, which needs exactly 16 bytes; with no
        ' block the function returns Nothing, which for a Guid is Guid.Empty.
        Dim [global] As Byte() = GetHGlobal(ShellClipboardFormats.TargetCLSID)
        If [global] Is Nothing Then Return Nothing
        Return New Guid([global])
    End Function

    Public Function GetDropDesctiption() As DropDesctiption
        Dim [global] As Byte() = GetHGlobal(ShellClipboardFormats.DropDescription)
        If [global] Is Nothing Then Return Nothing
        ' Reads an Int32 at offset 0 and two UTF-16 strings of 520 bytes at offsets 4 and 524, so
        ' the stored block must hold at least 1044 bytes; the strings keep any trailing null
        ' characters.
        Return New DropDesctiption() With {.type = BitConverter.ToInt32([global], 0), .szMessage = System.Text.Encoding.Unicode.GetString([global], 4, 520), .szInsert = System.Text.Encoding.Unicode.GetString([global], 524, 520)}
    End Function

    Private Sub SetObjectEntry(ByVal e As ObjectEntry)
        ' Replaces any entry that IndexOf matches and appends the new one at the end, so a
        ' replaced format moves to the end of the enumeration order.
        Dim ind As Integer = IndexOf(e.Format)
        If ind >= 0 Then
            RemoveAt(ind)
        End If
        Data.Add(e)
    End Sub

    Private Sub SetHGlobal(ByVal format As String, ByVal buf() As Byte)
        ' Every helper below stores through this key: the named format, content aspect, lindex -1
        ' and HGLOBAL. The buffer is kept by reference, not copied.
        Dim fecs As Runtime.InteropServices.ComTypes.FORMATETC
        fecs.cfFormat = MakecfFormat(format)
        fecs.dwAspect = Runtime.InteropServices.ComTypes.DVASPECT.DVASPECT_CONTENT
        fecs.lindex = -1
        fecs.tymed = Runtime.InteropServices.ComTypes.TYMED.TYMED_HGLOBAL
        Dim entry As New ObjectEntry(fecs)
        entry.hglobal = buf
        SetObjectEntry(entry)
    End Sub

    Public Sub SetPreferredDropEffect(ByVal effect As System.Windows.Forms.DragDropEffects)
        ' The effect is stored as the four bytes of its Int32 value, the layout that the Get
        ' methods for drop effects read back.
        Dim buf() As Byte = BitConverter.GetBytes(CInt(effect))
        SetHGlobal(ShellClipboardFormats.PreferredDropEffect, buf)
    End Sub

    Public Sub SetInDragLoop(ByVal value As Boolean)
        ' True and false become the four-byte integers 1 and 0.
        Dim buf() As Byte = BitConverter.GetBytes(If(value, 1, 0))
        SetHGlobal(ShellClipboardFormats.InShellDragLoop, buf)
    End Sub

    Public Sub SetUntrustedDragDrop()
        Dim buf() As Byte = BitConverter.GetBytes(&H180B)
        SetHGlobal(ShellClipboardFormats.UntrustedDragDrop, buf)
    End Sub

    Public Sub SetText(ByVal str As String)
        ' The null terminator is added once before encoding, so both buffers end with it: "ab"
        ' gives 6 bytes for UnicodeText, and for Text, whatever Encoding.Default produces for the
        ' same three characters.
        str = str & vbNullChar
        Dim buf() As Byte = System.Text.Encoding.Default.GetBytes(str)
        SetHGlobal(System.Windows.Forms.DataFormats.Text, buf)
        buf = System.Text.Encoding.Unicode.GetBytes(str)
        SetHGlobal(System.Windows.Forms.DataFormats.UnicodeText, buf)
    End Sub

    Public Sub SetTexts(ByVal strs() As String)
        ' Lines are joined with CRLF and stored as one text; an empty array stores only the
        ' terminator.
        SetText(String.Join(vbCrLf, strs))
    End Sub

    Public Sub SetUri(ByVal uri As Uri)
        ' AbsoluteUri gives the escaped, fully qualified form, and a relative Uri throws here; the
        ' text is stored null-terminated as UTF-16 and through Encoding.Default.
        Dim str As String = uri.AbsoluteUri & vbNullChar
        Dim buf() As Byte = System.Text.Encoding.Unicode.GetBytes(str)
        SetHGlobal(ShellClipboardFormats.UniformResourceLocatorW, buf)
        buf = System.Text.Encoding.Default.GetBytes(str)
        SetHGlobal(ShellClipboardFormats.UniformResourceLocator, buf)
    End Sub

    Public Sub SetFileDropList(ByVal paths As Specialized.StringCollection)
        ' An empty collection gives an empty array, which still yields a list holding only its two
        ' terminators.
        Dim details(paths.Count - 1) As String
        paths.CopyTo(details, 0)
        SetFileDropList(details)
    End Sub

    Public Sub SetFileDropList(ByVal paths() As String)
        Dim drp As DropFiles
        ' pFiles is the offset from the start of the block to the file list, which here follows
        ' the header directly.
        drp.pFiles = Runtime.InteropServices.Marshal.SizeOf(drp)
        drp.pt = Nothing
        drp.fNC = False
        drp.fWide = True
        ' Each path ends with a null and the list ends with an extra one: {"a", "b"} becomes a,
        ' NUL, b, NUL, NUL, ten UTF-16 bytes placed after the header.
        Dim strbuf() As Byte = System.Text.Encoding.Unicode.GetBytes(String.Join(vbNullChar, paths) & vbNullChar & vbNullChar)
        Dim dropbufsiz As Integer = Runtime.InteropServices.Marshal.SizeOf(drp)
        Dim buf(Runtime.InteropServices.Marshal.SizeOf(drp) + strbuf.Length - 1) As Byte
        ' The header is marshalled into a temporary unmanaged buffer and copied out because
        ' StructureToPtr writes only to unmanaged memory; the buffer is freed even if the copy
        ' throws.
        Dim ptr As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(Runtime.InteropServices.Marshal.SizeOf(drp))
        Try
            Runtime.InteropServices.Marshal.StructureToPtr(drp, ptr, False)
            Runtime.InteropServices.Marshal.Copy(ptr, buf, 0, dropbufsiz)
            strbuf.CopyTo(buf, dropbufsiz)
        Finally
            Runtime.InteropServices.Marshal.FreeHGlobal(ptr)
        End Try
        SetHGlobal(System.Windows.Forms.DataFormats.FileDrop, buf)
    End Sub

    Public Sub SetManagedObject(ByVal data As Object)
        Dim bf As New BinaryFormatter()
        Dim buf() As Byte
        Using ms As New MemoryStream()
            ' The prefix goes first, and the BinaryFormatter output follows in the same stream.
            ms.Write(serializedObjectID, 0, serializedObjectID.Length)
            bf.Serialize(ms, data)
            buf = ms.ToArray
        End Using
        ' The format name is the runtime type's full name, so the reading side must look up that
        ' exact name.
        SetHGlobal(data.GetType.FullName, buf)
    End Sub

    ''' <summary>
    ''' Publishes shell virtual files: one FileContents stream entry for each file that has a stream
    ''' source, plus a FileGroupDescriptorW block that describes all of them.
    ''' </summary>
    Public Sub SetVirtualFiles(ByVal finfos() As VirtualFileInfo, ByVal showprogress As Boolean)
        Dim fdxarr() As Byte
        Dim fdps As Integer = Runtime.InteropServices.Marshal.SizeOf(GetType(FileDescriptor))
        Dim en As ObjectEntry
        For i As Integer = 0 To finfos.Length - 1
            ' Files without a stream source get no FileContents entry but still get a descriptor
            ' below, so lindex i names position i in the descriptor array.
            If finfos(i).IStreamCreator Is Nothing Then Continue For
            Dim fmt As Runtime.InteropServices.ComTypes.FORMATETC
            fmt.cfFormat = MakecfFormat(ShellClipboardFormats.FileContents)
            fmt.dwAspect = Runtime.InteropServices.ComTypes.DVASPECT.DVASPECT_CONTENT
            fmt.lindex = i
            fmt.tymed = Runtime.InteropServices.ComTypes.TYMED.TYMED_ISTREAM
            en = New ObjectEntry(fmt)
            en.istreamcreator = finfos(i).IStreamCreator
            SetObjectEntry(en)
        Next

        Dim filedescbuf As IntPtr
        ' The block is a four-byte count followed by one descriptor per file; ReDim takes an upper
        ' bound, so fdps * n + 3 gives fdps * n + 4 bytes, and descriptor i starts at i * fdps +
        ' 4.
        ReDim fdxarr(fdps * finfos.Length + 3)
        BitConverter.GetBytes(finfos.Length).CopyTo(fdxarr, 0)
        filedescbuf = Runtime.InteropServices.Marshal.AllocHGlobal(fdps)
        Try
            For i As Integer = 0 To finfos.Length - 1
                Dim d As New FileDescriptor
                d.cFileName = finfos(i).FileName
                ' Caller flags for CLSID, size and point, progress UI and link UI are dropped;
                ' progress UI is added back only through showprogress.
                d.dwFlags = finfos(i).Flags And (Not (FDFlags.FD_CLSID _
                    Or FDFlags.FD_SIZEPOINT Or FDFlags.FD_PROGRESSUI _
                    Or FDFlags.FD_LINKUI))
                ' Each optional field is copied only when its flag is set, so unflagged fields
                ' keep their default zero values.
                If (finfos(i).Flags And FDFlags.FD_ATTRIBUTES) <> 0 Then d.dwFileAttributes = finfos(i).FileAttributes
                If (finfos(i).Flags And FDFlags.FD_CREATETIME) <> 0 Then d.ftCreationTime = ToFileTime(finfos(i).CreationTime)
                If (finfos(i).Flags And FDFlags.FD_ACCESSTIME) <> 0 Then d.ftLastAccessTime = ToFileTime(finfos(i).LastAccessTime)
                If (finfos(i).Flags And FDFlags.FD_WRITESTIME) <> 0 Then d.ftLastWriteTime = ToFileTime(finfos(i).LastWriteTime)
                If (finfos(i).Flags And FDFlags.FD_FILESIZE) <> 0 Then d.FileSize = finfos(i).FileSize
                If showprogress Then d.dwFlags = d.dwFlags Or FDFlags.FD_PROGRESSUI
                ' One unmanaged buffer is reused for every descriptor and freed in Finally.
                Runtime.InteropServices.Marshal.StructureToPtr(d, filedescbuf, False)
                Runtime.InteropServices.Marshal.Copy(filedescbuf, fdxarr, i * fdps + 4, fdps)
            Next
        Finally
            Runtime.InteropServices.Marshal.FreeHGlobal(filedescbuf)
        End Try
        SetHGlobal(ShellClipboardFormats.FileGroupDescriptorW, fdxarr)
    End Sub

    Public Sub RemoveAt(ByVal i As Integer)
        ' Releases the entry's received stream when its wrapper implements IDisposable and
        ' disposes its stream creator before removing the entry; an index outside the list throws
        ' from the list.
        Dim disobj As IDisposable = TryCast(Data(i).receivedistream, IDisposable)
        If disobj IsNot Nothing Then
            disobj.Dispose()
        End If
        If Data(i).istreamcreator IsNot Nothing Then
            Data(i).istreamcreator.Dispose()
        End If
        Data.RemoveAt(i)
    End Sub

    Public Function Remove(ByVal format As Runtime.InteropServices.ComTypes.FORMATETC) As Boolean
        ' Returns false when IndexOf finds no match or returns any HRESULT, including a tymed
        ' mismatch.
        Dim ind As Integer = IndexOf(format)
        If ind < 0 Then Return False
        RemoveAt(ind)
        Return True
    End Function

    Public Sub RemoveTexts()
        ' Both text variants use the same key apart from cfFormat, so one FORMATETC is reused.
        Dim fcap As Runtime.InteropServices.ComTypes.FORMATETC
        fcap.lindex = -1
        fcap.dwAspect = Runtime.InteropServices.ComTypes.DVASPECT.DVASPECT_CONTENT
        fcap.tymed = Runtime.InteropServices.ComTypes.TYMED.TYMED_HGLOBAL
        fcap.cfFormat = MakecfFormat(System.Windows.Forms.DataFormats.UnicodeText)
        Remove(fcap)
        fcap.cfFormat = MakecfFormat(System.Windows.Forms.DataFormats.Text)
        Remove(fcap)
    End Sub

    Public Sub RemoveUris()
        ' Same reuse of one key for the wide and narrow URL formats.
        Dim fcap As Runtime.InteropServices.ComTypes.FORMATETC
        fcap.lindex = -1
        fcap.dwAspect = Runtime.InteropServices.ComTypes.DVASPECT.DVASPECT_CONTENT
        fcap.tymed = Runtime.InteropServices.ComTypes.TYMED.TYMED_HGLOBAL
        fcap.cfFormat = MakecfFormat(ShellClipboardFormats.UniformResourceLocatorW)
        Remove(fcap)
        fcap.cfFormat = MakecfFormat(ShellClipboardFormats.UniformResourceLocator)
        Remove(fcap)
    End Sub

    Public Sub RemoveVirtualFiles()
        Dim fcap As Runtime.InteropServices.ComTypes.FORMATETC
        fcap.cfFormat = MakecfFormat(ShellClipboardFormats.FileContents)
        fcap.dwAspect = Runtime.InteropServices.ComTypes.DVASPECT.DVASPECT_CONTENT
        ' Removes every FileContents entry, whatever its lindex.
        For i As Integer = Data.Count - 1 To 0 Step -1
            ' Walking backward keeps the indexes still to be visited valid while RemoveAt shrinks
            ' the list.
            If Data(i).Format.cfFormat = fcap.cfFormat AndAlso Data(i).Format.dwAspect = fcap.dwAspect Then RemoveAt(i)
        Next
        ' Both descriptor variants are removed; tymed HGLOBAL and lindex -1 are set because Remove
        ' goes through IndexOf, which needs a matching lindex and an overlapping tymed.
        fcap.cfFormat = MakecfFormat(ShellClipboardFormats.FileGroupDescriptorW)
        fcap.dwAspect = Runtime.InteropServices.ComTypes.DVASPECT.DVASPECT_CONTENT
        fcap.tymed = Runtime.InteropServices.ComTypes.TYMED.TYMED_HGLOBAL
        fcap.lindex = -1
        Remove(fcap)
        fcap.cfFormat = MakecfFormat(ShellClipboardFormats.FileGroupDescriptor)
        fcap.dwAspect = Runtime.InteropServices.ComTypes.DVASPECT.DVASPECT_CONTENT
        fcap.tymed = Runtime.InteropServices.ComTypes.TYMED.TYMED_HGLOBAL
        fcap.lindex = -1
        Remove(fcap)
    End Sub

    Public Sub RemoveAll()
        ' Removing from the end avoids shifting the remaining entries and disposes each entry's
        ' stream resources through RemoveAt.
        While Data.Count > 0
            RemoveAt(Data.Count - 1)
        End While
    End Sub

    ''' <summary>
    ''' Origin of Windows file times; DateTime values earlier than this cannot be converted.
    ''' </summary>
    Private Shared win32timeorigin As New DateTime(1601, 1, 1)
    Friend Shared Function ToFileTime(ByVal time As DateTime) As Long
        ' DateTime.ToFileTime throws for times before the origin, so those times, including a
        ' default DateTime, map to 0 instead; later times are converted from local time.
        If time < win32timeorigin Then Return 0
        Return time.ToFileTime()
    End Function

#Region "Events"
    Public Class AsyncOperationFinishedEventArgs
        Inherits EventArgs

        Private pResult As IntPtr
        Private pEffect As DragDropEffects

        ''' <summary>
        ''' The raw HRESULT is kept as given, and the Int32 effect is cast to DragDropEffects
        ''' without checking its bits.
        ''' </summary>
        Public Sub New(ByVal result As IntPtr, ByVal effect As Int32)
            pResult = result
            pEffect = CType(effect, DragDropEffects)
        End Sub
        Public ReadOnly Property Result() As IntPtr
            Get
                Return pResult
            End Get
        End Property
        Public ReadOnly Property Effect() As DragDropEffects
            Get
                Return pEffect
            End Get
        End Property
    End Class

    Public Class DataEventArgs
        Inherits EventArgs

        Private pFormat As Runtime.InteropServices.ComTypes.FORMATETC
        ''' <summary>
        ''' Defaults to FromData, so QueryGetData consults stored entries unless a handler changes
        ''' it; GetData and GetDataHere ignore this value.
        ''' </summary>
        Private pResponse As QueryGetDataResultType = QueryGetDataResultType.FromData

        Public Sub New(ByVal format As Runtime.InteropServices.ComTypes.FORMATETC)
            pFormat = format
        End Sub
        Public ReadOnly Property Format() As Runtime.InteropServices.ComTypes.FORMATETC
            Get
                Return pFormat
            End Get
        End Property
        Public Property QueryResult() As QueryGetDataResultType
            Get
                Return pResponse
            End Get
            Set(ByVal value As QueryGetDataResultType)
                pResponse = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' None answers S_FALSE, Exists answers S_OK, and FromData leaves the answer to the stored
    ''' lookup.
    ''' </summary>
    Public Enum QueryGetDataResultType
        None
        Exists
        FromData
    End Enum

    ' IAsyncOperation response.
    Public Event AsyncOperationStart As EventHandler
    Public Event AsyncOperationFinished As EventHandler(Of AsyncOperationFinishedEventArgs)
    ' Fire before returning data. (GetData, GetDataHere)
    Public Event DataRequested As EventHandler(Of DataEventArgs)
    ' Fire after storing data. (SetData)
    Public Event DataStored As EventHandler(Of DataEventArgs)
    ' Fire before querying data. (QueryGetData)
    Public Event DataQueried As EventHandler(Of DataEventArgs)

    ''' <summary>
    ''' Overrides can replace or extend the raising of each event; an override of OnDataRequested
    ''' runs before the lookup in GetData and GetDataHere.
    ''' </summary>
    Protected Overridable Sub OnAsyncOperationStart()
        RaiseEvent AsyncOperationStart(Me, EventArgs.Empty)
    End Sub
    Protected Overridable Sub OnAsyncOperationFinished(ByVal e As AsyncOperationFinishedEventArgs)
        RaiseEvent AsyncOperationFinished(Me, e)
    End Sub
    Protected Overridable Sub OnDataRequested(ByVal e As DataEventArgs)
        RaiseEvent DataRequested(Me, e)
    End Sub

    Protected Overridable Sub OnDataStored(ByVal e As DataEventArgs)
        RaiseEvent DataStored(Me, e)
    End Sub

    Protected Overridable Sub OnDataQueried(ByVal e As DataEventArgs)
        RaiseEvent DataQueried(Me, e)
    End Sub
#End Region

    ''' <summary>
    ''' Because this is a structure, Data(i) returns a copy, and fields set on that copy do not
    ''' change the stored entry. Which payload field is used follows Format.tymed: hglobal for
    ''' HGLOBAL, and istreamcreator or receivedistream for ISTREAM.
    ''' </summary>
    <Diagnostics.DebuggerDisplay("{ToString()}")> _
    Private Structure ObjectEntry
        Public Sub New(ByVal f As Runtime.InteropServices.ComTypes.FORMATETC)
            pformatetc = f
        End Sub
        Public pformatetc As Runtime.InteropServices.ComTypes.FORMATETC
        Public hglobal() As Byte
        Public istreamcreator As IStreamCreator
        Public receivedistream As Runtime.InteropServices.ComTypes.IStream
        Public ReadOnly Property Format() As Runtime.InteropServices.ComTypes.FORMATETC
            Get
                Return pformatetc
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return DataObject.FormatToString(pformatetc)
        End Function
    End Structure

    ''' <summary>
    ''' Enumerator over a fixed FORMATETC array with a current position.
    ''' </summary>
    Public Class _EnumFormatEtc
        Implements Runtime.InteropServices.ComTypes.IEnumFORMATETC
        Private pFormats() As Runtime.InteropServices.ComTypes.FORMATETC
        Private pdirection As Runtime.InteropServices.ComTypes.DATADIR
        Private pindex As Integer

        Friend Sub New(ByVal list() As Runtime.InteropServices.ComTypes.FORMATETC, ByVal direction As Runtime.InteropServices.ComTypes.DATADIR, ByVal index As Integer)
            pFormats = list
            pdirection = direction
            pindex = index
        End Sub

        Public Sub Clone(ByRef newEnum As Runtime.InteropServices.ComTypes.IEnumFORMATETC) Implements Runtime.InteropServices.ComTypes.IEnumFORMATETC.Clone
            ' The clone shares the array, which is never changed, and copies the position, so the
            ' two enumerators move independently.
            newEnum = New _EnumFormatEtc(pFormats, pdirection, pindex)
        End Sub

        ' Reset the enumerator index.
        Public Function Reset() As Int32 Implements Runtime.InteropServices.ComTypes.IEnumFORMATETC.Reset
            pindex = 0
        End Function

        Public Function [Next](ByVal celt As Int32, ByVal rgelt() As Runtime.InteropServices.ComTypes.FORMATETC, ByVal pceltFetched() As Int32) As Int32 Implements Runtime.InteropServices.ComTypes.IEnumFORMATETC.Next
            Dim c As Integer
            ' The count is the smaller of the request and what remains: with 5 formats, position 3
            ' and celt 4, two items are copied, the position becomes 5 and S_FALSE is returned; a
            ' following call copies nothing.
            If pindex + celt > pFormats.Length Then
                c = pFormats.Length - pindex
            Else
                c = celt
            End If
            If c = 0 Then Return S_FALSE
            Dim item As Runtime.InteropServices.ComTypes.FORMATETC
            For i As Integer = 0 To c - 1
                item = pFormats(pindex + i)
                rgelt(i) = item
            Next
            pindex += c
            ' pceltFetched may be Nothing when the caller does not want the count.
            If Not pceltFetched Is Nothing Then
                pceltFetched(0) = c
            End If
            If c <> celt Then Return S_FALSE
            Return S_OK
        End Function

        Public Function Skip(ByVal celt As Int32) As Int32 Implements Runtime.InteropServices.ComTypes.IEnumFORMATETC.Skip
            ' The position moves only if it does not pass the end of the array; otherwise the
            ' result is S_FALSE and the index is unchanged.
            If pindex + celt > pFormats.Length Then Return S_FALSE
            ' With 5 formats at position 3, Skip(2) reaches 5 and succeeds, while Skip(3) returns
            ' S_FALSE.
            pindex += celt
            Return S_OK
        End Function

    End Class

End Class
