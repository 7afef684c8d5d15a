' Holds FTP/FTPS connection options as public serializable fields and turns them into a configured
' FtpFs client. TryCreate accepts ftp and ftps URIs. InnerGetClient resolves the encoding names,
' picks client certificates by thumbprint from the current user's personal store, and builds the
' proxy from the inherited proxy settings. DoAuthorization writes the user name and password into
' this object through AuthDialog and sets PersistState from the Remember choice.
' GetExtensionMethod can offer a Chmod menu item that opens ChmodForm with this setting.
Option Strict On

Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Security
Imports System.ComponentModel
Imports System.Net
Imports System.Text
Imports Valrador.Fs


''' <summary>
''' FTP/FTPS接続設定。
''' </summary>
<Serializable()> _
Public Class FTPConnectionSetting
  Inherits ConnectionSettingBase

  Public ControlConnectionEncoding As String
  Public DataConnectionEncoding As String
  Public CredentialEncoding As String
  Public SendOptsUtf8On As Boolean
  Public DontNegotiateUTF8 As Boolean
  Public ClientCertificates As List(Of String)
  Public UsePassive As Boolean
  Public UseModeZ As Boolean

  Public Sub New()
    ' Runs on every construction, so the ftps scheme parser is registered before TryCreate or a
    ' caller assigns an ftps TargetUri.
    FtpsUriParser.Register()
    ControlConnectionEncoding = "UTF-8"
    DataConnectionEncoding = "UTF-8"
    CredentialEncoding = "UTF-8"
    SendOptsUtf8On = True
    DontNegotiateUTF8 = False
    UsePassive = True
    UseModeZ = True
    ClientCertificates = New List(Of String)()
  End Sub


  Public Shared ReadOnly Property TypeName() As String
    Get
      Return "FTP/FTPS"
    End Get
  End Property

  ''' <summary>
  ''' The scheme is matched by plain string equality. On False, c is left as the caller passed it.
  ''' </summary>
  Public Shared Function TryCreate(ByVal target As Uri, ByRef c As ConnectionSettingBase) As Boolean
    If target.Scheme = Uri.UriSchemeFtp OrElse target.Scheme = FtpsUriParser.Scheme Then
      c = New FTPConnectionSetting()
      c.TargetUri = target
      Return True
    Else
      Return False
    End If
  End Function

  Public Overrides ReadOnly Property SecureType() As Valrador.Fs.SecureType
    Get
      ' Every scheme other than the ftps one, plain ftp included, reports None.
      If Me.TargetUri.Scheme = FtpsUriParser.Scheme Then
        Return SecureType.Secure
      Else
        Return SecureType.None
      End If
    End Get
  End Property


  Public Overrides Function GetBaseClient() As Valrador.Fs.FsBase
    Return Me.InnerGetClient()
  End Function

  Public Function InnerGetClient() As Valrador.Fs.Ftp.FtpFs
    Dim retval As New FtpFs(Me)

    ' Names are trimmed first, so a stored "UTF-8 " still resolves. Encoding.GetEncoding throws
    ' for a name it does not know, and then no client is returned.
    retval.ControlConnectionEncoding = System.Text.Encoding.GetEncoding(Me.ControlConnectionEncoding.Trim())
    retval.DataConnectionEncoding = System.Text.Encoding.GetEncoding(Me.DataConnectionEncoding.Trim())
    retval.CredentialEncoding = System.Text.Encoding.GetEncoding(Me.CredentialEncoding.Trim())
    retval.SendOptUtf8On = Me.SendOptsUtf8On
    retval.DontNegotiateUTF8 = DontNegotiateUTF8
    retval.UseModeZ = Me.UseModeZ
    retval.UsePassive = Me.UsePassive

    'クライアント証明書は全部突っ込んでおく。
    Dim store As New System.Security.Cryptography.X509Certificates.X509Store(System.Security.Cryptography.X509Certificates.StoreName.My, System.Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
    store.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)
    Try
      ' Each stored thumbprint is compared with every certificate in the store. Exit For stops at
      ' the first match, so each thumbprint adds at most one certificate. A thumbprint with no
      ' match in the store is skipped without an error.
      For i As Integer = 0 To Me.ClientCertificates.Count - 1
        For j As Integer = 0 To store.Certificates.Count - 1
          If Me.ClientCertificates(i) = store.Certificates(j).Thumbprint Then
            retval.ClientCertificates.Add(store.Certificates(j))
            Exit For
          End If
        Next
      Next
    Finally
      ' The store is closed even when the lookup throws.
      store.Close()
    End Try

    If Proxy = ProxyType.Default Then
      retval.Proxy = WebRequest.GetSystemWebProxy()
    ElseIf Proxy = ProxyType.Specify Then
      'プロキシ設定の内容を焼き込む。
      Dim cred As System.Net.NetworkCredential
      ' A user name in the form "EXAMPLE\name" is split at the first backslash into domain
      ' "EXAMPLE" and user "name". A name without a backslash becomes a credential with no domain.
      Dim index As Integer = Me.ProxyUserName.IndexOf("\")
      If 0 <= index Then
        cred = New System.Net.NetworkCredential(Me.ProxyUserName.Substring(index + 1), Me.ProxyPassword, Me.ProxyUserName.Substring(0, index))
      Else
        cred = New System.Net.NetworkCredential(Me.ProxyUserName, Me.ProxyPassword)
      End If
      retval.Proxy = New WebProxy(Me.ProxyUri, Me.ProxyByPassLocal, Me.ProxyByPassList, cred)
    Else
      ' Any proxy type other than Default or Specify leaves the client with no proxy.
      retval.Proxy = Nothing
    End If

    retval.ConnectTimeout = Me.ConnectTimeout
    retval.ReadWriteTimeout = Me.ReadWriteTimeout

    Return retval
  End Function

  Public Overrides Function GetSettingForm() As System.Windows.Forms.Form
    Return New FtpConnectionSettingForm()
  End Function

  ''' <summary>
  ''' ユーザー名やパスワードをこのオブジェクトに焼き込む。
  ''' </summary>
  Public Overrides Function DoAuthorization(ByVal mainform As System.Windows.Forms.Form, ByVal target As Uri, ByVal PersistSelectable As Boolean) As Boolean
    Using ad As New AuthDialog()
      ad.Target = target.ToString()
      ad.UserName = Me.UserName
      ad.Password = Me.Password

      'シークレットセッティングならCheckBoxは表示しない。
      If PersistSelectable AndAlso Not Me.DontSave Then
        ad.ShowRememberCheckBox = True
        ad.Remember = True
      Else
        ad.ShowRememberCheckBox = False
        ad.Remember = False
      End If

      ' On cancel, the stored user name, password and PersistState are left unchanged, and the
      ' function returns False.
      If ad.ShowDialog(mainform) = System.Windows.Forms.DialogResult.OK Then
        Me.SetUserPass(ad.UserName, ad.Password)
        ' An unchecked Remember marks the credentials as not to be saved, also after an earlier
        ' dialog asked for them to be saved.
        If ad.Remember Then
          Me.PersistState = Valrador.Fs.ConnectionSettingBase.PersistStateType.NeedPersist
        Else
          Me.PersistState = Valrador.Fs.ConnectionSettingBase.PersistStateType.Temporary
        End If
        Return True
      End If
    End Using

    Return False
  End Function

  Public Overrides Function GetExtensionMethod(ByVal ris() As Valrador.Fs.ResourceInfo) As Valrador.Fs.FsSpecificContextMenuItem()
    ' With AutoSplit or UseEncryption set, no extension menu is offered at all. This returns
    ' Nothing, not an empty array.
    If Me.AutoSplit Then
      Return Nothing
    End If

    If Me.UseEncryption Then
      Return Nothing
    End If

    Dim retval As New List(Of FsSpecificContextMenuItem)()
    ' Chmod is offered only for more than one entry, because Chmod uses only the entries from
    ' index 1 onward.
    If 1 < ris.Length Then
      retval.Add(New FsSpecificContextMenuItem("Chmod", False, AddressOf Chmod))
    End If
    Return retval.ToArray()
  End Function

  Private Sub Chmod(ByVal sender As Object, ByVal e As Valrador.Fs.ResourceInfoEventArgs)
    Dim ris As Valrador.Fs.ResourceInfo() = e.ResourceInfos
    Dim owner As Form = TryCast(sender, Form)
    Dim cf As New ChmodForm()
    Dim l As New List(Of Valrador.Fs.ResourceInfo)
    ' Starts at 1, so ris(0) is never passed to the form.
    For i As Integer = 1 To ris.Length - 1
      l.Add(ris(i))
    Next
    cf.targets = l.ToArray()
    cf.setting = Me

    cf.Icon = ConnectionSettingBase.GetDefaultFavicon()
    ' The form is shown modelessly and has no owner, so this method returns at once and leaves
    ' applying the change to ChmodForm through cf.setting.
    cf.Show()
  End Sub


End Class
