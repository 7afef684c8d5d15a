Imports System.IO
Imports System.Net
Imports System.Text
Imports Valrador.Fs.Swift

''' <summary>
''' SwiftFs on hubiC: UserName holds the OAuth2 access token and Password the refresh token; the
''' file API credentials call hands out the storage token and endpoint.
''' </summary>
Public Class HubicFs
    Inherits SwiftFs

    ''' <summary>
    ''' Shadows SwiftFs.Scheme; UriScheme returns this value, and the setting form checks URIs
    ''' against it.
    ''' </summary>
    Public Shared Shadows ReadOnly Scheme As String = "hubic"
    Public Const ClientId As String = "YOUR_CLIENT_ID"
    Public Const ClientSecret As String = "YOUR_CLIENT_SECRET"

    Public Sub New(setting As HubicConnectionSetting)
        MyBase.New(setting)
    End Sub

    Public Shadows ReadOnly Property ConnectionSetting As HubicConnectionSetting
        Get
            Return DirectCast(MyBase.ConnectionSetting, HubicConnectionSetting)
        End Get
    End Property

    Protected Overrides ReadOnly Property UriScheme As String
        Get
            Return Scheme
        End Get
    End Property

    ''' <summary>
    ''' The storage token and endpoint are kept on the connection setting, and refreshing them is
    ''' also handed to the setting.
    ''' </summary>
    Protected Overrides ReadOnly Property FileApiCredential As SwiftTokenEndpoint
        Get
            Return ConnectionSetting.pCredentials
        End Get
    End Property

    Protected Overrides Sub RefreshFileApiCredential()
        ConnectionSetting.RefreshFileApiCredential()
    End Sub

#Region "Authorization"

    Public Shared Function CreateAuthUri() As String
        ' The user is sent to this address; the code it returns goes to GetAccessToken. The scope
        ' asks for read access to the account and credentials data that CallApi reads.
        Return My.Settings.AuthorizeUri & "?client_id=" & UriUtil.OAuthEncode(ClientId) & "&redirect_uri=" & UriUtil.OAuthEncode(My.Settings.RedirectUri) & "&scope=account.r,credentials.r&response_type=code"
    End Function

    ''' <summary>Trades an authorization code for {access token, refresh token}.</summary>
    Public Function GetAccessToken(code As String) As String()
        ' The same RedirectUri setting is sent here as in CreateAuthUri, since OAuth2 needs the
        ' two values to match.
        Return TokenRequest("grant_type=authorization_code&code=" & UriUtil.FormUrlEncode(code) & "&redirect_uri=" & UriUtil.FormUrlEncode(My.Settings.RedirectUri))
    End Function

    ''' <summary>Trades the refresh token (Password) for {access token, refresh token}.</summary>
    Public Function RefreshAccessToken() As String()
        ' Password holds the refresh token, which is form-encoded into the request body.
        Return TokenRequest("grant_type=refresh_token&refresh_token=" & UriUtil.FormUrlEncode(Password))
    End Function

    Private Function TokenRequest(form As String) As String()
        ' The client credentials go into the form body, and the non-Nothing form makes CallJson
        ' send a POST without a bearer header.
        form &= "&client_id=" & UriUtil.FormUrlEncode(ClientId) & "&client_secret=" & UriUtil.FormUrlEncode(ClientSecret)
        Dim jo As JsonObject
        Try
            jo = CallJson(New Uri(My.Settings.TokenUri), form)
        Catch ex As SimpleWebException When ex.StatusCode = 400 OrElse ex.StatusCode = 401
            Throw New UnauthorizedException(ex, True)
        End Try
        ' A missing refresh_token gives Nothing, which SetUserPass leaves unchanged.
        Return New String() {jo("access_token").String, jo("refresh_token").String}
    End Function

    Public Class AccountInfo
        Public email As String
        Public firstname As String
        Public lastname As String
        Public activated As Boolean
        Public creationdate As DateTime
        Public language As String
        Public status As String
        Public offer As String
    End Class

    Public Function GetAccountInfo() As AccountInfo
        ' The JSON keys are read as the service names them, for example "creationDate", and mapped
        ' onto the lowercase fields.
        Dim jo As JsonObject = CallApi("/account")
        Dim a As New AccountInfo
        a.email = jo("email").String
        a.firstname = jo("firstname").String
        a.lastname = jo("lastname").String
        a.activated = jo("activated").Boolean
        a.creationdate = jo("creationDate").GetAsDateTime
        a.language = jo("language").String
        a.status = jo("status").String
        a.offer = jo("offer").String
        Return a
    End Function

    ''' <summary>The storage token and endpoint of the account.</summary>
    Public Function GetFileApiCredentials() As SwiftTokenEndpoint
        ' The result of the credentials call is what the base class gets as its storage token and
        ' endpoint.
        Dim jo As JsonObject = CallApi("/account/credentials")
        Dim rslt As New SwiftTokenEndpoint
        rslt.token = jo("token").String
        rslt.endpoint = jo("endpoint").String
        ' originalendpoint starts out equal to the endpoint the service returned.
        rslt.originalendpoint = rslt.endpoint
        rslt.expires = jo("expires").GetAsDateTime
        Return rslt
    End Function

    ''' <summary>GET on the API with the access token; on 401 the token is refreshed once.</summary>
    Private Function CallApi(path As String) As JsonObject
        ' A trace: the first 401 clears canRefresh, refreshes the access token and repeats the
        ' loop; a second 401 throws UnauthorizedException. Other errors leave the loop at once.
        Dim canRefresh As Boolean = True
        Do
            Try
                Return CallJson(New Uri(My.Settings.ApiUri & path), Nothing)
            Catch ex As SimpleWebException When ex.StatusCode = 401
                If Not canRefresh Then Throw New UnauthorizedException(ex, True)
                canRefresh = False
                ' The retry builds a new request in CallJson, which reads UserName again for the
                ' bearer token.
                ConnectionSetting.RefreshAccessToken()
            End Try
        Loop
    End Function

    ''' <summary>GET with the access token when form is Nothing, else POST of the form.</summary>
    Private Function CallJson(target As Uri, form As String) As JsonObject
        Dim req As HttpWebRequest = Me.CreateRequest_Auth(target)
        req.Accept = "application/json"
        Dim body As String
        If form Is Nothing Then
            req.Method = "GET"
            ' Only GET calls carry the access token; the token POST authenticates with the client
            ' credentials in its form.
            req.Headers.Add(HttpRequestHeader.Authorization, "Bearer " & UserName)
            Using res As HttpWebResponse = Me.GetResponse(req, True)
                body = Me.GetResponseBody(res)
            End Using
        Else
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            ' ContentLength is the byte count of the UTF-8 form, which differs from the character
            ' count when the form has non-ASCII text.
            Dim bodybin As Byte() = Encoding.UTF8.GetBytes(form)
            req.ContentLength = bodybin.Length
            Using sw As Stream = Me.GetRequestStream(req)
                sw.Write(bodybin, 0, bodybin.Length)
            End Using
            Using res As HttpWebResponse = Me.GetResponse(req, False)
                body = Me.GetResponseBody(res)
            End Using
        End If
        ' A body that is not valid JSON is reported as InvalidServerResponseException with the
        ' body text attached.
        Try
            Return JsonObject.ReadJson(body)
        Catch ex As Exception
            Throw New InvalidServerResponseException("invalid json string" + vbCrLf + body)
        End Try
    End Function

#End Region

End Class
