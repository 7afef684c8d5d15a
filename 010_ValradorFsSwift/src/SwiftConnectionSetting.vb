' Describes a connection to a Swift-scheme file system and turns it into a configured SwiftFs
' client. TryCreate builds a setting from a matching URI, and InnerGetClient copies the
' large-object, segment, proxy and timeout options onto a new client. DoAuthorization collects
' credentials through a dialog, then fetches a token endpoint at once and caches it in
' pCredentials. RefreshFileApiCredential renews that cached token under SyncObject, and Reset
' clears it.
Imports System.Net
Imports Valrador.Fs.Misc
<Serializable()> _
Public Class SwiftConnectionSetting
    Inherits ConnectionSettingBase
    Public AuthType As AuthType = Valrador.Fs.Swift.AuthType.TempAuth
    Public LargeObjectType As LargeObjectType = Valrador.Fs.Swift.LargeObjectType.SLO
    ''' <summary>
    ''' 100 * 1024 * 1024 = 104,857,600 bytes per segment by default.
    ''' </summary>
    Public SegmentSize As Long = 100 * 1024 * 1024
    Public DeleteSegments As Boolean = True
    Public OverrideSwiftAddress As String = ""
    Public DontRequestGzip As Boolean = False
    Public DontRequestDeflate As Boolean = False
    Public DontRequestBrotli As Boolean = False

    ''' <summary>
    ''' Both timeouts start at 60000 on every new setting, before any saved values are applied.
    ''' </summary>
    Public Sub New()
        ReadWriteTimeout = 60000
        ConnectTimeout = 60000
    End Sub

    Public Shared ReadOnly Property TypeName() As String
        Get
            Return "Swift"
        End Get
    End Property
    ''' <summary>
    ''' Accepts only URIs whose scheme equals SwiftFs.Scheme; on any other scheme c is left
    ''' unassigned and False is returned.
    ''' </summary>
    Public Shared Function TryCreate(ByVal target As System.Uri, ByRef c As ConnectionSettingBase) As Boolean
        If target.Scheme = SwiftFs.Scheme Then
            c = New SwiftConnectionSetting()
            c.TargetUri = target
            Return True
        End If
        Return False
    End Function


    ''' <summary>Get Default (Fallback) favicon.</summary>
    Public Shared Function GetDefaultFavicon() As System.Drawing.Icon
        Return My.Resources.OpenStack
    End Function

    Public Overrides ReadOnly Property SecureType() As SecureType
        Get
            ' Only an https target is reported as Secure; every other scheme reports None.
            If TargetUri.Scheme = Uri.UriSchemeHttps Then
                Return Fs.SecureType.Secure
            Else
                Return Fs.SecureType.None
            End If
        End Get
    End Property

    Public Overrides Function GetBaseClient() As FsBase
        Return InnerGetClient()
    End Function

    ''' <summary>
    ''' Builds a fresh client on each call, so later changes to this setting reach only clients
    ''' created afterwards.
    ''' </summary>
    Friend Function InnerGetClient() As SwiftFs
        Dim kc As New SwiftFs(Me)
        kc.AuthType = AuthType
        kc.LargeObjectType = LargeObjectType
        kc.SegmentSize = SegmentSize
        kc.DeleteSegmentsInSlo = DeleteSegments

        If Proxy = ProxyType.Default Then
            kc.Proxy = System.Net.WebRequest.GetSystemWebProxy()
        ElseIf Proxy = ProxyType.Specify Then
            Dim idx As Integer = ProxyUserName.IndexOf("\")
            Dim cred As ICredentials
            If idx >= 0 Then
                cred = New System.Net.NetworkCredential(ProxyUserName.Substring(idx + 1), ProxyPassword, ProxyUserName.Substring(0, idx))
            Else
                cred = New System.Net.NetworkCredential(ProxyUserName, ProxyPassword)
            End If

            kc.Proxy = New System.Net.WebProxy(ProxyUri, ProxyByPassLocal, ProxyByPassList, cred)
        Else
            ' Any other proxy choice leaves the client with no proxy at all.
            kc.Proxy = Nothing
        End If
        kc.ConnectTimeout = ConnectTimeout
        kc.ReadWriteTimeout = ReadWriteTimeout
        Return kc
    End Function

    Public Overrides Function GetSettingForm() As System.Windows.Forms.Form
        Return New SwiftConnectionSettingForm()
    End Function

    Public Overrides Function DoAuthorization(ByVal mainform As System.Windows.Forms.Form, ByVal target As System.Uri, ByVal PersistSelectable As Boolean) As Boolean
        Using F As New AuthDialog
            F.Target = target.ToString
            F.UserName = UserName
            F.Password = Password
            ' The remember box appears only when persistence can be chosen and saving is allowed;
            ' otherwise it is hidden and forced on, so the credentials are marked NeedPersist.
            If PersistSelectable AndAlso Not DontSave Then
                F.ShowRememberCheckBox = True
                F.Remember = False
            Else
                F.ShowRememberCheckBox = False
                F.Remember = True
            End If
            If F.ShowDialog(mainform) = Windows.Forms.DialogResult.OK Then
                SetUserPass(F.UserName, F.Password)
                If F.Remember Then
                    PersistState = PersistStateType.NeedPersist
                Else
                    PersistState = PersistStateType.Temporary
                End If
                ' Fetches the token right after the dialog, using the "Auth" group, so
                ' pCredentials is ready before the first request.
                Dim client As SwiftFs = InnerGetClient()
                client.GroupName = "Auth"
                pCredentials = client.GetAccessTokenEndpoint()
                Return True
            End If
        End Using
        Return False
    End Function
    ''' <summary>
    ''' Cached token endpoint shared by DoAuthorization, RefreshFileApiCredential and Reset.
    ''' </summary>
    Friend pCredentials As SwiftFs.SwiftTokenEndpoint = Nothing
    Private IsTemporary As Boolean = False
    Private RefreshInvalidTime As DateTime = DateTime.MinValue ' Invalid time
    Public Overrides Sub Reset()
        MyBase.Reset()
        pCredentials = Nothing
        IsTemporary = False
        RefreshInvalidTime = DateTime.MinValue ' Invalid time
    End Sub

    Public Sub RefreshFileApiCredential()
        SyncLock SyncObject
            If Not pCredentials Is Nothing Then
                ' Keeps the token only while more than 10 minutes remain: one expiring in 15
                ' minutes is kept, one expiring in 5 is fetched again.
                If (pCredentials.expires.Subtract(DateTime.Now)).TotalMinutes > 10 Then
                    Return
                End If
            End If
            Dim client As SwiftFs = InnerGetClient()
            client.GroupName = "Auth"
            pCredentials = client.GetAccessTokenEndpoint()
        End SyncLock
    End Sub

End Class
