Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Valrador.Fs
Imports Valrador.Fs.GoogleDrive
Imports Xunit

' Runs against the Google Drive stand-in (bash stubs/standins.sh start), which App.config points at.
Public Class GoogledriveFsTests
    ''' <summary>
    ''' Mono reads a library's application settings from the entry assembly's .config, and the test
    ''' host has none; the addresses are copied from this project's App.config instead.
    ''' </summary>
    Shared Sub New()
        ' Each setting is copied by name as the inner text of its XML value.
        Dim section As ClientSettingsSection = CType(ConfigurationManager.GetSection("applicationSettings/Valrador.Fs.GoogleDrive.My.MySettings"), ClientSettingsSection)
        For Each e As SettingElement In section.Settings
            Valrador.Fs.GoogleDrive.My.MySettings.Default(e.Name) = e.Value.ValueXml.InnerText
        Next
    End Sub

    Private Shared Function NewSetting() As GoogledriveConnectionSetting
        Return New GoogledriveConnectionSetting With {.TargetUri = New Uri("googledrive:///")}
    End Function

    ''' <summary>
    ''' With follow False, a redirect is not followed, so its Location header can be read.
    ''' </summary>
    Private Shared Function Fetch(url As String, follow As Boolean, ByRef location As String) As HttpStatusCode
        Dim req As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        req.AllowAutoRedirect = follow
        Try
            Using res As HttpWebResponse = CType(req.GetResponse, HttpWebResponse)
                location = res.Headers("Location")
                Return res.StatusCode
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            Return CType(ex.Response, HttpWebResponse).StatusCode
        End Try
    End Function

    ''' <summary>Signs in with the plug-in's token call and a code from the stand-in's authorize redirect.</summary>
    Private Shared Function SignedIn() As GoogledriveConnectionSetting
        Dim s As GoogledriveConnectionSetting = NewSetting()
        Dim fs As GoogledriveFs = CType(s.GetClient, GoogledriveFs)
        Dim r(31) As Byte
        RandomNumberGenerator.Create.GetBytes(r)
        Dim verifier As String = Convert.ToBase64String(r)
        ' The challenge is the SHA-256 of the verifier in base64 with the padding removed and +
        ' and / swapped for - and _.
        Dim challenge As String = Convert.ToBase64String(SHA256.Create.ComputeHash(Text.Encoding.ASCII.GetBytes(verifier))).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        Dim location As String = Nothing
        ' The authorize redirect is not followed, so the code can be taken from its Location
        ' header; the same 9 must be passed to GetAccessToken.
        Fetch(fs.CreateAuthUri(9, challenge, "s"), False, location)
        ' The code parameter is pulled from the query and unescaped, then exchanged together with
        ' the verifier; the two tokens returned are stored as user name and password.
        Dim tokens As String() = fs.GetAccessToken(Uri.UnescapeDataString(Regex.Match(location, "[?&]code=([^&]+)").Groups(1).Value), 9, verifier)
        s.SetUserPass(tokens(0), tokens(1))
        Return s
    End Function

    Private Shared Function NewFolder(fs As FsBase) As ResourceId
        ' Here CreateCollection returns a ResourceInfo, so its Id is taken.
        Return CType(fs.CreateCollection(New ResourceId(New Uri("googledrive:///"), fs), "t" & Guid.NewGuid.ToString("N").Substring(0, 8)), ResourceInfo).Id
    End Function

    Private Shared Function Upload(fs As FsBase, parent As ResourceId, name As String, data As Byte()) As ResourceId
        Dim st As Stream = fs.OpenWrite(parent, name, data.Length, Nothing)
        st.Write(data, 0, data.Length)
        Return CType(fs.CloseWrite(st), ResourceInfo).Id
    End Function

    Private Shared Function Download(fs As FsBase, id As ResourceId, ByRef start As Long, ByRef length As Long) As Byte()
        Using st As Stream = fs.OpenRead(id, start, length), ms As New MemoryStream
            st.CopyTo(ms)
            Return ms.ToArray
        End Using
    End Function

    Private Shared Function Names(fs As FsBase, dir As ResourceId) As String()
        ' An ordinal sort keeps the expected order independent of culture.
        Return fs.GetEntries(dir).Select(Function(e) UriUtil.GetLastName(e.Id.Uri)).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray
    End Function

    <Fact> Public Sub SignsInThroughTheLoopbackDialog()
        Dim s As GoogledriveConnectionSetting = NewSetting()
        Dim refused As HttpStatusCode
        Dim started As Date = Date.Now, fetched As Boolean = False
        Dim t As New Timer With {.Interval = 100}
        ' The timer runs until the loopback dialog is open and then reads its authorize address
        ' and port.
        AddHandler t.Tick, Sub()
                               Dim d As OAuth2LoopbackDialog = Application.OpenForms.OfType(Of OAuth2LoopbackDialog).FirstOrDefault
                               If d Is Nothing Then Return
                               ' After 30 seconds the dialog is closed, so a sign-in that never
                               ' finishes ends the test instead of hanging it.
                               If Date.Now - started > TimeSpan.FromSeconds(30) Then d.Close()
                               ' fetched stops later ticks from queuing the requests again.
                               If fetched Then Return
                               fetched = True
                               Dim url As String = d.AuthorizationEndpoint, port As Integer = d.Port
                               ' The requests run on a pool thread, so the timer's thread is not
                               ' blocked while they wait.
                               Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                                          ' A callback with the wrong state must be answered
                                                                          ' with 400 before the real sign-in completes.
                                                                          refused = Fetch("http://127.0.0.1:" & port.ToString & "/?code=x&state=wrong", False, Nothing)
                                                                          ' Following the authorize address lets its redirect
                                                                          ' bring the code back to the dialog's port.
                                                                          Fetch(url, True, Nothing)
                                                                      End Sub)
                           End Sub
        t.Start()
        Assert.True(s.DoAuthorization(Nothing, s.TargetUri, False))
        t.Dispose()
        Assert.Equal(HttpStatusCode.BadRequest, refused)
        ' A successful sign-in marks the setting to be saved, and the new client can read account
        ' details.
        Assert.True(s.IsNeedPersist)
        Dim account As GoogledriveFs.AccountInfo = CType(s.GetClient, GoogledriveFs).GetAccountInfo
        Assert.False(String.IsNullOrEmpty(account.email))
        Assert.True(Long.Parse(account.storageQuota_limit) > 0)
    End Sub

    <Fact> Public Sub UploadsListsAndDownloads()
        Dim fs As FsBase = SignedIn().GetClient
        Dim dir As ResourceId = NewFolder(fs)
        Dim big As Byte() = Enumerable.Range(0, 3000000).Select(Function(i) CByte(i Mod 251)).ToArray
        Upload(fs, dir, "big.bin", big)
        ' The apostrophe in the name must survive upload and listing.
        Upload(fs, dir, "it's.txt", New Byte() {65})
        Dim sub1 As ResourceId = CType(fs.CreateCollection(dir, "sub"), ResourceInfo).Id
        Upload(fs, sub1, "c.txt", New Byte() {1, 2})
        Assert.Equal({"big.bin", "it's.txt", "sub"}, Names(fs, dir))
        Dim b As ResourceInfo = fs.GetInfo(UriUtil.CombineName(dir.Uri, "big.bin"))
        Assert.Equal(3000000L, b.Size)
        Assert.Equal(2L, fs.GetInfo(UriUtil.CombineName(sub1.Uri, "c.txt")).Size)
        Assert.Equal(big, Download(fs, b.Id, 0, -1))
        Dim start As Long = 1000, length As Long = 500
        ' The served range matches the request, so start and length come back as 1000 and 500.
        Assert.Equal(big.Skip(1000).Take(500).ToArray, Download(fs, b.Id, start, length))
        Assert.Equal(1000L, start)
        Assert.Equal(500L, length)
    End Sub

    <Fact> Public Sub ListsEveryPage()
        Dim fs As FsBase = SignedIn().GetClient
        Dim dir As ResourceId = NewFolder(fs)
        ' 0 To 20 creates 21 folders, one more than fits on a page, so a second page has to be
        ' fetched.
        For i As Integer = 0 To 20
            fs.CreateCollection(dir, "d" & i.ToString)
        Next
        ' The stand-in answers at most 20 items a page.
        Assert.Equal(21, fs.GetEntries(dir).Length)
    End Sub

    <Fact> Public Sub RenamesMovesCopiesAndDeletes()
        Dim s As GoogledriveConnectionSetting = SignedIn()
        Dim fs As FsBase = s.GetClient
        Dim dir As ResourceId = NewFolder(fs)
        Dim sub1 As ResourceId = CType(fs.CreateCollection(dir, "sub"), ResourceInfo).Id
        Dim f As ResourceId = Upload(fs, dir, "a.txt", New Byte() {1, 2, 3})
        ' Move with Nothing as parent renames in place, and the returned info's id replaces f.
        f = CType(fs.Move(f, Nothing, "b.txt", False), ResourceInfo).Id
        Dim c As ResourceId = CType(fs.Copy(f, sub1, "c.txt", False), ResourceInfo).Id
        Upload(fs, sub1, "d.txt", New Byte() {9})
        ' With True, moving onto the existing d.txt replaces it, so sub ends up holding only c.txt
        ' and d.txt.
        f = CType(fs.Move(f, sub1, "d.txt", True), ResourceInfo).Id
        Assert.Equal({"sub"}, Names(fs, dir))
        Assert.Equal({"c.txt", "d.txt"}, Names(fs, sub1))
        Assert.Equal(New Byte() {1, 2, 3}, Download(fs, f, 0, -1))
        ' To the trash: gone from its folder, still there by id.
        fs.Delete(c)
        Assert.Equal({"d.txt"}, Names(fs, sub1))
        Assert.Throws(Of RemoteResourceNotFoundException)(Function() fs.GetInfo(c.Uri))
        ' Looking up the deleted file by id, not by URI, still succeeds.
        fs.GetInfo(c)
        s.DontUseTrashBox = True
        ' A new client is taken from the setting after the flag is set, and it deletes
        ' permanently, so the lookup by id then fails.
        s.GetClient.Delete(c)
        Assert.Throws(Of RemoteResourceNotFoundException)(Function() fs.GetInfo(c))
    End Sub

    <Fact> Public Sub KeepsModifiedTimeAndAttributes()
        Dim fs As FsBase = SignedIn().GetClient
        Dim f As ResourceId = Upload(fs, NewFolder(fs), "p.txt", New Byte() {1})
        ' The time is marked UTC and the result is converted with ToUniversalTime, so a local-time
        ' result still compares equal.
        Dim time As New Date(2001, 2, 3, 4, 5, 6, DateTimeKind.Utc)
        fs.SetProperties(f, New ResourceProperties(time, Date.MinValue, Date.MinValue, FileAttributes.ReadOnly Or FileAttributes.Archive))
        Dim info As ResourceInfo = fs.GetInfo(f)
        Assert.Equal(time, info.LastModifiedTime.ToUniversalTime)
        Assert.Equal(FileAttributes.ReadOnly Or FileAttributes.Archive, info.Attribute)
    End Sub

    <Fact> Public Sub CreatesAndDeletesASharedLink()
        Dim fs As GoogledriveFs = CType(SignedIn().GetClient, GoogledriveFs)
        Dim f As ResourceId = Upload(fs, NewFolder(fs), "s.txt", New Byte() {1})
        ' The shared link's address contains the file's Tag.
        Assert.Contains(f.Tag, fs.CreateSharedLink(f).AbsoluteUri)
        fs.DeleteSharedLink(f)
        ' Deleting the link a second time finds no link and must throw.
        Assert.Throws(Of RemoteResourceNotFoundException)(Sub() fs.DeleteSharedLink(f))
    End Sub

    <Fact> Public Sub RefreshesTheTokenOn401()
        Dim s As GoogledriveConnectionSetting = SignedIn()
        ' The refresh token is kept in Password; an unknown access token in UserName makes the
        ' first call fail and forces a refresh.
        Dim refresh As String = s.Password
        s.SetUserPass("unknown", Nothing)
        Dim fs As FsBase = s.GetClient
        fs.GetEntries(New ResourceId(s.TargetUri, fs))
        Assert.NotEqual("unknown", s.UserName)
        ' The refresh writes a new access token into the setting and keeps the same refresh token.
        Assert.Equal(refresh, s.Password)
    End Sub

    <Fact> Public Sub FailedRefreshIsUnauthorized()
        Dim s As GoogledriveConnectionSetting = NewSetting()
        ' With both tokens unknown, the refresh fails too and surfaces as an UnauthorizedException
        ' that allows a retry.
        s.SetUserPass("unknown", "unknown")
        Dim fs As FsBase = s.GetClient
        Dim ex As UnauthorizedException = Assert.Throws(Of UnauthorizedException)(Function() fs.GetEntries(New ResourceId(s.TargetUri, fs)))
        Assert.True(ex.CanRetry)
    End Sub
End Class
