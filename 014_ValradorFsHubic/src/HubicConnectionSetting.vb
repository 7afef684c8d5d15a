' Holds the settings for one Hubic connection and turns them into configured HubicFs clients.
' TryCreate claims only URIs whose scheme equals HubicFs.Scheme. InnerGetClient copies these
' settings into a new client, and authorization and both refresh paths build their clients through
' it. DoAuthorization runs an OAuth2 dialog and stores the returned token pair with SetUserPass.
' The two refresh methods renew tokens under SyncObject, so concurrent callers run one refresh at
' a time.
Imports Valrador.Fs

<System.Serializable()> Public Class HubicConnectionSetting
    Inherits ConnectionSettingBase

    Public Sub New()
        ' Registers the scheme with port 443 on every construction, before TryCreate assigns a
        ' target URI of that scheme.
        NoHostRootedUriParser.Register(HubicFs.Scheme, 443)
        ' These defaults are copied into each client at the end of InnerGetClient.
        Me.ReadWriteTimeout = 60000
        Me.ConnectTimeout = 60000
    End Sub

    Public Shared ReadOnly Property TypeName() As String
        Get
            Return "Hubic"
        End Get
    End Property
    Public Shared Function TryCreate(ByVal target As System.Uri, ByRef c As ConnectionSettingBase) As Boolean
        If target.Scheme = HubicFs.Scheme Then
            c = New HubicConnectionSetting()
            c.TargetUri = target
            Return True
        End If
        Return False
    End Function
    Public Shared Function GetDefaultFavicon() As System.Drawing.Icon
        Return My.Resources.Resources.Hubic
    End Function
    Overrides ReadOnly Property SecureType() As SecureType
        Get
            Return SecureType.Secure
        End Get
    End Property
    Overrides Function GetBaseClient() As FsBase
        Return Me.InnerGetClient()
    End Function
    Friend Function InnerGetClient() As HubicFs
        Dim c As New HubicFs(Me)
        ' The stored string must be a member name of LargeObjectType, or Enum.Parse throws; the
        ' default is "SLO".
        c.LargeObjectType = DirectCast([Enum].Parse(GetType(LargeObjectType), LargeObjectType), LargeObjectType)
        c.SegmentSize = SegmentSize
        c.DeleteSegmentsInSlo = DeleteSegments
        c.DontRequestGzip = DontRequestGzip
        c.DontRequestDeflate = DontRequestDeflate
        c.DontRequestBrotli = DontRequestBrotli
        If Proxy = ProxyType.Default Then
            c.Proxy = System.Net.WebRequest.GetSystemWebProxy
        ElseIf Proxy = ProxyType.Specify Then
            Dim slashpos = ProxyUserName.IndexOf("\")
            Dim pcred As System.Net.NetworkCredential
            If slashpos >= 0 Then
                pcred = New System.Net.NetworkCredential(ProxyUserName.Substring(slashpos + 1), ProxyPassword, ProxyUserName.Substring(0, slashpos))
            Else
                pcred = New System.Net.NetworkCredential(ProxyUserName, ProxyPassword)
            End If

            c.Proxy = New System.Net.WebProxy(ProxyUri, ProxyByPassLocal, ProxyByPassList, pcred)
        Else
            ' Any other proxy setting leaves the client with no proxy.
            c.Proxy = Nothing
        End If
        c.ConnectTimeout = ConnectTimeout
        c.ReadWriteTimeout = ReadWriteTimeout
        Return c
    End Function
    Overrides Function GetSettingForm() As System.Windows.Forms.Form
        Return New HubicConnectionSettingForm
    End Function
    Overrides Function DoAuthorization(ByVal mainform As System.Windows.Forms.Form, ByVal target As System.Uri, ByVal PersistSelectable As Boolean) As Boolean
        Using dlg = New OAuth2Dialog
            dlg.Target = target.ToString()
            dlg.AuthorizationEndpoint = HubicFs.CreateAuthUri()
            ' The checkbox is offered, unchecked, only when persistence can be chosen and saving
            ' isn't suppressed; otherwise it is hidden and the token counts as remembered.
            If PersistSelectable AndAlso Not Me.DontSave Then
                dlg.ShowRememberCheckBox = True
                dlg.Remember = False
            Else
                dlg.ShowRememberCheckBox = False
                dlg.Remember = True
            End If
            If dlg.ShowDialog(mainform) = Windows.Forms.DialogResult.OK Then

                Dim c = InnerGetClient()
                c.GroupName = "Auth"
                Dim res = c.GetAccessToken(dlg.Code)
                ' The two returned values are stored as the user and password pair.
                SetUserPass(res(0), res(1))
                If dlg.Remember Then
                    PersistState = PersistStateType.NeedPersist
                Else
                    PersistState = PersistStateType.Temporary
                End If
                ' RefreshAccessToken reads this to decide whether a renewed token needs
                ' persisting.
                IsTemporary = Not dlg.Remember
                Return True
            End If
        End Using
        Return False
    End Function
    Public LargeObjectType As String = "SLO"
    ''' <summary>
    ''' 104857600 bytes is 100 × 1024 × 1024, so segments default to 100 MiB.
    ''' </summary>
    Public SegmentSize As Long = 104857600
    Public DeleteSegments As Boolean = True
    Public DontRequestGzip As Boolean = False
    Public DontRequestDeflate As Boolean = False
    Public DontRequestBrotli As Boolean = False

    ''' <summary>
    ''' Also clears the cached file API credential and the refresh cutoff, so the next refresh calls
    ''' fetch anew.
    ''' </summary>
    Overrides Sub Reset()
        MyBase.Reset()
        pCredentials = Nothing
        IsTemporary = False
        RefreshInvalidTime = Date.MinValue
    End Sub

    Private IsTemporary As Boolean = False
    Private RefreshInvalidTime As Date = Date.MinValue
    Friend pCredentials As HubicFs.SwiftTokenEndpoint = Nothing

    Public Sub RefreshAccessToken()
        SyncLock SyncObject
            ' Throttles refreshes: after one succeeds at time t, calls before t plus 10 seconds
            ' return without contacting the server.
            If Date.Now < RefreshInvalidTime Then Return

            Dim c = InnerGetClient()
            c.GroupName = "Auth"
            Dim newinfo = c.RefreshAccessToken()
            SetUserPass(newinfo(0), newinfo(1))
            If Not IsTemporary Then
                PersistState = PersistStateType.NeedPersist
            End If
            RefreshInvalidTime = Date.Now.AddSeconds(10)
        End SyncLock
    End Sub

    Public Sub RefreshFileApiCredential()
        SyncLock SyncObject
            If pCredentials IsNot Nothing Then
                ' A cached credential with 11 minutes left is reused; with 9 minutes left a new
                ' one is fetched.
                If pCredentials.expires.Subtract(Date.Now).TotalMinutes > 10 Then Return
            End If
            Dim c = InnerGetClient()
            c.GroupName = "Auth"
            pCredentials = c.GetFileApiCredentials()
        End SyncLock
    End Sub
End Class
