' STAND-IN: Copy (copy.com, shut down in 2016), for the Copy plug-in (012). Plain OAuth 1.0a sign-in:
' /oauth/request issues a request token, /applications/authorize shows its verifier at once,
' /oauth/access trades both for an access token. The REST calls CopyFs makes: /rest/user,
' /rest/meta/copy{path}, /rest/files{path} (GET with Range, POST multipart upload or empty-body
' folder, PUT ?path= move, DELETE). Every call must carry a valid HMAC-SHA1 signature, which is
' computed here from the consumer secret and the token secret issued. Files live in the service folder.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

Public Class Copy
    Implements IStandIn

    Private Const ConsumerKey As String = "YOUR_CONSUMER_KEY"
    Private Const ConsumerSecret As String = "YOUR_CONSUMER_SECRET"
    Private ReadOnly requests As New ConcurrentDictionary(Of String, String)   ' request token -> secret
    Private ReadOnly verifiers As New ConcurrentDictionary(Of String, String)  ' request token -> verifier
    Private ReadOnly accesses As New ConcurrentDictionary(Of String, String)   ' access token -> secret

    Public ReadOnly Property Name As String Implements IStandIn.Name
        Get
            Return "copy"
        End Get
    End Property

    Public Sub Handle(ctx As HttpListenerContext, p As String) Implements IStandIn.Handle
        Dim raw As String = ctx.Request.RawUrl
        Dim qi As Integer = raw.IndexOf("?"c)
        Dim rawpath As String = If(qi < 0, raw, raw.Substring(0, qi))
        Dim q As New List(Of KeyValuePair(Of String, String))
        If qi >= 0 Then
            For Each pair As String In raw.Substring(qi + 1).Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim e As Integer = pair.IndexOf("="c)
                q.Add(New KeyValuePair(Of String, String)(Decode(If(e < 0, pair, pair.Substring(0, e))), Decode(If(e < 0, "", pair.Substring(e + 1)))))
            Next
        End If
        Dim token As String = Param(q, "oauth_token")
        Dim secret As String = Nothing
        p = rawpath.Substring(("/" & Name).Length)
        ' The authorize page gives a verifier for any known request token at once, with no sign-in
        ' or consent step. An OAuth 1.0a service has its user log in and approve the application
        ' before it shows a verifier.
        If p = "/applications/authorize" Then
            If token Is Nothing OrElse Not requests.ContainsKey(token) Then
                Reply(ctx, 400, "text/plain", "unknown oauth_token")
                Return
            End If
            Dim v As String = OAuth2SignIn.NewToken()
            verifiers(token) = v
            Reply(ctx, 200, "text/html; charset=utf-8", "<html><body><p>Verifier:</p><p id=""verifier"">" & v & "</p></body></html>")
        ElseIf p = "/oauth/request" Then
            If Not Verify(ctx, rawpath, q, "") Then Return
            IssueToken(ctx, requests, "&oauth_callback_confirmed=true")
        ElseIf p = "/oauth/access" Then
            Dim v As String = Nothing
            If token Is Nothing OrElse Not requests.TryGetValue(token, secret) OrElse Not Verify(ctx, rawpath, q, secret) Then Return
            If Not verifiers.TryGetValue(token, v) OrElse v <> Param(q, "oauth_verifier") Then
                Reply(ctx, 401, "text/plain", "oauth_verifier does not match")
                Return
            End If
            requests.TryRemove(token, secret)
            verifiers.TryRemove(token, v)
            IssueToken(ctx, accesses, "")
        ElseIf p.StartsWith("/rest/") Then
            If token Is Nothing OrElse Not accesses.TryGetValue(token, secret) Then
                Reply(ctx, 401, "application/json", "{""error"":1300,""message"":""invalid token""}")
                Return
            End If
            If Not Verify(ctx, rawpath, q, secret) Then Return
            Rest(ctx, p.Substring(5), q)
        Else
            Reply(ctx, 404, "text/plain", "not found")
        End If
    End Sub

    Private Sub IssueToken(ctx As HttpListenerContext, store As ConcurrentDictionary(Of String, String), extra As String)
        Dim t As String = OAuth2SignIn.NewToken(), s As String = OAuth2SignIn.NewToken()
        store(t) = s
        Reply(ctx, 200, "application/x-www-form-urlencoded", "oauth_token=" & t & "&oauth_token_secret=" & s & extra)
    End Sub

#Region "OAuth 1.0a signature"
    Private Shared Function Decode(s As String) As String
        Return Web.HttpUtility.UrlDecode(s, Encoding.UTF8)
    End Function

    Private Shared Function Param(q As List(Of KeyValuePair(Of String, String)), key As String) As String
        For Each kv As KeyValuePair(Of String, String) In q
            If kv.Key = key Then Return kv.Value
        Next
        Return Nothing
    End Function

    ''' <summary>RFC 3986 percent encoding of UTF-8 (RFC 5849 3.6).</summary>
    Private Shared Function Enc(s As String) As String
        Dim sb As New StringBuilder
        For Each b As Byte In Encoding.UTF8.GetBytes(s)
            Dim c As Char = ChrW(b)
            If (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "0"c AndAlso c <= "9"c) OrElse "-._~".IndexOf(c) >= 0 Then
                sb.Append(c)
            Else
                sb.Append("%"c).Append(b.ToString("X2"))
            End If
        Next
        Return sb.ToString
    End Function

    ''' <summary>Checks the consumer key and the HMAC-SHA1 signature of the query parameters (RFC 5849 3.4); else answers 401.</summary>
    Private Function Verify(ctx As HttpListenerContext, rawpath As String, q As List(Of KeyValuePair(Of String, String)), tokensecret As String) As Boolean
        Dim sent As String = Param(q, "oauth_signature")
        If Param(q, "oauth_consumer_key") = ConsumerKey AndAlso Param(q, "oauth_signature_method") = "HMAC-SHA1" AndAlso sent IsNot Nothing Then
            Dim pairs As New List(Of String)
            For Each kv As KeyValuePair(Of String, String) In q
                If kv.Key <> "oauth_signature" Then pairs.Add(Enc(kv.Key) & "=" & Enc(kv.Value))
            Next
            pairs.Sort(StringComparer.Ordinal)
            Dim baseuri As String = ctx.Request.Url.Scheme & "://" & ctx.Request.UserHostName.ToLowerInvariant & rawpath
            Dim sigbase As String = ctx.Request.HttpMethod.ToUpperInvariant & "&" & Enc(baseuri) & "&" & Enc(String.Join("&", pairs))
            Using h As New HMACSHA1(Encoding.ASCII.GetBytes(Enc(ConsumerSecret) & "&" & Enc(tokensecret)))
                If Convert.ToBase64String(h.ComputeHash(Encoding.ASCII.GetBytes(sigbase))) = sent Then Return True
            End Using
        End If
        Reply(ctx, 401, "application/json", "{""error"":1301,""message"":""invalid signature""}")
        Return False
    End Function
#End Region

#Region "REST"
    ''' <summary>Maps an escaped API path ("/a/b%20c") to the file under the service folder; Nothing for ".." segments.</summary>
    Private Function Local(apipath As String) As String
        Dim result As String = ServiceFolder(Name)
        For Each seg As String In apipath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim s As String = Uri.UnescapeDataString(seg)
            If s = "." OrElse s = ".." OrElse s.Contains("/") Then Return Nothing
            result = Path.Combine(result, s)
        Next
        Return result
    End Function

    Private Function ApiPath(local As String) As String
        Dim r As String = local.Substring(ServiceFolder(Name).Length).Replace(Path.DirectorySeparatorChar, "/"c)
        Return If(r = "", "/", r)
    End Function

    Private Function Meta(local As String, withchildren As Boolean) As String
        Dim ap As String = ApiPath(local)
        Dim isdir As Boolean = Directory.Exists(local)
        Dim stamp As Long = CLng((If(isdir, Directory.GetLastWriteTimeUtc(local), File.GetLastWriteTimeUtc(local)) - New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds)
        Dim sb As New StringBuilder("{""id"":" & JsonString("/copy" & If(ap = "/", "", ap)) & ",""path"":" & JsonString(ap) & ",""name"":" & JsonString(If(ap = "/", "Copy", Path.GetFileName(local))) &
                                    ",""type"":" & JsonString(If(ap = "/", "copy", If(isdir, "dir", "file"))) & ",""date_last_synced"":" & stamp.ToString)
        If Not isdir Then sb.Append(",""size"":" & New FileInfo(local).Length.ToString)
        If isdir AndAlso withchildren Then
            sb.Append(",""children"":[")
            Dim first As Boolean = True
            For Each c As String In Directory.GetFileSystemEntries(local)
                If Not first Then sb.Append(","c)
                sb.Append(Meta(c, False))
                first = False
            Next
            sb.Append("]"c)
        End If
        Return sb.Append("}"c).ToString
    End Function

    Private Shared Sub Fail(ctx As HttpListenerContext, status As Integer, code As Integer, message As String)
        Reply(ctx, status, "application/json", "{""error"":" & code.ToString & ",""message"":" & JsonString(message) & "}")
    End Sub

    Private Sub Rest(ctx As HttpListenerContext, p As String, q As List(Of KeyValuePair(Of String, String)))
        Dim m As String = ctx.Request.HttpMethod
        If p = "/user" AndAlso m = "GET" Then
            Dim used As Long = 0
            For Each f As String In Directory.GetFiles(ServiceFolder(Name), "*", SearchOption.AllDirectories)
                used += New FileInfo(f).Length
            Next
            ' The quota is the total size of the drive that holds the service folder. The name,
            ' email and a "saved" value of 0 are fixed, whatever the token. A real account would
            ' report its own allowance and details.
            Dim quota As Long = New DriveInfo(Path.GetPathRoot(Path.GetFullPath(ServiceFolder(Name)))).TotalSize
            Reply(ctx, 200, "application/json", "{""id"":""1"",""first_name"":""Stand"",""last_name"":""In"",""email"":""standin@localhost"",""storage"":{""used"":" &
                  used.ToString & ",""quota"":" & quota.ToString & ",""saved"":0}}")
            Return
        End If
        Dim target As String = Nothing
        If p.StartsWith("/meta/copy") Then target = Local(p.Substring(10))
        If p.StartsWith("/files") Then target = Local(p.Substring(6))
        If target Is Nothing Then
            Fail(ctx, 404, 1021, "not found")
            Return
        End If
        Dim exists As Boolean = File.Exists(target) OrElse Directory.Exists(target)
        Dim isroot As Boolean = ApiPath(target) = "/"
        If p.StartsWith("/meta/copy") AndAlso m = "GET" Then
            If exists Then Reply(ctx, 200, "application/json", Meta(target, True)) Else Fail(ctx, 404, 1021, "not found")
        ElseIf m = "GET" Then
            If File.Exists(target) Then SendFile(ctx, target) Else Fail(ctx, 404, 1021, "not found")
        ElseIf m = "POST" AndAlso (ctx.Request.ContentType IsNot Nothing AndAlso ctx.Request.ContentType.StartsWith("multipart/form-data")) Then
            Upload(ctx, target)
        ElseIf m = "POST" Then
            ReadBody(ctx)
            If Not Directory.Exists(Path.GetDirectoryName(target)) Then
                Fail(ctx, 404, 1021, "parent not found")
            ElseIf File.Exists(target) Then
                Fail(ctx, 400, 1023, "a file of that name exists")
            Else
                Directory.CreateDirectory(target)
                Reply(ctx, 200, "application/json", Meta(target, False))
            End If
        ElseIf m = "PUT" Then
            ReadBody(ctx)
            Dim dest As String = Local(Uri.EscapeDataString(If(Param(q, "path"), "")).Replace("%2F", "/"))
            If Not exists OrElse isroot Then
                Fail(ctx, 404, 1021, "not found")
            ElseIf dest Is Nothing OrElse ApiPath(dest) = "/" OrElse Not Directory.Exists(Path.GetDirectoryName(dest)) Then
                Fail(ctx, 404, 1021, "destination parent not found")
            ElseIf File.Exists(dest) OrElse Directory.Exists(dest) Then
                Fail(ctx, 400, 1023, "destination exists")
            Else
                If Directory.Exists(target) Then Directory.Move(target, dest) Else File.Move(target, dest)
                Reply(ctx, 200, "application/json", Meta(dest, False))
            End If
        ElseIf m = "DELETE" Then
            If Not exists Then
                Fail(ctx, 404, 1021, "not found")
            ElseIf isroot Then
                Fail(ctx, 403, 1024, "the root cannot be deleted")
            Else
                If Directory.Exists(target) Then Directory.Delete(target, True) Else File.Delete(target)
                Reply(ctx, 200, "application/json", "{}")
            End If
        Else
            Fail(ctx, 405, 1000, "method not allowed")
        End If
    End Sub

    ''' <summary>Sends the file, or one byte range of it ("bytes=a-b", "bytes=a-", "bytes=-n") as 206.</summary>
    Private Shared Sub SendFile(ctx As HttpListenerContext, target As String)
        Dim data As Byte() = File.ReadAllBytes(target)
        Dim range As String = ctx.Request.Headers("Range")
        If range Is Nothing OrElse Not range.StartsWith("bytes=") Then
            Reply(ctx, 200, "application/octet-stream", data)
            Return
        End If
        Dim spec() As String = range.Substring(6).Split("-"c)
        Dim first, last As Long
        If spec(0) = "" Then
            first = Math.Max(0, data.Length - CLng(spec(1)))
            last = data.Length - 1
        Else
            first = CLng(spec(0))
            last = If(spec(1) = "", data.Length - 1, Math.Min(CLng(spec(1)), data.Length - 1))
        End If
        If first >= data.Length OrElse last < first Then
            ctx.Response.AddHeader("Content-Range", "bytes */" & data.Length.ToString)
            Fail(ctx, 416, 1000, "range not satisfiable")
            Return
        End If
        Dim part(CInt(last - first)) As Byte
        Array.Copy(data, first, part, 0, part.Length)
        ctx.Response.AddHeader("Content-Range", "bytes " & first.ToString & "-" & last.ToString & "/" & data.Length.ToString)
        Reply(ctx, 206, "application/octet-stream", part)
    End Sub

    ''' <summary>Stores the multipart field "file" under its filename in the folder target; answers {"objects":[entry]}.</summary>
    Private Sub Upload(ctx As HttpListenerContext, target As String)
        Dim body As Byte() = ReadBody(ctx)
        Dim ct As String = ctx.Request.ContentType
        Dim boundary As String = ct.Substring(ct.IndexOf("boundary=") + 9).Trim(""""c)
        Dim latin As Encoding = Encoding.GetEncoding(28591)
        Dim text As String = latin.GetString(body)
        Dim start As Integer = text.IndexOf("--" & boundary & vbCrLf)
        Dim headend As Integer = If(start < 0, -1, text.IndexOf(vbCrLf & vbCrLf, start))
        Dim dataend As Integer = If(headend < 0, -1, text.IndexOf(vbCrLf & "--" & boundary, headend))
        If dataend < 0 Then
            Fail(ctx, 400, 1000, "bad multipart body")
            Return
        End If
        Dim head As String = Encoding.UTF8.GetString(latin.GetBytes(text.Substring(start, headend - start)))
        Dim m As RegularExpressions.Match = RegularExpressions.Regex.Match(head, "name=""file""; filename=""((?:[^""\\]|\\.)*)""")
        If Not m.Success Then
            Fail(ctx, 400, 1000, "no file field")
            Return
        End If
        Dim filename As String = RegularExpressions.Regex.Replace(m.Groups(1).Value, "\\(.)", "$1")
        Dim dest As String = Path.Combine(target, filename)
        If Not Directory.Exists(target) Then
            Fail(ctx, 404, 1021, "folder not found")
        ElseIf filename = "" OrElse filename = "." OrElse filename = ".." OrElse filename.Contains("/") OrElse Directory.Exists(dest) Then
            Fail(ctx, 400, 1023, "a folder of that name exists")
        Else
            Using fs As New FileStream(dest, FileMode.Create)
                fs.Write(body, headend + 4, dataend - headend - 4)
            End Using
            Reply(ctx, 200, "application/json", "{""objects"":[" & Meta(dest, False) & "]}")
        End If
    End Sub
#End Region
End Class
