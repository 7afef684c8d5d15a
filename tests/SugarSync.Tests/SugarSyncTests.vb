Imports System.IO
Imports System.Net
Imports System.Text
Imports Valrador.Fs
Imports Valrador.Fs.SugarSync
Imports Xunit

Public Module StandIn
    ''' <summary>The stand-ins' base address: STANDINS_URL, else http://127.0.0.1:8790/.</summary>
    Public Function Base() As String
        Return If(Environment.GetEnvironmentVariable("STANDINS_URL"), "http://127.0.0.1:8790/")
    End Function

    ''' <summary>
    ''' Falls back to the default only when the variable is unset, because the two-operand If tests
    ''' for Nothing alone. A variable set to an empty string therefore yields the empty string,
    ''' unlike the Env helpers in the Swift and WebDAV tests.
    ''' </summary>
    Public Function Env(name As String, [default] As String) As String
        Return If(Environment.GetEnvironmentVariable(name), [default])
    End Function

    ''' <summary>Points the plug-in at the stand-in and signs in with the stand-in's user.</summary>
    Public Function Connect() As SugarSyncFs
        ' The shared My.MySettings.Default instance is written before the client on the next lines
        ' is built. The value stays in force for every later test in the same process.
        Valrador.Fs.SugarSync.My.MySettings.Default("ApiUri") = Base() & "sugarsync/"
        Dim setting As New SugarSyncConnectionSetting With {.TargetUri = New Uri("sugarsync:/")}
        Dim fs As SugarSyncFs = setting.InnerGetClient
        ' Signs in with the user and password once and keeps only the returned refresh token. That
        ' token is stored as the setting's password, with an empty user name.
        ' ExpiredAccessTokenIsRenewedRevokedRefreshTokenIsUnauthorized later sends an HTTP DELETE
        ' to this same value.
        setting.SetUserPass("", fs.GetRefreshToken(Env("STANDIN_SUGARSYNC_USER", "sugaruser"), Env("STANDIN_SUGARSYNC_PASSWORD", "sugarpass")))
        ' Runs after SetUserPass, so the refresh token is already on the setting. The access token
        ' is then cached on the setting, where the expiry test overwrites it.
        setting.AccessToken = fs.GetAccessToken()
        Return fs
    End Function

    Public Function NewFolder(fs As SugarSyncFs) As ResourceId
        Dim briefcase As ResourceInfo = fs.GetInfo(New Uri("sugarsync:/Magic%20Briefcase/"))
        ' The folder name is "t" plus a 32-character hex Guid (format N), so each test gets its
        ' own folder under Magic Briefcase. Here the CreateCollection result is cast to
        ' ResourceInfo.
        Return DirectCast(fs.CreateCollection(briefcase.Id, "t" & Guid.NewGuid.ToString("N")), ResourceInfo).Id
    End Function

    Public Function Upload(fs As SugarSyncFs, parent As ResourceId, name As String, data As Byte()) As ResourceInfo
        ' The declared length is data.Length, and exactly that many bytes are written. The stream
        ' is handed to CloseWrite rather than disposed, and CloseWrite returns the stored entry.
        Dim st As Stream = fs.OpenWrite(parent, name, data.Length, Nothing)
        st.Write(data, 0, data.Length)
        Return DirectCast(fs.CloseWrite(st), ResourceInfo)
    End Function

    Public Function Download(fs As SugarSyncFs, id As ResourceId, start As Long, length As Long) As Byte()
        Using st As Stream = fs.OpenRead(id, start, length), ms As New MemoryStream
            st.CopyTo(ms)
            Return ms.ToArray
        End Using
    End Function
End Module

Public Class SugarSyncFsTests
    <Fact> Public Sub SignInReadsUser()
        Dim fs As SugarSyncFs = Connect()
        Assert.Equal(Env("STANDIN_SUGARSYNC_USER", "sugaruser"), fs.GetAccountInfo().username)
        ' The briefcase is matched by its escaped path, so the space appears as %20.
        Assert.Contains("/Magic%20Briefcase/", fs.GetEntries(fs.GetInfo(New Uri("sugarsync:/")).Id).Select(Function(x) x.Id.Uri.AbsolutePath))
        ' A wrong password fails in GetRefreshToken itself, before any access token is requested.
        Assert.Throws(Of UnauthorizedException)(Function() fs.GetRefreshToken(Env("STANDIN_SUGARSYNC_USER", "sugaruser"), "wrong"))
    End Sub

    <Fact> Public Sub FolderOperations()
        Dim fs As SugarSyncFs = Connect()
        Dim root As ResourceId = NewFolder(fs)
        Dim sub1 As ResourceId = DirectCast(fs.CreateCollection(root, "sub"), ResourceInfo).Id
        For Each n As String In {"a", "b", "c", "d", "e"}
            Upload(fs, root, n, Encoding.ASCII.GetBytes(n))
        Next
        ' A folder cannot take the name of an existing file in the same parent.
        Assert.Throws(Of DestinationAlreadyExistsException)(Function() fs.CreateCollection(root, "a"))
        ' Nothing as destination plus a new name renames in place. The next line does the reverse:
        ' a destination plus Nothing moves "b" and keeps its name.
        fs.Move(fs.GetInfo(New Uri(root.Uri, "a")).Id, Nothing, "a 2", False)
        fs.Move(fs.GetInfo(New Uri(root.Uri, "b")).Id, sub1, Nothing, False)
        fs.Delete(fs.GetInfo(New Uri(root.Uri, "c")).Id)
        Assert.Throws(Of RemoteResourceNotFoundException)(Function() fs.GetInfo(New Uri(root.Uri, "c")))
        Dim entries As ResourceInfo() = fs.GetEntries(root)
        ' The expected order is the subfolder first, with its trailing slash, then the files.
        ' Substring strips the root's path so only the child part remains, and "a 2" shows escaped
        ' as "a%202".
        Assert.Equal({"sub/", "a%202", "d", "e"}, entries.Select(Function(x) x.Id.Uri.AbsolutePath.Substring(root.Uri.AbsolutePath.Length)).ToArray)
        ' entries(1) is "a 2", and it still holds the bytes written as "a" before the rename.
        Assert.Equal("a", Encoding.ASCII.GetString(Download(fs, entries(1).Id, 0, -1)))
        Assert.Equal({"b"}, fs.GetEntries(sub1).Select(Function(x) Encoding.ASCII.GetString(Download(fs, x.Id, 0, -1))).ToArray)
        ' Cleanup deletes the folder together with its contents. It is skipped when an earlier
        ' assertion throws.
        fs.Delete(root)
    End Sub

    <Fact> Public Sub OverwriteAndRangedDownload()
        Dim fs As SugarSyncFs = Connect()
        Dim root As ResourceId = NewFolder(fs)
        Dim info As ResourceInfo = Upload(fs, root, "f.bin", {9})
        Dim data As Byte() = Enumerable.Range(0, 25).Select(Function(i) CByte(i)).ToArray
        ' Replaces the content of the existing one-byte file with bytes 0 to 24, and CloseWrite
        ' reports the new size of 25.
        Dim st As Stream = fs.OpenWriteOver(info.Id, data.Length)
        st.Write(data, 0, data.Length)
        Assert.Equal(25L, DirectCast(fs.CloseWrite(st), ResourceInfo).Size)
        Assert.Equal(data, Download(fs, info.Id, 0, -1))
        ' Start 5 with length 7 yields bytes 5 through 11.
        Assert.Equal(data.Skip(5).Take(7).ToArray, Download(fs, info.Id, 5, 7))
        fs.Delete(root)
    End Sub

    <Fact> Public Sub ExpiredAccessTokenIsRenewedRevokedRefreshTokenIsUnauthorized()
        Dim fs As SugarSyncFs = Connect()
        ' A bogus access token forces the next call to renew the token from the stored refresh
        ' token. The call must succeed and leave a different token on the setting.
        fs.ConnectionSetting.AccessToken = "expired"
        fs.GetInfo(New Uri("sugarsync:/Magic%20Briefcase/"))
        Assert.NotEqual("expired", fs.ConnectionSetting.AccessToken)
        ' The refresh token works as a URL here, and deleting it on the server revokes it.
        Dim req As HttpWebRequest = DirectCast(WebRequest.Create(fs.ConnectionSetting.Password), HttpWebRequest)
        req.Method = "DELETE"
        req.GetResponse.Close()
        Dim setting As New SugarSyncConnectionSetting With {.TargetUri = New Uri("sugarsync:/")}
        setting.SetUserPass("", fs.ConnectionSetting.Password)
        ' A fresh setting that holds only the revoked token fails with UnauthorizedException, and
        ' CanRetry is True.
        Assert.True(Assert.Throws(Of UnauthorizedException)(Function() setting.GetClient.GetInfo(New Uri("sugarsync:/Magic%20Briefcase/"))).CanRetry)
    End Sub

    <Fact> Public Sub ParsesFolderContents()
        ' Parsing needs no sign-in, so the client is built without Connect.
        Dim fs As SugarSyncFs = New SugarSyncConnectionSetting With {.TargetUri = New Uri("sugarsync:/")}.InnerGetClient
        Dim page As XElement = XElement.Parse(
            "<collectionContents start=""0"" hasMore=""false"" end=""2"">" &
            "<collection type=""folder""><displayName>My Docs</displayName><ref>https://api.sugarsync.com/folder/:sc:1:2</ref>" &
            "<contents>https://api.sugarsync.com/folder/:sc:1:2/contents</contents></collection>" &
            "<file><displayName>a#b.txt</displayName><ref>https://api.sugarsync.com/file/:sc:1:3</ref><size>1234</size>" &
            "<lastModified>2009-09-25T16:49:56.000-07:00</lastModified><mediaType>text/plain</mediaType>" &
            "<presentOnServer>true</presentOnServer><fileData>https://api.sugarsync.com/file/:sc:1:3/data</fileData></file>" &
            "</collectionContents>")
        ' Each entry is placed under the given parent URI. Its name is escaped (space to %20, # to
        ' %23), a folder gains a trailing slash, and Tag keeps the ref URL. The time 16:49:56 at
        ' offset -07:00 becomes 23:49:56 UTC.
        Dim r As List(Of ResourceInfo) = fs.ParseContents(page, New Uri("sugarsync:/Magic%20Briefcase/"))
        Assert.Equal({"/Magic%20Briefcase/My%20Docs/", "/Magic%20Briefcase/a%23b.txt"}, r.Select(Function(x) x.Id.Uri.AbsolutePath).ToArray)
        Assert.Equal({True, False}, r.Select(Function(x) x.IsCollection).ToArray)
        Assert.Equal({"https://api.sugarsync.com/folder/:sc:1:2", "https://api.sugarsync.com/file/:sc:1:3"}, r.Select(Function(x) x.Id.Tag).ToArray)
        Assert.Equal(1234L, r(1).Size)
        Assert.Equal(New Date(2009, 9, 25, 23, 49, 56, DateTimeKind.Utc), r(1).LastModifiedTime.ToUniversalTime)
    End Sub
End Class
