Imports Valrador.Fs

''' <summary>
''' ConnectionSetting of SugarSync. Only the refresh token is kept, in Password; the access token
''' it is traded for lives in AccessToken and is never saved.
''' </summary>
<Serializable()> _
Public Class SugarSyncConnectionSetting
    Inherits ConnectionSettingBase
    Public DontRequestGzip As Boolean
    Public DontRequestDeflate As Boolean
    Public DontRequestBrotli As Boolean

    ''' <summary>The access token (a URL), Nothing until the refresh token is traded.</summary>
    Friend AccessToken As String

    ''' <summary>
    '''  AccessToken refresh invalid time
    ''' </summary>
    Dim RefreshInvalidTime As Date

    ''' <summary>
    ''' Registers the "sugarsync" scheme's URI parser with default port 443 and sets both timeouts
    ''' to 30 seconds (30 * 1000 ms); the gzip, deflate and brotli flags start cleared.
    ''' </summary>
    Public Sub New()
        NoHostRootedUriParser.Register(SugarSyncFs.Scheme, 443)
        Me.ReadWriteTimeout = 30 * 1000
        Me.ConnectTimeout = 30 * 1000
        Me.DontRequestGzip = False
        Me.DontRequestDeflate = False
        Me.DontRequestBrotli = False
        ' MinValue lies in the past, so the first RefreshAccessToken is never held back by the
        ' 10-second window.
        RefreshInvalidTime = Date.MinValue
    End Sub

    Public Shared ReadOnly Property TypeName As String
        Get
            Return "SugarSync"
        End Get
    End Property

    ''' <summary>
    ''' Only a URI whose scheme equals SugarSyncFs.Scheme yields a setting, with that URI as its
    ''' target; otherwise c is left as it was and False is returned.
    ''' </summary>
    Public Shared Function TryCreate(target As Uri, ByRef c As ConnectionSettingBase) As Boolean
        If target.Scheme = SugarSyncFs.Scheme Then
            c = New SugarSyncConnectionSetting
            c.TargetUri = target
            Return True
        End If
        Return False
    End Function

    Public Shared Function GetDefaultFavicon() As Icon
        Return My.Resources.SugarSync
    End Function

    Public Overrides ReadOnly Property SecureType As SecureType
        Get
            Return SecureType.Secure
        End Get
    End Property

    Public Overrides Function GetBaseClient() As FsBase
        Return InnerGetClient()
    End Function

    ''' <summary>
    ''' Each call builds a new client that copies this setting's compression flags, proxy and
    ''' timeouts.
    ''' </summary>
    Public Function InnerGetClient() As SugarSyncFs
        Dim ins As New SugarSyncFs(Me)
        ins.DontRequestGzip = Me.DontRequestGzip
        ins.DontRequestDeflate = Me.DontRequestDeflate
        ins.DontRequestBrotli = Me.DontRequestBrotli
        If Me.Proxy = ProxyType.Default Then
            ins.Proxy = System.Net.WebRequest.GetSystemWebProxy
        ElseIf Me.Proxy = ProxyType.Specify Then
            Dim index As Integer = Me.ProxyUserName.IndexOf("\")
            Dim cred As System.Net.NetworkCredential
            If index >= 0 Then
                cred = New System.Net.NetworkCredential(Me.ProxyUserName.Substring(index + 1), Me.ProxyPassword, Me.ProxyUserName.Substring(0, index))
            Else
                cred = New System.Net.NetworkCredential(Me.ProxyUserName, Me.ProxyPassword)
            End If
            ins.Proxy = New System.Net.WebProxy(Me.ProxyUri, Me.ProxyByPassLocal, Me.ProxyByPassList, cred)
        Else
            ins.Proxy = Nothing
        End If
        ins.ConnectTimeout = Me.ConnectTimeout
        ins.ReadWriteTimeout = Me.ReadWriteTimeout
        Return ins
    End Function

    Public Overrides Function GetSettingForm() As Windows.Forms.Form
        Return New SugarSyncConnectionSettingForm
    End Function

    ''' <summary>
    ''' Asks for the user name and password and trades them for a refresh token (Password).
    ''' </summary>
    Public Overrides Function DoAuthorization(mainform As System.Windows.Forms.Form, target As System.Uri, PersistSelectable As Boolean) As Boolean
        Using frm As New AuthDialog
            frm.Target = target.ToString()
            ' When the user cannot choose, Remember is forced on, so a successful sign-in is
            ' marked NeedPersist.
            If PersistSelectable AndAlso Not Me.DontSave Then
                frm.ShowRememberCheckBox = True
                frm.Remember = False
            Else
                frm.ShowRememberCheckBox = False
                frm.Remember = True
            End If
            If frm.ShowDialog(mainform) = System.Windows.Forms.DialogResult.OK Then
                Dim cli = Me.InnerGetClient
                cli.GroupName = "Auth"
                ' If the server refuses the name or password, the exception leaves the dialog and
                ' the setting's stored token untouched.
                Dim refresh As String = cli.GetRefreshToken(frm.UserName, frm.Password)
                ' Taken under the same lock as RefreshAccessToken. Clearing AccessToken makes the
                ' next authorized request fetch a token for the new refresh token, and clearing
                ' the window lets that fetch happen at once.
                SyncLock Me.SyncObject
                    ' The user name is left empty; the refresh token goes in the password slot,
                    ' which is where SugarSyncFs.GetAccessToken reads it.
                    Me.SetUserPass("", refresh)
                    Me.AccessToken = Nothing
                    Me.RefreshInvalidTime = Date.MinValue
                End SyncLock
                If frm.Remember Then
                    Me.PersistState = PersistStateType.NeedPersist
                Else
                    Me.PersistState = PersistStateType.Temporary
                End If
                Return True
            End If
        End Using
        Return False
    End Function

    Public Overrides Sub Reset()
        MyBase.Reset()
        ' Dropping the access token and the window means the next authorized call starts with a
        ' fresh token.
        Me.AccessToken = Nothing
        Me.RefreshInvalidTime = Date.MinValue
    End Sub

    ''' <summary>Trades the refresh token for a new access token, at most once in 10 seconds.</summary>
    Public Sub RefreshAccessToken()
        ' The lock is held across the network call, so concurrent callers wait, then return at
        ' once while the window is open. For example, after a refresh finishing at time T, calls
        ' before T + 10 s reuse its token. If GetAccessToken throws, the window is not moved, so
        ' the next call tries again.
        SyncLock Me.SyncObject
            If Date.Now < Me.RefreshInvalidTime Then
                Exit Sub
            End If
            Dim cli = Me.InnerGetClient()
            cli.GroupName = "Auth"
            Me.AccessToken = cli.GetAccessToken()
            Me.RefreshInvalidTime = Date.Now.AddSeconds(10)
        End SyncLock
    End Sub

End Class
