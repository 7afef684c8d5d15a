Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Valrador.Fs
Imports Valrador.Fs.SkyDrive
Imports Xunit

' Runs against the OneDrive stand-in (bash stubs/standins.sh start) at STANDINS_URL.
Public Class SkyDriveFsTests
    ''' <summary>
    ''' The shared constructor runs before this class is first used. It points the plug-in's shared
    ''' settings at the test endpoints for every client created afterwards.
    ''' </summary>
    Shared Sub New()
        Dim base As String = If(Environment.GetEnvironmentVariable("STANDINS_URL"), "http://127.0.0.1:8790/")
        Dim settings As Global.Valrador.Fs.SkyDrive.My.MySettings = Global.Valrador.Fs.SkyDrive.My.MySettings.Default
        settings("ApiUri") = base & "onedrive/v1.0/"
        settings("ProfileUri") = base & "onedrive/v5.0/me"
        settings("AuthorizeUri") = base & "onedrive/oauth20_authorize.srf"
        settings("TokenUri") = base & "onedrive/oauth20_token.srf"
    End Sub

    ''' <summary>Signs in with the plug-in's token call and a code from the stand-in's authorize page.</summary>
    Private Shared Function SignedIn() As SkyDriveConnectionSetting
        ' This root URI is also where NewFolder creates each test's folder.
        Dim s As New SkyDriveConnectionSetting With {.TargetUri = New Uri("onedrive:///")}
        Dim page As String
        Using wc As New WebClient
            page = wc.DownloadString(SkyDriveFs.CreateAuthUri())
        End Using
        ' InnerGetClient gives the SkyDriveFs directly, so no cast is needed. tokens(0) becomes
        ' the user name and tokens(1) the password, which RefreshesTheTokenOn401 relies on.
        Dim tokens As String() = s.InnerGetClient.GetAccessToken(Regex.Match(page, "id=""code"">([^<]+)<").Groups(1).Value)
        s.SetUserPass(tokens(0), tokens(1))
        Return s
    End Function

    Private Shared Function NewFolder(fs As FsBase) As ResourceId
        ' For this client CreateCollection returns a ResourceInfo, and the new folder's id is
        ' taken from it.
        Return CType(fs.CreateCollection(New ResourceId(New Uri("onedrive:///"), fs), "t" & Guid.NewGuid.ToString("N").Substring(0, 8)), ResourceInfo).Id
    End Function

    Private Shared Function Upload(fs As FsBase, parent As ResourceId, name As String, data As Byte()) As ResourceInfo
        Dim st As Stream = fs.OpenWrite(parent, name, data.Length, Nothing)
        st.Write(data, 0, data.Length)
        Return CType(fs.CloseWrite(st), ResourceInfo)
    End Function

    ''' <summary>
    ''' start and length are ByRef, so OpenRead could change them. UploadsListsAndDownloads checks
    ''' afterwards that they still hold 1000 and 500.
    ''' </summary>
    Private Shared Function Download(fs As FsBase, id As ResourceId, ByRef start As Long, ByRef length As Long) As Byte()
        Using st As Stream = fs.OpenRead(id, start, length), ms As New MemoryStream
            st.CopyTo(ms)
            Return ms.ToArray
        End Using
    End Function

    Private Shared Function Names(fs As FsBase, dir As ResourceId) As String()
        ' Ordinal sorting makes the expected arrays independent of server order. It puts "a b.txt"
        ' before "big.bin" and "sub" before "sub2".
        Return fs.GetEntries(dir).Select(Function(e) UriUtil.GetLastName(e.Id.Uri)).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray
    End Function

    <Fact> Public Sub ReadsTheAccount()
        Dim account As SkyDriveFs.AccountInfo = SignedIn().InnerGetClient.GetAccountInfo
        Assert.False(String.IsNullOrEmpty(account.id))
        Assert.False(String.IsNullOrEmpty(account.name))
        Assert.False(String.IsNullOrEmpty(account.update_time))
    End Sub

    <Fact> Public Sub UploadsListsAndDownloads()
        Dim fs As SkyDriveFs = SignedIn().InnerGetClient
        fs.UploadSessionThreshold = 100000
        ' Fragments are 320 * 1024 = 327680 bytes, so the 700000-byte file splits into 327680,
        ' 327680 and 44640. The 1-byte and 2-byte files stay under the 100000 threshold.
        fs.UploadFragmentSize = 320 * 1024
        Dim dir As ResourceId = NewFolder(fs)
        Dim big As Byte() = Enumerable.Range(0, 700000).Select(Function(i) CByte(i Mod 251)).ToArray
        Assert.Equal(700000L, Upload(fs, dir, "big.bin", big).Size)
        Upload(fs, dir, "a b.txt", New Byte() {65})
        Dim sub1 As ResourceId = CType(fs.CreateCollection(dir, "sub"), ResourceInfo).Id
        Upload(fs, sub1, "c.txt", New Byte() {1, 2})
        fs.CreateCollection(dir, "sub2")
        ' The stand-in answers three children a page.
        Assert.Equal({"a b.txt", "big.bin", "sub", "sub2"}, Names(fs, dir))
        Assert.Equal(2L, fs.GetInfo(UriUtil.CombineName(sub1.Uri, "c.txt")).Size)
        Dim b As ResourceInfo = fs.GetInfo(UriUtil.CombineName(dir.Uri, "big.bin"))
        ' VB passes the literals 0 and -1 to the ByRef parameters as temporary copies.
        Assert.Equal(big, Download(fs, b.Id, 0, -1))
        Dim start As Long = 1000, length As Long = 500
        Assert.Equal(big.Skip(1000).Take(500).ToArray, Download(fs, b.Id, start, length))
        Assert.Equal(1000L, start)
        Assert.Equal(500L, length)
    End Sub

    <Fact> Public Sub WorkaroundsUploadUnderAnotherNameAndRename()
        Dim fs As SkyDriveFs = SignedIn().InnerGetClient
        fs.AddDummyExtension = True
        fs.LongFilenameResumeUploadWorkaround = True
        ' The 11-byte file is past the 10-byte threshold, and its name is 124 characters long (120
        ' plus ".doc"). This drives both workarounds on the same upload.
        fs.UploadSessionThreshold = 10
        Dim dir As ResourceId = NewFolder(fs)
        Dim name As String = New String("n"c, 120) & ".doc"
        Dim info As ResourceInfo = Upload(fs, dir, name, New Byte() {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11})
        Assert.Equal(name, UriUtil.GetLastName(info.Id.Uri))
        ' Only the requested name is listed, so any other name used during the upload is gone.
        Assert.Equal({name}, Names(fs, dir))
    End Sub

    <Fact> Public Sub RenamesMovesCopiesAndDeletes()
        Dim fs As SkyDriveFs = SignedIn().InnerGetClient
        Dim dir As ResourceId = NewFolder(fs)
        Dim f As ResourceId = Upload(fs, dir, "f.txt", New Byte() {7}).Id
        Dim sub1 As ResourceId = CType(fs.CreateCollection(dir, "sub"), ResourceInfo).Id
        Assert.Throws(Of DestinationAlreadyExistsException)(Function() fs.CreateCollection(dir, "sub"))
        ' Nothing as the parent renames in place. The next call passes Nothing as the name, so the
        ' file keeps "g.txt" while moving into sub1.
        Dim g As ResourceId = CType(fs.Move(f, Nothing, "g.txt", False), ResourceInfo).Id
        Dim moved As ResourceId = CType(fs.Move(g, sub1, Nothing, False), ResourceInfo).Id
        ' Copy returns the new item's info; its size of 1 matches the single byte uploaded.
        Dim copied As ResourceInfo = CType(fs.Copy(moved, dir, "h.txt", False), ResourceInfo)
        Assert.Equal(1L, copied.Size)
        Assert.Equal({"h.txt", "sub"}, Names(fs, dir))
        Assert.Equal({"g.txt"}, Names(fs, sub1))
        fs.Delete(sub1)
        ' Deleting the folder also removes g.txt inside it, and the folder's URI no longer
        ' resolves.
        Assert.Throws(Of RemoteResourceNotFoundException)(Function() fs.GetInfo(sub1.Uri))
    End Sub

    <Fact> Public Sub CreatesListsAndDeletesSharingLinks()
        Dim fs As SkyDriveFs = SignedIn().InnerGetClient
        Dim f As ResourceId = Upload(fs, NewFolder(fs), "s.txt", New Byte() {1}).Id
        Dim view As SkyDriveFs.SharingLink = fs.CreateSharingLink(f, False)
        Assert.Equal("created", view.state)
        ' Asking again for a view link returns the existing one, with state "exists". The edit
        ' link is separate, so two links are listed.
        Assert.Equal("exists", fs.CreateSharingLink(f, False).state)
        Assert.True(fs.CreateSharingLink(f, True).editable)
        Assert.Equal(2, fs.GetSharingLinks(f).Length)
        ' Deleting the view link by its id leaves only the edit link.
        fs.DeleteSharingLink(f, view.id)
        Assert.Equal({True}, fs.GetSharingLinks(f).Select(Function(l) l.editable).ToArray)
    End Sub

    <Fact> Public Sub RefreshesTheTokenOn401()
        Dim s As SkyDriveConnectionSetting = SignedIn()
        ' Only the access token is made invalid, while the refresh token stays as the password.
        ' The 401 is answered by refreshing, and the new tokens land in the setting.
        s.SetUserPass("expired", s.Password)
        Dim fs As SkyDriveFs = s.InnerGetClient
        Assert.True(fs.GetInfo(New Uri("onedrive:///")).IsCollection)
        Assert.NotEqual("expired", s.UserName)
        s.Reset()
        ' With an unusable refresh token as well, the call must fail with an UnauthorizedException
        ' that is marked retryable.
        s.SetUserPass("expired", "revoked")
        Assert.True(Assert.Throws(Of UnauthorizedException)(Function() fs.GetInfo(New Uri("onedrive:///"))).CanRetry)
    End Sub
End Class
