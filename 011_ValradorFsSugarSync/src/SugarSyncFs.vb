Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports Valrador.Fs

''' <summary>
''' FsBase over the SugarSync XML API, addressed by "sugarsync:" URIs. The root lists the user's
''' sync folders; each ResourceId carries the item's ref (its URL) in its Tag. Password holds the
''' refresh token, the setting's AccessToken the access token.
''' </summary>
Public Class SugarSyncFs
    Inherits WebApiFsBase

    ''' <summary>
    ''' The constructor of SugarSyncConnectionSetting registers this scheme with default port 443.
    ''' </summary>
    Public Shared ReadOnly Scheme As String = "sugarsync"
    Public Const ApplicationId As String = "YOUR_APPLICATION_ID"
    Public Const AccessKeyId As String = "YOUR_ACCESS_KEY"
    Public Const PrivateAccessKey As String = "YOUR_PRIVATE_ACCESS_KEY"
    Private Const XmlContentType As String = "application/xml; charset=UTF-8"
    ''' <summary>
    ''' The most entries asked for per listing request; GetEntries keeps paging while the server
    ''' reports more.
    ''' </summary>
    Private Const PageSize As Integer = 500

    ''' <summary>
    ''' Address of the user's sync-folder list, cached per client by GetAccountInfo and used to list
    ''' the root.
    ''' </summary>
    Private pSyncFolders As String

    Public Sub New(setting As SugarSyncConnectionSetting)
        MyBase.New(setting, "application/xml, */*", "authorization", "location")
    End Sub

    Public Shadows ReadOnly Property ConnectionSetting As SugarSyncConnectionSetting
        Get
            Return DirectCast(MyBase.ConnectionSetting, SugarSyncConnectionSetting)
        End Get
    End Property

    Public Overrides ReadOnly Property Ability As FsAbility
        Get
            ' The Copy bit is masked out to match Copy, which always throws NotSupportedException.
            Return (FsAbility.AdvancedFs Or FsAbility.PartialRead) And Not FsAbility.Copy
        End Get
    End Property

#Region "Authorization"
    Protected Overrides ReadOnly Property Authorization As String
        Get
            ' Sent as is in each authorized request; it is Nothing until the first renewal.
            Return ConnectionSetting.AccessToken
        End Get
    End Property

    Protected Overrides Sub RenewAccessToken()
        ' Renewal goes through the shared setting, so all clients built from one setting share a
        ' single access token and its 10-second throttle.
        ConnectionSetting.RefreshAccessToken()
    End Sub

    ''' <summary>Trades the user's name and password for a refresh token.</summary>
    Public Function GetRefreshToken(username As String, password As String) As String
        Dim body As XElement = <appAuthorization>
                                   <username><%= username %></username>
                                   <password><%= password %></password>
                                   <application><%= ApplicationId %></application>
                                   <accessKeyId><%= AccessKeyId %></accessKeyId>
                                   <privateAccessKey><%= PrivateAccessKey %></privateAccessKey>
                               </appAuthorization>
        ' Sent without an access token, since none exists yet; the refresh token comes back as the
        ' answer's Location header.
        Return PostForLocation(Api("app-authorization"), body, False, BaseUri)
    End Function

    ''' <summary>Trades the refresh token (Password) for an access token.</summary>
    Public Function GetAccessToken() As String
        Dim body As XElement = <tokenAuthRequest>
                                   <accessKeyId><%= AccessKeyId %></accessKeyId>
                                   <privateAccessKey><%= PrivateAccessKey %></privateAccessKey>
                                   <refreshToken><%= Password %></refreshToken>
                               </tokenAuthRequest>
        ' The access token also comes back as a Location; Password here is the refresh token
        ' stored by DoAuthorization.
        Return PostForLocation(Api("authorization"), body, False, BaseUri)
    End Function

    Public Class AccountInfo
        Public username As String
        Public nickname As String
        Public quota_limit As Long
        Public quota_usage As Long
        Public syncfolders As String
        Public magicBriefcase As String
    End Class

    Public Function GetAccountInfo() As AccountInfo
        Dim x As XElement = CallXml("GET", Api("user"), Nothing, BaseUri)
        ' Missing quota elements read as "0", so their values become 0 rather than failing the
        ' conversion.
        Dim info As New AccountInfo With {.username = x.<username>.Value, .nickname = x.<nickname>.Value,
                                          .quota_limit = CLng(If(x.<quota>.<limit>.Value, "0")), .quota_usage = CLng(If(x.<quota>.<usage>.Value, "0")),
                                          .syncfolders = x.<syncfolders>.Value, .magicBriefcase = x.<magicBriefcase>.Value}
        ' A user without a syncfolders address is refused, because the root listing is read from
        ' it.
        If info.syncfolders Is Nothing Then Throw New InvalidServerResponseException("Server response is invalid.")
        pSyncFolders = info.syncfolders
        Return info
    End Function
#End Region

#Region "GetInfo/GetEntries"
    ''' <summary>Walks from the root, listing each folder on the path.</summary>
    Public Overrides Function GetInfo(targeturi As Uri) As ResourceInfo
        ' Walks the path from a synthetic root (ref "", always a folder), listing each folder in
        ' turn. For example, "sugarsync:/Docs/a%20b.txt" lists the root to find "Docs", then lists
        ' Docs to find "a b.txt"; each segment costs at least one listing.
        Dim root As New Uri(Scheme & ":/")
        Dim info As ResourceInfo = MakeInfo(root, "", True, 0, Date.MinValue)
        For Each name As String In targeturi.AbsolutePath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
            ' A further segment after a file means the path cannot exist.
            If Not info.IsCollection Then Throw New RemoteResourceNotFoundException(targeturi)
            name = Uri.UnescapeDataString(name)
            ' Names are compared after unescaping; if two entries share a name, the first one
            ' listed wins.
            info = GetEntries(info.Id).FirstOrDefault(Function(e) UriUtil.GetLastName(e.Id.Uri) = name)
            If info Is Nothing Then Throw New RemoteResourceNotFoundException(targeturi)
        Next
        Return info
    End Function

    Public Overrides Function GetInfo(id As ResourceId) As ResourceInfo
        ' Without a ref, the item is found by walking its path.
        If id.Tag = "" Then Return GetInfo(id.Uri)
        Dim x As XElement = CallXml("GET", New Uri(id.Tag), Nothing, id.Uri)
        ' The root element's name tells a file from a folder. A file reports its size and
        ' modification time; a folder gets a trailing slash and its creation time.
        If x.Name.LocalName = "file" Then
            Return MakeInfo(id.Uri, id.Tag, False, CLng(x.<size>.Value), ParseTime(x.<lastModified>.Value))
        End If
        Return MakeInfo(UriUtil.AddLastSlash(id.Uri), id.Tag, True, 0, ParseTime(x.<timeCreated>.Value))
    End Function

    ''' <summary>Reads the folder's contents (the root: the sync folders) page by page.</summary>
    Public Overrides Function GetEntries(id As ResourceId) As ResourceInfo()
        ' An empty ref means the root, whose entries are the sync folders; any other folder is
        ' listed through its "/contents" address.
        Dim folder As String = GetRef(id)
        Dim contents As String = If(folder = "", SyncFolders(), folder & "/contents")
        Dim parent As Uri = UriUtil.AddLastSlash(id.Uri)
        Dim result As New List(Of ResourceInfo)
        Dim start As Integer = 0
        Do
            ' Appends with "&" when the address already has a query. With PageSize 500, the first
            ' request asks for start=0&max=500; after a page of 500 with hasMore="true", the next
            ' asks for start=500.
            Dim page As XElement = CallXml("GET", New Uri(contents & If(contents.Contains("?"), "&", "?") & "start=" & start.ToString & "&max=" & PageSize.ToString), Nothing, id.Uri)
            result.AddRange(ParseContents(page, parent))
            ' Counts every child element, including those ParseContents skips, so the offset keeps
            ' to the server's positions.
            Dim count As Integer = page.Elements.Count
            start += count
            ' An empty page also ends the loop, so a page that claims more but returns nothing
            ' cannot loop forever.
            If count = 0 OrElse page.@hasMore <> "true" Then Return result.ToArray
        Loop
    End Function

    ''' <summary>The folders and files of one collectionContents page, as entries under parent.</summary>
    Friend Function ParseContents(page As XElement, parent As Uri) As List(Of ResourceInfo)
        Dim result As New List(Of ResourceInfo)
        For Each e As XElement In page.Elements
            Dim name As String = e.<displayName>.Value
            ' Folders get a trailing slash with no size or time; elements other than collection
            ' and file are ignored.
            If e.Name.LocalName = "collection" Then
                result.Add(MakeInfo(UriUtil.AddLastSlash(UriUtil.CombineName(parent, name)), e.<ref>.Value, True, 0, Date.MinValue))
            ElseIf e.Name.LocalName = "file" Then
                result.Add(MakeInfo(UriUtil.CombineName(parent, name), e.<ref>.Value, False, CLng(e.<size>.Value), ParseTime(e.<lastModified>.Value)))
            End If
        Next
        Return result
    End Function
#End Region

#Region "Operations"
    Public Overrides Function CreateCollection(parentid As ResourceId, name As String) As ReturnedInfo
        ' The new folder's URI is built locally under the parent. Its ref is the Location returned
        ' by the POST to the parent's ref, and its time is the local clock.
        Dim target As Uri = UriUtil.AddLastSlash(UriUtil.CombineName(UriUtil.AddLastSlash(parentid.Uri), name))
        Dim ref As String = PostForLocation(New Uri(GetFolderRef(parentid)), <folder><displayName><%= name %></displayName></folder>, True, target)
        Return MakeInfo(target, ref, True, 0, Date.Now)
    End Function

    Public Overrides Sub Delete(id As ResourceId)
        ' The response is closed at once; only success matters.
        Send("DELETE", New Uri(GetRef(id)), Nothing, True, id.Uri).Close()
    End Sub

    ''' <summary>
    ''' Renames (newname) and/or moves (newparentid) the item; the item keeps its ref. SugarSync
    ''' cannot replace an existing item, so overwrite is not supported.
    ''' </summary>
    Public Overrides Function Move(id As ResourceId, newparentid As ResourceId, newname As String, overwrite As Boolean) As ReturnedInfo
        ' Refused before any request is sent.
        If overwrite Then Throw New NotSupportedException("cannot overwrite")
        ' A move without a new name keeps the current name.
        If newname Is Nothing Then newname = UriUtil.GetLastName(id.Uri)
        Dim ref As String = GetRef(id)
        ' The element name must match the item's kind. displayName is always sent, and a parent
        ' only when moving.
        Dim body As New XElement(If(id.IsCollection, "folder", "file"), <displayName><%= newname %></displayName>)
        If newparentid IsNot Nothing Then body.Add(<parent><%= GetFolderRef(newparentid) %></parent>)
        ' The new URI is computed locally: under the old parent when only renaming, under the new
        ' parent otherwise.
        Dim parenturi As Uri = If(newparentid Is Nothing, UriUtil.GetParent(id.Uri), newparentid.Uri)
        Dim target As Uri = UriUtil.CombineName(UriUtil.AddLastSlash(parenturi), newname)
        If id.IsCollection Then target = UriUtil.AddLastSlash(target)
        Send("PUT", New Uri(ref), body, True, target).Close()
        ' The returned id reuses the old ref, since moving keeps it.
        Return New ResourceId(target, ref, Me)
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

#Region "Read/Write"
    ''' <summary>On return, start and length describe the bytes delivered; length -1 means unknown.</summary>
    Public Overrides Function OpenRead(id As ResourceId, ByRef start As Long, ByRef length As Long) As Stream
        ' A negative start means the last length bytes, so length must then be given. A negative
        ' length means up to the end, and zero is refused.
        If start < 0 AndAlso length < 0 Then Throw New ArgumentOutOfRangeException("start")
        If length = 0 Then Throw New ArgumentOutOfRangeException("length")
        Dim s As Long = start, l As Long = length
        ' Only start 0 with a negative length fetches the whole file without a Range header.
        Dim ranged As Boolean = start <> 0 OrElse length >= 0
        Dim res As HttpWebResponse = Send("GET", New Uri(GetRef(id) & "/data"), Nothing, True, id.Uri,
            Sub(req As HttpWebRequest)
                req.Accept = "*/*"
                If Not ranged Then Return
                ' Compression is not requested for ranges, so offsets count the stored bytes.
                req.Headers.Remove(HttpRequestHeader.AcceptEncoding)
                If s < 0 Then
                    ' For example, start -1 with length 200 sends "bytes=-200"; start 100 with
                    ' length -1 sends "bytes=100-"; start 100 with length 50 sends
                    ' "bytes=100-149".
                    req.AddRange(-l)
                ElseIf l < 0 Then
                    req.AddRange(s)
                Else
                    req.AddRange(s, s + l - 1)
                End If
            End Sub)
        Try
            If res.Headers(HttpResponseHeader.ContentRange) IsNot Nothing Then
                ' start and length are rewritten from what the server actually sent.
                ParseContentRange(res.Headers(HttpResponseHeader.ContentRange), start, length, True)
            ElseIf res.StatusCode = HttpStatusCode.PartialContent Then
                Throw New InvalidServerResponseException("""206 Partial Content"" MUST contain Content-Range Header.")
            Else
                ' The server ignored the range and sent the whole file, so start is 0. length is
                ' the Content-Length, or -1 when the response has none.
                start = 0
                length = res.ContentLength
            End If
            ' With an encoded body, the length of the decoded data is unknown.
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

    ''' <summary>Creates the file (name and media type), then opens the upload of its data.</summary>
    Public Overrides Function OpenWrite(parentid As ResourceId, name As String, length As Long, prop As ResourceProperties) As Stream
        ' Works in two steps. The POST creates the file entry with its name and a media type
        ' guessed from the extension, and returns its ref as Location. The data upload to that ref
        ' is then opened.
        Dim target As Uri = UriUtil.CombineName(UriUtil.AddLastSlash(parentid.Uri), name)
        Dim body As XElement = <file>
                                   <displayName><%= name %></displayName>
                                   <mediaType><%= System.Web.MimeMapping.GetMimeMapping(name) %></mediaType>
                               </file>
        Return InnerOpenWrite(New ResourceId(target, PostForLocation(New Uri(GetFolderRef(parentid)), body, True, target), Me), length)
    End Function

    Public Overrides Function OpenWriteOver(id As ResourceId, length As Long) As Stream
        ' Writes new data over the existing file under its current ref.
        Return InnerOpenWrite(New ResourceId(id.Uri, GetRef(id), Me), length)
    End Function

    Public Overrides Function OpenWriteResume(id As ResourceId, ByRef start As Long, ByRef length As Long) As Stream
        Throw New NotSupportedException
    End Function

    ''' <summary>
    ''' Opens a PUT of the file's data. The caller writes the bytes; closing the stream reads the
    ''' answer and the file's info, which CloseWrite returns.
    ''' </summary>
    Private Function InnerOpenWrite(id As ResourceId, length As Long) As Stream
        Dim req As HttpWebRequest
        Dim reqst As Stream
        Do
            req = CreateRequest("PUT", New Uri(id.Tag & "/data"), True)
            req.ContentType = "application/octet-stream"
            ' With buffering off, the bytes stream straight out, so the length must be known
            ' beforehand; otherwise (length -1) chunked encoding is used.
            req.AllowWriteStreamBuffering = False
            If length >= 0 Then
                req.ContentLength = length
            Else
                req.SendChunked = True
            End If
            Try
                reqst = Http.GetRequestStream(req)
                Exit Do
            Catch ex As SimpleWebException
                ' A failed keep-alive connection is retried with a new request; other errors are
                ' mapped to the target's URI.
                If ex.Status = WebExceptionStatus.KeepAliveFailure Then Continue Do
                Throw HttpHelper.MapException(ex, id.Uri)
            End Try
        Loop
        Dim cns As New CloseNotifyStream(reqst)
        ' Slots: 0 is the request, 1 the file id, and 2 the file info, filled when the stream
        ' closes.
        cns.Tag = New Object() {req, id, Nothing}
        AddHandler cns.CloseEvent, AddressOf WriteStream_Closed
        Return cns
    End Function

    ''' <summary>
    ''' Runs when the caller closes the upload stream: it reads the response that completes the PUT,
    ''' then re-reads the file's info for CloseWrite. An HTTP error is thrown out of Close.
    ''' </summary>
    Private Sub WriteStream_Closed(sender As Object, e As EventArgs)
        Dim tag() As Object = DirectCast(DirectCast(sender, CloseNotifyStream).Tag, Object())
        Dim id As ResourceId = DirectCast(tag(1), ResourceId)
        Try
            Http.GetResponse(DirectCast(tag(0), HttpWebRequest)).Close()
        Catch ex As SimpleWebException
            Throw HttpHelper.MapException(ex, id.Uri)
        End Try
        tag(2) = GetInfo(id)
    End Sub

    Public Overrides Function CloseWrite(st As Stream) As ReturnedInfo
        st.Close()
        ' Returns the info that WriteStream_Closed stored in slot 2 during Close.
        Return DirectCast(DirectCast(st, CloseNotifyStream).Tag, Object())(2)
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
        ' Plain string joining, so the configured ApiUri must end with "/" for a name such as
        ' "user" to become a path segment.
        Return New Uri(My.Settings.ApiUri & relative)
    End Function

    ''' <summary>The syncfolders address from the user's info.</summary>
    Private Function SyncFolders() As String
        ' Fetched once per client; later calls use the cached address.
        If pSyncFolders Is Nothing Then GetAccountInfo()
        Return pSyncFolders
    End Function

    ''' <summary>The item's ref; "" for the root.</summary>
    Private Function GetRef(id As ResourceId) As String
        ' A stored ref is used directly, and the root has none; any other id costs a path walk.
        If id.Tag <> "" Then Return id.Tag
        If UriUtil.IsRoot(id.Uri) Then Return ""
        Return GetInfo(id.Uri).Id.Tag
    End Function

    ''' <summary>The ref of a folder to create in: the root holds only the sync folders.</summary>
    Private Function GetFolderRef(id As ResourceId) As String
        Dim ref As String = GetRef(id)
        ' Sync folders cannot be created or uploaded at the root level.
        If ref = "" Then Throw New NotSupportedException("The root holds only the sync folders.")
        Return ref
    End Function

    Private Function MakeInfo(target As Uri, ref As String, isdir As Boolean, size As Long, modified As Date) As ResourceInfo
        Dim ri As New ResourceInfo(New ResourceId(target, ref, Me), isdir, size, modified)
        ' An empty ref marks the root, which cannot be renamed, moved or deleted.
        Dim notroot As Boolean = ref <> ""
        ri.CanRename = notroot
        ri.CanMove = notroot
        ri.CanDelete = notroot
        Return ri
    End Function

    Private Shared Function ParseTime(s As String) As Date
        ' A missing time becomes MinValue; present times are parsed with the invariant culture.
        If s Is Nothing Then Return Date.MinValue
        Return Date.Parse(s, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>POSTs the XML body and returns the Location of what it created.</summary>
    Private Function PostForLocation(uri As Uri, body As XElement, auth As Boolean, target As Uri) As String
        ' The response is disposed once its Location has been read.
        Using res As HttpWebResponse = Send("POST", uri, body, auth, target)
            Dim location As String = res.Headers(HttpResponseHeader.Location)
            If String.IsNullOrEmpty(location) Then Throw New InvalidServerResponseException("Server response has no Location.")
            Return location
        End Using
    End Function

    ''' <summary>
    ''' The whole body is read and the response closed before parsing; unparsable text is kept in
    ''' the InvalidServerResponseException.
    ''' </summary>
    Private Function CallXml(method As String, uri As Uri, body As XElement, target As Uri) As XElement
        Dim text As String
        Using res As HttpWebResponse = Send(method, uri, body, True, target)
            text = ReadBody(res)
        End Using
        Try
            Return XElement.Parse(text)
        Catch ex As Xml.XmlException
            Throw New InvalidServerResponseException("Server response is invalid.", text)
        End Try
    End Function

    ''' <summary>
    ''' Sends one request (with the access token when auth is set, getting one first when there is
    ''' none). A 401 gets a new access token once and sends again; when the refresh token is
    ''' refused, UnauthorizedException. Errors name target.
    ''' </summary>
    Private Shadows Function Send(method As String, uri As Uri, body As XElement, auth As Boolean, target As Uri,
                          Optional prepare As Action(Of HttpWebRequest) = Nothing) As HttpWebResponse
        ' Serialized once, without formatting and with a UTF-8 declaration matching
        ' XmlContentType, so a retry resends identical bytes.
        Dim data() As Byte = If(body Is Nothing, Nothing, Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""UTF-8""?>" & body.ToString(SaveOptions.DisableFormatting)))
        Dim refreshed As Boolean = False
        ' With no token yet, one is fetched first and the call counts as refreshed, so a 401 then
        ' is not retried.
        If auth AndAlso ConnectionSetting.AccessToken Is Nothing Then
            RenewAccessToken()
            refreshed = True
        End If
        Do
            Dim req As HttpWebRequest = CreateRequest(method, uri, auth)
            If prepare IsNot Nothing Then prepare(req)
            Try
                If data IsNot Nothing Then
                    req.ContentType = XmlContentType
                    req.ContentLength = data.Length
                    Using st As Stream = Http.GetRequestStream(req)
                        st.Write(data, 0, data.Length)
                    End Using
                End If
                Return Http.GetResponse(req)
            Catch ex As SimpleWebException
                ' A failed keep-alive connection is retried and does not use up the 401 retry.
                If ex.Status = WebExceptionStatus.KeepAliveFailure Then Continue Do
                ' At most one renewal per call: a second 401, or any other error, is mapped to an
                ' exception naming target.
                If ex.StatusCode = 401 AndAlso auth AndAlso Not refreshed Then
                    refreshed = True
                    RenewAccessToken()
                    Continue Do
                End If
                Throw HttpHelper.MapException(ex, target)
            End Try
        Loop
    End Function
#End Region

End Class
