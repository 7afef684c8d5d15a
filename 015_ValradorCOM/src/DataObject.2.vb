Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Windows.Forms
Imports System.IO
Imports System.Text

''' <summary> Provides managed implementation of the COM OLE IDataObject interface. </summary>
''' <remarks>
''' <para> Clipboard formats / value can be found through
''' <see cref="F:System.Windows.Forms.DataFormats.Format">DataFormats.Format</see>.
''' This class may also implement IAsyncOperation interface. </para>
''' </remarks>
Public Class DataObject
    Implements ComTypes.IDataObject, IAsyncOperation, ICOMDisposeCheckable, IDisposable

#Region "Constants Declaration"
    ''' <summary> HRESULT S_OK </summary>
    Protected Const S_OK As Integer = 0

    ''' <summary> HRESULT S_FALSE </summary>
    Protected Const S_FALSE As Integer = 1

    ''' <summary> HRESULT E_NOTIMPL </summary>
    Protected Const E_NOTIMPL As Integer = &H80004001

    ''' <summary> HRESULT E_INVALIDARG </summary>
    Protected Const E_INVALIDARG As Integer = &H80000003

    ''' <summary> HRESULT OLE_E_ADVISENOTSUPPORTED </summary>
    Protected Const OLE_E_ADVISENOTSUPPORTED As Integer = &H80040003

    ''' <summary> HRESULT DV_E_FORMATETC </summary>
    Protected Const DV_E_FORMATETC As Integer = &H80040064

    ''' <summary> HRESULT DV_E_DVTARGETDEVICE </summary>
    Protected Const DV_E_DVTARGETDEVICE As Integer = &H80040065

    ''' <summary> HRESULT DV_E_TYMED </summary>
    Protected Const DV_E_TYMED As Integer = &H80040069

    ''' <summary> HRESULT DV_E_DVASPECT </summary>
    Protected Const DV_E_DVASPECT As Integer = &H8004006B
#End Region

#Region "Static Methods"
    ''' <summary>
    ''' Used by DuplicateData for every storage type except streams. A zero return makes
    ''' DuplicateData throw.
    ''' </summary>
    Protected Declare Function OleDuplicateData Lib "OLE32.DLL" (ByVal handle As IntPtr, ByVal format As Short, ByVal flags As UInteger) As IntPtr

    ''' <summary> Release all the resources assigned to STGMEDIUM. </summary>
    Public Declare Sub ReleaseStgMedium Lib "OLE32.DLL" (ByRef medium As STGMEDIUM)

    ''' <summary>
    ''' Returns the byte size of a global memory handle.
    ''' </summary>
    <DllImport("Kernel32.dll", EntryPoint:="GlobalSize")> _
    Public Shared Function GlobalSize(ByVal handle As IntPtr) As Integer
    End Function
#End Region

#Region "Fields"
    ''' <summary> Synchronized lock for the data. </summary>
    Private pInOperationLock As Object = New Object
    ''' <summary> Indicator for the asynchronized data. </summary>
    Private pInOperation As Boolean = False
    ''' <summary> Indicator for the asynchronized support. </summary>
    Private pAsyncSupported As Boolean = False
#End Region

#Region "Constructor"
    ''' <summary> Create an instance of DataObject. </summary>
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Dispose Support"
    Private disposedValue As Boolean = False

    ''' <summary> Release all resources allocated by this instance.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The guard makes repeated calls do nothing. Each stored medium is released once, and the
        ' same release runs for both values of disposing.
        If Not Me.disposedValue Then
            For i As Integer = 0 To pData.Count - 1
                ReleaseStgMedium(pData(i).medium)
            Next
            pData.Clear()
        End If
        ' Set after releasing so a second call skips the loop.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    ''' <summary> Release all resources allocated by this instance. </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Resources are already released, so finalization is not needed.
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' COM callers and managed callers share the same release path.
    ''' </summary>
    Public Sub ComDispose() Implements ICOMDisposeCheckable.ComDispose
        Me.Dispose()
    End Sub
#End Region

#End Region

#Region "Events"
    Public Event AsyncOperationStart As EventHandler

    ''' <summary> Provide information that async operation has been completed. </summary>
    Public Class AsyncOperationFinishedEventArgs
        Inherits EventArgs
        Private pResult As IntPtr
        Private pEffect As DragDropEffects
        Public Sub New(ByVal [result] As IntPtr, ByVal effect As Integer)
            Me.pResult = [result]
            Me.pEffect = [effect]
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

    Public Event AsyncOperationFinished As EventHandler(Of AsyncOperationFinishedEventArgs)
#End Region

#Region "Internal Base Class for Data Storage"
    ''' <summary> The place where all data saved in. </summary>
    Protected pdata As List(Of ObjectEntry) = New List(Of ObjectEntry)

    ''' <summary> Contains necessary data for a byte-array data. </summary>
    Protected Structure ObjectEntry
        Public format As FORMATETC
        Public medium As STGMEDIUM

        Public Sub New(ByVal f As FORMATETC, ByVal m As STGMEDIUM)
            format = f
            medium = m
        End Sub
    End Structure

    ''' <summary> Provide an accessor in order to access protected Data. </summary>
    Protected ReadOnly Property Data() As List(Of ObjectEntry)
        Get
            Return pdata
        End Get
    End Property
#End Region

#Region "IDataObject.DAdvise"
    ''' <summary> IDataObject.DAdvise implementation. </summary>
    ''' <param name="formatetc">The related FORMATETC</param>
    ''' <param name="advf">Advise Flags</param>
    ''' <param name="adviseSink">Callback when data has changed</param>
    ''' <param name="connection">(Output) The pointer to the value indicates success or unsuccess
    ''' to establishes a connection between a data object and an advise sink</param>
    Public Function DAdvise(ByRef pFormatetc As FORMATETC, ByVal advf As ADVF, ByVal adviseSink As IAdviseSink, ByRef connection As Integer) As Integer Implements ComTypes.IDataObject.DAdvise
        ' ThrowExceptionForHR always throws for this failure code, so the Return is never reached.
        Marshal.ThrowExceptionForHR(OLE_E_ADVISENOTSUPPORTED)
        Return CInt(Nothing)
    End Function

    ''' <summary> Destroys a notification previously created
    ''' by <see cref="M:DAdvise">DAdvise</see> method. </summary>
    ''' <param name="connection">The pointer to the value indicates success or unsuccess
    ''' to destroy a connection validated by <see cref="M:DAdvise">DAdvise</see> method. </param>
    Public Sub DUnadvise(ByVal connection As Integer) Implements ComTypes.IDataObject.DUnadvise
        Marshal.ThrowExceptionForHR(OLE_E_ADVISENOTSUPPORTED)
    End Sub
#End Region

#Region "IDataObject.EnumDAdvise"
    ''' <summary> Create an enumerator to enumerate the advisory connections that currently
    ''' exist for a data object. </summary>
    ''' <param name="enumAdvise">(Output) The pointer to the new enumerator object.</param>
    ''' <returns>Returns Marshal.ThrowExceptionForHR(OLE_E_ADVISENOTSUPPORTED).</returns>
    ''' <remarks>Method is not supported.</remarks>
    Public Function EnumDAdvise(ByRef enumAdvise As IEnumSTATDATA) As Integer Implements ComTypes.IDataObject.EnumDAdvise
        Marshal.ThrowExceptionForHR(OLE_E_ADVISENOTSUPPORTED)
        Return CInt(Nothing)
    End Function
#End Region

#Region "IDataObject.GetCanonicalFormatEtc"
    Public Function GetCanonicalFormatEtc(ByRef formatIn As FORMATETC, ByRef formatOut As FORMATETC) As Integer Implements ComTypes.IDataObject.GetCanonicalFormatEtc
        formatIn.ptd = IntPtr.Zero
        Marshal.ThrowExceptionForHR(E_NOTIMPL)
        Return CInt(Nothing)
    End Function
#End Region

#Region "IDataObject.GetData"
    ''' <summary> When overridden, gets data from a particular source. </summary>
    ''' <param name="format">A <see cref="T:System.Windows.Forms.DataFormats"/> format.</param>
    ''' <param name="medium">(Output)The storage medium that retrieve
    ''' from <see cref="T:System.Windows.Forms.IDataObject"/></param>
    Public Overridable Sub GetData(ByRef format As FORMATETC, ByRef medium As STGMEDIUM) Implements ComTypes.IDataObject.GetData
        ' Only device-independent data is served; any request naming a target device is rejected
        ' before the lookup.
        If format.ptd <> IntPtr.Zero Then
            Marshal.ThrowExceptionForHR(DV_E_DVTARGETDEVICE)
        End If

        ' IndexOf treats a requested lindex of -1 as matching any stored index, so the first entry
        ' of that format and aspect is returned.
        Dim index As Integer = IndexOf(format)

        If index < 0 Then
            Marshal.ThrowExceptionForHR(DV_E_FORMATETC)
        End If

        ' STGMEDIUM is a structure, so this copies the stored fields, but the handle or interface
        ' pointer inside is shared with the stored entry, not duplicated.
        medium = pData(index).medium

        Select Case medium.tymed
            Case TYMED.TYMED_ISTORAGE, TYMED.TYMED_ISTREAM
                ' The caller's ReleaseStgMedium releases a stream or storage pointer itself, so an
                ' extra reference keeps the stored one alive after the caller is done.
                Marshal.AddRef(medium.unionmember)

                medium.pUnkForRelease = Marshal.GetIUnknownForObject(Me)

                Marshal.Release(CType(medium.pUnkForRelease, IntPtr))
            Case Else
                medium.pUnkForRelease = Marshal.GetIUnknownForObject(Me)

                Marshal.Release(CType(medium.pUnkForRelease, IntPtr))
        End Select


        If format.cfFormat = MakecfFormat(ShellClipboardFormats.FileGroupDescriptorW) Then
        End If
    End Sub

    ''' <summary> When overridden, gets data from a particular source. The data will be 
    ''' stored in the medium. </summary> 
    ''' <param name="format">A <see cref="T:System.Windows.Forms.DataFormats"/> format.</param>
    ''' <param name="medium">(Output)The storage medium that retrieve
    ''' from <see cref="T:System.Windows.Forms.IDataObject"/></param>
    ''' <remarks>No support.</remarks>
    Public Overridable Sub GetDataHere(ByRef format As FORMATETC, ByRef medium As STGMEDIUM) Implements ComTypes.IDataObject.GetDataHere
        Marshal.ThrowExceptionForHR(E_NOTIMPL)
        If format.ptd <> IntPtr.Zero Then
            Marshal.ThrowExceptionForHR(DV_E_DVTARGETDEVICE)
        End If

        If format.tymed <> medium.tymed Then
            Marshal.ThrowExceptionForHR(DV_E_TYMED)
        End If

        If format.tymed <> TYMED.TYMED_ENHMF AndAlso _
           format.tymed <> TYMED.TYMED_FILE AndAlso _
           format.tymed <> TYMED.TYMED_GDI AndAlso _
           format.tymed <> TYMED.TYMED_HGLOBAL AndAlso _
           format.tymed <> TYMED.TYMED_ISTORAGE AndAlso _
           format.tymed <> TYMED.TYMED_ISTREAM AndAlso _
           format.tymed <> TYMED.TYMED_MFPICT Then
            Marshal.ThrowExceptionForHR(DV_E_TYMED)
        End If

        Dim index As Integer = IndexOf(format)
        If index < 0 Then
            Marshal.ThrowExceptionForHR(DV_E_FORMATETC)
        End If

        Select Case medium.tymed  'Type of data medium
            Case TYMED.TYMED_ISTORAGE 'Storage 
            Case TYMED.TYMED_ISTREAM  'Stream 
            Case TYMED.TYMED_FILE 'File 
            Case Else
                Marshal.ThrowExceptionForHR(DV_E_TYMED)
        End Select

        medium.unionmember = DuplicateData(pData(index).medium, pData(index).format)
        medium.tymed = pData(index).medium.tymed
        medium.pUnkForRelease = pData(index).medium.pUnkForRelease
    End Sub
#End Region

#Region "IDataObject.QueryGetData"
    ''' <summary> Determines whether the data object is capable of rendering the data
    ''' described in the FORMATETC structure. </summary>
    ''' <param name="format">A <see cref="T:System.Windows.Forms.DataFormats"/> format</param>
    ''' <returns>Returns a 32-bit value - 0(S_OK) indicates success, or an error value.</returns>
    Public Overridable Function QueryGetData(ByRef format As FORMATETC) As Integer Implements ComTypes.IDataObject.QueryGetData
        ' Errors are returned rather than thrown, so callers can test a format before calling
        ' GetData.
        If format.ptd <> IntPtr.Zero Then
            Return DV_E_DVTARGETDEVICE
        End If

        For i As Integer = 0 To pData.Count - 1
            If pData(i).format.cfFormat = format.cfFormat Then
                If pData(i).format.dwAspect = format.dwAspect Then
                    ' Same lindex wildcard rule as IndexOf.
                    If pData(i).format.lindex = format.lindex Or format.lindex = -1 Then
                        If (pData(i).format.tymed And format.tymed) Then
                            Return S_OK
                        Else
                            Return DV_E_TYMED
                        End If
                    End If
                End If
            End If
        Next

        Return DV_E_FORMATETC
    End Function
#End Region

#Region "IDataObject.SetData"
    ''' <summary> Stores data in the DataObject when the class implemented IDataObject. </summary>
    ''' <param name="format">A <see cref="T:System.Windows.Forms.DataFormats"/> format.</param>
    ''' <param name="medium">The <see cref="T:System.Runtime.InteropServices.ComTypes.STGMEDIUM"/> object to set to the specified data format.</param>
    ''' <param name="release">True if the data object takes ownership of the medium.</param>
    Public Overridable Sub SetData(ByRef format As FORMATETC, ByRef medium As STGMEDIUM, ByVal release As Boolean) Implements ComTypes.IDataObject.SetData
        If format.ptd <> IntPtr.Zero Then
            Marshal.ThrowExceptionForHR(DV_E_DVTARGETDEVICE)
        End If

        ' The medium must carry exactly the one type the format names. Combined flags are then
        ' rejected by the list below.
        If format.tymed <> medium.tymed Then
            Marshal.ThrowExceptionForHR(DV_E_TYMED)
        End If

        ' Only single storage types are accepted; TYMED_NULL and combined flags fail here.
        If format.tymed <> TYMED.TYMED_ENHMF AndAlso _
           format.tymed <> TYMED.TYMED_FILE AndAlso _
           format.tymed <> TYMED.TYMED_GDI AndAlso _
           format.tymed <> TYMED.TYMED_HGLOBAL AndAlso _
           format.tymed <> TYMED.TYMED_ISTORAGE AndAlso _
           format.tymed <> TYMED.TYMED_ISTREAM AndAlso _
           format.tymed <> TYMED.TYMED_MFPICT Then
            Marshal.ThrowExceptionForHR(DV_E_TYMED)
        End If

        ' A matching entry is replaced. Its medium is released first so the old handle is not
        ' leaked. With lindex -1 this replaces the first entry of the format whatever its index.
        Dim i As Integer = IndexOf(format)
        Dim copy As STGMEDIUM

        If i >= 0 Then
            ReleaseStgMedium((pData(i).medium))
            pData.RemoveAt(i)
        End If

        ' With release set, ownership passes to the list. The medium is freed later by
        ' ReleaseStgMedium on replacement, removal or Dispose.
        If release Then
            pData.Add(New ObjectEntry(format, medium))
        Else
            ' Without release, the caller keeps its medium, so a duplicate is stored. If
            ' duplication fails, DuplicateData throws and nothing is added, though any replaced
            ' entry is already gone.
            copy.tymed = medium.tymed
            copy.unionmember = DuplicateData(medium, format)
            copy.pUnkForRelease = Nothing

            ' The copy owns its duplicated handle, so ReleaseStgMedium frees it directly.

            pData.Add(New ObjectEntry(format, copy))
        End If

    End Sub
#End Region

#Region "IDataObject.EnumFormatEtc"
    ''' <summary> When implemented by a class, creates an object that can
    ''' be used to enumerate the current data object's formats. </summary>
    ''' <param name="direction">One of the <see cref="T:System.Windows.Forms.DataObject"/> enumerator.</param>
    ''' <returns>An object that enumerates an array of <see cref="T:System.Windows.Forms.DataFormats.Format"/> objects.</returns>
    Public Overridable Function EnumFormatEtc(ByVal direction As DATADIR) As IEnumFORMATETC Implements ComTypes.IDataObject.EnumFormatEtc
        Return New _EnumFormatEtc(Me, direction, 0)
    End Function
#End Region

#Region "IEnumFORMATETC Implementation"
    ''' <summary> When implemented by a class,  enumerates an array of <see cref="T:System.Windows.Forms.DataFormats.Format"/> objects.
    ''' </summary>
    Public Class _EnumFormatEtc : Implements IEnumFORMATETC

        Private powner As DataObject
        Private pdirection As DATADIR
        Private pindex As Integer

        Friend Sub New(ByVal owner As DataObject, ByVal direction As DATADIR, ByVal index As Integer)
            powner = owner
            pdirection = direction
            pindex = index
        End Sub

        Public Sub Clone(ByRef newEnum As IEnumFORMATETC) Implements IEnumFORMATETC.Clone
            ' The clone starts at the current position and then moves independently.
            newEnum = New _EnumFormatEtc(powner, pdirection, pindex)
        End Sub

        Public Function [Reset]() As Integer Implements IEnumFORMATETC.Reset
            pindex = 0
            Return CInt(Nothing)
        End Function

        ''' <summary>
        ''' The count is clamped to what remains. With 5 entries, pindex 3 and celt 4, two formats
        ''' are copied and S_FALSE is returned.
        ''' </summary>
        Public Function [Next](ByVal celt As Integer, ByVal rgelt() As FORMATETC, ByVal pceltFetched() As Integer) As Integer Implements IEnumFORMATETC.Next
            Dim copied As Integer
            If pindex + celt > powner.Data.Count Then
                copied = powner.Data.Count - pindex
            Else
                copied = celt
            End If

            ' At the end nothing is written and S_FALSE is returned.
            If copied = 0 Then
                Return S_FALSE
            End If

            Dim entry As FORMATETC
            For i As Integer = 0 To copied - 1
                entry = powner.Data(pindex + i).format
                rgelt(i) = entry
            Next

            pindex += copied

            ' pceltFetched is optional; when present, the count goes in its first element.
            If pceltFetched IsNot Nothing Then
                pceltFetched(0) = copied
            End If

            If copied <> celt Then
                Return S_FALSE
            End If

            Return S_OK
        End Function

        Public Function Skip(ByVal celt As Integer) As Integer Implements IEnumFORMATETC.Skip
            If pindex + celt > powner.Data.Count Then
                Return S_FALSE
            End If

            pindex += celt
            Return S_OK
        End Function
    End Class
#End Region

#Region "Static members"
    ''' <summary> Translate the given FORMATETC into string. </summary>
    Private Shared Function FormatToString(ByVal format As FORMATETC) As String
        ' cfFormat is a 16-bit signed value, so registered ids above 32767 arrive negative. Adding
        ' 65536 restores them, for example -16384 becomes 49152.
        Dim id As Integer
        If format.cfFormat < 0 Then
            id = format.cfFormat + 65536
        Else
            id = format.cfFormat
        End If

        Dim str As String = DataFormats.GetFormat(id).Name & "(" & id.ToString() & ") / "

        If format.dwAspect And DVASPECT.DVASPECT_CONTENT Then
            str += "CONTENT "
        End If
        If format.dwAspect And DVASPECT.DVASPECT_DOCPRINT Then
            str += "DOCPRINT "
        End If
        If format.dwAspect And DVASPECT.DVASPECT_ICON Then
            str += "ICON "
        End If
        If format.dwAspect And DVASPECT.DVASPECT_THUMBNAIL Then
            str += "THUMBNAIL "
        End If

        ' Produces text such as "Text(1) / CONTENT / -1 HGLOBAL ".
        str += ("/ " & format.lindex.ToString()) + " "

        If format.tymed And TYMED.TYMED_ENHMF Then
            str += "ENHMF "
        End If
        If format.tymed And TYMED.TYMED_FILE Then
            str += "FILE "
        End If
        If format.tymed And TYMED.TYMED_GDI Then
            str += "GDI "
        End If
        If format.tymed And TYMED.TYMED_HGLOBAL Then
            str += "HGLOBAL "
        End If
        If format.tymed And TYMED.TYMED_ISTORAGE Then
            str += "ISTORAGE "
        End If
        If format.tymed And TYMED.TYMED_ISTREAM Then
            str += "ISTREAM "
        End If
        If format.tymed And TYMED.TYMED_MFPICT Then
            str += "MFPICT "
        End If
        If format.tymed = TYMED.TYMED_NULL Then
            str += "NULL "
        End If

        Return str
    End Function

    ''' <summary> Converts the clipboard format name as cfFormat value. </summary>
    ''' <param name="format">the clipboard format name.</param>
    ''' <returns>cfFormat value for FormatETC.</returns>
    Public Shared Function MakecfFormat(ByVal format As String) As Short
        ' DataFormats.GetFormat registers the name as a new clipboard format when it is not
        ' already known.
        Dim df As DataFormats.Format = DataFormats.GetFormat(format)
        ' Reverse of the mapping in FormatToString: 49152 becomes -16384, keeping the same 16-bit
        ' pattern that Windows uses.
        If (df.Id > 32767) Then
            Return CShort(df.Id - 65536)
        End If
        Return CShort(df.Id)
    End Function
#End Region

#Region "IO Pipe feature"
    ''' <summary> When overridden in a derived class, gets or sets a value
    ''' that indicates whether asynchronous data transfer is supported. </summary>
    Public Property AsyncSupported() As Boolean
        Get
            Return pAsyncSupported
        End Get
        Set(ByVal value As Boolean)
            pAsyncSupported = value
        End Set
    End Property

    ''' <summary> When overridden in a derived class, determining if an
    ''' asynchronous data is in transfer. </summary>
    Public ReadOnly Property IsInOperation() As Boolean
        Get
            Dim result As Boolean
            InOperation(result)
            Return result
        End Get
    End Property

    ''' <summary> Retrieves current mode of supporting asynchronous data transfer.</summary>
    ''' <param name="pfIsOpAsync">The current asynchronous mode.</param>
    Public Sub GetAsyncMode(ByRef pfIsOpAsync As Boolean) Implements IAsyncOperation.GetAsyncMode
        pfIsOpAsync = AsyncSupported
    End Sub

    ''' <summary> Sets a value to indicates whether asynchronous data is supported.</summary>
    ''' <param name="fDoOpAsync">The new asynchronous mode.</param>
    Public Sub SetAsyncMode(ByVal fDoOpAsync As Boolean) Implements IAsyncOperation.SetAsyncMode
        AsyncSupported = fDoOpAsync
    End Sub

    ''' <summary><para> Called by the data provider to notify the underlieing IDataObject object
    ''' that an asynchronous data transfer is starting.</para>
    ''' <para>This method raise the <see cref="E:AsyncOperationStart">AsyncOperationStart</see>
    ''' event.</para></summary>
    ''' <param name="pbcReserved">A pointer to a Bind Context object.</param>
    Public Sub StartOperation(ByVal pbcReserved As IntPtr) Implements IAsyncOperation.StartOperation
        ' The lock guards only the flag. The event is raised after it is released, so a blocking
        ' handler does not hold up InOperation on other threads.
        SyncLock pInOperationLock
            pInOperation = True
        End SyncLock
        RaiseEvent AsyncOperationStart(Me, EventArgs.Empty)
    End Sub

    ''' <summary><para> Notifies the underlieing IDataObject object that an asynchronous data transfer has ended. </para>
    ''' <para>And raises <see cref="E:AsyncOperationFinished">AsyncOperationFinished</see> event.</para></summary>
    ''' <param name="hResult">The return value from the asynchronous data transfer.</param>
    ''' <param name="pbcReserved">A pointer to a Bind Context object.</param>
    ''' <param name="dwEffects">A DWORD value of the data transfer effects.</param>
    ''' <remarks>This method is called by the data consumer (or provider)
    ''' to notify the underlying data object that an asynchronous data transfer has ended.</remarks>
    Public Sub EndOperation(ByVal hResult As IntPtr, ByVal pbcReserved As IntPtr, ByVal dwEffects As Integer) Implements IAsyncOperation.EndOperation
        SyncLock pInOperationLock
            pInOperation = False
        End SyncLock
        ' hResult and dwEffects reach handlers unchanged; the effect integer is converted to
        ' DragDropEffects as it stands.
        RaiseEvent AsyncOperationFinished(Me, New AsyncOperationFinishedEventArgs(hResult, dwEffects))
    End Sub

    ''' <summary> Retrieves a Boolean value that indicates whether an asynchronous data is being transferred.</summary>
    ''' <param name="pfInAsyncOp">(Output) The retrieved value.</param>
    Public Sub InOperation(ByRef pfInAsyncOp As Boolean) Implements IAsyncOperation.InOperation
        SyncLock pInOperationLock
            pfInAsyncOp = pInOperation
        End SyncLock
    End Sub
#End Region

#Region "Data Manipulation"
    ''' <summary> Removes item with the <paramref name="format"/> from
    ''' DataObject. Null reference would be ignored. </summary>
    ''' <param name="format">The format of the data would be removed.</param>
    ''' <returns>True for removed; False for no-operated.</returns>
    Public Function Remove(ByVal format As FORMATETC) As Boolean
        Dim index As Integer = IndexOf(format)
        If index >= 0 Then
            RemoveAt(index)
            Return True
        End If
        Return False
    End Function

    ''' <summary> Removes item at specified index from DataObject. Null reference would be ignored. </summary>
    ''' <param name="i">Index of entry to be removed.</param>
    Public Sub RemoveAt(ByVal i As Integer)
        ' An invalid index throws on the list access before anything is released.
        ReleaseStgMedium(pData(i).medium)
        pData.RemoveAt(i)
    End Sub

    Public Sub SetAnsiText(ByVal str As String, Optional ByVal index As Integer = -1)
        Dim format As FORMATETC
        format.lindex = index
        format.dwAspect = DVASPECT.DVASPECT_CONTENT
        format.tymed = TYMED.TYMED_HGLOBAL
        format.cfFormat = MakecfFormat(DataFormats.Text)

        Dim medium As STGMEDIUM
        medium.tymed = TYMED.TYMED_HGLOBAL
        ' A null string gives a zero handle, which is stored as it is.
        medium.unionmember = Marshal.StringToHGlobalAnsi(str)
        medium.pUnkForRelease = Nothing

        SetData(format, medium, True)
    End Sub

    Public Sub SetText(ByVal str As String)
        Dim format As FORMATETC
        format.lindex = -1
        format.dwAspect = DVASPECT.DVASPECT_CONTENT
        format.tymed = TYMED.TYMED_HGLOBAL
        ' Only the UnicodeText format is set; no ANSI copy is stored.
        format.cfFormat = MakecfFormat(DataFormats.UnicodeText)

        Dim medium As STGMEDIUM
        medium.tymed = TYMED.TYMED_HGLOBAL
        medium.unionmember = Marshal.StringToHGlobalUni(str)
        medium.pUnkForRelease = Nothing

        SetData(format, medium, True)
    End Sub

    Public Sub SetText(ByVal strs() As String)
        ' Lines are joined with CR LF, so {"a","b"} becomes "a" CR LF "b".
        Me.SetText(String.Join(vbNewLine, strs))
    End Sub

    Public Sub SetUri(ByVal uri As Uri)
        Dim format As FORMATETC
        format.lindex = -1
        format.dwAspect = DVASPECT.DVASPECT_CONTENT
        format.tymed = TYMED.TYMED_HGLOBAL
        format.cfFormat = MakecfFormat("UniformResourceLocatorW")

        Dim medium As STGMEDIUM
        medium.tymed = TYMED.TYMED_HGLOBAL
        ' AbsoluteUri throws for a relative Uri.
        medium.unionmember = Marshal.StringToHGlobalUni(uri.AbsoluteUri)
        medium.pUnkForRelease = Nothing

        SetData(format, medium, True)
    End Sub

    Public Sub SetFileDropList(ByVal paths As System.Collections.Specialized.StringCollection)
        ' An empty collection gives an empty array, which still produces a valid, empty list.
        Dim strings(paths.Count - 1) As String
        paths.CopyTo(strings, 0)
        SetFileDropList(strings)
    End Sub

    Public Sub SetFileDropList(ByVal paths() As String)

        Dim dropfile As DropFiles
        ' pFiles is the byte offset from the block start to the path list, which begins right
        ' after the header.
        dropfile.pFiles = Marshal.SizeOf(dropfile)
        dropfile.pt = New POINTL()
        dropfile.fNC = 0
        ' Marks the path list as UTF-16, matching the encoding used below.
        dropfile.fWide = 1

        ' Each path ends in a null and one more null ends the list. {"a","b"} becomes "a\0b\0\0",
        ' 10 bytes.
        Dim pathdata As Byte() = Encoding.Unicode.GetBytes(String.Join(vbNullChar, paths) & vbNullChar & vbNullChar)

        Dim format As FORMATETC
        Dim medium As STGMEDIUM

        ' Header and paths share one block because the whole block is handed over as a single
        ' HGLOBAL.
        Dim pDropFile As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(dropfile) + pathdata.Length)
        Marshal.StructureToPtr(dropfile, pDropFile, False)
        Marshal.Copy(pathdata, 0, New IntPtr(pDropFile.ToInt64() + Marshal.SizeOf(dropfile)), pathdata.Length)

        format.lindex = -1
        format.dwAspect = DVASPECT.DVASPECT_CONTENT
        format.tymed = TYMED.TYMED_HGLOBAL
        format.cfFormat = MakecfFormat(DataFormats.FileDrop)

        medium.tymed = TYMED.TYMED_HGLOBAL
        medium.unionmember = pDropFile
        medium.pUnkForRelease = Nothing

        SetData(format, medium, True)
    End Sub
#End Region

#Region "File Descriptor Support"
    Protected pFileDescriptors As New List(Of FileDescriptor)

    Public Sub AddFileDescriptor(ByVal fd As FileDescriptor, ByVal stream As IStream)
        Dim format As FORMATETC
        format.cfFormat = MakecfFormat("FileContents")
        format.dwAspect = DVASPECT.DVASPECT_CONTENT
        format.tymed = TYMED.TYMED_ISTREAM
        ' The stream's index equals the descriptor's position in the group, so the first file
        ' added is 0, the second 1.
        format.lindex = pFileDescriptors.Count

        Dim medium As STGMEDIUM
        medium.tymed = TYMED.TYMED_ISTREAM
        medium.pUnkForRelease = Nothing
        ' A null stream is stored as a zero pointer.
        If stream Is Nothing Then medium.unionmember = IntPtr.Zero Else medium.unionmember = Marshal.GetIUnknownForObject(stream)

        ' Stored before the descriptor is added, so Count still equals this file's index.
        SetData(format, medium, True)

        pFileDescriptors.Add(fd)

        ' Block layout is a 4-byte count followed by the packed descriptors. With 3 descriptors of
        ' size S the block is 4 + 3S bytes and descriptor i starts at 4 + i*S.
        Dim pFiles As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(fd) * pFileDescriptors.Count + 4)
        Marshal.WriteInt32(pFiles, 0, pFileDescriptors.Count)

        For i As Integer = 0 To pFileDescriptors.Count - 1
            Dim fdo As Object = pFileDescriptors(i)
            Marshal.StructureToPtr(fdo, New IntPtr(pFiles.ToInt64() + Marshal.SizeOf(fd) * i + 4), False)
        Next

        ' lindex -1 makes SetData replace the previous group descriptor, so each call leaves one
        ' group listing every file added so far.
        format.lindex = -1
        format.dwAspect = DVASPECT.DVASPECT_CONTENT
        format.tymed = TYMED.TYMED_HGLOBAL
        format.cfFormat = MakecfFormat(ShellClipboardFormats.FileGroupDescriptorW)
        medium.tymed = TYMED.TYMED_HGLOBAL
        medium.unionmember = pFiles
        medium.pUnkForRelease = Nothing
        SetData(format, medium, True)
    End Sub

    Public Sub ResetFileDescriptor()
        ' Cleared first so the next AddFileDescriptor starts again at index 0.
        pFileDescriptors.Clear()

        Dim format As FORMATETC

        format.cfFormat = MakecfFormat(ShellClipboardFormats.FileContents)
        format.dwAspect = DVASPECT.DVASPECT_CONTENT
        format.tymed = TYMED.TYMED_ISTREAM
        ' lindex -1 lets Remove match any index. Each pass removes one FileContents entry until
        ' none is left.
        format.lindex = -1

        Do
        Loop Until Not Remove(format)

        format.cfFormat = MakecfFormat(ShellClipboardFormats.FileGroupDescriptorW)
        format.dwAspect = DVASPECT.DVASPECT_CONTENT
        format.tymed = TYMED.TYMED_HGLOBAL
        format.lindex = -1

        Do
        Loop Until Not Remove(format)

        ' The ANSI group is also removed, which covers one stored through SetData directly.
        format.cfFormat = MakecfFormat(ShellClipboardFormats.FileGroupDescriptor)
        format.dwAspect = DVASPECT.DVASPECT_CONTENT
        format.tymed = TYMED.TYMED_HGLOBAL
        format.lindex = -1

        Do
        Loop Until Not Remove(format)
    End Sub
#End Region

#Region "Drag & Drop Effect"

    ''' <summary> Get the DWORD value of performed drop effect from ShellClipboardFormats.PerformedDropEffect. </summary>
    ''' <returns>A DragDropEffects value of performed drop effect from 
    ''' ShellClipboardFormats.PerformedDropEffect.</returns>
    Public Function GetPerformedDropEffect() As DragDropEffects
        Dim format As New FORMATETC
        format.lindex = -1
        format.dwAspect = DVASPECT.DVASPECT_CONTENT
        format.tymed = TYMED.TYMED_HGLOBAL
        format.cfFormat = MakecfFormat(ShellClipboardFormats.PerformedDropEffect)

        Dim medium As New STGMEDIUM() : Dim result As Integer

        ' The check comes first so a missing format returns 0 (None) instead of throwing.
        If QueryGetData(format) = S_OK Then
            ' Any failure below is swallowed and the result stays 0.
            Try
                GetData(format, medium)
                If medium.unionmember <> IntPtr.Zero Then
                    result = Marshal.ReadInt32(medium.unionmember, 0)
                Else
                    result = 0
                End If
                ReleaseStgMedium(medium)
            Catch ex As Exception
            End Try
        End If
        Return CType(result, DragDropEffects)
    End Function

    Public Function GetDropDesctiption() As DropDesctiption
        Dim format As New FORMATETC
        format.lindex = -1
        format.dwAspect = DVASPECT.DVASPECT_CONTENT
        format.tymed = TYMED.TYMED_HGLOBAL
        format.cfFormat = MakecfFormat(ShellClipboardFormats.DropDescription)

        Dim medium As New STGMEDIUM() : Dim result As DropDesctiption

        ' When the format is absent, the default structure is returned.
        If QueryGetData(format) = S_OK Then
            Try
                GetData(format, medium)
                If medium.unionmember <> IntPtr.Zero Then
                    Dim i As Integer = GlobalSize(medium.unionmember)
                    ' Read layout: a 32-bit type at byte 0, message bytes 4 to 523, insert bytes
                    ' 524 to 1043.
                    Dim buf(1043) As Byte
                    Marshal.Copy(medium.unionmember, buf, 0, buf.Length)
                    result.type = BitConverter.ToInt32(buf, 0)
                    result.szMessage = Encoding.Unicode.GetString(buf, 4, 520)
                    result.szInsert = Encoding.Unicode.GetString(buf, 524, 520)
                    ReleaseStgMedium(medium)
                Else
                    ' A zero handle returns the default structure, with empty fields.
                    Return Nothing
                End If
            Catch ex As Exception
            End Try
        End If
        Return result
    End Function

    ''' <summary> Get the DWORD value of performed drop effect from ShellClipboardFormats.LogicalPerformedDropEffect. </summary>
    ''' <returns>A DragDropEffects value of performed drop effect from 
    ''' ShellClipboardFormats.LogicalPerformedDropEffect.</returns>
    Public Function GetLogicalPerformedDropEffect() As DragDropEffects
        Dim format As New FORMATETC
        format.lindex = -1
        format.dwAspect = DVASPECT.DVASPECT_CONTENT
        format.tymed = TYMED.TYMED_HGLOBAL
        format.cfFormat = MakecfFormat(ShellClipboardFormats.LogicalPerformedDropEffect)

        Dim medium As New STGMEDIUM() : Dim result As Integer

        If QueryGetData(format) = S_OK Then
            Try
                GetData(format, medium)
                If medium.unionmember <> IntPtr.Zero Then
                    result = Marshal.ReadInt32(medium.unionmember, 0)
                    If result > 4 Then result = Marshal.ReadInt32(New IntPtr(result), 0)
                Else
                    result = 0
                End If
                ReleaseStgMedium(medium)
            Catch ex As Exception
            End Try
        End If
        Return CType(result, DragDropEffects)
    End Function
#End Region

#Region "Tool Methods"
    ''' <summary>
    ''' Matching rules shared by GetData, SetData and Remove; QueryGetData repeats them inline and
    ''' the two must stay in step.
    ''' </summary>
    Protected Function IndexOf(ByVal format As FORMATETC) As Integer
        For i As Integer = 0 To Data.Count - 1
            If Data(i).format.cfFormat = format.cfFormat Then
                If Data(i).format.dwAspect = format.dwAspect Then
                    ' A request with lindex -1 matches any stored index; a stored -1 matches only
                    ' a -1 request.
                    If Data(i).format.lindex = format.lindex Or format.lindex = -1 Then
                        ' TYMED values are bit flags, so one shared bit is enough: a request for
                        ' HGLOBAL|ISTREAM matches a stored HGLOBAL entry. The first entry that
                        ' matches on format, aspect and index decides the result.
                        If (Data(i).format.tymed And format.tymed) Then
                            Return i
                        Else
                            Return -1
                        End If
                    End If
                End If
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Returns a new handle or interface pointer that the caller owns; the source medium is left
    ''' untouched.
    ''' </summary>
    Protected Shared Function DuplicateData(ByVal medium As STGMEDIUM, ByVal format As FORMATETC) As IntPtr
        Dim rValue As IntPtr

        Select Case medium.tymed
            Case TYMED.TYMED_ENHMF
                rValue = OleDuplicateData(medium.unionmember, format.cfFormat, 0)
            Case TYMED.TYMED_FILE
                rValue = OleDuplicateData(medium.unionmember, format.cfFormat, 0)
            Case TYMED.TYMED_GDI
                rValue = OleDuplicateData(medium.unionmember, format.cfFormat, 0)
            Case TYMED.TYMED_HGLOBAL
                rValue = OleDuplicateData(medium.unionmember, format.cfFormat, 0)
            Case TYMED.TYMED_ISTORAGE
                rValue = OleDuplicateData(medium.unionmember, format.cfFormat, 0)
            ' Streams are cloned rather than passed to OleDuplicateData. The clone reads the same
            ' bytes through its own seek pointer.
            Case TYMED.TYMED_ISTREAM
                Dim oldStream, newStream As IStream

                newStream = Nothing

                oldStream = DirectCast(Marshal.GetTypedObjectForIUnknown(medium.unionmember, _
                  GetType(IStream)), IStream)

                oldStream.Clone(newStream)

                ' GetIUnknownForObject returns a counted reference, which the stored medium now
                ' owns.
                rValue = Marshal.GetIUnknownForObject(newStream)
            Case TYMED.TYMED_MFPICT
                rValue = OleDuplicateData(medium.unionmember, format.cfFormat, 0)
        End Select

        ' rValue starts as zero, so a failed duplication or a storage type not listed above, such
        ' as TYMED_NULL, ends in an exception.
        If rValue = IntPtr.Zero Then
            Throw New Exception
        End If

        Return rValue
    End Function

#End Region
End Class
