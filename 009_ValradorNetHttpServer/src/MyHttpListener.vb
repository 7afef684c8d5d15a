' Accepts TCP clients on a configurable endpoint and returns each accepted socket wrapped in a
' MyHttpServerConnection, either blocking or through a Begin/End asynchronous pair. Start must run
' before any accept, or BeginGetConnection throws. Stop, Close and Dispose shut the listener and
' clear the field, so a later Start can create a new one. Every read or write of the listener
' field happens under one lock object. Each pending accept carries its own listener inside its
' MyAsyncResult.
Option Strict On
Option Explicit On
Imports System.Net
Imports System.Net.Sockets

<System.Diagnostics.DebuggerDisplay("{toString}")> Public Class MyHttpListener
    Implements IDisposable
    Private m_listener As TcpListener
    Private m_endpoint As IPEndPoint 'End Point
    Private m_syncobject As Object
    Private m_servername As String = "ServerName"
    Sub New()
        m_syncobject = New Object
        ' Port 0 lets the operating system pick a free port. EndPoint keeps returning this
        ' configured value, not the port actually bound.
        m_endpoint = New IPEndPoint(IPAddress.Loopback, 0)
    End Sub
#Region "Listening Method"
    Public Sub Start()
        SyncLock m_syncobject
            ' A second Start without an intervening Stop throws, so at most one listener exists
            ' per instance.
            If Not (m_listener Is Nothing) Then
                Throw New ApplicationException()
            End If
            m_listener = New TcpListener(Me.m_endpoint)
            ' Up to 100 not-yet-accepted connections may wait in the operating system's queue.
            m_listener.Start(100)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Stop Listener
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub [Stop]()
        SyncLock m_syncobject
            If Not (Me.m_listener Is Nothing) Then
                Me.m_listener.Stop()
            End If
            ' Clearing the field makes IsListening return False and lets Start run again.
            Me.m_listener = Nothing
        End SyncLock
    End Sub
    ''' <summary>
    ''' Close Listener
    ''' </summary>
    ''' <remarks>this will freed underlying network resources</remarks>
    Public Sub Close()
        Me.Dispose()
    End Sub
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' 检测冗余的调用
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                SyncLock Me.m_syncobject
                    If Not (Me.m_listener Is Nothing) Then
                        Me.m_listener.Stop()
                    End If
                    m_listener = Nothing
                End SyncLock
            End If
        End If
        ' This is set even when disposing is False, so any later call skips the cleanup.
        Me.disposedValue = True
    End Sub
#Region " IDisposable Support "
    ' 不要更改此代码。将清理代码放入上面的 Dispose(ByVal disposing As Boolean) 中。
    Private Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

#Region "Properties"
    Public Property EndPoint() As IPEndPoint
        Get
            Return Me.m_endpoint
        End Get
        Set(ByVal Value As IPEndPoint)
            If Value Is Nothing Then
                Throw New ArgumentNullException()
            End If
            Me.m_endpoint = Value
        End Set
    End Property
    Public ReadOnly Property IsListening() As Boolean
        Get
            SyncLock Me.m_syncobject
                Return Not (Me.m_listener Is Nothing)
            End SyncLock
        End Get
    End Property
    Public ReadOnly Property IsPending() As Boolean
        Get
            SyncLock Me.m_syncobject
                ' Pending only checks for a waiting connection without accepting it, and it is
                ' False when not started.
                Return (Not Me.m_listener Is Nothing AndAlso Me.m_listener.Pending)
            End SyncLock
        End Get
    End Property
    Public Property ServerName() As String
        Get
            Return Me.m_servername
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                Throw New ArgumentNullException()
            End If
            Me.m_servername = Value
        End Set
    End Property
#End Region

#Region "Async and Sync Method"
    ''' <summary>
    ''' Get a sokcet and let address info store in connection
    ''' </summary>
    ''' <returns>Client Socket Connection</returns>
    ''' <remarks>当网络繁忙时 这应该是在线程池中来做异步调用</remarks>
    Public Function GetConnection() As MyHttpServerConnection
        ' The caller is blocked until EndGetConnection returns.
        Return Me.EndGetConnection(Me.BeginGetConnection(Nothing, Nothing))
    End Function
    Public Function BeginGetConnection(ByVal callback As AsyncCallback, ByVal asyncstate As Object) As IAsyncResult
        Dim ar As New MyAsyncResult(callback, asyncstate)
        SyncLock Me.m_syncobject
            If Me.m_listener Is Nothing Then
                Throw New InvalidOperationException()
            End If
            ' Storing the listener lets the callback end the accept on the listener it began on,
            ' even if Stop or Start has since replaced the field.
            ar.Tag = Me.m_listener
            ' ar is the accept's state, so OnGetConnection receives it back through AsyncState.
            Me.m_listener.BeginAcceptSocket(AddressOf Me.OnGetConnection, ar)
        End SyncLock
        Return ar
    End Function

    Private Sub OnGetConnection(ByVal asyncresult As IAsyncResult)
        ' This local always takes the listener stored in Tag, never the current m_listener
        ' field.
        Dim listener As TcpListener
        Dim ar As MyAsyncResult = CType(asyncresult.AsyncState, MyAsyncResult)
        If Not asyncresult.CompletedSynchronously Then
            ' Only completions that ran on another thread are marked asynchronous.
            ar.SetAsync()
        End If
        listener = CType(ar.Tag, TcpListener)
        Try
            Dim socket As Socket = listener.EndAcceptSocket(asyncresult)
            'Maybe We Need Let Server Disconnect Client by force
            socket.SendTimeout = 1000
            ' Both timeouts are 1000 ms, so a blocking send or receive on a silent client fails
            ' after one second.
            socket.ReceiveTimeout = 1000
            Dim connection As New MyHttpServerConnection(socket)
            ar.ReturnValue = connection
        Catch ex As Exception
            ' Failures, including an accept ended by stopping the listener, are stored in the
            ' result rather than thrown on the callback thread; ReturnValue stays unset.
            ar.Complete(ex)
            Return
        End Try

        ar.Complete()
    End Sub

    Public Function EndGetConnection(ByVal ar As IAsyncResult) As MyHttpServerConnection
        Dim asyncResult As MyAsyncResult = CType(ar, MyAsyncResult)

        asyncResult.AsyncEnd()

        ' ReturnValue is read only after AsyncEnd returns, after the callback's Complete call has
        ' stored it.
        Return CType(asyncResult.ReturnValue, MyHttpServerConnection)
    End Function
#End Region

    Public Overrides Function ToString() As String
        ' The DebuggerDisplay attribute on the class shows this text in the debugger.
        Return Me.m_servername + " endpoint:" + Me.m_endpoint.ToString

    End Function
End Class
