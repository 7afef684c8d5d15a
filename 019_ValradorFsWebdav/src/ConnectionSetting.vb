Imports System.Net
Imports System.Xml.Serialization
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' WebDAV接続設定。
''' </summary>
<Serializable()> _
Public Class ConnectionSetting
    Inherits ConnectionSettingBase

    ''' <summary>
    ''' Every public field below is copied one to one onto a new WebdavFs by InnerGetClient. The
    ''' three encoding names are the exception: they are turned into Encoding objects there instead.
    ''' </summary>
    Public UsePreAuthentication_Basic As Boolean
    Public UsePreAuthentication_WSSE As Boolean
    Public UseDefaultCredential As Boolean
    ''' <summary>
    ''' A bound of -1 gives a zero-length array. AuthModules reads an empty array as "offer the
    ''' credential to every scheme", so that is the default.
    ''' </summary>
    Private pAuthModules(-1) As String
    ''' <summary>
    ''' Each name is trimmed and passed to Encoding.GetEncoding in InnerGetClient, so an unknown
    ''' name only fails when a client is built, not when the setting is loaded.
    ''' </summary>
    Public URIRequestEncoding As String = "UTF-8"
    Public URIResponseEncoding As String = "UTF-8"
    Public CredentialEncoding As String = "UTF-8"
    Public DontRequestGzip As Boolean
    Public DontRequestDeflate As Boolean
    Public DontRequestBrotli As Boolean
    Public RequestTranslatef As Boolean = True
    Public DontExpect100 As Boolean
    Public SendEmptyPUT As Boolean
    Public DontUpdateProperty As Boolean
    Public UseFullUriInDestinationHeader As Boolean
    Public DontVerifyContentRange As Boolean
    Public RedirectionCollectionOnly As Boolean
    Public RemoveLastSlashOnMKCOL As Boolean
    Public DisableUploadResume As Boolean
    ''' <summary>
    ''' WebdavFs compresses uploads only for "gzip" or "deflate", compared after trimming and
    ''' lower-casing. Any other value, including "None", sends the body unchanged.
    ''' </summary>
    Public UploadCompression As String = "None"
    ''' <summary>
    ''' These flag bits are removed from the TLS versions that WebdavFs allows whenever it creates a
    ''' request. None leaves the protocol setting untouched.
    ''' </summary>
    Public DisableTlsVersions As SslProtocols
    ''' <summary>CurrentUser\My にあるクライアント証明書の拇印</summary>
    Public ClientCertificates As New List(Of String)

    Public Shared ReadOnly Property TypeName() As String
        Get
            Return "WebDAV"
        End Get
    End Property

    ''' <summary>
    ''' Only http and https targets produce a setting. For any other scheme this returns False and
    ''' leaves c as it was.
    ''' </summary>
    Public Shared Function TryCreate(ByVal target As Uri, ByRef c As ConnectionSettingBase) As Boolean
        If target.Scheme <> Uri.UriSchemeHttp AndAlso target.Scheme <> Uri.UriSchemeHttps Then Return False
        c = New ConnectionSetting()
        c.TargetUri = target
        Return True
    End Function

    ''' <summary>空の配列は全ての方式、{"None"}はどの方式も使わない</summary>
    <XmlIgnore()> _
    Public Property AuthModules() As String()
        Get
            Return pAuthModules
        End Get
        Set(ByVal value As String())
            ' Nothing is stored as an empty array, so AuthModules never reads back as Nothing
            ' after a set. Setting Nothing therefore means "all schemes", not "none".
            If value Is Nothing Then value = New String() {}
            pAuthModules = value
        End Set
    End Property

    ''' <summary>
    ''' AuthModules serializes to XML through this comma-joined string. Reading splits on spaces and
    ''' commas and drops empty pieces, so "Basic, Digest" becomes {"Basic","Digest"} and an empty
    ''' element restores the "all schemes" default.
    ''' </summary>
    <XmlElement("AuthModules")> _
    <System.ComponentModel.Browsable(False)> _
    Public Property AuthModules_ForSerialization() As String
        Get
            Return String.Join(",", pAuthModules)
        End Get
        Set(ByVal value As String)
            pAuthModules = value.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
        End Set
    End Property

    Public Overrides ReadOnly Property SecureType() As SecureType
        Get
            ' Decided from the scheme of TargetUri alone. Certificate problems are reported per
            ' request by WebdavFs.LastSecureType instead.
            If Me.TargetUri IsNot Nothing AndAlso Me.TargetUri.Scheme = Uri.UriSchemeHttps Then Return SecureType.Secure
            Return SecureType.None
        End Get
    End Property

    Public Overrides Function GetBaseClient() As FsBase
        Return Me.InnerGetClient()
    End Function

    ''' <summary>
    ''' Builds a new, independent WebdavFs on each call. It copies the flags, resolves the
    ''' encodings, loads the client certificates, picks a proxy and sets the timeouts.
    ''' </summary>
    Public Function InnerGetClient() As WebdavFs
        Dim retval As New WebdavFs(Me)
        retval.UsePreAuthentication_Basic = Me.UsePreAuthentication_Basic
        retval.UsePreAuthentication_WSSE = Me.UsePreAuthentication_WSSE
        retval.UseDefaultCredential = Me.UseDefaultCredential
        retval.AuthModules = Me.AuthModules
        retval.URIRequestEncoding = System.Text.Encoding.GetEncoding(Me.URIRequestEncoding.Trim())
        retval.URIResponseEncoding = System.Text.Encoding.GetEncoding(Me.URIResponseEncoding.Trim())
        retval.CredentialEncoding = System.Text.Encoding.GetEncoding(Me.CredentialEncoding.Trim())
        retval.DontRequestGzip = Me.DontRequestGzip
        retval.DontRequestDeflate = Me.DontRequestDeflate
        retval.RequestTranslatef = Me.RequestTranslatef
        retval.DontExpect100 = Me.DontExpect100
        retval.SendEmptyPUT = Me.SendEmptyPUT
        retval.DontUpdateProperty = Me.DontUpdateProperty
        retval.UseFullUriInDestinationHeader = Me.UseFullUriInDestinationHeader
        retval.DontVerifyContentRange = Me.DontVerifyContentRange
        retval.RedirectionCollectionOnly = Me.RedirectionCollectionOnly
        retval.RemoveLastSlashOnMKCOL = Me.RemoveLastSlashOnMKCOL
        retval.DisableUploadResume = Me.DisableUploadResume
        retval.UploadCompression = Me.UploadCompression
        retval.DisableTlsVersions = Me.DisableTlsVersions

        'クライアント証明書は全部突っ込んでおく。
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        ' The store is opened read-only and closed in the Finally, even if a lookup fails.
        store.Open(OpenFlags.ReadOnly)
        Try
            ' Each stored thumbprint is compared as an exact string with the certificates in
            ' CurrentUser\My. Only the first match is added, and a thumbprint with no match is
            ' skipped without error.
            For i As Integer = 0 To Me.ClientCertificates.Count - 1
                For j As Integer = 0 To store.Certificates.Count - 1
                    If Me.ClientCertificates(i) = store.Certificates(j).Thumbprint Then
                        retval.ClientCertificates.Add(store.Certificates(j))
                        Exit For
                    End If
                Next
            Next
        Finally
            store.Close()
        End Try

        ' Specify builds a WebProxy with its own credential, NoProxy sets Nothing so requests go
        ' direct, and any other choice uses the system default proxy.
        If Proxy = ProxyType.Specify Then
            Dim cred As ICredentials
            Dim index As Integer = Me.ProxyUserName.IndexOf("\")
            If Me.ProxyUseDefaultCredential Then
                cred = CredentialCache.DefaultCredentials
            ElseIf index >= 0 Then
                cred = New NetworkCredential(Me.ProxyUserName.Substring(index + 1), Me.ProxyPassword, Me.ProxyUserName.Substring(0, index))
            Else
                cred = New NetworkCredential(Me.ProxyUserName, Me.ProxyPassword)
            End If
            retval.Proxy = New WebProxy(Me.ProxyUri, Me.ProxyByPassLocal, Me.ProxyByPassList, cred)
        ElseIf Proxy = ProxyType.NoProxy Then
            retval.Proxy = Nothing
        Else
            retval.Proxy = WebRequest.DefaultWebProxy
        End If

        ' Both values are in milliseconds, as HttpWebRequest expects.
        retval.ConnectTimeout = Me.ConnectTimeout
        retval.ReadWriteTimeout = Me.ReadWriteTimeout
        Return retval
    End Function

    Public Overrides Function GetSettingForm() As System.Windows.Forms.Form
        Return New ConnectionSettingForm()
    End Function

    ''' <summary>
    ''' ユーザー名やパスワードをこのオブジェクトに焼き込む。
    ''' </summary>
    Public Overrides Function DoAuthorization(ByVal parentform As System.Windows.Forms.Form, ByVal target As Uri, ByVal PersistSelectable As Boolean) As Boolean
        ' The dialog opens filled with the current name and password. Cancelling returns False and
        ' leaves the stored credentials unchanged.
        Using ad As New AuthDialog()
            ad.Target = target.ToString()
            ad.UserName = Me.UserName
            ad.Password = Me.Password
            'シークレットセッティングならCheckBoxは表示しない。
            ad.ShowRememberCheckBox = PersistSelectable AndAlso Not Me.DontSave
            ' The box starts checked whenever it is shown. When it is hidden, Remember is False,
            ' so the credentials are only kept for this session.
            ad.Remember = ad.ShowRememberCheckBox
            If ad.ShowDialog(parentform) <> System.Windows.Forms.DialogResult.OK Then Return False
            Me.SetUserPass(ad.UserName, ad.Password)
            ' NeedPersist asks for the new credentials to be saved; Temporary keeps them only in
            ' memory.
            If ad.Remember Then Me.PersistState = PersistStateType.NeedPersist Else Me.PersistState = PersistStateType.Temporary
            Return True
        End Using
    End Function

End Class
