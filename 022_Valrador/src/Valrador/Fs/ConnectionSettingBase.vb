Imports System.Net
Imports System.Xml.Serialization
Imports System.Drawing
Imports System.Windows.Forms

Namespace Valrador.Fs

    ''' <summary>
    ''' すべての接続設定の基本となるオブジェクト
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class ConnectionSettingBase

#Region "Private Members"

        ''' <summary>
        ''' Holds the profile name; it is serialized through the public Name property, which stores
        ''' and returns the value as given.
        ''' </summary>
        Private pName As String = String.Empty
        ''' <summary>
        ''' Kept as a Uri in memory but written to XML only as text through
        ''' TargetUri_ForSerialization, because TargetUri itself is marked XmlIgnore.
        ''' </summary>
        Private pTargetUri As Uri = Nothing
        Private pPersistUserName As String = String.Empty
        ''' <summary>
        ''' The persisted user name and password are the values that get saved; the working copies
        ''' pUserName and pPassword start from them and can diverge through SetUserPass until
        ''' PersistAuthInfo copies them back.
        ''' </summary>
        Private pPersistPassword As String = String.Empty
        ''' <summary>
        ''' When true, the serialization getters for user name, password, proxy user name and proxy
        ''' password return empty strings, and PersistAuthInfo clears the persisted credential pair.
        ''' </summary>
        Private pDontSave As Boolean = False

#End Region

#Region "Public Members"

#Region "Favicon"

        ''' <summary>
        ''' Formにつけるアイコンの名前
        ''' 通常、ファイル名そのものでもいいが、同期フォームなどにつけるFaviconのファイル名はここに書く
        ''' </summary>
        Public FaviconName As String

        ''' <summary>
        ''' デフォルトのファビコンを取得します
        ''' </summary>
        ''' <returns>Favicon</returns>
        Public Shared Function GetDefaultFavicon() As Icon
            ' Returns the NetFolder icon from the project resources; it is Shared, so it can be
            ' called before any setting instance exists.
            Return My.Resources.NetFolder
        End Function

#End Region

        ''' <summary>プロファイル名</summary>
        Public Property Name() As String
            Get
                Return pName
            End Get
            Set(ByVal value As String)
                pName = value
            End Set
        End Property

        ''' <summary>目的のURI</summary>
        <XmlIgnore()> _
        Public Property TargetUri() As Uri
            Get
                Return pTargetUri
            End Get
            Set(ByVal value As Uri)
                pTargetUri = value
            End Set
        End Property

        ''' <summary>目的のURI シリアル化用</summary>
        <XmlElement("TargetUri")> _
        Public Property TargetUri_ForSerialization() As String
            Get
                ' An absent URI is written as an empty string, which the setter below turns back
                ' into Nothing, so absence survives a save and load round trip.
                If pTargetUri Is Nothing Then Return String.Empty
                Return pTargetUri.ToString()
            End Get
            Set(ByVal value As String)
                ' Null or empty text means no target; any other text goes to the Uri constructor,
                ' which throws UriFormatException when the text is not a valid absolute URI.
                If value Is Nothing OrElse value.Length = 0 Then
                    pTargetUri = Nothing
                    Return
                End If
                pTargetUri = New Uri(value)
            End Set
        End Property

#Region "UserPass"

        ''' <summary>ユーザー名</summary>
        <XmlIgnore()> _
        Public ReadOnly Property UserName() As String
            Get
                ' Returns the working user name, which may differ from PersistUserName after
                ' SetUserPass and before PersistAuthInfo.
                SyncLock Me.SyncObject
                    Return pUserName
                End SyncLock
            End Get
        End Property
        ''' <summary>
        ''' Exposes the value that would be saved, as opposed to the working value used for the
        ''' current session.
        ''' </summary>
        <XmlIgnore()> _
        Public ReadOnly Property PersistUserName() As String
            Get
                SyncLock Me.SyncObject
                    Return pPersistUserName
                End SyncLock
            End Get
        End Property
        ''' <summary>ユーザー名 シリアル化用</summary>
        <XmlElement("UserName")> _
        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
        Public Property UserName_ForSerialization() As String
            Get
                ' With DontSave on, an empty string is written no matter what is stored, so the
                ' saved file carries no user name.
                If DontSave Then Return String.Empty
                SyncLock Me.SyncObject
                    Return pPersistUserName
                End SyncLock
            End Get
            Set(ByVal value As String)
                ' Loading sets both the persisted and the working copy, so a freshly deserialized
                ' profile starts with the saved user name ready for use.
                SyncLock Me.SyncObject
                    Me.pPersistUserName = value
                    Me.pUserName = Me.pPersistUserName
                End SyncLock
            End Set
        End Property

        ''' <summary>パスワード</summary>
        <XmlIgnore()> _
        Public ReadOnly Property Password() As String
            Get
                SyncLock Me.SyncObject
                    Return pPassword
                End SyncLock
            End Get
        End Property
        <XmlIgnore()> _
        Public ReadOnly Property PersistPassword() As String
            Get
                SyncLock Me.SyncObject
                    Return pPersistPassword
                End SyncLock
            End Get
        End Property
        ''' <summary>パスワード シリアル化用</summary>
        <XmlElement("Password")> _
        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
        Public Property Password_ForSerialization() As String
            Get
                ' With DontSave on, an empty string is written no matter what is stored.
                If DontSave Then Return String.Empty
                SyncLock Me.SyncObject
                    ' The password is written as Base64 of its UTF-16 little-endian bytes; for
                    ' example "ab" becomes bytes 61 00 62 00, which gives "YQBiAA==".
                    Return Convert.ToBase64String(System.Text.Encoding.Unicode.GetBytes(pPersistPassword))
                End SyncLock
            End Get
            Set(ByVal value As String)
                SyncLock Me.SyncObject
                    Try
                        ' Text that is not valid Base64, or a null value, raises an exception
                        ' here; the catch turns it into an empty password so that loading the
                        ' profile does not fail.
                        Me.pPersistPassword = System.Text.Encoding.Unicode.GetString(Convert.FromBase64String(value))
                    Catch ex As Exception
                        Me.pPersistPassword = String.Empty
                    End Try
                    ' As with the user name, the working password is reset to the loaded value.
                    Me.pPassword = Me.pPersistPassword
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' DontSave has no XmlIgnore, so the flag itself is saved with the profile and still
        ''' applies after reloading.
        ''' </summary>
        Public Property DontSave() As Boolean
            Get
                Return pDontSave
            End Get
            Set(ByVal value As Boolean)
                pDontSave = value
            End Set
        End Property

#End Region

#Region "Proxy"

        ''' <summary>
        ''' A public field of type ProxyType that defaults to Default; it is serialized directly.
        ''' </summary>
        Public Proxy As ProxyType = ProxyType.Default

        Private pProxyUri As Uri = Nothing
        <XmlIgnore()> _
        Public Property ProxyUri() As Uri
            Get
                Return pProxyUri
            End Get
            Set(ByVal value As Uri)
                Me.pProxyUri = value
            End Set
        End Property
        ''' <summary>
        ''' Uses the same empty-string-for-Nothing round trip as TargetUri; Browsable(False) hides
        ''' it from property grids.
        ''' </summary>
        <XmlElement("ProxyUri")> _
        <System.ComponentModel.Browsable(False)> _
        Public Property ProxyUri_ForSerialization() As String
            Get
                If pProxyUri Is Nothing Then Return String.Empty
                Return pProxyUri.ToString()
            End Get
            Set(ByVal value As String)
                If value Is Nothing OrElse value.Length = 0 Then
                    Me.pProxyUri = Nothing
                Else
                    Me.pProxyUri = New Uri(value)
                End If
            End Set
        End Property

        Private pProxyByPassList As String() = New String() {}
        <XmlIgnore()> _
        Public Property ProxyByPassList() As String()
            Get
                Return pProxyByPassList
            End Get
            Set(ByVal value As String())
                ' A null assignment is stored as an empty array, so String.Join in the
                ' serialization getter always receives an array.
                If value Is Nothing Then value = New String() {}
                Me.pProxyByPassList = value
            End Set
        End Property
        <XmlElement("ProxyByPassList")> _
        <System.ComponentModel.Browsable(False)> _
        Public Property ProxyByPassList_ForSerialization() As String
            Get
                ' For example, {"localhost", "10.*"} is written as "localhost,10.*".
                Return String.Join(",", pProxyByPassList)
            End Get
            Set(ByVal value As String)
                ' The text is split on both spaces and commas, and empty pieces are dropped, so
                ' "a, b,,c" loads as {"a", "b", "c"}; the getter writes only commas between
                ' entries.
                Me.pProxyByPassList = value.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
            End Set
        End Property

        Public ProxyByPassLocal As Boolean = False

        Public ProxyUseDefaultCredential As Boolean = False

        Private pProxyUsername As String = String.Empty
        <XmlIgnore()> _
        Public Property ProxyUserName() As String
            Get
                Return pProxyUsername
            End Get
            Set(ByVal value As String)
                ' A null value is normalized to an empty string, so the getter never returns
                ' Nothing.
                If value Is Nothing Then
                    value = String.Empty
                End If
                pProxyUsername = value
            End Set
        End Property
        <XmlElement("ProxyUserName")> _
        <System.ComponentModel.Browsable(False)> _
        Public Property ProxyUserName_ForSerialization() As String
            Get
                If DontSave Then Return String.Empty
                Return pProxyUsername
            End Get
            Set(ByVal value As String)
                ' The value goes through ProxyUserName, so a null value read from XML is also
                ' stored as an empty string.
                ProxyUserName = value
            End Set
        End Property

        Private pProxyPassword As String = String.Empty
        <XmlIgnore()> _
        Public Property ProxyPassword() As String
            Get
                Return pProxyPassword
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then
                    value = String.Empty
                End If
                pProxyPassword = value
            End Set
        End Property
        <XmlElement("ProxyPassword")> _
        <System.ComponentModel.Browsable(False)> _
        Public Property ProxyPassword_ForSerialization() As String
            Get
                If DontSave Then Return String.Empty
                ' Uses the same Base64 of UTF-16 encoding as Password_ForSerialization, and is
                ' likewise empty when DontSave is on.
                Return Convert.ToBase64String(System.Text.Encoding.Unicode.GetBytes(pProxyPassword))
            End Get
            Set(ByVal value As String)
                Try
                    ' Invalid or missing Base64 text leaves an empty proxy password instead of an
                    ' exception.
                    pProxyPassword = System.Text.Encoding.Unicode.GetString(Convert.FromBase64String(value))
                Catch ex As Exception
                    pProxyPassword = String.Empty
                End Try
            End Set
        End Property

#End Region

#Region "Settings"

        Public ReadWriteTimeout As Integer = 10000
        Public ConnectTimeout As Integer = 10000

        ''' <summary>
        ''' When true, GetClient wraps the base client in EncryptFs, passing EncryptionKey,
        ''' EscapeString and the two Hide flags.
        ''' </summary>
        Public UseEncryption As Boolean = False

        Private pEncryptionKey As String = ""
        <XmlIgnore()> _
        Public Property EncryptionKey() As String
            Get
                Return pEncryptionKey
            End Get
            Set(ByVal value As String)
                ' A null key is stored as an empty string.
                If value Is Nothing Then
                    value = String.Empty
                End If
                pEncryptionKey = value
            End Set
        End Property
        ''' <summary>
        ''' Unlike the credentials, the key is written even when DontSave is on; it uses the same
        ''' Base64 of UTF-16 encoding.
        ''' </summary>
        <XmlElement("EncryptionKey")> _
        Public Property EncryptionKey_ForSerialization() As String
            Get
                Return Convert.ToBase64String(System.Text.Encoding.Unicode.GetBytes(pEncryptionKey))
            End Get
            Set(ByVal value As String)
                Try
                    ' Invalid Base64 text yields an empty key.
                    pEncryptionKey = System.Text.Encoding.Unicode.GetString(Convert.FromBase64String(value))
                Catch ex As Exception
                    pEncryptionKey = String.Empty
                End Try
            End Set
        End Property

#End Region

#Region "Split Option"

        ''' <summary>
        ''' When true, GetClient wraps the client in AutoSplitFs, and SplitSizeMB is converted to
        ''' bytes for it.
        ''' </summary>
        Public AutoSplit As Boolean = False

        Public SplitSizeMB As Integer = 50

#End Region

        ''' <summary>
        ''' The same escape string is passed to both EncryptFs and AutoSplitFs.
        ''' </summary>
        Public EscapeString As String = "^_"

        ''' <summary>
        ''' These two flags reach only EncryptFs, so they matter only when UseEncryption is on.
        ''' </summary>
        Public HideUnencryptedFile As Boolean = False
        Public HideUnencryptedDirectory As Boolean = False

#End Region

#Region "Private Properties"

        ''' <summary>
        ''' A single lock guards the working and persisted credentials, the persist state and the
        ''' cookie container; SyncObject exposes it so subclasses can lock on the same object.
        ''' </summary>
        Private ReadOnly pSyncObject As New Object
        ''' <summary>操作オブジェクト</summary>
        Protected ReadOnly Property SyncObject() As Object
            Get
                Return pSyncObject
            End Get
        End Property

        ''' <summary>
        ''' Set to Normal by the constructor, Reset and PersistAuthInfo; beyond these, only
        ''' subclasses can change it, through the protected PersistState setter.
        ''' </summary>
        Private pPersistState As PersistStateType

        ''' <summary>ユーザー名</summary>
        Private pUserName As String = pPersistUserName

        ''' <summary>パスワード</summary>
        Private pPassword As String = pPersistPassword

        ''' <summary>クッキーコンテナ</summary>
        Private pCookieContainer As New System.Net.CookieContainer()

#End Region

#Region "Public Properties"

        '''<summary>
        '''認証属性
        '''</summary>
        Public MustOverride ReadOnly Property SecureType() As SecureType

        '''<summary>
        '''この部分の設定を行うダイアログを返します
        '''</summary>
        '''<remarks>内部で設定メンバの共有を行わなければなりません。</remarks>
        Public MustOverride Function GetSettingForm() As Form

        '''<summary>
        '''再認証を行う必要がある場合には再認証を行います。
        '''</summary>
        '''<returns>成功した場合にはTrueを返します。失敗した場合にはFalseを返し、実質的な操作スレッドは即座に中止されます。</returns>
        '''<remarks>スレッドを中止する場合にはUserCancel例外を発生させてください</remarks>
        Public MustOverride Function DoAuthorization(ByVal parentform As Form, ByVal target As Uri, ByVal PersistSelectable As Boolean) As Boolean

#End Region

        ''' <summary>
        ''' コンストラクタ
        ''' </summary>
        Protected Sub New()
            ' By the time this runs, the field initializers have already copied the persisted user
            ' name and password into the working fields; those are still String.Empty because they
            ' are declared and initialized earlier in the class.
            pPersistState = PersistStateType.Normal
        End Sub

#Region "Temporary用"

#Region "摘出関数"

        '''<summary>
        '''実際の接続を扱うクラスを返します
        '''</summary>
        ''' <returns>オリジナルのクライアント</returns>
        Public Function GetClient() As FsBase
            ' The subclass supplies the raw client, and the optional wrappers are layered over it:
            ' encryption first and splitting outermost. With both options on, calls on the
            ' returned object reach AutoSplitFs, then EncryptFs, then the base client.
            Dim t As FsBase = Me.GetBaseClient()

            If UseEncryption Then
                t = New EncryptFs( _
                    t, _
                    EncryptionKey, _
                    Me.EscapeString, _
                    Me.HideUnencryptedFile, _
                    Me.HideUnencryptedDirectory)
            End If

            If Me.AutoSplit Then
                ' The Long literals force 64-bit arithmetic; for example 50 gives 52,428,800
                ' bytes, and 2048 gives 2,147,483,648, which would overflow Integer.
                t = New AutoSplitFs(t, SplitSizeMB * 1024L * 1024L, EscapeString)
            End If

            Return t
        End Function

#End Region

        ''' <summary>
        ''' 再認証を促します
        ''' </summary>
        Public Overridable Sub Reset()
            ' Throws away the working credentials in favor of the persisted ones, starts a fresh
            ' empty cookie container and clears any pending persist request, so the next
            ' connection must authenticate again.
            SyncLock Me.pSyncObject
                pUserName = pPersistUserName
                pPassword = pPersistPassword
                pCookieContainer = New System.Net.CookieContainer()
                pPersistState = PersistStateType.Normal
            End SyncLock
        End Sub

        ''' <summary>
        ''' 永続化が必要であることを返します
        ''' </summary>
        ''' <remarks>設定の作成・再認証を行った場合にTrueとなります</remarks>
        <XmlIgnore()> _
        Public Property PersistState() As PersistStateType
            Get
                SyncLock Me.SyncObject
                    Return pPersistState
                End SyncLock
            End Get
            Protected Set(ByVal value As PersistStateType)
                ' Only subclasses can change the state, and they do so under the shared lock.
                SyncLock Me.SyncObject
                    pPersistState = value
                End SyncLock
            End Set
        End Property
        Public ReadOnly Property IsNeedPersist() As Boolean
            Get
                SyncLock Me.SyncObject
                    ' True only for NeedPersist; both Normal and Temporary give False.
                    Return (Me.pPersistState = PersistStateType.NeedPersist)
                End SyncLock
            End Get
        End Property


        ''' <summary>
        ''' 永続化を促します
        ''' </summary>
        ''' <remarks>ここでユーザーパス等の永続化処理を行います</remarks>
        Public Overridable Sub PersistAuthInfo()
            SyncLock Me.pSyncObject
                ' With DontSave on, only the persisted pair is cleared; the working UserName and
                ' Password stay as they are, so the current session keeps authenticating.
                If DontSave Then
                    Me.pPersistUserName = ""
                    Me.pPersistPassword = ""
                Else
                    ' UserName and Password take the same lock again on the same thread; SyncLock
                    ' is built on Monitor, which is reentrant, so this does not deadlock.
                    Me.pPersistUserName = UserName
                    Me.pPersistPassword = Password
                End If

                ' Once the credentials are copied, the setting no longer needs persisting.
                Me.pPersistState = PersistStateType.Normal
            End SyncLock
        End Sub

#Region "Cookie"

        <XmlIgnore()> _
        Public ReadOnly Property CookieContainer() As CookieContainer
            Get
                ' Returns the current container; Reset replaces it with a new one, so a caller
                ' holding an earlier reference keeps the old cookies.
                SyncLock Me.SyncObject
                    Return Me.pCookieContainer
                End SyncLock
            End Get
        End Property

#End Region

#Region "Authentication"

        ''' <summary>ユーザー名、パスワードを設定する</summary>
        ''' <param name="username">ユーザー名</param>
        ''' <param name="password">パスワード</param>
        ''' <remarks>Nothingの場合設定されない</remarks>
        Public Sub SetUserPass(ByVal username As String, ByVal password As String)
            SyncLock Me.pSyncObject
                ' A Nothing argument leaves that field unchanged, while an empty string does
                ' overwrite it; only the working copies change, and the persisted ones follow only
                ' in PersistAuthInfo.
                If username IsNot Nothing Then
                    pUserName = username
                End If
                If password IsNot Nothing Then
                    pPassword = password
                End If
            End SyncLock
        End Sub

#End Region

        '''<summary>
        '''コンテクストメニュー拡張を収得します
        '''</summary>
        Public Overridable Function GetExtensionMethod(ByVal ris As ResourceInfo()) As FsSpecificContextMenuItem()
            ' The base setting offers no extension items and returns Nothing rather than an empty
            ' array; overrides return the items for the given resources.
            Return Nothing
        End Function

        ''' <summary>
        ''' 検証をエラーを無視するかどうかを決定する値の集合を取得または設定します
        ''' </summary>
        <XmlIgnore()> _
        Public Property CertErrorIgnores() As System.Net.Security.SslPolicyErrors
            Get
                ' A flag set of SslPolicyErrors values; it is marked XmlIgnore, so it is not saved
                ' with the profile.
                Return pCertErrorIgnores
            End Get
            Set(ByVal value As System.Net.Security.SslPolicyErrors)
                pCertErrorIgnores = value
            End Set
        End Property
        Private pCertErrorIgnores As System.Net.Security.SslPolicyErrors

        ''' <summary>
        ''' この設定が最後に通信を行った時に発生したエラー
        ''' </summary>
        <XmlIgnore()> _
        Public Property LastCertError() As System.Net.Security.SslPolicyErrors
            Get
                ' Holds a SslPolicyErrors value through a plain getter and setter; it is marked
                ' XmlIgnore, so it is not saved.
                Return pLastCertError
            End Get
            Set(ByVal value As System.Net.Security.SslPolicyErrors)
                Me.pLastCertError = value
            End Set
        End Property
        Private pLastCertError As System.Net.Security.SslPolicyErrors

#Region "NotSerializable classes"

        ''' <summary>
        ''' 設定の永続化状態を示す列挙
        ''' </summary>
        Public Enum PersistStateType
            ''' <summary>永続化の必要がない</summary>
            Normal = 0
            ''' <summary>永続化の必要性がある</summary>
            NeedPersist = 1
            ''' <summary>永続化を行わない一時的コネクションであることを示す</summary>
            Temporary = 2
        End Enum

#End Region

        ''' <summary>
        ''' 使用するファイルシステムオブジェクトを返します
        ''' </summary>
        Public MustOverride Function GetBaseClient() As FsBase

        ''' <summary>
        ''' The defaults are NFC for downloaded file names and None for uploads; both fields are
        ''' public and serialized directly.
        ''' </summary>
        Public DownloadFilenameNormalization As UCSNormalization = UCSNormalization.NFC
        Public UploadFilenameNormalization As UCSNormalization = UCSNormalization.None

#End Region

    End Class

    ''' <summary>
    ''' 接続特有のコンテキストメニューアイテム
    ''' </summary>
    Public Class FsSpecificContextMenuItem
        ''' <summary>タイトル</summary>
        Public Title As String
        ''' <summary>イメージ 16x16の大きさが適正</summary>
        Public Image As Image
        ''' <summary>処理の際に待機カーソルを挿入するかどうか</summary>
        Public UseWaitCursor As Boolean
        ''' <summary>イベント</summary>
        Public EventHandler As EventHandler(Of ResourceInfoEventArgs)
        ''' <summary>付加データ</summary>
        Public Tag As Object

        ''' <summary>コンストラクタ 付加データは使用せず、アイコンもなし</summary>
        Public Sub New(ByVal title As String, ByVal usewaitcursor As Boolean, ByVal eventhandler As EventHandler(Of ResourceInfoEventArgs))
            ' Each shorter overload chains to the five-argument constructor, passing Nothing for
            ' the missing image and tag.
            Me.New(title, Nothing, usewaitcursor, eventhandler, Nothing)
        End Sub
        ''' <summary>コンストラクタ アイコンなし</summary>
        Public Sub New(ByVal title As String, ByVal usewaitcursor As Boolean, ByVal eventhandler As EventHandler(Of ResourceInfoEventArgs), ByVal tag As Object)
            Me.New(title, Nothing, usewaitcursor, eventhandler, tag)
        End Sub
        ''' <summary>コンストラクタ 付加データは使用せず</summary>
        Public Sub New(ByVal title As String, ByVal image As Image, ByVal usewaitcursor As Boolean, ByVal eventhandler As EventHandler(Of ResourceInfoEventArgs))
            Me.New(title, image, usewaitcursor, eventhandler, Nothing)
        End Sub
        ''' <summary>コンストラクタ</summary>
        Public Sub New(ByVal title As String, ByVal image As Image, ByVal usewaitcursor As Boolean, ByVal eventhandler As EventHandler(Of ResourceInfoEventArgs), ByVal tag As Object)
            Me.Title = title
            Me.Image = image
            Me.UseWaitCursor = usewaitcursor
            Me.EventHandler = eventhandler
            Me.Tag = tag
        End Sub

        ''' <summary>イベントの発生</summary>
        Public Sub Invoke(ByVal sender As Object, ByVal pfs As FsBase, ByVal ris As ResourceInfo())
            ' Wraps the file system, the selected resources and this item's Tag into a
            ' ResourceInfoEventArgs; EventHandler must be set before this is called.
            Me.EventHandler.Invoke(sender, New ResourceInfoEventArgs(pfs, ris, Me.Tag))
        End Sub

    End Class

    ''' <summary>
    ''' A read-only carrier that hands the context-menu handler its file system, its selected
    ''' resources and the item's tag.
    ''' </summary>
    Public Class ResourceInfoEventArgs
        Inherits EventArgs

        Public ReadOnly Property ResourceInfos() As ResourceInfo()
            Get
                Return ris
            End Get
        End Property
        Private ris As ResourceInfo()

        Public ReadOnly Property Fs() As FsBase
            Get
                Return pfs
            End Get
        End Property
        Private pfs As FsBase

        Public ReadOnly Property Tag() As Object
            Get
                Return pTag
            End Get
        End Property
        Private pTag As Object

        ''' <summary>
        ''' The references are stored as passed, and the array is not copied, so later changes the
        ''' caller makes to it show through ResourceInfos.
        ''' </summary>
        Public Sub New(ByVal fs As FsBase, ByVal ris As ResourceInfo(), ByVal tag As Object)
            Me.pfs = fs
            Me.ris = ris
            Me.pTag = tag
        End Sub

    End Class

End Namespace
