' Runs the Passport 1.4 sign-in for a resource that answered with a Passport challenge.
' CheckPassportAuth spots the challenge. GetPassportToken then rebuilds it into an Authorization
' header and sends it to the login URI, which GetPassportLoginUri finds through the redirector and
' caches in shared state. The ticket is read from the reply's Authentication-Info header. Every
' request comes from CreateRequest, so the public fields must be set before either instance method
' runs.
Imports System.Net
Imports System.IO

Public Class PassportAuthHelper
    Private Shared _InitialRedirectorUri As Uri = _
        New Uri("https://nexus.passport.com/rdr/pprdr.asp")
    ''' <summary>
    ''' Shared by all instances and filled on the first successful lookup; the shown code never
    ''' clears it.
    ''' </summary>
    Private Shared _LoginUri As Uri

    Public Shared ReadOnly Property InitialRedirectorUri() As Uri
        Get
            Return _InitialRedirectorUri
        End Get
    End Property

    ''' <summary>
    ''' True only for a 302 Found whose trimmed WWW-Authenticate value starts with 'Passport1.4' and
    ''' a space. Any other status, or a missing header, gives False.
    ''' </summary>
    Public Shared Function CheckPassportAuth(ByVal res As HttpWebResponse) As Boolean
        If (res.StatusCode = HttpStatusCode.Found) Then
            If (res.Headers(HttpResponseHeader.WwwAuthenticate) Is Nothing) Then
                Return False
            End If
            Dim auth As String = res.Headers(HttpResponseHeader.WwwAuthenticate).Trim
            If (auth.StartsWith("Passport1.4 ")) Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Automatic redirects are off, so each step sees the raw 302 and reads its headers itself.
    ''' </summary>
    Private Function CreateRequest(ByVal uri As Uri) As HttpWebRequest

        Dim req As HttpWebRequest = CType(WebRequest.Create(uri), HttpWebRequest)
        req.UserAgent = UserAgent
        req.Proxy = Proxy
        req.ReadWriteTimeout = ReadWriteTimeout
        req.Timeout = ConnectTimeout
        req.CookieContainer = CookieContainer
        req.ConnectionGroupName = GroupName
        req.KeepAlive = False
        req.PreAuthenticate = False
        req.AllowAutoRedirect = False
        Return req

    End Function

    Public Function GetPassportLoginUri() As Uri

        If (_LoginUri IsNot Nothing) Then Return _LoginUri

        Try
            Dim prereq As HttpWebRequest = CreateRequest(_InitialRedirectorUri)

            prereq.Method = "GET"
            Using preres As HttpWebResponse = CType(prereq.GetResponse(), HttpWebResponse)
                Dim sa() As String = preres.Headers("PassportURLs").Split(","c)
                For i As Integer = 0 To sa.Length - 1
                    If (sa(i).Contains("DALogin")) Then
                        Dim loginHost As String = sa(i).Substring(sa(i).IndexOf("=") + 1)
                        _LoginUri = New Uri("https://" & loginHost)
                        Return _LoginUri
                    End If
                Next
            End Using

            Throw New UnauthorizedException("Cannot access Passport authentication system.", Nothing, False)
        Catch ex As Exception
            Throw New UnauthorizedException("Cannot access Passport authentication system.", ex, False)
        End Try

    End Function

    ''' <summary>
    ''' Expects orgres to carry the challenge accepted by CheckPassportAuth. Everything after the
    ''' header's first space is appended after OrgUrl, so 'Passport1.4 a=1,b=2' ends the value with
    ''' ',a=1,b=2'. The user and password are percent-escaped, so commas in them cannot split the
    ''' list.
    ''' </summary>
    Public Function GetPassportToken(ByVal orgres As HttpWebResponse, ByVal user As String, ByVal pass As String) As String
        Dim auth As String = orgres.Headers(HttpResponseHeader.WwwAuthenticate).Trim
        Dim pos As Integer = auth.IndexOf(" ")
        Dim p14ses As String = auth.Substring(pos).Trim()

        Dim tmp As String = _
            String.Format("Passport1.4 sign-in={0},pwd={1},OrgVerb={2},OrgUrl={3},{4}", _
        Uri.EscapeDataString(user), Uri.EscapeDataString(pass), orgres.Method, orgres.ResponseUri.AbsoluteUri, p14ses)

        '認証試行
        Try
            Dim req As HttpWebRequest = CreateRequest(GetPassportLoginUri)

            req.Method = "GET"
            req.Headers.Add(HttpRequestHeader.Authorization, tmp)

            Using res As HttpWebResponse = CType(req.GetResponse, HttpWebResponse)
                ' The scheme word before the first space is dropped. The comma-separated item
                ' containing from-PP is then returned, untrimmed, behind a 'Passport1.4 ' prefix.
                Dim ai As String = res.Headers("Authentication-Info").Trim
                ai = ai.Substring(ai.IndexOf(" "c) + 1)
                Dim sa() As String = ai.Split(","c)
                For i As Integer = 0 To sa.Length - 1
                    If (sa(i).Contains("from-PP")) Then
                        Return "Passport1.4 " & sa(i)
                    End If
                Next
            End Using

            Throw New UnauthorizedException("Passport login failure", Nothing, True)
        Catch webex As WebException
            Using errorResponse As WebResponse = webex.Response
                ' A timeout or a failed name lookup brings no response.
                If errorResponse IsNot Nothing Then
                    Using st As New StreamReader(errorResponse.GetResponseStream)
                    End Using
                End If
            End Using

            Throw New UnauthorizedException("Passport login failure", webex, True)
        Catch ex As Exception
            Throw New UnauthorizedException("Passport login failure", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' And rather than AndAlso makes both closes run, and True comes back only when each close
    ''' succeeds.
    ''' </summary>
    Public Function ResetConnection() As Boolean
        Dim b As Boolean = True
        If _LoginUri IsNot Nothing Then
            Dim pt As ServicePoint = ServicePointManager.FindServicePoint(_LoginUri)
            b = b And pt.CloseConnectionGroup("")
        End If
        Dim prept As ServicePoint = ServicePointManager.FindServicePoint(_InitialRedirectorUri)
        b = b And prept.CloseConnectionGroup("")
        Return b
    End Function

    ''' <summary>
    ''' CreateRequest copies these fields onto every request.
    ''' </summary>
    Public UserAgent As String
    Public ReadWriteTimeout As Integer
    Public ConnectTimeout As Integer
    Public CookieContainer As System.Net.CookieContainer
    Public Proxy As System.Net.IWebProxy
    Public GroupName As String
End Class
