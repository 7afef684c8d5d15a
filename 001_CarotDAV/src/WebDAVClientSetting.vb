Imports System.Xml.Serialization
Imports System.Xml
Imports Valrador.Fs

''' <summary>
''' アプリケーション設定を保持するためのクラス
''' </summary>
<Serializable(), XmlRoot()> Public Class WebDAVClientSetting
    ''' <summary>
    ''' グループ化方法
    ''' </summary>
    Public Enum GroupType
        ''' <summary>
        ''' グループ化しない
        ''' </summary>
        None = 0
        ''' <summary>
        ''' 名前
        ''' </summary>
        Name = 1
        ''' <summary>
        ''' 種類
        ''' </summary>
        Type = 2
        ''' <summary>
        ''' サイズ
        ''' </summary>
        Size = 3
    End Enum

    ''' <summary>
    ''' XmlSerializer needs a public parameterless constructor to create this class when
    ''' reading, so keep this even though it is empty. Defaults come from the field
    ''' initializers, and a saved file only overrides the members it contains.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The list is created here, not in the constructor or on first get, because the property
    ''' has no setter. XmlSerializer fills a read-only collection property by calling Add on the
    ''' instance the getter returns, so this field must never be Nothing. On reading, saved
    ''' profiles are added to this same list.
    ''' </summary>
    Private pConnectionSettingList As New List(Of ConnectionSettingBase)
    ''' <summary>
    ''' 接続設定リスト
    ''' </summary>
    Public ReadOnly Property ConnectionSettings() As List(Of ConnectionSettingBase)
        Get
            ' Returns the stored list itself, so callers that add, remove or reorder profiles
            ' change the settings directly, and those changes are written on the next
            ' serialization.
            Return Me.pConnectionSettingList
        End Get
    End Property

    ''' <summary>
    ''' マスターパスワード
    ''' </summary>
    <XmlIgnore()> Public MasterPassword As String
    ''' <summary>
    ''' フォームサイズ
    ''' </summary>
    Public FormSize As Drawing.Size
    ''' <summary>
    ''' 接続設定リストフォームのサイズ
    ''' </summary>
    Public ConnectionSettingListFormSize As Drawing.Size
    ''' <summary>
    ''' リスト表示方法
    ''' </summary>
    Public View As View = View.Details
    ''' <summary>
    ''' ログウィンドウを表示するか
    ''' </summary>
    Public ShowLogWindow As Boolean = False
    ''' <summary>
    ''' ステータスバーを表示するか
    ''' </summary>
    Public ShowStatusBar As Boolean = False
    ''' <summary>
    ''' 列インデックス
    ''' </summary>
    Public ColumnIndexs As Integer() = New Integer() {}
    ''' <summary>
    ''' 列幅
    ''' </summary>
    Public ColumnWidth As Integer() = New Integer() {}
    ''' <summary>
    ''' 列幅を自動調整するか
    ''' </summary>
    Public AutoColumnWidth As Boolean = True
    ''' <summary>
    ''' リストのグループ化方法
    ''' </summary>
    Public Group As GroupType = WebDAVClientSetting.GroupType.None
    ''' <summary>
    ''' リストのソート方法
    ''' </summary>
    Public SortString As String = ""
    ''' <summary>
    ''' バージョンチェックを有効にするか
    ''' </summary>
    Public VersionCheckEnabled As Boolean = True
    ''' <summary>
    ''' ファイルログを記録するか
    ''' </summary>
    Public EnableFileLogging As Boolean = False
    ''' <summary>
    ''' 背景画像パス
    ''' </summary>
    Public BackgroundImagePath As String = ""
    ''' <summary>
    ''' 最後に接続した設定
    ''' </summary>
    Public LastConnectionSetting As String = ""
    ''' <summary>
    ''' 読み込むファビコンの最大サイズ
    ''' </summary>
    Public MaxFaviconSize As Integer = 1048576
    ''' <summary>
    ''' DavServerリッスン起動するIP
    ''' </summary>
    Public ServerIP As String = "127.0.0.1"
    ''' <summary>
    ''' DavServerリッスン起動するPort
    ''' </summary>
    Public ServerPort As Integer = 12346
    ''' <summary>
    ''' 自動的にDavServerを起動するか
    ''' </summary>
    Public AutoEnableDAVServer As Boolean = False
    ''' <summary>
    ''' 自動的にマウントするドライブレター
    ''' </summary>
    Public AutoMoundDriveLetter As String = ""
    ''' <summary>
    ''' 自動的にWebフォルダをマウントするか
    ''' </summary>
    Public AutoMoundWebFolder As Boolean = False

    ''' <summary>
    ''' サポートしていない接続情報
    ''' </summary>
    <NonSerialized()> <XmlIgnore()> Public UnsupportedConections As New List(Of XmlElement)
    ''' <summary>
    ''' その他設定
    ''' </summary>
    <NonSerialized()> <XmlAnyElement()> Public OtherElements As XmlElement()
    ''' <summary>
    ''' 暗号化されたセクション
    ''' </summary>
    <NonSerialized()> <XmlAnyElement("EncryptedData")> Public EncryptedElements As XmlElement()
End Class
