Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Valrador.Net.HttpServer
Imports Xunit

Public Class HttpServerTests

    ' Opens a listener on a free loopback port, sends raw bytes from a client and accepts the connection.
    Private Shared Function Connect(ByVal request As String, ByRef client As TcpClient) As MyHttpServerConnection
        ' Binding port 0 makes the OS choose a free loopback port. The probe is stopped at once so
        ' MyHttpListener can bind the same number.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim listener As New MyHttpListener()
        listener.EndPoint = New IPEndPoint(IPAddress.Loopback, port)
        listener.Start()
        Try
            client = New TcpClient()
            client.Connect(IPAddress.Loopback, port)
            Dim data = Encoding.ASCII.GetBytes(request)
            ' The client connects and writes before anything is accepted. The OS backlog holds the
            ' connection and its bytes until GetConnection takes it.
            client.GetStream().Write(data, 0, data.Length)
            Return listener.GetConnection()
        Finally
            ' Closing the listener only stops new connections. The tests go on using the
            ' connection returned here.
            listener.Close()
        End Try
    End Function

    <Fact>
    Public Sub ChunkedRequestBodyIsReadWholeAndNextRequestFollows()
        Dim client As TcpClient = Nothing
        ' Two requests are pipelined in one write. The PUT body is chunked as 5 and 7 bytes, the
        ' second chunk carrying an extension, then a zero chunk and a trailer header. Reading the
        ' following GET intact shows that the body reader stopped exactly at the trailer's blank
        ' line.
        Using con = Connect("PUT /dav/a.txt HTTP/1.1" & vbCrLf & "Host: localhost" & vbCrLf & "Transfer-Encoding: chunked" & vbCrLf & vbCrLf &
                            "5" & vbCrLf & "hello" & vbCrLf & "7;ext=1" & vbCrLf & ", world" & vbCrLf & "0" & vbCrLf & "X-Trailer: t" & vbCrLf & vbCrLf &
                            "GET /next HTTP/1.1" & vbCrLf & "Host: localhost" & vbCrLf & vbCrLf, client)
            Using req = con.ReceiveRequest()
                Assert.Equal("PUT", req.Method)
                ' The absolute URI is built from the Host header and the request path.
                Assert.Equal("http://localhost/dav/a.txt", req.RequestUri.AbsoluteUri)
                Using sr As New StreamReader(req.InputStream)
                    Assert.Equal("hello, world", sr.ReadToEnd())
                End Using
            End Using
            Using req = con.ReceiveRequest()
                Assert.Equal("GET /next HTTP/1.1", req.RequestLine)
            End Using
        End Using
        client.Close()
    End Sub

    <Fact>
    Public Sub BadRequestLineThrows()
        Dim client As TcpClient = Nothing
        Using con = Connect("NONSENSE" & vbCrLf & vbCrLf, client)
            ' A request line without a target and version must fail as
            ' MyHttpServerBadRequestException, not as a general error.
            Assert.Throws(Of MyHttpServerBadRequestException)(Function() con.ReceiveRequest())
        End Using
        client.Close()
    End Sub

    <Fact>
    Public Sub ChunkedResponseIsFramed()
        Dim client As TcpClient = Nothing
        Using con = Connect("GET / HTTP/1.1" & vbCrLf & "Host: localhost" & vbCrLf & vbCrLf, client)
            Using req = con.ReceiveRequest()
                Dim res As New MyHttpServerResponse
                res.StatusCode = 207
                res.StatusDescription = "Multi-Status"
                res.Headers.Add("DAV", "1")
                res.SendChunked = True
                ' SendResponse writes the status line and headers and returns the body stream.
                ' Disposing that stream writes the closing zero chunk.
                Using body = con.SendResponse(res)
                    body.Write(Encoding.ASCII.GetBytes("abc"), 0, 3)
                    ' Chunk sizes are written in hexadecimal, so these 17 bytes are announced as
                    ' "11" (16 + 1).
                    body.Write(Encoding.ASCII.GetBytes("0123456789abcdefg"), 0, 17)
                End Using
            End Using
        End Using
        ' The client is read only after the connection is disposed, so ReadToEnd returns once the
        ' server has closed its side.
        Using sr As New StreamReader(client.GetStream(), Encoding.ASCII)
            Assert.Equal("HTTP/1.1 207 Multi-Status" & vbCrLf & "DAV: 1" & vbCrLf & "Transfer-Encoding: chunked" & vbCrLf & vbCrLf &
                         "3" & vbCrLf & "abc" & vbCrLf & "11" & vbCrLf & "0123456789abcdefg" & vbCrLf & "0" & vbCrLf & vbCrLf, sr.ReadToEnd())
        End Using
        client.Close()
    End Sub

End Class
