Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices.ComTypes
Imports Marshal = System.Runtime.InteropServices.Marshal
Imports Valrador.COM
Imports Valrador.Net
Imports System.IO

''' <summary>
''' Presents a remote WebDAV resource to COM as a read-only IStream. The constructor only records
''' the resource, the client and a STATSTG snapshot of name, size and times. The first Read opens
''' the server stream through the client's OpenRead, and later Reads continue it until it reports
''' end of data. The write, seek, size, lock, commit, revert and copy members throw E_NOTIMPL. A
''' failed open or read, Dispose or ComDispose, and CloseFromManage while a stream is open all close
''' the stream under pLock and make every later Read throw STG_E_ACCESSDENIED.
''' </summary>
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class OleWebDAVStream
    Implements IStream
    Implements ICOMDisposeCheckable
    Implements IDisposable

#Region "Enums"
    <Flags()> _
    Private Enum LOCKTYPE
        LOCK_WRITE = 1
        LOCK_EXCLUSIVE = 2 '実装しない
        LOCK_ONLYONCE = 4 '実装しない
    End Enum

    ''' <summary>
    ''' Values Stat matches against grfStatFlag; a combination such as 3 matches none of them.
    ''' </summary>
    Private Enum STATFLAG
        STATFLAG_DEFAULT = 0
        STATFLAG_NONAME = 1
        STATFLAG_NOOPEN = 2
    End Enum
#End Region

#Region "Fields"
    Private Const E_NOTIMPL As Integer = &H80004001
    Private Const STG_E_INVALIDPOINTER As Integer = -2147287031
    Private Const STG_E_ACCESSDENIED As Integer = -2147287035
    Private Const S_OK As Integer = 0
    Private Const S_FALSE As Integer = 1

    ''' <summary>
    ''' Nothing until the first Read opens it, and Nothing again after end of data, a failure or a
    ''' close.
    ''' </summary>
    Private pStream As Stream
    Private pName As String
    Private pResourceInfo As DavResourceInfo

    ''' <summary>
    ''' Running total of bytes handed out by Read.
    ''' </summary>
    Private pSeekPointer As Long
    ''' <summary>
    ''' Once True, every Read reports 0 bytes and throws STG_E_ACCESSDENIED; nothing in this class
    ''' sets it back.
    ''' </summary>
    Private pCloseForcibly As Boolean
    ''' <summary>
    ''' Set at end of data; later Reads report 0 bytes without error, which is how IStream signals
    ''' the end.
    ''' </summary>
    Private pFinished As Boolean
    Private pStatstg As STATSTG
    ''' <summary>
    ''' Read, Dispose and CloseFromManage all take this lock, so the network stream cannot be closed
    ''' in the middle of a Read.
    ''' </summary>
    Private pLock As New Object
    Private pClient As WebDAVClient

    Private Const groupname As String = "UpDownOLE"
#End Region

#Region "Constractors"
    ''' <summary>
    ''' No request is sent here; the size and times that Stat reports are taken from ri once, at
    ''' construction.
    ''' </summary>
    Public Sub New(ByVal ri As DavResourceInfo, ByVal name As String, ByVal client As WebDAVClient)
        pResourceInfo = ri
        pName = name
        pStream = Nothing '遅延オープンするため、ここでは初期化しない
        pSeekPointer = 0
        pCloseForcibly = False
        pFinished = False
        pClient = client

        pStatstg.type = 2 'STGTY_STREAM
        pStatstg.pwcsName = pName
        pStatstg.cbSize = pResourceInfo.GetContentLength
        pStatstg.mtime = ToFileTime(pResourceInfo.MappedLastModifiedTime)
        pStatstg.ctime = ToFileTime(pResourceInfo.MappedCreationTime)
        ' Access time reuses the last-modified time.
        pStatstg.atime = ToFileTime(pResourceInfo.MappedLastModifiedTime)
        pStatstg.grfMode = 0
        pStatstg.grfLocksSupported = 0
        pStatstg.clsid = Guid.Empty
        pStatstg.grfStateBits = 0
        pStatstg.reserved = 0
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property Client() As WebDAVClient
        Get
            Return pClient
        End Get
    End Property

    Public ReadOnly Property ResourceInfo() As DavResourceInfo
        Get
            Return pResourceInfo
        End Get
    End Property
#End Region

#Region "IStream member(not implemented if writing"
    Public Sub LockRegion(ByVal libOffset As Long, ByVal cb As Long, ByVal dwLockType As Integer) Implements IStream.LockRegion
        Marshal.ThrowExceptionForHR(E_NOTIMPL)
    End Sub

    Public Sub UnlockRegion(ByVal libOffset As Long, ByVal cb As Long, ByVal dwLockType As Integer) Implements IStream.UnlockRegion
        Marshal.ThrowExceptionForHR(E_NOTIMPL)
    End Sub

    Public Sub Write(ByVal pv() As Byte, ByVal cb As Integer, ByVal pcbWritten As IntPtr) Implements IStream.Write
        Marshal.ThrowExceptionForHR(E_NOTIMPL)
    End Sub

    Public Sub Commit(ByVal grfCommitFlags As Integer) Implements IStream.Commit
        Marshal.ThrowExceptionForHR(E_NOTIMPL)
    End Sub

    Public Sub Revert() Implements IStream.Revert
        Marshal.ThrowExceptionForHR(E_NOTIMPL)
    End Sub

    Public Sub Seek(ByVal dlibMove As Long, ByVal dwOrigin As Integer, ByVal plibNewPosition As IntPtr) Implements IStream.Seek
        Marshal.ThrowExceptionForHR(E_NOTIMPL)
    End Sub

    Public Sub SetSize(ByVal libNewSize As Long) Implements IStream.SetSize
        Marshal.ThrowExceptionForHR(E_NOTIMPL)
    End Sub

    Public Sub CopyTo(ByVal pstm As IStream, ByVal cb As Long, ByVal pcbRead As IntPtr, ByVal pcbWritten As IntPtr) Implements IStream.CopyTo
        Marshal.ThrowExceptionForHR(E_NOTIMPL)
    End Sub

    ''' <summary>
    ''' The clone shares the resource info and client but opens its own network stream on its first
    ''' Read, so it starts from byte 0 rather than at this stream's position.
    ''' </summary>
    Public Sub Clone(ByRef ppstm As IStream) Implements IStream.Clone
        ppstm = New OleWebDAVStream(pResourceInfo, pName, pClient)
    End Sub

    ''' <summary>
    ''' Only STATFLAG_DEFAULT copies the name; STATFLAG_NONAME leaves the caller's pwcsName as
    ''' passed, and STATFLAG_NOOPEN or any other value throws before any field is filled.
    ''' </summary>
    Public Sub Stat(ByRef statstg As STATSTG, ByVal grfStatFlag As Integer) Implements IStream.Stat
        Select Case grfStatFlag
            Case STATFLAG.STATFLAG_DEFAULT
                statstg.pwcsName = pStatstg.pwcsName
            Case STATFLAG.STATFLAG_NONAME
            Case STATFLAG.STATFLAG_NOOPEN
                Marshal.ThrowExceptionForHR(STG_E_INVALIDPOINTER)
            Case Else
                Marshal.ThrowExceptionForHR(STG_E_INVALIDPOINTER)
        End Select

        statstg.type = pStatstg.type
        statstg.cbSize = pStatstg.cbSize
        statstg.mtime = pStatstg.mtime
        statstg.ctime = pStatstg.ctime
        statstg.atime = pStatstg.atime
        statstg.grfMode = 0
        statstg.grfLocksSupported = 0
        statstg.clsid = Guid.Empty
        statstg.grfStateBits = 0
        statstg.reserved = 0
    End Sub

    ''' <summary>
    ''' DateTime.ToFileTime gives 100-ns ticks since 1601 UTC, and shifts split them into halves.
    ''' Shifting left then arithmetically right sign-extends bit 31, so CInt cannot overflow: ticks
    ''' &amp;H180000000 give high 1 and low -2147483648 (&amp;H80000000).
    ''' </summary>
    Private Function ToFileTime(ByVal time As DateTime) As FILETIME
        Dim ft64 As Long = time.ToFileTime
        Dim ft As FILETIME
        ft.dwHighDateTime = CInt((ft64 >> 32))
        ft.dwLowDateTime = CInt(((ft64 << 32) >> 32))
        Return ft
    End Function
#End Region

#Region "IStream member(only implemented if reading)"
    Public Sub Read(ByVal pv() As Byte, ByVal cb As Integer, ByVal pcbRead As IntPtr) Implements IStream.Read
        SyncLock pLock
            ' After a failure or a close, the caller gets 0 bytes and STG_E_ACCESSDENIED.
            If pCloseForcibly Then
                If pcbRead <> IntPtr.Zero Then
                    Marshal.WriteInt32(pcbRead, 0)
                End If

                Marshal.ThrowExceptionForHR(STG_E_ACCESSDENIED)
            End If

            If pFinished Then
                If pcbRead <> IntPtr.Zero Then
                    Marshal.WriteInt32(pcbRead, 0)
                End If

                Return
            End If

            Dim c As Integer = 0 '読み込みバイト数カウンタ
            ' Lazy open: the server stream is requested only when data is first wanted.
            If pStream Is Nothing Then
                '未オープンならオープンしておく
                Try
                    pStream = pClient.OpenRead(pResourceInfo.Location)
                Catch ex As Exception
                    If pcbRead <> IntPtr.Zero Then
                        Marshal.WriteInt32(pcbRead, 0)
                    End If

                    Try '失敗してもかまへんねん
                        If pStream IsNot Nothing Then pStream.Close()
                    Catch '失敗してもかまへんねん(以下略
                    End Try

                    ' Marking the object closed makes later Reads fail at once instead of retrying
                    ' the open.
                    pCloseForcibly = True
                    pStream = Nothing
                    Marshal.ThrowExceptionForHR(STG_E_ACCESSDENIED)

                    Exit Sub
                End Try
            End If

            ' Loops because one network read can return fewer bytes than asked: with cb 8192,
            ' reads of 3000 and then 5192 fill the buffer in two passes.
            While c < cb
                Dim r As Integer

                Try
                    r = pStream.Read(pv, c, cb - c)
                Catch ex As Exception
                    ' A read error closes the stream and marks the object closed, just like a
                    ' failed open.
                    If pcbRead <> IntPtr.Zero Then
                        Marshal.WriteInt32(pcbRead, 0)
                    End If

                    Try
                        pStream.Close()
                    Catch
                    End Try

                    pCloseForcibly = True
                    pStream = Nothing
                    Marshal.ThrowExceptionForHR(STG_E_ACCESSDENIED)

                    Exit Sub
                End Try

                c += r
                pSeekPointer += r

                ' Zero bytes means end of data, and the loop stops with what was gathered. With
                ' 100 bytes left and cb 8192, this call reports 100 and the next Read reports 0.
                If r = 0 Then
                    'EOR
                    Try
                        pStream.Close()
                    Catch
                    End Try

                    pFinished = True
                    pStream = Nothing

                    Exit While
                End If
            End While

            ' pcbRead is optional; it is written only when the caller passed a pointer.
            If pcbRead <> IntPtr.Zero Then
                Marshal.WriteInt32(pcbRead, c)
            End If
        End SyncLock
    End Sub
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

    ''' <summary>
    ''' Closes the stream and sets pCloseForcibly on the first call only; the disposing argument
    ''' does not change what happens.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            SyncLock pLock
                If pStream IsNot Nothing Then
                    Try
                        pStream.Close()
                    Catch
                    End Try
                    pStream = Nothing
                End If

                pCloseForcibly = True
            End SyncLock
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#Region " ICOMDisposable member "
    ''' <summary>
    ''' COM-side release path; it ends in the same Dispose as managed callers.
    ''' </summary>
    Public Sub ComDispose() Implements Valrador.COM.ICOMDisposeCheckable.ComDispose
        Dispose()
    End Sub
#End Region

    ''' <summary>
    ''' ComDisposableインターフェイスを実装していないDo-Find-Dispose-Loopで使われた場合、
    ''' Close()されていないストリームが残される可能性がある。
    ''' この関数をDisposeの代わりに呼ぶことでClose()を行うことができる。
    ''' </summary>
    Public Sub CloseFromManage()
        ' Unlike Dispose, this sets pCloseForcibly only when a stream is open, so an object that
        ' was never read can still be read afterwards. disposedValue is untouched, so Dispose
        ' still runs later.
        SyncLock pLock
            If pStream IsNot Nothing Then
                Try
                    pStream.Close()
                Catch
                End Try
                pCloseForcibly = True
                pStream = Nothing
            End If
        End SyncLock
    End Sub
#End Region
End Class
