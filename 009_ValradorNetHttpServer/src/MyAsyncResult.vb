''' <summary>
''' Single-use IAsyncResult that the stream's Begin methods return. The producer sets ReturnValue
''' and optionally Tag, then calls Complete once, often from a socket callback, and the consumer
''' calls AsyncEnd once to wait and collect any error. A lock on a private object guards the
''' completed and ended flags and the ManualResetEvent, which is created only on demand. The
''' callback runs on whichever thread calls Complete, after the lock is released. Producers that
''' finish on another thread call SetAsync so that CompletedSynchronously reports False.
''' </summary>
Public Class MyAsyncResult
    Implements IAsyncResult

#Region "Constructor"

    Public Sub New(ByVal callback As AsyncCallback, ByVal asyncstate As Object)
        _callback = callback
        _asyncstate = asyncstate
        _isended = False
        _iscompleted = False
        _async = False
        _waithandle = Nothing
        _returnvalue = Nothing
        _syncobject = New Object
    End Sub

    Private _callback As AsyncCallback
    Private _asyncstate As Object
    Private _iscompleted As Boolean
    Private _isended As Boolean
    Private _async As Boolean
    Private _waithandle As Threading.ManualResetEvent
    Private _returnvalue As Object
    Private _syncobject As Object
    Private _baseasyncresult As IAsyncResult
    Private _tag As Object
    Private _ex As Exception

#End Region


#Region "Complete"

    Public ReadOnly Property IsCompleted() As Boolean Implements IAsyncResult.IsCompleted
        Get
            Return _iscompleted
        End Get
    End Property

    Public ReadOnly Property AsyncState() As Object Implements IAsyncResult.AsyncState
        Get
            Return _asyncstate
        End Get
    End Property

    Public ReadOnly Property CompletedSynchronously() As Boolean Implements IAsyncResult.CompletedSynchronously
        Get
            ' True only when the result is complete and SetAsync was never called.
            If Not IsCompleted OrElse _async Then
                Return False
            End If

            Return True
        End Get
    End Property

    Public ReadOnly Property AsyncWaitHandle() As Threading.WaitHandle Implements IAsyncResult.AsyncWaitHandle
        Get
            SyncLock _syncobject
                If _waithandle Is Nothing Then
                    ' The handle is created with the current completion state. One requested after
                    ' Complete therefore starts signalled, and waiting on it returns at once.
                    _waithandle = New Threading.ManualResetEvent(_iscompleted)
                End If
            End SyncLock

            Return _waithandle
        End Get
    End Property


    Friend Property ReturnValue() As Object
        Get
            Return _returnvalue
        End Get
        Set(ByVal value As Object)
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

    Friend Property Tag() As Object
        Get
            Return _tag
        End Get
        Set(ByVal value As Object)
            _tag = value
        End Set
    End Property

    Friend Sub SetAsync()
        _async = True
    End Sub

    Friend Sub Complete(ByVal ex As Exception)
        SyncLock _syncobject
            ' A second Complete throws, so each result carries exactly one outcome.
            If _iscompleted Then Throw New InvalidOperationException
            _iscompleted = True
            _ex = ex
            If _waithandle IsNot Nothing Then _waithandle.Set()
        End SyncLock

        If _callback IsNot Nothing Then
            ' Runs after the lock is released, on the thread that completed the operation.
            _callback(Me)
        End If
    End Sub

    Friend Sub Complete()
        Me.Complete(Nothing)
    End Sub

    Friend Sub AsyncEnd()
        Dim iscompleted As Boolean
        SyncLock _syncobject
            ' A second AsyncEnd throws InvalidOperationException.
            If _isended Then Throw New InvalidOperationException
            _isended = True
            iscompleted = _iscompleted
        End SyncLock

        ' Waits only if the result is not yet complete. The handle is closed afterwards and is not
        ' usable once AsyncEnd returns.
        If Not iscompleted Then Me.AsyncWaitHandle.WaitOne()
        SyncLock _syncobject
            If _waithandle IsNot Nothing Then
                _waithandle.Close()
            End If
        End SyncLock

        If _ex IsNot Nothing Then
            ' The stored error becomes the inner exception of a generic Exception, so callers
            ' reach the original only through InnerException.
            Throw New Exception("error", _ex)
        End If
    End Sub

#End Region

End Class
