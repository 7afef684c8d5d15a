Imports Valrador.Fs
Imports System.IO
Imports System.Net
Imports System.Xml
Imports System.Security
Imports System.Text
Imports System.Threading
Imports Valrador.Net.HttpServer

''' <summary>
''' Hosts a local WebDAV endpoint whose top-level folders are the connection settings held in
''' Setting. Each request path is mapped onto the matching connection's remote filesystem client,
''' and the answer goes back as WebDAV XML, an HTML listing or raw file bytes. Set IpAddress,
''' ServerPort and Setting before calling Start. One background thread accepts connections, and each
''' connection gets its own thread that serves requests one after another until the peer
''' disconnects.
''' </summary>
Public Class DAVServer
    Inherits System.ComponentModel.Component

#Region " コンポーネント デザイナで生成されたコード "

    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        ' Chaining to the parameterless constructor runs component initialization and fills
        ' versionstring before the instance is added to the container.
        MyClass.New()

        'Windows.Forms コンポーネント デザイナでは、これが必要です。
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If
    End Sub

    Public Sub New()
        MyBase.New()

        'この呼び出しは、コンポーネント デザイナで必要です。
        InitializeComponent()

        'この呼び出しの後で初期化ぐを追加します。
        Dim asm = System.Reflection.Assembly.GetExecutingAssembly
        Me.versionstring = asm.GetName.Version.ToString(3)
    End Sub

    'コンポーネントは initialization 一覧をクリーンアップするために dispose をオーバライドします。
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed parts are released only when disposing is True. The listener is closed and
        ' dropped, so a later Start builds a new one. The base Dispose runs even if either Dispose
        ' call throws.
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                    components = Nothing
                End If
                If Not (listener Is Nothing) Then
                    listener.Close()
                    listener = Nothing
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'コンポーネント デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    '注意: 以下のプロシージャはコンポーネント デザイナで必要です。
    'コンポーネント デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'DAVServer
        '
        components = New System.ComponentModel.Container()

    End Sub

#End Region

#Region "ログ通知"

    ''' <summary>
    ''' Raised for request and response lines, logged request bodies, generated PROPFIND XML, upload
    ''' progress and forwarded client messages. It is raised on accept and connection threads, so a
    ''' handler that touches UI controls has to marshal the call itself.
    ''' </summary>
    Public Event LogMessage As EventHandler(Of Valrador.Fs.LogMessageEventArgs)

#End Region

#Region "プロパティ"

    ''' <summary>
    ''' Holds the textual bind address. A blank or whitespace-only value means loopback. Any other
    ''' value goes through IPAddress.Parse, so Start and DavUNC throw if it does not parse.
    ''' </summary>
    Dim _ipaddress As String
    Public Property IpAddress() As String
        Get
            Return _ipaddress
        End Get
        Set(ByVal value As String)
            _ipaddress = value
        End Set
    End Property

    Dim _port As Integer
    ''' <summary>
    ''' DefaultValue only affects designer serialization. The field itself starts at 0 until it is
    ''' assigned.
    ''' </summary>
    <System.ComponentModel.DefaultValue(80)> _
    Public Property ServerPort() As Integer
        Get
            Return _port
        End Get
        Set(ByVal value As Integer)
            _port = value
        End Set
    End Property

    Public ReadOnly Property DavUNC() As String
        Get
            Dim address As System.Net.IPAddress
            If String.IsNullOrEmpty(_ipaddress.Trim) Then
                address = System.Net.IPAddress.Loopback
            Else
                address = System.Net.IPAddress.Parse(_ipaddress.Trim)
            End If
            Dim tempaddr As String = address.ToString
            ' A wildcard bind address is not a host a client can connect to, so it is shown as
            ' localhost instead.
            If address.Equals(System.Net.IPAddress.Any) OrElse address.Equals(System.Net.IPAddress.IPv6Any) Then
                tempaddr = "localhost"
            End If

            ' The invariant culture keeps the port as plain digits. The "@port" suffix is left out
            ' only for port 80.
            Dim tempport As String = "@" & _port.ToString(System.Globalization.CultureInfo.InvariantCulture)
            If _port = 80 Then tempport = ""

            Return "\\" & tempaddr & tempport & "\DavWWWRoot"
        End Get
    End Property

    ''' <summary>
    ''' True from Start until Stop. It follows the accept-thread reference, not the state of the
    ''' listener.
    ''' </summary>
    Public ReadOnly Property IsRunning() As Boolean
        Get
            Return serverthread IsNot Nothing
        End Get
    End Property

    Dim _ServerName As String
    ''' <summary>
    ''' Sent as the Server header of every response through SendResponse. It is separate from the
    ''' product-and-version string that Start gives the listener.
    ''' </summary>
    <System.ComponentModel.DefaultValue("DAVServer")> _
    Public Property ServerName() As String
        Get
            Return _ServerName
        End Get
        Set(ByVal value As String)
            _ServerName = value
        End Set
    End Property

    Dim _setting As WebDAVClientSetting
    ''' <summary>
    ''' The source of the connection list. FindSetting and both root listings read it on every
    ''' request, so it must be assigned before the first request arrives.
    ''' </summary>
    Public Property Setting() As WebDAVClientSetting
        Get
            Return _setting
        End Get
        Set(ByVal value As WebDAVClientSetting)
            _setting = value
        End Set
    End Property

#End Region

#Region "変数"

    ''' <summary>
    ''' The accept-loop thread. Nothing means the server is not running.
    ''' </summary>
    Dim serverthread As Thread
    ''' <summary>
    ''' Created anew by each Start. It is released by the accept thread's Finally block or by
    ''' Dispose.
    ''' </summary>
    Dim listener As MyHttpListener

    Friend Const GroupNameMain As String = "DAVServer"

#End Region

#Region "メソッド"

    ''' <summary>
    ''' Builds, configures and starts the listener on the caller's thread, then starts the accept
    ''' thread. An address that fails to parse therefore throws to the caller before any thread
    ''' exists.
    ''' </summary>
    Public Sub Start()
        listener = New MyHttpListener()
        Dim address As System.Net.IPAddress
        If String.IsNullOrEmpty(_ipaddress.Trim) Then
            address = System.Net.IPAddress.Loopback
        Else
            address = System.Net.IPAddress.Parse(_ipaddress.Trim)
        End If
        listener.EndPoint = New IPEndPoint(address, _port)
        Dim asm = System.Reflection.Assembly.GetExecutingAssembly
        ' Takes the first AssemblyProductAttribute, so an assembly without one makes the index
        ' throw. Product and version are joined with no separator: product "X" with version 1.2.3
        ' gives "X1.2.3".
        Dim ProductName As String = CType(asm.GetCustomAttributes(GetType(System.Reflection.AssemblyProductAttribute), False)(0), System.Reflection.AssemblyProductAttribute).Product
        Dim version As String = asm.GetName.Version.ToString(3)
        listener.ServerName = ProductName & version
        listener.Start()
        serverthread = New Thread(AddressOf DavServerThreadMain)
        ' Background threads never keep the process alive once the foreground threads have ended.
        serverthread.IsBackground = True
        serverthread.Start()
    End Sub

    ''' <summary>
    ''' Aborting the accept thread sends it through its Catch and then its Finally, which stops and
    ''' closes the listener. Connection threads that are already running are not touched. Calling
    ''' Stop while not running dereferences Nothing and throws.
    ''' </summary>
    Public Sub [Stop]()
        serverthread.Abort()
        serverthread = Nothing
    End Sub

#End Region

#Region "サーバスレッド"

    ''' <summary>
    ''' Blocks in GetConnection for each client and hands the connection to a new background thread,
    ''' so a slow client does not delay accepting others. Any exception ends the loop, and the
    ''' Finally releases the listener on every exit path.
    ''' </summary>
    Private Sub DavServerThreadMain()
        Try
            Do
                Dim con = listener.GetConnection
                Dim th = New Thread(AddressOf ConnectionThreadMain)
                th.IsBackground = True
                th.Start(con)
            Loop
        Catch ex As Exception
            Return
        Finally
            listener.Stop()
            listener.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Serves one keep-alive connection, handling requests strictly one after another while
    ''' IsConnected holds. Each Process method either sends its own response or closes the
    ''' connection. The outer Catch swallows any leftover error so one connection cannot end the
    ''' process.
    ''' </summary>
    Private Sub ConnectionThreadMain(ByVal obj As Object)
        Try
            Using con = CType(obj, MyHttpServerConnection)
                ' The Tag must hold a ConnectionCache before any handler runs, because
                ' CreateClient casts it on every request. Through it, filesystem clients and their
                ' login state carry over between requests on the same socket.
                con.Tag = New ConnectionCache
                While con.IsConnected
                    Try
                        Using req = con.ReceiveRequest
                            ' Request lines are logged with a ")" prefix and response lines with
                            ' "(" in SendResponse, so the two directions can be told apart in the
                            ' log.
                            OnLogMessage(")" & req.RequestLine)
                            For i As Integer = 0 To req.Headers.Count - 1
                                OnLogMessage(") " & req.Headers.Keys(i) & ": " & req.Headers(i))
                            Next
                            OnLogMessage(")")

                            'IISはdesktop.iniの判定にSJISを使用するので変換
                            If req.UserAgent = "Microsoft Data Access Internet Publishing Provider DAV 1.1" Then
                                req.RequestUri = UriUtil.UriEncodeConvert(req.RequestUri, System.Text.Encoding.GetEncoding("SJIS"), System.Text.Encoding.UTF8)
                            End If

                            Dim res As New MyHttpServerResponse
                            ' Method names are matched case-insensitively through
                            ' ToUpperInvariant.
                            Select Case req.Method.ToUpperInvariant
                                Case "OPTIONS"
                                    res.StatusCode = 200
                                    res.StatusDescription = "OK"
                                    ' Advertises DAV compliance classes 1 and 3 and sends an empty
                                    ' body.
                                    res.Headers.Add("DAV", "1, 3")
                                    res.Headers.Add("Allow", "OPTIONS, PROPFIND, PROPPATCH, GET, HEAD, PUT, DELETE, MKCOL")
                                    res.ContentLength = 0
                                    ' An empty Using block is how a headers-only reply is sent:
                                    ' SendResponse writes the status and headers, and the returned
                                    ' body stream is disposed without anything written to it.
                                    Using SendResponse(con, res)

                                    End Using
                                Case "PROPFIND"
                                    ProcessPROPFIND(con, req)
                                Case "PROPPATCH"
                                    ProcessPROPPATCH(con, req)
                                Case "GET"
                                    ProcessGETHEAD(con, req, True)
                                Case "HEAD"
                                    ProcessGETHEAD(con, req, False)
                                Case "DELETE"
                                    ProcessDELETE(con, req)
                                Case "PUT"
                                    ProcessPUT(con, req)
                                Case "MKCOL"
                                    ProcessMKCOL(con, req)
                                Case "MOVE"
                                    ProcessMOVE(con, req)
                                Case "LOCK"
                                    ' No lock is recorded anywhere. Every LOCK is granted as an
                                    ' exclusive write lock of depth 0 with a 3600-second timeout,
                                    ' and UNLOCK below answers 204 unconditionally. The body is
                                    ' read only to be logged.
                                    Dim locktext As String
                                    Using sr = New StreamReader(req.InputStream)
                                        locktext = sr.ReadToEnd
                                    End Using
                                    OnLogMessage(")))")
                                    OnLogMessage(locktext)
                                    OnLogMessage(")))")

                                    Dim locktoken As String = Nothing
                                    If req.Headers("If") IsNot Nothing Then
                                        Dim reqif = req.Headers("If")
                                        ' Reuses the token from an If header of exactly the form
                                        ' "(<urn:uuid:GUID>)". The 11-character prefix, a
                                        ' 36-character GUID and the 2 closing characters add up to
                                        ' 49. Substring(2, 45) then keeps "urn:uuid:" plus the
                                        ' GUID.
                                        If reqif.Length = 49 AndAlso reqif.StartsWith("(<urn:uuid:", StringComparison.Ordinal) AndAlso reqif.EndsWith(">)", StringComparison.Ordinal) Then
                                            locktoken = reqif.Substring(2, 45)
                                        End If
                                    End If
                                    If locktoken Is Nothing Then
                                        ' Any other If value, or none, gets a fresh "urn:uuid:"
                                        ' token built from a new GUID.
                                        locktoken = "urn:uuid:" & Guid.NewGuid.ToString
                                    End If

                                    Dim returi As Uri = req.RequestUri
                                    ' Rebuilds the URI with each ampersand in the path written as
                                    ' %26 before it is echoed, so "/conn/a&b.txt" becomes
                                    ' "/conn/a%26b.txt". PROPFIND, PROPPATCH, GET and PUT repeat
                                    ' the same step for the URIs they send back.
                                    If returi.AbsolutePath.Contains("&") Then
                                        returi = New Uri(returi, returi.AbsolutePath.Replace("&", "%26"))
                                    End If

                                    res.StatusCode = 200
                                    res.StatusDescription = "OK"
                                    res.Headers.Add("Lock-Token", "<" & locktoken & ">")
                                    Dim respText = "<?xml version=""1.0"" encoding=""utf-8"" ?><D:prop xmlns:D=""DAV:""><D:lockdiscovery><D:activelock><D:lockscope><D:exclusive/></D:lockscope><D:locktype><D:write/></D:locktype><D:depth>0</D:depth><D:locktoken><D:href>" & locktoken & "</D:href></D:locktoken><D:lockroot><D:href>" & returi.AbsoluteUri & "</D:href></D:lockroot><D:timeout>Second-3600</D:timeout></D:activelock></D:lockdiscovery></D:prop>"
                                    ' The length is counted after UTF-8 encoding, so
                                    ' Content-Length stays exact when the path holds non-ASCII
                                    ' characters.
                                    Dim respData = System.Text.Encoding.UTF8.GetBytes(respText)
                                    res.ContentLength = respData.Length
                                    Using sr = SendResponse(con, res)
                                        sr.Write(respData, 0, respData.Length)
                                    End Using
                                Case "UNLOCK"
                                    res.StatusCode = 204
                                    res.StatusDescription = "No Content"
                                    Using SendResponse(con, res)

                                    End Using
                                ' POST is answered 404 and any unlisted method 501, each with an
                                ' empty body.
                                Case "POST"
                                    res.StatusCode = 404
                                    res.StatusDescription = "Not Found"
                                    Using SendResponse(con, res)

                                    End Using
                                Case Else
                                    res.StatusCode = 501
                                    res.StatusDescription = "Not Implemented"
                                    Using SendResponse(con, res)

                                    End Using
                            End Select
                        End Using
                    Catch ex As MyHttpServerBadRequestException
                        ' A request that cannot be parsed gets an error reply, then the thread
                        ' returns. Returning disposes the connection through the outer Using.
                        Dim res As New MyHttpServerResponse
                        res.StatusCode = 500
                        res.StatusDescription = "Bad Request"
                        Using SendResponse(con, res)

                        End Using
                        Return
                    Catch ex As MyHttpServerConnectionClosedException
                        ' The peer has gone away, so the thread ends without sending anything.
                        Return
                    End Try
                End While
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Answers with a 207 multistatus at three path levels. "/" lists the configured connections as
    ''' folders. "/name/" describes the connection root and, when Depth is 1 or more, the entries of
    ''' its TargetUri. Deeper paths are mapped onto TargetUri segment by segment and described
    ''' together with their children unless Depth is 0. Each failure jumps to a label at the end,
    ''' and that label sends its own status.
    ''' </summary>
    Private Sub ProcessPROPFIND(ByVal con As MyHttpServerConnection, ByVal req As MyHttpServerRequest)
        Dim res As New MyHttpServerResponse
        Dim resp() As Byte
        If req.RequestUri Is Nothing Then
            GoTo InternalServerError
        End If

        '仮想ルートを消す
        Dim tokens = req.RequestUri.Segments
        If tokens.Length > 2 Then
            If tokens(1) = "DavWWWRoot/" OrElse tokens(1) = "DavWWWRoot" Then
                Array.Copy(tokens, 2, tokens, 1, tokens.Length - 2)
            End If
        End If

        ' A missing Depth header keeps -1, and any value outside 0..2 becomes 1, so "3" is treated
        ' as 1. A value that fails to parse, such as "infinity", leaves TryParse writing 0, and 0
        ' is then kept. Depth 2 behaves the same as 1.
        Dim depth As Integer = -1
        If req.Headers("Depth") IsNot Nothing Then
            Integer.TryParse(req.Headers("Depth"), depth)
        End If
        If depth < 0 OrElse depth > 2 Then
            depth = 1
        End If

        Dim sb = "<?xml version=""1.0"" encoding=""utf-8"" ?><D:multistatus xmlns:D=""DAV:"" xmlns:M=""urn:schemas-microsoft-com:"">"
        ' At the root the reply holds the server root itself plus one collection per setting. Each
        ' collection is named through SanitizeName, so its href matches what FindSetting later
        ' compares against.
        If tokens.Length <= 1 Then
            sb &= "<D:response><D:href>" & SecurityElement.Escape(UriUtil.AddLastSlash(req.RequestUri).AbsoluteUri) & "</D:href>"
            sb &= "<D:propstat><D:prop>"
            sb &= "<D:resourcetype><D:collection/></D:resourcetype>"
            sb &= "<M:Win32FileAttributes>00000011</M:Win32FileAttributes>"
            sb &= "</D:prop><D:status>HTTP/1.1 200 OK</D:status>"
            sb &= "</D:propstat>"
            sb &= "</D:response>"
            If depth >= 1 Then
                For i As Integer = 0 To _setting.ConnectionSettings.Count - 1
                    sb &= "<D:response><D:href>" & SecurityElement.Escape(UriUtil.AddLastSlash(UriUtil.CombineName(req.RequestUri, SanitizeName(_setting.ConnectionSettings(i).Name))).AbsoluteUri) & "</D:href>"
                    sb &= "<D:propstat><D:prop>"
                    sb &= "<D:resourcetype><D:collection/></D:resourcetype>"
                    sb &= "<M:Win32FileAttributes>00000011</M:Win32FileAttributes>"
                    sb &= "</D:prop><D:status>HTTP/1.1 200 OK</D:status>"
                    sb &= "</D:propstat>"
                    sb &= "</D:response>"
                Next
            End If
        ElseIf tokens.Length = 2 Then
            ' desktop.ini is always reported missing, so lookups for it never reach the remote
            ' client.
            Dim name = UriUtil.GetLastName(req.RequestUri)
            If name = "desktop.ini" Then
                GoTo NotFound
            End If
            ' UnescapeDataString turns "My%20Conn/" into "My Conn/" and the slash is removed,
            ' leaving the text that FindSetting compares with the sanitized setting names.
            Dim configname As String = System.Uri.UnescapeDataString(tokens(1)).Replace("/", "")
            Dim connsetting = FindSetting(configname)
            If connsetting Is Nothing Then
                GoTo NotFound
            End If
            ' Reuses this connection's cached client for the setting, so a login done on an
            ' earlier request still applies.
            Dim fs = CreateClient(con, connsetting)

            sb &= "<D:response><D:href>" & SecurityElement.Escape(UriUtil.AddLastSlash(req.RequestUri).AbsoluteUri) & "</D:href>"
            sb &= "<D:propstat><D:prop>"
            sb &= "<D:resourcetype><D:collection/></D:resourcetype>"
            sb &= "<M:Win32FileAttributes>00000011</M:Win32FileAttributes>"
            sb &= "</D:prop><D:status>HTTP/1.1 200 OK</D:status>"
            sb &= "</D:propstat>"
            sb &= "</D:response>"
            If depth >= 1 Then
                Dim ris As ResourceInfo() = Nothing
#Region "GetInfoAndEntries"
' The retry target. The handlers below jump back here after the user ignores a certificate error
' or authorizes again, so the fetch reruns with the updated setting.
GETINFOANDENTRIES:
                Try
                    ris = fs.GetInfoAndEntries(connsetting.TargetUri)
                Catch ex As RemoteCertificateErrorException
                    RaiseEvent LogMessage(Me, New LogMessageEventArgs(ex.ToString))
                    LogWriter.WriteException(ex)
                    fs.ResetConnection()
                    ' Shows a modal dialog from the connection thread. Ignore stores the reported
                    ' errors on the client's setting so the retry accepts them. Retry simply tries
                    ' again. Any other answer ends the request with 500.
                    Select Case ServerCertErrorPromptForm.ShowDialog(Nothing, Nothing, ex.Errors, req.RequestUri.ToString)
                        Case Windows.Forms.DialogResult.Ignore
                            fs.ConnectionSetting.CertErrorIgnores = ex.Errors
                            GoTo GETINFOANDENTRIES
                        Case Windows.Forms.DialogResult.Retry
                            GoTo GETINFOANDENTRIES
                        Case Else 'Cancel
                            GoTo InternalServerError
                    End Select
                Catch ex As UnauthorizedException
                    RaiseEvent LogMessage(Me, New LogMessageEventArgs(ex.ToString))
                    LogWriter.WriteException(ex)
                    fs.ResetConnection()
                    ' When the remote side allows another attempt, authorization repeats until one
                    ' of three things happens. Success reruns the fetch. A False result sends 401.
                    ' Cancel in the error dialog also sends 401. AutoRetry only raises the attempt
                    ' count shown by the next dialog.
                    If ex.CanRetry Then
                        Dim errcount As Integer = 1
                        Do
                            Try
                                If Not connsetting.DoAuthorization(Nothing, req.RequestUri, False) Then
                                    GoTo Unauthorized
                                End If
                                GoTo GETINFOANDENTRIES
                            Catch ex2 As Exception
                                Dim errres As ErrorPromptFormResult = ErrorPromptForm.ShowDialog(Nothing, "Error occurred during authorizing.", req.RequestUri.ToString, ex, ErrorPromptType.RetryCancel, errcount, 0, 0)
                                If errres.Action = ErrorAction.AutoRetry Then
                                    errcount += 1
                                ElseIf errres.Action = ErrorAction.Retry Then
                                Else ' cancel
                                    GoTo Unauthorized
                                End If
                            End Try
                        Loop
                    Else
                        GoTo Unauthorized
                    End If
                Catch ex As RemoteResourceNotFoundException
                    ' A missing target gives 404. Any other failure is logged, the client
                    ' connection is reset so the next request starts fresh, and the request ends
                    ' with 500.
                    GoTo NotFound
                Catch ex As Exception
                    RaiseEvent LogMessage(Me, New LogMessageEventArgs(ex.ToString))
                    LogWriter.WriteException(ex)
                    fs.ResetConnection()
                    GoTo InternalServerError
                End Try
#End Region

                ' Element 0 of the result is the folder itself and was already written above, so
                ' only its children follow. Each child is placed under the request URI, with a
                ' trailing slash for collections.
                For i As Integer = 1 To ris.Length - 1
                    Dim entryname = UriUtil.GetLastName(ris(i).Id.Uri)
                    Dim entryuri As Uri = UriUtil.CombineName(req.RequestUri, entryname)
                    If ris(i).IsCollection Then entryuri = UriUtil.AddLastSlash(entryuri)

                    sb &= "<D:response><D:href>" & SecurityElement.Escape(entryuri.AbsoluteUri) & "</D:href>"
                    sb &= "<D:propstat><D:prop>"


                    If ris(i).IsCollection Then
                        sb &= "<D:resourcetype><D:collection/></D:resourcetype>"
                        sb &= "<D:getcontentlength>" & ris(i).Size & "</D:getcontentlength>"
                        sb &= "<D:getcontenttype>application/octet-stream</D:getcontenttype>"
                        ' Times are sent in UTC using the RFC 1123 "r" pattern with the invariant
                        ' culture, so the text always ends in "GMT" whatever the server's locale.
                        sb &= "<M:Win32CreationTime>" & ris(i).CreationTime.ToUniversalTime.ToString("r", System.Globalization.CultureInfo.InvariantCulture) & "</M:Win32CreationTime>"
                        sb &= "<M:Win32LastAccessTime>" & ris(i).LastAccessTime.ToUniversalTime.ToString("r", System.Globalization.CultureInfo.InvariantCulture) & "</M:Win32LastAccessTime>"
                        sb &= "<M:Win32LastModifiedTime>" & ris(i).LastModifiedTime.ToUniversalTime.ToString("r", System.Globalization.CultureInfo.InvariantCulture) & "</M:Win32LastModifiedTime>"
                        ' Listed folders carry the FileAttributes Directory flag (hex 10) and
                        ' files carry no flags.
                        sb &= "<M:Win32FileAttributes>00000010</M:Win32FileAttributes>"
                    Else
                        sb &= "<D:getcontentlength>" & ris(i).Size & "</D:getcontentlength>"
                        sb &= "<D:getcontenttype>application/octet-stream</D:getcontenttype>"
                        sb &= "<M:Win32CreationTime>" & ris(i).CreationTime.ToUniversalTime.ToString("r", System.Globalization.CultureInfo.InvariantCulture) & "</M:Win32CreationTime>"
                        sb &= "<M:Win32LastAccessTime>" & ris(i).LastAccessTime.ToUniversalTime.ToString("r", System.Globalization.CultureInfo.InvariantCulture) & "</M:Win32LastAccessTime>"
                        sb &= "<M:Win32LastModifiedTime>" & ris(i).LastModifiedTime.ToUniversalTime.ToString("r", System.Globalization.CultureInfo.InvariantCulture) & "</M:Win32LastModifiedTime>"
                        sb &= "<M:Win32FileAttributes>00000000</M:Win32FileAttributes>"


                    End If

                    sb &= "</D:prop><D:status>HTTP/1.1 200 OK</D:status>"
                    sb &= "</D:propstat>"
                    sb &= "</D:response>"

                Next
            End If
        Else
            Dim name = UriUtil.GetLastName(req.RequestUri)
            If name = "desktop.ini" Then
                GoTo NotFound
            End If
            Dim configname As String = System.Uri.UnescapeDataString(tokens(1)).Replace("/", "")
            Dim connsetting = FindSetting(configname)
            If connsetting Is Nothing Then
                GoTo NotFound
            End If
            Dim fs = CreateClient(con, connsetting)

            ' Each remaining segment is unescaped, stripped of its trailing slash and appended to
            ' the connection's TargetUri. For "/conn/a%20b/c.txt", CombineSegment receives "a b"
            ' and then "c.txt".
            Dim path = connsetting.TargetUri
            For i As Integer = 2 To tokens.Length - 1
                path = UriUtil.CombineSegment(path, Uri.UnescapeDataString(tokens(i).TrimEnd("/"c)))
            Next

            Dim ris() As ResourceInfo = Nothing
#Region "GetInfoAndEntries"
GETINFOANDENTRIES2:
            Try
                ' Depth 0 asks only for the target's own information and wraps it in a one-element
                ' array, so the output loop below handles both cases alike.
                If depth = 0 Then
                    ris = {fs.GetInfo(path)}
                Else
                    ris = fs.GetInfoAndEntries(path)
                End If
            Catch ex As RemoteCertificateErrorException
                RaiseEvent LogMessage(Me, New LogMessageEventArgs(ex.ToString))
                LogWriter.WriteException(ex)
                fs.ResetConnection()
                Select Case ServerCertErrorPromptForm.ShowDialog(Nothing, Nothing, ex.Errors, req.RequestUri.ToString)
                    Case Windows.Forms.DialogResult.Ignore
                        fs.ConnectionSetting.CertErrorIgnores = ex.Errors
                        GoTo GETINFOANDENTRIES2
                    Case Windows.Forms.DialogResult.Retry
                        GoTo GETINFOANDENTRIES2
                    Case Else 'Cancel
                        ' In this branch, cancelling or an unexpected failure goes to
                        ' ConnectionError, which closes the connection without sending any
                        ' response.
                        GoTo ConnectionError
                End Select
            Catch ex As UnauthorizedException
                RaiseEvent LogMessage(Me, New LogMessageEventArgs(ex.ToString))
                LogWriter.WriteException(ex)
                fs.ResetConnection()
                If ex.CanRetry Then
                    Dim errcount As Integer = 1
                    Do
                        Try
                            If Not connsetting.DoAuthorization(Nothing, req.RequestUri, False) Then
                                GoTo Unauthorized
                            End If
                            GoTo GETINFOANDENTRIES2
                        Catch ex2 As Exception
                            Dim errres As ErrorPromptFormResult = ErrorPromptForm.ShowDialog(Nothing, "Error occurred during authorizing.", req.RequestUri.ToString, ex, ErrorPromptType.RetryCancel, errcount, 0, 0)
                            If errres.Action = ErrorAction.AutoRetry Then
                                errcount += 1
                            ElseIf errres.Action = ErrorAction.Retry Then
                            Else ' cancel
                                GoTo Unauthorized
                            End If
                        End Try
                    Loop
                Else
                    GoTo Unauthorized
                End If
            Catch ex As RemoteResourceNotFoundException
                GoTo NotFound
            Catch ex As Exception
                RaiseEvent LogMessage(Me, New LogMessageEventArgs(ex.ToString))
                LogWriter.WriteException(ex)
                fs.ResetConnection()
                GoTo ConnectionError
            End Try
#End Region

            Dim prireq As Uri = req.RequestUri
            If prireq.AbsolutePath.Contains("&") Then
                prireq = New Uri(prireq, prireq.AbsolutePath.Replace("&", "%26"))
            End If

            ' Element 0 is written under the request URI itself and the others under the request
            ' URI plus their entry name. desktop.ini children are left out.
            For i As Integer = 0 To ris.Length - 1
                Dim diruri As Uri
                If i = 0 Then
                    diruri = prireq
                Else
                    Dim entryname = UriUtil.GetLastName(ris(i).Id.Uri)
                    If entryname = "desktop.ini" Then Continue For
                    diruri = UriUtil.CombineName(prireq, entryname)
                End If
                If ris(i).IsCollection Then diruri = UriUtil.AddLastSlash(diruri)

                sb &= "<D:response><D:href>" & SecurityElement.Escape(diruri.AbsoluteUri) & "</D:href>"
                sb &= "<D:propstat><D:prop>"

                If ris(i).IsCollection Then
                    sb &= "<D:resourcetype><D:collection/></D:resourcetype>"
                    sb &= "<M:Win32CreationTime>" & ris(i).CreationTime.ToUniversalTime.ToString("r", System.Globalization.CultureInfo.InvariantCulture) & "</M:Win32CreationTime>"
                    sb &= "<M:Win32LastAccessTime>" & ris(i).LastAccessTime.ToUniversalTime.ToString("r", System.Globalization.CultureInfo.InvariantCulture) & "</M:Win32LastAccessTime>"
                    sb &= "<M:Win32LastModifiedTime>" & ris(i).LastModifiedTime.ToUniversalTime.ToString("r", System.Globalization.CultureInfo.InvariantCulture) & "</M:Win32LastModifiedTime>"
                    sb &= "<M:Win32FileAttributes>00000010</M:Win32FileAttributes>"
                Else
                    sb &= "<D:getcontentlength>" & ris(i).Size & "</D:getcontentlength>"
                    sb &= "<M:Win32CreationTime>" & ris(i).CreationTime.ToUniversalTime.ToString("r", System.Globalization.CultureInfo.InvariantCulture) & "</M:Win32CreationTime>"
                    sb &= "<M:Win32LastAccessTime>" & ris(i).LastAccessTime.ToUniversalTime.ToString("r", System.Globalization.CultureInfo.InvariantCulture) & "</M:Win32LastAccessTime>"
                    sb &= "<M:Win32LastModifiedTime>" & ris(i).LastModifiedTime.ToUniversalTime.ToString("r", System.Globalization.CultureInfo.InvariantCulture) & "</M:Win32LastModifiedTime>"
                    sb &= "<M:Win32FileAttributes>00000000</M:Win32FileAttributes>"
                End If

                ' An entry flagged with an error carries its own status text in place of 200 OK.
                If ris(i).HasError Then
                    sb &= "</D:prop><D:status>HTTP/1.1" & ris(i).StatusDescription & "</D:status>"
                Else
                    sb &= "</D:prop><D:status>HTTP/1.1 200 OK</D:status>"
                End If
                sb &= "</D:propstat>"
                sb &= "</D:response>"
            Next
        End If
        sb &= "</D:multistatus>"

        ' The whole body is built in memory and logged, then sent as a single write.
        res.StatusCode = 207
        res.StatusDescription = "Multi-Status"
        res.SendChunked = True
        OnLogMessage(sb)
        resp = System.Text.Encoding.UTF8.GetBytes(sb)
        res.ContentLength = resp.Length
        Using sr = SendResponse(con, res)
            sr.Write(resp, 0, resp.Length)
        End Using
        Return
' The labels below each send a bodiless reply and return. InternalServerError also closes the
' connection after replying, and ConnectionError closes it without replying.
Unauthorized:
        res.StatusCode = 401
        res.StatusDescription = "Unauthorized"
        Using SendResponse(con, res)

        End Using
        Return
NotFound:
        res.StatusCode = 404
        res.StatusDescription = "Not Found"
        Using SendResponse(con, res)

        End Using
        Return
InternalServerError:
        res.StatusCode = 500
        res.StatusDescription = "Internal Server Error"
        Using SendResponse(con, res)

        End Using
        con.Close()
        Return
ConnectionError:
        con.Close()
        Return
    End Sub

    ''' <summary>
    ''' Accepts only a propertyupdate body in the DAV: namespace. It applies the four Win32 time and
    ''' attribute properties found in set elements to the remote item; remove elements are accepted
    ''' and ignored. Only paths below a connection root are allowed, so "/" and "/name/" give 400.
    ''' The reply is a 207 describing the item after the change.
    ''' </summary>
    Private Sub ProcessPROPPATCH(ByVal con As MyHttpServerConnection, ByVal req As MyHttpServerRequest)
        Dim res = New MyHttpServerResponse
        Dim reqtext As String
        Using sr = New StreamReader(req.InputStream)
            reqtext = sr.ReadToEnd()
        End Using
        OnLogMessage(")))")
        OnLogMessage(reqtext)
        OnLogMessage(")))")

        Dim reqdoc As New XmlDocument
        ' With no resolver, LoadXml does not fetch external DTDs or entities named in the body. A
        ' body that fails to parse gives 400.
        reqdoc.XmlResolver = Nothing
        Try
            reqdoc.LoadXml(reqtext)
        Catch ex As Exception
            GoTo BadRequest
        End Try
        If req.RequestUri Is Nothing Then
            GoTo InternalServerError
        End If
        '仮想ルートを消す
        Dim tokens = req.RequestUri.Segments
        If tokens.Length > 2 Then
            If tokens(1) = "DavWWWRoot/" OrElse tokens(1) = "DavWWWRoot" Then
                Array.Copy(tokens, 2, tokens, 1, tokens.Length - 2)
            End If
        End If
        If tokens.Length <= 1 Then
            GoTo BadRequest
        ElseIf tokens.Length = 2 Then
            GoTo BadRequest
        Else
            Dim configname As String = System.Uri.UnescapeDataString(tokens(1)).Replace("/", "")
            Dim connsetting = FindSetting(configname)
            If connsetting Is Nothing Then
                GoTo NotFound
            End If
            Dim fs = CreateClient(con, connsetting)

            Dim path = connsetting.TargetUri
            For i As Integer = 2 To tokens.Length - 1
                path = UriUtil.CombineSegment(path, Uri.UnescapeDataString(tokens(i).TrimEnd("/"c)))
            Next

            Dim tempcreation As DateTime = DateTime.MinValue
            Dim templastmod As DateTime = DateTime.MinValue
            Dim templastaccess As DateTime = DateTime.MinValue
            Dim tempattr As System.IO.FileAttributes = Nothing
            Dim propertynode As XmlNode = reqdoc.DocumentElement
            ' Any other root element ends in the BadRequest label via the outer Else.
            If propertynode.LocalName = "propertyupdate" Then
                If Not propertynode.NamespaceURI = "DAV:" Then
                    GoTo BadRequest
                End If
                For Each setnode As XmlNode In reqdoc.DocumentElement.ChildNodes
                    If Not setnode.NamespaceURI = "DAV:" Then
                        GoTo BadRequest
                    End If
                    If setnode.LocalName = "set" Then
                        Dim propnode As XmlNode = setnode("prop", "DAV:")
                        For Each targetnode As XmlNode In propnode
                            Dim nametoken As String = targetnode.LocalName
                            ' Names are matched as namespace plus local name, so an element in the
                            ' urn namespace used by these replies becomes that namespace followed
                            ' by "Win32CreationTime". Elements from other namespaces match no
                            ' branch and are skipped.
                            If targetnode.NamespaceURI IsNot Nothing Then
                                nametoken = targetnode.NamespaceURI & nametoken
                            End If
                            If nametoken = "urn:schemas-microsoft-com:Win32CreationTime" Then
                                ' DateTime.TryParse uses the current culture. A single unparsable
                                ' value fails the whole request with 400, even if the other
                                ' properties are valid.
                                If Not DateTime.TryParse(targetnode.InnerText, tempcreation) Then
                                    GoTo BadRequest
                                End If
                            ElseIf nametoken = "urn:schemas-microsoft-com:Win32LastAccessTime" Then
                                If Not DateTime.TryParse(targetnode.InnerText, templastaccess) Then
                                    GoTo BadRequest
                                End If
                            ElseIf nametoken = "urn:schemas-microsoft-com:Win32LastModifiedTime" Then
                                If Not DateTime.TryParse(targetnode.InnerText, templastmod) Then
                                    GoTo BadRequest
                                End If
                            ElseIf nametoken = "urn:schemas-microsoft-com:Win32FileAttributes" Then
                                Dim attrValue As Integer
                                ' The attribute value is read as hex, matching the "X" format of
                                ' the reply, so "20" is read as 32.
                                If Not Integer.TryParse(targetnode.InnerText, Globalization.NumberStyles.HexNumber, Nothing, attrValue) Then
                                    GoTo BadRequest
                                Else
                                    tempattr = CType(attrValue, System.IO.FileAttributes)
                                End If
                            End If
                        Next
                    ElseIf setnode.LocalName = "remove" Then
                        ' The prop under remove is fetched but never applied, so removals have no
                        ' effect.
                        Dim remcolnode As XmlNode = setnode("prop", "DAV:")
                    Else
                        GoTo BadRequest
                    End If
                Next
                ' Properties the remote filesystem cannot store are reset to their "not set"
                ' values, -1 for attributes and MinValue for times, so SetProperties is never
                ' asked to change them.
                If (fs.Ability And FsAbility.Attribute) = 0 Then tempattr = CType(-1, System.IO.FileAttributes)
                If (fs.Ability And FsAbility.LastModifiedTime) = 0 Then templastmod = DateTime.MinValue
                If (fs.Ability And FsAbility.CreationTime) = 0 Then tempcreation = DateTime.MinValue
                If (fs.Ability And FsAbility.LastAccessTime) = 0 Then templastaccess = DateTime.MinValue
                Dim ri As ResourceInfo
                Try
                    ri = fs.GetInfo(path)
                Catch ex As RemoteResourceNotFoundException
                    GoTo NotFound
                End Try
                Try
                    ' SetProperties runs only when at least one time is set. An update that
                    ' carries only attributes is answered with the current information and nothing
                    ' is written. Any failure of the call gives 403.
                    If templastmod <> DateTime.MinValue OrElse tempcreation <> DateTime.MinValue OrElse templastaccess <> DateTime.MinValue Then
                        Dim retinfo = fs.SetProperties(ri.Id, New ResourceProperties(templastmod, tempcreation, templastaccess, tempattr))
                        ' SetProperties may return full information or only an identifier. In the
                        ' second case the item is read again, so the reply shows the stored
                        ' values.
                        ri = TryCast(retinfo, Valrador.Fs.ResourceInfo)
                        If ri Is Nothing Then ri = fs.GetInfo(path)
                    End If
                Catch ex As Exception
                    GoTo Forbidden
                End Try

                Dim prireq As Uri = req.RequestUri
                If prireq.AbsolutePath.Contains("&") Then
                    prireq = New Uri(prireq, prireq.AbsolutePath.Replace("&", "%26"))
                End If
                If ri.IsCollection Then prireq = UriUtil.AddLastSlash(prireq)
                Dim sb = "<?xml version=""1.0"" encoding=""utf-8"" ?><D:multistatus xmlns:D=""DAV:"" xmlns:M=""urn:schemas-microsoft-com:"">"
                sb &= "<D:response><D:href>" & SecurityElement.Escape(prireq.AbsoluteUri) & "</D:href>"
                sb &= "<D:propstat><D:prop>"
                If ri.IsCollection Then
                    sb &= "<D:resourcetype><D:collection/></D:resourcetype>"
                    sb &= "<M:Win32CreationTime>" & ri.CreationTime.ToUniversalTime.ToString("r", System.Globalization.CultureInfo.InvariantCulture) & "</M:Win32CreationTime>"
                    sb &= "<M:Win32LastAccessTime>" & ri.LastAccessTime.ToUniversalTime.ToString("r", System.Globalization.CultureInfo.InvariantCulture) & "</M:Win32LastAccessTime>"
                    sb &= "<M:Win32LastModifiedTime>" & ri.LastModifiedTime.ToUniversalTime.ToString("r", System.Globalization.CultureInfo.InvariantCulture) & "</M:Win32LastModifiedTime>"
                    ' Reported attributes always have the Directory flag set for collections and
                    ' cleared for files, written in hex. A file with 0x30 is therefore sent as
                    ' "20".
                    sb &= "<M:Win32FileAttributes>" & (ri.Attribute Or System.IO.FileAttributes.Directory).ToString("X") & "</M:Win32FileAttributes>"
                Else
                    sb &= "<D:getcontentlength>" & ri.Size & "</D:getcontentlength>"
                    sb &= "<M:Win32CreationTime>" & ri.CreationTime.ToUniversalTime.ToString("r", System.Globalization.CultureInfo.InvariantCulture) & "</M:Win32CreationTime>"
                    sb &= "<M:Win32LastAccessTime>" & ri.LastAccessTime.ToUniversalTime.ToString("r", System.Globalization.CultureInfo.InvariantCulture) & "</M:Win32LastAccessTime>"
                    sb &= "<M:Win32LastModifiedTime>" & ri.LastModifiedTime.ToUniversalTime.ToString("r", System.Globalization.CultureInfo.InvariantCulture) & "</M:Win32LastModifiedTime>"
                    sb &= "<M:Win32FileAttributes>" & (ri.Attribute And (Not System.IO.FileAttributes.Directory)).ToString("X") & "</M:Win32FileAttributes>"
                End If
                sb &= "</D:prop><D:status>HTTP/1.1 200 OK</D:status>"
                sb &= "</D:propstat>"
                sb &= "</D:response>"
                sb &= "</D:multistatus>"

                res.StatusCode = 207
                res.StatusDescription = "Multi-Status"
                res.SendChunked = True
                Dim resp = System.Text.Encoding.UTF8.GetBytes(sb)
                res.ContentLength = resp.Length
                Using sr = SendResponse(con, res)
                    sr.Write(resp, 0, resp.Length)
                End Using
                Return
            Else
                GoTo BadRequest
            End If
        End If

' 400, 403 and 404 send empty replies and keep the connection open. 500 also closes it.
BadRequest:
        res.StatusCode = 400
        res.StatusDescription = "Bad Request"
        Using SendResponse(con, res)

        End Using
        Return
Forbidden:
        res.StatusCode = 403
        res.StatusDescription = "Forbidden"
        Using SendResponse(con, res)

        End Using
        Return
NotFound:
        res.StatusCode = 404
        res.StatusDescription = "Not found"
        Using SendResponse(con, res)

        End Using
        Return
InternalServerError:
        res.StatusCode = 500
        res.StatusDescription = "Internal Server Error"
        Using SendResponse(con, res)

        End Using
        con.Close()
        Return
    End Sub

    ''' <summary>
    ''' At "/" serves an HTML index of connections. Below it, a file is served as its raw bytes and
    ''' a folder as an HTML listing. When containbody is False (HEAD), the status and headers are
    ''' the same but no body is sent. The target and its children come from one GetInfoAndEntries
    ''' call whose first element is the target itself.
    ''' </summary>
    Private Sub ProcessGETHEAD(ByVal con As MyHttpServerConnection, ByVal req As MyHttpServerRequest, ByVal containbody As Boolean)
        Dim res = New MyHttpServerResponse
        Dim resp() As Byte
        If req.RequestUri Is Nothing Then
            GoTo InternalServerError
        End If

        '仮想ルートを消す
        Dim tokens = req.RequestUri.Segments
        If tokens.Length > 2 Then
            If tokens(1) = "DavWWWRoot/" OrElse tokens(1) = "DavWWWRoot" Then
                Array.Copy(tokens, 2, tokens, 1, tokens.Length - 2)
            End If
        End If

        Dim ri As ResourceInfo = Nothing
        Dim sb As String
        If tokens.Length <= 1 Then
            sb = "<html><head><title>CarotDAV Server - /</title></head>" & vbCrLf
            sb &= "<body><h1>CarotDAV Server - /</h1>" & vbCrLf
            sb &= "<hr>" & vbCrLf
            sb &= "<div></div>" & vbCrLf
            sb &= "<pre><ul>" & vbCrLf
            For i As Integer = 0 To _setting.ConnectionSettings.Count - 1
                sb &= "<li><a href=""" & UriUtil.AddLastSlash(UriUtil.CombineName(req.RequestUri, SanitizeName(_setting.ConnectionSettings(i).Name))).AbsoluteUri & """>"
                Dim name As String = SanitizeName(_setting.ConnectionSettings(i).Name)
                ' Names longer than 50 characters are cut to 47 plus "...", so a 60-character name
                ' shows as exactly 50.
                If name.Length > 50 Then name = name.Substring(0, 47) & "..."
                sb &= name & "/</a>" & vbCrLf
            Next
            sb &= "</ul></pre>" & vbCrLf
            sb &= "<hr>CarotDAV Server " & Me.versionstring & "</body></html>"
        Else
            Dim name = UriUtil.GetLastName(req.RequestUri)
            If name = "desktop.ini" Then
                GoTo NotFound
            End If
            Dim configname As String = System.Uri.UnescapeDataString(tokens(1)).Replace("/", "")
            Dim connsetting = FindSetting(configname)
            If connsetting Is Nothing Then
                GoTo NotFound
            End If
            Dim fs = CreateClient(con, connsetting)

            Dim path = connsetting.TargetUri
            For i As Integer = 2 To tokens.Length - 1
                path = UriUtil.CombineSegment(path, Uri.UnescapeDataString(tokens(i).TrimEnd("/"c)))
            Next

            Dim ris() As ResourceInfo = Nothing
GETINFOANDENTRIES:
            Try
                ris = fs.GetInfoAndEntries(path)
            Catch ex As RemoteCertificateErrorException
                RaiseEvent LogMessage(Me, New LogMessageEventArgs(ex.ToString))
                LogWriter.WriteException(ex)
                fs.ResetConnection()
                Select Case ServerCertErrorPromptForm.ShowDialog(Nothing, Nothing, ex.Errors, req.RequestUri.ToString)
                    Case Windows.Forms.DialogResult.Ignore
                        fs.ConnectionSetting.CertErrorIgnores = ex.Errors
                        GoTo GETINFOANDENTRIES
                    Case Windows.Forms.DialogResult.Retry
                        GoTo GETINFOANDENTRIES
                    Case Else 'Cancel
                        GoTo InternalServerError
                End Select
            Catch ex As UnauthorizedException
                RaiseEvent LogMessage(Me, New LogMessageEventArgs(ex.ToString))
                LogWriter.WriteException(ex)
                fs.ResetConnection()
                If ex.CanRetry Then
                    Dim errcount As Integer = 1
                    Do
                        Try
                            If Not connsetting.DoAuthorization(Nothing, req.RequestUri, False) Then
                                GoTo Unauthorized
                            End If
                            GoTo GETINFOANDENTRIES
                        Catch ex2 As Exception
                            Dim errres As ErrorPromptFormResult = ErrorPromptForm.ShowDialog(Nothing, "Error occurred during authorizing.", req.RequestUri.ToString, ex, ErrorPromptType.RetryCancel, errcount, 0, 0)
                            If errres.Action = ErrorAction.AutoRetry Then
                                errcount += 1
                            ElseIf errres.Action = ErrorAction.Retry Then
                            Else ' cancel
                                GoTo Unauthorized
                            End If
                        End Try
                    Loop
                Else
                    GoTo Unauthorized
                End If
            Catch ex As RemoteResourceNotFoundException
                GoTo NotFound
            Catch ex As Exception
                RaiseEvent LogMessage(Me, New LogMessageEventArgs(ex.ToString))
                LogWriter.WriteException(ex)
                fs.ResetConnection()
                GoTo InternalServerError
            End Try

            ' An empty result means nothing was found at the path, and it is answered 404.
            If ris.Length = 0 Then
                GoTo NotFound
            End If

            ri = ris(0)
            If Not ri.IsCollection Then '拡張子からのMIMEの判定は諦める
                Try
                    ' A zero-length file answers 204 with no body. Any other file is sent chunked,
                    ' so its size never has to match a declared length.
                    If ri.Size = 0 Then
                        res.StatusCode = 204
                        res.StatusDescription = "No Content"
                        res.ContentLength = 0
                    Else
                        res.StatusCode = 200
                        res.StatusDescription = "OK"
                        res.SendChunked = True
                    End If
                    res.Headers.Add("Accept-Ranges", "none")
                    res.Headers.Add("Allow", "GET, HEAD, PUT, DELETE, MOVE, COPY, PROPFIND, PROPPATCH")
                    res.Headers.Add("Connection", "Keep-Alive")
                    Using sr = SendResponse(con, res)
                        ' The body is copied in 64 KiB blocks (ReDim to index 65535 gives 65536
                        ' bytes) from offset 0 to the end (-1). The headers are already out by
                        ' then, so a read or write error can no longer change the status; the
                        ' connection is closed to cut the reply short instead.
                        If containbody AndAlso ri.Size > 0 Then
                            Try
                                Using sm = fs.OpenRead(ri.Id, 0, -1)
                                    ReDim resp(65535)
                                    Dim readed As Integer
                                    Do
                                        readed = sm.Read(resp, 0, resp.Length)
                                        If readed = 0 Then Exit Do
                                        sr.Write(resp, 0, readed)
                                    Loop
                                End Using
                            Catch ex As Exception
                                con.Close()
                            End Try
                        End If
                    End Using
                Catch ex As Exception
                    ' Failures while opening the file or sending headers end in the 500 label.
                    GoTo InternalServerError
                End Try
                Return
            End If


            Dim prireq As Uri = req.RequestUri
            If prireq.AbsolutePath.Contains("&") Then
                prireq = New Uri(prireq, prireq.AbsolutePath.Replace("&", "%26"))
            End If
            ' Folder URIs always end in a slash, so child links and the parent link resolve inside
            ' the folder.
            prireq = UriUtil.AddLastSlash(prireq)

            ' LocalPath is HTML-encoded for the title and heading. Entry names in the links go
            ' through SanitizeName instead.
            sb = "<html><head><title>CarotDAV Server - " & WebUtility.HtmlEncode(prireq.LocalPath) & "</title></head>" & vbCrLf
            sb &= "<body><h1>CarotDAV Server - " & WebUtility.HtmlEncode(prireq.LocalPath) & "</h1>" & vbCrLf
            sb &= "<hr>" & vbCrLf
            sb &= "<div><a href=""" & UriUtil.GetParent(prireq).AbsolutePath & """>[Parent]</a></div>" & vbCrLf
            sb &= "<pre><ul>" & vbCrLf
            For i As Integer = 1 To ris.Length - 1
                Dim entryname = UriUtil.GetLastName(ris(i).Id.Uri)
                If entryname = "desktop.ini" Then Continue For
                Dim diruri = UriUtil.CombineName(prireq, entryname)
                If ris(i).IsCollection Then diruri = UriUtil.AddLastSlash(diruri)
                sb &= "<li>"
                ' Each line shows the last-modified time as invariant yyyy/MM/dd HH:mm:ss, then
                ' "<dir>" or the size right-aligned in 15 characters, then the link.
                sb &= ris(i).LastModifiedTime.ToString("yyyy/MM/dd HH:mm:ss ", Globalization.CultureInfo.InvariantCulture)
                If ris(i).IsCollection Then
                    sb &= "          &lt;dir&gt;"
                Else
                    sb &= String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0,15}", ris(i).Size)
                End If
                sb &= " "
                sb &= "<a href=""" & diruri.AbsolutePath & """>" & SanitizeName(UriUtil.GetLastName(ris(i).Id.Uri)) & "</a>"
                sb &= vbCrLf
            Next
            sb &= "</ul></pre>" & vbCrLf
            sb &= "<hr>CarotDAV Server " & Me.versionstring & "</body></html>"
        End If
        ' Both HTML pages share this ending. The body is built in full first, so Content-Length is
        ' exact, and HEAD gets the same headers without the bytes.
        res.StatusCode = 200
        res.StatusDescription = "OK"
        res.Headers.Add("Accept-Ranges", "none")
        res.Headers.Add("Allow", "GET, HEAD")
        res.Headers.Add("Content-Type", "text/html; charset=UTF-8")
        resp = System.Text.Encoding.UTF8.GetBytes(sb)
        res.ContentLength = resp.Length

        Using sr = SendResponse(con, res)
            If containbody Then sr.Write(resp, 0, resp.Length)
        End Using
        Return
Unauthorized:
        res.StatusCode = 401
        res.StatusDescription = "Unauthorized"
        Using SendResponse(con, res)

        End Using
        Return
NotFound:
        res.StatusCode = 404
        res.StatusDescription = "Not found"
        Using SendResponse(con, res)

        End Using
        Return
InternalServerError:
        res.StatusCode = 500
        res.StatusDescription = "Internal Server Error"
        Using SendResponse(con, res)

        End Using
        con.Close()
        Return
    End Sub

    ''' <summary>
    ''' Deletes the remote item at a path below a connection root. "/" and "/name/" give 400, so a
    ''' whole connection cannot be deleted through this server. An unknown connection or missing
    ''' item gives 404, and a failed delete gives 500 with the connection closed.
    ''' </summary>
    Private Sub ProcessDELETE(ByVal con As MyHttpServerConnection, ByVal req As MyHttpServerRequest)
        Dim res = New MyHttpServerResponse

        If req.RequestUri Is Nothing Then
            GoTo InternalServerError
        End If

        '仮想ルートを消す
        Dim tokens = req.RequestUri.Segments
        If tokens.Length > 2 Then
            If tokens(1) = "DavWWWRoot/" OrElse tokens(1) = "DavWWWRoot" Then
                Array.Copy(tokens, 2, tokens, 1, tokens.Length - 2)
            End If
        End If

        ' Segment count above 1 and not equal to 2 means there is at least one segment below the
        ' connection name.
        If tokens.Length > 1 AndAlso tokens.Length <> 2 Then
            Dim configname As String = System.Uri.UnescapeDataString(tokens(1)).Replace("/", "")
            Dim connsetting = FindSetting(configname)
            If connsetting Is Nothing Then
                GoTo NotFound
            End If
            Dim fs = CreateClient(con, connsetting)

            Dim path = connsetting.TargetUri
            For i As Integer = 2 To tokens.Length - 1
                path = UriUtil.CombineSegment(path, Uri.UnescapeDataString(tokens(i).TrimEnd("/"c)))
            Next

            Dim ri As ResourceInfo
            Try
                ' The item is looked up first because Delete takes the remote identifier, not a
                ' path.
                ri = fs.GetInfo(path)
            Catch ex As RemoteResourceNotFoundException
                GoTo NotFound
            End Try
            Try
                fs.Delete(ri.Id)
            Catch ex As Exception
                GoTo InternalServerError
            End Try
            res.StatusCode = 204
            res.StatusDescription = "No Content"
            Using sr = SendResponse(con, res)

            End Using
            Return
        Else
            GoTo BadRequest
        End If

BadRequest:
        res.StatusCode = 400
        res.StatusDescription = "Bad Request"
        Using SendResponse(con, res)

        End Using
        Return
NotFound:
        res.StatusCode = 404
        res.StatusDescription = "Not found"
        Using SendResponse(con, res)

        End Using
        Return
InternalServerError:
        res.StatusCode = 500
        res.StatusDescription = "Internal Server Error"
        Using SendResponse(con, res)

        End Using
        con.Close()
        Return
    End Sub

    ''' <summary>
    ''' Streams the request body into a remote file at a path below a connection root. The file is
    ''' created in its parent folder, or overwritten when that name already exists. An unknown
    ''' connection or a parent that cannot be read gives 412, and "/" or "/name/" gives 403.
    ''' </summary>
    Private Sub ProcessPUT(ByVal con As MyHttpServerConnection, ByVal req As MyHttpServerRequest)
        Dim res = New MyHttpServerResponse

        ' Any Content-* header outside the listed names, such as Content-Range, rejects the upload
        ' with 501 before anything is written, and the connection is closed.
        For i As Integer = 0 To req.Headers.Count - 1
            Dim key = req.Headers.Keys(i).ToUpperInvariant
            If key.StartsWith("CONTENT-", StringComparison.OrdinalIgnoreCase) Then
                Select Case key
                    Case "CONTENT-LANGUAGE"
                    Case "CONTENT-LENGTH"
                    Case "CONTENT-LOCATION"
                    Case "CONTENT-MD5"
                    Case "CONTENT-TYPE"

                    Case "CONTENT-MD5"
                    Case Else
                        GoTo NotImplemented
                End Select
            End If
        Next

        If req.RequestUri Is Nothing Then
            GoTo InternalServerError
        End If

        '仮想ルートを消す
        Dim tokens = req.RequestUri.Segments
        If tokens.Length > 2 Then
            If tokens(1) = "DavWWWRoot/" OrElse tokens(1) = "DavWWWRoot" Then
                Array.Copy(tokens, 2, tokens, 1, tokens.Length - 2)
            End If
        End If

        If tokens.Length > 1 AndAlso tokens.Length <> 2 Then
            Dim configname As String = System.Uri.UnescapeDataString(tokens(1)).Replace("/", "")
            Dim connsetting = FindSetting(configname)
            If connsetting Is Nothing Then
                GoTo PreconditionFailed
            End If
            Dim fs = CreateClient(con, connsetting)

            Dim path = connsetting.TargetUri
            For i As Integer = 2 To tokens.Length - 1
                path = UriUtil.CombineSegment(path, Uri.UnescapeDataString(tokens(i).TrimEnd("/"c)))
            Next

            ' The path is split into parent and final name. The parent must already exist;
            ' otherwise the upload gives 412.
            Dim targetfile As String = UriUtil.GetLastName(path)
            Dim parenturi As Uri = UriUtil.GetParent(path)
            Dim parentinfo As ResourceInfo
            Try
                parentinfo = fs.GetInfo(parenturi)
            Catch ex As Exception
                GoTo PreconditionFailed
            End Try
            Dim target As ReturnedInfo
            Try
                Using sr = req.InputStream
                    Dim sm As Stream
                    Try
                        ' Creating a new file is tried first. When the remote side reports that
                        ' the name is taken, the existing item is looked up and opened for
                        ' overwrite instead. The declared length is passed through either way.
                        sm = fs.OpenWrite(parentinfo.Id, targetfile, req.ContentLength, New ResourceProperties)
                    Catch ex As DestinationAlreadyExistsException
                        sm = fs.OpenWriteOver(fs.GetInfo(path).Id, req.ContentLength)
                    End Try
                    Dim readed As Integer = -1
                    Dim current As Long = 0
                    ' Progress is logged about once per MiB. With full 64 KiB reads, the first log
                    ' comes after 17 reads at 1,114,112 bytes, and the next threshold is that
                    ' figure plus 1,048,576.
                    Dim reported As Long = 1024 * 1024
                    Dim buf(65535) As Byte
                    Try
                        Do
                            readed = sr.Read(buf, 0, buf.Length)
                            If readed = 0 Then
                                Exit Do
                            End If
                            sm.Write(buf, 0, readed)
                            current += readed
                            If current > reported Then
                                OnLogMessage(current.ToString(Globalization.CultureInfo.InvariantCulture))
                                reported = current + 1024 * 1024
                            End If
                        Loop
                    Finally
                        ' Close errors are swallowed only when the copy ended early (readed not 0
                        ' means an exception left the loop), so the original error is the one that
                        ' propagates. After a complete copy, a close error propagates and gives
                        ' 500.
                        Try
                            sm.Close()
                        Catch ex As Exception When readed <> 0
                            ' sm.Close() が中で例外起こすのを握りつぶしても本当は駄目かもしれないけど…
                        End Try
                    End Try

                    ' CloseWrite is handed the already-closed stream and returns what was stored.
                    target = fs.CloseWrite(sm)
                End Using
            Catch ex As Exception
                GoTo InternalServerError
            End Try
            ' A declared length of zero or less answers 201 Created with a Location header, and a
            ' positive length answers 204. Whether the file was new or overwritten is not
            ' distinguished.
            If req.ContentLength <= 0 Then
                res.StatusCode = 201
                res.StatusDescription = "Created"
                Dim daviuri = req.RequestUri
                If daviuri.AbsolutePath.Contains("&") Then
                    daviuri = New Uri(daviuri, daviuri.AbsolutePath.Replace("&", "%26"))
                End If
                res.Headers.Add("Location", daviuri.AbsoluteUri)
                Using sr = SendResponse(con, res)

                End Using
            Else
                res.StatusCode = 204
                res.StatusDescription = "No Content"
                Using sr = SendResponse(con, res)

                End Using
            End If

            Return
        Else
            GoTo Forbidden
        End If

Forbidden:
        res.StatusCode = 403
        res.StatusDescription = "Forbidden"
        Using SendResponse(con, res)

        End Using
        Return
PreconditionFailed:
        res.StatusCode = 412
        res.StatusDescription = "Precondition Failed"
        Using SendResponse(con, res)

        End Using
        Return
InternalServerError:
        res.StatusCode = 500
        res.StatusDescription = "Internal Server Error"
        Using SendResponse(con, res)

        End Using
        con.Close()
        Return
NotImplemented:
        res.StatusCode = 501
        res.StatusDescription = "Not Implemented"
        Using SendResponse(con, res)

        End Using
        con.Close()
        Return
    End Sub

    ''' <summary>
    ''' Creates a remote folder named by the last segment inside its existing parent. Status follows
    ''' PUT: 403 at "/" or "/name/", 412 for an unknown connection or missing parent, 500 with the
    ''' connection closed when creation fails, otherwise 201 with an empty body.
    ''' </summary>
    Private Sub ProcessMKCOL(ByVal con As MyHttpServerConnection, ByVal req As MyHttpServerRequest)
        Dim res = New MyHttpServerResponse

        If req.RequestUri Is Nothing Then
            GoTo InternalServerError
        End If

        '仮想ルートを消す
        Dim tokens = req.RequestUri.Segments
        If tokens.Length > 2 Then
            If tokens(1) = "DavWWWRoot/" OrElse tokens(1) = "DavWWWRoot" Then
                Array.Copy(tokens, 2, tokens, 1, tokens.Length - 2)
            End If
        End If

        If tokens.Length > 1 AndAlso tokens.Length <> 2 Then
            Dim configname As String = System.Uri.UnescapeDataString(tokens(1)).Replace("/", "")
            Dim connsetting = FindSetting(configname)
            If connsetting Is Nothing Then
                GoTo PreconditionFailed
            End If
            Dim fs = CreateClient(con, connsetting)

            Dim path = connsetting.TargetUri
            For i As Integer = 2 To tokens.Length - 1
                path = UriUtil.CombineSegment(path, Uri.UnescapeDataString(tokens(i).TrimEnd("/"c)))
            Next

            Dim targetfile As String = UriUtil.GetLastName(path)
            Dim parenturi As Uri = UriUtil.GetParent(path)
            Dim parentinfo As ResourceInfo
            Try
                parentinfo = fs.GetInfo(parenturi)
            Catch ex As Exception
                GoTo PreconditionFailed
            End Try
            Dim target As ReturnedInfo
            Try
                target = fs.CreateCollection(parentinfo.Id, targetfile)
            Catch ex As Exception
                GoTo InternalServerError
            End Try
            res.StatusCode = 201
            res.StatusDescription = "Created"
            res.ContentLength = 0
            Using sr = SendResponse(con, res)

            End Using
            Return
        Else
            GoTo Forbidden
        End If

Forbidden:
        res.StatusCode = 403
        res.StatusDescription = "Forbidden"
        res.ContentLength = 0
        Using SendResponse(con, res)

        End Using
        Return
PreconditionFailed:
        res.StatusCode = 412
        res.StatusDescription = "Precondition Failed"
        res.ContentLength = 0
        Using SendResponse(con, res)

        End Using
        Return
InternalServerError:
        res.StatusCode = 500
        res.StatusDescription = "Internal Server Error"
        res.ContentLength = 0
        Using SendResponse(con, res)

        End Using
        con.Close()
        Return
    End Sub

    ''' <summary>
    ''' Moves or renames a remote item within a single connection. "/" and "/name/" give 403. The
    ''' source must exist, and so must the destination parent when it differs, otherwise the request
    ''' gets 412. A failed move gives 500 with the connection closed.
    ''' </summary>
    Private Sub ProcessMOVE(ByVal con As MyHttpServerConnection, ByVal req As MyHttpServerRequest)
        Dim res = New MyHttpServerResponse
        Dim desturi As Uri = Nothing
        If req.RequestUri Is Nothing Then
            GoTo InternalServerError
        End If

        '仮想ルートを消す
        Dim tokens = req.RequestUri.Segments
        If tokens.Length > 2 Then
            If tokens(1) = "DavWWWRoot/" OrElse tokens(1) = "DavWWWRoot" Then
                Array.Copy(tokens, 2, tokens, 1, tokens.Length - 2)
            End If
        End If

        If tokens.Length > 1 AndAlso tokens.Length <> 2 Then
            Dim configname As String = System.Uri.UnescapeDataString(tokens(1)).Replace("/", "")
            ' A missing or unparsable Destination header gives 400. A relative destination is
            ' resolved against the request URI.
            If Not Uri.TryCreate(req.Headers("Destination"), UriKind.RelativeOrAbsolute, desturi) Then
                GoTo BadRequest
            End If
            If Not desturi.IsAbsoluteUri Then
                desturi = New Uri(req.RequestUri, desturi)
            End If
            Dim desttokens As String() = desturi.Segments
            If desttokens.Length > 2 Then
                If desttokens(1) = "DavWWWRoot/" OrElse desttokens(1) = "DavWWWRoot" Then
                    Array.Copy(desttokens, 2, desttokens, 1, desttokens.Length - 2)
                End If
            End If
            Dim destconfigname As String = System.Uri.UnescapeDataString(desttokens(1)).Replace("/", "")
            ' A destination under another connection name gives 502. Only moves inside one
            ' connection are attempted, so the destination path can be mapped onto the same
            ' TargetUri below.
            If destconfigname <> configname Then
                GoTo BadGateway
            End If
            Dim overwrite As Boolean = False
            ' With no Overwrite header the default is "T". Only "T", in either case, enables
            ' overwriting; "F" or any other value disables it.
            If If(req.Headers("Overwrite"), "T").ToUpperInvariant = "T" Then overwrite = True

            Dim connsetting = FindSetting(configname)
            If connsetting Is Nothing Then
                GoTo PreconditionFailed
            End If
            Dim fs = CreateClient(con, connsetting)

            Dim path = connsetting.TargetUri
            For i As Integer = 2 To tokens.Length - 1
                path = UriUtil.CombineSegment(path, Uri.UnescapeDataString(tokens(i).TrimEnd("/"c)))
            Next
            Dim desturl = connsetting.TargetUri
            For i As Integer = 2 To desttokens.Length - 1
                desturl = UriUtil.CombineSegment(desturl, Uri.UnescapeDataString(desttokens(i).TrimEnd("/"c)))
            Next

            Dim targetfile As String = UriUtil.GetLastName(path)
            Dim parenturi As Uri = UriUtil.GetParent(path)
            Dim deststrname As String = UriUtil.GetLastName(desturl)
            Dim destparenturi As Uri = UriUtil.GetParent(desturl)
            Dim targetinfo As ResourceInfo
            Try
                targetinfo = fs.GetInfo(path)
            Catch ex As Exception
                GoTo PreconditionFailed
            End Try
            Dim destparentid As ResourceId = Nothing
            ' destparentid stays Nothing when source and destination share a parent, and
            ' deststrname becomes Nothing when the name is unchanged, so Move is given only what
            ' differs. "/c/a/x" to "/c/b/x" passes a parent and no name. "/c/a/x" to "/c/a/y"
            ' passes only the name "y".
            If parenturi <> destparenturi Then
                Try
                    Dim destparentinfo = fs.GetInfo(destparenturi)
                    destparentid = destparentinfo.Id
                Catch ex As Exception
                    GoTo PreconditionFailed
                End Try
            End If

            If targetfile = deststrname Then
                deststrname = Nothing
            End If

            Dim target As ReturnedInfo
            Try
                target = fs.Move(targetinfo.Id, destparentid, deststrname, overwrite)
            Catch ex As Exception
                GoTo InternalServerError
            End Try

            ' Move may return full information or only an identifier. Either way the identifier
            ' tells whether the result is a folder, so Location gets a trailing slash for folders
            ' and none for files.
            targetinfo = TryCast(target, Valrador.Fs.ResourceInfo)
            Dim targetid As ResourceId
            If targetinfo IsNot Nothing Then
                targetid = targetinfo.Id
            Else
                targetid = DirectCast(target, ResourceId)
            End If
            If targetid.IsCollection Then
                desturi = UriUtil.AddLastSlash(desturi)
            Else
                desturi = UriUtil.RemoveLastSlash(desturi)
            End If

            ' Always answers 201 with Location, whether or not an existing item was replaced.
            res.StatusCode = 201
            res.StatusDescription = "Created"
            res.ContentLength = 0
            res.Headers.Add("Location", desturi.AbsoluteUri)
            Using sr = SendResponse(con, res)

            End Using
            Return
        Else
            GoTo Forbidden
        End If

BadRequest:
        res.StatusCode = 400
        res.StatusDescription = "Bad Request"
        res.ContentLength = 0
        Using SendResponse(con, res)

        End Using
        Return
Forbidden:
        res.StatusCode = 403
        res.StatusDescription = "Forbidden"
        res.ContentLength = 0
        Using SendResponse(con, res)

        End Using
        Return
PreconditionFailed:
        res.StatusCode = 412
        res.StatusDescription = "Precondition Failed"
        res.ContentLength = 0
        Using SendResponse(con, res)

        End Using
        Return
InternalServerError:
        res.StatusCode = 500
        res.StatusDescription = "Internal Server Error"
        res.ContentLength = 0
        Using SendResponse(con, res)

        End Using
        con.Close()
        Return
BadGateway:
        res.StatusCode = 502
        res.StatusDescription = "Bad Gateway"
        res.ContentLength = 0
        Using SendResponse(con, res)

        End Using
        con.Close()
        Return
    End Sub

    ''' <summary>
    ''' The single path for sending every reply. It adds the Server header and logs the status,
    ''' headers and either chunked mode or the length, each with a "(" prefix. It then hands the
    ''' response to the connection and returns the body stream, which each caller disposes in a
    ''' Using block.
    ''' </summary>
    Private Function SendResponse(ByVal con As MyHttpServerConnection, ByVal res As MyHttpServerResponse) As System.IO.Stream
        res.Headers.Add("Server", Me.ServerName)
        OnLogMessage("(" & res.StatusCode & " " & res.StatusDescription)
        For i As Integer = 0 To res.Headers.Count - 1
            OnLogMessage("( " & res.Headers.Keys(i) & ": " & res.Headers(i))
        Next
        If res.SendChunked Then
            OnLogMessage("( Transfer-Encoding: chunked")
        Else
            OnLogMessage("( Content-Length: " & res.ContentLength)
        End If
        OnLogMessage("(")
        Return con.SendResponse(res)
    End Function

    ''' <summary>
    ''' Raises LogMessage on whichever thread is serving the request, with this server as sender.
    ''' </summary>
    Private Sub OnLogMessage(ByVal str As String)
        RaiseEvent LogMessage(Me, New LogMessageEventArgs(str))
    End Sub


#End Region

#Region "ヘルパー"

    ''' <summary>
    ''' Compares the URL name against sanitized setting names exactly and case-sensitively. The
    ''' first match wins. Nothing means no match, which callers turn into 404 or 412.
    ''' </summary>
    Private Function FindSetting(ByVal searchname As String) As ConnectionSettingBase
        For i As Integer = 0 To _setting.ConnectionSettings.Count - 1
            If searchname = SanitizeName(_setting.ConnectionSettings(i).Name) Then
                Return _setting.ConnectionSettings(i)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Per-connection map from setting to filesystem client, kept in the connection's Tag. It lives
    ''' as long as that connection and is used only by the thread serving it.
    ''' </summary>
    Private Class ConnectionCache
        Public fscache As Dictionary(Of ConnectionSettingBase, FsBase)
        Public Sub New()
            fscache = New Dictionary(Of ConnectionSettingBase, FsBase)
        End Sub
    End Class

    ''' <summary>
    ''' Returns the client cached on this HTTP connection, or creates one. A new client has its log
    ''' forwarded through LogMessage and a group name built from the current thread id, such as
    ''' "UpDown 12". The connection's Tag must already hold a ConnectionCache, as set in
    ''' ConnectionThreadMain.
    ''' </summary>
    Private Function CreateClient(ByVal con As MyHttpServerConnection, ByVal connsetting As ConnectionSettingBase) As FsBase
        Dim cache As ConnectionCache = CType(con.Tag, ConnectionCache)
        If cache.fscache.ContainsKey(connsetting) Then
            Return cache.fscache(connsetting)
        End If
        Dim fs As FsBase = connsetting.GetClient
        AddHandler fs.LogMessage, AddressOf Client_OnMessage
        fs.GroupName = "UpDown " & Thread.CurrentThread.ManagedThreadId
        cache.fscache.Add(connsetting, fs)
        Return fs
    End Function

    ''' <summary>
    ''' Removes characters not allowed in Windows file names and trims spaces, so each connection
    ''' name can stand as a single path segment. "Box: main/1" becomes "Box main1".
    ''' </summary>
    Private Function SanitizeName(ByVal str As String) As String
        Return str.Replace("\", "").Replace("/", "").Replace(":", "").Replace("*", "").Replace("?", "").Replace("""", "").Replace("<", "").Replace(">", "").Replace("|", "").Trim
    End Function

    ''' <summary>
    ''' Forwards client log messages with the client itself as sender, unlike OnLogMessage, which
    ''' sends with this server.
    ''' </summary>
    Private Sub Client_OnMessage(ByVal sender As Object, ByVal e As LogMessageEventArgs)
        RaiseEvent LogMessage(sender, e)
    End Sub

#End Region

    ''' <summary>
    ''' Set once in the constructor and printed in the footer of both HTML pages.
    ''' </summary>
    Public versionstring As String

    Public LockDB As New Generic.Dictionary(Of String, String)

End Class
