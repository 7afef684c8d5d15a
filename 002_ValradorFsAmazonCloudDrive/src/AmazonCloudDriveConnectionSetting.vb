Imports System.Xml.Serialization

''' <summary>
''' ConnectionSetting of Amazon Cloud Drive
''' </summary>
<Serializable()> _
Public Class AmazonCloudDriveConnectionSetting
    Inherits ConnectionSettingBase
    ''' <summary>Largest file sent in one upload, in bytes (0: no limit)</summary>
    Public ContentLengthMaximum As Long
    ''' <summary>The token is refreshed before an upload of this size or more, in bytes (0: never)</summary>
    Public TokenUpdateUploadSize As Long
    Public UseAppProperty As Boolean
    ''' <summary>Milliseconds between two requests to the same URI</summary>
    Public SameUriRequestWait As Integer
    ''' <summary>
    ''' Copied to each client by InnerGetClient. When True, the client leaves HashCheck out of its
    ''' abilities and does not wrap uploads in an MD5 hash stream.
    ''' </summary>
    Public DontCheckHash As Boolean
    ''' <summary>
    ''' Copied to the client, which then leaves the matching coding out of its Accept-Encoding
    ''' header. DontRequestDeflate works the same way.
    ''' </summary>
    Public DontRequestGzip As Boolean
    Public DontRequestDeflate As Boolean
    Public DontRequestBrotli As Boolean

    ''' <summary>Customer endpoints, filled by RefleshEndPoint</summary>
    <XmlIgnore()> Public fContentUrl As String
    ''' <summary>
    ''' XmlIgnore keeps both URLs out of the saved setting. After loading they are empty, and the
    ''' client's Meta and Content helpers fetch them again on first use.
    ''' </summary>
    <XmlIgnore()> Public fMetadataUrl As String

    ''' <summary>
    '''  AccessToken refresh invalid time
    ''' </summary>
    Dim RefreshInvalidTime As Date

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
        ' Registers the amazon scheme with NoHostRootedUriParser and port 443. This runs on every
        ' construction, including the parameterless one XmlSerializer uses when loading.
        NoHostRootedUriParser.Register(AmazonCloudDriveFs.Scheme, 443)
        ' Timeouts are in milliseconds (30 s). InnerGetClient copies them over the client's own
        ' 1000 ms defaults.
        Me.ReadWriteTimeout = 30 * 1000
        Me.ConnectTimeout = 30 * 1000
        Me.ContentLengthMaximum = 0
        Me.TokenUpdateUploadSize = 0
        Me.UseAppProperty = False
        Me.SameUriRequestWait = 0
        Me.DontCheckHash = False
        Me.DontRequestGzip = False
        Me.DontRequestDeflate = False
        Me.DontRequestBrotli = False
        RefreshInvalidTime = Date.MinValue
    End Sub

    ''' <summary>
    ''' ConnectionSetting Type Name
    ''' </summary>
    Public Shared ReadOnly Property TypeName As String
        Get
            Return "Amazon Cloud Drive"
        End Get
    End Property

    ''' <summary>
    ''' Try Create from Uri
    ''' </summary>
    Public Shared Function TryCreate(target As Uri, ByRef c As ConnectionSettingBase) As Boolean
        ' Only the scheme is checked here. A fragment or user info in the URI is rejected later,
        ' by the client's CheckUri.
        If target.Scheme = AmazonCloudDriveFs.Scheme Then
            c = New AmazonCloudDriveConnectionSetting
            c.TargetUri = target
            Return True
        End If
        Return False
    End Function

    Public Shared Function GetDefaultFavicon() As Icon
        Return My.Resources.AmazonCloudDrive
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
    ''' Builds a new client on every call, copying the flags, timeouts and proxy choice, so
    ''' DoAuthorization and RefreshAccessToken each get their own instance.
    ''' </summary>
    Public Function InnerGetClient() As AmazonCloudDriveFs
        Dim ins As New AmazonCloudDriveFs(Me)
        ins.DontCheckHash = Me.DontCheckHash
        ins.DontRequestGzip = Me.DontRequestGzip
        ins.DontRequestDeflate = Me.DontRequestDeflate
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
        Return New AmazonCloudDriveConnectionSettingForm
    End Function

    ''' <summary>
    ''' Do OAuth2 Authorization
    ''' </summary>
    Public Overrides Function DoAuthorization(mainform As System.Windows.Forms.Form, target As System.Uri, PersistSelectable As Boolean) As Boolean
        Using frm As New OAuth2Dialog
            frm.Target = target.ToString()
            frm.AuthorizationEndpoint = AmazonCloudDriveFs.CreateAuthUri
            ' The Remember box is offered only when the caller allows a choice and the setting is
            ' not DontSave. Otherwise it is hidden, with Remember set to True.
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
                ' res holds {access token, refresh token}, kept as user name and password for the
                ' client's Bearer header and later refreshes.
                Dim res = cli.GetAccessToken(frm.Code)
                Me.SetUserPass(res(0), res(1))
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
        ' Clearing the 10-second window lets the next refresh after a reset run at once.
        Me.RefreshInvalidTime = Date.MinValue
    End Sub

    Public Sub RefreshAccessToken()
        ' The lock serializes refreshes. When several requests hit 401 together, the first one
        ' refreshes; the rest enter within 10 s, return at once and retry with the new token.
        SyncLock Me.SyncObject
            ' 10 sec rule
            If Date.Now < Me.RefreshInvalidTime Then
                Exit Sub
            End If
            Dim cli = Me.InnerGetClient()
            cli.GroupName = "Auth"
            Dim res = cli.RefreshAccessToken()
            Me.SetUserPass(res(0), res(1))
            ' A Normal setting becomes NeedPersist so the new tokens get saved; other states stay
            ' as they are.
            If Me.PersistState = PersistStateType.Normal Then
                Me.PersistState = PersistStateType.NeedPersist
            End If
            Me.RefreshInvalidTime = Date.Now.AddSeconds(10)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Asks the service for the customer endpoints and keeps them in fContentUrl and fMetadataUrl.
    ''' </summary>
    Public Sub RefleshEndPoint()
        ' The endpoint request runs outside the lock. Only the assignment is locked, so both URLs
        ' change together.
        Dim cli = Me.InnerGetClient()
        cli.GroupName = "Auth"
        Dim ep As String() = cli.GetEndPoint()
        SyncLock Me.SyncObject
            Me.fContentUrl = ep(0)
            Me.fMetadataUrl = ep(1)
        End SyncLock
    End Sub

End Class
