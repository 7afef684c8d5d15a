' Holds the connection settings for IMAP or IMAPS targets and builds file-system clients from
' them. TryCreate takes a URI and returns a setting for it when the scheme matches. Each new
' setting starts with both timeouts at 30000, and InnerGetClient copies them onto an ImapFs built
' from this setting. DoAuthorization asks for credentials in a dialog, then sets the persistence
' state from the dialog's remember choice.
Imports Valrador.Fs

<Serializable()> _
Public Class ImapConnectionSetting
    Inherits ConnectionSettingBase
    Public UseFolderDelete As Boolean
    Public Sub New()
        ImapUriParser.Register()
        ' Both defaults can be changed after construction, because InnerGetClient reads them again
        ' for each client it builds.
        Me.ReadWriteTimeout = 30000
        Me.ConnectTimeout = 30000
    End Sub
    Public Shared ReadOnly Property TypeName As String
        Get
            Return "IMAP/IMAPS"
        End Get
    End Property
    Public Shared Function TryCreate(ByVal target As System.Uri, ByRef c As ConnectionSettingBase) As Boolean
        ' A URI accepted here either has the parser's scheme or passes IsImaps; any other URI
        ' returns False and leaves c unchanged.
        If target.Scheme = ImapUriParser.Scheme OrElse ImapUriParser.IsImaps(target) Then
            c = New ImapConnectionSetting
            c.TargetUri = target
            Return True
        Else
            Return False
        End If
    End Function
    Public Shared Function GetDefaultFavicon() As System.Drawing.Icon
        Return My.Resources.IPML
    End Function
    Public Overrides ReadOnly Property SecureType As SecureType
        Get
            ' The secure type is worked out again from TargetUri on every read, so changing the
            ' target also changes it.
            If Imap.ImapUriParser.IsImaps(Me.TargetUri) Then
                Return SecureType.Secure
            End If
            Return SecureType.None
        End Get
    End Property
    Public Overrides Function GetBaseClient() As FsBase
        Return Me.InnerGetClient
    End Function
    Public Function InnerGetClient() As ImapFs
        Dim c As New ImapFs(Me)
        c.ConnectTimeout = Me.ConnectTimeout
        c.ReadWriteTimeout = Me.ReadWriteTimeout
        Return c
    End Function
    Public Overrides Function GetSettingForm() As System.Windows.Forms.Form
        Return New ImapConnectionSettingForm
    End Function
    Public Overrides Function DoAuthorization(ByVal mainform As System.Windows.Forms.Form, ByVal target As System.Uri, PersistSelectable As Boolean) As Boolean
        Using a As AuthDialog = New AuthDialog
            a.Target = target.ToString
            a.UserName = Me.UserName
            a.Password = Me.Password
            ' When the checkbox is hidden, Remember is forced True, so an OK always gives
            ' NeedPersist, even when DontSave is set.
            If PersistSelectable AndAlso (Not Me.DontSave) Then
                a.ShowRememberCheckBox = True
                a.Remember = False
            Else
                a.ShowRememberCheckBox = False
                a.Remember = True
            End If
            If a.ShowDialog(mainform) = Windows.Forms.DialogResult.OK Then
                Me.SetUserPass(a.UserName, a.Password)
                ' An unticked box marks the credentials as not to be saved.
                If a.Remember Then
                    Me.PersistState = Valrador.Fs.ConnectionSettingBase.PersistStateType.NeedPersist
                Else
                    Me.PersistState = Valrador.Fs.ConnectionSettingBase.PersistStateType.Temporary
                End If
                Return True
            End If
        End Using
        ' Cancelling leaves the stored credentials and PersistState unchanged.
        Return False
    End Function
End Class
