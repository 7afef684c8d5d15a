Imports System.IO
Imports System.Net
Imports System.Text
Imports Valrador.Fs
Imports Valrador.Fs.DropBox
Imports Xunit

Public Module StandIn
    ''' <summary>The stand-ins' base address: STANDINS_URL, else http://127.0.0.1:8790/.</summary>
    Public Function Base() As String
        ' The environment variable wins whenever it is set; otherwise the fixed default address is
        ' used.
        Return If(Environment.GetEnvironmentVariable("STANDINS_URL"), "http://127.0.0.1:8790/")
    End Function

    ''' <summary>Points the plug-in at the stand-in; a setting for its root.</summary>
    Public Function NewSetting() As DropBoxConnectionSetting
        ' The four endpoint values are written into the plug-in's shared default settings, so
        ' every client built later in the process uses them. Each call to NewSetting writes them
        ' again.
        Dim s As Valrador.Fs.DropBox.My.MySettings = Valrador.Fs.DropBox.My.MySettings.Default
        s("AuthorizeUri") = Base() & "dropbox/oauth2/authorize"
        s("TokenUri") = Base() & "dropbox/oauth2/token"
        s("ApiUri") = Base() & "dropbox/2/"
        s("ContentUri") = Base() & "dropbox/content/2/"
        Return New DropBoxConnectionSetting With {.TargetUri = New Uri("dropbox:///")}
    End Function

    ''' <summary>Signs in with a code from the stand-in's authorize page.</summary>
    Public Function Connect() As DropBoxFs
        Dim setting As DropBoxConnectionSetting = NewSetting()
        Dim page As String
        Using wc As New WebClient
            ' CreateAuthUri is shared and is called before any token exists. The code is then
            ' taken from the element with id "code" on the returned page.
            page = wc.DownloadString(DropBoxFs.CreateAuthUri())
        End Using
        Dim code As String = RegularExpressions.Regex.Match(page, "id=""code"">([^<]+)<").Groups(1).Value
        ' GetAccessToken returns a pair that is stored as user and password. A new client is then
        ' built from the setting so that it carries the token.
        Dim token As String() = DirectCast(setting.GetClient, DropBoxFs).GetAccessToken(code)
        setting.SetUserPass(token(0), token(1))
        Return DirectCast(setting.GetClient, DropBoxFs)
    End Function

    Public Function NewFolder(fs As DropBoxFs) As ResourceId
        Return DirectCast(fs.CreateCollection(fs.GetInfo(New Uri("dropbox:///")).Id, "t" & Guid.NewGuid.ToString("N")), ResourceInfo).Id
    End Function

    Public Function Upload(fs As DropBoxFs, parent As ResourceId, name As String, data As Byte()) As ResourceInfo
        Dim st As Stream = fs.OpenWrite(parent, name, data.Length, Nothing)
        st.Write(data, 0, data.Length)
        Return DirectCast(fs.CloseWrite(st), ResourceInfo)
    End Function

    ''' <summary>
    ''' start and length are passed by value here, so the range that OpenRead reports back is not
    ''' inspected.
    ''' </summary>
    Public Function Download(fs As DropBoxFs, id As ResourceId, start As Long, length As Long) As Byte()
        Using st As Stream = fs.OpenRead(id, start, length), ms As New MemoryStream
            st.CopyTo(ms)
            Return ms.ToArray
        End Using
    End Function
End Module

Public Class DropBoxFsTests
    <Fact> Public Sub SignInReadsAccount()
        Assert.Equal("Stand-in User", Connect().GetAccountInfo().display_name)
    End Sub

    <Fact> Public Sub ParsesFileAndFolderMetadata()
        ' No sign-in happens here, because only ParseMetadata is exercised on literal JSON.
        Dim fs As DropBoxFs = NewSetting().InnerGetClient
        Dim f As ResourceInfo = fs.ParseMetadata(JsonObject.ReadJson("{"".tag"":""file"",""path_display"":""/A b/c.txt"",""id"":""id:1"",""size"":12,""client_modified"":""2020-01-02T03:04:05Z"",""content_hash"":""ab""}"))
        Dim d As ResourceInfo = fs.ParseMetadata(JsonObject.ReadJson("{"".tag"":""folder"",""path_display"":""/A b"",""id"":""id:2""}"))
        ' The space in path_display becomes %20 in the URI path, and client_modified is read as
        ' UTC. The folder gets a trailing slash and a size of -1.
        Assert.Equal({"/A%20b/c.txt", "12", "False", "2020-01-02 03:04:05"}, {f.Id.Uri.AbsolutePath, f.Size.ToString, f.IsCollection.ToString, f.LastModifiedTime.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss")})
        Assert.Equal({"/A%20b/", "-1", "True"}, {d.Id.Uri.AbsolutePath, d.Size.ToString, d.IsCollection.ToString})
    End Sub

    <Fact> Public Sub FolderOperations()
        Dim fs As DropBoxFs = Connect()
        Dim root As ResourceId = NewFolder(fs)
        Dim sub1 As ResourceId = DirectCast(fs.CreateCollection(root, "sub"), ResourceInfo).Id
        ' Each file holds its own name as one ASCII byte, so the downloaded contents identify
        ' which file is which.
        For Each n As String In {"a", "b", "c"}
            Upload(fs, root, n, Encoding.ASCII.GetBytes(n))
        Next
        Assert.Throws(Of DestinationAlreadyExistsException)(Function() fs.CreateCollection(root, "sub"))
        Dim a As ResourceId = fs.GetInfo(New Uri(root.Uri, "a")).Id
        ' "a" is copied into sub1 under its own name, then the original is renamed to "a 2", "b"
        ' is moved into sub1, and "c" is deleted. The root should end with "a%202" and "sub/", and
        ' sub1 with files reading "a" and "b".
        fs.Copy(a, sub1, Nothing, False)
        fs.Move(a, Nothing, "a 2", False)
        fs.Move(fs.GetInfo(New Uri(root.Uri, "b")).Id, sub1, Nothing, False)
        fs.Delete(fs.GetInfo(New Uri(root.Uri, "c")).Id)
        Assert.Throws(Of RemoteResourceNotFoundException)(Function() fs.GetInfo(New Uri(root.Uri, "c")))
        ' Cutting off the root path prefix leaves each entry's relative name, which is compared in
        ' the order the listing returns.
        Assert.Equal({"a%202", "sub/"}, fs.GetEntries(root).Select(Function(x) x.Id.Uri.AbsolutePath.Substring(root.Uri.AbsolutePath.Length)).ToArray)
        Assert.Equal({"a", "b"}, fs.GetEntries(sub1).Select(Function(x) Encoding.ASCII.GetString(Download(fs, x.Id, 0, -1))).ToArray)
        fs.Delete(root)
    End Sub

    <Fact> Public Sub EntriesFollowPaging()
        Dim fs As DropBoxFs = Connect()
        Dim root As ResourceId = NewFolder(fs)
        ' Seven folders are created, and the test expects GetEntries to gather all of them across
        ' more than one page of results.
        For i As Integer = 1 To 7
            fs.CreateCollection(root, "d" & i.ToString)
        Next
        Assert.Equal(7, fs.GetEntries(root).Length)
        fs.Delete(root)
    End Sub

    <Fact> Public Sub SessionUploadAndRangedDownload()
        Dim fs As DropBoxFs = Connect()
        ' With a chunk size of 10, the 25 bytes cannot go up in one piece.
        fs.UploadChunkSize = 10
        Dim root As ResourceId = NewFolder(fs)
        Dim data As Byte() = Enumerable.Range(0, 25).Select(Function(i) CByte(i)).ToArray
        Dim info As ResourceInfo = Upload(fs, root, "big.bin", data)
        Assert.Equal(25L, info.Size)
        Assert.Equal(data, Download(fs, info.Id, 0, -1))
        ' Asking for start 5 and length 7 must return bytes 5 through 11.
        Assert.Equal(data.Skip(5).Take(7).ToArray, Download(fs, info.Id, 5, 7))
        fs.Delete(root)
    End Sub

    <Fact> Public Sub BadTokenIsUnauthorized()
        Dim setting As DropBoxConnectionSetting = NewSetting()
        setting.SetUserPass("expired", "")
        Dim ex As UnauthorizedException = Assert.Throws(Of UnauthorizedException)(Function() setting.GetClient.GetInfo(New Uri("dropbox:///x")))
        Assert.True(ex.CanRetry)
    End Sub

    <Fact> Public Sub SharedLinkCreateListDelete()
        Dim fs As DropBoxFs = Connect()
        Dim root As ResourceId = NewFolder(fs)
        ' CreateSharedLink must return the same link that GetSharedLink later finds. Once the link
        ' is deleted, the lookup must fail with not found.
        Dim link As Uri = fs.CreateSharedLink(root, Nothing)
        Assert.Equal(link, fs.GetSharedLink(root))
        fs.DeleteSharedLink(link)
        Assert.Throws(Of RemoteResourceNotFoundException)(Function() fs.GetSharedLink(root))
        fs.Delete(root)
    End Sub

    <Fact> Public Sub SaveUrlFetchesLocalFile()
        Dim fs As DropBoxFs = Connect()
        Dim root As ResourceId = NewFolder(fs)
        Dim data As Byte() = Encoding.ASCII.GetBytes("served here")
        ' Binding to port 0 lets the system choose a free port. The port is read and the probe
        ' stopped, so HttpListener can then listen on it.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim source As String = "http://127.0.0.1:" & DirectCast(probe.LocalEndpoint, IPEndPoint).Port.ToString & "/"
        probe.Stop()
        Using listener As New HttpListener
            listener.Prefixes.Add(source)
            listener.Start()
            ' Answers exactly one request with the data and closes the response, whatever path is
            ' requested.
            listener.BeginGetContext(Sub(ar)
                                         Dim ctx As HttpListenerContext = listener.EndGetContext(ar)
                                         ctx.Response.OutputStream.Write(data, 0, data.Length)
                                         ctx.Response.Close()
                                     End Sub, Nothing)
            ' SaveUrl has the server fetch the source into saved.txt. The Using block keeps the
            ' listener up until SaveUrl returns.
            fs.SaveUrl(UriUtil.CombineName(root.Uri, "saved.txt"), New Uri(source & "file.txt"))
        End Using
        Assert.Equal(data, Download(fs, fs.GetInfo(New Uri(root.Uri, "saved.txt")).Id, 0, -1))
        fs.Delete(root)
    End Sub
End Class
