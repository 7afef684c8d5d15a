Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Valrador.Fs
Imports Valrador.Fs.Hubic
Imports Xunit

' Runs against the hubiC stand-in (bash stubs/standins.sh start) and the local Swift server
' (.ci/servers/swift.sh), where the stand-in's credentials point.
Public Class HubicFsTests
    ''' <summary>The stand-ins' base address: STANDINS_URL, else http://127.0.0.1:8790/.</summary>
    Private Shared Function Base() As String
        ' If() falls back only when the variable is Nothing; an empty variable is used as it is.
        Return If(Environment.GetEnvironmentVariable("STANDINS_URL"), "http://127.0.0.1:8790/")
    End Function

    Private Shared Function NewSetting() As HubicConnectionSetting
        ' MySettings.Default is shared, so these endpoints apply to every HubicFs created
        ' afterwards in the process, not only to this setting.
        Dim s As Valrador.Fs.Hubic.My.MySettings = Valrador.Fs.Hubic.My.MySettings.Default
        s("AuthorizeUri") = Base() & "hubic/oauth/auth/"
        s("TokenUri") = Base() & "hubic/oauth/token/"
        s("ApiUri") = Base() & "hubic/1.0"
        s("RedirectUri") = Base() & "hubic/oauth.html"
        Return New HubicConnectionSetting With {.TargetUri = New Uri("hubic:/")}
    End Function

    ''' <summary>Signs in with the plug-in's token call and a code from the stand-in's authorize page.</summary>
    Private Shared Function SignedIn() As HubicConnectionSetting
        Dim s As HubicConnectionSetting = NewSetting()
        Dim page As String
        Using wc As New WebClient
            page = wc.DownloadString(HubicFs.CreateAuthUri())
        End Using
        ' The regex takes the text of the element whose id is "code". Of the returned pair,
        ' tokens(0) becomes the user name and tokens(1) the password.
        ' RefreshesAnExpiredAccessToken relies on the user name holding the access token.
        Dim tokens As String() = CType(s.GetClient, HubicFs).GetAccessToken(Regex.Match(page, "id=""code"">([^<]+)<").Groups(1).Value)
        s.SetUserPass(tokens(0), tokens(1))
        Return s
    End Function

    Private Shared Function Data(size As Integer) As Byte()
        ' The pattern repeats every 251 bytes, which does not divide 100000 (100000 mod 251 =
        ' 102). Segments joined in the wrong order would therefore not compare equal.
        Return Enumerable.Range(0, size).Select(Function(i) CByte(i Mod 251)).ToArray
    End Function

    Private Shared Function Upload(fs As FsBase, parent As ResourceId, name As String, data As Byte()) As ResourceInfo
        Dim st As Stream = fs.OpenWrite(parent, name, data.Length, Nothing)
        st.Write(data, 0, data.Length)
        ' CloseWrite completes the upload and returns the stored item's info.
        Return CType(fs.CloseWrite(st), ResourceInfo)
    End Function

    Private Shared Function Download(fs As FsBase, id As ResourceId) As Byte()
        ' A start of 0 with a length of -1 asks for the whole object.
        Using st As Stream = fs.OpenRead(id, 0, -1), ms As New MemoryStream
            st.CopyTo(ms)
            Return ms.ToArray
        End Using
    End Function

    <Fact> Public Sub SignsInWithACode()
        Dim fs As HubicFs = CType(SignedIn().GetClient, HubicFs)
        Assert.True(fs.GetAccountInfo().activated)
        Dim cred As HubicFs.SwiftTokenEndpoint = fs.GetFileApiCredentials()
        Assert.StartsWith("http", cred.endpoint)
        ' The storage credentials must stay valid for more than ten minutes from now.
        Assert.True(cred.expires > Date.Now.AddMinutes(10))
    End Sub

    <Fact> Public Sub WrongCodeIsRefused()
        ' A bad code must surface as UnauthorizedException rather than as a raw web error.
        Assert.Throws(Of UnauthorizedException)(Function() CType(NewSetting().GetClient, HubicFs).GetAccessToken("wrong"))
    End Sub

    <Fact> Public Sub RefreshesAnExpiredAccessToken()
        Dim s As HubicConnectionSetting = SignedIn()
        ' The access token is replaced with an invalid one, and Nothing is passed as the second
        ' value. The listing must still succeed and leave a different user name in the setting.
        s.SetUserPass("expired", Nothing)
        Dim fs As FsBase = s.GetClient
        Assert.NotNull(fs.GetEntries(fs.GetInfo(s.TargetUri).Id))
        Assert.NotEqual("expired", s.UserName)
    End Sub

    <Fact> Public Sub ListsUploadsAndDownloads()
        Dim s As HubicConnectionSetting = SignedIn()
        ' With 100000-byte segments, the 250000-byte file needs three segments (100000, 100000 and
        ' 50000), so it must come back as split.
        s.SegmentSize = 100000
        Dim fs As FsBase = s.GetClient
        Dim c As ResourceId = CType(fs.CreateCollection(fs.GetInfo(s.TargetUri).Id, "t" & Guid.NewGuid.ToString("N").Substring(0, 8)), ResourceId)
        Dim big As Byte() = Data(250000)
        Assert.True(Upload(fs, c, "big.bin", big).IsSplitted)
        Upload(fs, c, "small.txt", New Byte() {1, 2, 3})
        Dim entries As ResourceInfo() = fs.GetEntries(c)
        ' A split file lists as the file itself plus a sibling "big.bin_segments" container.
        ' Sorting ordinally keeps the expected order independent of the listing's order.
        Assert.Equal({"big.bin", "big.bin_segments", "small.txt"}, entries.Select(Function(e) UriUtil.GetLastName(e.Id.Uri)).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray)
        ' Reading the split file must join its segments back into the original bytes.
        Assert.Equal(big, Download(fs, entries.First(Function(e) UriUtil.GetLastName(e.Id.Uri) = "big.bin").Id))
        Assert.Equal(New Byte() {1, 2, 3}, Download(fs, entries.First(Function(e) UriUtil.GetLastName(e.Id.Uri) = "small.txt").Id))
    End Sub
End Class
