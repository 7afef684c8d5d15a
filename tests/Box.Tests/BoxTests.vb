Imports System.IO
Imports System.Net
Imports System.Text
Imports Valrador.Fs
Imports Valrador.Fs.Box
Imports Xunit

Public Module StandIn
    ''' <summary>The stand-ins' base address: STANDINS_URL, else http://127.0.0.1:8790/.</summary>
    Public Function Base() As String
        ' As with every endpoint built in Connect, a value from STANDINS_URL needs a trailing
        ' slash.
        Return If(Environment.GetEnvironmentVariable("STANDINS_URL"), "http://127.0.0.1:8790/")
    End Function

    ''' <summary>Points the plug-in at the stand-in and signs in with a code from its authorize page.</summary>
    Public Function Connect(Optional target As String = "box:/") As BoxFs
        Dim s As Valrador.Fs.Box.My.MySettings = Valrador.Fs.Box.My.MySettings.Default
        ' Uploads have a base address of their own, separate from the API address, and both are
        ' redirected to the server at Base().
        s("ApiUri") = Base() & "box/2.0/"
        s("UploadUri") = Base() & "box/upload/2.0/"
        s("AuthorizeUri") = Base() & "box/oauth2/authorize"
        s("TokenUri") = Base() & "box/oauth2/token"
        Dim setting As New BoxConnectionSetting With {.TargetUri = New Uri(target)}
        Dim page As String
        Using wc As New WebClient
            page = wc.DownloadString(BoxFs.CreateAuthUri())
        End Using
        Dim code As String = RegularExpressions.Regex.Match(page, "id=""code"">([^<]+)<").Groups(1).Value
        ' The client built before SetUserPass has no credentials and serves only to trade the code
        ' for the two token parts.
        Dim token As String() = DirectCast(setting.GetClient, BoxFs).GetAccessToken(code)
        setting.SetUserPass(token(0), token(1))
        ' Built again after SetUserPass, this client carries token(0) as user name and token(1) as
        ' password; ExpiredTokenIsRefreshed depends on that split.
        Return DirectCast(setting.GetClient, BoxFs)
    End Function

    Public Function NewFolder(fs As BoxFs) As ResourceId
        ' A uniquely named folder under the root keeps each test's listings free of entries from
        ' other runs.
        Return DirectCast(fs.CreateCollection(fs.GetInfo(New Uri("box:/")).Id, "t" & Guid.NewGuid.ToString("N")), ResourceInfo).Id
    End Function

    Public Function Upload(fs As BoxFs, parent As ResourceId, name As String, data As Byte()) As ResourceInfo
        Dim st As Stream = fs.OpenWrite(parent, name, data.Length, Nothing)
        st.Write(data, 0, data.Length)
        Return DirectCast(fs.CloseWrite(st), ResourceInfo)
    End Function

    Public Function Download(fs As BoxFs, id As ResourceId, start As Long, length As Long) As Byte()
        Using st As Stream = fs.OpenRead(id, start, length), ms As New MemoryStream
            st.CopyTo(ms)
            Return ms.ToArray
        End Using
    End Function
End Module

Public Class BoxFsTests
    <Fact> Public Sub SignInReadsAccount()
        Dim info As BoxFs.AccountInfo = Connect().GetAccountInfo()
        Assert.Equal("en", info.language)
        ' Requiring more than Integer.MaxValue checks that the quota field holds a value beyond
        ' the 32-bit range without overflow.
        Assert.True(info.space_amount > Integer.MaxValue)
    End Sub

    <Fact> Public Sub FolderOperations()
        Dim fs As BoxFs = Connect()
        Dim root As ResourceId = NewFolder(fs)
        Dim sub1 As ResourceId = DirectCast(fs.CreateCollection(root, "sub"), ResourceInfo).Id
        For Each n As String In {"a", "b", "c", "d"}
            Upload(fs, root, n, Encoding.ASCII.GetBytes(n))
        Next
        ' Uploading an existing name must raise DestinationAlreadyExistsException instead of
        ' replacing the file.
        Assert.Throws(Of DestinationAlreadyExistsException)(Function() Upload(fs, root, "a", {1}))
        Dim a As ResourceId = fs.GetInfo(New Uri(root.Uri, "a")).Id
        ' A Nothing name keeps the source name ("a" in sub); a Nothing parent keeps the folder and
        ' uses the new name, so root gains "a 3" and "a" is renamed to "a 2".
        fs.Copy(a, sub1, Nothing, False)
        fs.Copy(a, Nothing, "a 3", False)
        fs.Move(a, Nothing, "a 2", False)
        fs.Move(fs.GetInfo(New Uri(root.Uri, "b")).Id, sub1, Nothing, False)
        fs.Delete(fs.GetInfo(New Uri(root.Uri, "c")).Id)
        Assert.Throws(Of RemoteResourceNotFoundException)(Function() fs.GetInfo(New Uri(root.Uri, "c")))
        Dim names As String() = fs.GetEntries(root).Select(Function(x) x.Id.Uri.AbsolutePath.Substring(root.Uri.AbsolutePath.Length)).ToArray
        ' Expected root contents: the folder first, then "a 2" and "a 3" (space escaped) and the
        ' untouched "d"; b moved to sub and c was deleted.
        Assert.Equal({"sub/", "a%202", "a%203", "d"}, names)
        ' Downloading sub's two files checks that the copy and the move kept their contents.
        Assert.Equal({"a", "b"}, fs.GetEntries(sub1).Select(Function(x) Encoding.ASCII.GetString(Download(fs, x.Id, 0, -1))).ToArray)
        fs.Delete(root)
    End Sub

    <Fact> Public Sub NewVersionAndRangedDownload()
        Dim fs As BoxFs = Connect()
        Dim root As ResourceId = NewFolder(fs)
        Dim info As ResourceInfo = Upload(fs, root, "f.bin", {9})
        Dim data As Byte() = Enumerable.Range(0, 25).Select(Function(i) CByte(i)).ToArray
        ' Overwriting keeps the same id: the 25 bytes 0 to 24 replace the single byte 9, and
        ' info.Id still reaches the new content.
        Dim st As Stream = fs.OpenWriteOver(info.Id, data.Length)
        st.Write(data, 0, data.Length)
        Assert.Equal(25L, DirectCast(fs.CloseWrite(st), ResourceInfo).Size)
        Assert.Equal(data, Download(fs, info.Id, 0, -1))
        ' start 5 with length 7 must return bytes 5 to 11.
        Assert.Equal(data.Skip(5).Take(7).ToArray, Download(fs, info.Id, 5, 7))
        fs.Delete(root)
    End Sub

    <Fact> Public Sub ExpiredTokenIsRefreshed()
        Dim fs As BoxFs = Connect()
        ' Only the access token (user name) is made invalid; the refresh token in Password is
        ' kept, so GetInfo has to refresh and store a new user name in ConnectionSetting.
        fs.ConnectionSetting.SetUserPass("expired", fs.ConnectionSetting.Password)
        fs.GetInfo(New Uri("box:/"))
        Assert.NotEqual("expired", fs.ConnectionSetting.UserName)
        Dim setting As New BoxConnectionSetting With {.TargetUri = New Uri("box:/")}
        setting.SetUserPass("expired", "bad")
        ' With a bad refresh token too, refreshing fails and the call ends in
        ' UnauthorizedException, whose CanRetry must be True.
        Assert.True(Assert.Throws(Of UnauthorizedException)(Function() setting.GetClient.GetInfo(New Uri("box:/"))).CanRetry)
    End Sub

    <Fact> Public Sub TypedAddressStaysOnTheConnection()
        ' The main window keeps the connection only for an address of the same authority.
        Dim fs As BoxFs = Connect("box:///")
        Dim typed As New Uri("box:///" & UriUtil.GetLastName(NewFolder(fs).Uri) & "/")
        Assert.Equal(UriUtil.GetAuthority(typed), UriUtil.GetAuthority(fs.GetInfo(typed).Id.Uri))
    End Sub

    <Fact> Public Sub SharedLinkCreateDelete()
        Dim fs As BoxFs = Connect()
        Dim root As ResourceId = NewFolder(fs)
        Dim link As Uri = fs.CreateSharedLink(root, Nothing)
        ' A second request on a folder that already has a link must return the same link.
        Assert.Equal(link, fs.CreateSharedLink(root, Nothing))
        fs.DeleteSharedLink(root)
        ' After DeleteSharedLink, the next request must produce a different link.
        Assert.NotEqual(link, fs.CreateSharedLink(root, Nothing))
        fs.Delete(root)
    End Sub
End Class
