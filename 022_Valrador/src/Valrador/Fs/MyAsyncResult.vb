' Implements IAsyncResult by hand for a begin/end pair. The worker calls AsyncComplete, optionally
' with an exception. That marks the result finished under a lock, signals the wait handle if one
' exists, and then runs the callback. The caller calls AsyncEnd exactly once. It blocks until
' completion, closes the handle and rethrows any stored exception on the caller's thread.
' CompletedSynchronously reads True until SetCompleteAsync is called.
Namespace Valrador.Fs
Public Class MyAsyncResult
    Implements IAsyncResult

    Private _callback As AsyncCallback
    Private _asyncstate As Object

    Private _iscompleted As Boolean = False
    Private _isended As Boolean = False
    ''' <summary>
    ''' Stays True unless SetCompleteAsync runs, so a result completed before that call reports a
    ''' synchronous finish.
    ''' </summary>
    Private _completesync As Boolean = True
    ''' <summary>
    ''' Created lazily by AsyncWaitHandle and stays Nothing if no one ever asks to wait.
    ''' </summary>
    Private _waithandle As Threading.ManualResetEvent = Nothing
    Private _returnvalue As [Object] = Nothing
    Private _syncobject As New [Object]()
    Private _baseasyncresult As IAsyncResult
    Private _tag As [Object]
    Private _ex As Exception


    Sub New(ByVal callback As AsyncCallback, ByVal asyncstate As [Object])
        _callback = callback
        _asyncstate = asyncstate

    End Sub

    Public ReadOnly Property IsCompleted() As Boolean Implements IAsyncResult.IsCompleted
        Get
            SyncLock _syncobject
                Return _iscompleted
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property AsyncState() As [Object] Implements IAsyncResult.AsyncState
        Get
            Return _asyncstate
        End Get
    End Property

    Public ReadOnly Property CompletedSynchronously() As Boolean Implements IAsyncResult.CompletedSynchronously
        Get
            Return _completesync
        End Get
    End Property

    Public ReadOnly Property AsyncWaitHandle() As Threading.WaitHandle Implements IAsyncResult.AsyncWaitHandle
        Get
            SyncLock _syncobject
                If _waithandle Is Nothing Then
                    ' Starts in the current completion state, and creation shares the lock with
                    ' AsyncComplete, so a handle made after completion is already signaled and no
                    ' Set can be missed.
                    _waithandle = New Threading.ManualResetEvent(_iscompleted)
                End If
            End SyncLock
            Return _waithandle
        End Get
    End Property

    Friend Property ReturnValue() As [Object]
        Get
            Return _returnvalue
        End Get
        Set(ByVal value As [Object])
            _returnvalue = value
        End Set
    End Property

    Friend Property BaseAsyncResult() As IAsyncResult
        Get
            Return _baseasyncresult
        End Get
        Set(ByVal value As IAsyncResult)
            _baseasyncresult = value
        End Set
    End Property

    Friend Property Tag() As [Object]
        Get
            Return _tag
        End Get
        Set(ByVal value As [Object])
            _tag = value
        End Set
    End Property

    Friend Sub SetCompleteAsync()
        _completesync = False
    End Sub

    Friend Sub AsyncComplete()
        AsyncComplete(Nothing)
    End Sub


    Friend Sub AsyncComplete(ByVal ex As Exception)
        SyncLock _syncobject
            ' Each instance completes once; a second completion throws.
            If _iscompleted Then
                Throw New InvalidOperationException()
            End If
            _iscompleted = True
            _ex = ex

            If _waithandle IsNot Nothing Then
                _waithandle.[Set]()
            End If
        End SyncLock
        ' Runs outside the lock, after IsCompleted is already True, so a callback that calls
        ' AsyncEnd finds the result done and does not wait.
        If _callback IsNot Nothing Then
            _callback(Me)
        End If
    End Sub

    Friend Sub AsyncEnd()
        Dim iscompleted As Boolean
        SyncLock _syncobject
            ' Only one End call is allowed per result.
            If _isended Then
                Throw New InvalidOperationException()
            End If
            _isended = True
            ' The flag is copied and the wait happens outside the lock, because AsyncComplete must
            ' take the same lock to signal.
            iscompleted = _iscompleted
        End SyncLock
        If iscompleted = False Then
            AsyncWaitHandle.WaitOne()
        End If
        SyncLock _syncobject
            If _waithandle IsNot Nothing Then
                _waithandle.Close()
            End If
        End SyncLock
        ' An exception handed to AsyncComplete surfaces here, in the thread that ends the
        ' operation.
        If _ex IsNot Nothing Then
            Throw _ex
        End If
    End Sub
End Class
End Namespace
