Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' FsBase over the Cloud Drive v1 HTTP API, addressed by "amazon:/path" URIs. UserName holds the
''' OAuth2 access token and Password the refresh token. Metadata and content requests go to the
''' customer endpoints of the setting (RefleshEndPoint); ResourceId.Tag holds the node id.
''' </summary>
Public Class AmazonCloudDriveFs
    Inherits FsBase

    ''' <summary>
    ''' Checked by CheckUri and TryCreate, and registered with the URI parser by the setting's
    ''' constructor.
    ''' </summary>
    Public Shared ReadOnly Scheme As String = "amazon"

#Region "Uid"

    Public Const ClientId As String = "YOUR_CLIENT_ID"
    Public Const ClientSecret As String = "YOUR_CLIENT_SECRET"

    ''' <summary>
    ''' Built once by the shared constructor and used as the User-Agent of every request.
    ''' </summary>
    Private Shared pDefClientName As String

    Public DontCheckHash As Boolean
    Public DontRequestGzip As Boolean
    Public DontRequestDeflate As Boolean
    Public Proxy As IWebProxy
    Public ReadWriteTimeout As Integer
    Public ConnectTimeout As Integer
    ''' <summary>
    ''' Every ServicePoint that CreateRequest has used, so that ResetConnection can close this
    ''' client's connection group on each of them.
    ''' </summary>
    Private pServicePointList As New List(Of ServicePoint)
    ''' <summary>Time of the last request per URI, for SameUriRequestWait</summary>
    Private pLastRequest As New Dictionary(Of String, Date)

    Shared Sub New()
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim product As String = DirectCast(asm.GetCustomAttributes(GetType(System.Reflection.AssemblyProductAttribute), False)(0), System.Reflection.AssemblyProductAttribute).Product
        pDefClientName = product + "/" + asm.GetName().Version.ToString(3)
    End Sub

    Public Sub New(setting As AmazonCloudDriveConnectionSetting)
        MyBase.New(setting)
        MyBase.ClientName = pDefClientName
        ' Short defaults that InnerGetClient replaces with the setting's timeouts.
        ReadWriteTimeout = 1000
        ConnectTimeout = 1000
    End Sub

    Public Overrides ReadOnly Property Ability As FsAbility
        Get
            ' HashCheck is offered only when uploads are wrapped in an MD5 stream, which is when
            ' DontCheckHash is False. Copy and locks are not offered and throw below.
            Return FsAbility.Listing Or FsAbility.Read Or FsAbility.PartialRead _
                 Or FsAbility.Write Or FsAbility.OverWriteFile _
                 Or FsAbility.CreateCollection Or FsAbility.Delete _
                 Or FsAbility.Move Or FsAbility.Rename _
                 Or If(DontCheckHash, FsAbility.None, FsAbility.HashCheck)
        End Get
    End Property

    Public Shadows ReadOnly Property ConnectionSetting As AmazonCloudDriveConnectionSetting
        Get
            Return DirectCast(MyBase.ConnectionSetting, AmazonCloudDriveConnectionSetting)
        End Get
    End Property

    Public Overrides Sub ResetConnection()
        SyncLock pServicePointList
            For Each sp As ServicePoint In pServicePointList
                ' Errors are swallowed per service point so one failure does not stop the rest
                ' from closing. The list is then cleared and refilled by later requests.
                Try
                    sp.CloseConnectionGroup(Me.GroupName)
                Catch ex As Exception
                End Try
            Next
            pServicePointList.Clear()
        End SyncLock
        MyBase.ResetConnection()
    End Sub

#End Region

#Region "Authorization"

    Public Shared Function CreateAuthUri() As String
        ' The dialog opens this URL and returns the authorization code sent to RedirectUri;
        ' GetAccessToken then exchanges that code.
        Return My.Settings.AuthorizeUri & "?client_id=" & UriUtil.OAuthEncode(ClientId) &
            "&scope=" & UriUtil.OAuthEncode("clouddrive:read_all clouddrive:write") &
            "&response_type=code&redirect_uri=" & UriUtil.OAuthEncode(My.Settings.RedirectUri)
    End Function

    ''' <summary>Returns {access token, refresh token} for an authorization code.</summary>
    Public Function GetAccessToken(code As String) As String()
        ' The redirect_uri sent here is the same value used in CreateAuthUri, as the OAuth2 code
        ' exchange requires.
        Return InnerGetToken("grant_type=authorization_code&code=" & UriUtil.FormUrlEncode(code) &
                             "&redirect_uri=" & UriUtil.FormUrlEncode(My.Settings.RedirectUri))
    End Function

    ''' <summary>Returns {access token, refresh token} for the refresh token in Password.</summary>
    Public Function RefreshAccessToken() As String()
        ' Password holds the current refresh token.
        Return InnerGetToken("grant_type=refresh_token&refresh_token=" & UriUtil.FormUrlEncode(Password))
    End Function

    Private Function InnerGetToken(form As String) As String()
        form &= "&client_id=" & UriUtil.FormUrlEncode(ClientId) & "&client_secret=" & UriUtil.FormUrlEncode(ClientSecret)
        ' auth False sends no Bearer header and makes Send treat the call as already refreshed, so
        ' a 401 from the token endpoint is never answered by another refresh.
        Dim json As JsonObject = SendJson("POST", My.Settings.TokenUri, New Uri(My.Settings.TokenUri), form, "application/x-www-form-urlencoded", False)
        ' If the response carries no refresh_token, the current one (Password) is returned and so
        ' kept.
        Return {json("access_token").String, json("refresh_token").StringWithDefault(Password)}
    End Function

    ''' <summary>Returns {contentUrl, metadataUrl} of the account.</summary>
    Public Function GetEndPoint() As String()
        ' Unlike node requests, this goes to the fixed ApiUri, since the customer endpoints are
        ' not known yet.
        Dim target As String = My.Settings.ApiUri & "drive/v1/account/endpoint"
        Dim json As JsonObject = SendJson("GET", target, New Uri(target))
        Return {json("contentUrl").String, json("metadataUrl").String}
    End Function

    Private Function Meta(path As String) As String
        ' Endpoints are fetched lazily on first use. The path is appended with no separator, so
        ' "nodes/abc" follows the metadata URL directly.
        If String.IsNullOrEmpty(ConnectionSetting.fMetadataUrl) Then ConnectionSetting.RefleshEndPoint()
        Return ConnectionSetting.fMetadataUrl & path
    End Function

    Private Function Content(path As String) As String
        If String.IsNullOrEmpty(ConnectionSetting.fContentUrl) Then ConnectionSetting.RefleshEndPoint()
        Return ConnectionSetting.fContentUrl & path
    End Function

#End Region

#Region "Basic"

    Public Overrides Function GetInfo(targeturi As Uri) As ResourceInfo
        Return ToInfo(Resolve(targeturi), targeturi)
    End Function

    Public Overrides Function GetInfo(id As ResourceId) As ResourceInfo
        ' With a cached node id, one GET by id is enough; without one, the path is resolved
        ' segment by segment.
        If String.IsNullOrEmpty(id.Tag) Then Return GetInfo(id.Uri)
        Return ToInfo(SendJson("GET", Meta("nodes/" & id.Tag), id.Uri), id.Uri)
    End Function

    ''' <summary>Lists the children page by page, following nextToken.</summary>
    Public Overrides Function GetEntries(id As ResourceId) As ResourceInfo()
        ' NodeId may cost a full Resolve walk when the id carries no Tag.
        Dim parent As String = NodeId(id)
        Dim l As New List(Of ResourceInfo)
        Dim token As String = ""
        Do
            ' The first page has no query; each later one passes the previous nextToken as
            ' startToken.
            Dim res As JsonObject = SendJson("GET", Meta("nodes/" & parent & "/children" & If(token = "", "", "?startToken=" & Uri.EscapeDataString(token))), id.Uri)
            For Each n As JsonObject In res("data").Array
                l.Add(ToInfo(n, UriUtil.CombineName(id.Uri, n("name").String)))
            Next
            ' A response without nextToken ends the loop.
            token = res("nextToken").StringWithDefault("")
        Loop While token <> ""
        Return l.ToArray
    End Function

    Private Function NodeId(id As ResourceId) As String
        If Not String.IsNullOrEmpty(id.Tag) Then Return id.Tag
        Return Resolve(id.Uri)("id").String
    End Function

    ''' <summary>Finds the node of a path: the root, then one name-filtered children query per segment.</summary>
    Private Function Resolve(target As Uri) As JsonObject
        CheckUri(target)
        ' Takes the first node of the isRoot query as the starting point of the walk.
        Dim node As JsonObject = SendJson("GET", Meta("nodes?filters=" & Uri.EscapeDataString("isRoot:true")), target)("data")(0)
        ' Segments are split on '/', and empty ones are skipped, so "amazon:/a//b/" walks "a" then
        ' "b".
        For Each s As String In target.GetComponents(UriComponents.Path, UriFormat.UriEscaped).Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
            ' Every character that is not a letter or digit is escaped with a backslash for the
            ' filter syntax: "my file.txt" becomes "name:my\ file\.txt".
            Dim filter As String = "name:" & RegularExpressions.Regex.Replace(Uri.UnescapeDataString(s), "[^\p{L}\p{N}]", "\$0")
            node = SendJson("GET", Meta("nodes/" & node("id").String & "/children?filters=" & Uri.EscapeDataString(filter)), target)("data")(0)
            ' No child with that name means the path does not exist.
            If node.IsNothing Then Throw New RemoteResourceNotFoundException(target)
        Next
        ' Only reachable for a path with no segments, when the root query itself returned nothing.
        If node.IsNothing Then Throw New InvalidServerResponseException("no root node")
        Return node
    End Function

    Private Function ToInfo(n As JsonObject, target As Uri) As ResourceInfo
        ' Folders get a trailing slash on their URI: "amazon:/a/b" becomes "amazon:/a/b/".
        Dim folder As Boolean = n("kind").String = "FOLDER"
        If folder AndAlso Not UriUtil.EndWithSlash(target) Then target = New Uri(target.AbsoluteUri & "/")
        Dim cp As JsonObject = n("contentProperties")
        ' The ResourceId keeps the node id as Tag and the server's md5 as Hash. Size defaults to 0
        ' when contentProperties has none.
        Dim ri As New ResourceInfo(New ResourceId(target, n("id").String, cp("md5").String, Me), folder, cp("size").IntegerWithDefault(0),
                                   n("modifiedDate").GetAsDateTime, n("createdDate").GetAsDateTime, Date.MinValue)
        ' The root node cannot be renamed, moved or deleted; every other node can.
        ri.CanRename = Not n("isRoot").Boolean
        ri.CanMove = ri.CanRename
        ri.CanDelete = ri.CanRename
        Return ri
    End Function

    Public Overrides Function CreateCollection(parentid As ResourceId, name As String) As ReturnedInfo
        Dim target As Uri = UriUtil.CombineName(parentid.Uri, name)
        ' Name and parent id are JSON-escaped before being placed in the body.
        Dim body As String = "{""name"":" & JsonObject.EscapeString(name) & ",""kind"":""FOLDER"",""parents"":[" & JsonObject.EscapeString(NodeId(parentid)) & "]}"
        Return ToInfo(SendJson("POST", Meta("nodes"), target, body), target)
    End Function

    ''' <summary>Moves the node to the trash.</summary>
    Public Overrides Sub Delete(id As ResourceId)
        ' An empty string rather than Nothing gives a zero-length body, so Send writes
        ' Content-Length 0.
        SendJson("PUT", Meta("trash/" & NodeId(id)), id.Uri, "")
    End Sub

    ''' <summary>Renames the node (PATCH name), then moves it from its parent to the new one.</summary>
    Public Overrides Function Move(id As ResourceId, newparentid As ResourceId, newname As String, overwrite As Boolean) As ReturnedInfo
        ' A Nothing new parent keeps the current parent, and a Nothing new name keeps the last
        ' name of the URI.
        Dim target As Uri = UriUtil.CombineName(If(newparentid Is Nothing, UriUtil.GetParent(id.Uri), newparentid.Uri), If(newname, UriUtil.GetLastName(id.Uri)))
        Dim nid As String = NodeId(id)
        Dim node As JsonObject = SendJson("GET", Meta("nodes/" & nid), id.Uri)
        ' The PATCH is sent only when the name really changes, so a pure move makes no rename
        ' request.
        If newname IsNot Nothing AndAlso node("name").String <> newname Then
            node = SendJson("PATCH", Meta("nodes/" & nid), target, "{""name"":" & JsonObject.EscapeString(newname) & "}")
        End If
        ' The first listed parent is the one the node is moved away from.
        Dim oldparent As String = node("parents")(0).String
        Dim newparent As String = If(newparentid Is Nothing, oldparent, NodeId(newparentid))
        If oldparent <> newparent Then
            ' The move is a POST to the new parent's children naming the old parent and the child.
            ' It is skipped when the parent is unchanged, leaving a rename only.
            node = SendJson("POST", Meta("nodes/" & newparent & "/children"), target,
                            "{""fromParent"":" & JsonObject.EscapeString(oldparent) & ",""childId"":" & JsonObject.EscapeString(nid) & "}")
        End If
        Return ToInfo(node, target)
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

#End Region

#Region "Read"

    Public Overrides Function OpenRead(id As ResourceId, ByRef start As Long, ByRef length As Long) As Stream
        ' start must be 0 or more. length 0 is rejected, and a negative length means to the end.
        If start < 0 Then Throw New ArgumentOutOfRangeException("start")
        If length = 0 Then Throw New ArgumentOutOfRangeException("length")
        Dim s As Long = start, l As Long = length
        ' With s=100 and l=50 the range is bytes 100-149; with s=100 and no length it is bytes
        ' 100-.
        Dim ranged As Boolean = start > 0 OrElse length > 0
        Dim res As HttpWebResponse = Send("GET", New Uri(Content("nodes/" & NodeId(id) & "/content")), id.Uri, Nothing, Nothing, True,
            Sub(req As HttpWebRequest)
                If l > 0 Then
                    req.AddRange(s, s + l - 1)
                ElseIf s > 0 Then
                    req.AddRange(s)
                End If
                ' Ranged reads drop Accept-Encoding so the byte offsets refer to the stored
                ' content rather than a compressed stream.
                If ranged Then req.Headers.Remove(HttpRequestHeader.AcceptEncoding)
            End Sub)
        Try
            ' Without Content-Range the server sent the whole body. A 206 status is then invalid,
            ' and a start past the end is a bad range. Otherwise start becomes 0 and length the
            ' full size, and the caller sees both through ByRef.
            If res.Headers(HttpResponseHeader.ContentRange) Is Nothing Then
                If res.StatusCode = HttpStatusCode.PartialContent Then
                    Throw New InvalidServerResponseException("""206 Partial Content"" MUST contain Content-Range Header.")
                ElseIf start > 0 AndAlso start >= res.ContentLength Then
                    Throw New InvalidRangeException
                End If
                start = 0
                length = res.ContentLength
            Else
                ' A Content-Range on a full request is unexpected; on a ranged one,
                ' ParseContentRange sets start and length from it.
                If Not ranged Then Throw New InvalidServerResponseException("Unexpected Content-Range Header")
                FsBase.ParseContentRange(res.Headers(HttpResponseHeader.ContentRange), start, length, True)
            End If
            ' A compressed body's Content-Length is its compressed size, so the decoded length is
            ' reported as unknown (-1).
            If res.Headers(HttpResponseHeader.ContentEncoding) IsNot Nothing Then length = -1
            Return New PartialStream(Decode(res), length)
        Catch ex As InvalidServerResponseException
            res.Close()
            Throw New InvalidRangeException(ex)
        Catch
            res.Close()
            Throw
        End Try
    End Function

#End Region

#Region "Write"

    Public Overrides Function OpenWrite(parentid As ResourceId, name As String, length As Long, prop As ResourceProperties) As Stream
        ' Only new files send a metadata part; suppress=deduplication goes in the query.
        Dim metadata As String = "{""name"":" & JsonObject.EscapeString(name) & ",""kind"":""FILE"",""parents"":[" & JsonObject.EscapeString(NodeId(parentid)) & "]}"
        Return InnerOpenWrite("POST", Content("nodes?suppress=deduplication"), UriUtil.CombineName(parentid.Uri, name), metadata, name, length)
    End Function

    Public Overrides Function OpenWriteOver(id As ResourceId, length As Long) As Stream
        Return InnerOpenWrite("PUT", Content("nodes/" & NodeId(id) & "/content"), id.Uri, Nothing, UriUtil.GetLastName(id.Uri), length)
    End Function

    ''' <summary>The service has no resumable upload: the whole file is sent again.</summary>
    Public Overrides Function OpenWriteResume(id As ResourceId, ByRef start As Long, ByRef length As Long) As Stream
        ' The whole file is sent again, so the length becomes the total: start 1000 with length
        ' 500 gives length 1500 and start 0. An unknown length stays negative.
        If length >= 0 Then length += start
        start = 0
        Return OpenWriteOver(id, length)
    End Function

    ''' <summary>
    ''' Opens a multipart upload (metadata part when given, then the content part). The stream
    ''' hashes what is written; closing it reads the node the server answers (WriteStream_Closed).
    ''' </summary>
    Private Function InnerOpenWrite(method As String, url As String, target As Uri, metadata As String, name As String, length As Long) As Stream
        ' An unknown length (-1) never exceeds the maximum, so chunked uploads are not checked.
        If ConnectionSetting.ContentLengthMaximum > 0 AndAlso length > ConnectionSetting.ContentLengthMaximum Then
            Throw New NotSupportedException("The file is larger than the maximum content length.")
        End If
        ' Large uploads refresh the token first; an unknown length never triggers this.
        If ConnectionSetting.TokenUpdateUploadSize > 0 AndAlso length >= ConnectionSetting.TokenUpdateUploadSize Then
            ConnectionSetting.RefreshAccessToken()
        End If
        Dim boundary As String = CreateBoundary()
        Dim head As String = ""
        If metadata IsNot Nothing Then
            head = "--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""metadata""" & vbCrLf & vbCrLf & metadata & vbCrLf
        End If
        ' Quotes are removed from the file name so the Content-Disposition header stays well
        ' formed.
        head &= "--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""content""; filename=""" & name.Replace("""", "") & """" & vbCrLf &
                "Content-Type: application/octet-stream" & vbCrLf & vbCrLf
        Dim headbytes As Byte() = Encoding.UTF8.GetBytes(head)
        Dim footbytes As Byte() = Encoding.UTF8.GetBytes(vbCrLf & "--" & boundary & "--" & vbCrLf)
        Dim req As HttpWebRequest
        Dim reqstr As Stream
        Do
            req = CreateRequest(method, New Uri(url), True)
            req.ContentType = "multipart/form-data; boundary=" & boundary
            If length >= 0 Then
                ' The length covers head, content and footer: a 120-byte head, 1000 bytes and a
                ' 40-byte footer give 1160. With write buffering off, an unknown length must use
                ' chunked transfer.
                req.ContentLength = headbytes.Length + length + footbytes.Length
            Else
                req.SendChunked = True
            End If
            Try
                reqstr = GetRequestStream(req)
                Exit Do
            Catch ex As SimpleWebException
                ' A keep-alive failure means a stale pooled connection, so a new request is built
                ' and tried again.
                If ex.Status = WebExceptionStatus.KeepAliveFailure Then Continue Do
                Throw MapError(ex, target)
            End Try
        Loop
        Dim nstr As CloseNotifyStream
        Try
            ' The head is written before the wrappers are added, so the hash covers only the bytes
            ' the caller writes.
            reqstr.Write(headbytes, 0, headbytes.Length)
            Dim body As Stream = New PartialStream(New FooteredWriteStream(reqstr, footbytes), length)
            If Not DontCheckHash Then body = New HashWriteStream(New MD5CryptoServiceProvider, body)
            nstr = New CloseNotifyStream(body)
        Catch
            reqstr.Close()
            Throw
        End Try
        ' Tag slots: the request, the target URI, and slot 2, which WriteStream_Closed fills with
        ' the node info that CloseWrite returns.
        nstr.Tag = New Object() {req, target, Nothing}
        AddHandler nstr.CloseEvent, AddressOf WriteStream_Closed
        Return nstr
    End Function

    Public Overrides Function CloseWrite(st As Stream) As ReturnedInfo
        st.Close()
        ' Close must run first: its handler reads the server's answer and fills slot 2 of the Tag.
        Return DirectCast(DirectCast(DirectCast(st, CloseNotifyStream).Tag, Object())(2), ReturnedInfo)
    End Function

    ''' <summary>Reads the uploaded node and checks its contentProperties.md5 against what was sent.</summary>
    Private Sub WriteStream_Closed(sender As Object, e As EventArgs)
        Dim cn As CloseNotifyStream = DirectCast(sender, CloseNotifyStream)
        Dim tag As Object() = DirectCast(cn.Tag, Object())
        Dim target As Uri = DirectCast(tag(1), Uri)
        Dim body As String
        Try
            ' The response is read only after the whole body has been written. False skips logging
            ' the request, which GetRequestStream already logged.
            body = GetResponseBody(GetResponse(DirectCast(tag(0), HttpWebRequest), False))
        Catch ex As SimpleWebException
            Throw MapError(ex, target)
        End Try
        Dim info As ResourceInfo = ToInfo(ParseJson(body), target)
        tag(2) = info
        Dim hw As HashWriteStream = TryCast(cn.BaseStream, HashWriteStream)
        ' BitConverter gives "AB-CD-..."; with the dashes removed it is compared, ignoring case,
        ' with the server's hex md5. The check is skipped when hashing is off or the server gave
        ' no md5.
        If hw IsNot Nothing AndAlso info.Id.Hash IsNot Nothing AndAlso
           Not String.Equals(BitConverter.ToString(hw.Hash).Replace("-", ""), info.Id.Hash, StringComparison.OrdinalIgnoreCase) Then
            Throw New HashMismatchException
        End If
    End Sub

#End Region

#Region "Lock"

    Public Overrides Function GetLock(id As ResourceId, owner As String, timeoutseconds As Integer, scope As LockScope) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub ReleaseLock(id As ResourceId, locktoken As String)
        Throw New NotImplementedException()
    End Sub

#End Region

#Region "Logging"

    Private Function CreateRequest(method As String, target As Uri, auth As Boolean) As HttpWebRequest
        Dim wait As Integer = ConnectionSetting.SameUriRequestWait
        If wait > 0 Then
            Dim last As Date
            Dim sleep As Integer = 0
            SyncLock pLastRequest
                ' The slot is reserved under the lock: with a 500 ms wait and a last request 200
                ' ms ago, sleep is 300, and the stored time is now+300 ms, so the next caller
                ' waits relative to that slot.
                If pLastRequest.TryGetValue(target.AbsoluteUri, last) Then sleep = CInt(Math.Max(0, wait - (Date.Now - last).TotalMilliseconds))
                pLastRequest(target.AbsoluteUri) = Date.Now.AddMilliseconds(sleep)
            End SyncLock
            If sleep > 0 Then System.Threading.Thread.Sleep(sleep)
        End If
        ' Recorded so ResetConnection can later close this group on it.
        Dim sp As ServicePoint = ServicePointManager.FindServicePoint(target, Me.Proxy)
        SyncLock pServicePointList
            If Not pServicePointList.Contains(sp) Then pServicePointList.Add(sp)
        End SyncLock
        Dim req As HttpWebRequest = DirectCast(WebRequest.Create(target), HttpWebRequest)
        req.Method = method
        ' The group name ties the connection to this client, and "Auth" keeps token calls apart,
        ' so ResetConnection closes only its own group.
        req.ConnectionGroupName = Me.GroupName
        req.UserAgent = Me.ClientName
        req.KeepAlive = True
        req.Proxy = Me.Proxy
        req.ReadWriteTimeout = Me.ReadWriteTimeout
        req.Timeout = Me.ConnectTimeout
        ' Uploads go out as they are written, so ContentLength or SendChunked must be set before
        ' the request stream is opened.
        req.AllowWriteStreamBuffering = False
        req.Accept = "application/json, */*"
        ' The token is read each time a request is built, so a retry after a refresh carries the
        ' new token.
        If auth Then req.Headers.Add(HttpRequestHeader.Authorization, "Bearer " & Me.UserName)
        Dim lst As New List(Of String)
        If Not DontRequestDeflate Then lst.Add("deflate")
        If Not DontRequestGzip Then lst.Add("gzip")
        ' Gives "deflate, gzip" by default; no header is sent when both are turned off.
        If lst.Count > 0 Then req.Headers.Add(HttpRequestHeader.AcceptEncoding, String.Join(", ", lst.ToArray))
        Return req
    End Function

    ''' <summary>
    ''' Sends a request and returns its response. Retries on a keep-alive failure, and once after
    ''' refreshing the token on 401; a failed refresh gives UnauthorizedException.
    ''' </summary>
    Private Function Send(method As String, target As Uri, resource As Uri, body As Byte(), contenttype As String, auth As Boolean,
                          Optional setup As Action(Of HttpWebRequest) = Nothing) As HttpWebResponse
        ' Unauthenticated calls start as already refreshed, and an authenticated one refreshes at
        ' most once per Send.
        Dim refreshed As Boolean = Not auth
        Do
            Dim req As HttpWebRequest = CreateRequest(method, target, auth)
            ' setup runs again on each retry, so range headers are set on the new request too.
            If setup IsNot Nothing Then setup(req)
            Try
                If body IsNot Nothing Then
                    req.ContentType = contenttype
                    req.ContentLength = body.Length
                    Using st As Stream = GetRequestStream(req)
                        st.Write(body, 0, body.Length)
                    End Using
                End If
                ' With a body the request was already logged by GetRequestStream; without one
                ' GetResponse logs it.
                Return GetResponse(req, body Is Nothing)
            Catch ex As SimpleWebException
                If ex.Status = WebExceptionStatus.KeepAliveFailure Then Continue Do
                If ex.StatusCode = 401 AndAlso Not refreshed Then
                    refreshed = True
                    Try
                        ConnectionSetting.RefreshAccessToken()
                    Catch ex2 As Exception
                        ' A failed refresh becomes UnauthorizedException instead of a retry.
                        Throw New UnauthorizedException(ex2, True)
                    End Try
                    Continue Do
                End If
                Throw MapError(ex, resource)
            End Try
        Loop
    End Function

    Private Function SendJson(method As String, target As String, resource As Uri, Optional body As String = Nothing,
                              Optional contenttype As String = "application/json", Optional auth As Boolean = True) As JsonObject
        Dim b As Byte() = If(body Is Nothing, Nothing, Encoding.UTF8.GetBytes(body))
        Return ParseJson(GetResponseBody(Send(method, New Uri(target), resource, b, contenttype, auth)))
    End Function

    Private Shared Function ParseJson(s As String) As JsonObject
        Try
            Return JsonObject.ReadJson(s)
        Catch ex As Exception
            ' The raw text is kept in the exception.
            Throw New InvalidServerResponseException("cannot parse json object", s)
        End Try
    End Function

    Private Function MapError(ex As SimpleWebException, target As Uri) As Exception
        ' A trust failure with a recorded certificate error is reported as a certificate
        ' exception; everything else goes through HttpHelper.MapException.
        If ex.Status = WebExceptionStatus.TrustFailure AndAlso Me.ConnectionSetting.LastCertError <> SslPolicyErrors.None Then
            Return New RemoteCertificateErrorException(ex, Me.ConnectionSetting.LastCertError)
        End If
        Return HttpHelper.MapException(ex, target)
    End Function

    Private Function GetResponse(request As HttpWebRequest, notreqstream As Boolean) As HttpWebResponse
        If notreqstream Then LogRequest(request)
        Dim result As HttpWebResponse
        Try
            Dim ar As IAsyncResult = HttpHelper.BeginWithoutContext(Function() request.BeginGetResponse(Nothing, Nothing))
            ' On timeout the request is aborted and a Timeout WebException is thrown. The Catch
            ' below turns it into a SimpleWebException with no response.
            If ar.AsyncWaitHandle.WaitOne(Me.ConnectTimeout, False) = False Then
                request.Abort()
                Throw New WebException("Timeout", Nothing, WebExceptionStatus.Timeout, Nothing)
            End If
            result = DirectCast(request.EndGetResponse(ar), HttpWebResponse)
        Catch ex As WebException
            Throw ToSimpleWebException(ex)
        End Try
        LogResponse(result)
        Return result
    End Function

    Private Function GetRequestStream(request As HttpWebRequest) As Stream
        LogRequest(request)
        Try
            Dim ar As IAsyncResult = HttpHelper.BeginWithoutContext(Function() request.BeginGetRequestStream(Nothing, Nothing))
            If ar.AsyncWaitHandle.WaitOne(Me.ConnectTimeout, False) = False Then
                request.Abort()
                Throw New WebException("Timeout", Nothing, WebExceptionStatus.Timeout, Nothing)
            End If
            Return request.EndGetRequestStream(ar)
        Catch ex As WebException
            Throw ToSimpleWebException(ex)
        End Try
    End Function

    ''' <summary>Logs the error response and keeps its body in the SimpleWebException.</summary>
    Private Function ToSimpleWebException(ex As WebException) As SimpleWebException
        ' The error body is read and decoded for the exception. Failures while reading are ignored
        ' so the original error still reaches the caller.
        OnLogMessage(ex.Message)
        Dim res As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)
        If res Is Nothing Then Return New SimpleWebException(ex, Nothing)
        Dim body As String = Nothing
        Try
            LogResponse(res)
            Using sr As New StreamReader(Decode(res), Encoding.UTF8)
                body = sr.ReadToEnd
            End Using
        Catch
        End Try
        Dim result As New SimpleWebException(ex, body)
        res.Close()
        Return result
    End Function

    Private Function GetResponseBody(res As HttpWebResponse) As String
        Try
            Using sr As New StreamReader(Decode(res), Encoding.UTF8)
                Dim s As String = sr.ReadToEnd
                ' Only the body length is logged, not the body itself.
                OnLogMessage("<  [MESSAGEBODY LENGTH:" + s.Length.ToString + "]")
                Return s
            End Using
        Finally
            ' The response is closed even when reading fails, freeing the connection.
            res.Close()
        End Try
    End Function

    Private Shared Function Decode(res As HttpWebResponse) As Stream
        Dim st As Stream = res.GetResponseStream
        ' Matched case-insensitively; a missing header gives "" and the raw stream.
        Select Case If(res.Headers(HttpResponseHeader.ContentEncoding), "").ToLowerInvariant
            Case "gzip", "x-gzip"
                Return New GZipStream(st, CompressionMode.Decompress)
            Case "deflate"
                Return New ZlibStream(st, CompressionMode.Decompress, False, True)
        End Select
        Return st
    End Function

    Private Sub LogRequest(request As HttpWebRequest)
        Dim str As String = "Request To " + request.RequestUri.Authority
        str &= vbCrLf + "> " + request.Method + " " + request.RequestUri.PathAndQuery + " HTTP/" + request.ProtocolVersion.ToString()
        For Each key As String In request.Headers.Keys
            ' The Authorization value is masked so the token never reaches the log.
            str &= vbCrLf + "> " + key + ": " + If(String.Equals(key, "Authorization", StringComparison.OrdinalIgnoreCase), "********", request.Headers.Item(key))
        Next
        OnLogMessage(str)
    End Sub

    Private Sub LogResponse(res As HttpWebResponse)
        Dim str As String = "<HTTP/" + res.ProtocolVersion.ToString + " " + CInt(res.StatusCode).ToString + " " + res.StatusDescription
        For Each key As String In res.Headers.Keys
            str &= vbCrLf + "< " + key + ": " + res.Headers.Item(key)
        Next
        OnLogMessage(str)
    End Sub

    Private Shared Sub CheckUri(target As Uri)
        ' Only the path is used to resolve nodes, so a wrong scheme, a fragment or user info is
        ' rejected.
        If target.Scheme <> Scheme Then Throw New NotSupportedException("Scheme of target Uri is not supported.")
        If target.Fragment.Length > 0 Then Throw New NotSupportedException("Target URI cannot contain fragment.")
        If target.UserInfo.Length > 0 Then Throw New NotSupportedException("Target URI cannot contain userinfo.")
    End Sub

#End Region

End Class
