' STAND-IN: Dropbox, the HTTP API v2 endpoints the Dropbox plug-in (006) calls: OAuth2 authorize and
' token (plain, OAuth2SignIn); on /2/: users/get_current_account, files/list_folder (+/continue),
' get_metadata, create_folder_v2, delete_v2, move_v2, copy_v2, save_url (+/check_job_status; it
' fetches the URL itself), sharing/create_shared_link_with_settings, list_shared_links,
' revoke_shared_link; on /content/2/: files/download (Range), files/upload and upload_session
' start, append_v2, finish. Files are kept under the service folder's "files"; links in memory.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization.Json
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq

Public Class DropBox
    Implements IStandIn

    Private Shared ReadOnly SignIn As New OAuth2SignIn
    ''' <summary>Entries per list_folder answer, small so that paging is used.</summary>
    Private Const PageSize As Integer = 3
    Private ReadOnly links As New ConcurrentDictionary(Of String, String)  ' url -> path
    Private ReadOnly jobs As New ConcurrentDictionary(Of String, String)   ' async_job_id -> status answer

    Public ReadOnly Property Name As String Implements IStandIn.Name
        Get
            Return "dropbox"
        End Get
    End Property

    Private Function Folder(sub1 As String) As String
        Dim p As String = Path.Combine(ServiceFolder(Name), sub1)
        Directory.CreateDirectory(p)
        Return p
    End Function

    Public Sub Handle(ctx As HttpListenerContext, p As String) Implements IStandIn.Handle
        If p = "/oauth2/authorize" Then
            SignIn.Authorize(ctx)
        ElseIf p = "/oauth2/token" Then
            SignIn.Token(ctx)
        ElseIf Not SignIn.Check(ctx) Then
            Return
        ElseIf p.StartsWith("/content/2/") Then
            Content(ctx, p.Substring(11), Arg(ctx.Request.Headers("Dropbox-API-Arg")))
        ElseIf p.StartsWith("/2/") Then
            Rpc(ctx, p.Substring(3), Arg(Encoding.UTF8.GetString(ReadBody(ctx))))
        Else
            Reply(ctx, 404, "text/plain", "not found")
        End If
    End Sub

    Private Sub Rpc(ctx As HttpListenerContext, route As String, a As XElement)
        Dim local As String = ToLocal(S(a, "path"))
        Select Case route
            Case "users/get_current_account"
                ' The account answer is fixed and the same for every token. Dropbox describes the
                ' account that the token belongs to.
                Json(ctx, "{""account_id"":""dbid:standin"",""name"":{""display_name"":""Stand-in User""},""email"":""standin@localhost"",""country"":""JP"",""locale"":""en"",""referral_link"":" & JsonString(BaseAddress & "dropbox/referrals/standin", True) & "}")
            Case "files/list_folder", "files/list_folder/continue"
                Dim dir As String = S(a, "path"), start As Integer = 0
                If route.EndsWith("continue") Then
                    Dim c As String() = Encoding.UTF8.GetString(Convert.FromBase64String(S(a, "cursor"))).Split(ChrW(10))
                    dir = c(0)
                    start = CInt(c(1))
                End If
                If Not Directory.Exists(ToLocal(dir)) Then Fail(ctx, "path/not_found/") : Return
                Dim entries As String() = Directory.GetFileSystemEntries(ToLocal(dir)).OrderBy(Function(x) x, StringComparer.Ordinal).ToArray
                Dim cursor As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(dir & ChrW(10) & (start + PageSize).ToString))
                Json(ctx, "{""entries"":[" & String.Join(",", entries.Skip(start).Take(PageSize).Select(Function(x) Meta(x))) & "],""cursor"":" & JsonString(cursor, True) &
                     ",""has_more"":" & If(start + PageSize < entries.Length, "true", "false") & "}")
            Case "files/get_metadata"
                If Not Exists(local) Then Fail(ctx, "path/not_found/") : Return
                Json(ctx, Meta(local))
            Case "files/create_folder_v2"
                If Exists(local) Then Fail(ctx, "path/conflict/folder/") : Return
                Directory.CreateDirectory(local)
                Json(ctx, "{""metadata"":" & Meta(local) & "}")
            Case "files/delete_v2"
                If Not Exists(local) Then Fail(ctx, "path_lookup/not_found/") : Return
                Dim m As String = Meta(local)
                If Directory.Exists(local) Then Directory.Delete(local, True) Else File.Delete(local)
                Json(ctx, "{""metadata"":" & m & "}")
            Case "files/move_v2", "files/copy_v2"
                Dim src As String = ToLocal(S(a, "from_path")), dst As String = ToLocal(S(a, "to_path"))
                If Not Exists(src) Then Fail(ctx, "from_lookup/not_found/") : Return
                If Exists(dst) Then Fail(ctx, "to/conflict/") : Return
                Directory.CreateDirectory(Path.GetDirectoryName(dst))
                If route = "files/copy_v2" Then
                    CopyTree(src, dst)
                ElseIf Directory.Exists(src) Then
                    Directory.Move(src, dst)
                Else
                    File.Move(src, dst)
                End If
                Json(ctx, "{""metadata"":" & Meta(dst) & "}")
            ' Dropbox's save_url returns at once and downloads in the background, so
            ' check_job_status can report in_progress. Here the download ends before the job id is
            ' returned, so the stored status is always complete or failed.
            Case "files/save_url"
                Dim job As String = OAuth2SignIn.NewToken
                Try
                    Directory.CreateDirectory(Path.GetDirectoryName(local))
                    Using wc As New WebClient
                        wc.DownloadFile(S(a, "url"), local)
                    End Using
                    jobs(job) = Meta(local, "complete")
                Catch ex As Exception
                    jobs(job) = "{"".tag"":""failed"",""failed"":{"".tag"":""download_failed""}}"
                End Try
                Json(ctx, "{"".tag"":""async_job_id"",""async_job_id"":" & JsonString(job, True) & "}")
            Case "files/save_url/check_job_status"
                Dim answer As String = Nothing
                If Not jobs.TryGetValue(If(S(a, "async_job_id"), ""), answer) Then Fail(ctx, "invalid_async_job_id/") : Return
                Json(ctx, answer)
            Case "sharing/create_shared_link_with_settings"
                If Not Exists(local) Then Fail(ctx, "path/not_found/") : Return
                If LinksOf(local).Any Then Fail(ctx, "shared_link_already_exists/") : Return
                Dim url As String = BaseAddress & "dropbox/s/" & OAuth2SignIn.NewToken & "/" & Uri.EscapeDataString(Path.GetFileName(local))
                links(url) = local
                ' Link objects here carry only .tag, url and name. Dropbox's shared link metadata
                ' has further fields, such as path_lower and link_permissions.
                Json(ctx, Link(url))
            Case "sharing/list_shared_links"
                Json(ctx, "{""links"":[" & String.Join(",", LinksOf(local).Select(Function(u) Link(u))) & "],""has_more"":false}")
            Case "sharing/revoke_shared_link"
                Dim dummy As String = Nothing
                If Not links.TryRemove(If(S(a, "url"), ""), dummy) Then Fail(ctx, "shared_link_not_found/") : Return
                Json(ctx, "null")
            Case Else
                Reply(ctx, 400, "text/plain", "Unknown API function: " & route)
        End Select
    End Sub

    Private Sub Content(ctx As HttpListenerContext, route As String, a As XElement)
        Select Case route
            Case "files/download"
                Dim local As String = ToLocal(S(a, "path"))
                If Not File.Exists(local) Then Fail(ctx, "path/not_found/") : Return
                Dim len As Long = New FileInfo(local).Length, first As Long = 0, last As Long = len - 1
                Dim range As String = ctx.Request.Headers("Range")
                If range IsNot Nothing AndAlso range.StartsWith("bytes=") Then
                    Dim r As String() = range.Substring(6).Split("-"c)
                    first = CLng(r(0))
                    If r(1) <> "" Then last = Math.Min(CLng(r(1)), len - 1)
                    If first > last Then Reply(ctx, 416, "text/plain", "bad range") : Return
                    ctx.Response.StatusCode = 206
                    ctx.Response.AddHeader("Content-Range", "bytes " & first.ToString & "-" & last.ToString & "/" & len.ToString)
                End If
                ctx.Response.AddHeader("Dropbox-API-Result", Meta(local))
                ctx.Response.ContentType = "application/octet-stream"
                ctx.Response.ContentLength64 = last - first + 1
                Using f As FileStream = File.OpenRead(local)
                    f.Position = first
                    Dim buf(65535) As Byte, rest As Long = last - first + 1
                    Do While rest > 0
                        Dim n As Integer = f.Read(buf, 0, CInt(Math.Min(buf.Length, rest)))
                        ctx.Response.OutputStream.Write(buf, 0, n)
                        rest -= n
                    Loop
                End Using
                ctx.Response.Close()
            Case "files/upload", "files/upload_session/start"
                Dim id As String = OAuth2SignIn.NewToken
                Using f As FileStream = File.Create(Path.Combine(Folder("sessions"), id))
                    ctx.Request.InputStream.CopyTo(f)
                End Using
                If route = "files/upload" Then Commit(ctx, a, id) Else Json(ctx, "{""session_id"":" & JsonString(id, True) & "}")
            Case "files/upload_session/append_v2", "files/upload_session/finish"
                Dim id As String = S(a.Element("cursor"), "session_id")
                Dim sf As String = Path.Combine(Folder("sessions"), Path.GetFileName(If(id, "")))
                If id Is Nothing OrElse Not File.Exists(sf) Then Fail(ctx, "lookup_failed/not_found/") : Return
                If New FileInfo(sf).Length <> CLng(S(a.Element("cursor"), "offset")) Then Fail(ctx, "lookup_failed/incorrect_offset/") : Return
                Using f As New FileStream(sf, FileMode.Append)
                    ctx.Request.InputStream.CopyTo(f)
                End Using
                If route.EndsWith("finish") Then Commit(ctx, a.Element("commit"), id) Else Json(ctx, "null")
            Case Else
                Reply(ctx, 400, "text/plain", "Unknown API function: " & route)
        End Select
    End Sub

    ''' <summary>Moves the received session file to the commit's path (mode add or overwrite).</summary>
    Private Sub Commit(ctx As HttpListenerContext, c As XElement, id As String)
        Dim source As String = Path.Combine(Folder("sessions"), id), local As String = ToLocal(S(c, "path"))
        ' Any mode other than overwrite acts as add, and a conflict is always refused, never
        ' renamed. Dropbox also has the update mode and the autorename flag, and this stub ignores
        ' both.
        If Directory.Exists(local) OrElse (File.Exists(local) AndAlso S(c, "mode") <> "overwrite") Then
            File.Delete(source)
            Fail(ctx, "path/conflict/file/")
            Return
        End If
        Directory.CreateDirectory(Path.GetDirectoryName(local))
        If File.Exists(local) Then File.Delete(local)
        File.Move(source, local)
        Json(ctx, Meta(local))
    End Sub

    Private Function ToLocal(p As String) As String
        If p Is Nothing Then Return Nothing
        Return Path.Combine(Folder("files"), p.TrimStart("/"c))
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

    ''' <summary>Metadata of a file or folder; tag replaces ".tag" (save_url's "complete").</summary>
    Private Function Meta(local As String, Optional tag As String = Nothing) As String
        Dim rel As String = "/" & local.Substring(Folder("files").Length).Trim("/"c)
        Dim sb As New StringBuilder("{"".tag"":")
        sb.Append(JsonString(If(tag, If(Directory.Exists(local), "folder", "file")), True))
        sb.Append(",""name"":" & JsonString(Path.GetFileName(local), True) & ",""path_lower"":" & JsonString(rel.ToLowerInvariant, True) & ",""path_display"":" & JsonString(rel, True))
        sb.Append(",""id"":" & JsonString("id:" & Convert.ToBase64String(Encoding.UTF8.GetBytes(rel.ToLowerInvariant)), True))
        If File.Exists(local) Then
            Dim fi As New FileInfo(local), t As String = JsonString(fi.LastWriteTimeUtc.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'"), True)
            sb.Append(",""client_modified"":" & t & ",""server_modified"":" & t & ",""rev"":" & JsonString(fi.LastWriteTimeUtc.Ticks.ToString("x"), True))
            sb.Append(",""size"":" & fi.Length.ToString & ",""content_hash"":" & JsonString(ContentHash(local), True))
        End If
        Return sb.Append("}").ToString
    End Function

    Private Function LinksOf(local As String) As IEnumerable(Of String)
        Return links.Where(Function(kv) kv.Value = local).Select(Function(kv) kv.Key).ToArray
    End Function

    Private Function Link(url As String) As String
        Dim local As String = links(url)
        Return "{"".tag"":" & JsonString(If(Directory.Exists(local), "folder", "file"), True) & ",""url"":" & JsonString(url, True) & ",""name"":" & JsonString(Path.GetFileName(local), True) & "}"
    End Function

    ''' <summary>SHA-256 over the SHA-256 digests of each 4 MiB block, in hex.</summary>
    Private Shared Function ContentHash(local As String) As String
        Using total As SHA256 = SHA256.Create, block As SHA256 = SHA256.Create, f As FileStream = File.OpenRead(local)
            Dim buf(4 * 1024 * 1024 - 1) As Byte
            Do
                Dim n As Integer = 0, r As Integer
                Do
                    r = f.Read(buf, n, buf.Length - n)
                    n += r
                Loop While r > 0 AndAlso n < buf.Length
                If n = 0 Then Exit Do
                Dim h As Byte() = block.ComputeHash(buf, 0, n)
                total.TransformBlock(h, 0, h.Length, Nothing, 0)
            Loop
            total.TransformFinalBlock(New Byte() {}, 0, 0)
            Return String.Concat(total.Hash.Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    Private Shared Sub Fail(ctx As HttpListenerContext, summary As String)
        ' Every error is answered with 409, and the error object holds only the first tag of the
        ' summary. Dropbox nests the further tags, for example not_found inside path, within that
        ' object.
        Reply(ctx, 409, "application/json", "{""error_summary"":" & JsonString(summary, True) & ",""error"":{"".tag"":" & JsonString(summary.Split("/"c)(0), True) & "}}")
    End Sub

    Private Shared Sub Json(ctx As HttpListenerContext, body As String)
        Reply(ctx, 200, "application/json", body)
    End Sub

    ''' <summary>Parses a JSON argument into XML (JsonReaderWriterFactory's mapping); "null" gives an empty element.</summary>
    Private Shared Function Arg(s As String) As XElement
        If String.IsNullOrWhiteSpace(s) OrElse s.Trim = "null" Then Return New XElement("root")
        Using r As XmlDictionaryReader = JsonReaderWriterFactory.CreateJsonReader(Encoding.UTF8.GetBytes(s), XmlDictionaryReaderQuotas.Max)
            Return XElement.Load(r)
        End Using
    End Function

    Private Shared Function S(x As XElement, name As String) As String
        Dim e As XElement = If(x Is Nothing, Nothing, x.Element(name))
        Return If(e Is Nothing, Nothing, e.Value)
    End Function
End Class
