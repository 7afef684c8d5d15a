''' <summary>
''' Holds connection settings for local file-system targets that use the file URI scheme. TryCreate
''' builds an instance only for such URIs, while the parameterless constructor starts from a default
''' local drive root. Clients come from InnerGetClient, which passes this setting to a new FileFs
''' and assigns it the connect and read/write timeouts.
''' </summary>
<Serializable()> _
Public Class FileConnectionSetting
    Inherits ConnectionSettingBase

    Public Shared ReadOnly Property TypeName() As String
        Get
            Return "File"
        End Get
    End Property

    Public Shared Function TryCreate(ByVal target As Uri, ByRef c As ConnectionSettingBase) As Boolean
        If target.Scheme = Uri.UriSchemeFile Then
            c = New FileConnectionSetting()
            c.TargetUri = target
            Return True
        End If
        Return False
    End Function

    Public Shared Function GetDefaultFavicon() As Icon
        Return My.Resources.File
    End Function

    Public Overrides ReadOnly Property SecureType() As SecureType
        Get
            Return SecureType.None
        End Get
    End Property

    Public Sub New()
        TargetUri = New Uri("file://localhost/c:/")
    End Sub

    ''' <summary>
    ''' Base-class callers receive the same FileFs as InnerGetClient, typed as FsBase.
    ''' </summary>
    Public Overrides Function GetBaseClient() As FsBase
        Return InnerGetClient()
    End Function

    Public Function InnerGetClient() As FileFs
        Dim client As New FileFs(Me)
        client.ConnectTimeout = ConnectTimeout
        client.ReadWriteTimeout = ReadWriteTimeout
        Return client
    End Function

    Public Overrides Function GetSettingForm() As System.Windows.Forms.Form
        Return New FileConnectionSettingForm()
    End Function

    Public Overrides Function DoAuthorization(mainform As System.Windows.Forms.Form, target As Uri, PersistSelectable As Boolean) As Boolean
        ' File targets are never authorized here; every call returns False.
        Return False
    End Function

    Public ControlConnectionEncoding As String = "UTF-8"
    Public DataConnectionEncoding As String = "UTF-8"
    Public CredentialEncoding As String = "UTF-8"
    Public SendOptsUtf8On As Boolean = True
    Public DontNegotiateUTF8 As Boolean = False
    Public UsePassive As Boolean = True
    Public UseModeZ As Boolean = True
    Public SendClientCertificate As Boolean = False
End Class
