' Exposes a remote document service as a file system under "gdocs:" URIs, speaking its Atom feeds
' over HTTP. A path is resolved by listing the root folder feed and then each matching folder's
' feed, one segment at a time, matching entry titles; GetInfo and GetEntries both do this walk
' through InnerGetEntries. Every request carries the token from Auth, which logs in once on first
' use and is cached for the instance. Delete, CreateCollection and OpenWrite first look up the
' target or its parent to get its resourceId and build the request URL from it. An upload starts
' in OpenWrite and its server answer is read only when the returned stream is closed, through
' WriteStream_Close; CloseWrite does that close and returns the new id.
Imports Valrador.Fs
Imports System.Net

Public Class GoogleDocsFs
    Inherits FsBase
#Region " Variables "
    ''' <summary>
    ''' Product name plus three-part version, set once by the shared constructor; each instance
    ''' starts with it as ClientName, which Auth sends as the login "source".
    ''' </summary>
    Private Shared pDefClientName As String

    ''' <summary>
    ''' Web proxy
    ''' </summary>
    Public Proxy As IWebProxy

    ''' <summary>
    ''' Read/Write tiemout, in milliseconds
    ''' </summary>
    Public ReadWriteTimeout As Integer = 30000
    ''' <summary>
    ''' Connect timeout, in milliseconds
    ''' </summary>
    Public ConnectTimeout As Integer = 30000

    ''' <summary>
    ''' Flags to move to trash when delete.
    ''' </summary>
    Public TrashOnDelete As Boolean

    ''' <summary>
    ''' Authorization header value, Nothing until the first successful login through Auth;
    ''' afterwards every request on this instance reuses it, and no code here resets it.
    ''' </summary>
    Private pAuth As String

    ''' <summary>
    ''' Service points whose connection group (named by GroupName) ResetConnection closes; the list
    ''' is emptied after closing.
    ''' </summary>
    Private pServicePointList As New List(Of ServicePoint)
#End Region
#Region " Constructor & Finalizer "
    Shared Sub New()
        'Get default client name from assembly attribute. (Same directory)
        With Reflection.Assembly.GetExecutingAssembly
            Dim attr As Reflection.AssemblyProductAttribute = .GetCustomAttributes( _
                GetType(Reflection.AssemblyProductAttribute), _
                False)(0)
            Dim ver As String = .GetName.Version.ToString(3)
            pDefClientName = attr.Product & ver
        End With
    End Sub

    ''' <summary>
    ''' The setting goes to the base class; ClientName is then set to the shared default.
    ''' </summary>
    Public Sub New(setting As GoogleDocsConnectionSetting)
        MyBase.New(setting)
        Me.ClientName = pDefClientName
    End Sub

#End Region
#Region " Properties "
    ''' <summary>
    ''' Listing, whole-file read, write of new files, delete and folder creation; no copy, move,
    ''' rename, times, locks, partial read or write resume.
    ''' </summary>
    Public Overrides ReadOnly Property Ability() As FsAbility
        Get
            Return FsAbility.Listing Or FsAbility.Read Or FsAbility.Write Or FsAbility.Delete Or FsAbility.CreateCollection
        End Get
    End Property
    ''' <summary>
    ''' This scheme return ProtocolType.
    ''' </summary>
    Public ReadOnly Property ProtocolType() As String
        Get
            Return "gdocs"
        End Get
    End Property

    ''' <summary>
    ''' Logs in lazily: the first read does a blocking form POST, and later reads return the cached
    ''' value. Nothing UserName or Password is sent as empty. A reply containing the line "Auth=abc"
    ''' yields "GoogleLogin auth=abc".
    ''' </summary>
    Public ReadOnly Property Auth() As String
        Get
            If pAuth IsNot Nothing Then Return pAuth

            Dim req As HttpWebRequest
            req = HttpWebRequest.Create(My.Settings.ClientLoginUri)
            req.Method = "POST"
            Dim service As String = "writely"
            req.ContentType = "application/x-www-form-urlencoded"
            req.Headers.Add("GData-Version", "3.0")
            Dim payload As String = ""
            payload &= "accountType=HOSTED_OR_GOOGLE"
            payload &= "&Email=" & Uri.EscapeDataString(If(Me.UserName, ""))
            payload &= "&Passwd=" & Uri.EscapeDataString(If(Me.Password, ""))
            payload &= "&service=" & service
            payload &= "&source=" & Me.ClientName

            ' The form body is written as UTF-8 before GetResponse, which then sends the request.
            Using rs As System.IO.Stream = req.GetRequestStream
                Dim payloadbuf() As Byte = System.Text.Encoding.UTF8.GetBytes(payload)
                rs.Write(payloadbuf, 0, payloadbuf.Length)
            End Using

            Try
                Using response As HttpWebResponse = req.GetResponse
                    Using sr As New System.IO.StreamReader(response.GetResponseStream)
                        While Not sr.EndOfStream
                            Dim line As String = sr.ReadLine
                            If line.StartsWith("Auth=") Then
                                pAuth = "GoogleLogin auth=" & line.Substring(5)
                                Exit While
                            End If
                        End While

                    End Using
                    ' A successful reply with no "Auth=" line is an error. This is thrown outside
                    ' the WebException handler, so it reaches the caller as a plain Exception.
                    If pAuth Is Nothing Then Throw New Exception("No Auth")
                End Using
            Catch ex As WebException
                ' An HTTP failure whose body has a line such as "Error=BadAuthentication" becomes
                ' an UnauthorizedException carrying "BadAuthentication".
                Using response As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)
                    If response IsNot Nothing Then
                        Using sr As New System.IO.StreamReader(response.GetResponseStream)
                            While Not sr.EndOfStream
                                Dim line As String = sr.ReadLine
                                If line.StartsWith("Error=") Then
                                    Throw New UnauthorizedException(line.Substring(6), ex, True)
                                End If
                            End While

                        End Using
                    End If
                End Using
                ' When no "Error=" line is found, the original WebException is rethrown unchanged.
                Throw
            End Try

            Return pAuth
        End Get
    End Property
#End Region
#Region " Functions "
    Public Overrides Sub ResetConnection()
        For Each sp As ServicePoint In pServicePointList
            sp.CloseConnectionGroup(Me.GroupName)
        Next
        pServicePointList.Clear()
    End Sub

#Region " Get information "
    ''' <summary>
    ''' Returns the children of a folder. "gdocs:/" lists the root directly. For gdocs:/a/b/ the
    ''' segments are {"/","a/","b/"}: the root listing is searched for "a", a's listing for "b", and
    ''' with i = 3 the listing of b is returned. Each level is a full, paged HTTP listing. The first
    ''' entry whose name matches is taken, so of two entries with the same title only the first is
    ''' reachable.
    ''' </summary>
    Public Overrides Function GetEntries(ByVal id As ResourceId) As Valrador.Fs.ResourceInfo()
        Dim target As Uri = id.Uri
        CheckUri(target)
        Dim contenturi As Uri = Nothing
        ' baseuri is the URI of the folder being listed; InnerGetEntries builds child ids under
        ' it.
        Dim baseuri As New Uri("gdocs:/")
        Dim i As Integer = 1

        If target.Segments.Length <= 1 Then
            Return InnerGetEntries(contenturi, baseuri).ToArray
        Else
            While True
                Dim r As List(Of ResourceInfo) = InnerGetEntries(contenturi, baseuri)
                If i >= target.Segments.Length Then Return r.ToArray

                Dim seg As String = target.Segments(i)
                If seg.EndsWith("/") Then seg = seg.Substring(0, seg.Length - 1)
                seg = Uri.UnescapeDataString(seg)
                For j As Integer = 0 To r.Count - 1
                    If UriUtil.GetLastName(r(j).Id.Uri) = seg Then
                        ' A matching entry that is a file cannot be descended into, so a path
                        ' through a file, or ending at one, is reported as not found.
                        If Not r(j).IsCollection Then Throw New RemoteResourceNotFoundException(target)
                        contenturi = New Uri(r(j).Properties("content").Value)
                        i += 1
                        baseuri = r(j).Id.Uri
                        ' The GoTo leaves the For and starts the next While pass. Falling out of
                        ' the For means no entry matched.
                        GoTo NextGenerationPlease ' Used as 2 loops.
                    End If
                Next
                Throw New RemoteResourceNotFoundException(target)
NextGenerationPlease:
            End While
        End If
    End Function

    ''' <summary>
    ''' Resolves a path to one entry. Unlike GetEntries, it returns on the last segment before
    ''' requiring a folder, so files are found. For gdocs:/a/f.txt (segments {"/","a/","f.txt"}) it
    ''' searches the root for "a"; since i + 1 = 2 &lt; 3 it descends, then searches a's listing for
    ''' "f.txt", where i + 1 = 3 ends the walk.
    ''' </summary>
    Public Overrides Function GetInfo(ByVal target As System.Uri) As Valrador.Fs.ResourceInfo
        CheckUri(target)
        Dim contenturi As Uri = Nothing
        Dim baseuri As New Uri("gdocs:/")
        Dim i As Integer = 1

        If target.Segments.Length <= 1 Then
            'Always root level is a collection.
            Dim info As New ResourceInfo(New ResourceId(target, Me), True, 0, Nothing)
            ' The root is not an entry in any listing, so it is built here. Its resourceId
            ' "folder:root" lets CreateCollection and OpenWrite build URLs when the parent is the
            ' root.
            info.Properties.Add("resourceId", "folder:root", "", False)
            'folder does not have own created time and lastmodified time.
            info.CanCopy = False
            info.CanDelete = False
            info.CanMove = False
            info.CanRename = False
            info.CanSetInfo = False
            Return info
        Else
            While True
                Dim r As List(Of ResourceInfo) = InnerGetEntries(contenturi, baseuri)
                ' The segment is unescaped before comparison with the last name of ids built from
                ' entry titles, so "my%20doc" matches the title "my doc".
                Dim seg As String = target.Segments(i) 'It ends with "/" when it is a collection
                If seg.EndsWith("/") Then seg = seg.Substring(0, seg.Length - 1)
                seg = Uri.UnescapeDataString(seg)

                For j As Integer = 0 To r.Count - 1
                    If UriUtil.GetLastName(r(j).Id.Uri) = seg Then
                        'Last segment?
                        If i + 1 >= target.Segments.Length Then Return r(j)
                        If Not r(j).IsCollection Then Throw New RemoteResourceNotFoundException(target)
                        contenturi = New Uri(r(j).Properties("content").Value)
                        i += 1
                        baseuri = r(j).Id.Uri
                        GoTo NextGenerationPlease ' Used as 2 loops.
                    End If
                Next
                Throw New RemoteResourceNotFoundException(target)
NextGenerationPlease:
            End While
        End If
    End Function

    ''' <summary>
    ''' Lists one folder feed. Nothing contenturi means the root feed, and root is then True. It
    ''' follows rel="next" links page by page and accumulates every accepted entry into one list.
    ''' </summary>
    Private Function InnerGetEntries(ByVal contenturi As Uri, ByVal baseuri As Uri) As List(Of ResourceInfo)
        Dim root As Boolean
        If contenturi Is Nothing Then contenturi = New Uri(My.Settings.FeedUri & "folder%3Aroot/contents") : root = True

        Dim result As New List(Of ResourceInfo)
        Dim nexturi As Uri = contenturi
        While True
            Dim req As HttpWebRequest
            req = HttpWebRequest.Create(nexturi)
            req.Method = "GET"
            ' Reading Auth here can trigger the login on the first listing.
            req.Headers.Add("Authorization", Auth)
            req.Headers.Add("GData-Version", "3.0")
            req.ContentLength = 0
            req.Proxy = Me.Proxy

            Dim responsebuf As String = ""
            Try
                Using response As HttpWebResponse = req.GetResponse
                    Using sr As New System.IO.StreamReader(response.GetResponseStream)
                        While Not sr.EndOfStream
                            ' ReadToEnd consumes the whole body in one pass, so the loop body runs
                            ' once and parsing starts from the complete text.
                            responsebuf = sr.ReadToEnd
                        End While
                    End Using
                End Using
            Catch ex As WebException
                ' The error body is read and discarded, then the WebException is rethrown.
                Using response As HttpWebResponse = ex.Response
                    If response IsNot Nothing Then
                        Using sr As New System.IO.StreamReader(response.GetResponseStream)
                            While Not sr.EndOfStream
                                Dim line As String = sr.ReadLine
                            End While

                        End Using
                    End If
                End Using
                Throw
            End Try

            Dim doc As New Xml.XmlDocument
            ' With no resolver, external DTDs or entities referenced by the response are not
            ' fetched.
            doc.XmlResolver = Nothing
            doc.LoadXml(responsebuf)
            ' The feed element is taken as the document's second top-level node, index 1.
            Dim feed As Xml.XmlNode = doc.ChildNodes(1)

            ' nexturi is reset for each page, so the outer loop ends at the first page without a
            ' rel="next" link.
            nexturi = Nothing
            For Each e As Xml.XmlNode In feed.ChildNodes
                Select Case e.Name
                    Case "link"
                        If e.Attributes("rel").Value = "next" Then
                            nexturi = New Uri(e.Attributes("href").Value)
                        End If
                    Case "entry"
                        Dim info As New ResourceInfo
                        Dim valid As Boolean = True
                        Dim title As String = ""
                        For Each k As Xml.XmlNode In e.ChildNodes
                            ' Child elements are dispatched by namespace, then by local name.
                            ' Elements in the docs namespace are skipped.
                            Select Case k.NamespaceURI
                                Case "http://schemas.google.com/g/2005"
                                    Select Case k.LocalName
                                        Case "resourceId"
                                            info.Properties.Add("resourceId", k.InnerText, "", False)
                                        Case "lastViewed"
                                            ' DateTime.Parse uses the current culture and throws
                                            ' on text it cannot read, which aborts the whole
                                            ' listing.
                                            info.LastAccessTime = DateTime.Parse(k.InnerText)
                                        Case "quotaBytesUsed"
                                            info.Size = Int64.Parse(k.InnerText)
                                    End Select
                                Case "http://schemas.google.com/docs/2007"
                                Case "http://www.w3.org/2005/Atom"
                                    Select Case k.LocalName
                                        Case "id"
                                            Dim id As String = k.InnerText
                                            ' Stores the Atom id without its first 32 characters.
                                            ' Substring throws if the id is shorter.
                                            info.Properties.Add("id", id.Substring(32), "", False)
                                        Case "title"
                                            title = k.InnerText
                                        Case "published"
                                            info.CreationTime = DateTime.Parse(k.InnerText)
                                        Case "updated"
                                            info.LastModifiedTime = DateTime.Parse(k.InnerText)
                                        Case "content"
                                            ' The "src" of content is the URL used to descend into
                                            ' a folder (GetEntries, GetInfo) and to download a
                                            ' file (OpenRead).
                                            info.Properties.Add("content", k.Attributes("src").InnerText, "", False)
                                        Case "category"
                                            'category.scheme, category.term
                                            If k.Attributes("scheme").InnerText = "http://schemas.google.com/g/2005#kind" Then
                                                info.Properties.Add("category", k.Attributes("term").InnerText, "", False)
                                                If info.Properties("category").Value = "http://schemas.google.com/docs/2007#folder" Then
                                                    info.IsCollection = True
                                                End If
                                            End If
                                        Case "link"
                                            ' In the root listing, an entry whose parent link
                                            ' points anywhere other than the root feed is dropped.
                                            ' Entries with no parent link are kept.
                                            If root AndAlso k.Attributes("rel").Value = "http://schemas.google.com/docs/2007#parent" AndAlso _
                                             k.Attributes("href").Value & "/contents" <> contenturi.AbsoluteUri Then
                                                valid = False
                                                ' Jumps past the remaining child elements; valid =
                                                ' False then skips the entry.
                                                GoTo SkipThisEntry
                                            End If
                                    End Select
                            End Select
                        Next
SkipThisEntry:
                        If Not valid Then Continue For

                        If info.IsCollection Then
                            ' Folders get a trailing slash, as folder URIs have it.
                            info.Id = New ResourceId(UriUtil.AddLastSlash(UriUtil.CombineName(baseuri, title)), Me)
                        Else
                            info.Id = New ResourceId(UriUtil.CombineName(baseuri, title), Me)
                        End If
                        ' Entries allow deletion only, matching Ability.
                        info.CanCopy = False
                        info.CanDelete = True
                        info.CanMove = False
                        info.CanRename = False
                        info.CanSetInfo = False
                        result.Add(info)
                End Select
            Next

            If nexturi Is Nothing Then Exit While
        End While

        Return result
    End Function
#End Region
#Region " Utilities "
    ''' <summary>
    ''' Delete resource.
    ''' </summary>
    ''' <param name="target">Target</param>
    ''' <remarks>Throw exception when the target doesn't exist.</remarks>
    Public Overrides Sub Delete(ByVal id As ResourceId)
        ' GetInfo throws RemoteResourceNotFoundException for a missing path, before any DELETE is
        ' sent.
        Dim info As ResourceInfo = Me.GetInfo(id.Uri)

        Dim requri As Uri
        ' TrashOnDelete True sends a plain DELETE on the entry; False appends the query
        ' "delete=true".
        If Me.TrashOnDelete Then
            requri = New Uri(My.Settings.FeedUri & Uri.EscapeDataString(info.Properties("resourceId").Value))
        Else
            requri = New Uri(My.Settings.FeedUri & Uri.EscapeDataString(info.Properties("resourceId").Value) & "?delete=true")
        End If

        Dim req As HttpWebRequest
        req = HttpWebRequest.Create(requri)
        req.Method = "DELETE"
        req.Headers.Add("Authorization", Auth)
        req.Headers.Add("GData-Version", "3.0")
        ' "If-Match: *" matches any current version of the entry, so the delete does not depend on
        ' a known ETag.
        req.Headers.Add(HttpRequestHeader.IfMatch, "*")
        req.ContentLength = 0
        req.Proxy = Me.Proxy

        Try
            Using response As HttpWebResponse = req.GetResponse
                ' The body is closed unread; only success matters, because a failing status
                ' surfaces as a WebException.
                With response.GetResponseStream
                    .Close()
                End With
            End Using
        Catch ex As WebException
            Using response As HttpWebResponse = ex.Response
                If response IsNot Nothing Then
                    Using sr As New System.IO.StreamReader(response.GetResponseStream)
                        While Not sr.EndOfStream
                            Dim line As String = sr.ReadLine
                        End While

                    End Using
                End If
            End Using
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Create collection.
    ''' </summary>
    ''' <param name="target">Target to create</param>
    ''' <remarks>Throw exception when the same name item is in the parent, or fail to create collection.</remarks>
    Public Overrides Function CreateCollection(ByVal parentid As ResourceId, ByVal name As String) As ReturnedInfo
        ' The new folder URI gets a trailing slash, like folder ids from listings. The root itself
        ' cannot be created.
        Dim target As Uri = UriUtil.AddLastSlash(UriUtil.CombineName(parentid.Uri, name))
        'If root
        If target.Segments.Length <= 1 Then Throw New ArgumentOutOfRangeException()

        ' The parent's resourceId names the contents feed that the new folder entry is posted to.
        Dim info As ResourceInfo = Me.GetInfo(UriUtil.GetParent(target))

        Dim requri As Uri
        requri = New Uri(My.Settings.FeedUri & Uri.EscapeDataString(info.Properties("resourceId").Value) & "/contents")
        Dim req As HttpWebRequest
        req = HttpWebRequest.Create(requri)
        req.Method = "POST"
        req.Headers.Add("Authorization", Auth)
        req.Headers.Add("GData-Version", "3.0")
        req.ContentType = "application/atom+xml"
        req.Proxy = Me.Proxy
        ' Buffering the small XML body lets the request be sent with a known content length.
        req.AllowWriteStreamBuffering = True

        Try
            ' StreamWriter over a stream writes UTF-8 without a byte order mark, which agrees with
            ' the declaration on the first line.
            Using ws As New System.IO.StreamWriter(req.GetRequestStream)
                ws.WriteLine("<?xml version='1.0' encoding='UTF-8'?>")
                ws.WriteLine("<entry xmlns=""http://www.w3.org/2005/Atom"">")
                ws.WriteLine("<category scheme=""http://schemas.google.com/g/2005#kind"" term=""http://schemas.google.com/docs/2007#folder""/>")
                ' The name is unescaped from the URI, then XML-escaped; "a%26b" becomes a&b and is
                ' written as a&amp;b.
                ws.WriteLine("<title>" & System.Security.SecurityElement.Escape(Uri.UnescapeDataString(UriUtil.GetLastSegment(target))) & "</title>")
                ws.WriteLine("</entry>")
            End Using

            Using response As HttpWebResponse = req.GetResponse
                With response.GetResponseStream
                    .Close()
                End With

                ' Any success code other than 201 Created is treated as a failure.
                If response.StatusCode <> HttpStatusCode.Created Then _
                    Throw New SimpleWebException("unassumed status code", WebExceptionStatus.UnknownError)
            End Using
        Catch ex As WebException
            Using response As HttpWebResponse = ex.Response
                If response IsNot Nothing Then
                    Using sr As New System.IO.StreamReader(response.GetResponseStream)
                        While Not sr.EndOfStream
                            Dim line As String = sr.ReadLine
                        End While

                    End Using
                End If
            End Using
            Throw
        End Try
        ' The returned id is built from the requested name, not read from the server's reply.
        Return New ResourceId(target, Me)
    End Function

    ''' <summary>
    ''' Move resource.
    ''' </summary>
    ''' <param name="source">Move source</param>
    ''' <param name="destination">Move destination</param>
    Public Overrides Function Move(ByVal id As ResourceId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As ReturnedInfo

    End Function

    ''' <summary>
    ''' Copy, info updates and property updates always throw NotSupportedException, in line with
    ''' Ability.
    ''' </summary>
    Public Overrides Function Copy(ByVal id As ResourceId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As ReturnedInfo
        Throw New NotSupportedException
    End Function

    Public Overrides Function SetResourceInfo(ByVal info As ResourceInfo, ByVal original As ResourceInfo) As ReturnedInfo
        Throw New NotSupportedException
    End Function

    Public Overrides Function SetProperties(ByVal id As ResourceId, ByVal prop As ResourceProperties) As ReturnedInfo
        Throw New NotSupportedException
    End Function

#End Region
#Region " Stream "
    ''' <summary>
    ''' Ignores the requested range and always streams the whole file. start and length are only
    ''' checked (start &gt;= 0, length &lt;&gt; 0) and then rewritten. A call with start = 100 and
    ''' length = 50 gets the full content, with start = 0 and length = -1, meaning unknown length,
    ''' so the caller must skip bytes itself.
    ''' </summary>
    Public Overrides Function OpenRead(ByVal id As ResourceId, ByRef start As Long, ByRef length As Long) As System.IO.Stream
        If start < 0 Then Throw New ArgumentOutOfRangeException("start")
        If length = 0 Then Throw New ArgumentOutOfRangeException("length")
        CheckUri(id.Uri)

        ' The path lookup gives the entry's content URL; GetInfo throws if the path does not
        ' exist.
        Dim info As ResourceInfo = Me.GetInfo(id.Uri)

        Dim requri As Uri
        requri = New Uri(info.Properties("content").Value)
        Dim req As HttpWebRequest
        req = HttpWebRequest.Create(requri)
        req.Method = "GET"
        req.Headers.Add("Authorization", Auth)
        req.Headers.Add("GData-Version", "3.0")
        ' Compression is requested explicitly, and the returned encoding is decoded by hand below.
        req.Headers.Add(HttpRequestHeader.AcceptEncoding, "deflate, gzip")
        req.ContentLength = 0
        req.Proxy = Me.Proxy

        Dim response As HttpWebResponse
        Try
            ' The response is not disposed here: the caller owns the returned stream, and closing
            ' it releases the response.
            response = req.GetResponse
        Catch ex As WebException
            Using response2 As HttpWebResponse = ex.Response
                If response2 IsNot Nothing Then
                    Using sr As New System.IO.StreamReader(response2.GetResponseStream)
                        While Not sr.EndOfStream
                            Dim line As String = sr.ReadLine
                        End While

                    End Using
                End If
            End Using
            Throw
        End Try

        Dim stream As System.IO.Stream = response.GetResponseStream

        ' A missing Content-Encoding header, or an unlisted encoding, returns the raw stream.
        If response.Headers(HttpResponseHeader.ContentEncoding) IsNot Nothing Then
            Select Case response.Headers(HttpResponseHeader.ContentEncoding).ToLower
                Case "gzip", "x-gzip"
                    stream = New System.IO.Compression.GZipStream(stream, System.IO.Compression.CompressionMode.Decompress)
                Case "deflate"
                    stream = New ZlibStream(stream, System.IO.Compression.CompressionMode.Decompress, False, True)
                Case Else
            End Select
        End If

        start = 0
        length = -1
        Return stream
    End Function

    ''' <summary>
    ''' Starts an upload of a new file: the parent is resolved, a chunked POST is opened into the
    ''' parent's contents feed, and a stream limited to length bytes is returned. length must be
    ''' &gt;= 0, and 0 is accepted. The server's answer is awaited only when that stream is closed.
    ''' </summary>
    Public Overrides Function OpenWrite(ByVal parentid As ResourceId, ByVal name As String, ByVal length As Long, ByVal prop As ResourceProperties) As System.IO.Stream
        Dim target As Uri = UriUtil.CombineName(parentid.Uri, name)
        If length < 0 Then Throw New ArgumentOutOfRangeException("length")
        CheckUri(target)
        'If root
        If target.Segments.Length <= 1 Then Throw New ArgumentOutOfRangeException()

        ' A parent that does not exist fails here, before any upload request is made.
        Dim info As ResourceInfo = Me.GetInfo(UriUtil.GetParent(target))

        Dim requri As Uri
        requri = New Uri(My.Settings.FeedUri & Uri.EscapeDataString(info.Properties("resourceId").Value) & "/contents?convert=false")
        Dim req As HttpWebRequest
        req = HttpWebRequest.Create(requri)
        req.Method = "POST"
        req.Headers.Add("Authorization", Auth)
        req.Headers.Add("GData-Version", "3.0")
        ' The file name travels in the Slug header, escaped because header values must be ASCII;
        ' "a b.txt" is sent as "a%20b.txt".
        req.Headers.Add("Slug", Uri.EscapeDataString(name))
        req.ContentType = "application/octet-stream"
        req.Proxy = Me.Proxy
        ' Without buffering and with chunked transfer, data goes out as it is written, no total
        ' size is needed up front, and memory use stays bounded.
        req.AllowWriteStreamBuffering = False
        req.SendChunked = True

        Dim writestream As System.IO.Stream = Nothing
        Try
            writestream = req.GetRequestStream
        Catch ex As WebException
            Using response As HttpWebResponse = ex.Response
                If response IsNot Nothing Then
                    Using sr As New System.IO.StreamReader(response.GetResponseStream)
                        While Not sr.EndOfStream
                            Dim line As String = sr.ReadLine
                        End While

                    End Using
                End If
            End Using
            Throw
        End Try

        ' If wrapping fails, the already opened request stream is closed before rethrowing, so it
        ' does not linger.
        Dim cn As CloseNotifyStream = Nothing
        Try
            cn = New CloseNotifyStream(writestream)
            AddHandler cn.CloseEvent, AddressOf WriteStream_Close
        Catch ex As Exception
            If writestream IsNot Nothing Then writestream.Close()
            Throw
        End Try

        With cn
            ' The order {req, target} is relied on: WriteStream_Close reads index 0 and CloseWrite
            ' reads index 1.
            .Tag = New Object() {req, target}
            Return New PartialStream(cn, length)
        End With
    End Function

    ''' <summary>
    ''' Runs when the upload stream is closed. GetResponse completes the chunked request and returns
    ''' the server's answer. Exceptions thrown here, including a non-201 status, leave through the
    ''' close that raised the event.
    ''' </summary>
    Protected Sub WriteStream_Close(ByVal sender As Object, ByVal e As EventArgs)
        Dim taglist() As Object = CType(sender, CloseNotifyStream).Tag
        Dim req As HttpWebRequest = taglist(0)
        Dim target As Uri = taglist(1)

        Try
            Using response As HttpWebResponse = req.GetResponse
                With response.GetResponseStream
                    .Close()
                End With

                If response.StatusCode <> HttpStatusCode.Created Then _
                    Throw New SimpleWebException("unassumed status code", WebExceptionStatus.UnknownError)
            End Using
        Catch ex As WebException
            Using response As HttpWebResponse = ex.Response
                If response IsNot Nothing Then
                    Using sr As New System.IO.StreamReader(response.GetResponseStream)
                        While Not sr.EndOfStream
                            Dim line As String = sr.ReadLine
                        End While

                    End Using
                End If
            End Using
            Throw
        End Try
    End Sub

    Public Overrides Function OpenWriteOver(ByVal id As ResourceId, ByVal length As Long) As System.IO.Stream
        Throw New NotSupportedException
    End Function

    Public Overrides Function OpenWriteResume(ByVal id As ResourceId, ByRef start As Long, ByRef length As Long) As System.IO.Stream
        Throw New NotSupportedException
    End Function

    ''' <summary>Closes the upload stream (which reads the answer) and returns the new file's id.</summary>
    Public Overrides Function CloseWrite(ByVal st As System.IO.Stream) As ReturnedInfo
        st.Close()
        ' st must be the PartialStream returned by OpenWrite; any other stream fails the cast. The
        ' returned id is the target URI computed at open time.
        Dim cn As CloseNotifyStream = CType(CType(st, PartialStream).BaseStream, CloseNotifyStream)
        Return New ResourceId(CType(CType(cn.Tag, Object())(1), Uri), Me)
    End Function

    ''' <summary>
    ''' Locks throw NotImplementedException; Ability does not advertise them.
    ''' </summary>
    Public Overrides Function GetLock(ByVal id As ResourceId, ByVal owner As String, ByVal timeoutseconds As Integer, ByVal scope As LockScope) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub ReleaseLock(ByVal id As ResourceId, ByVal locktoken As String)
        Throw New NotImplementedException()
    End Sub
#End Region
#End Region
#Region " Supplement "
    Private Sub CheckUri(ByVal target As Uri)
        If target.Scheme <> "gdocs" Then _
                                    Throw New NotSupportedException("Schema of target Uri is not supported.")
        If target.Authority.Length > 0 Then _
            Throw New NotSupportedException("This scheme does not support authority.")
        If target.Fragment.Length > 0 Then _
            Throw New NotSupportedException("Target URI cannot contain fragment.")
        If target.UserInfo.Length > 0 Then _
            Throw New NotSupportedException("Target URI cannot contain userinfo.")
    End Sub
#End Region

End Class
