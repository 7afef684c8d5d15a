Imports System.Collections.Specialized
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' One accepted client connection; requests are received and answered in turn (keep-alive).
''' </summary>
Public Class MyHttpServerConnection
    Implements IDisposable

    ''' <summary>
    ''' All reads and writes of requests and bodies go through m_stream, which is set to Nothing by
    ''' Dispose.
    ''' </summary>
    Private m_socket As Socket
    Private m_stream As LineReadableSocketStream
    ''' <summary>
    ''' Set by ReceiveRequest and read by SendResponse, so each response must follow the receipt of
    ''' its own request.
    ''' </summary>
    Private m_headrequest As Boolean

    Public Sub New(ByVal socket As Socket)
        If socket Is Nothing Then Throw New ArgumentNullException
        m_socket = socket
        m_stream = New LineReadableSocketStream(socket)
    End Sub

#Region "Properties"
    Public Property Tag As Object

    Public ReadOnly Property IsConnected() As Boolean
        Get
            ' False after Dispose, which lets the body streams skip draining and the chunk
            ' terminator.
            Return m_stream IsNot Nothing AndAlso m_socket.Connected
        End Get
    End Property

    Private ReadOnly Property BaseStream() As LineReadableSocketStream
        Get
            ' Every use after Dispose fails here.
            If m_stream Is Nothing Then Throw New ObjectDisposedException(Me.ToString)
            Return m_stream
        End Get
    End Property
#End Region

#Region "Request and Response"
    Public Function ReceiveRequest() As MyHttpServerRequest
        Dim line As String
        Do
            ' Empty lines before the request line are skipped; Nothing means the client closed the
            ' connection.
            line = BaseStream.ReadLine()
            If line Is Nothing Then Throw New MyHttpServerConnectionClosedException
        Loop While line.Length = 0

        Dim parts() As String = line.Split(" "c)
        ' The line must split on single spaces into exactly three parts, so "GET /a HTTP/1.1"
        ' passes and "GET /a b HTTP/1.1" or a double space fails.
        If parts.Length <> 3 OrElse parts(0).Length = 0 OrElse parts(1).Length = 0 OrElse Not parts(2).StartsWith("HTTP/", StringComparison.Ordinal) Then
            Throw New MyHttpServerBadRequestException(line)
        End If

        Dim headers As New NameValueCollection
        Do
            Dim h As String = BaseStream.ReadLine()
            If h Is Nothing Then Throw New MyHttpServerConnectionClosedException
            If h.Length = 0 Then Exit Do
            Dim p As Integer = h.IndexOf(":"c)
            ' A line with no colon, or one that starts with a colon, is rejected.
            If p <= 0 Then Throw New MyHttpServerBadRequestException(h)
            ' NameValueCollection looks names up without regard to case and joins repeated headers
            ' with commas.
            headers.Add(h.Substring(0, p).Trim, h.Substring(p + 1).Trim)
        Loop

        ' Chunked framing takes precedence, and Content-Length is then ignored.
        Dim chunked As Boolean = headers("Transfer-Encoding") IsNot Nothing AndAlso headers("Transfer-Encoding").IndexOf("chunked", StringComparison.OrdinalIgnoreCase) >= 0
        Dim contentlength As Long = -1
        If Not chunked AndAlso headers("Content-Length") IsNot Nothing Then
            ' NumberStyles.None accepts digits only, so "12" parses while "+12" or "1e3" are
            ' rejected.
            If Not Long.TryParse(headers("Content-Length"), NumberStyles.None, CultureInfo.InvariantCulture, contentlength) Then
                Throw New MyHttpServerBadRequestException("Content-Length: " & headers("Content-Length"))
            End If
        End If

        ' Origin-form is joined to the Host header; on Unix a bare path would parse as a file uri.
        Dim requesturi As Uri = Nothing
        If parts(1).StartsWith("/", StringComparison.Ordinal) Then
            Dim host As String = headers("Host")
            If String.IsNullOrEmpty(host) Then host = m_socket.LocalEndPoint.ToString
            ' An unparsable target leaves the request URI as Nothing instead of failing.
            Uri.TryCreate("http://" & host & parts(1), UriKind.Absolute, requesturi)
        Else
            Uri.TryCreate(parts(1), UriKind.Absolute, requesturi)
        End If

        m_headrequest = String.Equals(parts(0), "HEAD", StringComparison.OrdinalIgnoreCase)
        ' A length of -1 means no body; the body stream must be read out or disposed before the
        ' next ReceiveRequest.
        Return New MyHttpServerRequest(line, parts(0), requesturi, headers, New RequestStream(Me, chunked, contentlength), contentlength)
    End Function

    ''' <summary>
    ''' Writes the status line and headers; the returned stream takes the body and ends the response when disposed.
    ''' </summary>
    Public Function SendResponse(ByVal res As MyHttpServerResponse) As Stream
        Dim sb As New StringBuilder
        ' The status line always says HTTP/1.1.
        sb.Append("HTTP/1.1 ").Append(res.StatusCode.ToString(CultureInfo.InvariantCulture)).Append(" ").Append(res.StatusDescription).Append(vbCrLf)
        For i As Integer = 0 To res.Headers.Count - 1
            sb.Append(res.Headers.Keys(i)).Append(": ").Append(res.Headers(i)).Append(vbCrLf)
        Next
        ' Framing headers are added here, so res.Headers should not hold Transfer-Encoding or
        ' Content-Length as well.
        If res.SendChunked Then
            sb.Append("Transfer-Encoding: chunked").Append(vbCrLf)
        Else
            sb.Append("Content-Length: ").Append(res.ContentLength.ToString(CultureInfo.InvariantCulture)).Append(vbCrLf)
        End If
        sb.Append(vbCrLf)
        Dim data() As Byte = Encoding.UTF8.GetBytes(sb.ToString)
        BaseStream.Write(data, 0, data.Length)

        ' A response to HEAD carries no body.
        If m_headrequest Then Return Stream.Null
        ' Only the status line and headers have been written; the body goes through the returned
        ' stream.
        Return New ResponseStream(Me, res.SendChunked)
    End Function

    Public Sub Close()
        Me.Dispose()
    End Sub
#End Region

#Region "IDisposable Support"
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Safe to call repeatedly; after the first call m_stream is Nothing.
        If m_stream IsNot Nothing Then
            m_stream.Close()
            m_stream = Nothing
        End If
    End Sub
#End Region

#Region "Body streams"
    ''' <summary>
    ''' Base for both body streams: not seekable, with no length or position, and Flush does nothing
    ''' because writes go straight to the connection.
    ''' </summary>
    Private MustInherit Class BodyStream
        Inherits Stream

        Protected m_con As MyHttpServerConnection
        Protected m_chunked As Boolean

        Public Overrides ReadOnly Property CanSeek() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property Length() As Long
            Get
                Throw New NotSupportedException
            End Get
        End Property

        Public Overrides Property Position() As Long
            Get
                Throw New NotSupportedException
            End Get
            Set(ByVal value As Long)
                Throw New NotSupportedException
            End Set
        End Property

        Public Overrides Sub Flush()
        End Sub

        Public Overrides Function Seek(ByVal offset As Long, ByVal origin As SeekOrigin) As Long
            Throw New NotSupportedException
        End Function

        Public Overrides Sub SetLength(ByVal value As Long)
            Throw New NotSupportedException
        End Sub
    End Class

    ''' <summary>
    ''' Request body framed by Content-Length or chunked transfer-encoding.
    ''' </summary>
    Private Class RequestStream
        Inherits BodyStream

        ''' <summary>
        ''' Bytes left in the current chunk, or in the whole body when not chunked.
        ''' </summary>
        Private m_remain As Long
        Private m_eof As Boolean

        Public Sub New(ByVal con As MyHttpServerConnection, ByVal chunked As Boolean, ByVal contentlength As Long)
            m_con = con
            m_chunked = chunked
            If Not chunked Then m_remain = contentlength
            ' A fixed-length body of 0 or -1 starts at its end, so reads return 0 at once.
            m_eof = Not chunked AndAlso contentlength <= 0
        End Sub

        Public Overrides ReadOnly Property CanRead() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            If m_eof OrElse count = 0 Then Return 0
            ' At a chunk boundary the size line is read as hex with extensions dropped;
            ' "1a;name=v" gives 26.
            If m_remain = 0 Then
                Dim line As String = m_con.BaseStream.ReadLine()
                If line Is Nothing Then Throw New IOException("Connection closed in chunked body.")
                Dim p As Integer = line.IndexOf(";"c)
                If p >= 0 Then line = line.Substring(0, p)
                m_remain = Long.Parse(line.Trim, NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture)
                If m_remain = 0 Then
                    ' Skip the trailer up to its empty line.
                    Do
                        ' The loop also ends if the connection closes during the trailer.
                        line = m_con.BaseStream.ReadLine()
                    Loop Until String.IsNullOrEmpty(line)
                    m_eof = True
                    Return 0
                End If
            End If

            ' Reads never pass the end of the chunk or body, so the bytes of the next request stay
            ' unread.
            If count > m_remain Then count = CInt(m_remain)
            Dim n As Integer = m_con.BaseStream.Read(buffer, offset, count)
            ' A closed connection before the declared end is an error, not an end of body.
            If n = 0 Then Throw New IOException("Connection closed in body.")
            m_remain -= n
            If m_remain = 0 Then
                If m_chunked Then
                    ' Consumes the CRLF that follows each chunk's data.
                    m_con.BaseStream.ReadLine()
                Else
                    m_eof = True
                End If
            End If
            Return n
        End Function

        Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            Throw New NotSupportedException
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Skip what the handler left unread, so the next request starts at its request line.
            If disposing AndAlso m_con.IsConnected Then
                ' Draining needs Read to reach its end: the zero chunk for chunked bodies, or the
                ' remaining count otherwise.
                Dim buf(65535) As Byte
                Do While Read(buf, 0, buf.Length) > 0
                Loop
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>
    ''' Response body; a chunked one writes one chunk per Write and its terminator on Dispose.
    ''' </summary>
    Private Class ResponseStream
        Inherits BodyStream

        ''' <summary>
        ''' Set by Dispose; later writes fail and CanWrite turns false.
        ''' </summary>
        Private m_disposed As Boolean

        Public Sub New(ByVal con As MyHttpServerConnection, ByVal chunked As Boolean)
            m_con = con
            m_chunked = chunked
        End Sub

        Public Overrides ReadOnly Property CanRead() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite() As Boolean
            Get
                Return Not m_disposed
            End Get
        End Property

        Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            Throw New NotSupportedException
        End Function

        Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            If m_disposed Then Throw New ObjectDisposedException(Me.ToString)
            If count = 0 Then Return
            If Not m_chunked Then
                ' Unchunked data is written as is; the Content-Length already sent must match the
                ' bytes written.
                m_con.BaseStream.Write(buffer, offset, count)
                Return
            End If
            ' Frames the data as hex size, CRLF, data, CRLF; 26 bytes give the head "1A" plus
            ' CRLF, 4 bytes, and a 32-byte chunk.
            Dim head() As Byte = Encoding.ASCII.GetBytes(count.ToString("X", CultureInfo.InvariantCulture) & vbCrLf)
            Dim chunk(head.Length + count + 1) As Byte
            Array.Copy(head, chunk, head.Length)
            Array.Copy(buffer, offset, chunk, head.Length, count)
            chunk(chunk.Length - 2) = 13
            chunk(chunk.Length - 1) = 10
            m_con.BaseStream.Write(chunk, 0, chunk.Length)
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The zero-size chunk and empty trailer are written once, and skipped when the
            ' connection is gone.
            If disposing AndAlso Not m_disposed AndAlso m_chunked AndAlso m_con.IsConnected Then
                Dim last() As Byte = Encoding.ASCII.GetBytes("0" & vbCrLf & vbCrLf)
                m_con.BaseStream.Write(last, 0, last.Length)
            End If
            m_disposed = True
            MyBase.Dispose(disposing)
        End Sub
    End Class
#End Region

End Class
