Imports System.Net.Sockets

''' <summary>
''' 改行区切り読み取りスレッドセーフストリーム
''' </summary>
Public Class LineReadableSocketStream
    Inherits IO.Stream

    Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

    Public Sub New(ByVal basesocket As Socket)
        If basesocket Is Nothing Then Throw New ArgumentNullException
        _soc = basesocket

        ' Read-ahead buffer of 65536 bytes. It holds bytes received past the current line. Only
        ' the line-reading path grows it, and BeginRead drains it before it touches the socket.
        _receive_buf = New Byte(65535) {}
    End Sub

    ''' <summary>
    ''' Dispose sets this to Nothing. Shutdown and every Begin method check it and throw
    ''' ObjectDisposedException once it is cleared.
    ''' </summary>
    Private _soc As Socket
    ''' <summary>
    ''' Running totals, added to with Interlocked.Add from the socket callbacks and exposed by
    ''' ReadBytes and WriteBytes.
    ''' </summary>
    Private _readbytes As Long
    Private _writebytes As Long
    ''' <summary>
    ''' These flags only feed CanRead and CanWrite. The read and write methods do not consult them.
    ''' </summary>
    Private _shutdownreceive As Boolean = False
    Private _shutdownsend As Boolean = False
    ''' <summary>
    ''' Count of valid bytes at the front of _receive_buf. Consumed bytes are shifted out each time,
    ''' so unread data always starts at index 0.
    ''' </summary>
    Private _receive_bufcount As Integer
    Private _receive_buf As Byte()
    ''' <summary>A line may grow the buffer up to this size; a longer one fails the read.</summary>
    Private Const MaxLineLength As Integer = 1048576


    ''' <summary>
    ''' Carries the unsent slice of a write between OnSend callbacks. Offset advances and count
    ''' shrinks after each partial send.
    ''' </summary>
    Private Class StreamReadWriteParameter
        Public buffer As Byte()
        Public offset As Integer
        Public count As Integer
    End Class


#Region "Shutdown"

    ''' <summary>
    ''' The socket is shut down first, so if that call throws, the flags stay unchanged.
    ''' </summary>
    Public Sub Shutdown(ByVal how As SocketShutdown)
        If _soc Is Nothing Then Throw New ObjectDisposedException(Me.ToString)
        _soc.Shutdown(how)
        If how = SocketShutdown.Both Then
            _shutdownreceive = True
            _shutdownsend = True
        ElseIf how = SocketShutdown.Receive Then
            _shutdownreceive = True
        ElseIf how = SocketShutdown.Send Then
            _shutdownsend = True
        End If
    End Sub

#End Region

#Region "Not supported"

    Public Overrides ReadOnly Property CanSeek() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Writes go straight to the socket with nothing held back, so there is nothing to flush.
    ''' </summary>
    Public Overrides Sub Flush()
    End Sub

    Public Overrides Function [Seek](ByVal offset As Long, ByVal origin As System.IO.SeekOrigin) As Long
        Throw New System.NotImplementedException
    End Function

    Public Overrides Sub SetLength(ByVal value As Long)
        Throw New System.NotImplementedException
    End Sub

    Public Overrides ReadOnly Property Length() As Long
        Get
            Throw New System.NotImplementedException
        End Get
    End Property

    Public Overrides Property Position() As Long
        Get
            Throw New System.NotImplementedException
        End Get
        Set(ByVal value As Long)
            Throw New System.NotImplementedException
        End Set
    End Property

#End Region

#Region "Read operations"

    Public ReadOnly Property ReadBytes() As Long
        Get
            Return _readbytes
        End Get
    End Property

    Public Overrides ReadOnly Property CanRead() As Boolean
        Get
            Return Not _shutdownreceive
        End Get
    End Property

    ''' <summary>
    ''' Milliseconds that the blocking Read and ReadLine wait on the async result before they throw
    ''' IOException.
    ''' </summary>
    Private _readtimeout As Integer = 10000

    Public Overrides Property [ReadTimeout]() As Integer
        Get
            Return _readtimeout
        End Get
        Set(ByVal value As Integer)
            _readtimeout = value
        End Set
    End Property


    ''' <summary>
    ''' Blocking wrapper over BeginRead and EndRead. The timeout comes from waiting on the result's
    ''' handle, not from a socket option.
    ''' </summary>
    Public Overrides Function [Read](ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        Dim ar As IAsyncResult = BeginRead(buffer, offset, count, Nothing, Nothing)
        If Not ar.AsyncWaitHandle.WaitOne(ReadTimeout, False) Then Throw New IO.IOException
        Return EndRead(ar)
    End Function

    Public Overrides Function [BeginRead](ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer, ByVal callback As AsyncCallback, ByVal asyncstate As Object) As IAsyncResult
        If _soc Is Nothing Then Throw New ObjectDisposedException(Me.ToString)
        If count < 0 Then Throw New ArgumentOutOfRangeException
        ' Bytes left over from line reading are served first. Example: with 10 bytes buffered and
        ' count 4, 4 are copied, the other 6 move to the front, and no socket call is made.
        Dim bufread As Integer = _receive_bufcount
        If bufread > count Then bufread = count
        Array.Copy(_receive_buf, 0, buffer, offset, bufread)
        _receive_bufcount -= bufread
        Array.Copy(_receive_buf, bufread, _receive_buf, 0, _receive_bufcount)
        Dim ar As New MyAsyncResult(callback, asyncstate)
        ar.ReturnValue = bufread
        ' The read completes at once when buffered data was returned (a short read is allowed) or
        ' when count is 0. Only an empty buffer with count > 0 reaches the socket, which then
        ' receives straight into the caller's array.
        If count = bufread OrElse bufread > 0 Then
            ar.Complete()
        Else
            _soc.BeginReceive(buffer, offset + bufread, count - bufread, SocketFlags.None, AddressOf OnReceive, ar)
        End If
        Return ar
    End Function

    ''' <summary>
    ''' The received count is added to the 0 set in BeginRead. A receive of 0 bytes, meaning the
    ''' peer closed, therefore makes EndRead return 0.
    ''' </summary>
    Private Sub OnReceive(ByVal asyncresult As IAsyncResult)
        Dim ar As MyAsyncResult = asyncresult.AsyncState
        ' Marks the result asynchronous so that CompletedSynchronously reports False when the
        ' receive finished on another thread.
        If Not asyncresult.CompletedSynchronously Then ar.SetAsync()
        Dim readbyte As Integer = 0
        Try
            readbyte = _soc.EndReceive(asyncresult)
        Catch ex As Exception
            ' The exception is stored in the result and rethrown, wrapped, when EndRead calls
            ' AsyncEnd.
            ar.Complete(ex)
            Exit Sub
        End Try
        Threading.Interlocked.Add(_readbytes, readbyte)
        ar.ReturnValue = CInt(ar.ReturnValue) + readbyte
        ar.Complete()
    End Sub


    Public Overrides Function [EndRead](ByVal asyncresult As IAsyncResult) As Integer
        ' AsyncEnd blocks until completion if needed and rethrows any stored error; then the byte
        ' count is returned.
        Dim ar As MyAsyncResult = TryCast(asyncresult, MyAsyncResult)
        ar.AsyncEnd()
        Return CInt(ar.ReturnValue)
    End Function

#End Region

#Region "Read line"

    ''' <summary>
    ''' Waits up to ReadTimeout milliseconds. Returns Nothing when the peer closes before a full
    ''' line arrives.
    ''' </summary>
    Public Function ReadLine() As String
        Dim ar As IAsyncResult = BeginReadLine(Nothing, Nothing)
        If Not ar.AsyncWaitHandle.WaitOne(ReadTimeout, False) Then Throw New IO.IOException
        Return EndReadLine(ar)
    End Function

    Public Function BeginReadLine(ByVal callback As AsyncCallback, ByVal asyncstate As Object) As IAsyncResult
        If _soc Is Nothing Then Throw New ObjectDisposedException(Me.ToString)
        Dim ar As New MyAsyncResult(callback, asyncstate)
        Dim linebuf() As Byte
        ' If a whole line is already buffered, the result completes before BeginReadLine returns,
        ' and any callback runs on the calling thread.
        For p As Integer = 0 To _receive_bufcount - 1
            If _receive_buf(p) = &HA Then
                linebuf = Nothing
                ' A CR just before the LF is dropped. Example: "ab\r\n" has its LF at p=3, so New
                ' Byte(1) holds the 2 bytes "ab". "ab\n" has its LF at p=2 and also gives 2 bytes.
                ' A bare "\n" at p=0 gives an empty array.
                If p > 0 AndAlso _receive_buf(p - 1) = &HD Then
                    linebuf = New Byte(p - 2) {}
                Else
                    linebuf = New Byte(p - 1) {}
                End If
                Array.Copy(_receive_buf, 0, linebuf, 0, linebuf.Length)
                ' Removes the line and its LF (p+1 bytes) and shifts the remainder to index 0,
                ' keeping the buffer ready for the next read.
                _receive_bufcount -= p + 1
                Array.Copy(_receive_buf, p + 1, _receive_buf, 0, _receive_bufcount)
                ar.ReturnValue = linebuf
                ar.Complete()

                Return ar
            End If
        Next

        ' When fewer than 1024 bytes are free, the buffer doubles: 65536 becomes 131072, and so on
        ' up to 1048576. Once it is that size and nearly full, the line is rejected, and on this
        ' path the error is thrown synchronously.
        If _receive_buf.Length - _receive_bufcount < 1024 Then
            If _receive_buf.Length >= MaxLineLength Then Throw New IO.IOException("Line too long")
            ReDim Preserve _receive_buf(_receive_buf.Length * 2 - 1)
        End If
        ' Receives into the free tail of the shared buffer. OnReceiveToBuffer then rescans and
        ' either completes or issues the next receive with the same result object.
        _soc.BeginReceive(_receive_buf, _receive_bufcount, _receive_buf.Length - _receive_bufcount, SocketFlags.None, AddressOf OnReceiveToBuffer, ar)

        Return ar
    End Function

    ''' <summary>
    ''' Continuation for BeginReadLine. Each callback appends the new bytes, then repeats the scan,
    ''' growth and receive steps until a line, a close or an error finishes the result.
    ''' </summary>
    Private Sub OnReceiveToBuffer(ByVal asyncresult As IAsyncResult)
        Dim ar As MyAsyncResult = asyncresult.AsyncState
        If Not asyncresult.CompletedSynchronously Then ar.SetAsync()
        Dim ret As Integer
        Try
            ret = _soc.EndReceive(asyncresult)
        Catch ex As Exception
            ar.Complete(ex)
            Exit Sub
        End Try

        ' ソケットクローズ
        If ret = 0 Then
            ' Nothing makes EndReadLine return Nothing. Bytes received without a final LF stay in
            ' _receive_buf and are not returned.
            ar.ReturnValue = Nothing
            ar.Complete()
            Exit Sub
        End If

        Threading.Interlocked.Add(_readbytes, ret)

        _receive_bufcount += ret

        Dim linebuf() As Byte
        For p As Integer = 0 To _receive_bufcount - 1
            If _receive_buf(p) = &HA Then
                linebuf = Nothing
                If p > 0 AndAlso _receive_buf(p - 1) = &HD Then
                    linebuf = New Byte(p - 2) {}
                Else
                    linebuf = New Byte(p - 1) {}
                End If
                Array.Copy(_receive_buf, 0, linebuf, 0, linebuf.Length)
                _receive_bufcount -= p + 1
                Array.Copy(_receive_buf, p + 1, _receive_buf, 0, _receive_bufcount)
                ar.ReturnValue = linebuf
                ar.Complete()

                Exit Sub
            End If
        Next

        ' On this path an overlong line is stored in the result rather than thrown from the socket
        ' callback, so it surfaces when EndReadLine is called.
        If _receive_buf.Length - _receive_bufcount < 1024 Then
            If _receive_buf.Length >= MaxLineLength Then
                ar.Complete(New IO.IOException("Line too long"))
                Exit Sub
            End If
            ReDim Preserve _receive_buf(_receive_buf.Length * 2 - 1)
        End If
        _soc.BeginReceive(_receive_buf, _receive_bufcount, _receive_buf.Length - _receive_bufcount, SocketFlags.None, AddressOf OnReceiveToBuffer, ar)
    End Sub

    ''' <summary>
    ''' Decodes the line bytes as UTF-8 after the terminator has already been removed. AsyncEnd
    ''' rethrows any receive error or "Line too long" failure.
    ''' </summary>
    Public Function EndReadLine(ByVal asyncresult As IAsyncResult) As String
        Dim ar As MyAsyncResult = asyncresult
        ar.AsyncEnd()
        If ar.ReturnValue Is Nothing Then Return Nothing
        Dim str As String = System.Text.Encoding.UTF8.GetString(ar.ReturnValue)
        Return str
    End Function

#End Region

#Region "Write operations"

    Public ReadOnly Property WriteBytes() As Long
        Get
            Return _writebytes
        End Get
    End Property


    Public Overrides ReadOnly Property CanWrite() As Boolean
        Get
            Return Not _shutdownsend
        End Get
    End Property

    Private _writetimeout As Integer = 10000

    Public Overrides Property [WriteTimeout]() As Integer
        Get
            Return _writetimeout
        End Get
        Set(ByVal value As Integer)
            _writetimeout = value
        End Set
    End Property


    ''' <summary>
    ''' Waits up to WriteTimeout milliseconds for the whole buffer to be sent, not just the first
    ''' send.
    ''' </summary>
    Public Overrides Sub [Write](ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
        Dim ar As IAsyncResult = BeginWrite(buffer, offset, count, Nothing, Nothing)
        If Not ar.AsyncWaitHandle.WaitOne(WriteTimeout, False) Then Throw New IO.IOException
        EndWrite(ar)
    End Sub

    Public Overrides Function [BeginWrite](ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        If _soc Is Nothing Then Throw New ObjectDisposedException(Me.ToString)
        Dim ar As New MyAsyncResult(callback, state)
        Dim par As New StreamReadWriteParameter
        If count < 0 Then Throw New ArgumentOutOfRangeException
        ' A zero-length write completes at once without touching the socket.
        If count = 0 Then
            ar.ReturnValue = 0
            ar.Complete()
        Else
            Try
                par.buffer = buffer
                par.offset = offset
                par.count = count
                ar.Tag = par
                _soc.BeginSend(par.buffer, par.offset, par.count, SocketFlags.None, AddressOf OnSend, ar)
            Catch ex As Exception
                ' If BeginSend throws, the error is stored in the result, so it is thrown from
                ' EndWrite instead of BeginWrite.
                ar.Complete(ex)
                Return ar
            End Try
        End If

        Return ar
    End Function

    Private Sub OnSend(ByVal asyncresult As IAsyncResult)
        Dim ar As MyAsyncResult = asyncresult.AsyncState
        Dim par As StreamReadWriteParameter = ar.Tag
        If Not asyncresult.CompletedSynchronously Then ar.SetAsync()
        Dim sendbyte As Integer
        Try
            sendbyte = _soc.EndSend(asyncresult)
            Threading.Interlocked.Add(_writebytes, sendbyte)
            ' Example: writing 100 bytes where the first send takes 60 moves the offset by 60 and
            ' leaves count 40, so a second BeginSend is issued for the rest.
            par.count -= sendbyte
            par.offset += sendbyte
            If par.count > 0 Then
                _soc.BeginSend(par.buffer, par.offset, par.count, SocketFlags.None, AddressOf OnSend, ar)
                Exit Sub
            End If
        Catch ex As Exception
            ar.Complete(ex)
            Exit Sub
        End Try
        ' Reached only once count has reached 0. While a follow-up send is pending, completion is
        ' skipped.
        ar.Complete()
    End Sub

    Public Overrides Sub EndWrite(ByVal asyncResult As IAsyncResult)
        Dim ar As MyAsyncResult = asyncResult
        ar.AsyncEnd()
    End Sub

#End Region


    ' IDisposable
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The flag lets the socket be closed only once. After that, _soc is Nothing, so later
        ' calls that check it throw ObjectDisposedException.
        If Not Me.disposedValue Then
            If disposing Then
                If _soc IsNot Nothing Then
                    _soc.Close()
                    _soc = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
        MyBase.Dispose(disposing)
    End Sub

End Class
