Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports Valrador.Fs

''' <summary>
''' FsBase over the Box 2.0 HTTP API, addressed by "box:" URIs. Items are found by name from the
''' root folder (id "0"); each ResourceId carries the Box id in its Tag. UserName holds the OAuth2
''' access token and Password the refresh token.
''' </summary>
Public Class BoxFs
    Inherits WebApiFsBase

    Public Shared ReadOnly Scheme As String = "box"
    Public Const ClientId As String = "YOUR_CLIENT_ID"
    Public Const ClientSecret As String = "YOUR_CLIENT_SECRET"
    Private Const ItemFields As String = "type,id,name,size,created_at,modified_at,sha1"
    Private Const JsonContentType As String = "application/json"

    ''' <summary>
    ''' When True, InnerOpenWrite skips the SHA-1 wrapper, so WriteStream_Closed has no hash to
    ''' compare and never raises HashMismatchException.
    ''' </summary>
    Public DontCheckHash As Boolean

    Public Sub New(setting As BoxConnectionSetting)
        MyBase.New(setting, "application/json, */*", "authorization")
    End Sub

    Public Shadows ReadOnly Property ConnectionSetting As BoxConnectionSetting
        Get
            Return DirectCast(MyBase.ConnectionSetting, BoxConnectionSetting)
        End Get
    End Property

    ''' <summary>
    ''' Partial reads rest on the Range handling in OpenRead. Locking and resumed writes are not
    ''' offered: GetLock, ReleaseLock and OpenWriteResume throw.
    ''' </summary>
    Public Overrides ReadOnly Property Ability As FsAbility
        Get
            Return FsAbility.AdvancedFs Or FsAbility.PartialRead
        End Get
    End Property

#Region "Authorization"
    Protected Overrides ReadOnly Property Authorization As String
        Get
            ' The header value is rebuilt from UserName on every access, so it always carries the
            ' token currently held there.
            Return "Bearer " & UserName
        End Get
    End Property

    Protected Overrides Sub RenewAccessToken()
        ConnectionSetting.RefreshAccessToken()
    End Sub

    Public Shared Function CreateAuthUri() As String
        ' The user opens this URL to sign in; the code it yields is what GetAccessToken expects.
        Return My.Settings.AuthorizeUri & "?response_type=code&client_id=" & UriUtil.OAuthEncode(ClientId)
    End Function

    ''' <summary>Trades an authorization code for {access token, refresh token}.</summary>
    Public Function GetAccessToken(code As String) As String()
        ' TokenRequest appends the client credentials to this form.
        Return TokenRequest("grant_type=authorization_code&code=" & UriUtil.FormUrlEncode(code))
    End Function

    ''' <summary>Trades the refresh token (Password) for {access token, refresh token}.</summary>
    Public Function RefreshAccessToken() As String()
        Return TokenRequest("grant_type=refresh_token&refresh_token=" & UriUtil.FormUrlEncode(Password))
    End Function

    Private Function TokenRequest(form As String) As String()
        ' Every value is passed through FormUrlEncode before the form is joined, which is why
        ' ASCII is enough for the body below.
        form &= "&client_id=" & UriUtil.FormUrlEncode(ClientId) & "&client_secret=" & UriUtil.FormUrlEncode(ClientSecret)
        Dim target As New Uri(My.Settings.TokenUri)
        Dim o As JsonObject = CallJson("POST", target, Encoding.ASCII.GetBytes(form), "application/x-www-form-urlencoded", False, target)
        ' The result is a two-element array in the order {access token, refresh token}, matching
        ' what GetAccessToken and RefreshAccessToken document.
        Return {o("access_token").String, o("refresh_token").String}
    End Function

    ''' <summary>
    ''' Field names match the JSON keys requested in GetAccountInfo, one for one.
    ''' </summary>
    Public Class AccountInfo
        Public id As String
        Public name As String
        Public login As String
        Public language As String
        Public space_amount As Long
        Public space_used As Long
        Public max_upload_size As Long
    End Class

    Public Function GetAccountInfo() As AccountInfo
        ' The fields query limits the response to exactly the members AccountInfo holds.
        Dim target As Uri = Api("users/me?fields=id,name,login,language,space_amount,space_used,max_upload_size")
        Dim o As JsonObject = CallJson("GET", target, Nothing, Nothing, True, target)
        Return New AccountInfo With {.id = o("id").String, .name = o("name").String, .login = o("login").String,
                                     .language = o("language").String, .space_amount = o("space_amount").Integer,
                                     .space_used = o("space_used").Integer, .max_upload_size = o("max_upload_size").Integer}
    End Function
#End Region

#Region "Shared Link"
    ''' <summary>Sets a shared link on the item (access Nothing: the account's default) and returns its URL.</summary>
    Public Function CreateSharedLink(id As ResourceId, access As String) As Uri
        ' EscapeString supplies the quotes itself. For example, access "open" yields
        ' {"shared_link":{"access":"open"}}, and Nothing yields {"shared_link":{}}.
        Dim link As String = If(access Is Nothing, "{}", "{""access"":" & JsonObject.EscapeString(access) & "}")
        Dim o As JsonObject = CallJson("PUT", Api(ItemPath(id) & "?fields=shared_link"), Encoding.UTF8.GetBytes("{""shared_link"":" & link & "}"), JsonContentType, True, id.Uri)
        ' The fields=shared_link query makes the response include the link object, whose nested
        ' url is returned.
        Return New Uri(o("shared_link")("url").String)
    End Function

    Public Sub DeleteSharedLink(id As ResourceId)
        ' Sending null for shared_link removes the link; the response body is ignored.
        CallJson("PUT", Api(ItemPath(id) & "?fields=shared_link"), Encoding.UTF8.GetBytes("{""shared_link"":null}"), JsonContentType, True, id.Uri)
    End Sub
#End Region

#Region "GetInfo/GetEntries"
    ''' <summary>Walks from the root folder, listing each folder on the path.</summary>
    Public Overrides Function GetInfo(targeturi As Uri) As ResourceInfo
        ' Every URI built by the walk is rooted here, so the results share the connection's host
        ' regardless of the host in targeturi.
        Dim root As New Uri(ConnectionSetting.TargetUri, "/")
        ' For example, /Docs/a%20b.txt gives {"Docs", "a%20b.txt"}. Empty segments from doubled or
        ' trailing slashes are dropped.
        Dim names() As String = targeturi.AbsolutePath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
        If names.Length = 0 Then
            ' An empty path is the root folder, fetched directly by its fixed id "0" without any
            ' listing.
            Return ToInfo(CallJson("GET", Api("folders/0?fields=" & ItemFields), Nothing, Nothing, True, root), root)
        End If
        Dim info As ResourceInfo = Nothing
        Dim parent As New ResourceId(root, "0", Me)
        For Each name As String In names
            name = Uri.UnescapeDataString(name)
            ' A Nothing parent means the previous segment matched a file, so a further segment
            ' cannot exist.
            If parent Is Nothing Then Throw New RemoteResourceNotFoundException(targeturi)
            ' Each segment costs a full listing of its folder. The match is an exact string
            ' comparison against the child's last name, and the first match wins if names repeat.
            info = GetEntries(parent).FirstOrDefault(Function(e) UriUtil.GetLastName(e.Id.Uri) = name)
            If info Is Nothing Then Throw New RemoteResourceNotFoundException(targeturi)
            parent = If(info.IsCollection, info.Id, Nothing)
        Next
        Return info
    End Function

    Public Overrides Function GetInfo(id As ResourceId) As ResourceInfo
        ' An empty Tag means the Box id is not yet known, so the item is resolved by walking its
        ' path instead.
        If id.Tag = "" Then Return GetInfo(id.Uri)
        Return ToInfo(CallJson("GET", Api(ItemPath(id) & "?fields=" & ItemFields), Nothing, Nothing, True, id.Uri), id.Uri)
    End Function

    ''' <summary>Lists the folder page by page until total_count entries are read.</summary>
    Public Overrides Function GetEntries(id As ResourceId) As ResourceInfo()
        ' This resolves the id by a path walk when the ResourceId carries no Tag.
        Dim boxid As String = GetBoxId(id)
        ' The trailing slash makes each child name combine beneath the folder.
        Dim parent As Uri = UriUtil.AddLastSlash(id.Uri)
        Dim result As New List(Of ResourceInfo)
        Do
            ' The offset equals the entries gathered so far. For example, a total_count of 2500 is
            ' read in three requests at offsets 0, 1000 and 2000.
            Dim o As JsonObject = CallJson("GET", Api("folders/" & boxid & "/items?limit=1000&offset=" & result.Count.ToString & "&fields=" & ItemFields), Nothing, Nothing, True, id.Uri)
            Dim entries As List(Of JsonObject) = o("entries").Array
            If entries Is Nothing Then Throw New InvalidServerResponseException("Server response is invalid.")
            For Each e As JsonObject In entries
                result.Add(ToInfo(e, UriUtil.CombineName(parent, e("name").String)))
            Next
            ' An empty page also ends the loop, so a folder that shrinks while being read cannot
            ' keep it running.
            If entries.Count = 0 OrElse result.Count >= o("total_count").Integer Then Return result.ToArray
        Loop
    End Function
#End Region

#Region "Operations"
    Public Overrides Function CreateCollection(parentid As ResourceId, name As String) As ReturnedInfo
        ' The child's URI is used both for the returned info and as the URI passed with the
        ' request.
        Dim target As Uri = UriUtil.CombineName(UriUtil.AddLastSlash(parentid.Uri), name)
        ' The parent folder is named by its Box id, not by its path.
        Dim body As String = "{""name"":" & JsonObject.EscapeString(name) & ",""parent"":{""id"":" & JsonObject.EscapeString(GetBoxId(parentid)) & "}}"
        Return ToInfo(CallJson("POST", Api("folders?fields=" & ItemFields), Encoding.UTF8.GetBytes(body), JsonContentType, True, target), target)
    End Function

    Public Overrides Sub Delete(id As ResourceId)
        ' Folders are deleted with recursive=true so that their contents go too. The response is
        ' only closed, never read.
        Send("DELETE", Api(ItemPath(id) & If(id.IsCollection, "?recursive=true", "")), Nothing, Nothing, True, id.Uri).Close()
    End Sub

    Public Overrides Function Move(id As ResourceId, newparentid As ResourceId, newname As String, overwrite As Boolean) As ReturnedInfo
        Return Relocate(False, id, newparentid, newname, overwrite)
    End Function

    Public Overrides Function Copy(id As ResourceId, newparentid As ResourceId, newname As String, overwrite As Boolean) As ReturnedInfo
        Return Relocate(True, id, newparentid, newname, overwrite)
    End Function

    ''' <summary>
    ''' Without a new parent the item stays in its folder; without a new name it keeps its own.
    ''' Box cannot replace an existing item, so overwrite is not supported.
    ''' </summary>
    Private Function Relocate(copy As Boolean, id As ResourceId, newparentid As ResourceId, newname As String, overwrite As Boolean) As ReturnedInfo
        ' Overwrite is rejected before any request is sent.
        If overwrite Then Throw New NotSupportedException("cannot overwrite")
        If newname Is Nothing Then newname = UriUtil.GetLastName(id.Uri)
        ' With no new parent, the current folder's URI serves only to build the resulting item's
        ' URI.
        Dim parenturi As Uri = If(newparentid Is Nothing, UriUtil.GetParent(id.Uri), newparentid.Uri)
        Dim body As String = "{""name"":" & JsonObject.EscapeString(newname)
        ' A plain rename sends only the name. A copy always needs a parent id, so copying in place
        ' looks up the current folder's id with a path walk.
        If copy OrElse newparentid IsNot Nothing Then
            Dim pid As String = If(newparentid Is Nothing, GetInfo(parenturi).Id.Tag, GetBoxId(newparentid))
            body &= ",""parent"":{""id"":" & JsonObject.EscapeString(pid) & "}"
        End If
        Dim target As Uri = UriUtil.CombineName(UriUtil.AddLastSlash(parenturi), newname)
        ' A move or rename updates the item with PUT; a copy POSTs to its /copy endpoint. For
        ' example, copying a.txt in place as b.txt posts {"name":"b.txt","parent":{"id":folder
        ' id}} to files/{id}/copy.
        Dim o As JsonObject = CallJson(If(copy, "POST", "PUT"), Api(ItemPath(id) & If(copy, "/copy", "") & "?fields=" & ItemFields), Encoding.UTF8.GetBytes(body & "}"), JsonContentType, True, target)
        Return ToInfo(o, target)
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
        ' A negative start selects a suffix, which needs a byte count. A zero-length read is also
        ' rejected.
        If start < 0 AndAlso length < 0 Then Throw New ArgumentOutOfRangeException("start")
        If length = 0 Then Throw New ArgumentOutOfRangeException("length")
        ' These are local copies because VB lambdas cannot capture ByRef parameters.
        Dim s As Long = start, l As Long = length
        ' Only start 0 with a negative length means the whole file, which is sent without a Range
        ' header.
        Dim ranged As Boolean = start <> 0 OrElse length >= 0
        Dim res As HttpWebResponse = Send("GET", Api("files/" & GetBoxId(id) & "/content"), Nothing, Nothing, True, id.Uri,
            Sub(req As HttpWebRequest)
                req.Accept = "*/*"
                If Not ranged Then Return
                ' Accept-Encoding is dropped on ranged requests so the range counts bytes of the
                ' unencoded content.
                req.Headers.Remove(HttpRequestHeader.AcceptEncoding)
                ' For example, start -1 with length 500 sends bytes=-500; start 100 with length -1
                ' sends bytes=100-; start 100 with length 50 sends bytes=100-149.
                If s < 0 Then
                    req.AddRange(-l)
                ElseIf l < 0 Then
                    req.AddRange(s)
                Else
                    req.AddRange(s, s + l - 1)
                End If
            End Sub)
        Try
            ' ParseContentRange writes the range the server actually delivered back into start and
            ' length.
            If res.Headers(HttpResponseHeader.ContentRange) IsNot Nothing Then
                ParseContentRange(res.Headers(HttpResponseHeader.ContentRange), start, length, True)
            ElseIf res.StatusCode = HttpStatusCode.PartialContent Then
                Throw New InvalidServerResponseException("""206 Partial Content"" MUST contain Content-Range Header.")
            Else
                ' The server ignored the range and sent the whole body, so the result reports
                ' start 0 and the Content-Length, which is -1 when absent.
                start = 0
                length = res.ContentLength
            End If
            ' For an encoded body, the decoded byte count cannot be known from the headers.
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
        ' The attributes part names the new file and its target folder by Box id.
        Dim attributes As String = "{""name"":" & JsonObject.EscapeString(name) & ",""parent"":{""id"":" & JsonObject.EscapeString(GetBoxId(parentid)) & "}}"
        ' Uploads go to UploadUri, not ApiUri.
        Return InnerOpenWrite(New Uri(My.Settings.UploadUri & "files/content?fields=" & ItemFields), attributes, UriUtil.CombineName(UriUtil.AddLastSlash(parentid.Uri), name), length)
    End Function

    ''' <summary>Uploads a new version of the file.</summary>
    Public Overrides Function OpenWriteOver(id As ResourceId, length As Long) As Stream
        ' A new version carries no attributes part, so only the file part is sent.
        Return InnerOpenWrite(New Uri(My.Settings.UploadUri & "files/" & GetBoxId(id) & "/content?fields=" & ItemFields), Nothing, id.Uri, length)
    End Function

    Public Overrides Function OpenWriteResume(id As ResourceId, ByRef start As Long, ByRef length As Long) As Stream
        Throw New NotSupportedException
    End Function

    ''' <summary>
    ''' Opens a multipart upload (the attributes part, when given, then the file part). The caller
    ''' writes the file bytes; closing the stream reads the answer, which CloseWrite returns.
    ''' </summary>
    Private Function InnerOpenWrite(uri As Uri, attributes As String, target As Uri, length As Long) As Stream
        Dim boundary As String = CreateBoundary()
        Dim head As String = ""
        If attributes IsNot Nothing Then
            head = "--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""attributes""" & vbCrLf & vbCrLf & attributes & vbCrLf
        End If
        ' Backslashes and quotes are escaped so the name stays inside the quoted filename
        ' parameter.
        head &= "--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""file""; filename=""" &
            UriUtil.GetLastName(target).Replace("\", "\\").Replace("""", "\""") & """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf
        Dim headbytes() As Byte = Encoding.UTF8.GetBytes(head)
        Dim foot() As Byte = Encoding.UTF8.GetBytes(vbCrLf & "--" & boundary & "--" & vbCrLf)
        Dim req As HttpWebRequest
        Dim reqst As Stream
        Do
            req = CreateRequest("POST", uri, True)
            req.ContentType = "multipart/form-data; boundary=" & boundary
            ' Bytes are streamed without buffering. With a known length the total covers head,
            ' file and foot; for example, 200 + 1000 + 40 gives 1240.
            req.AllowWriteStreamBuffering = False
            If length >= 0 Then
                req.ContentLength = headbytes.Length + length + foot.Length
            Else
                ' With an unknown length, the body is sent chunked instead.
                req.SendChunked = True
            End If
            Try
                reqst = Http.GetRequestStream(req)
                Exit Do
            Catch ex As SimpleWebException
                ' A keep-alive failure retries with a freshly created request; any other error is
                ' mapped against the target URI and thrown.
                If ex.Status = WebExceptionStatus.KeepAliveFailure Then Continue Do
                Throw HttpHelper.MapException(ex, target)
            End Try
        Loop
        Dim hash As HashWriteStream = Nothing
        Dim cns As CloseNotifyStream
        Try
            ' The head is written before the stream is returned, so the caller writes only the
            ' file bytes.
            reqst.Write(headbytes, 0, headbytes.Length)
            Dim inner As Stream = New FooteredWriteStream(reqst, foot)
            If Not DontCheckHash Then
                ' The hash stream sits outermost, so it sees only the caller's file bytes and not
                ' the multipart head or foot.
                hash = New HashWriteStream(New SHA1CryptoServiceProvider, inner)
                inner = hash
            End If
            cns = New CloseNotifyStream(inner)
        Catch
            reqst.Close()
            Throw
        End Try
        ' The Tag layout is: request, target URI, hash stream or Nothing, and a slot that
        ' WriteStream_Closed fills with the resulting info.
        cns.Tag = New Object() {req, target, hash, Nothing}
        AddHandler cns.CloseEvent, AddressOf WriteStream_Closed
        Return cns
    End Function

    ''' <summary>
    ''' Runs when the caller closes the upload stream: it reads the server's answer, checks the hash
    ''' and stores the result in Tag slot 3.
    ''' </summary>
    Private Sub WriteStream_Closed(sender As Object, e As EventArgs)
        Dim tag() As Object = DirectCast(DirectCast(sender, CloseNotifyStream).Tag, Object())
        Dim target As Uri = DirectCast(tag(1), Uri)
        Dim hash As HashWriteStream = DirectCast(tag(2), HashWriteStream)
        Dim o As JsonObject
        Try
            Using res As HttpWebResponse = Http.GetResponse(DirectCast(tag(0), HttpWebRequest))
                o = ReadJson(res)
            End Using
        Catch ex As SimpleWebException
            Throw HttpHelper.MapException(ex, target)
        End Try
        ' The upload response lists the stored file under entries, and the first entry is taken.
        o = o("entries")(0)
        If o.IsNothing Then Throw New InvalidServerResponseException("Server response is invalid.")
        ' BitConverter gives "0A-1B-…", which becomes "0A1B…" and is compared ignoring case. The
        ' check is skipped when no hash was kept or the server sent no sha1.
        If hash IsNot Nothing AndAlso o("sha1").String IsNot Nothing AndAlso
           Not String.Equals(BitConverter.ToString(hash.Hash).Replace("-", ""), o("sha1").String, StringComparison.OrdinalIgnoreCase) Then
            Throw New HashMismatchException
        End If
        tag(3) = ToInfo(o, target)
    End Sub

    Public Overrides Function CloseWrite(st As Stream) As ReturnedInfo
        ' Closing raises the close handler, so its errors, such as a hash mismatch or a server
        ' error, surface from this call.
        st.Close()
        Return DirectCast(DirectCast(st, CloseNotifyStream).Tag, Object())(3)
    End Function

    Public Overrides Function GetLock(id As ResourceId, owner As String, timeoutseconds As Integer, scope As LockScope) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub ReleaseLock(id As ResourceId, locktoken As String)
        Throw New NotImplementedException()
    End Sub
#End Region

#Region "Helpers"
    Private Shared Function Api(relative As String) As Uri
        ' The relative path, query included, is appended to ApiUri as plain text.
        Return New Uri(My.Settings.ApiUri & relative)
    End Function

    Private Function ItemPath(id As ResourceId) As String
        ' The endpoint family is chosen by IsCollection, so the id must describe the item's kind
        ' correctly.
        Return If(id.IsCollection, "folders/", "files/") & GetBoxId(id)
    End Function

    Private Function GetBoxId(id As ResourceId) As String
        ' A cached Tag avoids the path walk, which costs one folder listing per segment.
        If id.Tag <> "" Then Return id.Tag
        Return GetInfo(id.Uri).Id.Tag
    End Function

    Private Function ToInfo(o As JsonObject, target As Uri) As ResourceInfo
        ' Any type other than "folder" is treated as a file.
        Dim isdir As Boolean = o("type").String = "folder"
        If isdir Then target = UriUtil.AddLastSlash(target)
        ' A missing size becomes 0.
        Dim ri As New ResourceInfo(New ResourceId(target, o("id").String, Me), isdir, o("size").IntegerWithDefault(0),
                                   o("modified_at").GetAsDateTime, o("created_at").GetAsDateTime, Date.MinValue)
        ' The root folder, id "0", is marked as unable to be renamed, moved, copied or deleted.
        Dim notroot As Boolean = o("id").String <> "0"
        ri.CanRename = notroot
        ri.CanMove = notroot
        ri.CanCopy = notroot
        ri.CanDelete = notroot
        Return ri
    End Function
#End Region

End Class
