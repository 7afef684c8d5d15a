Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Valrador.Fs
Imports Valrador.Fs.Swift
Imports Xunit

' Runs against the Swift that .ci/servers/swift.sh starts (SWIFT_HOST, SWIFT_PORT, SWIFT_ACCOUNT, SWIFT_USER, SWIFT_KEY).
Public Class SwiftFsTests
    Private Shared Function Env(ByVal name As String, ByVal def As String) As String
        Dim v As String = Environment.GetEnvironmentVariable(name)
        ' Treats an empty variable like an unset one, so both fall back to the default.
        Return If(String.IsNullOrEmpty(v), def, v)
    End Function

    Private Shared Function NewSetting(Optional ByVal pass As String = Nothing) As SwiftConnectionSetting
        Dim s As New SwiftConnectionSetting()
        s.TargetUri = New Uri("swift://" & Env("SWIFT_HOST", "127.0.0.1") & ":" & Env("SWIFT_PORT", "8080") & "/")
        ' The user name is the account and the user joined by a colon. A non-Nothing pass replaces
        ' the key, which WrongKeyIsUnauthorized uses to send "wrong".
        s.SetUserPass(Env("SWIFT_ACCOUNT", "test") & ":" & Env("SWIFT_USER", "tester"), If(pass, Env("SWIFT_KEY", "testing")))
        Return s
    End Function

    Private Shared Function NewContainer(ByVal fs As FsBase) As ResourceId
        Dim root As ResourceId = fs.GetInfo(fs.ConnectionSetting.TargetUri).Id
        ' The container name is "t" plus the first 8 hex characters of a Guid.
        Return CType(fs.CreateCollection(root, "t" & Guid.NewGuid().ToString("N").Substring(0, 8)), ResourceId)
    End Function

    Private Shared Function Upload(ByVal fs As FsBase, ByVal parent As ResourceId, ByVal name As String, ByVal data As Byte(), Optional ByVal length As Long = -2) As ResourceInfo
        ' -2 means "declare data.Length". Callers pass -1 instead to upload without a known
        ' length, as UnknownLengthUploadIsStoredAsDlo does.
        Dim st As Stream = fs.OpenWrite(parent, name, If(length = -2, data.Length, length), Nothing)
        st.Write(data, 0, data.Length)
        Return CType(fs.CloseWrite(st), ResourceInfo)
    End Function

    Private Shared Function Download(ByVal fs As FsBase, ByVal id As ResourceId, Optional ByVal start As Long = 0, Optional ByVal length As Long = -1) As Byte()
        Using st As Stream = fs.OpenRead(id, start, length), ms As New MemoryStream()
            st.CopyTo(ms)
            Return ms.ToArray()
        End Using
    End Function

    Private Shared Function Find(ByVal entries As ResourceInfo(), ByVal name As String) As ResourceInfo
        ' Matches on the last name of each entry's URI and returns Nothing when absent.
        ' RenamesAndDeletes relies on that with Assert.Null.
        Return entries.FirstOrDefault(Function(e) UriUtil.GetLastName(e.Id.Uri) = name)
    End Function

    Private Shared Function Data(ByVal size As Integer) As Byte()
        ' Repeats the bytes 0 to 250, so index 251 gives 0 and index 300 gives 49. Because 251
        ' shares no factor with 2, a block shifted by any power-of-two offset would not compare
        ' equal.
        Return Enumerable.Range(0, size).Select(Function(i) CByte(i Mod 251)).ToArray()
    End Function

    <Fact> Public Sub UploadsListsAndDownloads()
        Dim fs As FsBase = NewSetting().GetClient()
        Dim c As ResourceId = NewContainer(fs)
        ' The new container must appear in the account-level listing as a collection.
        Assert.True(Find(fs.GetInfoAndEntries(fs.ConnectionSetting.TargetUri), UriUtil.GetLastName(c.Uri)).IsCollection)
        Dim dir As ResourceId = CType(fs.CreateCollection(c, "dir"), ResourceId)
        Dim big As Byte() = Data(70000)
        Upload(fs, c, "a b.bin", big)
        Upload(fs, c, "two.txt", Encoding.UTF8.GetBytes("two"))
        Upload(fs, dir, "in.txt", New Byte() {1, 2, 3})
        Dim entries As ResourceInfo() = fs.GetEntries(c)
        ' Three entries means dir, "a b.bin" and "two.txt". "in.txt" lives inside dir and is not
        ' listed at container level.
        Assert.Equal(3, entries.Length)
        Assert.True(Find(entries, "dir").IsCollection)
        Assert.Equal(3L, Find(entries, "two.txt").Size)
        Assert.Equal(big, Download(fs, Find(entries, "a b.bin").Id))
        ' A range from 1000 for 500 bytes must equal bytes 1000 to 1499 of the same pattern.
        Assert.Equal(big.Skip(1000).Take(500).ToArray(), Download(fs, Find(entries, "a b.bin").Id, 1000, 500))
        Assert.Equal(New Byte() {1, 2, 3}, Download(fs, Find(fs.GetEntries(dir), "in.txt").Id))
    End Sub

    <Fact> Public Sub RenamesAndDeletes()
        Dim fs As FsBase = NewSetting().GetClient()
        Dim c As ResourceId = NewContainer(fs)
        Dim dir As ResourceId = CType(fs.CreateCollection(c, "dir"), ResourceId)
        Dim f As ResourceInfo = Upload(fs, c, "old.txt", New Byte() {7, 8})
        ' A pseudo-folder is deleted with what it holds.
        Upload(fs, dir, "in.txt", New Byte() {4})
        Upload(fs, CType(fs.CreateCollection(dir, "deeper"), ResourceId), "in.txt", New Byte() {5})
        Assert.True(f.CanRename)
        fs.Move(f.Id, Nothing, "new.txt", False)
        Dim entries As ResourceInfo() = fs.GetEntries(c)
        Assert.Null(Find(entries, "old.txt"))
        Assert.Equal(New Byte() {7, 8}, Download(fs, Find(entries, "new.txt").Id))
        fs.Delete(Find(entries, "new.txt").Id)
        ' Deleting dir also removes "in.txt" and "deeper/in.txt", so the container lists nothing
        ' afterwards.
        fs.Delete(dir)
        Assert.Empty(fs.GetEntries(c))
        fs.Delete(c)
        ' After the container itself is deleted, the account listing no longer holds its name.
        Assert.Null(Find(fs.GetEntries(fs.GetInfo(fs.ConnectionSetting.TargetUri).Id), UriUtil.GetLastName(c.Uri)))
    End Sub

    <Fact> Public Sub ResumeRewritesFromTheStart()
        Dim fs As FsBase = NewSetting().GetClient()
        Dim f As ResourceInfo = Upload(fs, NewContainer(fs), "r.bin", New Byte() {1, 2, 3})
        Dim start As Long = 3, length As Long = 2
        ' start and length are passed ByRef. Asking to resume at 3 for 2 more bytes comes back as
        ' start 0 and length 5, so the caller writes the whole 5 bytes from the beginning.
        Dim st As Stream = fs.OpenWriteResume(f.Id, start, length)
        Assert.Equal(0L, start)
        Assert.Equal(5L, length)
        st.Write(New Byte() {1, 2, 3, 4, 5}, 0, 5)
        fs.CloseWrite(st)
        Assert.Equal(New Byte() {1, 2, 3, 4, 5}, Download(fs, f.Id))
    End Sub

    <Fact> Public Sub LargeFileIsStoredAsSloSegments()
        Dim s As SwiftConnectionSetting = NewSetting()
        ' With 100000-byte segments, the 250000 bytes below split into 100000, 100000 and 50000.
        ' That gives the 3 segments counted later.
        s.SegmentSize = 100000
        Dim fs As FsBase = s.GetClient()
        Dim c As ResourceId = NewContainer(fs)
        Dim big As Byte() = Data(250000)
        Assert.True(Upload(fs, c, "big.bin", big).IsSplitted)
        Dim info As ResourceInfo = fs.GetInfo(UriUtil.CombineName(c.Uri, "big.bin"))
        ' The manifest's Tag is "SLO". Its segments sit beside it in a "big.bin_segments"
        ' collection of the same container.
        Assert.Equal("SLO", info.Id.Tag)
        Assert.Equal(3, fs.GetEntries(Find(fs.GetEntries(c), "big.bin_segments").Id).Length)
        Assert.Equal(big, Download(fs, info.Id))
        ' DeleteSegments removes the segments with the manifest.
        fs.Delete(info.Id)
        ' Deleting the manifest also removed the segments collection, so the container ends up
        ' empty.
        Assert.Empty(fs.GetEntries(c))
    End Sub

    <Fact> Public Sub UnknownLengthUploadIsStoredAsDlo()
        Dim s As SwiftConnectionSetting = NewSetting()
        s.SegmentSize = 100000
        ' With DLO chosen and length -1 on upload, 150000 bytes at 100000 per segment span two
        ' segments. The object's Tag must read "DLO".
        s.LargeObjectType = LargeObjectType.DLO
        Dim fs As FsBase = s.GetClient()
        Dim c As ResourceId = NewContainer(fs)
        Dim big As Byte() = Data(150000)
        Upload(fs, c, "big.bin", big, -1)
        Dim info As ResourceInfo = fs.GetInfo(UriUtil.CombineName(c.Uri, "big.bin"))
        Assert.Equal("DLO", info.Id.Tag)
        Assert.Equal(big, Download(fs, info.Id))
    End Sub

    <Fact> Public Sub BrotliEncodedObjectIsDecoded()
        Dim fs As SwiftFs = CType(NewSetting().GetClient(), SwiftFs)
        Dim c As ResourceId = NewContainer(fs)
        Dim plain As Byte() = Encoding.UTF8.GetBytes(String.Join(",", Enumerable.Range(0, 2000)))
        ' The compressed bytes are sent over a raw HTTP PUT with Content-Encoding br, bypassing
        ' the client's upload path. The client's download must therefore undo the encoding to
        ' return the plain text.
        Dim packed As Byte() = BrotliSharpLib.Brotli.CompressBuffer(plain, 0, plain.Length)
        Dim ep As SwiftFs.SwiftTokenEndpoint = fs.GetAccessTokenEndpoint()
        ' The object URL is the storage endpoint, then the container path, then "t.txt". The
        ' request is authorized with the token the client itself obtained.
        Dim req As HttpWebRequest = CType(WebRequest.Create(ep.endpoint & c.Uri.LocalPath & "t.txt"), HttpWebRequest)
        req.Method = "PUT"
        req.Headers.Add("X-Auth-Token", ep.token)
        req.Headers.Add("Content-Encoding", "br")
        Using st As Stream = req.GetRequestStream()
            st.Write(packed, 0, packed.Length)
        End Using
        ' GetResponse throws WebException on an error status, so a failed PUT fails the test.
        ' Closing the response releases the connection.
        req.GetResponse().Close()
        Assert.Equal(plain, Download(fs, Find(fs.GetEntries(c), "t.txt").Id))
    End Sub

    <Fact> Public Sub WorksOnAWindowsFormsThread()
        Dim s As SwiftConnectionSetting = NewSetting()
        s.ConnectTimeout = 5000
        Dim result As Object = Nothing
        Dim t As New Thread(Sub()
                                Try
                                    ' A WindowsFormsSynchronizationContext is installed on a
                                    ' thread that runs no message loop, so work posted back to
                                    ' this context would not run. Getting a token string back
                                    ' shows the call completes without that.
                                    SynchronizationContext.SetSynchronizationContext(New System.Windows.Forms.WindowsFormsSynchronizationContext())
                                    result = CType(s.GetClient(), SwiftFs).GetAccessTokenEndpoint().token
                                Catch ex As Exception
                                    result = ex
                                End Try
                            End Sub)
        t.Start()
        t.Join()
        Assert.IsType(Of String)(result)
    End Sub

    <Fact> Public Sub WrongKeyIsUnauthorized()
        Dim fs As SwiftFs = CType(NewSetting("wrong").GetClient(), SwiftFs)
        Assert.Throws(Of UnauthorizedException)(Function() fs.GetAccessTokenEndpoint())
    End Sub

    ' Keystone: the request body is checked and a sample response (Data/) is parsed.
    Private Shared Function Keystone(ByVal type As AuthType, ByVal sample As String, ByRef path As String, ByRef body As JsonObject) As SwiftFs.SwiftTokenEndpoint
        ' Binding to port 0 lets the system choose a free loopback port. The port is read and
        ' released for HttpListener to take.
        Dim tl As New TcpListener(IPAddress.Loopback, 0)
        tl.Start()
        Dim port As Integer = CType(tl.LocalEndpoint, IPEndPoint).Port
        tl.Stop()
        Using hl As New HttpListener()
            hl.Prefixes.Add("http://127.0.0.1:" & port & "/")
            hl.Start()
            Dim reqpath As String = Nothing, reqbody As String = Nothing
            ' Serves exactly one request on a background thread. It records the method, path and
            ' body, then answers with the sample file from Data and an X-Subject-Token header.
            Dim t As New Thread(Sub()
                                    Dim ctx As HttpListenerContext = hl.GetContext()
                                    reqpath = ctx.Request.HttpMethod & " " & ctx.Request.Url.AbsolutePath
                                    reqbody = New StreamReader(ctx.Request.InputStream).ReadToEnd()
                                    Dim res As Byte() = File.ReadAllBytes(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", sample))
                                    ctx.Response.Headers.Add("X-Subject-Token", "v3-token-id")
                                    ctx.Response.ContentType = "application/json"
                                    ctx.Response.OutputStream.Write(res, 0, res.Length)
                                    ctx.Response.Close()
                                End Sub)
            t.Start()
            Dim s As New SwiftConnectionSetting()
            s.TargetUri = New Uri("swift://127.0.0.1:" & port & "/")
            ' The password holds a double quote, so the body assertions check JSON escaping.
            ' "demo:alice" must split into tenant or project "demo" and user "alice".
            s.SetUserPass("demo:alice", "p""w")
            s.AuthType = type
            Dim ret As SwiftFs.SwiftTokenEndpoint = CType(s.GetClient(), SwiftFs).GetAccessTokenEndpoint()
            ' Joining after the client call guarantees reqpath and reqbody are set before they are
            ' read.
            t.Join()
            path = reqpath
            body = JsonObject.ReadJson(reqbody)
            Return ret
        End Using
    End Function

    <Fact> Public Sub KeystoneV2()
        Dim path As String = Nothing, body As JsonObject = Nothing
        Dim ret As SwiftFs.SwiftTokenEndpoint = Keystone(AuthType.KeyStoneV20, "keystone-v2.json", path, body)
        Assert.Equal("POST /v2.0/tokens", path)
        Assert.Equal("demo", body("auth")("tenantName").String)
        Assert.Equal("alice", body("auth")("passwordCredentials")("username").String)
        Assert.Equal("p""w", body("auth")("passwordCredentials")("password").String)
        Assert.Equal("v2-token-id", ret.token)
        Assert.Equal("http://store.example:8080/v1/AUTH_t1", ret.endpoint)
        ' The expiry is compared in UTC, so the machine's time zone does not matter.
        Assert.Equal(New Date(2030, 1, 1, 11, 0, 0, DateTimeKind.Utc), ret.expires.ToUniversalTime())
    End Sub

    <Fact> Public Sub KeystoneV3()
        Dim path As String = Nothing, body As JsonObject = Nothing
        Dim ret As SwiftFs.SwiftTokenEndpoint = Keystone(AuthType.KeyStoneV3, "keystone-v3.json", path, body)
        Assert.Equal("POST /v3/auth/tokens", path)
        Dim id As JsonObject = body("auth")("identity")
        ' The v3 body must list "password" as its method and give the user domain id "default",
        ' since the setting names no domain.
        Assert.Equal("password", id("methods")(0).String)
        Assert.Equal("alice", id("password")("user")("name").String)
        Assert.Equal("default", id("password")("user")("domain")("id").String)
        Assert.Equal("p""w", id("password")("user")("password").String)
        Assert.Equal("demo", body("auth")("scope")("project")("name").String)
        Assert.Equal("v3-token-id", ret.token)
        Assert.Equal("http://store.example:8080/v1/AUTH_p1", ret.endpoint)
        Assert.Equal(New Date(2030, 1, 1, 11, 0, 0, DateTimeKind.Utc), ret.expires.ToUniversalTime())
    End Sub
End Class
