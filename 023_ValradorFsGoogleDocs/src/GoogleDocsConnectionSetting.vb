Imports Valrador.Fs

''' <summary>
''' ConnectionSetting of Google Docs: the account's user name and password (ClientLogin).
''' </summary>
<Serializable()> _
Public Class GoogleDocsConnectionSetting
    Inherits ConnectionSettingBase

    ''' <summary>
    ''' Each construction registers the "gdocs" scheme with port 443 through NoHostRootedUriParser.
    ''' </summary>
    Public Sub New()
        NoHostRootedUriParser.Register("gdocs", 443)
    End Sub

    Public Shared ReadOnly Property TypeName As String
        Get
            Return "Google Docs"
        End Get
    End Property

    ''' <summary>
    ''' Uri.Scheme comes back lower-cased, so a "gdocs" scheme written in any case matches. On a
    ''' match, c gets a new setting whose TargetUri is target and True is returned; otherwise c is
    ''' left as passed and False is returned.
    ''' </summary>
    Public Shared Function TryCreate(target As Uri, ByRef c As ConnectionSettingBase) As Boolean
        If target.Scheme = "gdocs" Then
            c = New GoogleDocsConnectionSetting
            c.TargetUri = target
            Return True
        End If
        Return False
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
    ''' Every call builds a new GoogleDocsFs for this setting and copies the proxy choice and both
    ''' timeouts into it.
    ''' </summary>
    Public Function InnerGetClient() As GoogleDocsFs
        Dim ins As New GoogleDocsFs(Me)
        ' Any value other than Default or Specify means no proxy.
        If Me.Proxy = ProxyType.Default Then
            ins.Proxy = System.Net.WebRequest.GetSystemWebProxy
        ElseIf Me.Proxy = ProxyType.Specify Then
            ' A proxy user name containing a backslash is split at the first one into domain and
            ' user: "corp\jo" gives domain "corp" and user "jo". Without a backslash, no domain is
            ' set.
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
        Return New GoogleDocsConnectionSettingForm
    End Function

    ''' <summary>Asks for the user name and password.</summary>
    Public Overrides Function DoAuthorization(mainform As System.Windows.Forms.Form, target As System.Uri, PersistSelectable As Boolean) As Boolean
        Using ad As New AuthDialog
            ad.Target = target.ToString()
            ad.UserName = Me.UserName
            ad.Password = Me.Password
            ' The remember box appears only when the caller allows persisting and DontSave is off,
            ' and it starts checked whenever it appears.
            ad.ShowRememberCheckBox = PersistSelectable AndAlso Not Me.DontSave
            ad.Remember = ad.ShowRememberCheckBox
            If ad.ShowDialog(mainform) = System.Windows.Forms.DialogResult.OK Then
                Me.SetUserPass(ad.UserName, ad.Password)
                ' A checked box marks the credentials NeedPersist and an unchecked one Temporary.
                ' On cancel, user, password and PersistState stay unchanged and False is returned.
                Me.PersistState = If(ad.Remember, PersistStateType.NeedPersist, PersistStateType.Temporary)
                Return True
            End If
        End Using
        Return False
    End Function

End Class
