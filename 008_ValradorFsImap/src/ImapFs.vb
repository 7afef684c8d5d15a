Imports System
Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports Valrador.Fs

''' <summary>
''' Exposes an IMAP server as a read-only file tree in which mailboxes are directories and each
''' message is a file named "&lt;uid&gt;.eml". Each public read operation opens its own TCP
''' connection, logs in, records the server's capabilities, runs its commands and disposes the
''' connection before returning. Nothing is kept between calls, which is why ResetConnection has
''' nothing to do.
''' </summary>
Public Class ImapFs
    Inherits FsBase

    ''' <summary>
    ''' Built once by the shared constructor as "Product/major.minor.build" and copied into
    ''' ClientName by every instance constructor.
    ''' </summary>
    Private Shared pDefClientName As String
    Public ReadWriteTimeout As Integer
    ''' <summary>
    ''' Milliseconds handed to WaitOne in Connect. A value of -1 waits without limit, and 0 makes
    ''' the wait return at once.
    ''' </summary>
    Public ConnectTimeout As Integer
    ''' <summary>
    ''' Overwritten by each GetInfo, GetInfoAndEntries and OpenRead call with the capabilities seen
    ''' on that call's connection. It stays Nothing if the server never sent an untagged CAPABILITY
    ''' line.
    ''' </summary>
    Private pLastCap() As String
    ''' <summary>
    ''' Encodes outgoing mailbox names to bytes that are then read as ASCII, and decodes mailbox
    ''' names taken from LIST replies.
    ''' </summary>
    Private imapEncoding As New ImapUtf7Encoding()

    Shared Sub New()
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim productName As String = DirectCast(asm.GetCustomAttributes(GetType(System.Reflection.AssemblyProductAttribute), False)(0), System.Reflection.AssemblyProductAttribute).Product
        Dim ver As String = asm.GetName().Version.ToString(3)
        pDefClientName = productName & "/" & ver
    End Sub

    Public Sub New(ByVal setting As ImapConnectionSetting)
        MyBase.New(setting)
        Me.ClientName = pDefClientName
    End Sub

    ''' <summary>
    ''' Returns the shared array itself, so a caller that changes its elements changes what later
    ''' callers see until the next connection replaces it.
    ''' </summary>
    Public ReadOnly Property LastCapabilityResponse() As String()
        Get
            Return pLastCap
        End Get
    End Property

    ''' <summary>
    ''' Only listing and reading are advertised, which matches the write, lock and move members
    ''' below that all throw.
    ''' </summary>
    Public Overrides ReadOnly Property Ability() As Valrador.Fs.FsAbility
        Get
            Return FsAbility.Listing Or FsAbility.Read
        End Get
    End Property

    ''' <summary>
    ''' Starts an asynchronous connect to the URI's host and port and waits at most ConnectTimeout.
    ''' On timeout the client is closed and a SimpleWebException with Timeout status is thrown,
    ''' wrapping a SocketException if closing itself failed. EndConnect rethrows any error the
    ''' connect attempt raised, such as a refused connection.
    ''' </summary>
    Private Function Connect(ByVal target As Uri) As TcpClient
        Dim hostname As String = target.Host
        Dim port As Integer = target.Port
        Dim c As New TcpClient()
        Dim ac As IAsyncResult = c.BeginConnect(hostname, port, Nothing, Nothing)
        If (Not ac.AsyncWaitHandle.WaitOne(Me.ConnectTimeout, False)) Then
            Try
                c.Close()
            Catch ex As SocketException
                Throw New SimpleWebException("Timeout", ex, WebExceptionStatus.Timeout, Nothing)
            End Try
            Throw New SimpleWebException("Timeout", WebExceptionStatus.Timeout)
        End If
        c.EndConnect(ac)
        Return c
    End Function

    ''' <summary>
    ''' The imaps scheme gets an SslStream that authenticates against the URI host with the default
    ''' certificate validation, because no callback is given. Passing False means disposing the
    ''' SslStream also closes the network stream. The plain imap scheme uses the raw network stream.
    ''' </summary>
    Private Function GetStream(ByVal c As TcpClient, ByVal target As Uri) As Stream
        If (ImapUriParser.IsImaps(target)) Then
            Dim ss As New SslStream(c.GetStream, False)
            ss.AuthenticateAsClient(target.Host)
            Return ss
        Else
            Return c.GetStream
        End If
    End Function

    Private Function ParseListResponse(ByVal target As Uri, ByVal r As ImapCommand()) As List(Of ResourceInfo)
        Dim ret As New List(Of ResourceInfo)
        Dim i As Integer
        For i = 0 To r.Length - 1
            If (r(i).Tag = "*") Then
                If (r(i).Code = ImapServerResponse.List) Then
                    Dim flags() As String = Nothing
                    Dim delimiter As String = Nothing
                    Dim name As String = Nothing
                    If (Not r(i).TryReadAtomList(flags)) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadSP) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadNil AndAlso Not r(i).TryReadQuoted(delimiter)) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadSP) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadAString(name)) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    name = "/" & Me.imapEncoding.DecodeFromString(name)
                    Dim info As ResourceInfo = New ResourceInfo(New ResourceId(UriUtil.AddLastSlash(New Uri(target, name)), Me), True, 0, DateTime.MinValue)
                    info.CanCopy = False
                    info.CanDelete = False
                    info.CanMove = False
                    info.CanRename = False
                    info.CanSetInfo = False
                    ' GetInfoAndEntries searches this space-joined string for \Noselect to decide
                    ' whether it may select the mailbox.
                    info.Properties.Add("flags", String.Join(" ", flags), Nothing, False)
                    ret.Add(info)
                End If
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Collects every number from each untagged SEARCH line, stopping a line at the first
    ''' non-number or missing space. "* SEARCH 4 9 12" yields "4", "9" and "12", and an empty "*
    ''' SEARCH" yields nothing. The values are UIDs because callers send UID SEARCH.
    ''' </summary>
    Private Function ParseUidSearchResponse(ByVal target As Uri, ByVal r As ImapCommand()) As List(Of String)
        Dim ret As New List(Of String)
        Dim i As Integer
        For i = 0 To r.Length - 1
            If (r(i).Tag = "*") Then
                If (r(i).Code = ImapServerResponse.Search) Then
                    Dim num As UInt32
                    While True
                        If (Not r(i).TryReadNumber(num)) Then
                            Exit While
                        End If
                        ret.Add(num.ToString)
                        If (Not r(i).TryReadSP) Then
                            Exit While
                        End If
                    End While
                End If
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Parses only the first untagged line. r must hold at least one element, since r(0) is read
    ''' before any bounds check, and running off the end without finding "*" throws. The leading
    ''' message sequence number is read and discarded.
    ''' </summary>
    Private Function ParseUidFetchEnvelopeResponse(ByVal target As Uri, ByVal r As ImapCommand()) As ResourceInfo
        Dim i As Integer = 0
        While (r(i).Tag <> "*")
            i += 1
            If (i >= r.Length) Then
                Throw New InvalidServerResponseException("Invalid Imap Command response")
            End If
        End While
        Dim number As String = ""
        If (Not r(i).TryReadAString(number)) Then
            Throw New InvalidServerResponseException("Invalid Server Response")
        End If
        If (Not r(i).TryReadSP) Then
            Throw New InvalidServerResponseException("Invalid Server Response")
        End If
        If (Not r(i).TryReadOpenParenthesis) Then
            Throw New InvalidServerResponseException("Invalid Server Response")
        End If
        Dim mode As String = ""
        Dim date_ As String = Nothing
        Dim subject_ As String = Nothing
        Dim bcc_ As String()() = Nothing
        Dim cc_ As String()() = Nothing
        Dim from_ As String()() = Nothing
        Dim sender_ As String()() = Nothing
        Dim replyto_ As String()() = Nothing
        Dim to_ As String()() = Nothing
        Dim inreplyto_ As String = Nothing
        Dim messageid_ As String = Nothing
        Dim num As UInt32
        Dim uid As UInt32
        ' Attributes may come in any order. UID and RFC822.SIZE each take one number, ENVELOPE
        ' takes a fixed ten-field list, and any other attribute name throws. After each attribute,
        ' ")" ends the list and a space continues it.
        While (r(i).TryReadAtom(mode))
            Select Case mode
                Case "UID"
                    If (Not r(i).TryReadSP) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadNumber(uid)) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                Case "RFC822.SIZE"
                    If (Not r(i).TryReadSP) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadNumber(num)) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                Case "ENVELOPE"
                    If (Not r(i).TryReadSP) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadOpenParenthesis) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    ' Envelope fields must appear in this order: date, subject, from, sender,
                    ' reply-to, to, cc, bcc, in-reply-to, message-id. The nstring fields come back
                    ' as Nothing when the server sends NIL.
                    If (Not r(i).TryReadNString(date_)) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadSP) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadNString(subject_)) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadSP) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadAddressList(from_)) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadSP) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadAddressList(sender_)) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadSP) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadAddressList(replyto_)) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadSP) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadAddressList(to_)) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadSP) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadAddressList(cc_)) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadSP) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadAddressList(bcc_)) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadSP) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadNString(inreplyto_)) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadSP) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadNString(messageid_)) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                    If (Not r(i).TryReadCloseParenthesis) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    End If
                Case Else
                    Throw New InvalidServerResponseException("Invalid Server Response")
            End Select
            If (r(i).TryReadCloseParenthesis) Then
                Exit While
            End If
            If (Not r(i).TryReadSP) Then
                Throw New InvalidServerResponseException("Invalid Server Response")
            End If
        End While
        Dim ret As New ResourceInfo(New ResourceId(UriUtil.RemoveLastSlash(UriUtil.CombineName(target, uid.ToString & ".eml")), Me), False, num, DateTime.MinValue)

        ' When the envelope date can't be parsed by DateTime.TryParse, all three times stay at
        ' DateTime.MinValue. On success the creation and access times are copied from the parsed
        ' value.
        If (DateTime.TryParse(date_, ret.LastModifiedTime)) Then
            ret.CreationTime = ret.LastModifiedTime
            ret.LastAccessTime = ret.LastModifiedTime
        End If
        ret.Properties.Add("Subject", subject_, Nothing, False)
        ret.CanCopy = False
        ret.CanDelete = False
        ret.CanMove = False
        ret.CanRename = False
        ret.CanSetInfo = False
        Return ret
    End Function

    ''' <summary>
    ''' The root path returns a fixed directory entry without connecting. A last segment ending in
    ''' ".eml" is treated as a message in its parent mailbox, and anything else as a mailbox name
    ''' looked up with LIST.
    ''' </summary>
    Public Overrides Function [GetInfo](ByVal targeturi As System.Uri) As Valrador.Fs.ResourceInfo
        CheckUri(targeturi)
        If (targeturi.AbsolutePath = "/") Then
            Dim ret_ As New ResourceInfo(New ResourceId(targeturi, Me), True, 0, DateTime.MinValue)
            ret_.CanCopy = False
            ret_.CanDelete = False
            ret_.CanMove = False
            ret_.CanRename = False
            ret_.CanSetInfo = False
            Return ret_
        End If
        Dim par As Uri = UriUtil.GetParent(targeturi)
        Dim seg As String = UriUtil.GetLastSegment(targeturi)

        Dim uidnum As String
        Dim response() As ImapCommand
        If (seg.EndsWith(".eml")) Then
            ' "42.eml" gives "42". The prefix goes into the UID FETCH command unchecked, so a
            ' non-numeric name reaches the server as typed.
            uidnum = seg.Substring(0, seg.Length - 4)
            Using tcp As TcpClient = Me.Connect(targeturi)
                Using ic As New ImapConnection(GetStream(tcp, targeturi), False)
                    AddHandler ic.LogMessage, AddressOf ImapConnection_Handler
                    ic.ConfirmLogin(Me.UserName, Me.Password)
                    ' CAPABILITY is sent only when no untagged CAPABILITY line has arrived yet on
                    ' this connection, such as one sent alongside the login reply.
                    If (ic.Capabilities Is Nothing) Then
                        response = ic.DoCommand(ImapClientCommand.Capability, Nothing)
                    End If
                    pLastCap = ic.Capabilities
                    ' Strips every leading and trailing slash, so "/INBOX/Sent/" becomes
                    ' "INBOX/Sent" before it is encoded and quoted.
                    Dim folderpath As String = par.LocalPath
                    While (folderpath.StartsWith("/"))
                        folderpath = folderpath.Substring(1, folderpath.Length - 1)
                    End While
                    While (folderpath.EndsWith("/"))
                        folderpath = folderpath.Substring(0, folderpath.Length - 1)
                    End While
                    ' UID FETCH works on the selected mailbox, so SELECT must come first. A
                    ' missing mailbox makes DoCommand throw because the tagged reply isn't OK.
                    response = ic.DoCommand(ImapClientCommand.Select, New String() {ImapConnection.QuoteString(System.Text.Encoding.ASCII.GetString(imapEncoding.GetBytes(folderpath)))})
                    response = ic.DoCommand(ImapClientCommand.Uid, New String() {ImapClientCommand.Fetch, uidnum, "(UID RFC822.SIZE ENVELOPE)"})
                    ' The tagged completion is always the last element. Fewer than two elements
                    ' therefore means no untagged FETCH data came back, which is reported as not
                    ' found, and more than three elements is rejected.
                    If (response.Length < 2) Then
                        Throw New RemoteResourceNotFoundException(targeturi)
                    ElseIf (response.Length > 3) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    Else
                        ' The parent URI is passed so the parser rebuilds the file URI from the
                        ' UID the server returns.
                        Return Me.ParseUidFetchEnvelopeResponse(UriUtil.GetParent(targeturi), response)
                    End If

                End Using
            End Using
        Else
            Dim folderpath As String = targeturi.LocalPath
            While (folderpath.StartsWith("/"))
                folderpath = folderpath.Substring(1, folderpath.Length - 1)
            End While
            While (folderpath.EndsWith("/"))
                folderpath = folderpath.Substring(0, folderpath.Length - 1)
            End While
            Dim fullpath As String = ImapConnection.QuoteString(System.Text.Encoding.ASCII.GetString(imapEncoding.GetBytes(folderpath)))
            Using tcp As TcpClient = Me.Connect(targeturi)
                Using ic As New ImapConnection(GetStream(tcp, targeturi), False)
                    AddHandler ic.LogMessage, AddressOf ImapConnection_Handler
                    ic.ConfirmLogin(Me.UserName, Me.Password)
                    If (ic.Capabilities Is Nothing) Then
                        response = ic.DoCommand(ImapClientCommand.Capability, Nothing)
                    End If
                    pLastCap = ic.Capabilities
                    ' The doubled quotes produce the IMAP empty string, so the reference is empty
                    ' and the pattern is the exact quoted name with no wildcard. Zero matches
                    ' means not found, and more than one is rejected as invalid.
                    response = ic.DoCommand(ImapClientCommand.List, New String() {"""""", fullpath})
                    Dim l As List(Of ResourceInfo) = Me.ParseListResponse(targeturi, response)
                    If (l.Count < 1) Then
                        Throw New RemoteResourceNotFoundException(targeturi)
                    ElseIf (l.Count > 1) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    Else
                        Return l(0)
                    End If
                End Using
            End Using
        End If
    End Function

    ''' <summary>
    ''' GetInfoAndEntries always puts the folder itself first and returns at least that one entry,
    ''' so the first element is dropped. Five results give a four-element array holding indices 1 to
    ''' 4.
    ''' </summary>
    Public Overrides Function GetEntries(ByVal id As Valrador.Fs.ResourceId) As Valrador.Fs.ResourceInfo()
        Dim r = GetInfoAndEntries(id.Uri)
        Dim ret(r.Length - 2) As ResourceInfo
        Array.Copy(r, 1, ret, 0, r.Length - 1)
        Return ret
    End Function

    ''' <summary>
    ''' Uses one connection per call. Element 0 is the folder itself, followed by its child
    ''' mailboxes from a "%" LIST, and then one file per message UID. Each file costs its own UID
    ''' FETCH round trip, so N messages mean N fetches.
    ''' </summary>
    Public Overrides Function GetInfoAndEntries(ByVal targeturi As System.Uri) As Valrador.Fs.ResourceInfo()
        CheckUri(targeturi)
        Dim ret As New List(Of ResourceInfo)
        Dim uids As New List(Of String)
        Using tcp As TcpClient = Me.Connect(targeturi)
            Using ic As New ImapConnection(GetStream(tcp, targeturi), False)
                AddHandler ic.LogMessage, AddressOf ImapConnection_Handler
                Dim rr As ResourceInfo = Nothing
                Dim folderpath As String = targeturi.LocalPath
                While (folderpath.StartsWith("/"))
                    folderpath = folderpath.Substring(1, folderpath.Length - 1)
                End While
                While (folderpath.EndsWith("/"))
                    folderpath = folderpath.Substring(0, folderpath.Length - 1)
                End While
                Dim fullpath As String = ImapConnection.QuoteString(System.Text.Encoding.ASCII.GetString(imapEncoding.GetBytes(folderpath)))
                ic.ConfirmLogin(Me.UserName, Me.Password)
                Dim response() As ImapCommand
                If (ic.Capabilities Is Nothing) Then
                    response = ic.DoCommand(ImapClientCommand.Capability, Nothing)
                End If
                pLastCap = ic.Capabilities
                ' The root gets a fixed entry and no SELECT, so no messages are ever listed at the
                ' root and uids stays empty.
                If (folderpath = "") Then
                    rr = New ResourceInfo(New ResourceId(targeturi, Me), True, 0, DateTime.MinValue)
                    rr.CanCopy = False
                    rr.CanDelete = False
                    rr.CanMove = False
                    rr.CanRename = False
                    rr.CanSetInfo = False
                    ret.Add(rr)
                Else
                    response = ic.DoCommand(ImapClientCommand.List, New String() {"""""", fullpath})
                    Dim l As List(Of ResourceInfo) = Me.ParseListResponse(targeturi, response)
                    If (l.Count <> 1) Then
                        Throw New InvalidServerResponseException("Invalid Server Response")
                    Else
                        ret.Add(l(0))
                        ' Mailboxes flagged \Noselect can't be selected, so only selectable
                        ' mailboxes have their messages searched. The check is a substring test on
                        ' the joined flags.
                        If (Not l(0).Properties("flags").Value.Contains("\Noselect")) Then
                            ' fullpath is already quoted, so it can be passed straight to SELECT.
                            response = ic.DoCommand(ImapClientCommand.Select, New String() {fullpath})
                            response = ic.DoCommand(ImapClientCommand.Uid, New String() {ImapClientCommand.Search, "ALL"})
                            uids = Me.ParseUidSearchResponse(targeturi, response)
                        End If
                    End If
                End If
                ' For a sub-folder, "/" is inserted before the closing quote, turning "\"INBOX\""
                ' into "\"INBOX/\"" so that "%" matches one level below it. For the root, the
                ' reference is the quoted empty string and "%" matches top-level mailboxes.
                response = ic.DoCommand(ImapClientCommand.List, New String() {If(folderpath = "", fullpath, fullpath.Insert(fullpath.Length - 1, "/")), "%"})
                Dim dirs As List(Of ResourceInfo) = Me.ParseListResponse(targeturi, response)
                ' A child is skipped if its Id equals any entry already in ret, such as the folder
                ' itself being echoed back. The GoTo to the label before Next continues the outer
                ' loop. Since ret grows as children are added, repeated names in the LIST reply
                ' are dropped too.
                For i = 0 To dirs.Count - 1
                    For k = 0 To ret.Count - 1
                        If (ret(k).Id = dirs(i).Id) Then
                            GoTo CONTINUE_DIRS
                        End If
                    Next
                    ret.Add(dirs(i))
CONTINUE_DIRS:
                Next


                ' Every fetch runs against the mailbox selected above, and targeturi is passed as
                ' the parent of each message file.
                For i = 0 To uids.Count - 1
                    response = ic.DoCommand(ImapClientCommand.Uid, New String() {ImapClientCommand.Fetch, uids(i), "(UID RFC822.SIZE ENVELOPE)"})
                    ret.Add(Me.ParseUidFetchEnvelopeResponse(targeturi, response))
                Next
            End Using
            Return ret.ToArray
        End Using
    End Function

    ''' <summary>
    ''' The modifying operations below all throw, which is consistent with Ability advertising only
    ''' Listing and Read.
    ''' </summary>
    Public Overrides Function CreateCollection(ByVal parentid As Valrador.Fs.ResourceId, ByVal name As String) As Valrador.Fs.ReturnedInfo
        Throw New NotImplementedException
    End Function

    Public Overrides Sub Delete(ByVal id As Valrador.Fs.ResourceId)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Function Move(ByVal id As Valrador.Fs.ResourceId, ByVal newparentid As Valrador.Fs.ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As Valrador.Fs.ReturnedInfo
        Throw New NotImplementedException
    End Function

    Public Overrides Function Copy(ByVal id As Valrador.Fs.ResourceId, ByVal newparentid As Valrador.Fs.ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As Valrador.Fs.ReturnedInfo
        Throw New NotImplementedException
    End Function

    Public Overrides Function SetResourceInfo(ByVal info As Valrador.Fs.ResourceInfo, ByVal original As Valrador.Fs.ResourceInfo) As Valrador.Fs.ReturnedInfo
        Throw New NotImplementedException
    End Function

    Public Overrides Function SetProperties(ByVal id As Valrador.Fs.ResourceId, ByVal prop As Valrador.Fs.ResourceProperties) As Valrador.Fs.ReturnedInfo
        Throw New NotSupportedException
    End Function

    ''' <summary>
    ''' Fetches the whole message with UID FETCH BODY[] and holds it in memory. A negative start and
    ''' a zero length are rejected. A negative length means "to the end".
    ''' </summary>
    Public Overrides Function OpenRead(ByVal id As Valrador.Fs.ResourceId, ByRef start As Long, ByRef length As Long) As System.IO.Stream
        If (start < 0) Then
            Throw New ArgumentOutOfRangeException("start")
        End If
        If (length = 0) Then
            Throw New ArgumentOutOfRangeException("length")
        End If
        If (id.Uri.AbsolutePath = "/") Then
            Throw New Valrador.Fs.RemoteResourceNotFoundException(id.Uri)
        End If

        Dim par As Uri = UriUtil.GetParent(id.Uri)
        Dim seg As String = UriUtil.GetLastSegment(id.Uri)
        If (Not seg.EndsWith(".eml")) Then
            Throw New Valrador.Fs.RemoteResourceNotFoundException(id.Uri)
        End If
        ' The folder is the parent path with its slashes trimmed, encoded and quoted, exactly as
        ' GetInfo builds it.
        Dim uidnum As String = seg.Substring(0, seg.Length - 4)
        Dim folderpath As String = par.LocalPath
        While (folderpath.StartsWith("/"))
            folderpath = folderpath.Substring(1, folderpath.Length - 1)
        End While
        While (folderpath.EndsWith("/"))
            folderpath = folderpath.Substring(0, folderpath.Length - 1)
        End While
        Dim fullpath As String = ImapConnection.QuoteString(System.Text.Encoding.ASCII.GetString(imapEncoding.GetBytes(folderpath)))
        Dim res As ImapCommand

        Using tcp As TcpClient = Me.Connect(id.Uri)
            Using ic As New ImapConnection(Me.GetStream(tcp, id.Uri), False)
                AddHandler ic.LogMessage, AddressOf ImapConnection_Handler
                ic.ConfirmLogin(Me.UserName, Me.Password)
                Dim ress() As ImapCommand
                If (ic.Capabilities Is Nothing) Then
                    ress = ic.DoCommand(ImapClientCommand.Capability, Nothing)
                End If
                pLastCap = ic.Capabilities
                ress = ic.DoCommand(ImapClientCommand.Select, New String() {fullpath})
                ress = ic.DoCommand(ImapClientCommand.Uid, New String() {ImapClientCommand.Fetch, uidnum, "(BODY[])"})
                ' The first returned line is taken as the untagged FETCH. Its first literal,
                ' collected by ReadResponse from the "{n}" announcement, is the raw message.
                res = ress(0)
            End Using
        End Using
        Dim bin() As Byte = res.Buffers(0)
        Dim r As New MemoryStream(bin)
        Dim startb As Integer = 0
        Dim lengthb As Integer = bin.Length

        ' The message occupies 0 to bin.Length, and these checks reject requests reaching past
        ' that range. With a 1000-byte message, start=100 with length=200 passes, but start=900
        ' with length=200 fails because 1100 exceeds 1000. Start=1000 with length=-1 fails because
        ' nothing remains.
        If (start < startb) Then
            Throw New InvalidRangeException()
        End If
        If (length >= 0 AndAlso start + length > startb + lengthb) Then
            Throw New InvalidRangeException()
        End If
        If (length < 0 AndAlso start >= startb + lengthb) Then
            Throw New InvalidRangeException()
        End If
        ' The ByRef arguments are rewritten to the range the stream actually holds. The 1000-byte
        ' example comes back with start=0, length=1000 and the stream positioned at 0.
        start = startb
        length = bin.Length
        Return r
    End Function

    Public Overrides Function OpenWrite(ByVal parentid As Valrador.Fs.ResourceId, ByVal name As String, ByVal length As Long, ByVal prop As Valrador.Fs.ResourceProperties) As System.IO.Stream
        Throw New NotImplementedException
    End Function

    Public Overrides Function OpenWriteOver(ByVal id As Valrador.Fs.ResourceId, ByVal length As Long) As System.IO.Stream
        Throw New NotImplementedException
    End Function

    Public Overrides Function OpenWriteResume(ByVal id As Valrador.Fs.ResourceId, ByRef start As Long, ByRef length As Long) As System.IO.Stream
        Throw New NotImplementedException
    End Function

    Public Overrides Function CloseWrite(ByVal st As System.IO.Stream) As Valrador.Fs.ReturnedInfo
        Throw New NotSupportedException()
    End Function

    Public Overrides Function GetLock(ByVal id As Valrador.Fs.ResourceId, ByVal owner As String, ByVal timeoutseconds As Integer, ByVal scope As Valrador.Fs.FsBase.LockScope) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub ReleaseLock(ByVal id As Valrador.Fs.ResourceId, ByVal locktoken As String)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Left empty because no connection is kept between calls.
    ''' </summary>
    Public Overrides Sub ResetConnection()
    End Sub

    ''' <summary>
    ''' Accepts only the imap and imaps schemes as judged by ImapUriParser, and throws
    ''' NotSupportedException otherwise.
    ''' </summary>
    Private Sub CheckUri(ByVal target As Uri)
        If (Not ImapUriParser.IsImapOrImaps(target)) Then
            Throw New NotSupportedException("Scheme of target Uri is not supported.")
        End If
    End Sub

    ''' <summary>
    ''' Forwards protocol log lines to the base class. Lines beginning "&gt;" were sent and lines
    ''' beginning "&lt;" were received.
    ''' </summary>
    Private Sub ImapConnection_Handler(ByVal sender As Object, ByVal e As LogMessageEventArgs)
        MyBase.OnLogMessage(e.Message)
    End Sub

End Class

''' <summary>
''' A minimal IMAP client session over a line-oriented stream. The constructor consumes the
''' greeting. DoCommand writes a tagged command and gathers every reply up to the matching tagged
''' line, using ReadResponse, which rebuilds one logical response from physical lines and "{n}"
''' literals. Untagged BYE and CAPABILITY replies update the connection state and the capability
''' list as they pass through.
''' </summary>
Public Class ImapConnection
    Implements IDisposable

    Public Event LogMessage As EventHandler(Of LogMessageEventArgs)

    ''' <summary>
    ''' Line text is decoded as ASCII, and the same stream is read raw for literal bytes.
    ''' </summary>
    Private _basestream As LineCommandStream
    Private _state As ImapConnectionStateType
    ''' <summary>
    ''' Tags are the prefix plus this counter, so the first commands are tagged "CAROT0", "CAROT1"
    ''' and so on.
    ''' </summary>
    Private _tagcount As Integer
    Private _tagprefix As String
    ''' <summary>
    ''' Replaced whenever an untagged CAPABILITY line arrives, split on single spaces. It stays
    ''' Nothing until then.
    ''' </summary>
    Private _capabilities() As String
    Private _isexplicittls As Boolean

    ''' <summary>
    ''' The greeting must be untagged. OK leads to NotAuthenticated, PREAUTH to Authenticated, and
    ''' BYE to Logout, and any other code throws. leavestreamopen decides whether closing the line
    ''' stream also closes basestream.
    ''' </summary>
    Public Sub New(ByVal basestream As Stream, ByVal leavestreamopen As Boolean)
        Me._basestream = New LineCommandStream(basestream, System.Text.Encoding.ASCII, leavestreamopen)
        Me._capabilities = Nothing
        Me._isexplicittls = False
        Me._tagcount = 0
        Me._tagprefix = "CAROT"

        Dim res As ImapCommand = Me.ReadResponse
        If (res Is Nothing) Then
            Throw New SimpleWebException("Connection Closed:" & res.ToString(), WebExceptionStatus.ConnectionClosed)
        End If
        If (res.Tag <> "*") Then
            Throw New SimpleWebException("Invalid Server Reponse:" & res.ToString, WebExceptionStatus.ProtocolError)
        End If
        Select Case res.Code
            Case "OK"
                Me._state = ImapConnectionStateType.NotAuthenticated
            Case "PREAUTH"
                Me._state = ImapConnectionStateType.Authenticated
            Case "BYE"
                Me._state = ImapConnectionStateType.Logout
                ' After BYE, this reads until a tagged line. ReadResponse throws ConnectionClosed
                ' if the server hangs up first.
                Me.ReadResponses(Nothing)
            Case Else
                Throw New SimpleWebException("Invalid Server Reponse:" & res.ToString, WebExceptionStatus.ProtocolError)
        End Select
    End Sub

    Public ReadOnly Property State() As ImapConnectionStateType
        Get
            Return Me._state
        End Get
    End Property

    Public ReadOnly Property Capabilities() As String()
        Get
            Return Me._capabilities
        End Get
    End Property

    Public ReadOnly Property IsExplicitTls() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The line stream is closed only when called from Dispose. Setting it to Nothing makes later
    ''' Dispose calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If (Not Me._basestream Is Nothing) Then
            If (disposing) Then
                Me._basestream.Close()
            End If
            Me._basestream = Nothing
        End If
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The match is exact and case-sensitive, so "IMAP4rev1" doesn't match "imap4rev1". It returns
    ''' False before any CAPABILITY line has been seen.
    ''' </summary>
    Public Function IsCapableOf(ByVal value As String) As Boolean
        If (Me._capabilities Is Nothing) Then
            Return False
        Else
            Dim i As Integer
            For i = 0 To Me._capabilities.Length - 1
                If (value = Me._capabilities(i)) Then
                    Return True
                End If
            Next
            Return False
        End If
    End Function


    ''' <summary>
    ''' Throws once a BYE has put the connection into Logout. Arguments are joined with single
    ''' spaces and aren't quoted here, so callers must quote names and strings themselves. The
    ''' result holds every reply line with the tagged completion last, and DoCommand throws unless
    ''' that completion is OK.
    ''' </summary>
    Public Function DoCommand(ByVal command As String, ByVal args() As String) As ImapCommand()
        If (Me._state = ImapConnectionStateType.Logout) Then
            Throw New InvalidOperationException()
        End If
        Dim tag As String = Me.CreateTag
        Dim line As String
        If (args Is Nothing) Then
            line = tag & " " & command
        Else
            line = tag & " " & command & " " & String.Join(" ", args)
        End If
        Me._basestream.WriteLine(line)
        Dim logline As String = line
        ' The LOGIN log line keeps only the tag and command and masks both credentials.
        If (command = ImapClientCommand.Login) Then
            logline = tag & " " & command & " ****"
        End If
        RaiseEvent LogMessage(Me, New LogMessageEventArgs(">" & logline))
        Return Me.ReadResponses(tag)
    End Function

    ''' <summary>
    ''' LOGIN is sent only in the NotAuthenticated state, so a PREAUTH greeting skips it. Any
    ''' failure, including a network error, is rethrown wrapped in UnauthorizedException.
    ''' </summary>
    Public Sub ConfirmLogin(ByVal username As String, ByVal password As String)
        If (Me.State = ImapConnectionStateType.NotAuthenticated) Then
            Try
                Me.DoCommand(ImapClientCommand.Login, New String() {QuoteString(username), QuoteString(password)})
            Catch ex As Exception
                Throw New UnauthorizedException(ex, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Backslashes are escaped before quotes so the backslashes added for quotes aren't doubled.
    ''' a"b\c becomes "a\"b\\c", and Nothing becomes "".
    ''' </summary>
    Friend Shared Function QuoteString(ByVal value As String) As String
        If (value Is Nothing) Then
            value = ""
        End If
        Return """" & value.Replace("\", "\\").Replace("""", "\""") & """"
    End Function

    ''' <summary>
    ''' A physical line ending in "}" announces a literal. Its byte count is read raw, the line text
    ''' keeps "{}" in place of the count, and the next line continues the same response. For
    ''' example, "* 3 FETCH (BODY[] {1234}", then 1234 bytes, then ")" becomes the text "* 3 FETCH
    ''' (BODY[] {})" with one 1234-byte buffer.
    ''' </summary>
    Public Function ReadResponse() As ImapCommand
        Dim lineText As String = ""
        Dim asrep As String = ""
        Dim literals As New List(Of Byte())
        Dim lengthstring As String
        Dim bracepos As Integer
        Dim bin() As Byte

        While (True)
            asrep = Me._basestream.ReadLine
            If (asrep Is Nothing) Then
                Throw New SimpleWebException(WebExceptionStatus.ConnectionClosed)
            End If
            If (Not asrep.EndsWith("}")) Then
                lineText += asrep
                Exit While
            End If

            bracepos = asrep.LastIndexOf("{")
            ' Takes the text between the last "{" and the final "}", so "{1234}" gives "1234".
            ' Integer.Parse throws FormatException on anything that isn't a plain number, such as
            ' "5+".
            lengthstring = asrep.Substring(bracepos + 1, asrep.Length - bracepos - 2)
            Dim totallen As Integer = Integer.Parse(lengthstring)

            lineText &= asrep.Substring(0, bracepos) & "{}"

            Using ms As New MemoryStream()
                Dim chunk(8191) As Byte
                Dim readed As Integer = 0
                ' Read may return fewer bytes than asked for, so the loop continues until the
                ' announced count arrives. A return of 0 means the stream ended early.
                While (readed < totallen)
                    Dim c As Integer = Me._basestream.Read(chunk, 0, Math.Min(chunk.Length, totallen - readed))
                    If (c = 0) Then
                        Throw New SimpleWebException(WebExceptionStatus.ConnectionClosed)
                    End If
                    ms.Write(chunk, 0, c)
                    readed += c
                End While
                bin = ms.ToArray()
            End Using
            literals.Add(bin)
        End While

        ' Only the final physical line is logged, not the earlier lines that announced literals.
        RaiseEvent LogMessage(Me, New LogMessageEventArgs("<" & asrep))
        Dim res As ImapCommand = New ImapCommand(lineText, literals)
        ' Untagged BYE moves the state to Logout so later DoCommand calls throw, and untagged
        ' CAPABILITY replaces the stored capability list. The List case changes nothing.
        If (res.Tag = "*") Then
            Select Case res.Code
                Case ImapServerResponse.Bye
                    Me._state = ImapConnectionStateType.Logout
                Case ImapServerResponse.Capability
                    Me._capabilities = res.Arguments.Split(" "c)
                Case ImapServerResponse.List
            End Select
        End If
        Return res
    End Function

    ''' <summary>
    ''' Reads while lines are untagged and stops at the first tagged line. It then checks that tag
    ''' when one is given and requires an OK code. A NO or BAD completion throws with
    ''' RequestCanceled status and the full line.
    ''' </summary>
    Public Function ReadResponses(ByVal tag As String) As ImapCommand()
        Dim reslist As New List(Of ImapCommand)
        Dim res As ImapCommand
        Do
            res = Me.ReadResponse
            reslist.Add(res)
        Loop While (res.Tag = "*")
        If (Not tag Is Nothing) Then
            If (res.Tag <> tag) Then
                Throw New SimpleWebException("Invalid Server Reponse:" & res.ToString(), WebExceptionStatus.ProtocolError)
            End If
        End If
        If (res.Code <> ImapServerResponse.Ok) Then
            Throw New SimpleWebException("Command Failure: " & res.Line, WebExceptionStatus.RequestCanceled)
        End If
        Return reslist.ToArray()
    End Function

    ''' <summary>
    ''' The counter advances once per command, so every tag on a connection differs from the others.
    ''' </summary>
    Private Function CreateTag() As String
        Dim ret As String = Me._tagprefix & Me._tagcount.ToString()
        Me._tagcount += 1
        Return ret
    End Function


End Class
