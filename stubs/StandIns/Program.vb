' STAND-IN: one console program on HttpListener for the services the program and its cloud
' plug-ins call and that cannot be reached from here (the version check and the cloud storage
' services). Each service is one file: a class implementing IStandIn, found by reflection and
' served under http://127.0.0.1:PORT/<Name>/. Files sent to a service are kept in a folder of
' its own under the data folder, and answers are made from them.
' Usage: mono StandIns.exe [port (default 8790)] [data folder (default $TMPDIR/standins)]
Imports System.IO
Imports System.Net
Imports System.Text

Public Interface IStandIn
    ''' <summary>First path segment the service is served under.</summary>
    ReadOnly Property Name As String
    ''' <summary>Answers one request; path is the rest after /Name (starting with "/").</summary>
    Sub Handle(ctx As HttpListenerContext, path As String)
End Interface

Public Module Program
    Public DataRoot As String
    Public BaseAddress As String

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8790)
        DataRoot = If(args.Length > 1, args(1), Path.Combine(Path.GetTempPath, "standins"))
        BaseAddress = "http://127.0.0.1:" & port.ToString & "/"
        Dim services As New Dictionary(Of String, IStandIn)(StringComparer.OrdinalIgnoreCase)
        For Each t As Type In GetType(Program).Assembly.GetTypes
            If t.IsClass AndAlso GetType(IStandIn).IsAssignableFrom(t) Then
                Dim s As IStandIn = DirectCast(Activator.CreateInstance(t), IStandIn)
                services.Add(s.Name, s)
            End If
        Next
        Dim listener As New HttpListener
        listener.Prefixes.Add(BaseAddress)
        listener.Start()
        Console.WriteLine("Stand-ins on " & BaseAddress & ": " & String.Join(", ", services.Keys) & "; data in " & DataRoot)
        Do
            Dim ctx As HttpListenerContext = listener.GetContext
            Threading.ThreadPool.QueueUserWorkItem(
                Sub()
                    Try
                        Dim p As String = ctx.Request.Url.AbsolutePath
                        Dim i As Integer = p.IndexOf("/"c, 1)
                        Dim name As String = If(i < 0, p.Substring(1), p.Substring(1, i - 1))
                        Dim s As IStandIn = Nothing
                        If services.TryGetValue(name, s) Then
                            s.Handle(ctx, If(i < 0, "/", p.Substring(i)))
                        Else
                            Reply(ctx, 404, "text/plain", "no such service")
                        End If
                    Catch ex As Exception
                        Console.WriteLine(ex.ToString)
                        Try
                            Reply(ctx, 500, "text/plain", ex.Message)
                        Catch
                        End Try
                    End Try
                End Sub)
        Loop
    End Sub

    ''' <summary>The folder that keeps one service's files.</summary>
    Public Function ServiceFolder(name As String) As String
        Dim p As String = Path.Combine(DataRoot, name)
        Directory.CreateDirectory(p)
        Return p
    End Function

    Public Sub Reply(ctx As HttpListenerContext, status As Integer, contenttype As String, body As String)
        Reply(ctx, status, contenttype, Encoding.UTF8.GetBytes(body))
    End Sub

    Public Sub Reply(ctx As HttpListenerContext, status As Integer, contenttype As String, body As Byte())
        ctx.Response.StatusCode = status
        If contenttype IsNot Nothing Then ctx.Response.ContentType = contenttype
        ctx.Response.ContentLength64 = body.Length
        ctx.Response.OutputStream.Write(body, 0, body.Length)
        ctx.Response.Close()
    End Sub

    ''' <summary>s as a JSON string; asciionly escapes non-ASCII too (the form an API takes in a header).</summary>
    Public Function JsonString(s As String, Optional asciionly As Boolean = False) As String
        Dim sb As New StringBuilder("""")
        For Each c As Char In s
            If c = """"c OrElse c = "\"c Then
                sb.Append("\"c).Append(c)
            ElseIf AscW(c) < 32 OrElse (asciionly AndAlso AscW(c) > 126) Then
                sb.Append("\u").Append(AscW(c).ToString("x4"))
            Else
                sb.Append(c)
            End If
        Next
        Return sb.Append(""""c).ToString
    End Function

    Public Function ReadBody(ctx As HttpListenerContext) As Byte()
        Using ms As New MemoryStream
            ctx.Request.InputStream.CopyTo(ms)
            Return ms.ToArray
        End Using
    End Function
End Module
