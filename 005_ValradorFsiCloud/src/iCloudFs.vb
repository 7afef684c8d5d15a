Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Text

''' <summary>
''' iCloud Drive as an FsBase addressed by "icloud:" URIs. It signs in with the Apple ID (a second
''' factor or a trust token as the account asks), logs in to iCloud for the drive and document
''' services, and keeps that session (AppleAuthInfo, CloudLoginInfo, cookies) on the setting.
''' Entries are addressed by their drivewsid, kept in ResourceId.Tag.
''' </summary>
Public Class iCloudFs
    Inherits FsBase

    Public Shared ReadOnly Scheme As String = "icloud"
    ''' <summary>
    ''' This is the drivewsid of the drive's root folder, where GetInfo starts every path walk.
    ''' </summary>
    Private Const RootId As String = "FOLDER::com.apple.CloudDocs::root"

    ''' <summary>
    ''' These two flags set AutomaticDecompression in CreateRequest.
    ''' </summary>
    Public DontRequestGzip As Boolean
    Public DontRequestDeflate As Boolean
    Public DontRequestBrotli As Boolean
    Public Proxy As IWebProxy = Nothing
    ''' <summary>
    ''' These are milliseconds and only defaults. InnerGetClient overwrites them with the setting's
    ''' values.
    ''' </summary>
    Public ReadWriteTimeout As Integer = 1000
    Public ConnectTimeout As Integer = 1000
    ''' <summary>
    ''' Every ServicePoint that a request went through is recorded, so ResetConnection can close
    ''' this client's connection group on each one.
    ''' </summary>
    Private pServicePointList As New List(Of ServicePoint)

    Public Sub New(setting As iCloudConnectionSetting)
        MyBase.New(setting)
    End Sub

    Private ReadOnly Property Setting As iCloudConnectionSetting
        Get
            Return DirectCast(ConnectionSetting, iCloudConnectionSetting)
        End Get
    End Property

    Public Overrides ReadOnly Property Ability As FsAbility
        Get
            Return FsAbility.Listing Or FsAbility.Read Or FsAbility.Write Or FsAbility.OverWriteFile _
                Or FsAbility.Delete Or FsAbility.CreateCollection Or FsAbility.Move Or FsAbility.Rename
        End Get
    End Property

    Public Overrides Sub ResetConnection()
        For Each sp As ServicePoint In pServicePointList
            ' An error while closing one group is ignored so that the remaining service points are
            ' still closed.
            Try
                sp.CloseConnectionGroup(GroupName)
            Catch ex As Exception
            End Try
        Next
        pServicePointList.Clear()
        MyBase.ResetConnection()
    End Sub

#Region "Sign-in"
    ''' <summary>One Apple ID sign-in. authtype: "sa" (password only), "hsa" (two-step) or "hsa2" (two-factor).</summary>
    <Serializable()> Public Class AppleAuthInfo
        ''' <summary>
        ''' sessionid and scnt come from the signin answer's headers and go back on every AuthApi
        ''' call. sessiontoken is handed to accountLogin.
        ''' </summary>
        Public authtype As String
        Public sessionid As String
        Public scnt As String
        Public sessiontoken As String
        ''' <summary>True once no further factor is needed.</summary>
        Public verified As Boolean
    End Class

    <Serializable()> Public Class CloudLoginInfo
        Public dsid As String
        Public fullname As String
        Public email As String
        Public drivewsuri As String
        Public docwsuri As String
        ''' <summary>
        ''' orgstring holds the raw accountLogin answer as received.
        ''' </summary>
        Public orgstring As String
    End Class

    Public Class Device
        Public id As String
        Public name As String
        ''' <summary>
        ''' A ListBox shows each device through this, so it displays the name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return name
        End Function
    End Class

    Public Class IncorrectVerificationCodeException
        Inherits Exception
        Public Sub New(inner As Exception)
            MyBase.New("Error. Invalid Verification Code.", inner)
        End Sub
    End Class

    ''' <summary>
    ''' Signs in with the Apple ID and password (and the trust token) unless the current sign-in is
    ''' verified, then logs in to iCloud, filling AppleAuthInfo and CloudLoginInfo on the setting.
    ''' When the account asks for a second factor it throws UnauthorizedException with AppleAuthInfo set.
    ''' </summary>
    Public Sub DoAuth()
        Dim info As AppleAuthInfo = Setting.AppleAuthInfo
        ' A full sign-in only happens without a sign-in or with an unverified one. After Verify
        ' marks it verified, only the accountLogin step below runs.
        If info Is Nothing OrElse Not info.verified Then
            Dim trust As String = Setting.TrustToken
            ' Q yields a quoted, escaped JSON string. An empty trust token gives
            ' `"trustTokens":[]`, and any other value gives a one-element array.
            Dim body As String = "{""accountName"":" & Q(UserName) & ",""password"":" & Q(Password) &
                ",""rememberMe"":true,""trustTokens"":[" & If(trust = "", "", Q(trust)) & "]}"
            Dim headers As WebHeaderCollection = Nothing
            Dim answer As String
            Dim needfactor As Boolean = False
            Try
                answer = Api("POST", New Uri(My.Settings.AuthUri & "signin"), body, False, headers)
            Catch ex As SimpleWebException When ex.StatusCode = 409
                answer = ex.ResponseBody
                needfactor = True
            Catch ex As SimpleWebException
                Throw MapError(ex, BaseUri, BaseUri)
            End Try
            ' A missing authType counts as "sa". verified is False only in the 409 case.
            info = New AppleAuthInfo With {.authtype = ParseJson(answer)("authType").StringWithDefault("sa"), .verified = Not needfactor,
                .sessionid = headers("X-Apple-ID-Session-Id"), .scnt = headers("scnt"), .sessiontoken = headers("X-Apple-Session-Token")}
            Setting.AppleAuthInfo = info
            ' The throw comes after AppleAuthInfo is stored, so DoAuthorization's catch filter can
            ' read authtype and continue with the device and code steps.
            If needfactor Then Throw New UnauthorizedException("The account asks for a second factor (" & info.authtype & ").", Nothing, True)
        End If
        Dim login As String
        Try
            ' accountLogin trades the session token for an iCloud session. Its cookies go into the
            ' setting's shared CookieContainer.
            login = Api("POST", New Uri(My.Settings.SetupUri & "accountLogin"), "{""dsWebAuthToken"":" & Q(info.sessiontoken) & ",""extended_login"":true}", False)
        Catch ex As SimpleWebException
            ' On a 401, the sign-in is dropped so the next DoAuth starts over with the password.
            ' MapError also clears CloudLoginInfo.
            If ex.StatusCode = 401 Then Setting.AppleAuthInfo = Nothing
            Throw MapError(ex, BaseUri, BaseUri)
        End Try
        Dim j As JsonObject = ParseJson(login)
        ' The drivews and docws URLs from this answer become the base addresses for Drive,
        ' OpenRead and uploads.
        Setting.CloudLoginInfo = New CloudLoginInfo With {.dsid = j("dsInfo")("dsid").String, .fullname = j("dsInfo")("fullName").String,
            .email = j("dsInfo")("primaryEmail").String, .drivewsuri = j("webservices")("drivews")("url").String,
            .docwsuri = j("webservices")("docws")("url").String, .orgstring = login}
    End Sub

    ''' <summary>The devices a two-step (hsa) code can be sent to.</summary>
    Public Function ListDeviceHsa1() As Device()
        Dim answer As JsonObject = ParseJson(AuthApi("GET", "verify/devices", Nothing))
        ' A device without a name is shown by its id.
        Return answer("devices").Array.Select(Function(d) New Device With {.id = d("id").String, .name = d("name").StringWithDefault(d("id").String)}).ToArray
    End Function

    Public Sub RequestSendCodeHsa1(deviceid As String)
        ' With no body, Api sends the PUT with ContentLength 0.
        AuthApi("PUT", "verify/device/" & Uri.EscapeDataString(deviceid) & "/securitycode", Nothing)
    End Sub

    ''' <summary>Two-step (hsa): the 4-digit code sent to deviceid.</summary>
    Public Sub Do2StepAuth(deviceid As String, code As String)
        Verify("verify/device/" & Uri.EscapeDataString(deviceid) & "/securitycode", "{""code"":" & Q(code) & "}")
    End Sub

    ''' <summary>Two-factor (hsa2): the 6-digit code shown on the trusted devices.</summary>
    Public Sub Do2FactorAuth(code As String)
        Verify("verify/trusteddevice/securitycode", "{""securityCode"":{""code"":" & Q(code) & "}}")
    End Sub

    Private Sub Verify(path As String, body As String)
        Try
            AuthApi("POST", path, body)
        Catch ex As SimpleWebException When ex.StatusCode = 400
            Throw New IncorrectVerificationCodeException(ex)
        End Try
        ' The flag is set only after the server accepted the code, which lets the next DoAuth skip
        ' signin.
        Setting.AppleAuthInfo.verified = True
    End Sub

    ''' <summary>Asks for a trust token for the verified sign-in; later sign-ins that send it skip the second factor.</summary>
    Public Function Trust() As String
        Dim headers As WebHeaderCollection = Nothing
        AuthApi("GET", "2sv/trust", Nothing, headers)
        ' The token comes from the answer header that Api copied into headers. The body is not
        ' used.
        Return headers("X-Apple-TwoSV-Trust-Token")
    End Function

    ''' <summary>A call on the running sign-in; a 400 is left to the caller.</summary>
    Private Function AuthApi(method As String, path As String, body As String, Optional ByRef headers As WebHeaderCollection = Nothing) As String
        Try
            Return Api(method, New Uri(My.Settings.AuthUri & path), body, True, headers)
        Catch ex As SimpleWebException When ex.StatusCode <> 400
            Throw MapError(ex, BaseUri, BaseUri)
        End Try
    End Function

    ''' <summary>
    ''' Runs a call on the iCloud session, signing in first when there is none. A 401 on an older
    ''' session signs in again once (trust token and all) and repeats the call.
    ''' </summary>
    Private Function WithLogin(Of T)(target As Uri, dest As Uri, [call] As Func(Of CloudLoginInfo, T)) As T
        Dim login As CloudLoginInfo = Setting.CloudLoginInfo
        ' A 401 is retried only when it came from a cached login. If DoAuth has just run, a 401 is
        ' final. For example: cached login, call gets 401, state is cleared, DoAuth signs in again
        ' with the trust token, the call is repeated, and a second 401 goes to MapError.
        Dim again As Boolean = login IsNot Nothing
        Do
            Try
                If login Is Nothing Then
                    DoAuth()
                    login = Setting.CloudLoginInfo
                End If
                Return [call](login)
            Catch ex As SimpleWebException When ex.StatusCode = 401 AndAlso again
                again = False
                login = Nothing
                ' AppleAuthInfo is cleared too, so DoAuth makes a full sign-in instead of reusing
                ' the old session token.
                Setting.AppleAuthInfo = Nothing
            Catch ex As SimpleWebException
                Throw MapError(ex, target, dest)
            End Try
        Loop
    End Function
#End Region

#Region "GetInfo/GetEntries"
    ''' <summary>Walks from the root, one listing per path segment.</summary>
    Public Overrides Function GetInfo(targeturi As Uri) As ResourceInfo
        ' The walk starts at a collection whose URI is TargetUri with the path "/" and whose Tag
        ' is RootId. Its size is -1 and its date is MinValue.
        Dim info As New ResourceInfo(New ResourceId(New Uri(ConnectionSetting.TargetUri, "/"), RootId, Me), True, -1, Date.MinValue)
        ' For example, "/Docs/a%20b.txt" gives the segments "Docs" and "a%20b.txt", which are
        ' unescaped and matched one by one against each parent's listing.
        For Each s As String In targeturi.AbsolutePath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim name As String = Uri.UnescapeDataString(s)
            ' A file met partway through the path means the rest cannot exist.
            If Not info.IsCollection Then Throw New RemoteResourceNotFoundException(targeturi)
            info = GetEntries(info.Id).FirstOrDefault(Function(x) UriUtil.GetLastName(x.Id.Uri) = name)
            If info Is Nothing Then Throw New RemoteResourceNotFoundException(targeturi)
        Next
        Return info
    End Function

    Public Overrides Function GetEntries(id As ResourceId) As ResourceInfo()
        ' One folder is requested, so the answer is an array with that folder's details at index
        ' 0.
        Dim answer As JsonObject = Drive("retrieveItemDetailsInFolders", "[{""drivewsid"":" & Q(ItemId(id)) & ",""partialData"":false}]", id.Uri)
        Return answer(0)("items").Array.Select(Function(x) ToInfo(id.Uri, x)).ToArray
    End Function

    ''' <summary>One item (type FILE or FOLDER) in the folder parent; folders get a trailing slash and size -1.</summary>
    Private Function ToInfo(parent As Uri, item As JsonObject) As ResourceInfo
        Dim folder As Boolean = item("type").String = "FOLDER"
        Dim u As Uri = UriUtil.CombineName(parent, item("name").String)
        ' Folder URIs end with "/", which the walk and CombineName rely on to place children under
        ' them.
        If folder Then u = New Uri(u.AbsoluteUri & "/")
        Dim info As New ResourceInfo(New ResourceId(u, item("drivewsid").String, Me), folder, If(folder, -1, item("size").Integer), item("dateModified").GetAsDateTime)
        info.CanDelete = True
        info.CanMove = True
        info.CanRename = True
        Return info
    End Function

    Private Function ItemId(id As ResourceId) As String
        ' A ResourceId with no Tag is resolved by walking from the root, which costs one listing
        ' per path segment.
        If String.IsNullOrEmpty(id.Tag) Then Return GetInfo(id.Uri).Id.Tag
        Return id.Tag
    End Function

    ''' <summary>The docwsid of a file: its drivewsid is "FILE::zone::docwsid".</summary>
    Private Function DocumentId(id As ResourceId) As String
        ' For example, "FILE::z::d1" gives "d1". The limit of 3 keeps any later "::" inside the
        ' third part.
        Return ItemId(id).Split({"::"}, 3, StringSplitOptions.None)(2)
    End Function
#End Region

#Region "Operations"
    Public Overrides Function CreateCollection(parentid As ResourceId, name As String) As ReturnedInfo
        Dim body As String = "{""destinationDrivewsId"":" & Q(ItemId(parentid)) & ",""folders"":[{""name"":" & Q(name) & "}]}"
        ' The new folder is the first entry of the answer's "folders". The folder's URI is passed
        ' as dest so that a 409 maps to DestinationAlreadyExistsException for it.
        Return ToInfo(parentid.Uri, Drive("createFolders", body, UriUtil.CombineName(parentid.Uri, name))("folders")(0))
    End Function

    Public Overrides Sub Delete(id As ResourceId)
        Drive("deleteItems", "{""items"":[{""drivewsid"":" & Q(ItemId(id)) & "}]}", id.Uri)
    End Sub

    ''' <summary>
    ''' moveItems when the new parent is another folder, then renameItems when the name changes.
    ''' Without a new parent the entry stays in its folder; without a new name it keeps its own.
    ''' </summary>
    Public Overrides Function Move(id As ResourceId, newparentid As ResourceId, newname As String, overwrite As Boolean) As ReturnedInfo
        If overwrite Then Throw New NotSupportedException("cannot overwrite")
        Dim parent As Uri = UriUtil.GetParent(id.Uri)
        Dim name As String = UriUtil.GetLastName(id.Uri)
        Dim moving As String = ItemId(id)
        Dim result As JsonObject = Nothing
        ' The item is moved only when a new parent is given and it is not the current one.
        If newparentid IsNot Nothing AndAlso Not UriUtil.UriEquals(newparentid.Uri, parent, True) Then
            parent = newparentid.Uri
            result = Drive("moveItems", "{""destinationDrivewsId"":" & Q(ItemId(newparentid)) & ",""items"":[{""drivewsid"":" & Q(moving) & "}]}",
                           id.Uri, UriUtil.CombineName(parent, name))("items")(0)
            ' The rename below uses the drivewsid that moveItems returned.
            moving = result("drivewsid").String
        End If
        If newname IsNot Nothing AndAlso newname <> name Then
            ' parent is already the new parent if a move happened, so the result URI is built in
            ' the right folder.
            result = Drive("renameItems", "{""items"":[{""drivewsid"":" & Q(moving) & ",""name"":" & Q(newname) & "}]}",
                           id.Uri, UriUtil.CombineName(parent, newname))("items")(0)
        End If
        ' With no move and no rename, the current entry is returned as GetInfo finds it.
        If result Is Nothing Then Return GetInfo(id.Uri)
        Return ToInfo(parent, result)
    End Function

    Public Overrides Function Copy(id As ResourceId, newparentid As ResourceId, newname As String, overwrite As Boolean) As ReturnedInfo
        Throw New NotSupportedException
    End Function

    Public Overrides Function SetResourceInfo(info As ResourceInfo, original As ResourceInfo) As ReturnedInfo
        Throw New NotSupportedException
    End Function

    Public Overrides Function SetProperties(id As ResourceId, prop As ResourceProperties) As ReturnedInfo
        Throw New NotSupportedException
    End Function

    ''' <summary>Downloads the whole file; start and length come back as 0 and its size.</summary>
    Public Overrides Function OpenRead(id As ResourceId, ByRef start As Long, ByRef length As Long) As Stream
        Dim docid As String = DocumentId(id)
        ' The whole request is built inside WithLogin, so a 401 on a cached login is retried with
        ' a fresh sign-in and new docws URL.
        Dim response As HttpWebResponse = WithLogin(id.Uri, id.Uri,
            Function(login)
                Dim request As HttpWebRequest = CreateRequest(New Uri(New Uri(login.docwsuri), "download/by_id?document_id=" & Uri.EscapeDataString(docid)), "GET")
                ' Decompression is off so the stream and ContentLength match the bytes sent.
                request.AutomaticDecompression = DecompressionMethods.None
                LogRequest(request)
                Return GetResponse(request)
            End Function)
        start = 0
        length = response.ContentLength
        ' Without a Content-Length, ContentLength is -1 and the raw stream is returned. Otherwise
        ' the stream is wrapped with the known length.
        If length < 0 Then Return response.GetResponseStream
        Return New PartialStream(response.GetResponseStream, length)
    End Function

    Public Overrides Function OpenWrite(parentid As ResourceId, name As String, length As Long, prop As ResourceProperties) As Stream
        ' A new file is addressed by its parent's drivewsid and its name in the query string.
        Return InnerOpenWrite(UriUtil.CombineName(parentid.Uri, name), parentid.Uri, "parent=" & Uri.EscapeDataString(ItemId(parentid)) & "&filename=" & Uri.EscapeDataString(name), length)
    End Function

    Public Overrides Function OpenWriteOver(id As ResourceId, length As Long) As Stream
        ' An overwrite is addressed by the existing file's document id. The parent URI is what
        ' ToInfo later uses for the result.
        Return InnerOpenWrite(id.Uri, UriUtil.GetParent(id.Uri), "document_id=" & Uri.EscapeDataString(DocumentId(id)), length)
    End Function

    Public Overrides Function OpenWriteResume(id As ResourceId, ByRef start As Long, ByRef length As Long) As Stream
        Throw New NotSupportedException
    End Function

    Public Overrides Function CloseWrite(st As Stream) As ReturnedInfo
        st.Close()
        ' Closing raises CloseEvent, which makes WriteStream_Closed read the answer and fill
        ' Result. That is why Close must come before reading Tag. Only streams from InnerOpenWrite
        ' carry an UploadState.
        Return DirectCast(DirectCast(st, CloseNotifyStream).Tag, UploadState).Result
    End Function

    Private Class UploadState
        Public Request As HttpWebRequest
        Public Target As Uri
        Public Parent As Uri
        Public Result As ResourceInfo
    End Class

    ''' <summary>One POST to upload/web carrying the content; the answer (the item) is read on Close.</summary>
    Private Function InnerOpenWrite(target As Uri, parent As Uri, query As String, length As Long) As Stream
        ' A length is required because it becomes ContentLength while the body is streamed without
        ' buffering.
        If length < 0 Then Throw New ArgumentOutOfRangeException("length")
        Dim state As New UploadState With {.Target = target, .Parent = parent}
        Dim st As Stream = WithLogin(target, target,
            Function(login)
                state.Request = CreateRequest(New Uri(New Uri(login.docwsuri), "upload/web?" & query), "POST")
                state.Request.ContentType = "application/octet-stream"
                state.Request.ContentLength = length
                ' With buffering off, the content goes straight out and the number of bytes
                ' written must equal length.
                state.Request.AllowWriteStreamBuffering = False
                state.Request.KeepAlive = False
                Return GetRequestStream(state.Request)
            End Function)
        ' Only opening the request stream sits inside WithLogin. A 401 on the answer after Close
        ' is mapped, not retried.
        Dim cns As New CloseNotifyStream(st)
        cns.Tag = state
        AddHandler cns.CloseEvent, AddressOf WriteStream_Closed
        Return cns
    End Function

    Private Sub WriteStream_Closed(sender As Object, e As EventArgs)
        Dim state As UploadState = DirectCast(DirectCast(sender, CloseNotifyStream).Tag, UploadState)
        Try
            Using response As HttpWebResponse = GetResponse(state.Request)
                ' The answer is the uploaded item, turned into a ResourceInfo under the parent
                ' folder.
                state.Result = ToInfo(state.Parent, ParseJson(GetResponseBody(response)))
            End Using
        Catch ex As SimpleWebException
            Throw MapError(ex, state.Target, state.Target)
        End Try
    End Sub

    Public Overrides Function GetLock(id As ResourceId, owner As String, timeoutseconds As Integer, scope As LockScope) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub ReleaseLock(id As ResourceId, locktoken As String)
        Throw New NotImplementedException()
    End Sub
#End Region

#Region "HTTP"
    Private Shared Function Q(s As String) As String
        ' The result includes its quotes, so the bodies are built by plain concatenation with no
        ' extra quoting.
        Return JsonObject.EscapeStringAscii(s)
    End Function

    Private Function ParseJson(s As String) As JsonObject
        Try
            Return JsonObject.ReadJson(s)
        Catch ex As Exception
            ' The raw text goes into the exception so an unexpected answer can be inspected.
            Throw New InvalidServerResponseException("cannot parse json object", s)
        End Try
    End Function

    ''' <summary>POSTs a JSON body to a drive web service endpoint and parses the answer.</summary>
    Private Function Drive(endpoint As String, body As String, target As Uri, Optional dest As Uri = Nothing) As JsonObject
        ' When no dest is given, the target also serves as the destination for a 409.
        Return WithLogin(target, If(dest, target), Function(login) ParseJson(Api("POST", New Uri(New Uri(login.drivewsuri), endpoint), body, False)))
    End Function

    Private Function MapError(ex As SimpleWebException, target As Uri, dest As Uri) As Exception
        ' A TLS trust failure becomes a certificate error only when the setting recorded a
        ' certificate policy error.
        If ex.Status = WebExceptionStatus.TrustFailure AndAlso ConnectionSetting.LastCertError <> SslPolicyErrors.None Then
            Return New RemoteCertificateErrorException(ex, ConnectionSetting.LastCertError)
        ElseIf ex.StatusCode = 401 Then
            ' Clearing CloudLoginInfo makes the next WithLogin run DoAuth again.
            Setting.CloudLoginInfo = Nothing
            Return New UnauthorizedException(ex, True)
        ElseIf ex.StatusCode = 404 Then
            Return New RemoteResourceNotFoundException(target, ex)
        ElseIf ex.StatusCode = 409 Then
            Return New DestinationAlreadyExistsException(dest, ex.ResponseBody, ex)
        End If
        ' Any other status is returned unchanged.
        Return ex
    End Function

    ''' <summary>
    ''' Sends body (JSON, or none) and returns the answer's body; headers gets the answer's headers,
    ''' also those of an error answer. withsession adds the sign-in's session headers.
    ''' </summary>
    Private Function Api(method As String, target As Uri, body As String, withsession As Boolean, Optional ByRef headers As WebHeaderCollection = Nothing) As String
        ' The loop repeats the whole request, building a new HttpWebRequest, only on
        ' KeepAliveFailure. Any other exception leaves the function.
        Do
            Dim request As HttpWebRequest = CreateRequest(target, method)
            Dim auth As AppleAuthInfo = Setting.AppleAuthInfo
            If withsession AndAlso auth IsNot Nothing Then
                request.Headers("X-Apple-ID-Session-Id") = auth.sessionid
                request.Headers("scnt") = auth.scnt
            End If
            Try
                If body Is Nothing Then
                    ' A non-GET without a body still gets ContentLength 0. When there is a body,
                    ' logging happens inside GetRequestStream.
                    If method <> "GET" Then request.ContentLength = 0
                    LogRequest(request)
                Else
                    Dim data As Byte() = Encoding.UTF8.GetBytes(body)
                    request.ContentType = "application/json"
                    request.ContentLength = data.Length
                    Using st As Stream = GetRequestStream(request)
                        st.Write(data, 0, data.Length)
                    End Using
                End If
                Dim response As HttpWebResponse
                Try
                    response = DirectCast(request.GetResponse, HttpWebResponse)
                Catch ex As WebException
                    ' The error answer's headers are handed back before rethrowing, which is how
                    ' signin still gets its session headers on a 409.
                    If ex.Response IsNot Nothing Then headers = ex.Response.Headers
                    Throw ToSimple(ex)
                End Try
                Using response
                    OnLogMessage("<HTTP/" & response.ProtocolVersion.ToString & " " & CInt(response.StatusCode).ToString & " " & response.StatusDescription)
                    headers = response.Headers
                    Return GetResponseBody(response)
                End Using
            Catch ex As SimpleWebException When ex.Status = WebExceptionStatus.KeepAliveFailure
            End Try
        Loop
    End Function

    Private Function CreateRequest(target As Uri, method As String) As HttpWebRequest
        Dim sp As ServicePoint = ServicePointManager.FindServicePoint(target, Proxy)
        ' Each service point is recorded once for ResetConnection.
        If Not pServicePointList.Contains(sp) Then pServicePointList.Add(sp)
        Dim request As HttpWebRequest = DirectCast(WebRequest.Create(target), HttpWebRequest)
        request.Method = method
        request.UserAgent = ClientName
        request.Proxy = Proxy
        request.KeepAlive = True
        request.Timeout = ConnectTimeout
        request.ReadWriteTimeout = ReadWriteTimeout
        request.ConnectionGroupName = GroupName
        ' All clients share the setting's CookieContainer, so the iCloud session cookies carry
        ' across requests and clients.
        request.CookieContainer = ConnectionSetting.CookieContainer
        request.Accept = "application/json, */*"
        ' For example, with both flags False this gives GZip Or Deflate. With both True it gives
        ' None.
        request.AutomaticDecompression = If(DontRequestGzip, DecompressionMethods.None, DecompressionMethods.GZip) Or If(DontRequestDeflate, DecompressionMethods.None, DecompressionMethods.Deflate)
        Return request
    End Function

    Private Function GetResponseBody(response As HttpWebResponse) As String
        Dim body As String
        Using sr As New StreamReader(response.GetResponseStream, Encoding.UTF8)
            body = sr.ReadToEnd
        End Using
        ' Only the length of the body is logged, not its content.
        OnLogMessage("<  [MESSAGEBODY LENGTH:" & body.Length.ToString & "]")
        Return body
    End Function

    Private Sub LogRequest(request As HttpWebRequest)
        Dim lmsg As String = "Request To " & request.RequestUri.Authority & vbCrLf & "> " & request.Method & " " & request.RequestUri.PathAndQuery
        For Each key As String In request.Headers.Keys
            lmsg &= vbCrLf & "> " & key & ": " & request.Headers(key)
        Next
        OnLogMessage(lmsg)
    End Sub

    Private Function GetRequestStream(request As HttpWebRequest) As Stream
        LogRequest(request)
        Try
            Return request.GetRequestStream
        Catch ex As WebException
            Throw ToSimple(ex)
        End Try
    End Function

    Private Function GetResponse(request As HttpWebRequest) As HttpWebResponse
        Try
            Dim response As HttpWebResponse = DirectCast(request.GetResponse, HttpWebResponse)
            OnLogMessage("<HTTP/" & response.ProtocolVersion.ToString & " " & CInt(response.StatusCode).ToString & " " & response.StatusDescription)
            Return response
        Catch ex As WebException
            Throw ToSimple(ex)
        End Try
    End Function

    Private Function ToSimple(ex As WebException) As SimpleWebException
        Dim body As String = Nothing
        If ex.Response IsNot Nothing Then
            Try
                ' The error body is read on a best-effort basis. A failure leaves it as Nothing.
                Using sr As New StreamReader(ex.Response.GetResponseStream)
                    body = sr.ReadToEnd
                End Using
            Catch ex2 As Exception
            End Try
        End If
        OnLogMessage(ex.ToString & vbCrLf & "< " & body)
        Dim result As New SimpleWebException(ex, body)
        ' The error response is closed after its body is read, which releases its connection.
        If ex.Response IsNot Nothing Then ex.Response.Close()
        Return result
    End Function
#End Region

End Class
