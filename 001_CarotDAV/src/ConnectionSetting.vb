Option Explicit On
Option Strict On

Imports System.Xml.Serialization
Imports System.Net

''' <summary>
''' Holds one WebDAV connection profile and turns it into a configured WebDAVClient in
''' GetWebDAVClient. The profile covers the target, credentials, encodings, request switches, proxy
''' and timeouts. For XML, the Uri, password and array properties are skipped and string twins are
''' written instead: Uris as text, passwords as Base64 of their UTF-16 bytes, lists joined with
''' commas. While DontSave is set, all four credential getters and both Base64 password forms return
''' empty strings, though the private fields keep the values. DeepCopy gives an independent copy,
''' and Equals defers to SettingSupport.IsSameContents.
''' </summary>
<Serializable()> _
Public Class ConnectionSetting
    Private pName As String = String.Empty
    Private pTargetUri As Uri = Nothing
    Private pUserName As String = String.Empty
    Private pPassword As String = String.Empty
    ''' <summary>
    ''' Read only through DontSave; it hides the four credential getters and both Base64 password
    ''' forms without clearing the stored values.
    ''' </summary>
    Private pDontSave As Boolean = False

    Public UsePreAuthentication_Basic As Boolean
    Public UsePreAuthentication_WSSE As Boolean
    Public UseDefaultCredential As Boolean
    ''' <summary>
    ''' Bound -1 makes an empty array, so the serialized form joins to an empty string instead of
    ''' meeting Nothing.
    ''' </summary>
    Private pAuthModules(-1) As String
    ''' <summary>
    ''' Encoding names stay plain strings until GetWebDAVClient passes them to
    ''' Text.Encoding.GetEncoding, so an unknown name is only rejected there, with an exception.
    ''' </summary>
    Public URIRequestEncoding As String = "UTF-8"
    Public URIResponseEncoding As String = "UTF-8"
    Public CredentialEncoding As String = "UTF-8"
    Public DontRequestGzip As Boolean
    Public DontRequestDeflate As Boolean
    Public RequestTranslatef As Boolean = True
    Public DontExpect100 As Boolean
    Public SendEmptyPUT As Boolean
    Public DontUpdateProperty As Boolean
    Public UseFullUriInDestinationHeader As Boolean

    ''' <summary>
    ''' Selects the proxy branch in GetWebDAVClient: Default sets UseProxy to False, Specify builds
    ''' a WebProxy from the fields below, and NoProxy sets UseProxy to True with Proxy left as
    ''' Nothing.
    ''' </summary>
    Public Proxy As ProxyType = ProxyType.Default
    Private pProxyUri As Uri = Nothing
    Private pProxyByPassList(-1) As String
    Public ProxyByPassLocal As Boolean
    Public ProxyUseDefaultCredential As Boolean
    Private pProxyUsername As String = String.Empty
    Private pProxyPassword As String = String.Empty

    Public ReadWriteTimeout As Integer = 10000
    Public ConnectTimeout As Integer = 10000

    Public Enum ProxyType
        [Default]
        Specify
        NoProxy
    End Enum

#Region "Properties"
    Public Property Name() As String
        Get
            Return pName
        End Get
        Set(ByVal value As String)
            pName = value
        End Set
    End Property

    <XmlIgnore()> _
    Public Property TargetUri() As Uri
        Get
            Return pTargetUri
        End Get
        Set(ByVal value As Uri)
            pTargetUri = value
        End Set
    End Property

    <XmlElement("TargetUri")> _
    Public Property TargetUri_ForSerialization() As String
        Get
            ' Nothing is written as an empty string, which the setter turns back into Nothing.
            If pTargetUri Is Nothing Then
                Return String.Empty
            Else
                Return pTargetUri.ToString
            End If
        End Get
        Set(ByVal value As String)
            If value Is Nothing OrElse value.Length = 0 Then
                pTargetUri = Nothing
            Else
                ' Any other text must form an absolute URI, since New Uri throws
                ' UriFormatException otherwise and the XML load fails.
                pTargetUri = New Uri(value)
            End If
        End Set
    End Property

    Public Property UserName() As String
        Get
            ' Empty while DontSave is set even though pUserName still holds the value, which also
            ' keeps the name out of the XML.
            If DontSave Then Return String.Empty
            Return pUserName
        End Get
        Set(ByVal value As String)
            ' Nothing is stored as an empty string so the getter never hands back Nothing.
            If value Is Nothing Then value = String.Empty
            pUserName = value
        End Set
    End Property

    <XmlIgnore()> _
    Public Property Password() As String
        Get
            If DontSave Then Return String.Empty
            Return pPassword
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            pPassword = value
        End Set
    End Property

    <XmlElement("Password")> _
    Public Property Password_ForSerialization() As String
        Get
            If DontSave Then Return String.Empty
            ' Base64 over UTF-16LE bytes: "ab" gives bytes 61 00 62 00 and the text "YQBiAA==".
            Return Convert.ToBase64String(Text.Encoding.Unicode.GetBytes(pPassword))
        End Get
        Set(ByVal value As String)
            ' Text that is not valid Base64, or Nothing, is caught and leaves an empty password
            ' instead of aborting the load.
            Try
                pPassword = Text.Encoding.Unicode.GetString(Convert.FromBase64String(value))
            Catch ex As Exception
                pPassword = String.Empty
            End Try
        End Set
    End Property

    Public Property DontSave() As Boolean
        Get
            Return pDontSave
        End Get
        Set(ByVal value As Boolean)
            pDontSave = value
        End Set
    End Property

    <XmlIgnore()> _
    Public Property AuthModules() As String ()
        Get
            Return pAuthModules
        End Get
        Set(ByVal value As String())
            ' Nothing is replaced by an empty array so String.Join in AuthModules_ForSerialization
            ' has an array to join.
            If value Is Nothing Then value = New String () {}
            pAuthModules = value
        End Set
    End Property

    <XmlElement("AuthModules")> _
    <System.ComponentModel.Browsable(False)> _
    Public Property AuthModules_ForSerialization() As String
        Get
            Return String.Join(",", pAuthModules)
        End Get
        Set(ByVal value As String)
            ' Reading splits on spaces as well as commas and drops empty pieces, so "Basic,
            ' Digest" comes back as {"Basic", "Digest"} and no entry can contain a space.
            pAuthModules = value.Split(New Char () {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
        End Set
    End Property

    <XmlIgnore()> _
    Public Property ProxyUri() As Uri
        Get
            Return pProxyUri
        End Get
        Set(ByVal value As Uri)
            pProxyUri = value
        End Set
    End Property

    <XmlElement("ProxyUri")> _
    <System.ComponentModel.Browsable(False)> _
    Public Property ProxyUri_ForSerialization() As String
        Get
            If pProxyUri Is Nothing Then
                Return String.Empty
            Else
                Return pProxyUri.ToString
            End If
        End Get
        Set(ByVal value As String)
            ' Same text round trip as TargetUri_ForSerialization: empty means Nothing, anything
            ' else must be an absolute URI.
            If value Is Nothing OrElse value.Length = 0 Then
                pProxyUri = Nothing
            Else
                pProxyUri = New Uri(value)
            End If
        End Set
    End Property

    Public Property ProxyUserName() As String
        Get
            If DontSave Then Return String.Empty
            Return pProxyUsername
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            pProxyUsername = value
        End Set
    End Property

    <XmlIgnore()> _
    Public Property ProxyPassword() As String
        Get
            If DontSave Then Return String.Empty
            Return pProxyPassword
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            pProxyPassword = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    <XmlElement("ProxyPassword")> _
    Public Property ProxyPassword_ForSerialization() As String
        Get
            If DontSave Then Return String.Empty
            ' Same Base64-over-UTF-16 form as Password_ForSerialization, also blanked by DontSave.
            Return Convert.ToBase64String(Text.Encoding.Unicode.GetBytes(pProxyPassword))
        End Get
        Set(ByVal value As String)
            Try
                pProxyPassword = Text.Encoding.Unicode.GetString(Convert.FromBase64String(value))
            Catch ex As Exception
                pProxyPassword = String.Empty
            End Try
        End Set
    End Property

    <XmlIgnore()> _
    Public Property ProxyByPassList() As String()
        Get
            Return pProxyByPassList
        End Get
        Set(ByVal value As String())
            If value Is Nothing Then value = New String () {}
            pProxyByPassList = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    <XmlElement("ProxyByPassList")> _
    Public Property ProxyByPassList_ForSerialization() As String
        Get
            Return String.Join(",", pProxyByPassList)
        End Get
        Set(ByVal value As String)
            ' Parsed like AuthModules: spaces and commas both separate entries and empty entries
            ' are dropped.
            pProxyByPassList = value.Split(New Char () {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Creates a new client on each call and copies every option onto it; credentials come through
    ''' the DontSave-aware getters, so a profile with DontSave set yields an empty user name and
    ''' password.
    ''' </summary>
    Public Function GetWebDAVClient() As Valrador.Net.WebDAVClient
        Dim client As New Valrador.Net.WebDAVClient
        client.UsePreAuthentication_Basic = UsePreAuthentication_Basic
        client.UsePreAuthentication_WSSE = UsePreAuthentication_WSSE
        client.UseDefaultCredential = UseDefaultCredential
        client.AuthModules = AuthModules
        client.UserName = UserName
        client.Password = Password
        client.URIRequestEncoding = Text.Encoding.GetEncoding(URIRequestEncoding)
        client.URIResponseEncoding = Text.Encoding.GetEncoding(URIResponseEncoding)
        client.CredentialEncoding = Text.Encoding.GetEncoding(CredentialEncoding)
        client.DontRequestGzip = DontRequestGzip
        client.DontRequestDeflate = DontRequestDeflate
        client.RequestTranslatef = RequestTranslatef
        client.DontExpect100 = DontExpect100
        client.SendEmptyPUT = SendEmptyPUT
        client.DontUpdateProperty = DontUpdateProperty
        client.UseFullUriInDestinationHeader = UseFullUriInDestinationHeader

        If Proxy = ProxyType.Default Then
            client.UseProxy = False
        ElseIf Proxy = ProxyType.Specify Then
            client.UseProxy = True
            Dim i As Integer = ProxyUserName.IndexOf("\")
            Dim nc As NetworkCredential
            If i >= 0 Then
                nc = New NetworkCredential(ProxyUserName.Substring(i + 1), ProxyPassword, ProxyUserName.Substring(0, i))
            Else
                nc = New NetworkCredential(ProxyUserName, ProxyPassword)
            End If
            ' WebProxy takes the proxy address, whether local addresses bypass it, the bypass list
            ' (entries are regular expressions) and the credential built above; ProxyUri is not
            ' checked and may be Nothing here.
            client.Proxy = New Net.WebProxy(ProxyUri, Me.ProxyByPassLocal, ProxyByPassList, nc)
        Else
            client.UseProxy = True
            client.Proxy = Nothing
        End If

        client.ConnectTimeout = ConnectTimeout
        client.ReadWriteTimeout = ReadWriteTimeout

        Return client
    End Function

    ''' <summary>
    ''' MemberwiseClone copies every field shallowly; strings and Booleans need no more, but the
    ''' Uris are rebuilt from OriginalString and both arrays cloned, so changing a list element in
    ''' the copy leaves the original unchanged.
    ''' </summary>
    Public Function DeepCopy() As ConnectionSetting
        Dim c As ConnectionSetting = CType(Me.MemberwiseClone, ConnectionSetting)
        If Me.TargetUri IsNot Nothing Then
            c.TargetUri = New Uri(Me.TargetUri.OriginalString)
        End If
        If Me.ProxyUri IsNot Nothing Then
            c.ProxyUri = New Uri(Me.ProxyUri.OriginalString)
        End If
        If Me.pAuthModules IsNot Nothing Then
            c.pAuthModules = CType(Me.pAuthModules.Clone, String())
        End If
        If Me.pProxyByPassList IsNot Nothing Then
            c.pProxyByPassList = CType(Me.pProxyByPassList.Clone, String())
        End If
        Return c
    End Function

    ''' <summary>
    ''' Compares through SettingSupport.IsSameContents with its third argument True, replacing
    ''' reference equality.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return SettingSupport.IsSameContents(Me, obj, True)
    End Function
End Class
