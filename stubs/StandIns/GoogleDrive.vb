' STAND-IN: Google Drive for the Google Drive plug-in (007): Google's OAuth 2.0 sign-in with PKCE
' (o/oauth2/v2/auth, token) and the Drive v3 endpoints GoogledriveFs calls (about, files: list by
' parent with paging, metadata, create, patch, delete, copy, permissions, alt=media with Range;
' upload/drive/v3/files with uploadType=resumable). Each file's content is kept in the service
' folder under its id; ids, names, parents and the rest in index.txt beside them.
Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization.Json
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Public Class GoogleDrive
    Implements IStandIn

    Private Const FolderType As String = "application/vnd.google-apps.folder"
    ''' <summary>The most items one list page holds, whatever pageSize asks.</summary>
    Private Const PageLimit As Integer = 20
    Private Shared ReadOnly SignIn As New OAuth2SignIn
    Private ReadOnly Lock As New Object
    Private Items As Dictionary(Of String, Item)
    Private ReadOnly Sessions As New Concurrent.ConcurrentDictionary(Of String, Item)

    Private Class Item
        Public Id, Parent, Name, Mime, Modified, Created, Md5 As String
        Public Trashed, Linked As Boolean
        Public Props As New Dictionary(Of String, String)
        Public Function Clone() As Item
            Dim c As Item = DirectCast(MemberwiseClone(), Item)
            c.Props = New Dictionary(Of String, String)(Props)
            Return c
        End Function
    End Class

    Public ReadOnly Property Name As String Implements IStandIn.Name
        Get
            Return "googledrive"
        End Get
    End Property

    Private ReadOnly Property Folder As String
        Get
            Return ServiceFolder(Name)
        End Get
    End Property

    Public Sub Handle(ctx As HttpListenerContext, path As String) Implements IStandIn.Handle
        If path = "/o/oauth2/v2/auth" Then
            SignIn.Authorize(ctx)
            Return
        ElseIf path = "/token" Then
            SignIn.Token(ctx)
            Return
        End If
        If Not SignIn.Check(ctx) Then Return
        Dim m As String = ctx.Request.HttpMethod
        Dim q As Specialized.NameValueCollection = ctx.Request.QueryString
        Dim seg As String() = path.Trim("/"c).Split("/"c)
        SyncLock Lock
            If Items Is Nothing Then Load()
        End SyncLock
        If path.StartsWith("/upload/drive/v3/files") Then
            If m = "PUT" AndAlso q("upload_id") IsNot Nothing Then
                Receive(ctx, q("upload_id"))
            ElseIf q("uploadType") = "resumable" AndAlso (m = "POST" AndAlso seg.Length = 4 OrElse m = "PATCH" AndAlso seg.Length = 5) Then
                StartUpload(ctx, If(seg.Length = 5, seg(4), Nothing))
            Else
                Fail(ctx, 400, "Only resumable uploads are served.")
            End If
            Return
        End If
        If path = "/drive/v3/about" AndAlso m = "GET" Then
            About(ctx)
            Return
        End If
        If seg.Length < 3 OrElse seg(0) <> "drive" OrElse seg(1) <> "v3" OrElse seg(2) <> "files" Then
            Fail(ctx, 404, "Not found.")
            Return
        End If
        If seg.Length = 3 Then
            If m = "GET" Then
                List(ctx)
            ElseIf m = "POST" Then
                Dim j As XElement = ReadJson(ctx)
                Dim it As New Item With {.Id = OAuth2SignIn.NewToken, .Mime = If(Str(j, "mimeType"), "application/octet-stream"), .Created = Now8601()}
                Apply(it, j, If(First(j, "parents"), "root"))
                If it.Mime <> FolderType Then File.WriteAllBytes(BlobPath(it.Id), New Byte() {})
                it.Md5 = If(it.Mime = FolderType, Nothing, Md5Hex(New Byte() {}))
                Store(ctx, it)
            Else
                Fail(ctx, 405, "Method not allowed.")
            End If
            Return
        End If
        Dim target As Item = Find(seg(3))
        If target Is Nothing Then
            Fail(ctx, 404, "File not found: " & seg(3) & ".")
        ElseIf seg.Length = 4 AndAlso m = "GET" AndAlso q("alt") = "media" Then
            Media(ctx, target)
        ElseIf seg.Length = 4 AndAlso m = "GET" Then
            Reply(ctx, 200, "application/json", ToJson(target, ctx))
        ElseIf seg.Length = 4 AndAlso m = "PATCH" Then
            Dim it As Item = target.Clone
            ' addParents replaces the single parent and removeParents is ignored; Drive v3 adds to
            ' the parents list and removes the ids named in removeParents from it.
            Dim add As String = q("addParents")
            If add IsNot Nothing AndAlso Find(add) Is Nothing Then
                Fail(ctx, 404, "File not found: " & add & ".")
                Return
            End If
            Apply(it, ReadJson(ctx), If(add, it.Parent))
            Store(ctx, it)
        ElseIf seg.Length = 4 AndAlso m = "DELETE" Then
            SyncLock Lock
                Remove(target.Id)
                Save()
            End SyncLock
            Reply(ctx, 204, Nothing, New Byte() {})
        ElseIf seg.Length = 5 AndAlso seg(4) = "copy" AndAlso m = "POST" Then
            If target.Mime = FolderType Then
                Fail(ctx, 403, "Folders cannot be copied.")
                Return
            End If
            Dim it As Item = target.Clone
            it.Id = OAuth2SignIn.NewToken
            it.Name = "Copy of " & target.Name
            it.Linked = False
            it.Created = Now8601()
            Dim j As XElement = ReadJson(ctx)
            Apply(it, j, If(First(j, "parents"), target.Parent))
            File.Copy(BlobPath(target.Id), BlobPath(it.Id))
            Store(ctx, it)
        ElseIf seg.Length = 5 AndAlso seg(4) = "permissions" AndAlso m = "POST" Then
            Dim j As XElement = ReadJson(ctx)
            If Str(j, "type") <> "anyone" Then
                Fail(ctx, 400, "Only permissions of type anyone are served.")
                Return
            End If
            SyncLock Lock
                target.Linked = True
                Save()
            End SyncLock
            Reply(ctx, 200, "application/json", "{""kind"":""drive#permission"",""id"":""anyoneWithLink"",""type"":""anyone"",""role"":" & Js(If(Str(j, "role"), "reader")) & "}")
        ElseIf seg.Length = 6 AndAlso seg(4) = "permissions" AndAlso m = "DELETE" Then
            If seg(5) <> "anyoneWithLink" OrElse Not target.Linked Then
                Fail(ctx, 404, "Permission not found: " & seg(5) & ".")
                Return
            End If
            SyncLock Lock
                target.Linked = False
                Save()
            End SyncLock
            Reply(ctx, 204, Nothing, New Byte() {})
        Else
            Fail(ctx, 404, "Not found.")
        End If
    End Sub

    Private Sub About(ctx As HttpListenerContext)
        Dim used, trash As Long
        SyncLock Lock
            For Each it As Item In Items.Values
                If it.Mime = FolderType Then Continue For
                Dim n As Long = New FileInfo(BlobPath(it.Id)).Length
                If it.Trashed Then trash += n Else used += n
            Next
        End SyncLock
        ' The fields parameter is ignored; Drive v3 answers an about.get without fields with 400.
        Reply(ctx, 200, "application/json", "{""user"":{""kind"":""drive#user"",""displayName"":""Stand-in User"",""emailAddress"":""user@googledrive.invalid""}," &
              """storageQuota"":{""limit"":""16106127360"",""usage"":""" & (used + trash).ToString & """,""usageInDrive"":""" & used.ToString & """,""usageInDriveTrash"":""" & trash.ToString & """}}")
    End Sub

    ''' <summary>files?q=: understands "'id' in parents", "name = '...'" and "trashed = true|false".</summary>
    Private Sub List(ctx As HttpListenerContext)
        ' Other clauses and the and, or and not operators are ignored, so the matched clauses
        ' always combine as AND. orderBy is ignored too, and results are sorted by name. Drive
        ' rejects a query it cannot parse.
        Dim q As String = If(ctx.Request.QueryString("q"), "")
        Dim parent As Match = Regex.Match(q, "'((?:[^'\\]|\\.)*)'\s+in\s+parents")
        Dim nm As Match = Regex.Match(q, "name\s*=\s*'((?:[^'\\]|\\.)*)'")
        Dim trashed As Match = Regex.Match(q, "trashed\s*=\s*(true|false)")
        Dim found As New List(Of Item)
        SyncLock Lock
            For Each it As Item In Items.Values
                If parent.Success AndAlso it.Parent <> Unquote(parent.Groups(1).Value) Then Continue For
                If nm.Success AndAlso it.Name <> Unquote(nm.Groups(1).Value) Then Continue For
                If trashed.Success AndAlso it.Trashed <> (trashed.Groups(1).Value = "true") Then Continue For
                If it.Id <> "root" Then found.Add(it)
            Next
        End SyncLock
        found.Sort(Function(a, b) String.CompareOrdinal(a.Name, b.Name))
        Dim start, size As Integer
        Integer.TryParse(ctx.Request.QueryString("pageToken"), start)
        If Not Integer.TryParse(ctx.Request.QueryString("pageSize"), size) OrElse size <= 0 OrElse size > PageLimit Then size = PageLimit
        Dim page As New List(Of String)
        For i As Integer = start To Math.Min(found.Count, start + size) - 1
            page.Add(ToJson(found(i), ctx))
        Next
        Reply(ctx, 200, "application/json", "{""kind"":""drive#fileList""," &
              If(start + size < found.Count, """nextPageToken"":""" & (start + size).ToString & """,", "") &
              """files"":[" & String.Join(",", page) & "]}")
    End Sub

    Private Sub Media(ctx As HttpListenerContext, it As Item)
        If it.Mime = FolderType Then
            Fail(ctx, 403, "Only files with binary content can be downloaded.")
            Return
        End If
        Using fs As New FileStream(BlobPath(it.Id), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim total As Long = fs.Length, first As Long = 0, last As Long = total - 1
            ' A suffix range such as bytes=-500, which HTTP defines as the last 500 bytes, does
            ' not match here, and neither does a list of ranges; the whole file is then sent with
            ' 200.
            Dim range As Match = Regex.Match(If(ctx.Request.Headers("Range"), ""), "^bytes=(\d+)-(\d*)$")
            If range.Success Then
                first = CLng(range.Groups(1).Value)
                If range.Groups(2).Value <> "" Then last = Math.Min(last, CLng(range.Groups(2).Value))
                If first >= total Then
                    ctx.Response.AddHeader("Content-Range", "bytes */" & total.ToString)
                    Fail(ctx, 416, "Requested range not satisfiable.")
                    Return
                End If
                ctx.Response.StatusCode = 206
                ctx.Response.AddHeader("Content-Range", "bytes " & first.ToString & "-" & last.ToString & "/" & total.ToString)
            End If
            ctx.Response.ContentType = "application/octet-stream"
            ctx.Response.ContentLength64 = last - first + 1
            fs.Seek(first, SeekOrigin.Begin)
            Dim buf(65535) As Byte, left As Long = last - first + 1
            While left > 0
                Dim n As Integer = fs.Read(buf, 0, CInt(Math.Min(buf.Length, left)))
                If n = 0 Then Exit While
                ctx.Response.OutputStream.Write(buf, 0, n)
                left -= n
            End While
        End Using
        ctx.Response.Close()
    End Sub

    ''' <summary>Opens a resumable session for a new file (id Nothing) or new content of a file.</summary>
    Private Sub StartUpload(ctx As HttpListenerContext, id As String)
        Dim it As Item
        Dim j As XElement = ReadJson(ctx)
        If id Is Nothing Then
            it = New Item With {.Id = OAuth2SignIn.NewToken, .Mime = If(Str(j, "mimeType"), "application/octet-stream"), .Created = Now8601()}
            it.Parent = If(First(j, "parents"), "root")
            If Find(it.Parent) Is Nothing Then
                Fail(ctx, 404, "File not found: " & it.Parent & ".")
                Return
            End If
        Else
            Dim old As Item = Find(id)
            If old Is Nothing OrElse old.Mime = FolderType Then
                Fail(ctx, 404, "File not found: " & id & ".")
                Return
            End If
            it = old.Clone
        End If
        it.Modified = Nothing
        Apply(it, j, it.Parent)
        Dim sid As String = OAuth2SignIn.NewToken
        Sessions(sid) = it
        ctx.Response.AddHeader("Location", ctx.Request.Url.GetLeftPart(UriPartial.Authority) & "/" & Name & "/upload/drive/v3/files?uploadType=resumable&upload_id=" & sid)
        Reply(ctx, 200, "application/json", "")
    End Sub

    ''' <summary>
    ''' The whole body is taken from one PUT and the session ends with it. Content-Range headers are
    ''' ignored, so Drive's chunked uploads with 308 Resume Incomplete answers are not served.
    ''' </summary>
    Private Sub Receive(ctx As HttpListenerContext, sid As String)
        Dim it As Item = Nothing
        If Not Sessions.TryRemove(sid, it) Then
            Fail(ctx, 404, "No such upload session.")
            Return
        End If
        Dim tmp As String = BlobPath(it.Id) & ".part"
        Using md5 As MD5 = MD5.Create, fs As New FileStream(tmp, FileMode.Create)
            Using cs As New CryptoStream(fs, md5, CryptoStreamMode.Write)
                ctx.Request.InputStream.CopyTo(cs)
            End Using
            it.Md5 = BitConverter.ToString(md5.Hash).Replace("-", "").ToLowerInvariant
        End Using
        SyncLock Lock
            If File.Exists(BlobPath(it.Id)) Then File.Delete(BlobPath(it.Id))
            File.Move(tmp, BlobPath(it.Id))
        End SyncLock
        Store(ctx, it)
    End Sub

    ''' <summary>Takes name, trashed, modifiedTime and appProperties from a request body.</summary>
    Private Shared Sub Apply(it As Item, j As XElement, parent As String)
        it.Parent = parent
        If Str(j, "name") IsNot Nothing Then it.Name = Str(j, "name")
        If Str(j, "trashed") IsNot Nothing Then it.Trashed = Str(j, "trashed") = "true"
        If Str(j, "modifiedTime") IsNot Nothing Then it.Modified = Str(j, "modifiedTime")
        If it.Modified Is Nothing Then it.Modified = Now8601()
        If j.Element("appProperties") IsNot Nothing Then
            For Each p As XElement In j.Element("appProperties").Elements
                it.Props(If(CStr(p.Attribute("item")), p.Name.LocalName)) = p.Value
            Next
        End If
    End Sub

    ''' <summary>Puts the item into the index and answers its metadata.</summary>
    Private Sub Store(ctx As HttpListenerContext, it As Item)
        If it.Name Is Nothing OrElse Find(If(it.Parent, "")) Is Nothing Then
            Fail(ctx, 400, "A name and an existing parent are required.")
            Return
        End If
        SyncLock Lock
            Items(it.Id) = it
            Save()
        End SyncLock
        Reply(ctx, 200, "application/json", ToJson(it, ctx))
    End Sub

    Private Function Find(id As String) As Item
        SyncLock Lock
            Dim it As Item = Nothing
            Items.TryGetValue(id, it)
            Return it
        End SyncLock
    End Function

    ''' <summary>Deletes an item, its descendants and their contents (the lock is held).</summary>
    Private Sub Remove(id As String)
        For Each child As Item In Items.Values.Where(Function(c) c.Parent = id).ToList
            Remove(child.Id)
        Next
        Items.Remove(id)
        If File.Exists(BlobPath(id)) Then File.Delete(BlobPath(id))
    End Sub

    ''' <summary>
    ''' Every field is written whatever the fields parameter asks; Drive v3 without fields returns
    ''' only kind, id, name and mimeType.
    ''' </summary>
    Private Function ToJson(it As Item, ctx As HttpListenerContext) As String
        Dim sb As New StringBuilder("{""kind"":""drive#file"",""id"":" & Js(it.Id) & ",""name"":" & Js(it.Name) & ",""mimeType"":" & Js(it.Mime))
        sb.Append(",""parents"":[" & If(it.Parent = "", "", Js(it.Parent)) & "],""trashed"":" & it.Trashed.ToString.ToLowerInvariant & ",""shared"":" & it.Linked.ToString.ToLowerInvariant)
        sb.Append(",""createdTime"":" & Js(it.Created) & ",""modifiedTime"":" & Js(it.Modified))
        sb.Append(",""webViewLink"":" & Js(ctx.Request.Url.GetLeftPart(UriPartial.Authority) & "/" & Name & "/file/d/" & it.Id & "/view"))
        If it.Mime <> FolderType Then sb.Append(",""size"":""" & New FileInfo(BlobPath(it.Id)).Length.ToString & """,""md5Checksum"":" & Js(it.Md5))
        sb.Append(",""appProperties"":{" & String.Join(",", it.Props.Select(Function(p) Js(p.Key) & ":" & Js(p.Value))) & "}}")
        Return sb.ToString
    End Function

    Private Function BlobPath(id As String) As String
        Return Path.Combine(Folder, id)
    End Function

    Private Sub Load()
        Items = New Dictionary(Of String, Item)
        Dim index As String = Path.Combine(Folder, "index.txt")
        If File.Exists(index) Then
            For Each line As String In File.ReadAllLines(index)
                Dim c As String() = line.Split(ControlChars.Tab)
                If c.Length < 10 Then Continue For
                Dim it As New Item With {.Id = c(0), .Parent = c(1), .Name = Uri.UnescapeDataString(c(2)), .Mime = c(3), .Modified = c(4),
                    .Created = c(5), .Md5 = If(c(6) = "", Nothing, c(6)), .Trashed = c(7) = "1", .Linked = c(8) = "1"}
                Dim props As Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(c(9))
                For Each k As String In props.AllKeys
                    it.Props(k) = props(k)
                Next
                Items(it.Id) = it
            Next
        End If
        If Not Items.ContainsKey("root") Then
            Items("root") = New Item With {.Id = "root", .Parent = "", .Name = "My Drive", .Mime = FolderType, .Modified = Now8601(), .Created = Now8601()}
            Save()
        End If
    End Sub

    Private Sub Save()
        File.WriteAllLines(Path.Combine(Folder, "index.txt"), Items.Values.Select(Function(it) String.Join(ControlChars.Tab,
            it.Id, it.Parent, Uri.EscapeDataString(it.Name), it.Mime, it.Modified, it.Created, If(it.Md5, ""), If(it.Trashed, "1", "0"), If(it.Linked, "1", "0"),
            String.Join("&", it.Props.Select(Function(p) Uri.EscapeDataString(p.Key) & "=" & Uri.EscapeDataString(p.Value))))))
    End Sub

    Private Shared Function ReadJson(ctx As HttpListenerContext) As XElement
        Dim body As Byte() = ReadBody(ctx)
        If body.Length = 0 Then Return New XElement("root")
        Using r As System.Xml.XmlDictionaryReader = JsonReaderWriterFactory.CreateJsonReader(body, System.Xml.XmlDictionaryReaderQuotas.Max)
            Return XElement.Load(r)
        End Using
    End Function

    Private Shared Function Str(j As XElement, key As String) As String
        Dim e As XElement = j.Element(key)
        Return If(e Is Nothing, Nothing, e.Value)
    End Function

    Private Shared Function First(j As XElement, key As String) As String
        Dim e As XElement = j.Element(key)
        Return If(e Is Nothing OrElse Not e.HasElements, Nothing, e.Elements.First.Value)
    End Function

    Private Shared Function Unquote(s As String) As String
        Return Regex.Replace(s, "\\(.)", "$1")
    End Function

    Private Shared Function Js(s As String) As String
        Return If(s Is Nothing, "null", JsonString(s))
    End Function

    Private Shared Function Md5Hex(data As Byte()) As String
        Using md5 As MD5 = MD5.Create
            Return BitConverter.ToString(md5.ComputeHash(data)).Replace("-", "").ToLowerInvariant
        End Using
    End Function

    Private Shared Function Now8601() As String
        Return Date.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub Fail(ctx As HttpListenerContext, status As Integer, message As String)
        Reply(ctx, status, "application/json", "{""error"":{""code"":" & status.ToString & ",""message"":" & Js(message) & "}}")
    End Sub
End Class
