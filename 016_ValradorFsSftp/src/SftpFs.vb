Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Text
Imports Valrador.Net.Ssh

''' <summary>
''' One SSH connection per instance, opened on first use and shared by every call and open
''' stream; each SFTP request holds the lock until its reply is read.
''' </summary>
Public Class SftpFs
    Inherits FsBase

    ''' <summary>
    ''' Compared with the key the server presents. When it is empty, GetSftp lets the user fill it
    ''' once through the dialog. CheckConnection never asks and needs an exact match, so it fails
    ''' while this is empty.
    ''' </summary>
    Public Shared ReadOnly Scheme As String = SftpUriParser.Scheme

    Public HostKey As String = ""
    ''' <summary>
    ''' NewClient copies these lists into every new client's SSH connection. The same Ciphers and
    ''' Macs lists serve both directions.
    ''' </summary>
    Public KexMethods As String()
    Public HostKeyAlgorithms As String()
    Public Ciphers As String()
    Public Macs As String()
    Public Proxy As IWebProxy
    ''' <summary>
    ''' Milliseconds. ConnectTimeout bounds the wait for the TCP connect in OpenStream;
    ''' ReadWriteTimeout becomes the socket's send and receive timeouts.
    ''' </summary>
    Public ConnectTimeout As Integer = 10000
    Public ReadWriteTimeout As Integer = 10000

    ''' <summary>
    ''' The shared connection. GetSftp creates it lazily and ResetConnection sets it back to
    ''' Nothing; GetSftp is only reached from inside Execute's SyncLock on pLock.
    ''' </summary>
    Private pClient As SftpClient
    Private ReadOnly pLock As New Object()
    ''' <summary>
    ''' Origin of the unsigned 32-bit second counts that SFTP uses for file times; FromUnix and
    ''' ToUnix convert through it.
    ''' </summary>
    Private Shared ReadOnly Epoch As New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

    ''' <summary>
    ''' ServerId and both key-exchange texts are read after the failing step, so they can be present
    ''' even when ex is set.
    ''' </summary>
    Public Class ConnectionCheckResult
        Public ServerId As String
        Public ServerKeyExchangeInfo As String
        Public SelectedKeyExchangeInfo As String
        Public HostKey As String
        Public HostKeyConfirmed As Boolean
        Public SftpVersion As String
        Public ex As Exception
    End Class

#Region "SftpFs"
    Public Sub New(ByVal setting As SftpConnectionSetting)
        MyBase.New(setting)
    End Sub

    Public Overrides ReadOnly Property Ability() As FsAbility
        Get
            Return FsAbility.BaseFs Or FsAbility.Move Or FsAbility.Rename Or FsAbility.OverWriteFile Or FsAbility.MoveOver Or _
                FsAbility.LastModifiedTime Or FsAbility.LastAccessTime Or FsAbility.PartialRead Or FsAbility.PartialWrite
        End Get
    End Property

    Public Overrides ReadOnly Property LastSecureType() As SecureType
        Get
            Return SecureType.Secure
        End Get
    End Property

    ''' <summary>
    ''' Close errors are swallowed because the client is dropped anyway, and the next Execute builds
    ''' a fresh one in GetSftp. Streams opened earlier still hold the client object closed here.
    ''' </summary>
    Public Overrides Sub ResetConnection()
        SyncLock Me.pLock
            If Me.pClient IsNot Nothing Then
                Try
                    Me.pClient.Close()
                Catch ex As Exception
                End Try
                Me.pClient = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Connects and authenticates without asking anything: the password is sent only when the
    ''' server's host key equals HostKey. Errors are returned in ex with the fields reached so far.
    ''' </summary>
    Public Function CheckConnection(ByVal target As Uri) As ConnectionCheckResult
        Dim r As New ConnectionCheckResult()
        ' A separate client that is never stored in pClient, so the check leaves the shared
        ' connection as it was.
        Dim c As SftpClient = Me.NewClient()
        Dim con As SshConnection = c.BaseSshConnection
        Try
            c.Connect(Me.OpenStream(target))
            r.HostKey = con.GetHostKey()
            ' Only reports that a key arrived. The comparison on the next line aborts before
            ' Authenticate, so no password goes out for an unknown key.
            r.HostKeyConfirmed = r.HostKey IsNot Nothing
            If r.HostKey <> Me.HostKey Then Throw New AuthenticationException("Server host key is not confirmed.")
            Me.Authenticate(c)
            r.SftpVersion = c.ServerVersion.ToString()
        Catch ex As Exception
            r.ex = ex
        End Try
        ' Read outside the Try so that a host key mismatch or failed login still reports what the
        ' server announced during the handshake.
        r.ServerId = con.ServerId
        Dim i As KeyExchangeInformation = con.KeyExchangeInformation
        If i IsNot Nothing Then
            ' The server's offered lists, comma-joined; for cipher and MAC only the
            ' server-to-client lists are shown.
            r.ServerKeyExchangeInfo = KexText(String.Join(",", i.KexAlgorithms), String.Join(",", i.HostKeyAlgorithms), _
                String.Join(",", i.EncryptionAlgorithmsServerToClient), String.Join(",", i.MacAlgorithmsServerToClient))
        End If
        Dim s As KeyExchangeInfoSelected = con.KeyExchangeInfoSelected
        If s IsNot Nothing Then
            r.SelectedKeyExchangeInfo = KexText(s.KexAlgorithms, s.HostKeyAlgorithms, s.EncryptionAlgorithmsServerToClient, s.MacAlgorithmsServerToClient)
        End If
        Try
            c.Close()
        Catch ex As Exception
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Builds four CRLF-separated lines labelled kex, hostkey, cipher and mac, in that order.
    ''' </summary>
    Private Shared Function KexText(ByVal kex As String, ByVal hostkey As String, ByVal cipher As String, ByVal mac As String) As String
        Return "kex: " & kex & vbCrLf & "hostkey: " & hostkey & vbCrLf & "cipher: " & cipher & vbCrLf & "mac: " & mac
    End Function
#End Region

#Region "Connection"
    ''' <summary>
    ''' Returns an unconnected client; callers connect it with a stream from OpenStream.
    ''' </summary>
    Private Function NewClient() As SftpClient
        Dim c As New SftpClient()
        Dim con As SshConnection = c.BaseSshConnection
        con.KeyExchangeAlgorithms = Me.KexMethods
        con.HostKeyAlgorithms = Me.HostKeyAlgorithms
        con.EncriptionAlgorithmsClientToServer = Me.Ciphers
        con.EncriptionAlgorithmsServerToClient = Me.Ciphers
        con.MacAlgorithmsClientToServer = Me.Macs
        con.MacAlgorithmsServerToClient = Me.Macs
        Return c
    End Function

    ''' <summary>
    ''' A TCP stream to the target's host and port, through an HTTP CONNECT tunnel when Proxy
    ''' names a proxy for it.
    ''' </summary>
    Private Function OpenStream(ByVal target As Uri) As NetworkStream
        Dim via As Uri = Nothing
        If Me.Proxy IsNot Nothing AndAlso Not Me.Proxy.IsBypassed(target) Then via = Me.Proxy.GetProxy(target)
        ' IWebProxy.GetProxy returns the destination itself when no proxy applies, so that answer
        ' is treated as a direct connection.
        If via IsNot Nothing AndAlso via = target Then via = Nothing
        Dim tcp As New TcpClient()
        Try
            ' BeginConnect with WaitOne gives a connect timeout that TcpClient.Connect lacks. On
            ' timeout the Catch closes tcp, which drops the pending attempt.
            Dim ar As IAsyncResult = tcp.BeginConnect(If(via Is Nothing, target.Host, via.Host), If(via Is Nothing, target.Port, via.Port), Nothing, Nothing)
            If Not ar.AsyncWaitHandle.WaitOne(Me.ConnectTimeout) Then Throw New TimeoutException("Connection timed out: " & target.Authority)
            tcp.EndConnect(ar)
            tcp.ReceiveTimeout = Me.ReadWriteTimeout
            tcp.SendTimeout = Me.ReadWriteTimeout
            Dim st As NetworkStream = tcp.GetStream()
            If via IsNot Nothing Then
                Dim req As String = "CONNECT " & target.Authority & " HTTP/1.1" & vbCrLf & "Host: " & target.Authority & vbCrLf
                ' Asks the proxy's credentials for the Basic scheme at the proxy URI. A missing
                ' credential or an empty user name sends no Proxy-Authorization header.
                Dim cred As NetworkCredential = If(Me.Proxy.Credentials Is Nothing, Nothing, Me.Proxy.Credentials.GetCredential(via, "Basic"))
                If cred IsNot Nothing AndAlso cred.UserName <> "" Then
                    req &= "Proxy-Authorization: Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(cred.UserName & ":" & cred.Password)) & vbCrLf
                End If
                ' The extra CRLF after the last header ends the request's header block.
                Dim b As Byte() = Encoding.ASCII.GetBytes(req & vbCrLf)
                st.Write(b, 0, b.Length)
                Dim res As New StringBuilder()
                ' Reads one byte at a time up to the blank line, so no byte of the SSH traffic
                ' that follows is buffered away from the SSH client.
                Do Until res.ToString().EndsWith(vbCrLf & vbCrLf)
                    Dim ch As Integer = st.ReadByte()
                    If ch < 0 Then Throw New IOException("Proxy closed the connection.")
                    res.Append(ChrW(ch))
                Loop
                ' A reply such as "HTTP/1.1 200 Connection established" splits on spaces with the
                ' code at index 1. Any other code is refused, and the error quotes only the status
                ' line.
                Dim status As String() = res.ToString().Split(" "c)
                If status.Length < 2 OrElse status(1) <> "200" Then Throw New IOException("Proxy refused CONNECT: " & res.ToString().Split(ChrW(13))(0))
            End If
            Return st
        Catch ex As Exception
            ' Closing the TcpClient also closes the stream, so nothing stays open when a proxy
            ' step or timeout fails.
            tcp.Close()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Nothing credentials are sent as empty strings. Only a failure whose message is exactly "user
    ''' auth failure" becomes UnauthorizedException; every other error passes through unchanged.
    ''' </summary>
    Private Sub Authenticate(ByVal c As SftpClient)
        Try
            c.Authenticate(If(Me.UserName, ""), If(Me.Password, ""))
        Catch ex As Exception When ex.Message = "user auth failure"
            Throw New UnauthorizedException(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' A new server asks the user once through HostKeyConfirmDialog and the key is kept in the
    ''' setting; a key other than the stored one is refused (Verify in the setting form accepts it).
    ''' </summary>
    Private Sub CheckHostKey(ByVal key As String)
        ' Cases: a key equal to the stored one returns. A missing key, or any mismatch while a key
        ' is stored, throws. Only stored "" with a received key K reaches the dialog, and OK
        ' stores K.
        If key IsNot Nothing AndAlso key = Me.HostKey Then Return
        If key Is Nothing OrElse Not String.IsNullOrEmpty(Me.HostKey) Then
            Throw New AuthenticationException("WARNING: the server's host key differs from the stored one. Someone may be intercepting the connection; verify the host key in the connection setting. " & SshUtil.GetFingerprint(key))
        End If
        Using d As New HostKeyConfirmDialog()
            d.Target = Me.BaseUri.Authority
            d.HostKey = key
            d.HostKeyFingerPrint = SshUtil.GetFingerprint(key)
            If d.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Throw New AuthenticationException("Server host key is not confirmed.")
        End Using
        ' The key is kept on this instance and handed to the setting's SetHostKey, so later
        ' reconnects through GetSftp pass the first check.
        Me.HostKey = key
        DirectCast(Me.ConnectionSetting, SftpConnectionSetting).SetHostKey(key)
    End Sub

    ''' <summary>
    ''' Must run under pLock, as Execute guarantees. A client becomes pClient only after both the
    ''' host key check and authentication succeed, so a failure leaves pClient Nothing and the next
    ''' call retries from scratch.
    ''' </summary>
    Private Function GetSftp() As SftpClient
        If Me.pClient Is Nothing Then
            Dim c As SftpClient = Me.NewClient()
            Try
                c.Connect(Me.OpenStream(Me.BaseUri))
                Me.CheckHostKey(c.BaseSshConnection.GetHostKey())
                Me.Authenticate(c)
            Catch ex As Exception
                Try
                    c.Close()
                Catch ex2 As Exception
                End Try
                Throw
            End Try
            Me.pClient = c
        End If
        Return Me.pClient
    End Function

    ''' <summary>
    ''' Runs f on the shared connection (or on client, an open stream's). No such file becomes
    ''' RemoteResourceNotFoundException; a broken connection is dropped so the next call reconnects.
    ''' </summary>
    Private Function Execute(Of T)(ByVal target As Uri, ByVal f As Func(Of SftpClient, T), Optional ByVal client As SftpClient = Nothing) As T
        ' One lock serializes every request, including those from open streams. Only IOException
        ' drops the shared connection; SFTP status errors leave it in place. When a stream passes
        ' its own client, no reset happens here.
        SyncLock Me.pLock
            Try
                Return f(If(client, Me.GetSftp()))
            Catch ex As SftpException When ex.ErrorCode = SSH_FX.SSH_FX_NO_SUCH_FILE
                Throw New RemoteResourceNotFoundException(target, ex)
            Catch ex As IOException
                If client Is Nothing Then Me.ResetConnection()
                Throw
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Unescaped and rooted, with a trailing slash removed except at the root. Example: path
    ''' a/b%20c/ gives "/a/b c", and the root gives "/".
    ''' </summary>
    Private Shared Function GetPath(ByVal u As Uri) As String
        Dim p As String = "/" & u.GetComponents(UriComponents.Path, UriFormat.Unescaped)
        If p.Length > 1 AndAlso p.EndsWith("/") Then p = p.Substring(0, p.Length - 1)
        Return p
    End Function

    ''' <summary>
    ''' Only a no-such-file status counts as absent; any other error propagates.
    ''' </summary>
    Private Shared Function Exists(ByVal c As SftpClient, ByVal path As String) As Boolean
        Try
            c.GetFileAttrs(path)
            Return True
        Catch ex As SftpException When ex.ErrorCode = SSH_FX.SSH_FX_NO_SUCH_FILE
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts to local time. ToUnix goes the other way, and CUInt throws OverflowException for
    ''' times before 1970 or beyond the unsigned 32-bit range.
    ''' </summary>
    Private Shared Function FromUnix(ByVal t As UInteger) As Date
        Return Epoch.AddSeconds(t).ToLocalTime()
    End Function

    Private Shared Function ToUnix(ByVal d As Date) As UInteger
        Return CUInt((d.ToUniversalTime() - Epoch).TotalSeconds)
    End Function

    ''' <summary>
    ''' Folders get a trailing slash, files none; the permission goes to the "permission" property
    ''' as an octal string, as ChmodForm reads it.
    ''' </summary>
    Private Function ToInfo(ByVal u As Uri, ByVal a As SftpFileAttrs) As ResourceInfo
        ' The top four mode bits hold the file type, and 0x4000 is the directory type. So a
        ' symbolic link (0xA000), even one to a folder, is listed as a file.
        Dim iscol As Boolean = (a.permissions And &HF000UI) = &H4000UI
        u = If(iscol, UriUtil.AddLastSlash(u), UriUtil.RemoveLastSlash(u))
        ' The creation time is unknown, so it is Date.MinValue; folders report size 0.
        Dim ri As New ResourceInfo(New ResourceId(u, Me), iscol, If(iscol, 0L, CLng(a.size)), FromUnix(a.mtime), Date.MinValue, FromUnix(a.atime))
        ri.CanDelete = True
        ri.CanMove = True
        ri.CanRename = True
        ri.CanSetInfo = True
        ' The low twelve bits include setuid, setgid and sticky. Example: mode 0x41ED gives a
        ' folder with "755", and 0x81A4 gives a file with "644".
        ri.Properties.Add("permission", Convert.ToString(CInt(a.permissions And &HFFFUI), 8), "", False)
        Return ri
    End Function
#End Region

#Region "GetInfo/GetEntries"
    Public Overrides Function GetInfo(ByVal targeturi As Uri) As ResourceInfo
        ' A missing path comes back from Execute as RemoteResourceNotFoundException.
        Return Me.Execute(targeturi, Function(c) Me.ToInfo(targeturi, c.GetFileAttrs(GetPath(targeturi))))
    End Function

    Public Overrides Function GetInfo(ByVal parentid As ResourceId, ByVal name As String) As ResourceInfo
        Return Me.GetInfo(UriUtil.CombineName(parentid.Uri, name))
    End Function

    Public Overrides Function GetEntries(ByVal id As ResourceId) As ResourceInfo()
        Dim parent As Uri = UriUtil.AddLastSlash(id.Uri)
        ' The whole listing, including the fallback STAT, runs inside one locked Execute call.
        Return Me.Execute(id.Uri, Function(c)
                                      Dim path As String = GetPath(parent)
                                      Dim files As SftpFileInfo()
                                      Try
                                          files = c.GetDirectory(path)
                                      Catch ex As Exception When ex.GetType() Is GetType(Exception)
                                          ' OPENDIR failed without its status: STAT tells why.
                                          c.GetFileAttrs(path)
                                          Throw
                                      End Try
                                      Dim r As New List(Of ResourceInfo)
                                      For Each f As SftpFileInfo In files
                                          If f.filename = "." OrElse f.filename = ".." Then Continue For
                                          r.Add(Me.ToInfo(UriUtil.CombineName(parent, f.filename), f.attrs))
                                      Next
                                      Return r.ToArray()
                                  End Function)
    End Function
#End Region

#Region "Operations"
    Public Overrides Function CreateCollection(ByVal parentid As ResourceId, ByVal name As String) As ReturnedInfo
        Dim u As Uri = UriUtil.AddLastSlash(UriUtil.CombineName(parentid.Uri, name))
        Me.Execute(u, Function(c)
                          Try
                              ' SSH_FX_FAILURE is a generic status, so a follow-up STAT tells
                              ' "already exists" apart from other failures; otherwise the original
                              ' failure is rethrown.
                              c.CreateDirectory(GetPath(u), New SftpFileAttrs())
                          Catch ex As SftpException When ex.ErrorCode = SSH_FX.SSH_FX_FAILURE
                              If Exists(c, GetPath(u)) Then Throw New DestinationAlreadyExistsException(u, Nothing, ex)
                              Throw
                          End Try
                          Return Nothing
                      End Function)
        Return New ResourceId(u, Me)
    End Function

    ''' <summary>
    ''' A folder is emptied first, so the whole tree goes. The id's trailing slash (from the
    ''' listing, where a link is no folder) decides; a folder named without one is found by STAT.
    ''' </summary>
    Public Overrides Sub Delete(ByVal id As ResourceId)
        ' REMOVE is tried first. A no-such-file status arrives as RemoteResourceNotFoundException,
        ' not SftpException, so it propagates directly. Any other SFTP error falls through to the
        ' folder branch only when GetInfo reports a folder.
        If Not id.IsCollection Then
            Try
                Me.Execute(id.Uri, Function(c)
                                       c.DeleteFile(GetPath(id.Uri))
                                       Return Nothing
                                   End Function)
                Return
            Catch ex As SftpException
                If Not Me.GetInfo(id.Uri).IsCollection Then Throw
            End Try
        End If
        Dim dir As New ResourceId(UriUtil.AddLastSlash(id.Uri), Me)
        ' Each child goes back through Delete outside the lock, depth first. Entries listed as
        ' files, links included, are removed with REMOVE and never followed.
        For Each child As ResourceInfo In Me.GetEntries(dir)
            Me.Delete(child.Id)
        Next
        Me.Execute(id.Uri, Function(c)
                               c.DeleteDirectory(GetPath(dir.Uri))
                               Return Nothing
                           End Function)
    End Sub

    ''' <summary>
    ''' SFTP v3 RENAME refuses an existing target, so with overwrite it is deleted first.
    ''' </summary>
    Public Overrides Function Move(ByVal id As ResourceId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As ReturnedInfo
        If newparentid Is Nothing Then newparentid = New ResourceId(UriUtil.GetParent(id.Uri), Me)
        If newname Is Nothing Then newname = UriUtil.GetLastName(id.Uri)
        Dim dest As Uri = UriUtil.CombineName(newparentid.Uri, newname)
        ' A folder's destination keeps its trailing slash so GetInfo and the returned id have
        ' folder form; GetPath strips the slash for RENAME.
        If id.IsCollection Then dest = UriUtil.AddLastSlash(dest)
        Dim existing As ResourceInfo = Nothing
        Try
            ' Not-found is the expected case and is swallowed; any other error propagates.
            existing = Me.GetInfo(dest)
        Catch ex As RemoteResourceNotFoundException
        End Try
        If existing IsNot Nothing Then
            If Not overwrite Then Throw New DestinationAlreadyExistsException(dest)
            ' For a folder this removes the whole existing tree before the RENAME, and the two
            ' steps are separate requests.
            Me.Delete(existing.Id)
        End If
        Me.Execute(id.Uri, Function(c)
                               c.Rename(GetPath(id.Uri), GetPath(dest))
                               Return Nothing
                           End Function)
        Return New ResourceId(dest, Me)
    End Function

    Public Overrides Function Copy(ByVal id As ResourceId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As ReturnedInfo
        Throw New NotSupportedException()
    End Function

    ''' <summary>
    ''' Sets the modified and access times (SETSTAT); a missing access time takes the modified one.
    ''' </summary>
    Public Overrides Function SetResourceInfo(ByVal info As ResourceInfo, ByVal original As ResourceInfo) As ReturnedInfo
        Dim a As New SftpFileAttrs()
        ' The valid-attribute mask tells the server that only the access and modify times are set,
        ' so size and permissions stay untouched.
        a.validattrib = SSH_FILEXFER_ATTR.SSH_FILEXFER_ATTR_ACMODTIME
        a.mtime = ToUnix(info.LastModifiedTime)
        a.atime = ToUnix(If(info.LastAccessTime = Date.MinValue, info.LastModifiedTime, info.LastAccessTime))
        Me.Execute(info.Id.Uri, Function(c)
                                    c.SetFileAttrs(GetPath(info.Id.Uri), a)
                                    Return Nothing
                                End Function)
        ' Re-reads the attributes so the result shows the times the server actually stored.
        Return Me.GetInfo(info.Id.Uri)
    End Function

    ''' <summary>Only the times are kept; those left at Date.MinValue stay as they are.</summary>
    Public Overrides Function SetProperties(ByVal id As ResourceId, ByVal prop As ResourceProperties) As ReturnedInfo
        ' Fetches the current times first, so a time left at MinValue is written back with its
        ' present value.
        Dim info As ResourceInfo = Me.GetInfo(id.Uri)
        If prop.LastModifiedTime > Date.MinValue Then info.LastModifiedTime = prop.LastModifiedTime
        If prop.LastAccessTime > Date.MinValue Then info.LastAccessTime = prop.LastAccessTime
        Return Me.SetResourceInfo(info, Nothing)
    End Function

    Public Function Chmod(ByVal id As ResourceId, ByVal permission As Integer) As ReturnedInfo
        Dim a As New SftpFileAttrs()
        a.validattrib = SSH_FILEXFER_ATTR.SSH_FILEXFER_ATTR_PERMISSIONS
        ' The integer is sent unchanged as the mode, so 493 (octal 755) gives rwxr-xr-x.
        a.permissions = CUInt(permission)
        Me.Execute(id.Uri, Function(c)
                               c.SetFileAttrs(GetPath(id.Uri), a)
                               Return Nothing
                           End Function)
        Return New ResourceId(id.Uri, Me)
    End Function
#End Region

#Region "GetSet"
    ''' <summary>
    ''' Reads from start; length -1 reads to the end.
    ''' </summary>
    Public Overrides Function OpenRead(ByVal id As ResourceId, ByRef start As Long, ByRef length As Long) As Stream
        ' Neither start nor length is changed on return. A negative length other than -1 also
        ' reads to the end, because the stream only counts down positive limits.
        If start < 0 Then Throw New ArgumentOutOfRangeException("start")
        If length = 0 Then Throw New ArgumentOutOfRangeException("length")
        Return Me.Open(id.Uri, SSH_FXF.SSH_FXF_READ, start, length)
    End Function

    Public Overrides Function OpenWrite(ByVal parentid As ResourceId, ByVal name As String, ByVal length As Long, ByVal prop As ResourceProperties) As Stream
        ' length does not limit writing, because Open passes -1 whenever the read flag is absent.
        ' CREAT with TRUNC empties an existing file.
        Return Me.Open(UriUtil.CombineName(parentid.Uri, name), SSH_FXF.SSH_FXF_WRITE Or SSH_FXF.SSH_FXF_CREAT Or SSH_FXF.SSH_FXF_TRUNC, 0, length)
    End Function

    Public Overrides Function OpenWriteOver(ByVal id As ResourceId, ByVal length As Long) As Stream
        Return Me.Open(id.Uri, SSH_FXF.SSH_FXF_WRITE Or SSH_FXF.SSH_FXF_CREAT Or SSH_FXF.SSH_FXF_TRUNC, 0, length)
    End Function

    ''' <summary>
    ''' Writes into the existing file from start on; what lies before start stays.
    ''' </summary>
    Public Overrides Function OpenWriteResume(ByVal id As ResourceId, ByRef start As Long, ByRef length As Long) As Stream
        If start < 0 Then Throw New ArgumentOutOfRangeException("start")
        ' Without CREAT or TRUNC the file must exist, and its bytes after the written range also
        ' stay.
        Return Me.Open(id.Uri, SSH_FXF.SSH_FXF_WRITE, start, length)
    End Function

    Public Overrides Function CloseWrite(ByVal st As Stream) As ReturnedInfo
        st.Close()
        ' Close sends CLOSE for the handle. The returned id is the stream's own Uri and is not
        ' re-read from the server.
        Return New ResourceId(DirectCast(st, SftpStream).Uri, Me)
    End Function

    Public Overrides Function GetLock(ByVal id As ResourceId, ByVal owner As String, ByVal timeoutseconds As Integer, ByVal scope As LockScope) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub ReleaseLock(ByVal id As ResourceId, ByVal locktoken As String)
        Throw New NotImplementedException()
    End Sub

    Private Function Open(ByVal u As Uri, ByVal flags As SSH_FXF, ByVal start As Long, ByVal length As Long) As Stream
        Dim client As SftpClient = Nothing
        Dim h As SftpHandle = Me.Execute(u, Function(c)
                                                ' Records which connection opened the handle, so the
                                                ' stream keeps using that connection even after
                                                ' pClient is replaced.
                                                client = c
                                                Return c.OpenFile(GetPath(u), flags, New SftpFileAttrs())
                                            End Function)
        Return New SftpStream(Me, client, u, h, start, If((flags And SSH_FXF.SSH_FXF_READ) = 0, -1, length), (flags And SSH_FXF.SSH_FXF_WRITE) <> 0)
    End Function

    ''' <summary>
    ''' An open file: reads or writes go on from the position given at open; closing closes the
    ''' handle. Bound to the connection that opened it.
    ''' </summary>
    Private Class SftpStream
        Inherits Stream

        Public ReadOnly Uri As Uri
        Private ReadOnly pFs As SftpFs
        Private ReadOnly pClient As SftpClient
        Private ReadOnly pWrite As Boolean
        Private pHandle As SftpHandle
        Private pPosition As Long
        ''' <summary>
        ''' -1 means no limit; otherwise the count of bytes still to read, decreased by each Read.
        ''' </summary>
        Private pRemain As Long

        Public Sub New(ByVal fs As SftpFs, ByVal client As SftpClient, ByVal u As Uri, ByVal handle As SftpHandle, ByVal start As Long, ByVal length As Long, ByVal write As Boolean)
            Me.pFs = fs
            Me.pClient = client
            Me.Uri = u
            Me.pHandle = handle
            Me.pPosition = start
            Me.pRemain = length
            Me.pWrite = write
        End Sub

        Public Overrides ReadOnly Property CanRead() As Boolean
            Get
                Return Not Me.pWrite
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite() As Boolean
            Get
                Return Me.pWrite
            End Get
        End Property

        Public Overrides ReadOnly Property Length() As Long
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        Public Overrides Property Position() As Long
            Get
                Return Me.pPosition
            End Get
            Set(ByVal value As Long)
                Throw New NotSupportedException()
            End Set
        End Property

        Public Overrides Sub Flush()
        End Sub

        Public Overrides Function Seek(ByVal offset As Long, ByVal origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function

        Public Overrides Sub SetLength(ByVal value As Long)
            Throw New NotSupportedException()
        End Sub

        ''' <summary>
        ''' Each call sends one READ at pPosition for at most pRemain bytes. Example: pRemain 100
        ''' and count 4096 asks for 100 bytes. The call returns as many bytes as the server sent,
        ''' which can be fewer.
        ''' </summary>
        Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            If Me.pRemain = 0 OrElse count = 0 Then Return 0
            If Me.pRemain > 0 AndAlso count > Me.pRemain Then count = CInt(Me.pRemain)
            Dim data As Byte() = Me.pFs.Execute(Me.Uri, Function(c) c.Read(Me.pHandle, CULng(Me.pPosition), CUInt(count)), Me.pClient)
            Array.Copy(data, 0, buffer, offset, data.Length)
            Me.pPosition += data.Length
            If Me.pRemain > 0 Then Me.pRemain -= data.Length
            Return data.Length
        End Function

        Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            If count = 0 Then Return
            ' The slice is copied because c.Write takes a whole array without offset or count.
            ' Each Write is one WRITE request, and the position then moves by count.
            Dim data(count - 1) As Byte
            Array.Copy(buffer, offset, data, 0, count)
            Me.pFs.Execute(Me.Uri, Function(c)
                                       c.Write(Me.pHandle, CULng(Me.pPosition), data)
                                       Return Nothing
                                   End Function, Me.pClient)
            Me.pPosition += count
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The handle is cleared first, so a second Dispose sends no second CLOSE. When
            ' disposing is False, the handle is left unclosed.
            Dim h As SftpHandle = Me.pHandle
            Me.pHandle = Nothing
            If disposing AndAlso h IsNot Nothing Then
                Me.pFs.Execute(Me.Uri, Function(c)
                                           c.CloseFile(h)
                                           Return Nothing
                                       End Function, Me.pClient)
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class
#End Region
End Class
