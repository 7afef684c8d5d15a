' Holds the settings for an SFTP connection and turns them into an SftpFs client: host key,
' algorithm lists, proxy, timeouts and credentials. TryCreate builds a setting from a URI whose
' scheme matches SftpFs. GetBaseClient copies the fields into a new client. DoAuthorization
' prompts for credentials and records whether they should persist. GetExtensionMethod offers a
' Chmod menu item that opens ChmodForm with this setting.
Imports System.Net
Imports System.Windows.Forms

<Serializable()> _
Public Class SftpConnectionSetting
    Inherits ConnectionSettingBase

    ''' <summary>
    ''' InnerGetClient copies this into each new client, and SetHostKey replaces it.
    ''' </summary>
    Public HostKey As String = ""

    ''' <summary>
    ''' InnerGetClient assigns these arrays by reference, so a client and this setting share the
    ''' same array objects.
    ''' </summary>
    Public KexMethods As String() = {"curve25519-sha256", "diffie-hellman-group14-sha256", "diffie-hellman-group14-sha1", "diffie-hellman-group1-sha1"}

    Public HostKeyAlgorithms As String() = {"ssh-ed25519", "rsa-sha2-512", "rsa-sha2-256", "ssh-rsa"}

    Public Ciphers As String() = {"aes256-ctr", "aes256-cbc", "aes192-ctr", "aes192-cbc", "aes128-ctr", "aes128-cbc"}

    Public Macs As String() = {"hmac-sha2-512", "hmac-sha2-256", "hmac-sha1"}

    Public Sub New()
        ' The SFTP URI parser is registered before any TargetUri is assigned, so Uri can handle
        ' the scheme.
        SftpUriParser.Register()
        Me.ReadWriteTimeout = 300000
        Me.ConnectTimeout = 300000
    End Sub

    Shared ReadOnly Property TypeName() As String
        Get
            Return "Sftp"
        End Get
    End Property

    ''' <summary>
    ''' For any other scheme it returns False and leaves c unchanged, so other setting types can try
    ''' the URI.
    ''' </summary>
    Shared Shadows Function TryCreate(ByVal target As Uri, ByRef c As ConnectionSettingBase) As Boolean
        If target.Scheme = SftpFs.Scheme Then
            c = New SftpConnectionSetting
            c.TargetUri = target
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides ReadOnly Property SecureType() As SecureType
        Get
            Return Valrador.Fs.SecureType.Secure
        End Get
    End Property

    Public Overrides Function GetBaseClient() As FsBase
        Return Me.InnerGetClient()
    End Function

    Friend Function InnerGetClient() As SftpFs
        Dim client As New SftpFs(Me)
        client.HostKey = Me.HostKey
        client.KexMethods = Me.KexMethods
        client.HostKeyAlgorithms = Me.HostKeyAlgorithms
        client.Ciphers = Me.Ciphers
        client.Macs = Me.Macs
        'proxy
        If Me.Proxy = ProxyType.Default Then
            client.Proxy = WebRequest.GetSystemWebProxy()
        ElseIf Me.Proxy = ProxyType.Specify Then
            Dim userName As String = Me.ProxyUserName
            Dim domain As String = ""
            Dim d_index As Integer = userName.IndexOf("\")
            If d_index >= 0 Then
                domain = userName.Substring(0, d_index)
                userName = userName.Substring(d_index + 1)
            End If
            Dim c As New System.Net.NetworkCredential(userName, Me.ProxyPassword, domain)

            client.Proxy = New WebProxy(Me.ProxyUri, Me.ProxyByPassLocal, Me.ProxyByPassList, c)
        Else
            ' Any other proxy type makes the client connect without a proxy.
            client.Proxy = Nothing
        End If
        client.ConnectTimeout = Me.ConnectTimeout
        client.ReadWriteTimeout = Me.ReadWriteTimeout
        Return client
    End Function

    Public Overrides Function GetSettingForm() As Form
        Return New SftpConnectionSettingForm
    End Function

    ''' <summary>
    ''' Returns True only when the user accepts the dialog, which opens prefilled with the current
    ''' user name and password.
    ''' </summary>
    Public Overrides Function DoAuthorization(ByVal mainform As Form, ByVal target As Uri, ByVal PersistSelectable As Boolean) As Boolean
        Using c As New AuthDialog()
            c.Target = target.ToString
            c.UserName = Me.UserName
            c.Password = Me.Password
            ' With the checkbox hidden, Remember is preset to True, so accepting the dialog sets
            ' PersistState to NeedPersist.
            If PersistSelectable AndAlso Not Me.DontSave Then
                c.ShowRememberCheckBox = True
                c.Remember = False
            Else
                c.ShowRememberCheckBox = False
                c.Remember = True
            End If
            If c.ShowDialog(mainform) = Windows.Forms.DialogResult.OK Then
                ' The accepted credentials are stored before PersistState is set.
                Me.SetUserPass(c.UserName, c.Password)
                If c.Remember Then
                    Me.PersistState = ConnectionSettingBase.PersistStateType.NeedPersist
                Else
                    Me.PersistState = ConnectionSettingBase.PersistStateType.Temporary
                End If
                Return True
            End If
        End Using
        Return False
    End Function

    Friend Sub SetHostKey(ByVal key As String)
        Me.HostKey = key
    End Sub

    Private Sub Chmod(ByVal sender As Object, ByVal e As ResourceInfoEventArgs)
        Dim inis As ResourceInfo() = e.ResourceInfos
        Dim f As ChmodForm = New ChmodForm
        Dim targets As New List(Of ResourceInfo)
        Dim i As Integer
        ' Starts at index 1, so every resource after the first becomes a target.
        ' GetExtensionMethod offers this item only when there are at least two resources.
        For i = 1 To inis.Length - 1
            targets.Add(inis(i))
        Next
        f.targets = targets.ToArray
        f.setting = Me
        f.Icon = GetDefaultFavicon()
        ' The form is shown modeless, with a reference to this setting.
        f.Show()
    End Sub

    ''' <summary>
    ''' Returns Nothing, not an empty array, when AutoSplit or UseEncryption is set. Otherwise it
    ''' returns the Chmod item for two or more resources, or an empty array for fewer.
    ''' </summary>
    Public Overrides Function GetExtensionMethod(ByVal ris() As ResourceInfo) As FsSpecificContextMenuItem()
        Dim r As New List(Of FsSpecificContextMenuItem)
        If Me.AutoSplit Then
            Return Nothing
        End If
        If Me.UseEncryption Then
            Return Nothing
        End If
        If ris.Length >= 2 Then
            r.Add(New FsSpecificContextMenuItem("Chmod", False, AddressOf Me.Chmod))
        End If
        Return r.ToArray()
    End Function
End Class
