' STAND-IN: the plain OAuth 2.0 sign-in the cloud stand-ins share. It is not a sign-in service:
' the authorize page hands back a code at once (redirecting to a loopback redirect_uri with the
' code and state, else showing the code to paste), the token endpoint issues tokens for a code it
' handed out (checking a PKCE S256 challenge when one was sent), and refresh works. Tokens live
' STANDIN_TOKEN_SECONDS seconds (default 3600).
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

Public Class OAuth2SignIn
    Private ReadOnly codes As New ConcurrentDictionary(Of String, String)  ' code -> PKCE challenge ("" when none)
    Private ReadOnly tokens As New ConcurrentDictionary(Of String, Date)   ' access token -> expiry
    Private ReadOnly refreshes As New ConcurrentDictionary(Of String, Boolean)

    Public Shared Function NewToken() As String
        Dim b(23) As Byte
        Using r As New RNGCryptoServiceProvider
            r.GetBytes(b)
        End Using
        Return Convert.ToBase64String(b).Replace("+", "-").Replace("/", "_").TrimEnd("="c)
    End Function

    Public Shared Function ReadForm(body As String) As Specialized.NameValueCollection
        Return Web.HttpUtility.ParseQueryString(body)
    End Function

    Public Sub Authorize(ctx As HttpListenerContext)
        Dim q As Specialized.NameValueCollection = ctx.Request.QueryString
        Dim code As String = NewToken()
        codes(code) = If(q("code_challenge"), "")
        Dim redirect As String = q("redirect_uri")
        If redirect IsNot Nothing AndAlso (redirect.StartsWith("http://127.0.0.1") OrElse redirect.StartsWith("http://localhost")) Then
            ctx.Response.Redirect(redirect & If(redirect.Contains("?"), "&", "?") & "code=" & Uri.EscapeDataString(code) & "&state=" & Uri.EscapeDataString(If(q("state"), "")))
            ctx.Response.Close()
        Else
            Reply(ctx, 200, "text/html; charset=utf-8", "<html><body><p>Authorization code:</p><p id=""code"">" & code & "</p></body></html>")
        End If
    End Sub

    ''' <summary>Answers the token endpoint (authorization_code and refresh_token grants).</summary>
    Public Sub Token(ctx As HttpListenerContext)
        Dim f As Specialized.NameValueCollection = ReadForm(Encoding.UTF8.GetString(ReadBody(ctx)))
        Dim ok As Boolean
        If f("grant_type") = "refresh_token" Then
            ok = f("refresh_token") IsNot Nothing AndAlso refreshes.ContainsKey(f("refresh_token"))
        Else
            Dim challenge As String = Nothing
            ok = f("code") IsNot Nothing AndAlso codes.TryRemove(f("code"), challenge) AndAlso
                (challenge = "" OrElse S256(If(f("code_verifier"), "")) = challenge)
        End If
        If Not ok Then
            Reply(ctx, 400, "application/json", "{""error"":""invalid_grant""}")
            Return
        End If
        Dim access As String = NewToken(), refresh As String = If(f("refresh_token"), NewToken())
        Dim seconds As Integer = 3600
        Integer.TryParse(Environment.GetEnvironmentVariable("STANDIN_TOKEN_SECONDS"), seconds)
        If seconds <= 0 Then seconds = 3600
        tokens(access) = Date.UtcNow.AddSeconds(seconds)
        refreshes(refresh) = True
        Reply(ctx, 200, "application/json", "{""access_token"":""" & access & """,""refresh_token"":""" & refresh &
              """,""token_type"":""bearer"",""expires_in"":" & seconds.ToString & "}")
    End Sub

    ''' <summary>True when the request carries a live bearer token; else answers 401 and returns False.</summary>
    Public Function Check(ctx As HttpListenerContext) As Boolean
        Dim h As String = If(ctx.Request.Headers("Authorization"), "")
        Dim expiry As Date
        If h.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) AndAlso tokens.TryGetValue(h.Substring(7).Trim, expiry) AndAlso expiry > Date.UtcNow Then Return True
        ctx.Response.AddHeader("WWW-Authenticate", "Bearer")
        Reply(ctx, 401, "application/json", "{""error"":""invalid_token""}")
        Return False
    End Function

    Private Shared Function S256(verifier As String) As String
        Using sha As SHA256 = SHA256.Create
            Return Convert.ToBase64String(sha.ComputeHash(Encoding.ASCII.GetBytes(verifier))).Replace("+", "-").Replace("/", "_").TrimEnd("="c)
        End Using
    End Function
End Class
