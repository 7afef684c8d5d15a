Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Security
Imports System.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Xml

''' <summary>
''' WebDAV (RFC 4918) over HttpWebRequest. Times and attributes are the
''' urn:schemas-microsoft-com: Win32* properties, set with PROPPATCH.
''' </summary>
Public Class WebdavFs
    Inherits FsBase

    ''' <summary>
    ''' Property keys are the namespace URI joined directly to the local name, as ParseMultistatus
    ''' builds them. Adding "Win32CreationTime" to this prefix gives the same key the server's
    ''' property produces.
    ''' </summary>
    Private Const MsNamespace As String = "urn:schemas-microsoft-com:"

    ''' <summary>
    ''' Nothing means a direct connection. The same value is also passed to
    ''' ServicePointManager.FindServicePoint, so proxied and direct requests use different service
    ''' points.
    ''' </summary>
    Public Proxy As IWebProxy
    Public ReadWriteTimeout As Integer = 10000
    Public ConnectTimeout As Integer = 10000
    Public UsePreAuthentication_Basic As Boolean
    Public UsePreAuthentication_WSSE As Boolean
    Public UseDefaultCredential As Boolean
    ''' <summary>
    ''' An empty array offers the credential to every scheme. Otherwise GetCredentials registers it
    ''' only for the names listed here.
    ''' </summary>
    Public AuthModules As String() = New String() {}
    ''' <summary>
    ''' URIs are kept internally in UTF-8 percent-encoding. ToRequestUri converts them to this
    ''' encoding only when sending, and ParseMultistatus converts hrefs back from
    ''' URIResponseEncoding.
    ''' </summary>
    Public URIRequestEncoding As Encoding = Encoding.UTF8
    Public URIResponseEncoding As Encoding = Encoding.UTF8
    ''' <summary>
    ''' Sets the bytes used for "user:password" in the preemptive Basic header and for the WSSE
    ''' token.
    ''' </summary>
    Public CredentialEncoding As Encoding = Encoding.UTF8
    Public DontRequestGzip As Boolean
    Public DontRequestDeflate As Boolean
    Public RequestTranslatef As Boolean
    Public DontExpect100 As Boolean
    ''' <summary>本来のPUTの前に空のPUTを送り、認証を済ませておく</summary>
    Public SendEmptyPUT As Boolean
    Public DontUpdateProperty As Boolean
    ''' <summary>
    ''' CopyMove turns this on for the rest of the instance's life after a server rejects a
    ''' path-only Destination with 400.
    ''' </summary>
    Public UseFullUriInDestinationHeader As Boolean
    Public DontVerifyContentRange As Boolean
    ''' <summary>
    ''' When set, redirects are followed only for URIs ending in "/", meaning collections.
    ''' </summary>
    Public RedirectionCollectionOnly As Boolean
    Public RemoveLastSlashOnMKCOL As Boolean
    Public DisableUploadResume As Boolean
    Public UploadCompression As String = "None"
    Public DisableTlsVersions As SslProtocols
    Public ClientCertificates As New X509Certificate2Collection()

    ''' <summary>
    ''' Rewritten after every successful response from the scheme word of the Authorization header
    ''' that was sent.
    ''' </summary>
    Private pLastAuthType As String = ""
    ''' <summary>
    ''' Set by CreateRequest to each new target, so LastSecureType describes the most recent
    ''' request.
    ''' </summary>
    Private pLastUri As Uri
    ''' <summary>
    ''' Holds the service points this instance has used, so ResetConnection can close its connection
    ''' group on each one.
    ''' </summary>
    Private pServicePointList As New List(Of ServicePoint)()

    Shared Sub New()
        ' Runs once per process before the first WebdavFs is used. It lets HttpWebRequest answer
        ' WSSE challenges through the normal authentication pipeline.
        AuthenticationManager.Register(New WsseClient())
    End Sub

#Region "WebdavFs"

    Public Sub New(ByVal setting As ConnectionSetting)
        MyBase.New(setting)
    End Sub

    Public Overrides ReadOnly Property Ability() As FsAbility
        Get
            ' Locking, overwriting move and copy, and ranged reads are always offered. Property
            ' editing depends on DontUpdateProperty, and resumable writes on DisableUploadResume,
            ' matching the checks in SetProperties and OpenWriteResume.
            Dim a As FsAbility = FsAbility.AdvancedFs Or FsAbility.Lock Or FsAbility.MoveOver Or FsAbility.CopyOver Or FsAbility.PartialRead
            If Not Me.DontUpdateProperty Then a = a Or FsAbility.BasicProp Or FsAbility.[Property]
            If Not Me.DisableUploadResume Then a = a Or FsAbility.PartialWrite
            Return a
        End Get
    End Property

    Public Overrides ReadOnly Property LastSecureType() As SecureType
        Get
            ' CreateRequest resets LastCertError before each request, and certificate validation
            ' records errors into it. So Warning means the last https request saw a certificate
            ' problem.
            If Me.pLastUri Is Nothing OrElse Me.pLastUri.Scheme <> Uri.UriSchemeHttps Then Return SecureType.None
            If Me.ConnectionSetting.LastCertError = SslPolicyErrors.None Then Return SecureType.Secure
            Return SecureType.Warning
        End Get
    End Property

    ''' <summary>最後の応答で使われた認証方式 (Basic, Digest...)。認証なしなら空</summary>
    Public ReadOnly Property LastAuthType() As String
        Get
            Return Me.pLastAuthType
        End Get
    End Property

    Public Overrides Sub ResetConnection()
        ' Failures are swallowed so that one broken service point does not stop the others from
        ' closing. The list is emptied, and CreateRequest fills it again on the next request.
        For Each sp As ServicePoint In Me.pServicePointList
            Try
                sp.CloseConnectionGroup(Me.GroupName)
            Catch ex As Exception
            End Try
        Next
        Me.pServicePointList.Clear()
    End Sub

    Public Function GetResourceOptions(ByVal target As Uri) As DavResourceOptions
        Using res As HttpWebResponse = Me.Send("OPTIONS", target, Nothing, Nothing)
            ' ResponseUri is the address after any redirects, not necessarily target.
            Return New DavResourceOptions(res.ResponseUri, res)
        End Using
    End Function

#End Region

#Region "GetInfo/GetEntries"

    Private Const PropfindBody As String = "<?xml version=""1.0"" encoding=""utf-8""?><D:propfind xmlns:D=""DAV:""><D:allprop/></D:propfind>"

    Public Overrides Function GetInfo(ByVal targeturi As Uri) As ResourceInfo
        ' Depth 0 asks for the target alone. Propfind guarantees the target is at index 0 or
        ' throws.
        Dim r As List(Of ResourceInfo) = Me.Propfind(targeturi, "0")
        If r.Count = 0 Then Throw New InvalidServerResponseException("PROPFIND response has no entry.")
        Return r(0)
    End Function

    Public Overrides Function GetInfo(ByVal parentid As ResourceId, ByVal name As String) As ResourceInfo
        Return Me.GetInfo(UriUtil.CombineName(parentid.Uri, name))
    End Function

    Public Overrides Function GetEntries(ByVal id As ResourceId) As ResourceInfo()
        ' Depth 1 returns the target plus its direct members. Propfind puts the target first, so
        ' removing index 0 leaves only the children.
        Dim r As List(Of ResourceInfo) = Me.Propfind(id.Uri, "1")
        r.RemoveAt(0)
        Return r.ToArray()
    End Function

    Public Overrides Function GetInfoAndEntries(ByVal targeturi As Uri) As ResourceInfo()
        ' The result keeps the target at index 0, followed by its children.
        Return Me.Propfind(targeturi, "1").ToArray()
    End Function

    Public Overrides Function GetInfoAndEntries(ByVal id As ResourceId) As ResourceInfo()
        Return Me.GetInfoAndEntries(id.Uri)
    End Function

    ''' <summary>The target itself comes first, whatever order the server sends.</summary>
    Private Function Propfind(ByVal target As Uri, ByVal depth As String) As List(Of ResourceInfo)
        Dim body As String
        ' The Depth header is added in the prepare callback, after CreateRequest has set the
        ' defaults.
        Using res As HttpWebResponse = Me.Send("PROPFIND", target, Encoding.UTF8.GetBytes(PropfindBody), Sub(q) q.Headers.Add("Depth", depth))
            ' Only 207 Multi-Status is accepted. A 200 with a body is also rejected, because only
            ' a multistatus body can be parsed below.
            If res.StatusCode <> CType(207, HttpStatusCode) Then Throw New SimpleWebException("Unassumed PROPFIND response" & vbCrLf & "Status: " & CInt(res.StatusCode), Nothing, WebExceptionStatus.ProtocolError, res)
            body = Me.GetResponseBody(res)
        End Using
        Dim r As New List(Of ResourceInfo)(Me.ParseMultistatus(body, target))
        ' Trailing slashes are ignored on both sides, so "/dir" matches "/dir/". Case sensitivity
        ' follows IsCaseSensitiveFs.
        Dim self As Integer = r.FindIndex(Function(i) UriUtil.UriEquals(UriUtil.RemoveLastSlash(i.Id.Uri), UriUtil.RemoveLastSlash(target), Me.IsCaseSensitiveFs))
        If self < 0 Then Throw New InvalidServerResponseException("PROPFIND response lacks the target.", body)
        Dim t As ResourceInfo = r(self)
        ' The target is moved to the front and the other entries keep their relative order.
        r.RemoveAt(self)
        r.Insert(0, t)
        Return r
    End Function

    ''' <summary>
    ''' Reads a DAV:multistatus. Only propstats with a 2xx status count; hrefs are taken relative
    ''' to the host of baseuri and decoded with URIResponseEncoding.
    ''' </summary>
    Friend Function ParseMultistatus(ByVal body As String, ByVal baseuri As Uri) As ResourceInfo()
        Dim doc As New XmlDocument()
        ' With no resolver, any DTD or external entity the body refers to is not fetched.
        doc.XmlResolver = Nothing
        doc.LoadXml(body)
        Dim ns As New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("D", "DAV:")
        Dim result As New List(Of ResourceInfo)
        For Each resnode As XmlNode In doc.SelectNodes("/D:multistatus/D:response", ns)
            Dim href As New Uri(baseuri, resnode.SelectSingleNode("D:href", ns).InnerText.Trim())
            Dim u As New Uri(baseuri, href.AbsolutePath)
            ' Internally the URI is re-encoded from the server's byte encoding into UTF-8.
            If Me.URIResponseEncoding.CodePage <> Encoding.UTF8.CodePage Then u = UriUtil.UriEncodeConvert(u, Me.URIResponseEncoding, Encoding.UTF8)
            Dim ri As New ResourceInfo(Nothing, False, 0, Date.MinValue)
            Dim st As XmlNode = resnode.SelectSingleNode("D:status", ns)
            ' A response-level status (no propstat) marks the entry as failed but still adds it to
            ' the result.
            If st IsNot Nothing AndAlso Not IsSuccess(st.InnerText) Then
                ri.HasError = True
                ri.StatusDescription = st.InnerText
            End If
            Dim lastmod As Date = Date.MinValue
            ' The predicate skips propstats without a status element. That guarantees the status
            ' lookup on the next line finds one.
            For Each prop As XmlNode In resnode.SelectNodes("D:propstat[D:status]/D:prop/*", ns)
                ' The grandparent of a prop child is its propstat, so properties reported under a
                ' non-2xx propstat, such as 404, are ignored.
                If Not IsSuccess(prop.ParentNode.ParentNode.SelectSingleNode("D:status", ns).InnerText) Then Continue For
                Dim v As String = prop.InnerText.Trim()
                Select Case prop.NamespaceURI & prop.LocalName
                    Case "DAV:resourcetype"
                        ri.IsCollection = prop.SelectSingleNode("D:collection", ns) IsNot Nothing
                    Case "DAV:getcontentlength"
                        ' Long.TryParse sets Size to 0 when the text is not a number.
                        Long.TryParse(v, ri.Size)
                    Case "DAV:getlastmodified"
                        ' Kept aside and used only if no Win32LastModifiedTime arrives, whatever
                        ' order the properties come in.
                        lastmod = ParseDate(v)
                    Case "DAV:creationdate"
                        ' creationdate fills the value only when it is still unset.
                        ' Win32CreationTime always overwrites it, so the Win32 value wins in
                        ' either order.
                        If ri.CreationTime = Date.MinValue Then ri.CreationTime = ParseDate(v)
                    Case MsNamespace & "Win32CreationTime"
                        ri.CreationTime = ParseDate(v)
                    Case MsNamespace & "Win32LastAccessTime"
                        ri.LastAccessTime = ParseDate(v)
                    Case MsNamespace & "Win32LastModifiedTime"
                        ri.LastModifiedTime = ParseDate(v)
                    Case MsNamespace & "Win32FileAttributes"
                        Dim a As Integer
                        ' The value is hexadecimal: "00000021" is 0x21 = 33 = ReadOnly (1) or
                        ' Archive (32). Unparsable text leaves Attribute unchanged.
                        If Integer.TryParse(v, NumberStyles.HexNumber, CultureInfo.InvariantCulture, a) Then ri.Attribute = CType(a, FileAttributes)
                End Select
                ' Every successful property is recorded, including those already mapped above.
                ' SetResourceInfo later diffs these entries by their joined key.
                ri.Properties.Add(prop.NamespaceURI & prop.LocalName, v, "", False)
            Next
            If ri.LastModifiedTime = Date.MinValue Then ri.LastModifiedTime = lastmod
            If ri.IsCollection Then
                ' Collections always end in "/" in their id, and they also get the Directory
                ' attribute whatever the server reported.
                u = UriUtil.AddLastSlash(u)
                ri.Attribute = ri.Attribute Or FileAttributes.Directory
            End If
            ri.Id = New ResourceId(u, Me)
            ' The root path cannot be copied, moved, renamed or deleted. Every other entry allows
            ' all four.
            Dim notroot As Boolean = Not UriUtil.IsRoot(u)
            ri.CanCopy = notroot
            ri.CanMove = notroot
            ri.CanRename = notroot
            ri.CanDelete = notroot
            ri.CanSetInfo = Not Me.DontUpdateProperty
            result.Add(ri)
        Next
        Return result.ToArray()
    End Function

    Private Shared Function IsSuccess(ByVal statusline As String) As Boolean
        ' For "HTTP/1.1 207 Multi-Status", the second space-separated word "207" starts with "2",
        ' so this returns True. A line with no space returns False.
        Dim s() As String = statusline.Trim().Split(" "c)
        Return s.Length > 1 AndAlso s(1).StartsWith("2")
    End Function

    ''' <summary>RFC 1123 or ISO 8601; a time without zone is UTC. Returns local time.</summary>
    Private Shared Function ParseDate(ByVal s As String) As Date
        Dim d As Date
        ' A parse failure returns Date.MinValue, which callers treat as "no value".
        If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, d) Then Return d
        Return Date.MinValue
    End Function

#End Region

#Region "Operations"

    Public Overrides Function CreateCollection(ByVal parentid As ResourceId, ByVal name As String) As ReturnedInfo
        ' The returned id always ends in "/". RemoveLastSlashOnMKCOL changes only the URI that is
        ' sent.
        Dim target As Uri = UriUtil.AddLastSlash(UriUtil.CombineName(parentid.Uri, name))
        Try
            Me.Send("MKCOL", If(Me.RemoveLastSlashOnMKCOL, UriUtil.RemoveLastSlash(target), target), Nothing, Nothing).Close()
        Catch ex As SimpleWebException When ex.StatusCode = 405
            Throw New DestinationAlreadyExistsException(target, ex.ResponseBody, ex)
        End Try
        Return New ResourceId(target, Me)
    End Function

    Public Overrides Sub Delete(ByVal id As ResourceId)
        ' Send turns error statuses into exceptions, so any other success status passes here.
        Using res As HttpWebResponse = Me.Send("DELETE", id.Uri, Nothing, Nothing)
            ' 207 lists the members that could not be deleted.
            If res.StatusCode = CType(207, HttpStatusCode) Then Throw New SimpleWebException("Unassumed DELETE response" & vbCrLf & Me.GetResponseBody(res), Nothing, WebExceptionStatus.ProtocolError, res)
        End Using
    End Sub

    Public Overrides Function Move(ByVal id As ResourceId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As ReturnedInfo
        Return Me.CopyMove("MOVE", id, newparentid, newname, overwrite)
    End Function

    Public Overrides Function Copy(ByVal id As ResourceId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As ReturnedInfo
        Return Me.CopyMove("COPY", id, newparentid, newname, overwrite)
    End Function

    ''' <summary>
    ''' The Destination is the absolute path unless UseFullUriInDestinationHeader; a server that
    ''' answers 400 to a path (Apache does) gets the full URI from then on.
    ''' </summary>
    Private Function CopyMove(ByVal method As String, ByVal id As ResourceId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As ReturnedInfo
        ' Without a new parent the resource stays in the same folder, which is a rename. Without a
        ' new name it keeps its last segment, which is a move.
        If newparentid Is Nothing Then newparentid = New ResourceId(UriUtil.GetParent(id.Uri), Me)
        If newname Is Nothing Then newname = UriUtil.GetLastName(id.Uri)
        Dim dest As Uri = UriUtil.CombineName(newparentid.Uri, newname)
        ' A collection's destination gets the trailing "/" as well, so the returned id matches
        ' ParseMultistatus's form.
        If id.IsCollection Then dest = UriUtil.AddLastSlash(dest)
        ' The Destination is encoded with the request encoding, just like the request URI itself.
        Dim reqdest As Uri = Me.ToRequestUri(dest)
        ' There is at most one retry. After a 400 the flag is set, so a second 400 no longer
        ' matches the first filter and leaves as the mapped exception.
        Do
            Try
                Me.Send(method, id.Uri, Nothing, Sub(r)
                                                     r.Headers.Add("Destination", If(Me.UseFullUriInDestinationHeader, reqdest.AbsoluteUri, reqdest.AbsolutePath))
                                                     ' With "F" a server answers 412 if the destination
                                                     ' exists, which is mapped to
                                                     ' DestinationAlreadyExistsException below.
                                                     r.Headers.Add("Overwrite", If(overwrite, "T", "F"))
                                                 End Sub).Close()
                Return New ResourceId(dest, Me)
            Catch ex As SimpleWebException When ex.StatusCode = 400 AndAlso Not Me.UseFullUriInDestinationHeader
                Me.UseFullUriInDestinationHeader = True
            Catch ex As SimpleWebException When ex.StatusCode = 412
                Throw New DestinationAlreadyExistsException(dest, ex.ResponseBody, ex)
            End Try
        Loop
    End Function

    ''' <summary>Writes the properties of info that differ from original, and removes those it lost.</summary>
    Public Overrides Function SetResourceInfo(ByVal info As ResourceInfo, ByVal original As ResourceInfo) As ReturnedInfo
        Dim sets As New StringBuilder, removes As New StringBuilder
        For Each p As ResourceInfo.ResourceProperty In info.Properties
            ' Properties whose value is unchanged are left out, and new or changed ones are set.
            If original.Properties.Contains(p.Name) AndAlso original.Properties(p.Name).Value = p.Value Then Continue For
            sets.Append(PropertyElement(p.Name, p.Value))
        Next
        For Each p As ResourceInfo.ResourceProperty In original.Properties
            ' Properties present in original but missing from info are sent as empty elements
            ' inside the remove block.
            If Not info.Properties.Contains(p.Name) Then removes.Append(PropertyElement(p.Name, Nothing))
        Next
        ' When nothing differs, no request is sent and info is returned as it is.
        If sets.Length = 0 AndAlso removes.Length = 0 Then Return info
        Me.Proppatch(info.Id.Uri, sets.ToString(), removes.ToString())
        ' Re-reading with Depth 0 returns what the server actually stored after the PROPPATCH.
        Return Me.GetInfo(info.Id.Uri)
    End Function

    Public Overrides Function SetProperties(ByVal id As ResourceId, ByVal prop As ResourceProperties) As ReturnedInfo
        ' This returns without any request when updates are disabled or nothing needs updating.
        If Me.DontUpdateProperty OrElse Not prop.NeedUpdate Then Return id
        Dim sets As New StringBuilder
        ' Date.MinValue means "not given". Times are sent as UTC in "r" (RFC 1123) form, which
        ' ParseDate can read back.
        If prop.CreationTime > Date.MinValue Then sets.Append(PropertyElement(MsNamespace & "Win32CreationTime", prop.CreationTime.ToUniversalTime.ToString("r", CultureInfo.InvariantCulture)))
        If prop.LastAccessTime > Date.MinValue Then sets.Append(PropertyElement(MsNamespace & "Win32LastAccessTime", prop.LastAccessTime.ToUniversalTime.ToString("r", CultureInfo.InvariantCulture)))
        If prop.LastModifiedTime > Date.MinValue Then sets.Append(PropertyElement(MsNamespace & "Win32LastModifiedTime", prop.LastModifiedTime.ToUniversalTime.ToString("r", CultureInfo.InvariantCulture)))
        ' A negative value means "not given". Otherwise the value is written as 8 hex digits, e.g.
        ' ReadOnly or Directory = 17 gives "00000011", the same form ParseMultistatus parses.
        If CInt(prop.Attributes) >= 0 Then sets.Append(PropertyElement(MsNamespace & "Win32FileAttributes", CInt(prop.Attributes).ToString("X8")))
        Me.Proppatch(id.Uri, sets.ToString(), "")
        Return id
    End Function

    ''' <summary>name is namespace and local name joined, e.g. "DAV:displayname". value Nothing gives an empty element.</summary>
    Private Shared Function PropertyElement(ByVal name As String, ByVal value As String) As String
        ' The name splits after its last ':', '/' or '#'. "DAV:displayname" gives i = 4, namespace
        ' "DAV:" and local name "displayname"; "urn:schemas-microsoft-com:Win32FileAttributes"
        ' splits after the final colon.
        Dim i As Integer = name.LastIndexOfAny(New Char() {":"c, "/"c, "#"c}) + 1
        ' Each element declares its own Z prefix for its namespace. Escaping Nothing yields
        ' Nothing, which concatenates as empty content; the remove list relies on this.
        Return "<Z:" & name.Substring(i) & " xmlns:Z=""" & SecurityElement.Escape(name.Substring(0, i)) & """>" & SecurityElement.Escape(value) & "</Z:" & name.Substring(i) & ">"
    End Function

    ''' <summary>A propstat that is not 2xx fails the whole call.</summary>
    Private Sub Proppatch(ByVal target As Uri, ByVal sets As String, ByVal removes As String)
        Dim xml As String = "<?xml version=""1.0"" encoding=""utf-8""?><D:propertyupdate xmlns:D=""DAV:"">"
        ' A set or remove block is written only when it has content.
        If sets.Length > 0 Then xml &= "<D:set><D:prop>" & sets & "</D:prop></D:set>"
        If removes.Length > 0 Then xml &= "<D:remove><D:prop>" & removes & "</D:prop></D:remove>"
        xml &= "</D:propertyupdate>"
        Dim body As String
        Using res As HttpWebResponse = Me.Send("PROPPATCH", target, Encoding.UTF8.GetBytes(xml), Nothing)
            body = Me.GetResponseBody(res)
        End Using
        ' An empty body, such as a plain 200 with no content, counts as success.
        If body.Length = 0 Then Return
        Dim doc As New XmlDocument()
        doc.XmlResolver = Nothing
        doc.LoadXml(body)
        Dim ns As New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("D", "DAV:")
        ' Any propstat anywhere in the response with a non-2xx status fails the call, even if
        ' other properties were applied.
        For Each st As XmlNode In doc.SelectNodes("//D:propstat/D:status", ns)
            If Not IsSuccess(st.InnerText) Then Throw New BadOperationException(target, New InvalidServerResponseException(st.InnerText, body))
        Next
    End Sub

#End Region

#Region "Read/Write"

    Public Overrides Function OpenRead(ByVal id As ResourceId, ByRef start As Long, ByRef length As Long) As Stream
        ' start must be at least 0 and length may not be 0. A negative length means "to the end".
        If start < 0 Then Throw New ArgumentOutOfRangeException("start")
        If length = 0 Then Throw New ArgumentOutOfRangeException("length")
        ' These are copies because a VB lambda cannot capture ByRef parameters.
        Dim s As Long = start, l As Long = length
        ' A whole-file read (start 0, length negative) sends no Range, so the defaults from
        ' CreateRequest stay in force.
        Dim ranged As Boolean = start > 0 OrElse length > 0
        Dim res As HttpWebResponse = Me.Send("GET", id.Uri, Nothing, Sub(r)
                                                                       If Not ranged Then Return
                                                                       ' Turning decompression off stops Accept-Encoding
                                                                       ' from being sent, so the range refers to the stored
                                                                       ' bytes rather than a compressed form.
                                                                       r.AutomaticDecompression = DecompressionMethods.None
                                                                       ' start 100 and length 50 gives "bytes=100-149";
                                                                       ' start 100 with a negative length gives
                                                                       ' "bytes=100-".
                                                                       If l > 0 Then r.AddRange(s, s + l - 1) Else r.AddRange(s)
                                                                   End Sub)
        Try
            If res.StatusCode = HttpStatusCode.PartialContent Then
                If Not Me.DontVerifyContentRange Then
                    Dim cr As String = res.Headers(HttpResponseHeader.ContentRange)
                    If cr Is Nothing Then Throw New InvalidServerResponseException("""206 Partial Content"" MUST contain Content-Range Header.")
                    ' start and length are passed by reference to FsBase.ParseContentRange
                    ' together with the header.
                    FsBase.ParseContentRange(cr, start, length, True)
                End If
            Else
                ' The server ignored the range and sent the whole body. The caller learns this
                ' through start = 0, and length is ContentLength, which is -1 when unknown.
                start = 0
                length = res.ContentLength
            End If
            ' A content-encoded body is decoded on the fly, so its final length is unknown.
            If Not String.IsNullOrEmpty(res.ContentEncoding) Then length = -1
            Return New PartialStream(res.GetResponseStream(), length)
        Catch
            ' On failure the response is closed here. On success the returned stream owns it.
            res.Close()
            Throw
        End Try
    End Function

    Public Overrides Function OpenWrite(ByVal parentid As ResourceId, ByVal name As String, ByVal length As Long, ByVal prop As ResourceProperties) As Stream
        ' prop is not used here. New content always starts at offset 0.
        Return Me.InnerOpenWrite(UriUtil.CombineName(parentid.Uri, name), 0, length)
    End Function

    Public Overrides Function OpenWriteOver(ByVal id As ResourceId, ByVal length As Long) As Stream
        Return Me.InnerOpenWrite(id.Uri, 0, length)
    End Function

    ''' <summary>PUT with Content-Range from start; length must be known.</summary>
    Public Overrides Function OpenWriteResume(ByVal id As ResourceId, ByRef start As Long, ByRef length As Long) As Stream
        If Me.DisableUploadResume Then Throw New NotSupportedException("Upload resume is disabled.")
        If start < 0 Then Throw New ArgumentOutOfRangeException("start")
        ' length must be known here, because it goes into the Content-Range total.
        If length < 0 Then Throw New ArgumentOutOfRangeException("length")
        Return Me.InnerOpenWrite(id.Uri, start, length)
    End Function

    ''' <summary>
    ''' The body is streamed unbuffered, so a 401 cannot be answered by resending it: it comes out
    ''' of Close as UnauthorizedException. SendEmptyPUT authenticates first with an empty PUT.
    ''' </summary>
    Private Function InnerOpenWrite(ByVal target As Uri, ByVal start As Long, ByVal length As Long) As Stream
        ' Send buffers its body, so an authentication challenge can be answered on this empty PUT.
        ' The streamed PUT that follows cannot replay its body, and it goes out with
        ' PreAuthenticate set. Resumes skip this, so they do not empty the partial file.
        If Me.SendEmptyPUT AndAlso start = 0 Then Me.Send("PUT", target, New Byte() {}, Nothing).Close()
        ' Normalized before use: " GZip " becomes "gzip", and anything other than gzip or deflate
        ' means no compression.
        Dim compression As String = If(Me.UploadCompression, "None").Trim().ToLowerInvariant()
        If compression <> "gzip" AndAlso compression <> "deflate" Then compression = Nothing
        Dim req As HttpWebRequest
        Dim st As Stream
        ' The loop repeats only while opening the request stream fails with KeepAliveFailure on a
        ' stale pooled connection.
        Do
            req = Me.CreateRequest(target, "PUT")
            req.AllowWriteStreamBuffering = False
            req.ContentType = "application/octet-stream"
            ' length is the remaining byte count: start 1000 and length 500 give "bytes
            ' 1000-1499/1500".
            If start > 0 Then req.Headers.Add(HttpRequestHeader.ContentRange, "bytes " & start & "-" & (start + length - 1) & "/" & (start + length))
            If compression IsNot Nothing Then req.Headers.Add(HttpRequestHeader.ContentEncoding, compression)
            ' Compressed output has no known size, so chunked transfer is used; the same applies
            ' when length is negative.
            If compression Is Nothing AndAlso length >= 0 Then req.ContentLength = length Else req.SendChunked = True
            Try
                st = Me.GetRequestStream(req)
                Exit Do
            Catch ex As SimpleWebException When ex.Status = WebExceptionStatus.KeepAliveFailure
                ' The failed request is unregistered before the loop creates a new one.
                WebRequestCertificateValidationManager.UnRegister(req)
            Catch ex As SimpleWebException
                WebRequestCertificateValidationManager.UnRegister(req)
                Throw Me.MapError(ex, target)
            End Try
        Loop
        ' The compressor wraps the request stream, so PartialStream counts the uncompressed bytes
        ' the caller writes.
        If compression = "gzip" Then
            st = New GZipStream(st, CompressionMode.Compress)
        ElseIf compression = "deflate" Then
            st = New ZlibStream(st, CompressionMode.Compress)
        End If
        Dim cs As New CloseNotifyStream(New PartialStream(st, length))
        ' The request and target travel with the stream; WriteStream_Closed and CloseWrite read
        ' them back in this order.
        cs.Tag = New Object() {req, target}
        AddHandler cs.CloseEvent, AddressOf Me.WriteStream_Closed
        Return cs
    End Function

    ''' <summary>
    ''' Runs when the caller closes the write stream. Only then is the PUT response read, so server
    ''' errors, including 401, come out of Close.
    ''' </summary>
    Private Sub WriteStream_Closed(ByVal sender As Object, ByVal e As EventArgs)
        Dim tag As Object() = CType(CType(sender, CloseNotifyStream).Tag, Object())
        Try
            ' False avoids logging the request twice, because GetRequestStream already logged it.
            Me.GetResponse(CType(tag(0), HttpWebRequest), False).Close()
        Catch ex As SimpleWebException
            Throw Me.MapError(ex, CType(tag(1), Uri))
        End Try
    End Sub

    Public Overrides Function CloseWrite(ByVal st As Stream) As ReturnedInfo
        st.Close()
        ' st must be the stream returned by InnerOpenWrite, because the returned id is its tagged
        ' target.
        Return New ResourceId(CType(CType(CType(st, CloseNotifyStream).Tag, Object())(1), Uri), Me)
    End Function

#End Region

#Region "Lock"

    Public Overrides Function GetLock(ByVal id As ResourceId, ByVal owner As String, ByVal timeoutseconds As Integer, ByVal scope As LockScope) As String
        Dim xml As String = "<?xml version=""1.0"" encoding=""utf-8""?><D:lockinfo xmlns:D=""DAV:""><D:lockscope><D:" & _
            If(scope = LockScope.Exclusive, "exclusive", "shared") & "/></D:lockscope><D:locktype><D:write/></D:locktype><D:owner>" & _
            SecurityElement.Escape(owner) & "</D:owner></D:lockinfo>"
        Using res As HttpWebResponse = Me.Send("LOCK", id.Uri, Encoding.UTF8.GetBytes(xml), Sub(r)
                                                                                                ' Depth 0 locks only this resource, not the members
                                                                                                ' of a collection.
                                                                                                r.Headers.Add("Depth", "0")
                                                                                                ' A negative timeout asks for "Infinite"; 600 gives
                                                                                                ' "Second-600".
                                                                                                r.Headers.Add("Timeout", If(timeoutseconds < 0, "Infinite", "Second-" & timeoutseconds))
                                                                                            End Sub)
            ' The token is returned as the server sent it, usually in angle brackets. ReleaseLock
            ' accepts it with or without them.
            Dim token As String = res.Headers("Lock-Token")
            If token Is Nothing Then Throw New InvalidServerResponseException("LOCK response has no Lock-Token header.")
            Return token
        End Using
    End Function

    Public Overrides Sub ReleaseLock(ByVal id As ResourceId, ByVal locktoken As String)
        ' "opaquelocktoken:x" becomes "<opaquelocktoken:x>", the bracketed form the Lock-Token
        ' request header uses.
        If Not locktoken.StartsWith("<") Then locktoken = "<" & locktoken & ">"
        Me.Send("UNLOCK", id.Uri, Nothing, Sub(r) r.Headers.Add("Lock-Token", locktoken)).Close()
    End Sub

#End Region

#Region "HTTP"

    Private Shared Sub CheckUri(ByVal target As Uri)
        ' CreateRequest calls this on every request, so each failure below is raised before
        ' anything is sent.
        If Not target.IsAbsoluteUri Then Throw New CannotProcessRequest(target, "Target URI is not absolute.")
        If target.Scheme <> Uri.UriSchemeHttp AndAlso target.Scheme <> Uri.UriSchemeHttps Then Throw New CannotProcessRequest(target, "Scheme of target Uri is not supported.")
        If target.Fragment.Length > 0 Then Throw New CannotProcessRequest(target, "Target URI cannot contain fragment.")
        If target.UserInfo.Length > 0 Then Throw New CannotProcessRequest(target, "Target URI cannot contain userinfo.")
    End Sub

    Private Function ToRequestUri(ByVal target As Uri) As Uri
        ' URIs are held in UTF-8 already, so no conversion is needed.
        If Me.URIRequestEncoding.CodePage = Encoding.UTF8.CodePage Then Return target
        Return UriUtil.UriEncodeConvert(target, Encoding.UTF8, Me.URIRequestEncoding)
    End Function

    Private Function GetUserCredential() As NetworkCredential
        If Me.UseDefaultCredential Then Return CredentialCache.DefaultNetworkCredentials
        Dim i As Integer = Me.UserName.IndexOf("\")
        If i >= 0 Then Return New NetworkCredential(Me.UserName.Substring(i + 1), Me.Password, Me.UserName.Substring(0, i))
        Return New NetworkCredential(Me.UserName, Me.Password)
    End Function

    ''' <summary>Only the auth types in AuthModules get the credential (none for {"None"}).</summary>
    Private Function GetCredentials(ByVal target As Uri) As ICredentials
        Dim nc As NetworkCredential = Me.GetUserCredential()
        ' With no filter, the single credential answers any scheme the server offers.
        If Me.AuthModules.Length = 0 Then Return nc
        Dim cc As New CredentialCache()
        Dim root As New Uri(target.GetLeftPart(UriPartial.Authority))
        For Each m As String In Me.AuthModules
            ' "None" is skipped, so {"None"} yields an empty cache and no scheme gets the
            ' credential.
            If m <> "None" Then cc.Add(root, m, nc)
        Next
        Return cc
    End Function

    ''' <summary>
    ''' Each new service point is remembered so ResetConnection can close this instance's group.
    ''' The request is registered with the certificate validation manager until its response.
    ''' </summary>
    Private Function CreateRequest(ByVal target As Uri, ByVal method As String) As HttpWebRequest
        CheckUri(target)
        Dim u As Uri = Me.ToRequestUri(target)
        Dim sp As ServicePoint = ServicePointManager.FindServicePoint(u, Me.Proxy)
        ' Every service point used is remembered once, for ResetConnection.
        If Not Me.pServicePointList.Contains(sp) Then Me.pServicePointList.Add(sp)
        ' Expect100Continue is a setting of the service point, so it is written again on each
        ' request.
        sp.Expect100Continue = Not Me.DontExpect100
        ' The allowed protocols become the available TLS versions minus the disabled bits.
        If Me.DisableTlsVersions <> SslProtocols.None Then FsBase.SetSecurityProtocol(FsBase.AvailableTlss() And Not Me.DisableTlsVersions)

        Dim req As HttpWebRequest = CType(WebRequest.Create(u), HttpWebRequest)
        req.Method = method
        ' A per-instance connection group keeps these connections apart, so ResetConnection closes
        ' only this instance's group.
        req.ConnectionGroupName = Me.GroupName
        req.UserAgent = Me.ClientName
        req.KeepAlive = True
        req.Proxy = Me.Proxy
        req.Timeout = Me.ConnectTimeout
        req.ReadWriteTimeout = Me.ReadWriteTimeout
        ' With RedirectionCollectionOnly, "/dir/" follows redirects and "/file" does not.
        req.AllowAutoRedirect = Not Me.RedirectionCollectionOnly OrElse UriUtil.EndWithSlash(target)
        req.CookieContainer = Me.ConnectionSetting.CookieContainer
        req.PreAuthenticate = True
        req.Credentials = Me.GetCredentials(u)
        If Me.ClientCertificates.Count > 0 Then req.ClientCertificates = Me.ClientCertificates
        If Not Me.DontRequestGzip Then req.AutomaticDecompression = req.AutomaticDecompression Or DecompressionMethods.GZip
        If Not Me.DontRequestDeflate Then req.AutomaticDecompression = req.AutomaticDecompression Or DecompressionMethods.Deflate
        If Me.RequestTranslatef Then req.Headers.Add("Translate", "f")
        ' The preemptive headers are added only for explicit credentials. Basic carries base64 of
        ' "user:password" in CredentialEncoding.
        If Not Me.UseDefaultCredential Then
            If Me.UsePreAuthentication_Basic Then
                req.Headers.Add(HttpRequestHeader.Authorization, "Basic " & Convert.ToBase64String(Me.CredentialEncoding.GetBytes(Me.UserName & ":" & Me.Password)))
            ElseIf Me.UsePreAuthentication_WSSE Then
                req.Headers.Add(HttpRequestHeader.Authorization, "WSSE profile=""UsernameToken""")
                req.Headers.Add("X-WSSE", WsseClient.GetAuthString(Me.GetUserCredential(), Me.CredentialEncoding))
            End If
        End If

        ' LastCertError is cleared before registration, so LastSecureType reflects only the newest
        ' request.
        Me.pLastUri = target
        Me.ConnectionSetting.LastCertError = SslPolicyErrors.None
        ' Registration lasts until the request is unregistered in the Finally of Send, GetResponse
        ' or InnerOpenWrite.
        WebRequestCertificateValidationManager.Register(req, Me.ConnectionSetting)
        Return req
    End Function

    ''' <summary>
    ''' One request with an optional body (buffered, so an auth challenge can resend it). A dropped
    ''' keep-alive connection is retried; other errors come out mapped by MapError.
    ''' </summary>
    Private Function Send(ByVal method As String, ByVal target As Uri, ByVal body As Byte(), ByVal prepare As Action(Of HttpWebRequest)) As HttpWebResponse
        ' A new request is built on each pass, and the loop repeats only after a KeepAliveFailure.
        Do
            Dim req As HttpWebRequest = Me.CreateRequest(target, method)
            ' prepare runs after the defaults, so it can override them; OpenRead's range lambda
            ' switches off decompression this way.
            If prepare IsNot Nothing Then prepare(req)
            Try
                If body IsNot Nothing Then
                    ' Buffering lets HttpWebRequest resend the body when it answers a 401
                    ' challenge.
                    req.AllowWriteStreamBuffering = True
                    req.ContentLength = body.Length
                    ' An empty body, such as the empty PUT, is sent with Content-Length 0 and no
                    ' Content-Type.
                    If body.Length > 0 Then req.ContentType = "text/xml; charset=""utf-8"""
                    Using st As Stream = Me.GetRequestStream(req)
                        st.Write(body, 0, body.Length)
                    End Using
                End If
                ' When there is a body, GetRequestStream has already logged the request, so it is
                ' logged here only for body-less requests.
                Return Me.GetResponse(req, body Is Nothing)
            Catch ex As SimpleWebException When ex.Status = WebExceptionStatus.KeepAliveFailure
            Catch ex As SimpleWebException
                Throw Me.MapError(ex, target)
            Finally
                WebRequestCertificateValidationManager.UnRegister(req)
            End Try
        Loop
    End Function

    Private Function MapError(ByVal ex As SimpleWebException, ByVal target As Uri) As Exception
        Select Case ex.StatusCode
            Case 401
                ' The second argument is True unless the default Windows credential is in use.
                Return New UnauthorizedException(ex, Not Me.UseDefaultCredential)
            Case 404
                Return New RemoteResourceNotFoundException(target, ex)
            Case 416
                Return New InvalidRangeException(ex)
        End Select
        ' Other statuses, such as 400 or 412, stay as SimpleWebException so callers can filter on
        ' StatusCode.
        Return ex
    End Function

    Private Shared Function MaskSecretHeader(ByVal key As String, ByVal value As String) As String
        ' The values of Authorization and X-WSSE are replaced by asterisks in logs; all other
        ' headers are logged as they are.
        If String.Equals(key, "Authorization", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(key, "X-WSSE", StringComparison.OrdinalIgnoreCase) Then Return "********"
        Return value
    End Function

    Private Sub LogRequest(ByVal req As HttpWebRequest)
        Dim str As String = "Request To " & req.RequestUri.Authority & vbCrLf & "> " & req.Method & " " & req.RequestUri.PathAndQuery & " HTTP/" & req.ProtocolVersion.ToString()
        ' Each request header is logged on its own "> " line after the request line.
        For Each key As String In req.Headers.Keys
            str &= vbCrLf & "> " & key & ": " & MaskSecretHeader(key, req.Headers(key))
        Next
        Me.OnLogMessage(str)
    End Sub

    Private Sub LogResponse(ByVal res As HttpWebResponse)
        Dim str As String = "<HTTP/" & res.ProtocolVersion.ToString() & " " & CInt(res.StatusCode).ToString() & " " & res.StatusDescription
        For Each key As String In res.Headers.Keys
            ' Response headers are logged without masking.
            str &= vbCrLf & "< " & key & ": " & res.Headers(key)
        Next
        Me.OnLogMessage(str)
    End Sub

    ''' <summary>
    ''' Turns a WebException into SimpleWebException (with the body), or into
    ''' RemoteCertificateErrorException when the certificate check recorded errors.
    ''' </summary>
    Private Function WrapWebException(ByVal ex As WebException) As Exception
        Dim res As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)
        Dim body As String = Nothing
        ' The error response is logged and its body read for the exception. A failure while
        ' reading is ignored and leaves body as Nothing.
        If res IsNot Nothing Then
            Me.LogResponse(res)
            Try
                body = Me.GetResponseBody(res)
            Catch
            End Try
        Else
            Me.OnLogMessage(ex.ToString())
        End If
        ' Trust or secure-channel failures become certificate errors only when validation recorded
        ' a policy error. Otherwise they stay plain web errors.
        If Me.ConnectionSetting.LastCertError <> SslPolicyErrors.None AndAlso (ex.Status = WebExceptionStatus.TrustFailure OrElse ex.Status = WebExceptionStatus.SecureChannelFailure) Then
            Return New RemoteCertificateErrorException(ex, Me.ConnectionSetting.LastCertError)
        End If
        Return New SimpleWebException(ex, body)
    End Function

    Private Function GetRequestStream(ByVal req As HttpWebRequest) As Stream
        Me.LogRequest(req)
        Try
            Return req.GetRequestStream()
        Catch ex As WebException
            Throw Me.WrapWebException(ex)
        End Try
    End Function

    ''' <summary>logrequest False when GetRequestStream has logged the request already.</summary>
    Private Function GetResponse(ByVal req As HttpWebRequest, ByVal logrequest As Boolean) As HttpWebResponse
        If logrequest Then Me.LogRequest(req)
        Try
            Dim res As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
            Me.LogResponse(res)
            Dim auth As String = req.Headers(HttpRequestHeader.Authorization)
            ' The scheme is the first word of the Authorization header that was sent: "Basic xyz"
            ' gives "Basic". No header gives "".
            Me.pLastAuthType = If(auth Is Nothing, "", auth.Split(" "c)(0))
            Return res
        Catch ex As WebException
            Throw Me.WrapWebException(ex)
        Finally
            WebRequestCertificateValidationManager.UnRegister(req)
        End Try
    End Function

    Private Function GetResponseBody(ByVal res As HttpWebResponse) As String
        ' The body is always decoded as UTF-8, whatever charset the response declares.
        Using sr As New StreamReader(res.GetResponseStream(), Encoding.UTF8)
            Return sr.ReadToEnd()
        End Using
    End Function

#End Region

End Class
