Imports System.IO
Imports System.Net
Imports System.Text
Imports Valrador.Fs

''' <summary>
''' FsBase over the Google Drive v3 HTTP API, addressed by googledrive:/a/b URIs. Each ResourceId
''' keeps the Drive item id in Tag; a path is resolved from the root one name at a time. UserName
''' is the access token and Password the refresh token; a 401 refreshes the token once.
''' </summary>
Public Class GoogledriveFs
    Inherits FsBase

    ''' <summary>
    ''' Scheme of the URIs this file system answers to, as in googledrive:/a/b.
    ''' </summary>
    Public Shared ReadOnly Scheme As String = "googledrive"
    Public Const DefaultClientID As String = "YOUR_CLIENT_ID"
    Public Const DefaultClientSecret As String = "YOUR_CLIENT_SECRET"
    Private Const FolderType As String = "application/vnd.google-apps.folder"
    Private Const Fields As String = "id,name,mimeType,size,modifiedTime,createdTime,md5Checksum,appProperties"
    Private Const JsonType As String = "application/json; charset=UTF-8"

    ''' <summary>
    ''' An empty value makes ClientID and ClientSecret fall back to the defaults.
    ''' </summary>
    Public CustomClientID As String = ""
    Public CustomClientSecret As String = ""
    ''' <summary>
    ''' When set, Delete removes items at once instead of moving them to the trash.
    ''' </summary>
    Public DontUseTrashBox As Boolean = False
    ''' <summary>Keeps the file attributes in the item's appProperties.</summary>
    Public UseProperty As Boolean = True
    ''' <summary>
    ''' When set, Ability drops HashCheck and uploads skip the MD5 comparison in Upload_Closed.
    ''' </summary>
    Public DontCheckHash As Boolean = False
    ''' <summary>
    ''' These switch off the gzip and deflate decompression that Send asks for on requests without a
    ''' byte range.
    ''' </summary>
    Public DontRequestGzip As Boolean = False
    Public DontRequestDeflate As Boolean = False
    Public DontRequestBrotli As Boolean = False
    Public Proxy As IWebProxy = Nothing
    ''' <summary>
    ''' Both timeouts are in milliseconds and are copied onto every request by CreateRequest.
    ''' </summary>
    Public ConnectTimeout As Integer = 10000
    Public ReadWriteTimeout As Integer = 10000

    Public Sub New(setting As GoogledriveConnectionSetting)
        MyBase.New(setting)
    End Sub

    Public Overrides ReadOnly Property Ability As FsAbility
        Get
            ' PartialRead rests on the Range header that Send adds; Attribute and HashCheck depend
            ' on the flags below.
            Dim a As FsAbility = FsAbility.AdvancedFs Or FsAbility.MoveOver Or FsAbility.CopyOver Or FsAbility.PartialRead Or FsAbility.LastModifiedTime
            If UseProperty Then a = a Or FsAbility.Attribute
            If Not DontCheckHash Then a = a Or FsAbility.HashCheck
            Return a
        End Get
    End Property

    Public Overrides Sub ResetConnection()
        ' Requests share the connection group GroupName, so closing that group at each endpoint
        ' drops their pooled connections; a failure on one URI is ignored so the others still
        ' close.
        For Each u As String In {My.Settings.ApiUri, My.Settings.UploadUri, My.Settings.TokenUri}
            Try
                ServicePointManager.FindServicePoint(New Uri(u), Proxy).CloseConnectionGroup(GroupName)
            Catch ex As Exception
            End Try
        Next
        MyBase.ResetConnection()
    End Sub

#Region "Sign-in"
    Private ReadOnly Property ClientID As String
        Get
            Return If(String.IsNullOrEmpty(CustomClientID), DefaultClientID, CustomClientID)
        End Get
    End Property

    Private ReadOnly Property ClientSecret As String
        Get
            Return If(String.IsNullOrEmpty(CustomClientSecret), DefaultClientSecret, CustomClientSecret)
        End Get
    End Property

    Private Shared Function RedirectUri(port As Integer) As String
        Return "http://127.0.0.1:" & port.ToString & "/"
    End Function

    ''' <summary>The authorization URI for a loopback redirect to port, with a PKCE S256 challenge.</summary>
    Public Function CreateAuthUri(port As Integer, codechallenge As String, state As String) As String
        ' access_type=offline asks for a refresh token, and state comes back on the redirect so
        ' the caller can match it to this request.
        Return My.Settings.AuthorizeUri & "?client_id=" & UriUtil.OAuthEncode(ClientID) & "&redirect_uri=" & UriUtil.OAuthEncode(RedirectUri(port)) &
            "&response_type=code&scope=" & UriUtil.OAuthEncode("https://www.googleapis.com/auth/drive") & "&access_type=offline" &
            "&code_challenge=" & UriUtil.OAuthEncode(codechallenge) & "&code_challenge_method=S256&state=" & UriUtil.OAuthEncode(state)
    End Function

    ''' <summary>Returns {access token, refresh token}.</summary>
    Public Function GetAccessToken(code As String, port As Integer, codeverifier As String) As String()
        ' codeverifier must be the value whose S256 hash was passed as codechallenge to
        ' CreateAuthUri.
        Return TokenRequest("grant_type=authorization_code&code=" & UriUtil.FormUrlEncode(code) & "&redirect_uri=" & UriUtil.FormUrlEncode(RedirectUri(port)) &
                            "&code_verifier=" & UriUtil.FormUrlEncode(codeverifier))
    End Function

    ''' <summary>Returns {access token, refresh token}; the refresh token stays when none is sent.</summary>
    Public Function RefreshAccessToken() As String()
        ' Password holds the refresh token.
        Return TokenRequest("grant_type=refresh_token&refresh_token=" & UriUtil.FormUrlEncode(Password))
    End Function

    Private Function TokenRequest(form As String) As String()
        ' Client credentials are appended to every token form, whichever grant it is.
        form &= "&client_id=" & UriUtil.FormUrlEncode(ClientID) & "&client_secret=" & UriUtil.FormUrlEncode(ClientSecret)
        ' Sent without a bearer header, so Send never tries a token refresh for this call and a
        ' 401 here cannot recurse into RefreshAccessToken.
        Dim body As String = CallText("POST", My.Settings.TokenUri, form, Nothing, "application/x-www-form-urlencoded", False)
        Dim j As JsonObject = Parse(body)
        If String.IsNullOrEmpty(j("access_token").String) Then Throw New InvalidServerResponseException("No access token.", body)
        ' When the response has no refresh_token, the current Password is returned in its place,
        ' so the caller can always store element 1.
        Return {j("access_token").String, If(j("refresh_token").String, Password)}
    End Function

    ''' <summary>
    ''' Holds the about response as text: the raw body plus the user and quota values as sent, with
    ''' quotas kept as strings.
    ''' </summary>
    Public Class AccountInfo
        Public originalstring As String
        Public name As String
        Public email As String
        Public storageQuota_limit As String
        Public storageQuota_usageInDrive As String
        Public storageQuota_usageInDriveTrash As String
    End Class

    Public Function GetAccountInfo() As AccountInfo
        Dim r As New AccountInfo
        ' The raw body is kept in originalstring as well as parsed.
        r.originalstring = CallText("GET", My.Settings.ApiUri & "about?fields=user,storageQuota", Nothing, Nothing)
        Dim j As JsonObject = Parse(r.originalstring)
        r.name = j("user")("displayName").String
        r.email = j("user")("emailAddress").String
        r.storageQuota_limit = j("storageQuota")("limit").String
        r.storageQuota_usageInDrive = j("storageQuota")("usageInDrive").String
        r.storageQuota_usageInDriveTrash = j("storageQuota")("usageInDriveTrash").String
        Return r
    End Function

    ''' <summary>Lets anyone with the link read the item and returns the link.</summary>
    Public Function CreateSharedLink(id As ResourceId) As Uri
        Dim fid As String = IdOf(id)
        ' Adds an anyone-with-link reader permission, then reads webViewLink, which is the link
        ' returned.
        CallText("POST", My.Settings.ApiUri & "files/" & fid & "/permissions", "{""role"":""reader"",""type"":""anyone""}", id.Uri)
        Return New Uri(CallJson("GET", My.Settings.ApiUri & "files/" & fid & "?fields=webViewLink", Nothing, id.Uri)("webViewLink").String)
    End Function

    Public Sub DeleteSharedLink(id As ResourceId)
        ' Removes the permission whose id is anyoneWithLink.
        CallText("DELETE", My.Settings.ApiUri & "files/" & IdOf(id) & "/permissions/anyoneWithLink", Nothing, id.Uri)
    End Sub
#End Region

#Region "GetInfo/GetEntries"
    Public Overrides Function GetInfo(targeturi As Uri) As ResourceInfo
        ' Cuts the path from the URI and adds a slash; for googledrive:/a/b the /a/b is removed,
        ' leaving googledrive:/ as the root URI.
        Dim root As New Uri(targeturi.AbsoluteUri.Substring(0, targeturi.AbsoluteUri.Length - targeturi.AbsolutePath.Length) & "/")
        Dim info As ResourceInfo = ToInfo(CallJson("GET", My.Settings.ApiUri & "files/root?fields=" & Fields, Nothing, targeturi), root)
        ' One lookup per segment from the root, so a path of n names costs n+1 requests; escaped
        ' segments are unescaped, so my%20file looks up "my file".
        For Each seg As String In targeturi.AbsolutePath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
            info = GetInfo(info.Id, Uri.UnescapeDataString(seg))
        Next
        Return info
    End Function

    Public Overrides Function GetInfo(id As ResourceId) As ResourceInfo
        ' Without a cached Drive id the item is found by walking its path.
        If String.IsNullOrEmpty(id.Tag) Then Return GetInfo(id.Uri)
        Return ToInfo(CallJson("GET", My.Settings.ApiUri & "files/" & id.Tag & "?fields=" & Fields, Nothing, id.Uri), id.Uri)
    End Function

    Public Overrides Function GetInfo(parentid As ResourceId, name As String) As ResourceInfo
        ' Drive allows several items of one name in a folder; the first one listed is used.
        Dim r As List(Of ResourceInfo) = List(NameQuery(IdOf(parentid), name), parentid.Uri)
        If r.Count = 0 Then Throw New RemoteResourceNotFoundException(UriUtil.CombineName(parentid.Uri, name))
        Return r(0)
    End Function

    Public Overrides Function GetEntries(id As ResourceId) As ResourceInfo()
        ' Trashed items are excluded from the listing.
        Return List("'" & Quote(IdOf(id)) & "' in parents and trashed = false", id.Uri).ToArray
    End Function

    ''' <summary>Runs files?q= page by page; each item's URI is its name under parent.</summary>
    Private Function List(q As String, parent As Uri) As List(Of ResourceInfo)
        ' Pages of up to 1000 items are fetched until the response carries no nextPageToken.
        Dim r As New List(Of ResourceInfo)
        Dim token As String = Nothing
        Do
            Dim j As JsonObject = CallJson("GET", My.Settings.ApiUri & "files?pageSize=1000&fields=" & Uri.EscapeDataString("nextPageToken,files(" & Fields & ")") &
                                           "&q=" & Uri.EscapeDataString(q) & If(token Is Nothing, "", "&pageToken=" & Uri.EscapeDataString(token)), Nothing, parent)
            ' A page without a files array adds nothing instead of failing.
            For Each f As JsonObject In If(j("files").Array, New List(Of JsonObject))
                r.Add(ToInfo(f, UriUtil.CombineName(parent, f("name").String)))
            Next
            token = j("nextPageToken").String
        Loop While Not String.IsNullOrEmpty(token)
        Return r
    End Function

    Private Shared Function NameQuery(parent As String, name As String) As String
        Return "name = '" & Quote(name) & "' and '" & Quote(parent) & "' in parents and trashed = false"
    End Function

    Private Shared Function Quote(s As String) As String
        ' Backslashes are doubled before quotes are escaped, so the backslash added for a quote is
        ' not doubled again; O'Brien becomes O\'Brien.
        Return s.Replace("\", "\\").Replace("'", "\'")
    End Function

    Private Function IdOf(id As ResourceId) As String
        ' Uses the cached id in Tag when present, otherwise resolves the path through
        ' GetInfo(Uri).
        Return If(String.IsNullOrEmpty(id.Tag), GetInfo(id.Uri).Id.Tag, id.Tag)
    End Function

    Private Function ToInfo(f As JsonObject, target As Uri) As ResourceInfo
        ' Folders are recognised by their MIME type and get a trailing slash on their URI.
        Dim dir As Boolean = f("mimeType").String = FolderType
        If dir Then target = UriUtil.AddLastSlash(target)
        Dim size As Long = 0
        ' Folders carry no size, so the failed parse leaves 0.
        Long.TryParse(f("size").String, size)
        Dim info As New ResourceInfo(New ResourceId(target, f("id").String, Me), dir, size, f("modifiedTime").GetAsDateTime)
        info.CreationTime = f("createdTime").GetAsDateTime
        info.CanRename = True
        info.CanMove = True
        info.CanDelete = True
        info.CanSetInfo = True
        ' Only files can be copied; every item may be renamed, moved, deleted and updated.
        info.CanCopy = Not dir
        Dim attr As Integer
        ' Attributes are read only when UseProperty is on and appProperties holds a number, as
        ' PropJson writes it.
        If UseProperty AndAlso Integer.TryParse(f("appProperties")("attributes").String, attr) Then info.Attribute = CType(attr, FileAttributes)
        Return info
    End Function
#End Region

#Region "Operations"
    Public Overrides Function CreateCollection(parentid As ResourceId, name As String) As ReturnedInfo
        Dim target As Uri = UriUtil.CombineName(parentid.Uri, name)
        ' Creates the folder in one POST with its name, the folder MIME type and the parent's
        ' Drive id.
        Return ToInfo(CallJson("POST", My.Settings.ApiUri & "files?fields=" & Fields, "{""name"":" & JsonObject.EscapeString(name) &
                               ",""mimeType"":""" & FolderType & """,""parents"":[" & JsonObject.EscapeString(IdOf(parentid)) & "]}", target), target)
    End Function

    Public Overrides Sub Delete(id As ResourceId)
        If DontUseTrashBox Then
            ' Permanent removal; the Else branch only sets trashed so the item can be restored.
            CallText("DELETE", My.Settings.ApiUri & "files/" & IdOf(id), Nothing, id.Uri)
        Else
            CallText("PATCH", My.Settings.ApiUri & "files/" & IdOf(id), "{""trashed"":true}", id.Uri)
        End If
    End Sub

    Public Overrides Function Move(id As ResourceId, newparentid As ResourceId, newname As String, overwrite As Boolean) As ReturnedInfo
        Return Relocate(False, id, newparentid, newname, overwrite)
    End Function

    Public Overrides Function Copy(id As ResourceId, newparentid As ResourceId, newname As String, overwrite As Boolean) As ReturnedInfo
        Return Relocate(True, id, newparentid, newname, overwrite)
    End Function

    ''' <summary>
    ''' Moves (PATCH with addParents/removeParents and the name) or copies an item; a parent of
    ''' Nothing keeps it where it is. With overwrite, items of that name there are deleted first.
    ''' </summary>
    Private Function Relocate(copy As Boolean, id As ResourceId, newparentid As ResourceId, newname As String, overwrite As Boolean) As ReturnedInfo
        Dim fid As String = IdOf(id)
        ' All current parent ids joined by commas, for example "p1,p2".
        Dim olds As String = String.Join(",", CallJson("GET", My.Settings.ApiUri & "files/" & fid & "?fields=parents", Nothing, id.Uri)("parents").Array.Select(Function(p) p.String))
        ' With no new parent the item stays in its first current parent.
        Dim dest As String = If(newparentid Is Nothing, olds.Split(","c)(0), IdOf(newparentid))
        Dim parent As Uri = If(newparentid Is Nothing, UriUtil.GetParent(id.Uri), newparentid.Uri)
        ' No new name keeps the item's current name.
        If newname Is Nothing Then newname = UriUtil.GetLastName(id.Uri)
        If overwrite Then
            For Each f As ResourceInfo In List(NameQuery(dest, newname), parent)
                ' Existing items of the target name are removed first, except the item itself, so
                ' renaming onto its own name deletes nothing; Delete honours DontUseTrashBox.
                If f.Id.Tag <> fid Then Delete(f.Id)
            Next
        End If
        Dim body As String = "{""name"":" & JsonObject.EscapeString(newname)
        Dim target As Uri = UriUtil.CombineName(parent, newname)
        ' A copy is a POST to files/id/copy naming the destination parent; the item's ResourceId
        ' gives the URI used for errors.
        If copy Then Return ToInfo(CallJson("POST", My.Settings.ApiUri & "files/" & fid & "/copy?fields=" & Fields, body & ",""parents"":[" & JsonObject.EscapeString(dest) & "]}", id.Uri), target)
        Dim url As String = My.Settings.ApiUri & "files/" & fid & "?fields=" & Fields
        ' Parents change only when a new parent was given and differs from the joined list; all
        ' old parents are removed, so olds "p1,p2" and dest p3 give
        ' addParents=p3&removeParents=p1%2Cp2.
        If newparentid IsNot Nothing AndAlso dest <> olds Then url &= "&addParents=" & Uri.EscapeDataString(dest) & "&removeParents=" & Uri.EscapeDataString(olds)
        Return ToInfo(CallJson("PATCH", url, body & "}", id.Uri), target)
    End Function

    Public Overrides Function SetResourceInfo(info As ResourceInfo, original As ResourceInfo) As ReturnedInfo
        Dim prop As New ResourceProperties()
        ' Only changed values are copied into prop; PropJson sends no time at or before
        ' Date.MinValue and no negative attribute value.
        If info.LastModifiedTime <> original.LastModifiedTime Then prop.LastModifiedTime = info.LastModifiedTime
        If info.Attribute <> original.Attribute Then prop.Attributes = info.Attribute
        Return SetProperties(info.Id, prop)
    End Function

    Public Overrides Function SetProperties(id As ResourceId, prop As ResourceProperties) As ReturnedInfo
        ' TrimStart drops the leading comma of the first member, and an empty PropJson gives "{}".
        Return ToInfo(CallJson("PATCH", My.Settings.ApiUri & "files/" & IdOf(id) & "?fields=" & Fields, "{" & PropJson(prop).TrimStart(","c) & "}", id.Uri), id.Uri)
    End Function

    ''' <summary>The modified time, and with UseProperty the attributes, as JSON members each led by a comma.</summary>
    Private Function PropJson(prop As ResourceProperties) As String
        Dim s As String = ""
        If prop Is Nothing Then Return s
        ' Sent as UTC in RFC 3339 form with milliseconds and a Z suffix, formatted with the
        ' invariant culture.
        If prop.LastModifiedTime > Date.MinValue Then s &= ",""modifiedTime"":""" & prop.LastModifiedTime.ToUniversalTime.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", Globalization.CultureInfo.InvariantCulture) & """"
        ' Attributes are stored as a decimal string in appProperties, the form ToInfo parses back.
        If UseProperty AndAlso CInt(prop.Attributes) >= 0 Then s &= ",""appProperties"":{""attributes"":""" & CInt(prop.Attributes).ToString & """}"
        Return s
    End Function
#End Region

#Region "Read/Write"
    Public Overrides Function OpenRead(id As ResourceId, ByRef start As Long, ByRef length As Long) As Stream
        ' start and length go to Send as a Range request, and are ByRef so the caller learns the
        ' span actually returned.
        Dim res As HttpWebResponse = Send("GET", My.Settings.ApiUri & "files/" & IdOf(id) & "?alt=media", Nothing, Nothing, id.Uri, True, start, length)
        Try
            If res.StatusCode = HttpStatusCode.PartialContent Then
                ' A 206 answer states its span in Content-Range, which overwrites start and
                ' length.
                ParseContentRange(res.Headers(HttpResponseHeader.ContentRange), start, length)
            Else
                ' Any other success returns the whole file, so the span is reset to begin at 0
                ' with the response's length.
                start = 0
                length = res.ContentLength
            End If
            Return New PartialStream(res.GetResponseStream, length)
        Catch
            ' The response is closed before rethrowing so its connection is not left open.
            res.Close()
            Throw
        End Try
    End Function

    Public Overrides Function OpenWrite(parentid As ResourceId, name As String, length As Long, prop As ResourceProperties) As Stream
        ' Resumable upload whose metadata carries the name, the parent id and the optional time
        ' and attributes.
        Return OpenUpload("POST", My.Settings.UploadUri & "files?uploadType=resumable&fields=" & Fields, "{""name"":" & JsonObject.EscapeString(name) &
                          ",""parents"":[" & JsonObject.EscapeString(IdOf(parentid)) & "]" & PropJson(prop) & "}", length, UriUtil.CombineName(parentid.Uri, name))
    End Function

    Public Overrides Function OpenWriteOver(id As ResourceId, length As Long) As Stream
        Return OpenWriteOver(id, length, Nothing)
    End Function

    Public Overrides Function OpenWriteOver(id As ResourceId, length As Long, prop As ResourceProperties) As Stream
        ' Updates the content of an existing item; with no properties the metadata is "{}".
        Return OpenUpload("PATCH", My.Settings.UploadUri & "files/" & IdOf(id) & "?uploadType=resumable&fields=" & Fields, "{" & PropJson(prop).TrimStart(","c) & "}", length, id.Uri)
    End Function

    Public Overrides Function OpenWriteResume(id As ResourceId, ByRef start As Long, ByRef length As Long) As Stream
        Throw New NotSupportedException
    End Function

    ''' <summary>
    ''' Opens a resumable upload session with the metadata, then returns the body stream of the PUT
    ''' to the session URI; closing it reads the new item (checking its MD5 unless DontCheckHash).
    ''' </summary>
    Private Function OpenUpload(method As String, url As String, meta As String, length As Long, target As Uri) As Stream
        Dim session As String
        ' The first request carries only the metadata; the session URI comes back in the Location
        ' header.
        Using res As HttpWebResponse = Send(method, url, Encoding.UTF8.GetBytes(meta), JsonType, target, True)
            session = res.Headers(HttpResponseHeader.Location)
        End Using
        If String.IsNullOrEmpty(session) Then Throw New InvalidServerResponseException("No upload session URI.")
        Dim req As HttpWebRequest = CreateRequest("PUT", session, True)
        ' With buffering off, data written to the stream goes straight to the network, which needs
        ' either a known length or chunked sending.
        req.AllowWriteStreamBuffering = False
        ' A negative length means the size is unknown, so the body is sent chunked.
        If length >= 0 Then req.ContentLength = length Else req.SendChunked = True
        Dim st As Stream
        Try
            st = req.GetRequestStream
        Catch ex As WebException
            Throw HttpHelper.MapException(ToSimple(ex), target)
        End Try
        Dim hash As HashWriteStream = Nothing
        If Not DontCheckHash Then
            ' The MD5 stream sees every byte on its way to the request, so its hash matches what
            ' was uploaded.
            hash = New HashWriteStream(System.Security.Cryptography.MD5.Create, st)
            st = hash
        End If
        Dim ret As New CloseNotifyStream(st)
        ' Layout shared with Upload_Closed and CloseWrite: request, hash stream or Nothing, target
        ' URI, and a slot for the resulting info.
        ret.Tag = New Object() {req, hash, target, Nothing}
        AddHandler ret.CloseEvent, AddressOf Upload_Closed
        Return ret
    End Function

    Private Sub Upload_Closed(sender As Object, e As EventArgs)
        ' Runs when the upload stream is closed: reads the final response, checks the MD5 and
        ' stores the info in slot 3.
        Dim t As Object() = CType(CType(sender, CloseNotifyStream).Tag, Object())
        Dim hash As HashWriteStream = CType(t(1), HashWriteStream)
        Dim j As JsonObject
        Try
            Using res As HttpWebResponse = GetResponse(CType(t(0), HttpWebRequest))
                j = Parse(ReadText(res))
            End Using
        Catch ex As WebException
            Throw HttpHelper.MapException(ToSimple(ex), CType(t(2), Uri))
        End Try
        ' The check runs only when the server sent md5Checksum; the hash bytes are turned into
        ' lowercase hex, so "AB-CD" becomes "abcd".
        If hash IsNot Nothing AndAlso j("md5Checksum").String IsNot Nothing AndAlso
            j("md5Checksum").String <> BitConverter.ToString(hash.Hash).Replace("-", "").ToLowerInvariant Then Throw New HashMismatchException
        t(3) = ToInfo(j, CType(t(2), Uri))
    End Sub

    Public Overrides Function CloseWrite(st As Stream) As ReturnedInfo
        ' Closing raises Upload_Closed, which fills slot 3, so the slot must be read only after
        ' Close; st must be a stream from OpenUpload.
        st.Close()
        Return CType(CType(CType(st, CloseNotifyStream).Tag, Object())(3), ReturnedInfo)
    End Function
#End Region

#Region "Lock"
    Public Overrides Function GetLock(id As ResourceId, owner As String, timeoutseconds As Integer, scope As FsBase.LockScope) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub ReleaseLock(id As ResourceId, locktoken As String)
        Throw New NotImplementedException()
    End Sub
#End Region

#Region "HTTP"
    Private Function CreateRequest(method As String, url As String, auth As Boolean) As HttpWebRequest
        Dim req As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        req.Method = method
        req.UserAgent = ClientName
        req.Proxy = Proxy
        req.Timeout = ConnectTimeout
        req.ReadWriteTimeout = ReadWriteTimeout
        req.ConnectionGroupName = GroupName
        req.Accept = "application/json, */*"
        ' UserName is read each time a request is built, so a resend after a refresh uses whatever
        ' UserName then holds.
        If auth Then req.Headers(HttpRequestHeader.Authorization) = "Bearer " & UserName
        OnLogMessage("> " & method & " " & url)
        Return req
    End Function

    ''' <summary>
    ''' Sends one request and returns its response. A 401 refreshes the access token once through
    ''' the setting and sends again; start/length ask for a byte range.
    ''' </summary>
    Private Function Send(method As String, url As String, body As Byte(), contenttype As String, target As Uri, auth As Boolean, Optional start As Long = 0, Optional length As Long = -1) As HttpWebResponse
        ' Allows at most one token refresh per call.
        Dim refreshed As Boolean = False
        Do
            Dim req As HttpWebRequest = CreateRequest(method, url, auth)
            If length >= 0 Then
                ' A known length asks for an inclusive byte range; start 100 and length 50 give
                ' bytes=100-149.
                req.AddRange(start, start + length - 1)
            ElseIf start > 0 Then
                ' Without a length the range runs from start to the end of the file.
                req.AddRange(start)
            Else
                ' Decompression is requested only when no range is asked for.
                req.AutomaticDecompression = If(DontRequestGzip, DecompressionMethods.None, DecompressionMethods.GZip) Or If(DontRequestDeflate, DecompressionMethods.None, DecompressionMethods.Deflate)
            End If
            Try
                If body IsNot Nothing Then
                    req.ContentType = contenttype
                    req.ContentLength = body.Length
                    Using st As Stream = req.GetRequestStream
                        st.Write(body, 0, body.Length)
                    End Using
                End If
                Return GetResponse(req)
            Catch wex As WebException
                Dim ex As SimpleWebException = ToSimple(wex)
                ' A broken keep-alive connection sends the same request again without using up the
                ' refresh.
                If ex.Status = WebExceptionStatus.KeepAliveFailure Then Continue Do
                If ex.StatusCode = 401 AndAlso auth AndAlso Not refreshed Then
                    refreshed = True
                    Try
                        ' A failed refresh is reported as unauthorized, carrying the original 401.
                        CType(ConnectionSetting, GoogledriveConnectionSetting).RefreshAccessToken()
                    Catch ex2 As Exception
                        Throw New UnauthorizedException(ex, True)
                    End Try
                    Continue Do
                End If
                ' Other failures become file system exceptions named by target, or by the request
                ' URL when no target is given.
                Throw HttpHelper.MapException(ex, If(target, New Uri(url)))
            End Try
        Loop
    End Function

    Private Function GetResponse(req As HttpWebRequest) As HttpWebResponse
        Dim res As HttpWebResponse = CType(req.GetResponse, HttpWebResponse)
        OnLogMessage("< " & CInt(res.StatusCode).ToString & " " & res.StatusDescription)
        Return res
    End Function

    Private Function ToSimple(ex As WebException) As SimpleWebException
        Dim body As String = Nothing
        ' The error body is read for the exception's text and the response closed so its
        ' connection is released; a failure to read the body is ignored.
        Dim res As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)
        If res Is Nothing Then
            OnLogMessage("< " & ex.Message)
        Else
            OnLogMessage("< " & CInt(res.StatusCode).ToString & " " & res.StatusDescription)
            Try
                body = ReadText(res)
            Catch ex2 As Exception
            End Try
            res.Close()
        End If
        Return New SimpleWebException(ex, body)
    End Function

    Private Shared Function ReadText(res As HttpWebResponse) As String
        Using sr As New StreamReader(res.GetResponseStream, Encoding.UTF8)
            Return sr.ReadToEnd
        End Using
    End Function

    ''' <summary>
    ''' JSON body and bearer auth by default; TokenRequest overrides both.
    ''' </summary>
    Private Function CallText(method As String, url As String, body As String, target As Uri, Optional contenttype As String = JsonType, Optional auth As Boolean = True) As String
        Using res As HttpWebResponse = Send(method, url, If(body Is Nothing, Nothing, Encoding.UTF8.GetBytes(body)), contenttype, target, auth)
            Return ReadText(res)
        End Using
    End Function

    Private Function CallJson(method As String, url As String, body As String, target As Uri) As JsonObject
        Return Parse(CallText(method, url, body, target))
    End Function

    Private Shared Function Parse(s As String) As JsonObject
        Dim j As JsonObject = JsonObject.ReadJson(s)
        ' Only a top-level JSON object is accepted; arrays, scalars and unparsable text raise
        ' InvalidServerResponseException carrying the raw text.
        If j Is Nothing OrElse j.Type <> JsonObject.JsonType.Hash Then Throw New InvalidServerResponseException("Invalid JSON response.", s)
        Return j
    End Function
#End Region
End Class
