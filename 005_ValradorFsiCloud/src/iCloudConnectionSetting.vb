Imports System.Xml.Serialization

''' <summary>
''' ConnectionSetting of iCloud Drive: Apple ID and password, and the trust token that lets a
''' sign-in skip the second factor.
''' </summary>
<Serializable()>
Public Class iCloudConnectionSetting
    Inherits ConnectionSettingBase
    ''' <summary>
    ''' These are copied onto every client that InnerGetClient builds.
    ''' </summary>
    Public DontRequestGzip As Boolean
    Public DontRequestDeflate As Boolean
    Public DontRequestBrotli As Boolean

    ''' <summary>The running sign-in; Nothing until a sign-in attempt.</summary>
    <XmlIgnore()> Public AppleAuthInfo As iCloudFs.AppleAuthInfo
    ''' <summary>The account and its service addresses; Nothing until signed in.</summary>
    <XmlIgnore()> Public CloudLoginInfo As iCloudFs.CloudLoginInfo

    ''' <summary>
    ''' pTrustToken is the token in use for sign-ins. pPersistTrustToken is the one written to XML.
    ''' The setters turn Nothing into "", so neither holds Nothing.
    ''' </summary>
    Private pTrustToken As String = ""
    Private pPersistTrustToken As String = ""

    Public Sub New()
        MyBase.New()
        ' The icloud scheme is registered on every construction, including XML deserialization,
        ' before any icloud URI is handled.
        NoHostRootedUriParser.Register(iCloudFs.Scheme, 443)
        ' Both are in milliseconds and reach each request's Timeout and ReadWriteTimeout through
        ' InnerGetClient and CreateRequest.
        ReadWriteTimeout = 60000
        ConnectTimeout = 60000
    End Sub

    Public Shared ReadOnly Property TypeName As String
        Get
            Return "iCloud"
        End Get
    End Property

    Public Shared Function TryCreate(target As Uri, ByRef c As ConnectionSettingBase) As Boolean
        ' Only icloud URIs are claimed. For any other scheme, c is left as passed and False lets
        ' another setting type try.
        If target.Scheme = iCloudFs.Scheme Then
            c = New iCloudConnectionSetting
            c.TargetUri = target
            Return True
        End If
        Return False
    End Function

    Public Shared Function GetDefaultFavicon() As Icon
        Return My.Resources.iCloud
    End Function

    Public Overrides ReadOnly Property SecureType As SecureType
        Get
            Return SecureType.Secure
        End Get
    End Property

#Region "TrustToken"
    <XmlIgnore()> Public Property TrustToken As String
        Get
            SyncLock SyncObject
                Return pTrustToken
            End SyncLock
        End Get
        Set(value As String)
            SyncLock SyncObject
                ' Nothing becomes "", so DoAuth's `trust = ""` test sends an empty trustTokens
                ' array.
                pTrustToken = If(value, "")
            End SyncLock
        End Set
    End Property

    <XmlIgnore()> Public ReadOnly Property PersistTrustToken As String
        Get
            SyncLock SyncObject
                Return pPersistTrustToken
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' This is the only form of the token that reaches XML. Loading it sets both the persisted and
    ''' the current token, so a restored setting signs in with the saved token right away.
    ''' </summary>
    <XmlElement("TrustToken")>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public Property TrustToken_ForSerialization As String
        Get
            ' With DontSave, an empty element is written and the token never leaves memory.
            If DontSave Then Return String.Empty
            Return PersistTrustToken
        End Get
        Set(value As String)
            SyncLock SyncObject
                pPersistTrustToken = If(value, "")
                pTrustToken = pPersistTrustToken
            End SyncLock
        End Set
    End Property

    Public Overrides Sub PersistAuthInfo()
        SyncLock SyncObject
            ' The current token is promoted to the persisted one in the same lock as the base
            ' persist, so the two cannot be read half-updated.
            pPersistTrustToken = If(DontSave, "", pTrustToken)
            MyBase.PersistAuthInfo()
        End SyncLock
    End Sub

    ''' <summary>Drops the sign-in; the next call signs in again with the stored token.</summary>
    Public Overrides Sub Reset()
        SyncLock SyncObject
            MyBase.Reset()
            ' Reset falls back to the persisted token. A token obtained in this session but never
            ' persisted is dropped.
            pTrustToken = pPersistTrustToken
            AppleAuthInfo = Nothing
            CloudLoginInfo = Nothing
        End SyncLock
    End Sub
#End Region

    Public Overrides Function GetBaseClient() As FsBase
        Return InnerGetClient()
    End Function

    Public Function InnerGetClient() As iCloudFs
        Dim c As New iCloudFs(Me)
        c.DontRequestGzip = DontRequestGzip
        c.DontRequestDeflate = DontRequestDeflate
        c.DontRequestBrotli = DontRequestBrotli
        If Proxy = ProxyType.Default Then
            c.Proxy = System.Net.WebRequest.GetSystemWebProxy
        ElseIf Proxy = ProxyType.Specify Then
            Dim domindex As Integer = ProxyUserName.IndexOf("\")
            Dim credential As System.Net.NetworkCredential
            If domindex >= 0 Then
                credential = New System.Net.NetworkCredential(ProxyUserName.Substring(domindex + 1), ProxyPassword, ProxyUserName.Substring(0, domindex))
            Else
                credential = New System.Net.NetworkCredential(ProxyUserName, ProxyPassword)
            End If
            c.Proxy = New System.Net.WebProxy(ProxyUri, ProxyByPassLocal, ProxyByPassList, credential)
        Else
            ' Any other ProxyType means a direct connection with no proxy.
            c.Proxy = Nothing
        End If
        c.ConnectTimeout = ConnectTimeout
        c.ReadWriteTimeout = ReadWriteTimeout
        Return c
    End Function

    Public Overrides Function GetSettingForm() As System.Windows.Forms.Form
        Return New iCloudConnectionSettingForm
    End Function

    ''' <summary>
    ''' Asks for the Apple ID and password and signs in; when the account asks for a second
    ''' factor, the code goes through SelectDeviceForm (hsa) or straight to InputSecurityCodeForm
    ''' (hsa2), and the trust token got afterwards is kept so that later sign-ins skip it.
    ''' </summary>
    Public Overrides Function DoAuthorization(mainform As System.Windows.Forms.Form, target As Uri, PersistSelectable As Boolean) As Boolean
        Dim remember As Boolean
        Using f As New AuthDialog
            f.Target = target.ToString
            f.UserName = UserName
            f.Password = Password
            If PersistSelectable AndAlso Not DontSave Then
                f.ShowRememberCheckBox = True
                f.Remember = False
            Else
                f.ShowRememberCheckBox = False
                f.Remember = True
            End If
            If f.ShowDialog(mainform) <> System.Windows.Forms.DialogResult.OK Then Return False
            SetUserPass(f.UserName, f.Password)
            remember = f.Remember
        End Using
        ' The old session is cleared so DoAuth makes a full password sign-in instead of reusing a
        ' verified one.
        AppleAuthInfo = Nothing
        CloudLoginInfo = Nothing
        Dim con As iCloudFs = InnerGetClient()
        ' GroupName goes into each request's ConnectionGroupName in CreateRequest, which keeps the
        ' sign-in traffic in its own connection group.
        con.GroupName = "Auth"
        Try
            con.DoAuth()
        Catch ex As UnauthorizedException When AppleAuthInfo IsNot Nothing AndAlso (AppleAuthInfo.authtype = "hsa" OrElse AppleAuthInfo.authtype = "hsa2")
            Dim deviceid As String = Nothing
            ' With hsa, the user picks a device and the code is sent to it. With hsa2, the flow
            ' goes straight to code entry and deviceid stays Nothing.
            If AppleAuthInfo.authtype = "hsa" Then
                Using selectform As New SelectDeviceForm
                    selectform.Devices = con.ListDeviceHsa1()
                    If selectform.ShowDialog(mainform) <> System.Windows.Forms.DialogResult.OK Then Return False
                    deviceid = selectform.SelectedDevice.id
                End Using
                con.RequestSendCodeHsa1(deviceid)
            End If
            Using inputcode As New InputSecurityCodeForm
                ' A Nothing deviceid means hsa2, which takes 6 digits. Otherwise it is hsa, which
                ' takes 4.
                inputcode.CodeLength = If(deviceid Is Nothing, 6, 4)
                inputcode.ShowTrustCheckBox = False
                inputcode.Trust = False
                ' The dialog repeats until Verify accepts a code or the user cancels. A 400 shows
                ' up here as IncorrectVerificationCodeException, and its message is shown on the
                ' next try.
                Do
                    If inputcode.ShowDialog(mainform) <> System.Windows.Forms.DialogResult.OK Then Return False
                    Try
                        If deviceid Is Nothing Then con.Do2FactorAuth(inputcode.SecurityCode) Else con.Do2StepAuth(deviceid, inputcode.SecurityCode)
                        Exit Do
                    Catch codeex As iCloudFs.IncorrectVerificationCodeException
                        inputcode.Message = codeex.Message
                    End Try
                Loop
            End Using
            ' Verify has set verified to True by now, so the second DoAuth skips signin and only
            ' does accountLogin. The trust token is fetched first so that later sign-ins can skip
            ' the second factor.
            TrustToken = con.Trust()
            con.DoAuth()
        End Try
        ' PersistState only records whether the sign-in should be kept. It does not save anything
        ' itself.
        PersistState = If(remember, PersistStateType.NeedPersist, PersistStateType.Temporary)
        Return True
    End Function

End Class
