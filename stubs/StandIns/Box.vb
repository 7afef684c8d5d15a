' STAND-IN: the Box 2.0 API (api.box.com, upload.box.com and its OAuth2 sign-in) for the Box
' plug-in (020): sign-in (plain), the current user, folder items with paging, file and folder
' info, create folder, rename/move, copy, delete, download with Range, upload and new versions
' (409 on a name conflict), shared links. Items are the files and folders under
' ServiceFolder("box"); ids are handed out per path while the program runs (the root is "0").
Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization.Json
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Public Class Box
    Implements IStandIn

    Private Shared ReadOnly signin As New OAuth2SignIn
    Private ReadOnly sync As New Object
    Private ReadOnly paths As New Dictionary(Of String, String)   ' id -> path under the root, "/"-separated
    Private ReadOnly ids As New Dictionary(Of String, String)     ' path -> id
    Private ReadOnly links As New Dictionary(Of String, String)   ' id -> shared link
    Private lastid As Long = 1000
    Private Const PageSize As Integer = 3   ' largest page of folder items (Box: 1000), small so paging is used

    Public ReadOnly Property Name As String Implements IStandIn.Name
        Get
            Return "box"
        End Get
    End Property

    Public Sub Handle(ctx As HttpListenerContext, path As String) Implements IStandIn.Handle
        Dim m As String = ctx.Request.HttpMethod
        If path = "/oauth2/authorize" Then
            signin.Authorize(ctx)
            Return
        ElseIf path = "/oauth2/token" AndAlso m = "POST" Then
            signin.Token(ctx)
            Return
        End If
        If Not signin.Check(ctx) Then Return
        Dim seg() As String = path.Trim("/"c).Split("/"c)
        SyncLock sync
            If seg.Length >= 4 AndAlso seg(0) = "upload" AndAlso m = "POST" Then
                Upload(ctx, If(seg(3) = "content", Nothing, seg(3)))
            ElseIf seg(0) <> "2.0" OrElse seg.Length < 2 Then
                BoxError(ctx, 404, "not_found")
            ElseIf seg(1) = "users" AndAlso m = "GET" Then
                Reply(ctx, 200, "application/json", "{""type"":""user"",""id"":""1"",""name"":" & JsonString(Environment.UserName) &
                      ",""login"":" & JsonString(Environment.UserName & "@localhost") & ",""language"":""en"",""space_amount"":10737418240,""space_used"":" &
                      Size(Root).ToString & ",""max_upload_size"":2147483648}")
            ElseIf seg(1) = "folders" AndAlso seg.Length = 2 AndAlso m = "POST" Then
                Dim j As XElement = ReadJson(ReadBody(ctx))
                Dim parent As String = Find(J2(j, "parent", "id"), True)
                If parent Is Nothing Then
                    BoxError(ctx, 404, "not_found")
                ElseIf CheckFree(ctx, parent, J2(j, "name", Nothing)) Then
                    Dim rel As String = Combine(parent, J2(j, "name", Nothing))
                    Directory.CreateDirectory(Full(rel))
                    Reply(ctx, 201, "application/json", ItemJson(rel))
                End If
            ElseIf (seg(1) = "folders" OrElse seg(1) = "files") AndAlso seg.Length >= 3 Then
                Dim rel As String = Find(seg(2), seg(1) = "folders")
                Dim op As String = m & If(seg.Length > 3, " " & seg(3), "")
                If rel Is Nothing Then
                    BoxError(ctx, 404, "not_found")
                ElseIf op = "GET" Then
                    Reply(ctx, 200, "application/json", ItemJson(rel))
                ElseIf op = "GET items" Then
                    Items(ctx, rel)
                ElseIf op = "GET content" Then
                    ' File content is sent directly here, with status 200 or 206. Box instead
                    ' answers a download request with a redirect to the content location.
                    Download(ctx, Full(rel))
                ElseIf op = "PUT" Then
                    Update(ctx, seg(2), rel)
                ElseIf op = "POST copy" Then
                    Copy(ctx, rel)
                ElseIf op = "DELETE" Then
                    ' A folder is deleted here with everything in it, whether or not
                    ' recursive=true is given. Box refuses to delete a non-empty folder without
                    ' that parameter.
                    If Directory.Exists(Full(rel)) Then Directory.Delete(Full(rel), True) Else File.Delete(Full(rel))
                    Forget(rel)
                    Reply(ctx, 204, Nothing, "")
                Else
                    BoxError(ctx, 405, "method_not_allowed")
                End If
            Else
                BoxError(ctx, 404, "not_found")
            End If
        End SyncLock
    End Sub

    Private Sub Items(ctx As HttpListenerContext, rel As String)
        Dim offset As Integer = If(ctx.Request.QueryString("offset") Is Nothing, 0, CInt(ctx.Request.QueryString("offset")))
        Dim limit As Integer = Math.Min(PageSize, If(ctx.Request.QueryString("limit") Is Nothing, 100, CInt(ctx.Request.QueryString("limit"))))
        Dim all As New List(Of String)
        all.AddRange(Directory.GetDirectories(Full(rel)).Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n, StringComparer.Ordinal))
        all.AddRange(Directory.GetFiles(Full(rel)).Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n, StringComparer.Ordinal))
        Dim page As IEnumerable(Of String) = all.Skip(offset).Take(limit).Select(Function(n) ItemJson(Combine(rel, n)))
        Reply(ctx, 200, "application/json", "{""total_count"":" & all.Count.ToString & ",""offset"":" & offset.ToString & ",""limit"":" & limit.ToString &
              ",""entries"":[" & String.Join(",", page) & "]}")
    End Sub

    Private Sub Download(ctx As HttpListenerContext, full As String)
        Dim data() As Byte = File.ReadAllBytes(full)
        Dim total As Long = data.Length
        Dim m As Match = Regex.Match(If(ctx.Request.Headers("Range"), ""), "^bytes=(\d*)-(\d*)$")
        If Not m.Success OrElse (m.Groups(1).Value = "" AndAlso m.Groups(2).Value = "") Then
            Reply(ctx, 200, "application/octet-stream", data)
            Return
        End If
        Dim a, b As Long
        If m.Groups(1).Value = "" Then
            a = Math.Max(0, total - CLng(m.Groups(2).Value))
            b = total - 1
        Else
            a = CLng(m.Groups(1).Value)
            b = If(m.Groups(2).Value = "", total - 1, Math.Min(CLng(m.Groups(2).Value), total - 1))
        End If
        If a >= total OrElse a > b Then
            ctx.Response.AddHeader("Content-Range", "bytes */" & total.ToString)
            BoxError(ctx, 416, "requested_range_not_satisfiable")
            Return
        End If
        Dim part(CInt(b - a)) As Byte
        Array.Copy(data, a, part, 0, part.Length)
        ctx.Response.AddHeader("Content-Range", "bytes " & a.ToString & "-" & b.ToString & "/" & total.ToString)
        Reply(ctx, 206, "application/octet-stream", part)
    End Sub

    ''' <summary>PUT on an item: rename and/or move (name, parent.id), and set or clear shared_link.</summary>
    Private Sub Update(ctx As HttpListenerContext, id As String, rel As String)
        Dim j As XElement = ReadJson(ReadBody(ctx))
        Dim link As XElement = j.Element("shared_link")
        ' A new link here always reports access "open"; any access level or password in the
        ' request is ignored, unlike Box, which applies them.
        If link IsNot Nothing Then
            If CStr(link.Attribute("type")) = "null" Then
                links.Remove(id)
            ElseIf Not links.ContainsKey(id) Then
                links(id) = BaseAddress & Name & "/s/" & OAuth2SignIn.NewToken
            End If
        End If
        Dim parent As String = If(J2(j, "parent", "id") Is Nothing, ParentOf(rel), Find(J2(j, "parent", "id"), True))
        Dim newname As String = If(J2(j, "name", Nothing), Path.GetFileName(rel))
        If parent Is Nothing Then
            BoxError(ctx, 404, "not_found")
            Return
        End If
        Dim newrel As String = Combine(parent, newname)
        If newrel <> rel Then
            If Not CheckFree(ctx, parent, newname) Then Return
            If newrel.StartsWith(rel & "/") Then
                BoxError(ctx, 400, "bad_request")
                Return
            End If
            If Directory.Exists(Full(rel)) Then Directory.Move(Full(rel), Full(newrel)) Else File.Move(Full(rel), Full(newrel))
            For Each kv As KeyValuePair(Of String, String) In paths.ToList
                If kv.Value = rel OrElse kv.Value.StartsWith(rel & "/") Then
                    Dim moved As String = newrel & kv.Value.Substring(rel.Length)
                    ids.Remove(kv.Value)
                    ids(moved) = kv.Key
                    paths(kv.Key) = moved
                End If
            Next
        End If
        Reply(ctx, 200, "application/json", ItemJson(newrel))
    End Sub

    Private Sub Copy(ctx As HttpListenerContext, rel As String)
        Dim j As XElement = ReadJson(ReadBody(ctx))
        Dim parent As String = Find(J2(j, "parent", "id"), True)
        Dim newname As String = If(J2(j, "name", Nothing), Path.GetFileName(rel))
        If parent Is Nothing Then
            BoxError(ctx, 404, "not_found")
        ElseIf CheckFree(ctx, parent, newname) Then
            Dim newrel As String = Combine(parent, newname)
            If Directory.Exists(Full(rel)) Then CopyDir(Full(rel), Full(newrel)) Else File.Copy(Full(rel), Full(newrel))
            Reply(ctx, 201, "application/json", ItemJson(newrel))
        End If
    End Sub

    ''' <summary>Multipart upload: a new file (attributes name and parent.id) or, with id, a new version.</summary>
    Private Sub Upload(ctx As HttpListenerContext, id As String)
        Dim parts As Dictionary(Of String, Byte()) = ReadParts(ctx)
        Dim rel As String
        If id IsNot Nothing Then
            rel = Find(id, False)
            If rel Is Nothing Then
                BoxError(ctx, 404, "not_found")
                Return
            End If
        Else
            Dim j As XElement = ReadJson(If(parts.ContainsKey("attributes"), parts("attributes"), Encoding.UTF8.GetBytes("{}")))
            Dim parent As String = Find(J2(j, "parent", "id"), True)
            If parent Is Nothing Then
                BoxError(ctx, 404, "not_found")
                Return
            End If
            If Not CheckFree(ctx, parent, J2(j, "name", Nothing)) Then Return
            rel = Combine(parent, J2(j, "name", Nothing))
        End If
        If Not parts.ContainsKey("file") Then
            BoxError(ctx, 400, "bad_request")
            Return
        End If
        File.WriteAllBytes(Full(rel), parts("file"))
        Reply(ctx, 201, "application/json", "{""total_count"":1,""entries"":[" & ItemJson(rel) & "]}")
    End Sub

    ''' <summary>True when name is valid and free in the folder; else answers 400 or 409 (with the conflicting item).</summary>
    Private Function CheckFree(ctx As HttpListenerContext, parent As String, name As String) As Boolean
        If String.IsNullOrEmpty(name) OrElse name = "." OrElse name = ".." OrElse name.IndexOfAny({"/"c, "\"c}) >= 0 Then
            BoxError(ctx, 400, "bad_request")
            Return False
        End If
        Dim rel As String = Combine(parent, name)
        If Not File.Exists(Full(rel)) AndAlso Not Directory.Exists(Full(rel)) Then Return True
        Reply(ctx, 409, "application/json", "{""type"":""error"",""status"":409,""code"":""item_name_in_use"",""message"":""Item with the same name already exists""," &
              """context_info"":{""conflicts"":[" & ItemJson(rel) & "]}}")
        Return False
    End Function

    Private Function ItemJson(rel As String) As String
        Dim full As String = Me.Full(rel)
        Dim isdir As Boolean = Directory.Exists(full)
        Dim id As String = IdOf(rel)
        Dim sb As New StringBuilder("{""type"":""" & If(isdir, "folder", "file") & """,""id"":""" & id & """,""name"":" & JsonString(If(rel = "", "All Files", Path.GetFileName(rel))))
        sb.Append(",""size"":").Append(If(isdir, Size(full), New FileInfo(full).Length))
        sb.Append(",""created_at"":""").Append(Directory.GetCreationTimeUtc(full).ToString("yyyy-MM-ddTHH:mm:ss")).Append("+00:00""")
        sb.Append(",""modified_at"":""").Append(Directory.GetLastWriteTimeUtc(full).ToString("yyyy-MM-ddTHH:mm:ss")).Append("+00:00""")
        If Not isdir Then
            Using sha As SHA1 = SHA1.Create, st As FileStream = File.OpenRead(full)
                sb.Append(",""sha1"":""").Append(BitConverter.ToString(sha.ComputeHash(st)).Replace("-", "").ToLowerInvariant).Append("""")
            End Using
        End If
        If rel <> "" Then sb.Append(",""parent"":{""type"":""folder"",""id"":""").Append(IdOf(ParentOf(rel))).Append("""}")
        sb.Append(",""shared_link"":").Append(If(links.ContainsKey(id), "{""url"":" & JsonString(links(id)) & ",""access"":""open""}", "null"))
        Return sb.Append("}").ToString
    End Function

    Private ReadOnly Property Root As String
        Get
            Return ServiceFolder(Name)
        End Get
    End Property

    Private Function Full(rel As String) As String
        Return If(rel = "", Root, Path.Combine(Root, rel.Replace("/"c, Path.DirectorySeparatorChar)))
    End Function

    Private Shared Function Combine(parent As String, name As String) As String
        Return If(parent = "", name, parent & "/" & name)
    End Function

    Private Shared Function ParentOf(rel As String) As String
        Dim i As Integer = rel.LastIndexOf("/"c)
        Return If(i < 0, "", rel.Substring(0, i))
    End Function

    Private Function IdOf(rel As String) As String
        If rel = "" Then Return "0"
        Dim id As String = Nothing
        If Not ids.TryGetValue(rel, id) Then
            lastid += 1
            id = lastid.ToString
            ids(rel) = id
            paths(id) = rel
        End If
        Return id
    End Function

    ''' <summary>The path of an existing folder (or file) with this id, else Nothing.</summary>
    Private Function Find(id As String, folder As Boolean) As String
        Dim rel As String = Nothing
        If id = "0" Then
            rel = ""
        ElseIf id Is Nothing OrElse Not paths.TryGetValue(id, rel) Then
            Return Nothing
        End If
        Return If(If(folder, Directory.Exists(Full(rel)), File.Exists(Full(rel))), rel, Nothing)
    End Function

    Private Sub Forget(rel As String)
        For Each kv As KeyValuePair(Of String, String) In paths.ToList
            If kv.Value = rel OrElse kv.Value.StartsWith(rel & "/") Then
                paths.Remove(kv.Key)
                ids.Remove(kv.Value)
                links.Remove(kv.Key)
            End If
        Next
    End Sub

    Private Shared Function Size(dir As String) As Long
        Return Directory.GetFiles(dir, "*", SearchOption.AllDirectories).Sum(Function(f) New FileInfo(f).Length)
    End Function

    Private Shared Sub CopyDir(src As String, dst As String)
        Directory.CreateDirectory(dst)
        For Each f As String In Directory.GetFiles(src)
            File.Copy(f, Path.Combine(dst, Path.GetFileName(f)))
        Next
        For Each d As String In Directory.GetDirectories(src)
            CopyDir(d, Path.Combine(dst, Path.GetFileName(d)))
        Next
    End Sub

    Private Shared Sub BoxError(ctx As HttpListenerContext, status As Integer, code As String)
        Reply(ctx, status, "application/json", "{""type"":""error"",""status"":" & status.ToString & ",""code"":""" & code & """}")
    End Sub

    Private Shared Function ReadJson(data As Byte()) As XElement
        Using r As System.Xml.XmlDictionaryReader = JsonReaderWriterFactory.CreateJsonReader(data, System.Xml.XmlDictionaryReaderQuotas.Max)
            Return XElement.Load(r)
        End Using
    End Function

    ''' <summary>The text of j.a (or j.a.b), Nothing when absent.</summary>
    Private Shared Function J2(j As XElement, a As String, b As String) As String
        Dim e As XElement = j.Element(a)
        If e IsNot Nothing AndAlso b IsNot Nothing Then e = e.Element(b)
        Return If(e Is Nothing OrElse CStr(e.Attribute("type")) = "null", Nothing, e.Value)
    End Function

    ''' <summary>The parts of a multipart/form-data body by name.</summary>
    Private Shared Function ReadParts(ctx As HttpListenerContext) As Dictionary(Of String, Byte())
        Dim latin As Encoding = Encoding.GetEncoding(28591)
        Dim ct As String = If(ctx.Request.ContentType, "")
        Dim boundary As String = "--" & ct.Substring(ct.IndexOf("boundary=") + 9).Trim(""""c)
        Dim parts As New Dictionary(Of String, Byte())
        For Each chunk As String In latin.GetString(ReadBody(ctx)).Split({boundary}, StringSplitOptions.None)
            Dim i As Integer = chunk.IndexOf(vbCrLf & vbCrLf)
            Dim m As Match = Regex.Match(If(i < 0, "", chunk.Substring(0, i)), "; *name=""([^""]*)""")
            If Not m.Success Then Continue For
            Dim content As String = chunk.Substring(i + 4)
            If content.EndsWith(vbCrLf) Then content = content.Substring(0, content.Length - 2)
            parts(m.Groups(1).Value) = latin.GetBytes(content)
        Next
        Return parts
    End Function
End Class
