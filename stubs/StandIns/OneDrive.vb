' STAND-IN: OneDrive for the OneDrive plug-in (017): the Live sign-in (oauth20_authorize.srf and
' oauth20_token.srf, plain, OAuth2SignIn), the Live profile (v5.0/me) and the OneDrive API v1.0
' calls SkyDriveFs makes on items addressed by path (drive/root:/a/b:): metadata, children with
' @odata.nextLink paging, create folder, delete, PATCH move/rename, copy (202 and a monitor URL),
' content download with Range, content upload, createUploadSession with ranged PUTs to the upload
' URL, createLink and permissions. Files are kept under ServiceFolder("onedrive")/files; upload
' sessions, copy monitors and sharing links live in memory while the program runs.
Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization.Json
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Linq

Public Class OneDrive
    Implements IStandIn

    Private Shared ReadOnly SignIn As New OAuth2SignIn
    ''' <summary>Children per answer, small so that paging is used.</summary>
    Private Const PageSize As Integer = 3
    Private ReadOnly sync As New Object
    Private ReadOnly sessions As New Dictionary(Of String, String())   ' upload session id -> {target rel, conflictBehavior}
    Private ReadOnly monitors As New Dictionary(Of String, String)     ' copy monitor id -> resourceId
    Private ReadOnly links As New Dictionary(Of String, String())      ' permission id -> {rel, type, url}

    Public ReadOnly Property Name As String Implements IStandIn.Name
        Get
            Return "onedrive"
        End Get
    End Property

    Public Sub Handle(ctx As HttpListenerContext, p As String) Implements IStandIn.Handle
        If p = "/oauth20_authorize.srf" Then
            SignIn.Authorize(ctx)
        ElseIf p = "/oauth20_token.srf" Then
            SignIn.Token(ctx)
        ElseIf p.StartsWith("/upload/") Then
            SyncLock sync
                UploadFragment(ctx, p.Substring(8))
            End SyncLock
        ElseIf p.StartsWith("/monitor/") Then
            Dim id As String = Nothing, found As Boolean
            SyncLock sync
                found = monitors.TryGetValue(p.Substring(9), id)
            End SyncLock
            If found Then
                ' The copy was done in full before the 202 was sent, so this monitor always
                ' reports completion. The OneDrive service copies asynchronously, so its monitor
                ' can report a copy still in progress.
                Reply(ctx, 200, "application/json", "{""operation"":""ItemCopy"",""percentageComplete"":100.0,""status"":""completed"",""resourceId"":" & JsonString(id) & "}")
            Else
                Fail(ctx, 404, "itemNotFound")
            End If
        ElseIf Not SignIn.Check(ctx) Then
            Return
        ElseIf p = "/v5.0/me" Then
            Dim user As String = Environment.UserName
            Reply(ctx, 200, "application/json", "{""id"":""standin"",""name"":" & JsonString(user & " (stand-in)") & ",""first_name"":" & JsonString(user) &
                  ",""last_name"":""Stand-in"",""link"":" & JsonString(BaseAddress & Name & "/profile/standin") & ",""gender"":null,""locale"":""en_US"",""updated_time"":" &
                  JsonString(Directory.GetCreationTimeUtc(Folder("files")).ToString("yyyy-MM-dd'T'HH:mm:ss'+0000'")) & "}")
        ElseIf p.StartsWith("/v1.0/drive/root") Then
            SyncLock sync
                Item(ctx, p.Substring(16))
            End SyncLock
        Else
            Fail(ctx, 400, "invalidRequest")
        End If
    End Sub

    ''' <summary>r is the rest after drive/root: "" or "/action" for the root, ":/a/b:" plus "/action" for an item.</summary>
    Private Sub Item(ctx As HttpListenerContext, r As String)
        Dim rel As String = "", action As String = r
        If r.StartsWith(":") Then
            Dim j As Integer = r.IndexOf(":"c, 1)
            If j < 0 Then j = r.Length
            rel = String.Join("/", r.Substring(1, j - 1).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Uri.UnescapeDataString(s)))
            action = If(j < r.Length, r.Substring(j + 1), "")
        End If
        Dim local As String = Full(rel), m As String = ctx.Request.HttpMethod
        Dim op As String = m & " " & If(action.StartsWith("/permissions/"), "/permissions/", action)
        If op = "PUT /content" Then
            Upload(ctx, rel)
            Return
        ElseIf op = "POST /createUploadSession" Then
            Dim behavior As String = Member(MemberElement(ReadJson(ReadBody(ctx)), "item"), "@name.conflictBehavior")
            Dim id As String = OAuth2SignIn.NewToken
            sessions(id) = {rel, If(behavior, "fail")}
            File.WriteAllBytes(Path.Combine(Folder("sessions"), id), New Byte() {})
            ' The expirationDateTime is reported but never enforced. A session here lasts until
            ' its last range commits it, unlike a real upload session, which expires.
            Reply(ctx, 200, "application/json", "{""uploadUrl"":" & JsonString(BaseAddress & Name & "/upload/" & id) & ",""expirationDateTime"":" & JsonString(Date.UtcNow.AddDays(1).ToString("o")) & ",""nextExpectedRanges"":[""0-""]}")
            Return
        ElseIf Not Exists(local) Then
            Fail(ctx, 404, "itemNotFound")
            Return
        End If
        Select Case op
            Case "GET "
                Reply(ctx, 200, "application/json", Meta(rel))
            Case "DELETE "
                ' The item is removed from disk at once, while the OneDrive API moves a deleted
                ' item to the recycle bin.
                If Directory.Exists(local) Then Directory.Delete(local, True) Else File.Delete(local)
                Reply(ctx, 204, Nothing, "")
            Case "PATCH ", "POST /copy"
                Dim j As XElement = ReadJson(ReadBody(ctx))
                Dim parentpath As String = Member(MemberElement(j, "parentReference"), "path")
                Dim parent As String = If(parentpath Is Nothing, ParentOf(rel), String.Join("/", parentpath.Substring(parentpath.IndexOf(":"c) + 1).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Uri.UnescapeDataString(s))))
                Dim dest As String = Combine(parent, If(Member(j, "name"), Path.GetFileName(local)))
                If Not Directory.Exists(Full(parent)) Then Fail(ctx, 404, "itemNotFound") : Return
                If Not Clear(ctx, dest, Member(j, "@name.conflictBehavior"), local) Then Return
                If m = "PATCH" Then
                    If Directory.Exists(local) Then Directory.Move(local, Full(dest)) Else File.Move(local, Full(dest))
                    Reply(ctx, 200, "application/json", Meta(dest))
                Else
                    CopyTree(local, Full(dest))
                    Dim monitor As String = OAuth2SignIn.NewToken
                    monitors(monitor) = Id(dest)
                    ctx.Response.AddHeader("Location", BaseAddress & Name & "/monitor/" & monitor)
                    Reply(ctx, 202, Nothing, "")
                End If
            Case "GET /children"
                Dim all As String() = Directory.GetFileSystemEntries(local).Select(Function(e) Path.GetFileName(e)).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray
                ' The $skiptoken here is read as a plain item offset. For example, 7 children give
                ' pages at 0 and 3 and a last page at 6. The service's own skiptoken is opaque, so
                ' a client should only follow @odata.nextLink as given.
                Dim skip As Integer = If(ctx.Request.QueryString("$skiptoken") Is Nothing, 0, CInt(ctx.Request.QueryString("$skiptoken")))
                Dim body As String = "{""value"":[" & String.Join(",", all.Skip(skip).Take(PageSize).Select(Function(n) Meta(Combine(rel, n)))) & "]"
                If skip + PageSize < all.Length Then body &= ",""@odata.nextLink"":" & JsonString(ctx.Request.Url.GetLeftPart(UriPartial.Path) & "?$skiptoken=" & (skip + PageSize).ToString)
                Reply(ctx, 200, "application/json", body & "}")
            Case "POST /children"
                Dim j As XElement = ReadJson(ReadBody(ctx))
                Dim dest As String = Combine(rel, Member(j, "name"))
                If Not Clear(ctx, dest, Member(j, "@name.conflictBehavior"), Nothing) Then Return
                Directory.CreateDirectory(Full(dest))
                Reply(ctx, 201, "application/json", Meta(dest))
            Case "GET /content"
                Download(ctx, local)
            Case "POST /createLink"
                Dim type As String = If(Member(ReadJson(ReadBody(ctx)), "type"), "view")
                Dim found As KeyValuePair(Of String, String()) = links.FirstOrDefault(Function(kv) kv.Value(0) = rel AndAlso kv.Value(1) = type)
                If found.Key IsNot Nothing Then
                    Reply(ctx, 200, "application/json", Permission(found.Key))
                Else
                    Dim id As String = OAuth2SignIn.NewToken
                    links(id) = {rel, type, BaseAddress & Name & "/s/" & OAuth2SignIn.NewToken}
                    Reply(ctx, 201, "application/json", Permission(id))
                End If
            Case "GET /permissions"
                Reply(ctx, 200, "application/json", "{""value"":[" & String.Join(",", links.Where(Function(kv) kv.Value(0) = rel).Select(Function(kv) Permission(kv.Key))) & "]}")
            Case "DELETE /permissions/"
                Dim id As String = Uri.UnescapeDataString(action.Substring(13))
                If Not links.ContainsKey(id) OrElse links(id)(0) <> rel Then Fail(ctx, 404, "itemNotFound") : Return
                links.Remove(id)
                Reply(ctx, 204, Nothing, "")
            Case Else
                Fail(ctx, 400, "invalidRequest")
        End Select
    End Sub

    ''' <summary>PUT of the whole content; 201 for a new file, 200 for a replaced one.</summary>
    Private Sub Upload(ctx As HttpListenerContext, rel As String)
        Dim temp As String = Path.Combine(Folder("sessions"), OAuth2SignIn.NewToken)
        Using f As FileStream = File.Create(temp)
            ctx.Request.InputStream.CopyTo(f)
        End Using
        Commit(ctx, temp, rel, If(ctx.Request.QueryString("@name.conflictBehavior"), "fail"))
    End Sub

    ''' <summary>One ranged PUT to an upload URL; the last range commits the file.</summary>
    Private Sub UploadFragment(ctx As HttpListenerContext, id As String)
        Dim s As String() = Nothing
        If Not sessions.TryGetValue(id, s) Then Fail(ctx, 404, "itemNotFound") : Return
        Dim temp As String = Path.Combine(Folder("sessions"), id)
        Dim r As Match = Regex.Match(If(ctx.Request.Headers("Content-Range"), ""), "^bytes (\d+)-(\d+)/(\d+)$")
        If Not r.Success OrElse CLng(r.Groups(1).Value) <> New FileInfo(temp).Length Then
            ReadBody(ctx)
            Fail(ctx, 416, "invalidRange")
            Return
        End If
        Using f As New FileStream(temp, FileMode.Append)
            ctx.Request.InputStream.CopyTo(f)
        End Using
        Dim got As Long = New FileInfo(temp).Length
        If got <> CLng(r.Groups(2).Value) + 1 Then Fail(ctx, 400, "invalidRequest") : Return
        If got < CLng(r.Groups(3).Value) Then
            Reply(ctx, 202, "application/json", "{""nextExpectedRanges"":[""" & got.ToString & "-""]}")
            Return
        End If
        sessions.Remove(id)
        Commit(ctx, temp, s(0), s(1))
    End Sub

    Private Sub Commit(ctx As HttpListenerContext, temp As String, rel As String, behavior As String)
        Dim existed As Boolean = File.Exists(Full(rel))
        If Not Clear(ctx, rel, behavior, Nothing) Then
            File.Delete(temp)
            Return
        End If
        Directory.CreateDirectory(Path.GetDirectoryName(Full(rel)))
        File.Move(temp, Full(rel))
        Reply(ctx, If(existed, 200, 201), "application/json", Meta(rel))
    End Sub

    ''' <summary>Makes room for dest: 409 when it exists and behavior is not "replace", else removes it.</summary>
    Private Function Clear(ctx As HttpListenerContext, dest As String, behavior As String, source As String) As Boolean
        If Not Exists(Full(dest)) OrElse Full(dest) = source Then Return True
        ' Any behavior other than "replace" gets a 409 here, including "rename", for which the
        ' OneDrive API would pick a free name instead.
        If behavior <> "replace" Then
            Fail(ctx, 409, "nameAlreadyExists")
            Return False
        End If
        If Directory.Exists(Full(dest)) Then Directory.Delete(Full(dest), True) Else File.Delete(Full(dest))
        Return True
    End Function

    Private Sub Download(ctx As HttpListenerContext, local As String)
        Dim data As Byte() = File.ReadAllBytes(local)
        Dim total As Long = data.Length
        Dim r As Match = Regex.Match(If(ctx.Request.Headers("Range"), ""), "^bytes=(\d*)-(\d*)$")
        If Not r.Success OrElse r.Groups(1).Value & r.Groups(2).Value = "" Then
            Reply(ctx, 200, "application/octet-stream", data)
            Return
        End If
        Dim a, b As Long
        If r.Groups(1).Value = "" Then
            a = Math.Max(0, total - CLng(r.Groups(2).Value))
            b = total - 1
        Else
            a = CLng(r.Groups(1).Value)
            b = If(r.Groups(2).Value = "", total - 1, Math.Min(CLng(r.Groups(2).Value), total - 1))
        End If
        If a >= total OrElse a > b Then
            ctx.Response.AddHeader("Content-Range", "bytes */" & total.ToString)
            Fail(ctx, 416, "invalidRange")
            Return
        End If
        Dim part(CInt(b - a)) As Byte
        Array.Copy(data, a, part, 0, part.Length)
        ctx.Response.AddHeader("Content-Range", "bytes " & a.ToString & "-" & b.ToString & "/" & total.ToString)
        Reply(ctx, 206, "application/octet-stream", part)
    End Sub

    Private Function Permission(id As String) As String
        Dim l As String() = links(id)
        Return "{""id"":" & JsonString(id) & ",""roles"":[""" & If(l(1) = "edit", "write", "read") & """],""link"":{""type"":" & JsonString(l(1)) & ",""webUrl"":" & JsonString(l(2)) & "}}"
    End Function

    ''' <summary>The item JSON of the file or folder at rel ("" is the root).</summary>
    Private Function Meta(rel As String) As String
        Dim local As String = Full(rel)
        Dim fi As FileSystemInfo = If(Directory.Exists(local), CType(New DirectoryInfo(local), FileSystemInfo), New FileInfo(local))
        Dim sb As New StringBuilder("{""id"":" & JsonString(Id(rel)) & ",""name"":" & JsonString(If(rel = "", "root", Path.GetFileName(local))))
        sb.Append(",""createdDateTime"":" & JsonString(fi.CreationTimeUtc.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'")) & ",""lastModifiedDateTime"":" & JsonString(fi.LastWriteTimeUtc.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'")))
        If rel = "" Then
            sb.Append(",""root"":{}")
        Else
            sb.Append(",""parentReference"":{""path"":" & JsonString("/drive/root:" & If(ParentOf(rel) = "", "", "/" & ParentOf(rel))) & "}")
        End If
        If TypeOf fi Is DirectoryInfo Then
            ' Folders always report size 0 here, while the OneDrive API gives a folder the total
            ' size of its contents.
            sb.Append(",""size"":0,""folder"":{""childCount"":" & Directory.GetFileSystemEntries(local).Length.ToString & "}")
        Else
            Dim hash As String
            Using sha As SHA1 = SHA1.Create, f As FileStream = File.OpenRead(local)
                hash = BitConverter.ToString(sha.ComputeHash(f)).Replace("-", "")
            End Using
            ' The mimeType is always application/octet-stream here, while the OneDrive API reports
            ' a type that matches the file.
            sb.Append(",""size"":" & CType(fi, FileInfo).Length.ToString & ",""file"":{""mimeType"":""application/octet-stream"",""hashes"":{""sha1Hash"":" & JsonString(hash) & "}}")
        End If
        Return sb.Append("}").ToString
    End Function

    ''' <summary>
    ''' The id is only the item's path, encoded in base64url, so it changes whenever an item is
    ''' moved or renamed. A real OneDrive item keeps its id across both.
    ''' </summary>
    Private Shared Function Id(rel As String) As String
        If rel = "" Then Return "root"
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(rel)).Replace("+", "-").Replace("/", "_").TrimEnd("="c)
    End Function

    Private Function Folder(sub1 As String) As String
        Dim p As String = Path.Combine(ServiceFolder(Name), sub1)
        Directory.CreateDirectory(p)
        Return p
    End Function

    Private Function Full(rel As String) As String
        Return Path.Combine(Folder("files"), rel.Replace("/"c, Path.DirectorySeparatorChar)).TrimEnd(Path.DirectorySeparatorChar)
    End Function

    Private Shared Function Combine(rel As String, name As String) As String
        Return If(rel = "", name, rel & "/" & name)
    End Function

    Private Shared Function ParentOf(rel As String) As String
        Dim i As Integer = rel.LastIndexOf("/"c)
        Return If(i < 0, "", rel.Substring(0, i))
    End Function

    Private Shared Function Exists(local As String) As Boolean
        Return File.Exists(local) OrElse Directory.Exists(local)
    End Function

    Private Shared Sub CopyTree(src As String, dst As String)
        If File.Exists(src) Then
            File.Copy(src, dst)
            Return
        End If
        Directory.CreateDirectory(dst)
        For Each e As String In Directory.GetFileSystemEntries(src)
            CopyTree(e, Path.Combine(dst, Path.GetFileName(e)))
        Next
    End Sub

    Private Shared Sub Fail(ctx As HttpListenerContext, status As Integer, code As String)
        Reply(ctx, status, "application/json", "{""error"":{""code"":" & JsonString(code) & ",""message"":" & JsonString(code) & "}}")
    End Sub

    ''' <summary>Parses a JSON body into XML (JsonReaderWriterFactory's mapping).</summary>
    Private Shared Function ReadJson(body As Byte()) As XElement
        If body.Length = 0 Then Return New XElement("root")
        Using r As XmlDictionaryReader = JsonReaderWriterFactory.CreateJsonReader(body, XmlDictionaryReaderQuotas.Max)
            Return XElement.Load(r)
        End Using
    End Function

    ''' <summary>A member's element text; names that are no XML names are mapped to item elements with an item attribute.</summary>
    Private Shared Function Member(x As XElement, name As String) As String
        Dim e As XElement = MemberElement(x, name)
        Return If(e Is Nothing, Nothing, e.Value)
    End Function

    Private Shared Function MemberElement(x As XElement, name As String) As XElement
        If x Is Nothing Then Return Nothing
        Return x.Elements.FirstOrDefault(Function(e) e.Name.LocalName = name OrElse CStr(e.Attribute("item")) = name)
    End Function
End Class
