Imports System.IO
Imports System.Security.Authentication
Imports Valrador.Fs
Imports Valrador.Fs.Sftp
Imports Xunit

' Against .ci/servers/sftp.sh (Debian's sshd on 127.0.0.1); the env vars default to that script's values.
Public Class SftpFsTests
    Private Shared Function Env(name As String, def As String) As String
        Dim v As String = Environment.GetEnvironmentVariable(name)
        ' An empty variable falls back to the default, just as an unset one does.
        Return If(String.IsNullOrEmpty(v), def, v)
    End Function

    Private Shared ReadOnly User As String = Env("SFTP_USER", "sftpuser")

    Private Shared Function Setting(Optional password As String = Nothing) As SftpConnectionSetting
        Dim s As New SftpConnectionSetting
        ' The target is the user's home directory, so listings and new test folders land there.
        s.TargetUri = New Uri("sftp://" & Env("SFTP_HOST", "127.0.0.1") & ":" & Env("SFTP_PORT", "2222") & "/home/" & User & "/")
        s.SetUserPass(User, If(password, Env("SFTP_PASS", "sftppass")))
        s.Proxy = ProxyType.NoProxy
        Return s
    End Function

    ' The setting form stores the key shown in HostKeyConfirmDialog once the user accepts it.
    Private Shared Function Confirmed(s As SftpConnectionSetting) As SftpConnectionSetting
        ' CheckConnection reports the key the server presented. Storing it lets the test's later
        ' clients connect without the confirmation dialog that
        ' AcceptedHostKeyDoesNotPersistTheSignIn answers.
        s.HostKey = DirectCast(s.GetClient(), SftpFs).CheckConnection(s.TargetUri).HostKey
        Return s
    End Function

    ' A fresh folder in the user's home for one test, and the client that made it.
    Private Shared Function NewFolder(ByRef fs As FsBase) As ResourceId
        fs = Confirmed(Setting()).GetClient()
        ' The second Setting() is built only for its TargetUri. The "N" format gives 32 hex
        ' digits, so folders from separate runs do not collide.
        Return DirectCast(fs.CreateCollection(New ResourceId(Setting().TargetUri, fs), "t" & Guid.NewGuid().ToString("N")), ResourceId)
    End Function

    Private Shared Function Upload(fs As FsBase, st As Stream, data As Byte()) As ResourceId
        st.Write(data, 0, data.Length)
        ' CloseWrite finishes the upload and returns the file's id, which later reads use.
        Return DirectCast(fs.CloseWrite(st), ResourceId)
    End Function

    Private Shared Function Download(fs As FsBase, id As ResourceId, start As Long, length As Long) As Byte()
        Using st As Stream = fs.OpenRead(id, start, length), ms As New MemoryStream
            st.CopyTo(ms)
            Return ms.ToArray()
        End Using
    End Function

    ' A relay to the test server that hands on the server's bytes in pieces of 1000 with short
    ' pauses, as a slow network does; the client's bytes go on unchanged.
    Private Shared Function SlowRelay() As Integer
        ' Port 0 lets the OS choose. The port is returned while the thread waits for its single
        ' connection.
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim relay As New Threading.Thread(
            Sub()
                Using c As Net.Sockets.TcpClient = l.AcceptTcpClient(), server As New Net.Sockets.TcpClient(Env("SFTP_HOST", "127.0.0.1"), CInt(Env("SFTP_PORT", "2222")))
                    ' Only one client is relayed, so the listener stops after the first accept.
                    l.Stop()
                    ' Client-to-server bytes are copied in the background and not awaited. The
                    ' loop below carries the other direction on this thread.
                    c.GetStream().CopyToAsync(server.GetStream())
                    Dim buf(999) As Byte
                    ' Read returns 0 once the server closes. That ends the loop and disposes both
                    ' sockets.
                    Dim n As Integer = server.GetStream().Read(buf, 0, buf.Length)
                    Do While n > 0
                        c.GetStream().Write(buf, 0, n)
                        ' The pause, together with 1000-byte reads, means the client sees packets
                        ' arrive cut into pieces.
                        Threading.Thread.Sleep(2)
                        n = server.GetStream().Read(buf, 0, buf.Length)
                    Loop
                End Using
            End Sub) With {.IsBackground = True}
        relay.Start()
        Return DirectCast(l.LocalEndpoint, Net.IPEndPoint).Port
    End Function

    <Theory>
    <InlineData("curve25519-sha256", "ssh-ed25519", "aes256-ctr", "hmac-sha2-512")>
    <InlineData("diffie-hellman-group14-sha256", "rsa-sha2-256", "aes128-ctr", "hmac-sha2-256")>
    <InlineData("diffie-hellman-group-exchange-sha256", "rsa-sha2-512", "aes192-ctr", "hmac-sha2-512")>
    Public Sub NegotiatesEachAlgorithmAndLists(kex As String, hostkey As String, cipher As String, mac As String)
        ' Every algorithm list is cut to one entry, so the connection can succeed only if exactly
        ' that algorithm is negotiated.
        Dim s As SftpConnectionSetting = Setting()
        s.KexMethods = {kex}
        s.HostKeyAlgorithms = {hostkey}
        s.Ciphers = {cipher}
        s.Macs = {mac}
        ' Confirmed already runs with the restricted lists, so the stored key has the same type as
        ' the one negotiated here.
        Dim r As SftpFs.ConnectionCheckResult = DirectCast(Confirmed(s).GetClient(), SftpFs).CheckConnection(s.TargetUri)
        Assert.Null(r.ex)
        Assert.Equal("3", r.SftpVersion)
        ' The result lists one line per algorithm kind, joined by CRLF, in this order.
        Assert.Equal(String.Join(vbCrLf, "kex: " & kex, "hostkey: " & hostkey, "cipher: " & cipher, "mac: " & mac), r.SelectedKeyExchangeInfo)
        Dim fs As FsBase = s.GetClient()
        ' The home directory must list .profile as a regular file.
        Assert.Contains(fs.GetEntries(New ResourceId(s.TargetUri, fs)), Function(e) UriUtil.GetLastName(e.Id.Uri) = ".profile" AndAlso Not e.IsCollection)
    End Sub

    <Fact> Public Sub WritesAndReadsBackWithOffset()
        Dim fs As FsBase = Nothing
        Dim dir As ResourceId = NewFolder(fs)
        ' The array has 300000 bytes (indexes 0 to 299999). Seed 1 gives the same content on every
        ' run.
        Dim data(299999) As Byte
        Call New Random(1).NextBytes(data)
        Dim id As ResourceId = Upload(fs, fs.OpenWrite(dir, "a b.bin", data.Length, Nothing), data)
        Dim info As ResourceInfo = fs.GetInfo(dir, "a b.bin")
        Assert.Equal(CLng(data.Length), info.Size)
        Assert.Equal(data, Download(fs, id, 0, -1))
        ' A ranged read from offset 1000 for 200000 bytes must return exactly that slice.
        Assert.Equal(data.Skip(1000).Take(200000).ToArray(), Download(fs, id, 1000, 200000))
        fs.Delete(dir)
    End Sub

    <Fact> Public Sub OverwritesAndResumes()
        Dim fs As FsBase = Nothing
        Dim dir As ResourceId = NewFolder(fs)
        Dim id As ResourceId = Upload(fs, fs.OpenWrite(dir, "f", 6, Nothing), {1, 2, 3, 4, 5, 6})
        ' Overwriting truncates the file. The six old bytes are gone and only the two new ones
        ' remain.
        Upload(fs, fs.OpenWriteOver(id, 2), {7, 8})
        Assert.Equal(New Byte() {7, 8}, Download(fs, id, 0, -1))
        ' Resuming at offset 2 keeps the first two bytes and writes after them, giving four bytes.
        Upload(fs, fs.OpenWriteResume(id, 2, 2), {9, 9})
        Assert.Equal(New Byte() {7, 8, 9, 9}, Download(fs, id, 0, -1))
        fs.Delete(dir)
    End Sub

    <Fact> Public Sub RenamesAndRefusesExistingDestination()
        Dim fs As FsBase = Nothing
        Dim dir As ResourceId = NewFolder(fs)
        Dim a As ResourceId = Upload(fs, fs.OpenWrite(dir, "a", 1, Nothing), {1})
        Dim b As ResourceId = Upload(fs, fs.OpenWrite(dir, "b", 1, Nothing), {2})
        ' Nothing as the destination keeps the item in its folder, so this is a rename. False
        ' refuses an existing target; True on the next line replaces "b".
        Assert.Throws(Of DestinationAlreadyExistsException)(Function() fs.Move(a, Nothing, "b", False))
        Dim moved = DirectCast(fs.Move(a, Nothing, "b", True), ResourceId)
        Assert.Equal(New Byte() {1}, Download(fs, moved, 0, -1))
        Dim sub1 = DirectCast(fs.CreateCollection(dir, "sub"), ResourceId)
        ' Moving into sub1 under a new name changes folder and name in one call.
        fs.Move(moved, sub1, "c", False)
        Assert.Equal({"c"}, fs.GetEntries(sub1).Select(Function(e) UriUtil.GetLastName(e.Id.Uri)).ToArray())
        ' After the rename the original id no longer resolves.
        Assert.Throws(Of RemoteResourceNotFoundException)(Function() fs.GetInfo(a))
        fs.Delete(dir)
    End Sub

    <Fact> Public Sub SetsTimesAndPermissions()
        Dim fs As FsBase = Nothing
        Dim dir As ResourceId = NewFolder(fs)
        Dim id As ResourceId = Upload(fs, fs.OpenWrite(dir, "f", 1, Nothing), {1})
        ' An upload sets the times through SetProperties, which goes on to SetResourceInfo.
        fs.SetProperties(id, New ResourceProperties(New Date(2020, 1, 2, 3, 4, 5, DateTimeKind.Utc), Date.MinValue, Date.MinValue, CType(-1, FileAttributes)))
        ' &O600 is octal, meaning read and write for the owner only, and it is read back as the
        ' octal string "600".
        DirectCast(fs, SftpFs).Chmod(id, &O600)
        Dim info As ResourceInfo = fs.GetInfo(id)
        Assert.Equal(New Date(2020, 1, 2, 3, 4, 5, DateTimeKind.Utc), info.LastModifiedTime.ToUniversalTime())
        Assert.Equal("600", info.Properties("permission").Value)
        fs.Delete(dir)
    End Sub

    <Fact> Public Sub DeletesFolderWithContents()
        Dim fs As FsBase = Nothing
        Dim dir As ResourceId = NewFolder(fs)
        Upload(fs, fs.OpenWrite(DirectCast(fs.CreateCollection(dir, "sub"), ResourceId), "f", 1, Nothing), {1})
        ' Creating a folder whose name already exists is refused with
        ' DestinationAlreadyExistsException.
        Assert.Throws(Of DestinationAlreadyExistsException)(Function() fs.CreateCollection(dir, "sub"))
        ' One Delete removes the folder together with its subfolder and file.
        fs.Delete(dir)
        Assert.Throws(Of RemoteResourceNotFoundException)(Function() fs.GetEntries(dir))
    End Sub

    <Fact> Public Sub WrongPasswordIsUnauthorized()
        ' The key is confirmed first, so the failure comes from the password and not from host-key
        ' checking.
        Dim s As SftpConnectionSetting = Confirmed(Setting())
        s.SetUserPass(User, "wrong")
        Dim fs As FsBase = s.GetClient()
        Dim ex = Assert.Throws(Of UnauthorizedException)(Function() fs.GetInfo(s.TargetUri))
        Assert.True(ex.CanRetry)
    End Sub

    ' Accepting a new server's key keeps it in the setting, but does not save the sign-in with it.
    <Fact> Public Sub AcceptedHostKeyDoesNotPersistTheSignIn()
        Dim s As SftpConnectionSetting = Setting()
        ' The Forms timer ticks inside the modal dialog's message loop. Each tick sets
        ' DialogResult OK on every open form, which accepts the unknown host key.
        Dim accept As New Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
        AddHandler accept.Tick, Sub() Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().ToList().ForEach(Sub(f) f.DialogResult = Windows.Forms.DialogResult.OK)
        ' No key is stored yet, so this call shows the confirmation dialog before going on.
        s.GetClient().GetInfo(s.TargetUri)
        accept.Dispose()
        Assert.StartsWith("ssh-ed25519 ", s.HostKey)
        Assert.False(s.IsNeedPersist)
    End Sub

    ' The server shows its RSA key while the ed25519 one is stored: refused before the password goes out.
    <Fact> Public Sub ChangedHostKeyIsRefused()
        Dim s As SftpConnectionSetting = Confirmed(Setting())
        ' Limiting host-key algorithms to RSA makes the server present a different key from the
        ' ed25519 one stored by Confirmed.
        s.HostKeyAlgorithms = {"rsa-sha2-512"}
        Dim fs As SftpFs = DirectCast(s.GetClient(), SftpFs)
        Assert.Throws(Of AuthenticationException)(Function() fs.GetInfo(s.TargetUri))
        ' CheckConnection does not throw. It returns the error in ex together with the key it saw,
        ' and SftpVersion stays Nothing because the session never reached SFTP.
        Dim r As SftpFs.ConnectionCheckResult = fs.CheckConnection(s.TargetUri)
        Assert.True(r.HostKeyConfirmed)
        Assert.StartsWith("ssh-rsa ", r.HostKey)
        Assert.Null(r.SftpVersion)
        Assert.IsType(Of AuthenticationException)(r.ex)
    End Sub
    ' A packet whose first block has come while its rest has not is read whole once the rest comes.
    <Fact> Public Sub DownloadsOverASlowNetwork()
        Dim fs As FsBase = Nothing
        Dim dir As ResourceId = NewFolder(fs)
        Dim data(199999) As Byte
        Call New Random(2).NextBytes(data)
        ' The upload goes through the direct client; only the download below passes through the
        ' relay.
        Upload(fs, fs.OpenWrite(dir, "f", data.Length, Nothing), data)
        Dim s As SftpConnectionSetting = Confirmed(Setting())
        ' Only the port changes, so the relayed connection still reaches the same server and
        ' folder.
        s.TargetUri = New UriBuilder(dir.Uri) With {.Port = SlowRelay()}.Uri
        Dim slow As FsBase = s.GetClient()
        Assert.Equal(data, Download(slow, New ResourceId(New Uri(s.TargetUri, "f"), slow), 0, -1))
        fs.Delete(dir)
    End Sub

    ' A server that closes before sending its identification line ends the attempt with an error.
    <Fact> Public Sub ServerClosingBeforeItsIdentificationFails()
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        ' The accept callback closes the connection at once, before the server could send
        ' anything.
        l.BeginAcceptTcpClient(Sub(ar) l.EndAcceptTcpClient(ar).Close(), Nothing)
        Dim s As SftpConnectionSetting = Setting()
        s.TargetUri = New Uri("sftp://" & Env("SFTP_HOST", "127.0.0.1") & ":" & DirectCast(l.LocalEndpoint, Net.IPEndPoint).Port & "/")
        ' The check runs on a task so that a hang fails the test after the 10-second wait instead
        ' of blocking it.
        Dim check = Threading.Tasks.Task.Run(Function() DirectCast(s.GetClient(), SftpFs).CheckConnection(s.TargetUri))
        Assert.True(check.Wait(10000))
        ' The early close must be reported as an IOException in the result, not thrown.
        Assert.IsType(Of IOException)(check.Result.ex)
        l.Stop()
    End Sub
End Class
