Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports Valrador.Fs

''' <summary>
''' FsBase over the OneDrive HTTP API, addressed by "onedrive:" URIs. Items are reached by path
''' (drive/root:/a/b:); each ResourceId carries the item id in its Tag and the SHA-1 in its Hash.
''' UserName holds the OAuth2 access token and Password the refresh token.
''' </summary>
Public Class SkyDriveFs
    Inherits WebApiFsBase

    Public Shared ReadOnly Scheme As String = "onedrive"
    Public Shared ReadOnly SchemeSkyDrive As String = "skydrive"
    Public Const ClientId As String = "YOUR_CLIENT_ID"
    Public Const RedirectUri As String = "https://login.live.com/oauth20_desktop.srf"
    ''' <summary>
    ''' Space-separated scopes, encoded into the authorize URL by CreateAuthUri.
    ''' </summary>
    Private Const AuthScope As String = "wl.signin wl.offline_access onedrive.readwrite"
    Private Const DummyExtension As String = ".dummy"
    Private Const JsonContentType As String = "application/json"

    ''' <summary>Uploads under name &amp; DummyExtension, then renames to the name.</summary>
    Public AddDummyExtension As Boolean
    ''' <summary>Upload sessions go under a short temporary name, then the file is renamed.</summary>
    Public LongFilenameResumeUploadWorkaround As Boolean
    ''' <summary>
    ''' When set, InnerOpenWrite skips the SHA-1 wrapper, so WriteStream_Closed has no hash to
    ''' compare.
    ''' </summary>
    Public DontCheckHash As Boolean
    ''' <summary>Larger files go up through an upload session in fragments of UploadFragmentSize bytes (a multiple of 320 KiB).</summary>
    Public UploadSessionThreshold As Long = 4 * 1024 * 1024
    ''' <summary>
    ''' 32 × 320 KiB = 10,485,760 bytes (10 MiB) per fragment; the 4 MiB threshold decides whether
    ''' fragments are used at all.
    ''' </summary>
    Public UploadFragmentSize As Long = 32 * 320 * 1024

    Public Sub New(setting As SkyDriveConnectionSetting)
        MyBase.New(setting, "application/json, */*", "authorization")
    End Sub

    Public Shadows ReadOnly Property ConnectionSetting As SkyDriveConnectionSetting
        Get
            Return DirectCast(MyBase.ConnectionSetting, SkyDriveConnectionSetting)
        End Get
    End Property

    Public Overrides ReadOnly Property Ability As FsAbility
        Get
            Return FsAbility.AdvancedFs Or FsAbility.MoveOver Or FsAbility.CopyOver Or FsAbility.PartialRead Or FsAbility.IgnoreCase
        End Get
    End Property

#Region "Authorization"
    Protected Overrides ReadOnly Property Authorization As String
        Get
            ' The access token kept in UserName is sent as a Bearer token. RenewAccessToken
            ' overrides the base hook and passes the refresh to the setting.
            Return "Bearer " & UserName
        End Get
    End Property

    Protected Overrides Sub RenewAccessToken()
        ConnectionSetting.RefreshAccessToken()
    End Sub

    Public Shared Function CreateAuthUri() As String
        ' Authorization-code flow: after sign-in, the redirect carries a code that GetAccessToken
        ' trades for tokens.
        Return My.Settings.AuthorizeUri & "?client_id=" & UriUtil.OAuthEncode(ClientId) & "&scope=" & UriUtil.OAuthEncode(AuthScope) &
            "&response_type=code&redirect_uri=" & UriUtil.OAuthEncode(RedirectUri)
    End Function

    ''' <summary>Trades an authorization code for {access token, refresh token}.</summary>
    Public Function GetAccessToken(code As String) As String()
        Return TokenRequest("grant_type=authorization_code&code=" & UriUtil.FormUrlEncode(code))
    End Function

    ''' <summary>Trades the refresh token (Password) for {access token, refresh token}.</summary>
    Public Function RefreshAccessToken() As String()
        Return TokenRequest("grant_type=refresh_token&refresh_token=" & UriUtil.FormUrlEncode(Password))
    End Function

    Private Function TokenRequest(form As String) As String()
        ' Both grants add the same client_id and redirect_uri. The call is made without the bearer
        ' header. A reply with no refresh_token keeps the current Password as the second element.
        form &= "&client_id=" & UriUtil.FormUrlEncode(ClientId) & "&redirect_uri=" & UriUtil.FormUrlEncode(RedirectUri)
        Dim target As New Uri(My.Settings.TokenUri)
        Dim o As JsonObject = CallJson("POST", target, Encoding.ASCII.GetBytes(form), "application/x-www-form-urlencoded", False, target)
        Return {o("access_token").String, o("refresh_token").StringWithDefault(Password)}
    End Function

    Public Class AccountInfo
        Public id As String
        Public name As String
        Public first_name As String
        Public last_name As String
        Public link As String
        Public gender As String
        Public locale As String
        Public update_time As String
    End Class

    Public Function GetAccountInfo() As AccountInfo
        Dim target As New Uri(My.Settings.ProfileUri)
        Dim o As JsonObject = CallJson("GET", target, Nothing, Nothing, True, target)
        ' The server's updated_time is stored in update_time.
        Return New AccountInfo With {.id = o("id").String, .name = o("name").String, .first_name = o("first_name").String,
                                     .last_name = o("last_name").String, .link = o("link").String, .gender = o("gender").String,
                                     .locale = o("locale").String, .update_time = o("updated_time").String}
    End Function
#End Region

#Region "Sharing Link"
    Public Class SharingLink
        ''' <summary>"created" for a new link, "exists" when the item already had one.</summary>
        Public state As String
        Public link As Uri
        Public editable As Boolean
        Public id As String
    End Class

    Public Function CreateSharingLink(id As ResourceId, editable As Boolean) As SharingLink
        Dim body As String = "{""type"":""" & If(editable, "edit", "view") & """}"
        Using res As HttpWebResponse = Send("POST", Api(ItemPath(id.Uri) & "/createLink"), Encoding.UTF8.GetBytes(body), JsonContentType, True, id.Uri)
            Dim link As SharingLink = ToSharingLink(ReadJson(res))
            ' 201 Created marks a new link; any other success status is reported as an existing
            ' one.
            link.state = If(res.StatusCode = HttpStatusCode.Created, "created", "exists")
            Return link
        End Using
    End Function

    Public Function GetSharingLinks(id As ResourceId) As SharingLink()
        Dim o As JsonObject = CallJson("GET", Api(ItemPath(id.Uri) & "/permissions"), Nothing, Nothing, True, id.Uri)
        ' Only permissions that carry a link object become SharingLinks.
        Return o("value").Array.Where(Function(p) Not p("link").IsNothing).Select(Function(p) ToSharingLink(p)).ToArray
    End Function

    Public Sub DeleteSharingLink(id As ResourceId, linkid As String)
        ' The response is closed at once without reading its body.
        Send("DELETE", Api(ItemPath(id.Uri) & "/permissions/" & Uri.EscapeDataString(linkid)), Nothing, Nothing, True, id.Uri).Close()
    End Sub

    Private Shared Function ToSharingLink(p As JsonObject) As SharingLink
        ' editable is True only when the link type is exactly "edit".
        Return New SharingLink With {.id = p("id").String, .link = New Uri(p("link")("webUrl").String), .editable = p("link")("type").String = "edit"}
    End Function
#End Region

#Region "GetInfo/GetEntries"
    Public Overrides Function GetInfo(targeturi As Uri) As ResourceInfo
        Return ToInfo(CallJson("GET", Api(ItemPath(targeturi)), Nothing, Nothing, True, targeturi), targeturi)
    End Function

    ''' <summary>Lists the folder page by page, following @odata.nextLink.</summary>
    Public Overrides Function GetEntries(id As ResourceId) As ResourceInfo()
        ' The trailing slash makes CombineName append each child's name under the folder.
        Dim parent As Uri = UriUtil.AddLastSlash(id.Uri)
        Dim result As New List(Of ResourceInfo)
        Dim page As Uri = Api(ItemPath(id.Uri) & "/children")
        Do
            Dim o As JsonObject = CallJson("GET", page, Nothing, Nothing, True, id.Uri)
            If o("value").Array Is Nothing Then Throw New InvalidServerResponseException("Server response is invalid.")
            For Each e As JsonObject In o("value").Array
                result.Add(ToInfo(e, UriUtil.CombineName(parent, e("name").String)))
            Next
            ' Pages continue until a reply lacks @odata.nextLink; that link is an absolute URL and
            ' is used as given.
            If o("@odata.nextLink").IsNothing Then Return result.ToArray
            page = New Uri(o("@odata.nextLink").String)
        Loop
    End Function
#End Region

#Region "Operations"
    Public Overrides Function CreateCollection(parentid As ResourceId, name As String) As ReturnedInfo
        Dim target As Uri = UriUtil.CombineName(UriUtil.AddLastSlash(parentid.Uri), name)
        ' "fail" makes an existing item with the same name an error instead of a renamed copy.
        Dim body As String = "{""name"":" & JsonObject.EscapeString(name) & ",""folder"":{},""@name.conflictBehavior"":""fail""}"
        ' The POST goes to the parent's children collection, and the reply is converted against
        ' the new folder's URI.
        Return ToInfo(CallJson("POST", Api(ItemPath(parentid.Uri) & "/children"), Encoding.UTF8.GetBytes(body), JsonContentType, True, target), target)
    End Function

    Public Overrides Sub Delete(id As ResourceId)
        Send("DELETE", Api(ItemPath(id.Uri)), Nothing, Nothing, True, id.Uri).Close()
    End Sub

    ''' <summary>Without a new parent the item stays in its folder; without a new name it keeps its own.</summary>
    Public Overrides Function Move(id As ResourceId, newparentid As ResourceId, newname As String, overwrite As Boolean) As ReturnedInfo
        Dim target As Uri = Destination(id, newparentid, newname)
        ' RelocateBody with no new parent omits parentReference, so the PATCH only renames within
        ' the current folder.
        Return ToInfo(CallJson("PATCH", Api(ItemPath(id.Uri)), RelocateBody(newparentid, target, overwrite), JsonContentType, True, target), target)
    End Function

    ''' <summary>Starts the copy, then polls the monitor URL the answer names until the copy is done.</summary>
    Public Overrides Function Copy(id As ResourceId, newparentid As ResourceId, newname As String, overwrite As Boolean) As ReturnedInfo
        Dim target As Uri = Destination(id, newparentid, newname)
        Dim monitor As String
        ' Copy always passes a parent, the item's own when none is given, so parentReference is
        ' always present in the copy body.
        Using res As HttpWebResponse = Send("POST", Api(ItemPath(id.Uri) & "/copy"), RelocateBody(If(newparentid, New ResourceId(UriUtil.GetParent(id.Uri), Me)), target, overwrite), JsonContentType, True, target)
            monitor = res.Headers(HttpResponseHeader.Location)
        End Using
        If monitor Is Nothing Then Throw New InvalidServerResponseException("Copy response has no Location.")
        Do
            ' The monitor URL is polled without the authorization header. The loop ends only on
            ' "completed", "failed" or an exception; any other status waits 500 ms and asks again.
            Dim o As JsonObject = CallJson("GET", New Uri(monitor), Nothing, Nothing, False, target)
            Select Case o("status").String
                Case "completed"
                    Return GetInfo(target)
                Case "failed"
                    Throw New CannotProcessRequest(target, "copy failed")
            End Select
            Threading.Thread.Sleep(500)
        Loop
    End Function

    Private Shared Function Destination(id As ResourceId, newparentid As ResourceId, newname As String) As Uri
        ' Example: item onedrive:/a/x.txt with no new parent and name y.txt gives
        ' onedrive:/a/y.txt.
        Dim parent As Uri = If(newparentid Is Nothing, UriUtil.GetParent(id.Uri), newparentid.Uri)
        Return UriUtil.CombineName(UriUtil.AddLastSlash(parent), If(newname, UriUtil.GetLastName(id.Uri)))
    End Function

    Private Shared Function RelocateBody(newparentid As ResourceId, target As Uri, overwrite As Boolean) As Byte()
        ' Example: parent onedrive:/docs/, target name b.txt and overwrite False give
        ' {"name":"b.txt","parentReference":{"path":"/drive/root:/docs"},"@name.conflictBehavior":"fail"}.
        Dim body As String = "{""name"":" & JsonObject.EscapeString(UriUtil.GetLastName(target))
        If newparentid IsNot Nothing Then body &= ",""parentReference"":{""path"":" & JsonObject.EscapeString("/drive/root:" & DrivePath(newparentid.Uri)) & "}"
        Return Encoding.UTF8.GetBytes(body & ",""@name.conflictBehavior"":""" & If(overwrite, "replace", "fail") & """}")
    End Function

    Public Overrides Function SetResourceInfo(info As ResourceInfo, original As ResourceInfo) As ReturnedInfo
        Throw New NotSupportedException
    End Function

    Public Overrides Function SetProperties(id As ResourceId, prop As ResourceProperties) As ReturnedInfo
        Throw New NotSupportedException
    End Function
#End Region

#Region "Read/Write"
    ''' <summary>On return, start and length describe the bytes delivered; length -1 means unknown.</summary>
    Public Overrides Function OpenRead(id As ResourceId, ByRef start As Long, ByRef length As Long) As Stream
        ' Cases: start 10 with length 5 sends bytes=10-14; start 10 with length -1 sends
        ' bytes=10-; negative start with length 100 sends bytes=-100, the last 100 bytes. Only
        ' start 0 with a negative length asks for the whole file.
        If start < 0 AndAlso length < 0 Then Throw New ArgumentOutOfRangeException("start")
        If length = 0 Then Throw New ArgumentOutOfRangeException("length")
        Dim s As Long = start, l As Long = length
        Dim ranged As Boolean = start <> 0 OrElse length >= 0
        Dim res As HttpWebResponse = Send("GET", Api(ItemPath(id.Uri) & "/content"), Nothing, Nothing, True, id.Uri,
            Sub(req As HttpWebRequest)
                req.Accept = "*/*"
                If Not ranged Then Return
                ' Accept-Encoding is dropped for ranges so the byte offsets refer to the stored
                ' content and not to a compressed form.
                req.Headers.Remove(HttpRequestHeader.AcceptEncoding)
                If s < 0 Then
                    req.AddRange(-l)
                ElseIf l < 0 Then
                    req.AddRange(s)
                Else
                    req.AddRange(s, s + l - 1)
                End If
            End Sub)
        Try
            If res.Headers(HttpResponseHeader.ContentRange) IsNot Nothing Then
                ' Content-Range overrides the requested start and length with what the server
                ' actually sent.
                ParseContentRange(res.Headers(HttpResponseHeader.ContentRange), start, length, True)
            ElseIf res.StatusCode = HttpStatusCode.PartialContent Then
                Throw New InvalidServerResponseException("""206 Partial Content"" MUST contain Content-Range Header.")
            Else
                start = 0
                length = res.ContentLength
            End If
            ' Under a content coding, Content-Length counts encoded bytes, so the delivered length
            ' is reported as unknown.
            If res.Headers(HttpResponseHeader.ContentEncoding) IsNot Nothing Then length = -1
            Return New PartialStream(HttpHelper.OpenBody(res), length)
        Catch ex As InvalidServerResponseException
            res.Close()
            Throw New InvalidRangeException(ex)
        Catch
            res.Close()
            Throw
        End Try
    End Function

    Public Overrides Function OpenWrite(parentid As ResourceId, name As String, length As Long, prop As ResourceProperties) As Stream
        ' overwrite False leads to conflictBehavior "fail" unless the upload goes under another
        ' name.
        Return InnerOpenWrite(UriUtil.CombineName(UriUtil.AddLastSlash(parentid.Uri), name), length, False)
    End Function

    Public Overrides Function OpenWriteOver(id As ResourceId, length As Long) As Stream
        Return InnerOpenWrite(id.Uri, length, True)
    End Function

    Public Overrides Function OpenWriteResume(id As ResourceId, ByRef start As Long, ByRef length As Long) As Stream
        Throw New NotSupportedException
    End Function

    Private Class UploadState
        ''' <summary>
        ''' Shared through the Tag of both wrapping streams. Request is the PUT whose reply is still
        ''' unread; Result is set when the stream closes and returned by CloseWrite.
        ''' </summary>
        Public Request As HttpWebRequest
        Public Target As Uri
        Public UploadTarget As Uri
        Public Overwrite As Boolean
        Public SessionUri As Uri
        Public Length As Long
        Public Result As ResourceInfo
    End Class

    ''' <summary>
    ''' Up to UploadSessionThreshold bytes (or an unknown length) go in one PUT of the content;
    ''' more go through an upload session, one ranged PUT per fragment. With a workaround on, the
    ''' file goes up under another name and is renamed when the upload is done.
    ''' </summary>
    Private Function InnerOpenWrite(target As Uri, length As Long, overwrite As Boolean) As Stream
        ' An unknown length (-1) never uses a session. Example: 5 MiB is above 4 MiB and goes
        ' through a session; 3 MiB goes in one PUT.
        Dim session As Boolean = length > UploadSessionThreshold
        Dim name As String = UriUtil.GetLastName(target)
        ' "~" plus the first 8 hex digits of a new GUID.
        If session AndAlso LongFilenameResumeUploadWorkaround Then name = "~" & Guid.NewGuid.ToString("N").Substring(0, 8)
        If AddDummyExtension Then name &= DummyExtension
        Dim state As New UploadState With {.Target = target, .Length = length, .Overwrite = overwrite,
                                           .UploadTarget = UriUtil.CombineName(UriUtil.GetParent(target), name)}
        ' Uploads under another name use "replace"; the final conflict is decided by the Move that
        ' renames them, using Overwrite.
        Dim behavior As String = If(overwrite OrElse state.UploadTarget <> target, "replace", "fail")
        Dim inner As Stream
        If Not session Then
            inner = OpenUploadRequest(state, "PUT", Api(ItemPath(state.UploadTarget) & "/content?@name.conflictBehavior=" & behavior), True, length, Nothing)
        Else
            Dim body As String = "{""item"":{""@name.conflictBehavior"":""" & behavior & """}}"
            ' The session is created at the upload name; the returned uploadUrl is then used
            ' without the authorization header.
            Dim o As JsonObject = CallJson("POST", Api(ItemPath(state.UploadTarget) & "/createUploadSession"), Encoding.UTF8.GetBytes(body), JsonContentType, True, target)
            state.SessionUri = New Uri(o("uploadUrl").String)
            ' Only the first fragment is opened now. Fragment_Finished, attached below, reads each
            ' fragment's reply and opens the next one at the chunked stream's position.
            Dim chunked As New ChunkedStream(OpenFragment(state, 0), UploadFragmentSize, length)
            chunked.Tag = state
            AddHandler chunked.ChunkFinishedEvent, AddressOf Fragment_Finished
            inner = chunked
        End If
        ' The hash wraps the fragmenting layer, so it sees the whole file in order.
        If Not DontCheckHash Then inner = New HashWriteStream(New SHA1CryptoServiceProvider, inner)
        Dim cns As New CloseNotifyStream(inner)
        cns.Tag = state
        AddHandler cns.CloseEvent, AddressOf WriteStream_Closed
        Return cns
    End Function

    Private Function OpenFragment(state As UploadState, offset As Long) As Stream
        ' Example: length 25,000,000 gives fragments 0-10485759 and 10485760-20971519, then
        ' 4,028,480 bytes: "bytes 20971520-24999999/25000000".
        Dim count As Long = Math.Min(UploadFragmentSize, state.Length - offset)
        Dim range As String = "bytes " & offset.ToString & "-" & (offset + count - 1).ToString & "/" & state.Length.ToString
        Return OpenUploadRequest(state, "PUT", state.SessionUri, False, count, range)
    End Function

    Private Function OpenUploadRequest(state As UploadState, method As String, uri As Uri, auth As Boolean, length As Long, range As String) As Stream
        ' Repeats only on KeepAliveFailure, a reused connection the server had already closed.
        ' Other errors are mapped against the user's target and not the API URL.
        Do
            Dim req As HttpWebRequest = CreateRequest(method, uri, auth)
            req.ContentType = "application/octet-stream"
            ' Without write buffering, the body streams straight out, so a ContentLength or
            ' chunked sending must be set first.
            req.AllowWriteStreamBuffering = False
            If length >= 0 Then req.ContentLength = length Else req.SendChunked = True
            If range IsNot Nothing Then req.Headers(HttpRequestHeader.ContentRange) = range
            Try
                Dim st As Stream = Http.GetRequestStream(req)
                ' Stored only once the body stream is open; FinishUploadRequest later reads the
                ' reply to this request.
                state.Request = req
                Return st
            Catch ex As SimpleWebException
                If ex.Status <> WebExceptionStatus.KeepAliveFailure Then Throw HttpHelper.MapException(ex, state.Target)
            End Try
        Loop
    End Function

    Private Function FinishUploadRequest(state As UploadState) As JsonObject
        Try
            Using res As HttpWebResponse = Http.GetResponse(state.Request)
                Return ReadJson(res)
            End Using
        Catch ex As SimpleWebException
            Throw HttpHelper.MapException(ex, state.Target)
        End Try
    End Function

    ''' <summary>
    ''' Runs after each fragment's bytes are written. The chunked stream's position then equals the
    ''' next fragment's offset.
    ''' </summary>
    Private Sub Fragment_Finished(sender As Object, e As EventArgs)
        Dim chunked As ChunkedStream = DirectCast(sender, ChunkedStream)
        Dim state As UploadState = DirectCast(chunked.Tag, UploadState)
        FinishUploadRequest(state)
        chunked.SetStream(OpenFragment(state, chunked.Position))
    End Sub

    ''' <summary>Reads the item the last PUT answers, checks the SHA-1 and renames a workaround upload.</summary>
    Private Sub WriteStream_Closed(sender As Object, e As EventArgs)
        Dim cns As CloseNotifyStream = DirectCast(sender, CloseNotifyStream)
        Dim state As UploadState = DirectCast(cns.Tag, UploadState)
        ' The reply to the last PUT, single or final fragment, describes the finished item.
        Dim o As JsonObject = FinishUploadRequest(state)
        If o("id").IsNothing Then Throw New InvalidServerResponseException("Server response is invalid.")
        Dim hw As HashWriteStream = TryCast(cns.BaseStream, HashWriteStream)
        ' A reply without a hash skips the check. The local hash is turned into hex without dashes
        ' and compared ignoring case.
        Dim sha1 As String = o("file")("hashes")("sha1Hash").StringWithDefault(Nothing)
        If hw IsNot Nothing AndAlso sha1 IsNot Nothing AndAlso
           Not String.Equals(BitConverter.ToString(hw.Hash).Replace("-", ""), sha1, StringComparison.OrdinalIgnoreCase) Then
            Throw New HashMismatchException
        End If
        If state.UploadTarget <> state.Target Then
            ' The temporary item is renamed through Move by its id; state.Overwrite decides what
            ' happens to an item already at the final name.
            state.Result = Move(New ResourceId(state.UploadTarget, o("id").String, Me), Nothing, UriUtil.GetLastName(state.Target), state.Overwrite)
        Else
            state.Result = ToInfo(o, state.Target)
        End If
    End Sub

    Public Overrides Function CloseWrite(st As Stream) As ReturnedInfo
        st.Close()
        Return DirectCast(DirectCast(st, CloseNotifyStream).Tag, UploadState).Result
    End Function

    Public Overrides Function GetLock(id As ResourceId, owner As String, timeoutseconds As Integer, scope As LockScope) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub ReleaseLock(id As ResourceId, locktoken As String)
        Throw New NotImplementedException()
    End Sub
#End Region

#Region "Helpers"
    ''' <summary>
    ''' Appends the relative path text directly to the API base from the settings.
    ''' </summary>
    Private Shared Function Api(relative As String) As Uri
        Return New Uri(My.Settings.ApiUri & relative)
    End Function

    ''' <summary>e.g. onedrive:/a/b%20c/ gives "/a/b%20c"; the root gives "".</summary>
    Private Shared Function DrivePath(target As Uri) As String
        Dim p As String = ""
        ' Each segment is unescaped, then escaped again, so differently escaped inputs give the
        ' same text; empty segments from doubled or trailing slashes are dropped.
        For Each s As String In target.AbsolutePath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
            p &= "/" & Uri.EscapeDataString(Uri.UnescapeDataString(s))
        Next
        Return p
    End Function

    Private Shared Function ItemPath(target As Uri) As String
        Dim p As String = DrivePath(target)
        ' Example: onedrive:/a/b gives "drive/root:/a/b:", so "/children" yields
        ' "drive/root:/a/b:/children".
        Return If(p = "", "drive/root", "drive/root:" & p & ":")
    End Function

    Private Function ToInfo(o As JsonObject, target As Uri) As ResourceInfo
        Dim isdir As Boolean = Not o("folder").IsNothing
        If isdir Then target = UriUtil.AddLastSlash(target)
        ' The Hash is Nothing when the reply has no SHA-1, as for folders. A missing size counts
        ' as 0, and the access time is Date.MinValue.
        Dim ri As New ResourceInfo(New ResourceId(target, o("id").String, o("file")("hashes")("sha1Hash").StringWithDefault(Nothing), Me), isdir,
                                   o("size").IntegerWithDefault(0), o("lastModifiedDateTime").GetAsDateTime, o("createdDateTime").GetAsDateTime, Date.MinValue)
        ' The drive root cannot be renamed, moved, copied or deleted.
        Dim notroot As Boolean = o("root").IsNothing
        ri.CanRename = notroot
        ri.CanMove = notroot
        ri.CanCopy = notroot
        ri.CanDelete = notroot
        Return ri
    End Function
#End Region

End Class
