' Exposes one remote resource as a read-only COM IStream, read from the current position on each
' call. Read opens a stream lazily through the FsBase client at the recorded position, fills the
' caller's buffer, and closes the stream once the known size is reached. Read failures go to the
' ExceptionOccurred event and the shared ErrorPromptManager, whose chosen action retries, cancels
' or disposes. Clones share the lock object and are disposed with their parent. Every member that
' would write, seek, lock or commit throws E_NOTIMPL.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Text
Imports System.Threading
Imports Valrador.Fs

<ClassInterface(ClassInterfaceType.None)>
Public Class OleStream
	Implements IStream
	Implements IDisposable


#Region "Win32 API Definisions"

	' this values are from "winerror.h" from Win32 SDK.

	' The function is not implemented.
	Const E_NOTIMPL As Integer = &H80004001

	' return value for asynchronous method
	Const E_PENDING As Integer = &H8000000A

	' access denied
	Const STG_E_ACCESSDENIED As Integer = &H80030005

	' invalid flag
	Const STG_E_INVALIDFLAG As Integer = &H800300FF

	' Method completed with success, as in Standard COM
	Const S_OK As Integer = &H00000000

	' Method completed succesfully, but returned a "false" (eg boolean) value
	Const S_FALSE As Integer = &H00000001

	' The storage object has not been committed to storage or the object
	' has been released since the last commit operation
	Const STG_E_TERMINATED As Integer = &H80030202

	' The disk is damaged and data could not be read from it. To
	' recover any data possible, open the storage object in
	' transacted mode and revert to the last committed state.
	Const STG_E_READFAULT As Integer = &H8003001E

	' The storage object was changed before it was committed to
	' storage because an independent reference to this storage
	' object was released.
	Const STG_E_REVERTED As Integer = &H80030102

	' Invalid pointer error. This may be returned by another
	' object if it is passed an invalid pointer, but should not
	' be returned by the object itself.
	Const STG_E_INVALIDPOINTER As Integer = &H80030009

	' There are no more entries to return. This error value is
	' returned when attempting to read past the last entry of an
	' object (for example, when calling the Next method of the
	' IEnumSTATSTG interface).
	Const STG_E_NOMOREFILES As Integer = &H80030012

	' specified file is not found
	Const STG_E_FILENOTFOUND As Integer = &H80030002

	Const STG_E_INCOMPLETE As Integer = &H80030201

	''' <summary>
	''' Members take the default values 0, 1 and 2, which are the numbers Stat compares grfStatFlag
	''' against.
	''' </summary>
	Private Enum STATFLAG
		STATFLAG_DEFAULT
		STATFLAG_NONAME
		STATFLAG_NOOPEN
	End Enum

	''' <summary>
	''' Bit values, so combinations can be tested with And.
	''' </summary>
	<Flags()>
	Private Enum LOCKTYPE
		LOCK_WRITE = 1
		LOCK_EXCLUSIVE = 2
		LOCK_ONLYONCE = 4
	End Enum

#End Region

	''' <summary>
	''' Never assigned here, so it keeps the default DateTime value; ToFileTime maps earlier times
	''' to zero.
	''' </summary>
	Private Shared win32timeorigin As DateTime
	''' <summary>
	''' Counts remote streams open across all instances: raised after each successful open in Read,
	''' lowered each time such a stream is closed.
	''' </summary>
	Private Shared pOpenCount As Integer

	Public Shared ReadOnly Property OpenCount As Integer
		Get
			Return pOpenCount
		End Get
	End Property

	Private pStream As System.IO.Stream
	Private pName As String
	Private pResourceInfo As Valrador.Fs.ResourceInfo
	''' <summary>
	''' Number of bytes already handed to callers; a reopened stream must resume at this offset.
	''' </summary>
	Private pSeekPointer As Long
	''' <summary>
	''' Integer rather than Boolean so Interlocked.CompareExchange and Thread.VolatileRead can act
	''' on it.
	''' </summary>
	Private pDisposed As Integer = 0
	''' <summary>
	''' Set once the end is reached; later reads report zero bytes without opening anything.
	''' </summary>
	Private pFinished As Boolean
	Private pStatstg As ComTypes.STATSTG
	''' <summary>
	''' Shared with clones through Clone, so one instance and its clones never read at the same
	''' time.
	''' </summary>
	Private pLock As Object

	Private pClient As Valrador.Fs.FsBase
	Private pErrorManager As ErrorPromptManager
	Private pClonelist As List(Of OleStream)

	Public Sub New(ri As Valrador.Fs.ResourceInfo, name As String, client As Valrador.Fs.FsBase, errormanager As ErrorPromptManager)
		pResourceInfo = ri
		pName = name
		pStream = Nothing
		pSeekPointer = 0
		pFinished = False
		pLock = New Object()

		pClient = client
		pErrorManager = errormanager
		pClonelist = New List(Of OleStream)

		'STATSTG•ÏŠ·
		pStatstg.type = 2 ' STGTY_STREAM
		pStatstg.pwcsName = pName
		' A negative size is treated by Read as unknown, so the end is then detected by a
		' zero-byte read instead.
		pStatstg.cbSize = pResourceInfo.Size
		pStatstg.mtime = ToFileTime(pResourceInfo.LastModifiedTime)
		pStatstg.ctime = ToFileTime(pResourceInfo.CreationTime)
		pStatstg.atime = ToFileTime(pResourceInfo.LastAccessTime)
		pStatstg.grfMode = 0
		pStatstg.grfLocksSupported = 0
		pStatstg.clsid = System.Guid.Empty
		pStatstg.grfStateBits = 0
		pStatstg.reserved = 0
	End Sub

	Public ReadOnly Property Client As FsBase
		Get
			Return pClient
		End Get
	End Property

	<DebuggerStepThrough()>
	Public Sub LockRegion(libOffset As Long, cb As Long, dwLockType As Integer) Implements IStream.LockRegion
		' Like the other stubs below, this leaves the stream read-only and forward-only; callers
		' get a COMException with E_NOTIMPL.
		Marshal.ThrowExceptionForHR(E_NOTIMPL)
	End Sub

	<DebuggerStepThrough()>
	Public Sub UnlockRegion(libOffset As Long, cb As Long, dwLockType As Integer) Implements IStream.UnlockRegion
		Marshal.ThrowExceptionForHR(E_NOTIMPL)
	End Sub

	<DebuggerStepThrough()>
	Public Sub Write(pv() As Byte, cb As Integer, pcbWritten As IntPtr) Implements IStream.Write
		Marshal.ThrowExceptionForHR(E_NOTIMPL)
	End Sub

	<DebuggerStepThrough()>
	Public Sub Commit(grfCommitFlags As Integer) Implements IStream.Commit
		Marshal.ThrowExceptionForHR(E_NOTIMPL)
	End Sub

	<DebuggerStepThrough()>
	Public Sub Revert() Implements IStream.Revert
		Marshal.ThrowExceptionForHR(E_NOTIMPL)
	End Sub

	<DebuggerStepThrough()>
	Public Sub Seek(dlibMove As Long, dwOrigin As Integer, plibNewPosition As IntPtr) Implements IStream.Seek
		Marshal.ThrowExceptionForHR(E_NOTIMPL)
	End Sub

	<DebuggerStepThrough()>
	Public Sub SetSize(libNewSize As Long) Implements IStream.SetSize
		Marshal.ThrowExceptionForHR(E_NOTIMPL)
	End Sub

	<DebuggerStepThrough()>
	Public Sub CopyTo(pstm As IStream, cb As Long, pcbRead As IntPtr, pcbWritten As IntPtr) Implements IStream.CopyTo
		Marshal.ThrowExceptionForHR(E_NOTIMPL)
	End Sub

	Public Sub Clone(ByRef ppstm As IStream) Implements IStream.Clone
		' The clone starts at offset zero with its own remote stream, and copies only the handler
		' list, so later subscriptions do not reach it.
		Dim s As New OleStream(pResourceInfo, pName, pClient, pErrorManager)
		s.pLock = pLock
		s.ExceptionOccurredEvent = CType(ExceptionOccurredEvent.Clone(), EventHandler(Of ExceptionOccurredEventArgs))

		' Tracked so that disposing this instance also disposes the clone.
		pClonelist.Add(s)
		ppstm = s
	End Sub

	''' <summary>
	''' STATFLAG_DEFAULT copies the name and STATFLAG_NONAME omits it. Any other flag, including
	''' STATFLAG_NOOPEN, throws STG_E_INVALIDFLAG.
	''' </summary>
	Public Sub Stat(ByRef statstg As ComTypes.STATSTG, grfStatFlag As Integer) Implements IStream.Stat
		Select Case grfStatFlag
			Case STATFLAG.STATFLAG_DEFAULT
				statstg.pwcsName = pStatstg.pwcsName
			Case STATFLAG.STATFLAG_NONAME
				' only non-name members are set
			Case STATFLAG.STATFLAG_NOOPEN
				Marshal.ThrowExceptionForHR(STG_E_INVALIDFLAG)
			Case Else
				Marshal.ThrowExceptionForHR(STG_E_INVALIDFLAG)
		End Select

		' The remaining members are filled for every accepted flag; grfMode, lock support and
		' state bits are always reported as zero.
		statstg.type = pStatstg.type
		statstg.cbSize = pStatstg.cbSize
		statstg.mtime = pStatstg.mtime
		statstg.ctime = pStatstg.ctime
		statstg.atime = pStatstg.atime
		statstg.grfMode = 0
		statstg.grfLocksSupported = 0
		statstg.clsid = System.Guid.Empty
		statstg.grfStateBits = 0
		statstg.reserved = 0
	End Sub

	Public Sub Read(pv() As Byte, cb As Integer, pcbRead As IntPtr) Implements IStream.Read
		Dim rr As Integer
		Dim cr As Integer = 0
		Dim retryCount As Integer
		' Monitor locks are reentrant, so the Dispose calls made inside this block can take pLock
		' again without deadlocking.
		SyncLock pLock
			If pFinished Then
				'ŠùŽæ“¾
				If pcbRead <> IntPtr.Zero Then
					Marshal.WriteInt32(pcbRead, cr)
				End If
				Try
					If pStream IsNot Nothing Then
						pStream.Close()
						pStream = Nothing
					End If
				Catch ex As Exception
				End Try
				Exit Sub
			ElseIf Thread.VolatileRead(pDisposed) = 1 Then
				'Dispose
				If pcbRead <> IntPtr.Zero Then
					Marshal.WriteInt32(pcbRead, cr)
				End If
				Try
					If pStream IsNot Nothing Then
						pStream.Close()
						pStream = Nothing
					End If
				Catch ex As Exception
				End Try
				Marshal.ThrowExceptionForHR(STG_E_TERMINATED)
			End If

			' retryCount only grows on AutoRetry and is passed to the prompt, so a handler can see
			' how many automatic attempts have been made.
			retryCount = 1

			If pStream Is Nothing Then
' Also the target of every retry below; cr keeps its value, so after reopening at pSeekPointer the
' loop continues filling pv where it stopped.
Retry:
				Try
					'ŠJŽn‚µ‚Ä‚¢‚È‚¯‚ê‚Î‚µ‚Ä
					Dim p As Long = pSeekPointer
					pStream = pClient.OpenRead(pResourceInfo.Id, p, -1)

					' p is compared with the requested offset afterwards; any shortfall is closed
					' by Seek when possible, otherwise by reading and discarding. For example,
					' from p = 0 to 200000 on a non-seekable stream it reads 65536 three times,
					' then 3392.
					If p < pSeekPointer Then
						If pStream.CanSeek Then
							p = pStream.Seek(pSeekPointer, System.IO.SeekOrigin.Begin)
						End If
						Dim dd = New Byte(65535) {}
						While p < pSeekPointer
							Dim ts As Long = pSeekPointer - p
							If ts > dd.Length Then
								ts = dd.Length
							End If

							Dim td As Long = pStream.Read(dd, 0, ts)
							If td = 0 Then
								' A stream ending before the requested offset is treated like any
								' other open failure and goes to the prompt below.
								Throw New Exception("File Size Strange")
							End If

							p = p + td
						End While
					End If

				Catch ex As Exception
					Try
						If pStream IsNot Nothing Then
							pStream.Close()
							pStream = Nothing
						End If
					Catch ex2 As Exception
					End Try

					Dim result As ErrorAction
					' Once the user has chosen ignore-all, no further prompts are raised and every
					' failure takes the Ignore path.
					If pErrorManager.IgnoreAll() Then
						result = ErrorAction.Ignore
					Else
						Dim ea As New ExceptionOccurredEventArgs("Error occurred during downloading file.", pResourceInfo.Id.ToString(), ErrorPromptType.IgnoreAllIgnoreRetryCancel, ex, retryCount)

						RaiseEvent ExceptionOccurred(Me, ea)

						pErrorManager.RegisterAction(ea.Result)

						result = ea.Result.Action
					End If

					Select Case result
						Case ErrorAction.AutoRetry
							retryCount += 1
							GoTo Retry
						Case ErrorAction.Retry
							GoTo Retry
						Case ErrorAction.Cancel
							Marshal.ThrowExceptionForHR(STG_E_TERMINATED)
						Case ErrorAction.Ignore
							' Ignore disposes this stream and its clones, then throws with
							' HRESULT S_FALSE (1).
							Me.Dispose()
							Throw New COMException("", S_FALSE)
						Case Else
							Throw
					End Select
				End Try
				' Counted only after open and skip-ahead both succeed; the failure path above
				' closes the stream without touching the count.
				Interlocked.Increment(pOpenCount)
			End If

			Do While cr < cb

				Try

					rr = pStream.Read(pv, cr, cb - cr)
					cr += rr
					' Advanced per chunk, so a retry after a mid-read failure reopens exactly
					' after the last delivered byte.
					pSeekPointer += rr

					If pcbRead <> IntPtr.Zero Then
						' Written after each chunk, so a caller still sees the partial count if a
						' later chunk throws.
						Marshal.WriteInt32(pcbRead, cr)
					End If

				Catch ex As Exception
					Try
						pStream.Close()
					Catch ex2 As Exception
					End Try
					Interlocked.Decrement(pOpenCount)
					pStream = Nothing

					Dim result As ErrorAction
					If pErrorManager.IgnoreAll() Then
						result = ErrorAction.Ignore
					Else
						Dim ea As New ExceptionOccurredEventArgs("Error occurred during downloading file.", pResourceInfo.Id.ToString(), ErrorPromptType.IgnoreAllIgnoreRetryCancel, ex, retryCount)

						RaiseEvent ExceptionOccurred(Me, ea)

						pErrorManager.RegisterAction(ea.Result)

						result = ea.Result.Action
					End If

					Select Case result
						Case ErrorAction.AutoRetry
							retryCount += 1
							GoTo Retry
						Case ErrorAction.Retry
							GoTo Retry
						Case ErrorAction.Cancel
							Marshal.ThrowExceptionForHR(STG_E_TERMINATED)
						Case ErrorAction.Ignore
							Me.Dispose()
							Throw New COMException("", S_FALSE)
						Case Else
							Throw
					End Select
				End Try

				' Example: size 1000 and cb 4096, one read of 1000 bytes makes pSeekPointer equal
				' the size, so the stream closes, pFinished is set and 1000 is reported.
				If pSeekPointer = pStatstg.cbSize OrElse (pStatstg.cbSize < 0 AndAlso rr = 0) Then
					'ƒtƒ@ƒCƒ‹I’[‚É“ž’B
					Try
						pStream.Close()
						pStream = Nothing
					Catch ex As Exception
					End Try
					Interlocked.Decrement(pOpenCount)
					pFinished = True
					Exit Do
				ElseIf rr = 0 Then
					'‰Šú’l‚ÆƒTƒCƒY‚ªˆá‚¤
					If pSeekPointer < pStatstg.cbSize Then
						Try
							pStream.Close()
							pStream = Nothing
						Catch ex As Exception
						End Try
						Interlocked.Decrement(pOpenCount)

						Dim result As ErrorAction
						If pErrorManager.IgnoreAll() Then
							result = ErrorAction.Ignore
						Else
							Dim ea As New ExceptionOccurredEventArgs("Error occurred during downloading file.", pResourceInfo.Id.ToString(), ErrorPromptType.IgnoreAllIgnoreRetryCancel, New System.IO.IOException("unexpected close of stream"), retryCount)

							RaiseEvent ExceptionOccurred(Me, ea)

							pErrorManager.RegisterAction(ea.Result)

							result = ea.Result.Action
						End If

						Select Case result
							Case ErrorAction.AutoRetry
								retryCount += 1
								GoTo Retry
							Case ErrorAction.Retry
								GoTo Retry
							Case ErrorAction.Cancel
								Marshal.ThrowExceptionForHR(STG_E_TERMINATED)
							Case ErrorAction.Ignore
								Me.Dispose()
								Throw New COMException("", S_FALSE)
							Case Else
								Throw New Exception
						End Select
					Else
						'ƒtƒ@ƒCƒ‹“Ç‚Ýž‚Ý—áŠOã•ú
						Try
							pStream.Close()
							pStream = Nothing
						Catch ex As Exception
						End Try
						Interlocked.Decrement(pOpenCount)
						Marshal.ThrowExceptionForHR(STG_E_READFAULT)
					End If

				End If

			Loop

			If pcbRead <> IntPtr.Zero Then
				Marshal.WriteInt32(pcbRead, cr)
			End If
		End SyncLock
	End Sub

	Protected Overridable Overloads Sub Dispose(disposing As Boolean)
		' CompareExchange lets only the first caller run the cleanup; later calls, including those
		' reached from clones or from Read, do nothing.
		If Interlocked.CompareExchange(pDisposed, 1, 0) = 0 Then
			If disposing Then
				SyncLock pLock
					If pStream IsNot Nothing Then
						Try
							pStream.Close()
						Catch ex As Exception
						End Try
						Interlocked.Decrement(pOpenCount)
						pStream = Nothing
					End If

					' Clones share pLock, so their own Dispose re-enters this same lock.
					For Each OS As OleStream In pClonelist
						Try
							OS.Dispose()
						Catch ex As Exception
						End Try
					Next
				End SyncLock

			End If
		End If
	End Sub

	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

	Private Shared Function ToFileTime(time As DateTime) As System.Runtime.InteropServices.ComTypes.FILETIME
		Dim l As Long
		If time < win32timeorigin Then
			l = 0
		Else
			l = time.ToFileTime()
		End If
		' Splits the 64-bit tick count into halves; on a little-endian machine bytes 0-3 are the
		' low word. For example, &H0000000100000002 gives high 1 and low 2.
		Dim b = BitConverter.GetBytes(l)

		Dim ft As ComTypes.FILETIME
		ft.dwHighDateTime = BitConverter.ToInt32(b, 4)
		ft.dwLowDateTime = BitConverter.ToInt32(b, 0)
		Return ft
	End Function

	Public Event ExceptionOccurred As EventHandler(Of ExceptionOccurredEventArgs)
End Class
