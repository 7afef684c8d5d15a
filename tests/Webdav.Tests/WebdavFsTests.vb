Imports System.IO
Imports System.Text
Imports Valrador.Fs
Imports Valrador.Fs.Webdav
Imports Xunit

' Against .ci/servers/webdav.sh (apache2 mod_dav on 127.0.0.1); the env vars default to that script's values.
Public Class WebdavFsTests
    Private Shared Function Env(name As String, def As String) As String
        Dim v As String = Environment.GetEnvironmentVariable(name)
        ' Treats an empty variable like an unset one, as in the Swift tests.
        Return If(String.IsNullOrEmpty(v), def, v)
    End Function

    ''' <summary>
    ''' The root is read once when the class is loaded, and every test and NewFolder builds on it.
    ''' </summary>
    Private Shared ReadOnly Root As New Uri(Env("WEBDAV_URL", "http://127.0.0.1:8081/dav/"))

    Private Shared Function Setting(Optional password As String = Nothing) As ConnectionSetting
        Dim s As New ConnectionSetting
        s.TargetUri = Root
        s.SetUserPass(Env("WEBDAV_USER", "davuser"), If(password, Env("WEBDAV_PASS", "davpass")))
        Return s
    End Function

    ''' <summary>A new empty folder under the root for one test.</summary>
    Private Shared Function NewFolder(fs As FsBase) As ResourceId
        ' Each test gets its own folder "t-" plus a 32-hex Guid directly under Root.
        Return DirectCast(fs.CreateCollection(New ResourceId(Root, fs), "t-" & Guid.NewGuid.ToString("N")), ResourceId)
    End Function

    Private Shared Function Upload(fs As FsBase, parent As ResourceId, name As String, data As Byte()) As ResourceId
        Dim st As Stream = fs.OpenWrite(parent, name, data.Length, New ResourceProperties())
        st.Write(data, 0, data.Length)
        ' For this file system, CloseWrite's result is cast to ResourceId, not ResourceInfo.
        Return DirectCast(fs.CloseWrite(st), ResourceId)
    End Function

    ''' <summary>
    ''' start and length are ByRef so any adjustment made by OpenRead reaches the caller.
    ''' UploadsAndDownloadsWholeAndRange checks that a 2..4 range comes back unchanged.
    ''' </summary>
    Private Shared Function Download(fs As FsBase, id As ResourceId, ByRef start As Long, ByRef length As Long) As Byte()
        Using st As Stream = fs.OpenRead(id, start, length), ms As New MemoryStream
            st.CopyTo(ms)
            Return ms.ToArray()
        End Using
    End Function

    <Fact> Public Sub UploadsAndDownloadsWholeAndRange()
        Dim fs As FsBase = Setting().GetClient()
        Dim dir As ResourceId = NewFolder(fs)
        ' "ü" and "ß" take two bytes each in UTF-8, so the 16 characters make 18 bytes. The listed
        ' Size is compared against that byte count.
        Dim data As Byte() = Encoding.UTF8.GetBytes("0123456789 grüße")
        Dim id As ResourceId = Upload(fs, dir, "a b.txt", data)

        Dim e As ResourceInfo = Assert.Single(fs.GetEntries(dir))
        Assert.Equal("a b.txt", UriUtil.GetLastName(e.Id.Uri))
        Assert.Equal(CLng(data.Length), e.Size)
        Dim start As Long = 0, length As Long = -1
        Assert.Equal(data, Download(fs, id, start, length))
        start = 2 : length = 3
        ' Bytes 2 to 4 are the ASCII digits "234".
        Assert.Equal(Encoding.ASCII.GetBytes("234"), Download(fs, id, start, length))
        Assert.Equal(2L, start)
        Assert.Equal(3L, length)
        fs.Delete(dir)
    End Sub

    <Fact> Public Sub CreatesRenamesCopiesAndDeletes()
        Dim fs As FsBase = Setting().GetClient()
        Dim dir As ResourceId = NewFolder(fs)
        Dim sub1 As ResourceId = DirectCast(fs.CreateCollection(dir, "sub"), ResourceId)
        Upload(fs, sub1, "f.txt", New Byte() {1, 2, 3})
        ' Renaming a folder with Nothing as destination returns the new id, which is used as the
        ' copy source.
        Dim renamed As ResourceId = DirectCast(fs.Move(sub1, Nothing, "renamed", False), ResourceId)
        fs.Copy(renamed, dir, "copy", False)

        ' The folder itself comes first, then its children. The names are sorted because the
        ' listing order is not asserted.
        Dim all As ResourceInfo() = fs.GetInfoAndEntries(dir)
        Assert.Equal(dir.Uri, all(0).Id.Uri)
        Assert.Equal({"copy", "renamed"}, all.Skip(1).Select(Function(i) UriUtil.GetLastName(i.Id.Uri)).OrderBy(Function(n) n))
        Assert.True(all.Skip(1).All(Function(i) i.IsCollection))
        ' The copied folder's URI needs a trailing slash, and its single entry shows the copy took
        ' "f.txt" along.
        Assert.Single(fs.GetEntries(New ResourceId(UriUtil.AddLastSlash(UriUtil.CombineName(dir.Uri, "copy")), fs)))

        fs.Delete(renamed)
        ' Only "copy" remains once "renamed" is deleted.
        Assert.Single(fs.GetEntries(dir))
        fs.Delete(dir)
    End Sub

    <Fact> Public Sub SetsTimesAndAttributes()
        Dim fs As FsBase = Setting().GetClient()
        Dim dir As ResourceId = NewFolder(fs)
        Dim id As ResourceId = Upload(fs, dir, "t.txt", New Byte() {0})
        Dim lm As New DateTime(2020, 1, 2, 3, 4, 5, DateTimeKind.Utc), ct As New DateTime(2019, 6, 7, 8, 9, 10, DateTimeKind.Utc)
        fs.SetProperties(id, New ResourceProperties(lm, ct, Date.MinValue, FileAttributes.ReadOnly))

        Dim info As ResourceInfo = fs.GetInfo(id.Uri)
        ' Times are compared in UTC against the DateTimeKind.Utc values that were set.
        Assert.Equal(lm, info.LastModifiedTime.ToUniversalTime())
        Assert.Equal(ct, info.CreationTime.ToUniversalTime())
        Assert.Equal(FileAttributes.ReadOnly, info.Attribute)
        fs.Delete(dir)
    End Sub

    <Fact> Public Sub AddsAndRemovesCustomProperty()
        Dim fs As FsBase = Setting().GetClient()
        Dim dir As ResourceId = NewFolder(fs)
        Dim id As ResourceId = Upload(fs, dir, "p.txt", New Byte() {0})
        ' The property window edits custom properties only with this ability.
        Assert.NotEqual(FsAbility.None, fs.Ability And FsAbility.[Property])
        Dim original As ResourceInfo = fs.GetInfo(id.Uri)
        ' The edited clone and the untouched original are both passed to SetResourceInfo.
        Dim edited As ResourceInfo = CType(original.Clone(), ResourceInfo)
        edited.Properties.Add("x:color", "blue", "Added", False)
        Dim added As ResourceInfo = CType(fs.SetResourceInfo(edited, original), ResourceInfo)
        Assert.Equal("blue", fs.GetInfo(id.Uri).Properties("x:color").Value)
        ' The info returned by the first call serves as the original for the removal, so the
        ' second call starts from the state after the addition.
        edited = CType(added.Clone(), ResourceInfo)
        edited.Properties.Remove("x:color")
        fs.SetResourceInfo(edited, added)
        Assert.False(fs.GetInfo(id.Uri).Properties.Contains("x:color"))
        fs.Delete(dir)
    End Sub

    <Fact> Public Sub OptionsShowDavClassesAndAuthType()
        ' InnerGetClient gives the concrete WebdavFs, whose GetResourceOptions and LastAuthType
        ' are not on FsBase.
        Dim fs As WebdavFs = Setting().InnerGetClient()
        Dim opt As DavResourceOptions = fs.GetResourceOptions(Root)
        Assert.True(opt.DAVSupported("1"))
        Assert.True(opt.DAVSupported("2"))
        Assert.True(opt.CanGetProperty)
        Assert.Equal("Basic", fs.LastAuthType)
    End Sub

    <Fact> Public Sub WrongPasswordAsksAgainAndRightOneConnects()
        Dim s As ConnectionSetting = Setting("wrong")
        Dim ex = Assert.Throws(Of UnauthorizedException)(Function() s.GetClient().GetInfoAndEntries(Root))
        ' A wrong password raises UnauthorizedException with CanRetry True, so the password can be
        ' asked for again.
        Assert.True(ex.CanRetry)
        Dim fs As FsBase = s.GetClient()
        ' A new client on the same setting fails too, here on an empty upload that goes through
        ' OpenWrite and CloseWrite.
        Assert.Throws(Of UnauthorizedException)(Sub() fs.CloseWrite(fs.OpenWrite(New ResourceId(Root, fs), "x.txt", 0, New ResourceProperties())))

        s.SetUserPass(Nothing, Env("WEBDAV_PASS", "davpass"))
        ' After the right password is set on the same setting, a new client can read the root as a
        ' collection.
        Assert.True(s.GetClient().GetInfo(Root).IsCollection)
    End Sub

    <Fact> Public Sub IntegratedAuthFailureCannotBeRetried()
        Dim s As ConnectionSetting = Setting()
        s.UseDefaultCredential = True
        Dim ex = Assert.Throws(Of UnauthorizedException)(Function() s.GetClient().GetInfo(Root))
        ' When the process's own credentials are used, the failure has CanRetry False.
        Assert.False(ex.CanRetry)
    End Sub

    <Fact> Public Sub MissingFolderIsNotFound()
        Dim fs As FsBase = Setting().GetClient()
        ' The random folder name, with its trailing slash, must give
        ' RemoteResourceNotFoundException rather than an empty listing.
        Assert.Throws(Of RemoteResourceNotFoundException)(Function() fs.GetInfoAndEntries(UriUtil.CombineName(Root, "missing-" & Guid.NewGuid.ToString("N") & "/")))
    End Sub

    <Fact> Public Sub CopyOntoExistingWithoutOverwriteFails()
        Dim fs As FsBase = Setting().GetClient()
        Dim dir As ResourceId = NewFolder(fs)
        Dim a As ResourceId = Upload(fs, dir, "a.txt", New Byte() {1})
        Upload(fs, dir, "b.txt", New Byte() {2, 2})
        Assert.Throws(Of DestinationAlreadyExistsException)(Function() fs.Copy(a, dir, "b.txt", False))
        fs.Copy(a, dir, "b.txt", True)
        ' Overwriting replaced the 2-byte "b.txt" with the 1-byte content of "a.txt".
        Assert.Equal(1L, fs.GetInfo(dir, "b.txt").Size)
        fs.Delete(dir)
    End Sub

    <Fact> Public Sub ParsesMultistatusWithSeveralEntries()
        Dim fs As WebdavFs = Setting().InnerGetClient()
        Dim xml As String = "<?xml version=""1.0""?><D:multistatus xmlns:D=""DAV:"" xmlns:M=""urn:schemas-microsoft-com:"">" &
            "<D:response><D:href>http://other.invalid/dav/d/</D:href><D:propstat><D:prop><D:resourcetype><D:collection/></D:resourcetype>" &
            "<D:getlastmodified>Tue, 01 Dec 2020 10:00:00 GMT</D:getlastmodified></D:prop><D:status>HTTP/1.1 200 OK</D:status></D:propstat></D:response>" &
            "<D:response><D:href>/dav/d/a%20b.txt</D:href><D:propstat><D:prop><D:resourcetype/><D:getcontentlength>42</D:getcontentlength>" &
            "<D:getlastmodified>Tue, 01 Dec 2020 10:00:00 GMT</D:getlastmodified><M:Win32LastModifiedTime>Wed, 02 Jan 2019 03:04:05 GMT</M:Win32LastModifiedTime>" &
            "<M:Win32FileAttributes>00000021</M:Win32FileAttributes></D:prop><D:status>HTTP/1.1 200 OK</D:status></D:propstat>" &
            "<D:propstat><D:prop><D:getcontentlength>7</D:getcontentlength></D:prop><D:status>HTTP/1.1 404 Not Found</D:status></D:propstat></D:response>" &
            "</D:multistatus>"
        ' The base is given without a trailing slash, and the first href points at another host.
        ' The asserts expect that entry under the base host with a trailing slash. The second href
        ' is relative, and its %20 becomes a space in the last name.
        Dim r As ResourceInfo() = fs.ParseMultistatus(xml, New Uri("http://127.0.0.1:8081/dav/d"))

        Assert.Equal(2, r.Length)
        Assert.Equal(New Uri("http://127.0.0.1:8081/dav/d/"), r(0).Id.Uri)
        Assert.True(r(0).IsCollection)
        Assert.Equal(New DateTime(2020, 12, 1, 10, 0, 0, DateTimeKind.Utc), r(0).LastModifiedTime.ToUniversalTime())
        Assert.Equal("a b.txt", UriUtil.GetLastName(r(1).Id.Uri))
        Assert.False(r(1).IsCollection)
        ' The size is 42 because the 404 propstat, which carries 7, is ignored.
        Assert.Equal(42L, r(1).Size)
        ' For the file, Win32LastModifiedTime (2019) is used over getlastmodified (2020). The
        ' folder has only getlastmodified and keeps it.
        Assert.Equal(New DateTime(2019, 1, 2, 3, 4, 5, DateTimeKind.Utc), r(1).LastModifiedTime.ToUniversalTime())
        ' The Win32FileAttributes value is expected to map to ReadOnly together with Archive.
        Assert.Equal(FileAttributes.ReadOnly Or FileAttributes.Archive, r(1).Attribute)
    End Sub
End Class
