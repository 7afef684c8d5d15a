''' <summary>
''' Holds the settings for connecting to the CopyFs scheme. TryCreate builds a setting from any URI
''' with that scheme. InnerGetClient turns the proxy and timeout fields into a configured CopyFs
''' client. DoAuthorization uses such a client and an OAuth2Dialog to exchange tokens, then stores
''' the resulting pair as the user name and password.
''' </summary>
<Serializable()>
Public Class CopyConnectionSetting
    Inherits ConnectionSettingBase
    Sub New()
        ' The CopyFs scheme is registered with port 443 each time a setting is constructed; both
        ' timeouts then default to 60000.
        NoHostRootedUriParser.Register(CopyFs.Scheme, 443)
        ReadWriteTimeout = 60000
        ConnectTimeout = 60000
    End Sub

    Public Overloads Shared ReadOnly Property TypeName() As String
        Get
            Return "Copy"
        End Get
    End Property

    Public Overloads Shared Function TryCreate(ByVal target As Uri, ByRef c As ConnectionSettingBase) As Boolean
        If target.Scheme = CopyFs.Scheme Then
            c = New CopyConnectionSetting
            c.TargetUri = target
            Return True
        End If
        Return False
    End Function

    Public Overloads Shared Function GetDefaultFavicon() As System.Drawing.Icon
        Return My.Resources.Copy
    End Function

    Public Overrides ReadOnly Property SecureType() As SecureType
        Get
            Return Valrador.Fs.SecureType.Secure
        End Get
    End Property

    Public Overrides Function GetBaseClient() As FsBase
        Return Me.InnerGetClient
    End Function

    Public Function InnerGetClient() As CopyFs
        Dim td As New CopyFs(Me)
        ' Default uses the system proxy, Specify builds an explicit WebProxy, and any other value
        ' leaves the client with no proxy.
        If Me.Proxy = ProxyType.Default Then
            td.Proxy = System.Net.WebRequest.GetSystemWebProxy
        ElseIf Me.Proxy = ProxyType.Specify Then
            Dim slashpos As Integer = Me.ProxyUserName.IndexOf("\")
            Dim nc As System.Net.NetworkCredential
            If slashpos >= 0 Then
                nc = New System.Net.NetworkCredential(Me.ProxyUserName.Substring(slashpos + 1), Me.ProxyPassword, Me.ProxyUserName.Substring(0, slashpos))
            Else
                nc = New System.Net.NetworkCredential(Me.ProxyUserName, Me.ProxyPassword)
            End If
            td.Proxy = New System.Net.WebProxy(Me.ProxyUri, Me.ProxyByPassLocal, Me.ProxyByPassList, nc)
        Else
            td.Proxy = Nothing
        End If
        td.ConnectTimeout = Me.ConnectTimeout
        td.ReadWriteTimeout = Me.ReadWriteTimeout
        Return td
    End Function

    Public Overrides Function GetSettingForm() As System.Windows.Forms.Form
        Return New CopyConnectionSettingForm
    End Function

    Private IsTemporary As Boolean
    Public Overrides Function DoAuthorization(ByVal parentform As Form, ByVal target As Uri, ByVal PersistSelectable As Boolean) As Boolean
        Dim c As CopyFs = Me.InnerGetClient
        c.GroupName = "Auth"
        ' The first exchange passes no token, an empty secret and no code; s(0) goes into the
        ' authorization URL and s(1) is kept for the second exchange.
        Dim s() As String = c.GetTokenSecret(Nothing, "", Nothing)
        Using h As New OAuth2Dialog
            h.Target = target.ToString
            h.AuthorizationEndpoint = CopyFs.OAuthAuthEndPoint & "?oauth_token=" & s(0)
            ' When the box is hidden, Remember is forced True, so a successful dialog always ends
            ' in NeedPersist.
            If PersistSelectable AndAlso Me.DontSave = False Then
                h.ShowRememberCheckBox = True
                h.Remember = False
            Else
                h.ShowRememberCheckBox = False
                h.Remember = True
            End If
            If h.ShowDialog = DialogResult.OK Then
                ' The second exchange sends the first pair plus the dialog's code, and the
                ' returned pair becomes the stored credentials.
                s = c.GetTokenSecret(s(0), s(1), h.Code)
                Me.SetUserPass(s(0), s(1))
                ' The box decides, also over an earlier persist request.
                Me.PersistState = If(h.Remember, PersistStateType.NeedPersist, PersistStateType.Temporary)
                Me.IsTemporary = Not h.Remember
                Return True
            Else
                Return False
            End If
        End Using
    End Function

End Class
