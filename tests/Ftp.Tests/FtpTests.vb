Imports System.IO
Imports System.Net.Security
Imports System.Reflection
Imports Valrador.Fs
Imports Valrador.Fs.Ftp
Imports Xunit

' Runs against the vsftpd that .ci/servers/ftp.sh starts (FTP_HOST, FTP_PORT, FTP_USER, FTP_PASS).
Public Class FtpFsTests
    ''' <summary>
    ''' An unset or empty variable falls back to the default.
    ''' </summary>
    Private Shared Function Env(ByVal name As String, ByVal def As String) As String
        Dim v As String = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrEmpty(v), def, v)
    End Function

    Private Shared Function NewSetting(Optional ByVal scheme As String = "ftp", Optional ByVal pass As String = Nothing) As FTPConnectionSetting
        Dim s As New FTPConnectionSetting()
        ' The scheme argument switches between ftp and ftps on the same host and port.
        s.TargetUri = New Uri(scheme & "://" & Env("FTP_HOST", "127.0.0.1") & ":" & Env("FTP_PORT", "2121") & "/")
        s.SetUserPass(Env("FTP_USER", "ftpuser"), If(pass, Env("FTP_PASS", "ftppass")))
        Return s
    End Function

    Private Shared Function NewFolder(ByVal fs As FsBase) As ResourceId
        Dim root As New ResourceId(fs.ConnectionSetting.TargetUri, fs)
        ' Each test works in a new folder with a random 8-character name, so runs and tests do not
        ' see each other's files.
        Return CType(fs.CreateCollection(root, "t" & Guid.NewGuid().ToString("N").Substring(0, 8)), ResourceId)
    End Function

    Private Shared Function Upload(ByVal fs As FsBase, ByVal parent As ResourceId, ByVal name As String, ByVal data As Byte()) As ResourceId
        Dim st As Stream = fs.OpenWrite(parent, name, data.Length, Nothing)
        st.Write(data, 0, data.Length)
        Return CType(fs.CloseWrite(st), ResourceId)
    End Function

    Private Shared Function Download(ByVal fs As FsBase, ByVal id As ResourceId) As Byte()
        ' Start 0 with length -1 asks for the whole file.
        Dim start As Long = 0, length As Long = -1
        Using st As Stream = fs.OpenRead(id, start, length), ms As New MemoryStream()
            st.CopyTo(ms)
            Return ms.ToArray()
        End Using
    End Function

    Private Shared Function Find(ByVal entries As ResourceInfo(), ByVal name As String) As ResourceInfo
        Return entries.FirstOrDefault(Function(e) UriUtil.GetLastName(e.Id.Uri) = name)
    End Function

    Private Shared Sub UploadListDownload(ByVal fs As FsBase)
        Dim dir As ResourceId = NewFolder(fs)
        ' The pattern i Mod 251 does not line up with power-of-two buffer sizes, so a misplaced or
        ' repeated block changes the bytes.
        Dim data As Byte() = Enumerable.Range(0, 200000).Select(Function(i) CByte(i Mod 251)).ToArray()
        Upload(fs, dir, "a b.bin", data)
        ' The space and the é check that such names survive upload and listing.
        Upload(fs, dir, "caf" & ChrW(&HE9) & ".txt", New Byte() {65})
        Dim entries As ResourceInfo() = fs.GetEntries(dir)
        Assert.Equal(2, entries.Length)
        Assert.Equal(1L, Find(entries, "caf" & ChrW(&HE9) & ".txt").Size)
        Dim big As ResourceInfo = Find(entries, "a b.bin")
        Assert.Equal(200000L, big.Size)
        Assert.Equal(data, Download(fs, big.Id))
    End Sub

    <Fact> Public Sub UploadsListsAndDownloads()
        Dim fs As FtpFs = CType(NewSetting().GetClient(), FtpFs)
        UploadListDownload(fs)
        ' FEAT and OPTS UTF8 ON are injected into FtpWebRequest's command pipeline.
        Assert.True(fs.Utf8Negotiated)
        ' The server's feature lines must include one that advertises UTF8.
        Assert.Contains(fs.LastFeatResponse, Function(l) l.Contains("UTF8"))
    End Sub

    <Fact> Public Sub RenamesAndDeletes()
        Dim fs As FsBase = NewSetting().GetClient()
        Dim dir As ResourceId = NewFolder(fs)
        Dim sub1 As ResourceId = CType(fs.CreateCollection(dir, "sub"), ResourceId)
        Dim f As ResourceId = Upload(fs, dir, "old.txt", New Byte() {1, 2, 3})
        ' A folder is deleted with what it holds.
        Upload(fs, sub1, "in.txt", New Byte() {4})
        ' A nested folder with its own file checks that deleting sub reaches more than one level
        ' down.
        Upload(fs, CType(fs.CreateCollection(sub1, "deeper"), ResourceId), "in.txt", New Byte() {5})
        fs.Move(f, Nothing, "new.txt", False)
        ' new.txt is now taken by the renamed file, so renaming sub to that name must fail when
        ' the last argument is False.
        Assert.Throws(Of DestinationAlreadyExistsException)(Function() fs.Move(sub1, Nothing, "new.txt", False))
        Dim entries As ResourceInfo() = fs.GetEntries(dir)
        Assert.Null(Find(entries, "old.txt"))
        Assert.True(Find(entries, "sub").IsCollection)
        fs.Delete(Find(entries, "new.txt").Id)
        fs.Delete(Find(entries, "sub").Id)
        Assert.Empty(fs.GetEntries(dir))
    End Sub

    <Fact> Public Sub ChmodSetsPermission()
        Dim fs As FtpFs = CType(NewSetting().GetClient(), FtpFs)
        Dim f As ResourceId = Upload(fs, NewFolder(fs), "p.txt", New Byte() {1})
        ' The mode is reported as octal digits, and a new upload reads back as 644.
        Assert.Equal("644", fs.GetInfo(f.Uri).Properties("permission").Value)
        ' &O600 is an octal literal, so it matches the 600 read back.
        fs.Chmod(f, &O600)
        Assert.Equal("600", fs.GetInfo(f.Uri).Properties("permission").Value)
    End Sub

    <Fact> Public Sub MissingFolderIsNotFound()
        Dim fs As FsBase = NewSetting().GetClient()
        ' A folder that was never created must raise RemoteResourceNotFoundException, not return
        ' an empty listing.
        Dim missing As New ResourceId(New Uri(fs.ConnectionSetting.TargetUri, "no-such-folder/"), fs)
        Assert.Throws(Of RemoteResourceNotFoundException)(Function() fs.GetEntries(missing))
    End Sub

    <Fact> Public Sub WrongPasswordIsUnauthorized()
        Dim fs As FsBase = NewSetting(pass:="wrong").GetClient()
        Dim ex As UnauthorizedException = Assert.Throws(Of UnauthorizedException)(Function() fs.GetEntries(New ResourceId(fs.ConnectionSetting.TargetUri, fs)))
        ' The main window asks for the login again only when CanRetry is set.
        Assert.True(ex.CanRetry)
    End Sub

    <Fact> Public Sub UncheckedRememberIsNotSaved()
        ' As the main window asks again after a refused login: first with Remember ticked, then unticked.
        Dim s As FTPConnectionSetting = NewSetting()
        ' The timer looks for the AuthDialog every 100 ms, sets Remember and answers OK, and it
        ' stops itself so each pass answers exactly one dialog.
        For Each remember As Boolean In {True, False}
            Dim t As New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   Dim d As AuthDialog = System.Windows.Forms.Application.OpenForms.OfType(Of AuthDialog).FirstOrDefault
                                   If d Is Nothing Then Return
                                   t.Stop()
                                   d.Remember = remember
                                   d.DialogResult = System.Windows.Forms.DialogResult.OK
                               End Sub
            t.Start()
            ' DoAuthorization returns True once the dialog is answered with OK.
            Assert.True(s.DoAuthorization(Nothing, s.TargetUri, True))
            t.Dispose()
        Next
        ' The last, unticked answer decides, so the setting is not marked for saving even though
        ' the first answer was ticked.
        Assert.False(s.IsNeedPersist)
    End Sub

    <Fact> Public Sub ExplicitFtpsRefusesSelfSignedCertUntilIgnored()
        Dim setting As FTPConnectionSetting = NewSetting("ftps")
        Dim fs As FsBase = setting.GetClient()
        Dim root As New ResourceId(setting.TargetUri, fs)
        ' The first listing must fail, and the errors must include a chain error.
        Dim ex As RemoteCertificateErrorException = Assert.Throws(Of RemoteCertificateErrorException)(Function() fs.GetEntries(root))
        Assert.True((ex.Errors And SslPolicyErrors.RemoteCertificateChainErrors) <> 0)
        ' As the main window does when the user picks Ignore.
        setting.CertErrorIgnores = ex.Errors
        ' After the errors are copied into CertErrorIgnores, the same client lists and transfers,
        ' and it reports the connection as a Warning.
        UploadListDownload(fs)
        Assert.Equal(SecureType.Warning, fs.LastSecureType)
        ' What the connection test shows as the TLS version.
        Dim test As MethodInfo = GetType(FtpFs).GetMethod("TestConnection", BindingFlags.Instance Or BindingFlags.NonPublic)
        ' TestConnection is not public, so reflection calls it, and its text must begin with TLS.
        Assert.StartsWith("TLS", CStr(test.Invoke(fs, New Object() {setting.TargetUri})))
    End Sub
End Class

Public Class ListParsingTests
    Private Shared Function Parse(ByVal listing As String) As List(Of ResourceInfo)
        Dim s As New FTPConnectionSetting()
        s.TargetUri = New Uri("ftp://127.0.0.1/d/")
        Dim fs As FsBase = s.GetClient()
        ' ParseLISTResponse is non-public and gets the raw LIST text along with the folder URI
        ' that the entries belong under.
        Dim m As MethodInfo = GetType(FtpFs).GetMethod("ParseLISTResponse", BindingFlags.Instance Or BindingFlags.NonPublic)
        Return CType(m.Invoke(fs, New Object() {listing, s.TargetUri}), List(Of ResourceInfo))
    End Function

    <Fact> Public Sub ReadsUnixLines()
        Dim r As List(Of ResourceInfo) = Parse(String.Join(vbCrLf, _
            "total 8", _
            "drwxr-xr-x    2 1001     1001         4096 Dec 15 00:05 .", _
            "drwxr-sr-t    2 1001     1001         4096 Jan 02  2020 old dir", _
            "-rw-r--r--    1 1001     1001       123456 Dec 15 00:05 a b.txt"))
        ' The total line and the . entry are dropped, which leaves two entries.
        Assert.Equal(2, r.Count)
        Assert.Equal("ftp://127.0.0.1/d/old%20dir/", r(0).Id.Uri.AbsoluteUri)
        Assert.True(r(0).IsCollection)
        ' A year given in place of a time gives that day at midnight.
        Assert.Equal(New Date(2020, 1, 2), r(0).LastModifiedTime)
        ' drwxr-sr-t gives 3755: setgid (2) plus sticky (1) make the leading 3, and the s and t
        ' still count as execute bits, so the rest is 755.
        Assert.Equal("3755", r(0).Properties("permission").Value)
        Assert.Equal("ftp://127.0.0.1/d/a%20b.txt", r(1).Id.Uri.AbsoluteUri)
        Assert.Equal(123456L, r(1).Size)
        ' With no special bits, the mode has three digits.
        Assert.Equal("644", r(1).Properties("permission").Value)
    End Sub

    <Fact> Public Sub ReadsDosLines()
        Dim r As List(Of ResourceInfo) = Parse(String.Join(vbCrLf, _
            "11-13-18  12:46PM       <DIR>          Sub Folder", _
            "01-26-18  02:07PM             16868268 page.cap"))
        Assert.Equal(2, r.Count)
        Assert.True(r(0).IsCollection)
        ' A <DIR> line is a folder: its URI gets a trailing slash and keeps the inner space,
        ' escaped.
        Assert.Equal("ftp://127.0.0.1/d/Sub%20Folder/", r(0).Id.Uri.AbsoluteUri)
        Assert.False(r(1).IsCollection)
        Assert.Equal(16868268L, r(1).Size)
        ' The PM hour 02 becomes 14, and the two-digit year gains its century.
        Assert.Equal(New Date(2018, 1, 26, 14, 7, 0), r(1).LastModifiedTime)
    End Sub
End Class
