' STAND-IN: hubiC (closed): its OAuth 2.0 sign-in (authorize, token, refresh), the redirect page
' that shows the code to paste, GET /1.0/account and GET /1.0/account/credentials. The credentials
' hand out the local Swift server's storage URL and a token got from it (TempAuth), so the files
' live in the real Swift server: SWIFT_HOST, SWIFT_PORT, SWIFT_ACCOUNT, SWIFT_USER, SWIFT_KEY
' (defaults as .ci/servers/swift.sh).
Imports System.IO
Imports System.Net

Public Class Hubic
    Implements IStandIn

    Private Shared ReadOnly SignIn As New OAuth2SignIn

    Public ReadOnly Property Name As String Implements IStandIn.Name
        Get
            Return "hubic"
        End Get
    End Property

    Private Shared Function Env(name As String, def As String) As String
        Dim v As String = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrEmpty(v), def, v)
    End Function

    Public Sub Handle(ctx As HttpListenerContext, path As String) Implements IStandIn.Handle
        Select Case path
            Case "/oauth/auth/"
                SignIn.Authorize(ctx)
            Case "/oauth/token/"
                SignIn.Token(ctx)
            Case "/oauth.html"
                Reply(ctx, 200, "text/html; charset=utf-8", "<html><body><p>Authorization code:</p><p id=""code"">" & WebUtility.HtmlEncode(ctx.Request.QueryString("code")) & "</p></body></html>")
            Case "/1.0/account"
                If Not SignIn.Check(ctx) Then Return
                Dim user As String = Env("SWIFT_USER", "tester")
                Dim created As Date = Directory.GetCreationTimeUtc(ServiceFolder(Name))
                Reply(ctx, 200, "application/json", "{""email"":""" & user & "@" & Env("SWIFT_ACCOUNT", "test") & ".invalid"",""firstname"":""" & user &
                      """,""lastname"":""Stand-in"",""activated"":true,""creationDate"":""" & created.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", Globalization.CultureInfo.InvariantCulture) &
                      """,""language"":""en"",""status"":""ok"",""offer"":""swift""}")
            Case "/1.0/account/credentials"
                If Not SignIn.Check(ctx) Then Return
                Dim req As HttpWebRequest = DirectCast(WebRequest.Create("http://" & Env("SWIFT_HOST", "127.0.0.1") & ":" & Env("SWIFT_PORT", "8080") & "/auth/v1.0"), HttpWebRequest)
                req.Headers.Add("X-Auth-User", Env("SWIFT_ACCOUNT", "test") & ":" & Env("SWIFT_USER", "tester"))
                req.Headers.Add("X-Auth-Key", Env("SWIFT_KEY", "testing"))
                Using res As WebResponse = req.GetResponse
                    Dim expires As Date = Date.UtcNow.AddSeconds(CDbl(If(res.Headers("X-Auth-Token-Expires"), "86400")))
                    Reply(ctx, 200, "application/json", "{""token"":""" & res.Headers("X-Auth-Token") & """,""endpoint"":""" & res.Headers("X-Storage-Url") &
                          """,""expires"":""" & expires.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", Globalization.CultureInfo.InvariantCulture) & """}")
                End Using
            Case Else
                Reply(ctx, 404, "text/plain", "not found")
        End Select
    End Sub
End Class
