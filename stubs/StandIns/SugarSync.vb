' STAND-IN: the SugarSync XML API (api.sugarsync.com) for the SugarSync plug-in (011): sign-in
' (plain: one user, STANDIN_SUGARSYNC_USER / STANDIN_SUGARSYNC_PASSWORD, default sugaruser /
' sugarpass, traded for a refresh token; a DELETE on a refresh token revokes it and the access
' tokens it gave), access tokens for a refresh token (they live STANDIN_TOKEN_SECONDS, default
' 3600), the user, the sync folders, folder contents with paging, folder and file info, create
' folder and file, rename/move, delete, file data with Range and upload. The sync folders are the
' folders in ServiceFolder("sugarsync"); refs are handed out per path while the program runs.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Public Class SugarSync
    Implements IStandIn

    Private Const XmlType As String = "application/xml; charset=utf-8"
    Private Const PageSize As Integer = 3   ' largest page of folder contents, small so paging is used
    Private ReadOnly refreshes As New ConcurrentDictionary(Of String, Boolean)
    Private ReadOnly tokens As New ConcurrentDictionary(Of String, Tuple(Of String, Date))   ' access token -> refresh token, expiry
    Private ReadOnly sync As New Object
    Private ReadOnly paths As New Dictionary(Of String, String)   ' id -> path under the root, "/"-separated
    Private ReadOnly ids As New Dictionary(Of String, String)     ' path -> id
    Private lastid As Long = 1000

    Public ReadOnly Property Name As String Implements IStandIn.Name
        Get
            Return "sugarsync"
        End Get
    End Property

    Public Sub Handle(ctx As HttpListenerContext, path As String) Implements IStandIn.Handle
        Dim m As String = ctx.Request.HttpMethod
        Dim seg() As String = path.Trim("/"c).Split("/"c)
        If path = "/app-authorization" AndAlso m = "POST" Then
            AppAuthorization(ctx)
        ElseIf seg(0) = "app-authorization" AndAlso seg.Length = 2 AndAlso m = "DELETE" Then
            Reply(ctx, If(refreshes.TryRemove(seg(1), Nothing), 204, 404), Nothing, "")
        ElseIf path = "/authorization" AndAlso m = "POST" Then
            Authorization(ctx)
        ElseIf Check(ctx) Then
            SyncLock sync
                Serve(ctx, m, seg)
            End SyncLock
        End If
    End Sub

    Private Sub Serve(ctx As HttpListenerContext, m As String, seg() As String)
        If seg(0) = "user" AndAlso seg.Length = 1 AndAlso m = "GET" Then
            Reply(ctx, 200, XmlType, (<user>
                                          <username><%= Env("STANDIN_SUGARSYNC_USER", "sugaruser") %></username>
                                          <nickname><%= Environment.UserName %></nickname>
                                          <quota><limit>10737418240</limit><usage><%= Size(Root) %></usage></quota>
                                          <syncfolders><%= Self(ctx) & "user/folders/contents" %></syncfolders>
                                          <magicBriefcase><%= Self(ctx) & "folder/" & IdOf("Magic Briefcase") %></magicBriefcase>
                                          <webArchive><%= Self(ctx) & "folder/" & IdOf("Web Archive") %></webArchive>
                                      </user>).ToString)
            Return
        ElseIf String.Join("/", seg) = "user/folders/contents" AndAlso m = "GET" Then
            Contents(ctx, "")
            Return
        ElseIf seg.Length < 2 OrElse (seg(0) <> "folder" AndAlso seg(0) <> "file") Then
            Reply(ctx, 404, "text/plain", "not found")
            Return
        End If
        Dim folder As Boolean = seg(0) = "folder"
        Dim rel As String = Find(seg(1), folder)
        Dim op As String = m & If(seg.Length > 2, " " & seg(2), "")
        If rel Is Nothing Then
            Reply(ctx, 404, "text/plain", "not found")
        ElseIf op = "GET" Then
            Reply(ctx, 200, XmlType, Info(ctx, rel).ToString)
        ElseIf op = "GET contents" AndAlso folder Then
            Contents(ctx, rel)
        ElseIf op = "POST" AndAlso folder Then
            Create(ctx, rel)
        ElseIf op = "PUT" Then
            Update(ctx, rel)
        ElseIf op = "DELETE" Then
            If folder Then Directory.Delete(Full(rel), True) Else File.Delete(Full(rel))
            Forget(rel)
            Reply(ctx, 204, Nothing, "")
        ElseIf op = "GET data" AndAlso Not folder Then
            Download(ctx, Full(rel))
        ElseIf op = "PUT data" AndAlso Not folder Then
            File.WriteAllBytes(Full(rel), ReadBody(ctx))
            Reply(ctx, 204, Nothing, "")
        Else
            Reply(ctx, 405, "text/plain", "method not allowed")
        End If
    End Sub

#Region "Sign-in"
    Private Sub AppAuthorization(ctx As HttpListenerContext)
        Dim x As XElement = ReadXml(ctx)
        ' Only username and password are checked. The other members of the SugarSync refresh-token
        ' request, the application and the access key id and private access key, are ignored.
        If x.<username>.Value <> Env("STANDIN_SUGARSYNC_USER", "sugaruser") OrElse x.<password>.Value <> Env("STANDIN_SUGARSYNC_PASSWORD", "sugarpass") Then
            Reply(ctx, 401, "text/plain", "Authorization required")
            Return
        End If
        Dim refresh As String = OAuth2SignIn.NewToken
        refreshes(refresh) = True
        ctx.Response.AddHeader("Location", Self(ctx) & "app-authorization/" & refresh)
        Reply(ctx, 201, XmlType, (<appAuthorization><user><%= Self(ctx) & "user" %></user></appAuthorization>).ToString)
    End Sub

    Private Sub Authorization(ctx As HttpListenerContext)
        ' Only refreshToken is read. The access key id and private access key that SugarSync
        ' expects in this request are not checked.
        Dim refresh As String = LastSegment(ReadXml(ctx).<refreshToken>.Value)
        If Not refreshes.ContainsKey(refresh) Then
            Reply(ctx, 401, "text/plain", "Authorization required")
            Return
        End If
        Dim seconds As Integer = CInt(Env("STANDIN_TOKEN_SECONDS", "3600"))
        Dim access As String = OAuth2SignIn.NewToken
        tokens(access) = Tuple.Create(refresh, Date.UtcNow.AddSeconds(seconds))
        ctx.Response.AddHeader("Location", Self(ctx) & "authorization/" & access)
        Reply(ctx, 201, XmlType, (<authorization>
                                      <expiration><%= Date.UtcNow.AddSeconds(seconds).ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'") %></expiration>
                                      <user><%= Self(ctx) & "user" %></user>
                                  </authorization>).ToString)
    End Sub

    ''' <summary>True when the Authorization header is a live access token of a live refresh token; else answers 401.</summary>
    Private Function Check(ctx As HttpListenerContext) As Boolean
        Dim t As Tuple(Of String, Date) = Nothing
        If tokens.TryGetValue(LastSegment(ctx.Request.Headers("Authorization")), t) AndAlso t.Item2 > Date.UtcNow AndAlso refreshes.ContainsKey(t.Item1) Then Return True
        Reply(ctx, 401, "text/plain", "Authorization required")
        Return False
    End Function
#End Region

#Region "Items"
    Private Sub Contents(ctx As HttpListenerContext, rel As String)
        Dim q As Specialized.NameValueCollection = ctx.Request.QueryString
        Dim start As Integer = If(q("start") Is Nothing, 0, CInt(q("start")))
        Dim max As Integer = Math.Min(PageSize, If(q("max") Is Nothing, PageSize, CInt(q("max"))))
        Dim all As New List(Of String)
        all.AddRange(Directory.GetDirectories(Full(rel)).Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n, StringComparer.Ordinal))
        If rel <> "" Then all.AddRange(Directory.GetFiles(Full(rel)).Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n, StringComparer.Ordinal))
        Dim page As List(Of String) = all.Skip(start).Take(max).ToList
        Reply(ctx, 200, XmlType, (<collectionContents start=<%= start %> hasMore=<%= If(start + page.Count < all.Count, "true", "false") %> end=<%= start + page.Count - 1 %>>
                                      <%= page.Select(Function(n) Entry(ctx, Combine(rel, n))) %>
                                  </collectionContents>).ToString)
    End Sub

    ''' <summary>An item as listed in a folder's contents.</summary>
    Private Function Entry(ctx As HttpListenerContext, rel As String) As XElement
        Dim full As String = Me.Full(rel)
        If Directory.Exists(full) Then
            Dim ref As String = Self(ctx) & "folder/" & IdOf(rel)
            Return <collection type=<%= If(ParentOf(rel) = "", "syncFolder", "folder") %>>
                       <displayName><%= Path.GetFileName(rel) %></displayName>
                       <ref><%= ref %></ref>
                       <contents><%= ref & "/contents" %></contents>
                   </collection>
        End If
        Dim fref As String = Self(ctx) & "file/" & IdOf(rel)
        Return <file>
                   <displayName><%= Path.GetFileName(rel) %></displayName>
                   <ref><%= fref %></ref>
                   <size><%= New FileInfo(full).Length %></size>
                   <lastModified><%= Time(File.GetLastWriteTime(full)) %></lastModified>
                   <mediaType><%= Web.MimeMapping.GetMimeMapping(rel) %></mediaType>
                   <presentOnServer>true</presentOnServer>
                   <fileData><%= fref & "/data" %></fileData>
               </file>
    End Function

    ''' <summary>An item as its ref answers it.</summary>
    Private Function Info(ctx As HttpListenerContext, rel As String) As XElement
        Dim full As String = Me.Full(rel)
        Dim parent As String = If(ParentOf(rel) = "", Self(ctx) & "user/folders", Self(ctx) & "folder/" & IdOf(ParentOf(rel)))
        If Directory.Exists(full) Then
            Dim ref As String = Self(ctx) & "folder/" & IdOf(rel)
            Return <folder>
                       <displayName><%= Path.GetFileName(rel) %></displayName>
                       <timeCreated><%= Time(Directory.GetCreationTime(full)) %></timeCreated>
                       <parent><%= parent %></parent>
                       <contents><%= ref & "/contents" %></contents>
                   </folder>
        End If
        Dim x As XElement = Entry(ctx, rel)
        x.<ref>.Remove()
        x.Add(<timeCreated><%= Time(File.GetCreationTime(full)) %></timeCreated>, <parent><%= parent %></parent>)
        Return x
    End Function

    ''' <summary>POST on a folder: a new folder or (empty) file, answered with its ref in Location.</summary>
    Private Sub Create(ctx As HttpListenerContext, rel As String)
        Dim x As XElement = ReadXml(ctx)
        Dim kind As String = x.Name.LocalName
        Dim name As String = x.<displayName>.Value
        If kind <> "folder" AndAlso kind <> "file" Then
            Reply(ctx, 400, "text/plain", "bad request")
            Return
        End If
        If Not CheckFree(ctx, rel, name) Then Return
        Dim newrel As String = Combine(rel, name)
        If kind = "folder" Then Directory.CreateDirectory(Full(newrel)) Else File.WriteAllBytes(Full(newrel), New Byte() {})
        ctx.Response.AddHeader("Location", Self(ctx) & kind & "/" & IdOf(newrel))
        Reply(ctx, 201, Nothing, "")
    End Sub

    ''' <summary>PUT on an item: rename (displayName) and/or move (parent, a folder ref).</summary>
    Private Sub Update(ctx As HttpListenerContext, rel As String)
        Dim x As XElement = ReadXml(ctx)
        Dim parent As String = ParentOf(rel)
        If x.<parent>.Value IsNot Nothing Then
            Dim pm As Match = Regex.Match(x.<parent>.Value, "/folder/([^/?]+)$")
            parent = If(pm.Success, Find(pm.Groups(1).Value, True), Nothing)
            If parent Is Nothing Then
                Reply(ctx, 404, "text/plain", "not found")
                Return
            End If
        End If
        Dim newname As String = If(x.<displayName>.Value, Path.GetFileName(rel))
        Dim newrel As String = Combine(parent, newname)
        If newrel <> rel Then
            If Not CheckFree(ctx, parent, newname) Then Return
            If newrel.StartsWith(rel & "/") Then
                Reply(ctx, 400, "text/plain", "bad request")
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
        Reply(ctx, 204, Nothing, "")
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
            Reply(ctx, 416, "text/plain", "requested range not satisfiable")
            Return
        End If
        Dim part(CInt(b - a)) As Byte
        Array.Copy(data, a, part, 0, part.Length)
        ctx.Response.AddHeader("Content-Range", "bytes " & a.ToString & "-" & b.ToString & "/" & total.ToString)
        Reply(ctx, 206, "application/octet-stream", part)
    End Sub

    ''' <summary>True when name is valid and free in the folder; else answers 400 or 409.</summary>
    Private Function CheckFree(ctx As HttpListenerContext, parent As String, name As String) As Boolean
        If String.IsNullOrEmpty(name) OrElse name = "." OrElse name = ".." OrElse name.IndexOfAny({"/"c, "\"c}) >= 0 Then
            Reply(ctx, 400, "text/plain", "bad request")
            Return False
        End If
        Dim full As String = Me.Full(Combine(parent, name))
        If Not File.Exists(full) AndAlso Not Directory.Exists(full) Then Return True
        Reply(ctx, 409, "text/plain", "an item of this name exists")
        Return False
    End Function
#End Region

#Region "Helpers"
    ''' <summary>The folder of the sync folders; Magic Briefcase and Web Archive are always there.</summary>
    Private ReadOnly Property Root As String
        Get
            Dim r As String = ServiceFolder(Name)
            Directory.CreateDirectory(Path.Combine(r, "Magic Briefcase"))
            Directory.CreateDirectory(Path.Combine(r, "Web Archive"))
            Return r
        End Get
    End Property

    Private Function Self(ctx As HttpListenerContext) As String
        Return ctx.Request.Url.GetLeftPart(UriPartial.Authority) & "/" & Name & "/"
    End Function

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
        If Not paths.TryGetValue(id, rel) Then Return Nothing
        Return If(If(folder, Directory.Exists(Full(rel)), File.Exists(Full(rel))), rel, Nothing)
    End Function

    Private Sub Forget(rel As String)
        For Each kv As KeyValuePair(Of String, String) In paths.ToList
            If kv.Value = rel OrElse kv.Value.StartsWith(rel & "/") Then
                paths.Remove(kv.Key)
                ids.Remove(kv.Value)
            End If
        Next
    End Sub

    Private Shared Function Size(dir As String) As Long
        Return Directory.GetFiles(dir, "*", SearchOption.AllDirectories).Sum(Function(f) New FileInfo(f).Length)
    End Function

    Private Shared Function Time(t As Date) As String
        Return t.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function LastSegment(url As String) As String
        If url Is Nothing Then Return ""
        Return url.Substring(url.LastIndexOf("/"c) + 1)
    End Function

    Private Shared Function Env(name As String, [default] As String) As String
        Dim v As String = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrEmpty(v), [default], v)
    End Function

    Private Shared Function ReadXml(ctx As HttpListenerContext) As XElement
        Return XElement.Parse(Encoding.UTF8.GetString(ReadBody(ctx)))
    End Function
#End Region
End Class
