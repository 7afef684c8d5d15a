' STAND-IN: the Google Documents List API 3.0 (docs.google.com/feeds) and its ClientLogin sign-in
' (www.google.com/accounts/ClientLogin) for the Google Docs plug-in (023): ClientLogin (one user,
' STANDIN_GOOGLEDOCS_USER, default "docsuser@example.com", password STANDIN_GOOGLEDOCS_PASSWORD,
' default "docspass"), folder contents feeds with next links, folder creation (Atom POST), upload
' (Slug POST), download (gzip when asked) and delete (If-Match). Items are the files and folders
' under ServiceFolder("googledocs"); a resource id is "folder:" or "file:" and the path in Base64.
' Items are deleted at once, with or without delete=true (no trash is kept).
Imports System.Collections.Concurrent
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Xml.Linq

Public Class GoogleDocs
    Implements IStandIn

    Private Shared ReadOnly A As XNamespace = "http://www.w3.org/2005/Atom"
    Private Shared ReadOnly G As XNamespace = "http://schemas.google.com/g/2005"
    Private Const Kind As String = "http://schemas.google.com/g/2005#kind"
    Private Const DocsNs As String = "http://schemas.google.com/docs/2007"
    Private Const PageSize As Integer = 3   ' entries per feed page, small so next links are used
    Private ReadOnly tokens As New ConcurrentDictionary(Of String, Boolean)
    Private ReadOnly sync As New Object

    Public ReadOnly Property Name As String Implements IStandIn.Name
        Get
            Return "googledocs"
        End Get
    End Property

    Public Sub Handle(ctx As HttpListenerContext, path As String) Implements IStandIn.Handle
        Dim m As String = ctx.Request.HttpMethod
        If path = "/accounts/ClientLogin" AndAlso m = "POST" Then
            ClientLogin(ctx)
            Return
        End If
        Dim h As String = If(ctx.Request.Headers("Authorization"), "")
        If Not h.StartsWith("GoogleLogin auth=") OrElse Not tokens.ContainsKey(h.Substring(17)) Then
            Reply(ctx, 401, "text/plain", "Token invalid")
            Return
        End If
        Dim seg() As String = path.Trim("/"c).Split("/"c).Select(Function(x) Uri.UnescapeDataString(x)).ToArray
        SyncLock sync
            If seg.Length = 2 AndAlso seg(0) = "download" AndAlso m = "GET" Then
                Dim rel As String = Find(seg(1))
                If rel Is Nothing OrElse Not File.Exists(Full(rel)) Then
                    Reply(ctx, 404, "text/plain", "Not Found")
                Else
                    Download(ctx, File.ReadAllBytes(Full(rel)))
                End If
                Return
            End If
            If seg.Length < 5 OrElse String.Join("/", seg.Take(4)) <> "feeds/default/private/full" Then
                Reply(ctx, 404, "text/plain", "Not Found")
                Return
            End If
            Dim target As String = Find(seg(4))
            Dim op As String = m & If(seg.Length > 5, " " & seg(5), "")
            If target Is Nothing Then
                Reply(ctx, 404, "text/plain", "Not Found")
            ElseIf op = "GET contents" AndAlso Directory.Exists(Full(target)) Then
                Contents(ctx, target, seg(4))
            ElseIf op = "POST contents" AndAlso Directory.Exists(Full(target)) Then
                Create(ctx, target)
            ElseIf op = "DELETE" AndAlso target <> "" Then
                ' Any If-Match value is accepted and no etag is compared, because entries here
                ' carry no gd:etag; Google's feed answered a stale etag with 412.
                If ctx.Request.Headers("If-Match") Is Nothing Then
                    Reply(ctx, 412, "text/plain", "If-Match or If-None-Match header or entry etag attribute required")
                    Return
                End If
                If Directory.Exists(Full(target)) Then Directory.Delete(Full(target), True) Else File.Delete(Full(target))
                Reply(ctx, 200, Nothing, "")
            Else
                Reply(ctx, 400, "text/plain", "Invalid request")
            End If
        End SyncLock
    End Sub

    Private Sub ClientLogin(ctx As HttpListenerContext)
        Dim f As Specialized.NameValueCollection = OAuth2SignIn.ReadForm(Encoding.UTF8.GetString(ReadBody(ctx)))
        If f("Email") = If(Environment.GetEnvironmentVariable("STANDIN_GOOGLEDOCS_USER"), "docsuser@example.com") AndAlso
           f("Passwd") = If(Environment.GetEnvironmentVariable("STANDIN_GOOGLEDOCS_PASSWORD"), "docspass") Then
            Dim token As String = OAuth2SignIn.NewToken
            tokens(token) = True
            ' Only the Auth line is sent, and the accountType, service and source form fields are
            ' ignored; Google's ClientLogin answer also carried SID and LSID lines.
            Reply(ctx, 200, "text/plain", "Auth=" & token & vbLf)
        Else
            Reply(ctx, 403, "text/plain", "Error=BadAuthentication" & vbLf)
        End If
    End Sub

    ''' <summary>One page of the folder's children (start-index is 1-based), with a next link when more follow.</summary>
    Private Sub Contents(ctx As HttpListenerContext, rel As String, resid As String)
        Dim start As Integer = If(ctx.Request.QueryString("start-index") Is Nothing, 1, CInt(ctx.Request.QueryString("start-index")))
        Dim all As New List(Of String)
        all.AddRange(Directory.GetDirectories(Full(rel)).Select(Function(p) Combine(rel, Path.GetFileName(p))).OrderBy(Function(n) n, StringComparer.Ordinal))
        all.AddRange(Directory.GetFiles(Full(rel)).Select(Function(p) Combine(rel, Path.GetFileName(p))).OrderBy(Function(n) n, StringComparer.Ordinal))
        Dim self As String = FeedBase() & Uri.EscapeDataString(resid) & "/contents"
        Dim feed As New XElement(A + "feed", New XAttribute(XNamespace.Xmlns + "gd", G.NamespaceName),
                                 New XElement(A + "id", self), New XElement(A + "title", "Folder contents"),
                                 New XElement(A + "link", New XAttribute("rel", "self"), New XAttribute("href", self & "?start-index=" & start.ToString)))
        If start - 1 + PageSize < all.Count Then
            feed.Add(New XElement(A + "link", New XAttribute("rel", "next"), New XAttribute("href", self & "?start-index=" & (start + PageSize).ToString)))
        End If
        feed.Add(all.Skip(start - 1).Take(PageSize).Select(Function(r) Entry(r)))
        ReplyXml(ctx, 200, feed)
    End Sub

    ''' <summary>An Atom entry with the folder category makes a folder; any other body is a file named by Slug.</summary>
    Private Sub Create(ctx As HttpListenerContext, parent As String)
        Dim body() As Byte = ReadBody(ctx)
        Dim title As String
        Dim folder As Boolean = If(ctx.Request.ContentType, "").StartsWith("application/atom+xml")
        If folder Then
            Dim e As XElement = XDocument.Parse(Encoding.UTF8.GetString(body)).Root
            title = CStr(e.Element(A + "title"))
            ' A metadata-only entry of another kind gets 400 here, whereas Google's feed created
            ' an empty document of that kind.
            If Not e.Elements(A + "category").Any(Function(c) CStr(c.Attribute("scheme")) = Kind AndAlso CStr(c.Attribute("term")) = DocsNs & "#folder") Then title = Nothing
        Else
            title = If(ctx.Request.Headers("Slug") Is Nothing, Nothing, Uri.UnescapeDataString(ctx.Request.Headers("Slug")))
        End If
        If String.IsNullOrEmpty(title) OrElse title = "." OrElse title = ".." OrElse title.IndexOfAny({"/"c, "\"c}) >= 0 Then
            Reply(ctx, 400, "text/plain", "Invalid request")
            Return
        End If
        Dim rel As String = Combine(parent, title)
        ' Google Docs allowed several items with the same title in one folder; here a second one
        ' gets 409.
        If File.Exists(Full(rel)) OrElse Directory.Exists(Full(rel)) Then
            Reply(ctx, 409, "text/plain", "An item with this title already exists")
            Return
        End If
        If folder Then Directory.CreateDirectory(Full(rel)) Else File.WriteAllBytes(Full(rel), body)
        ReplyXml(ctx, 201, Entry(rel, True))
    End Sub

    Private Sub Download(ctx As HttpListenerContext, data As Byte())
        If If(ctx.Request.Headers("Accept-Encoding"), "").Contains("gzip") Then
            Using ms As New MemoryStream
                Using gz As New GZipStream(ms, CompressionMode.Compress)
                    gz.Write(data, 0, data.Length)
                End Using
                data = ms.ToArray
            End Using
            ctx.Response.AddHeader("Content-Encoding", "gzip")
        End If
        Reply(ctx, 200, "application/octet-stream", data)
    End Sub

    Private Function Entry(rel As String, Optional alone As Boolean = False) As XElement
        Dim full As String = Me.Full(rel)
        Dim isdir As Boolean = Directory.Exists(full)
        Dim rid As String = ResId(rel, isdir)
        Dim e As New XElement(A + "entry",
            New XElement(A + "id", BaseAddress & Name & "/feeds/id/" & Uri.EscapeDataString(rid)),
            New XElement(A + "published", Iso(Directory.GetCreationTimeUtc(full))),
            New XElement(A + "updated", Iso(Directory.GetLastWriteTimeUtc(full))),
            New XElement(A + "category", New XAttribute("scheme", Kind), New XAttribute("term", DocsNs & If(isdir, "#folder", "#file"))),
            New XElement(A + "title", Path.GetFileName(rel)),
            New XElement(A + "content", New XAttribute("src", If(isdir, FeedBase() & Uri.EscapeDataString(rid) & "/contents", BaseAddress & Name & "/download/" & Uri.EscapeDataString(rid)))),
            New XElement(A + "link", New XAttribute("rel", DocsNs & "#parent"), New XAttribute("href", FeedBase() & Uri.EscapeDataString(ResId(ParentOf(rel), True)))),
            New XElement(G + "resourceId", rid),
            New XElement(G + "lastViewed", Iso(Directory.GetLastAccessTimeUtc(full))),
            New XElement(G + "quotaBytesUsed", If(isdir, 0L, New FileInfo(full).Length)))
        If alone Then e.Add(New XAttribute(XNamespace.Xmlns + "gd", G.NamespaceName))
        Return e
    End Function

    Private Shared Sub ReplyXml(ctx As HttpListenerContext, status As Integer, root As XElement)
        Reply(ctx, status, "application/atom+xml; charset=UTF-8", "<?xml version='1.0' encoding='UTF-8'?>" & root.ToString(SaveOptions.DisableFormatting))
    End Sub

    Private Function FeedBase() As String
        Return BaseAddress & Name & "/feeds/default/private/full/"
    End Function

    Private Shared Function Iso(d As Date) As String
        Return d.ToString("yyyy-MM-ddTHH:mm:ss.fffZ", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function ResId(rel As String, folder As Boolean) As String
        If rel = "" Then Return "folder:root"
        Return If(folder, "folder:", "file:") & Convert.ToBase64String(Encoding.UTF8.GetBytes(rel)).Replace("+", "-").Replace("/", "_")
    End Function

    ''' <summary>The path of the existing item with this resource id, else Nothing.</summary>
    Private Function Find(resid As String) As String
        If resid = "folder:root" Then Return ""
        Dim i As Integer = resid.IndexOf(":"c)
        If i < 0 Then Return Nothing
        Dim rel As String
        Try
            rel = Encoding.UTF8.GetString(Convert.FromBase64String(resid.Substring(i + 1).Replace("-", "+").Replace("_", "/")))
        Catch ex As FormatException
            Return Nothing
        End Try
        If rel.Split("/"c).Any(Function(x) x = "" OrElse x = "." OrElse x = "..") Then Return Nothing
        Dim exists As Boolean = If(resid.StartsWith("folder:"), Directory.Exists(Full(rel)), File.Exists(Full(rel)))
        Return If(exists, rel, Nothing)
    End Function

    Private Function Full(rel As String) As String
        Dim root As String = ServiceFolder(Name)
        Return If(rel = "", root, Path.Combine(root, rel.Replace("/"c, Path.DirectorySeparatorChar)))
    End Function

    Private Shared Function Combine(parent As String, name As String) As String
        Return If(parent = "", name, parent & "/" & name)
    End Function

    Private Shared Function ParentOf(rel As String) As String
        Dim i As Integer = rel.LastIndexOf("/"c)
        Return If(i < 0, "", rel.Substring(0, i))
    End Function
End Class
