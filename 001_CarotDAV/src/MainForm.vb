' Declares the fields for the main window of a WebDAV file client: its toolbar, menu, list and
' dialog controls, plus the state behind the current connection, browsing history and open
' transfer and property windows. The class has no methods here. Every field starts as Nothing,
' False or zero until a handler or constructor assigns it.
Imports Valrador.Fs.Webdav
Imports Valrador.Fs
Imports Valrador.Com
Imports System.Runtime.InteropServices

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Controls declared WithEvents can have their events bound with Handles clauses, and assigning
    ''' a new instance to the field moves those bindings to it. Swapping a control object therefore
    ''' keeps its handlers, while editing the designer without keeping these names breaks them.
    ''' </summary>
    Friend WithEvents LogTextBox As System.Windows.Forms.TextBox
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents ResourceListView As CarotDAV.WallMarkListView
    Friend WithEvents ToolStrip1 As CarotDAV.NoEatToolStrip
    Friend WithEvents ConnectToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents RefreshToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents NewFolderToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents UploadToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents DownloadToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents DeleteToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSplitButton1 As System.Windows.Forms.ToolStripSplitButton
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConnectToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NewFolderToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UploadToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DownloadToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuSeparatorUpDown As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents DeleteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuStrip1 As CarotDAV.NoEatMenuStrip
    Friend WithEvents LargeIconToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SmallIconToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ListToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DetailToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LargeIconToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SmallIconToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ListToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DetailToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents PropertyToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents PropertyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RenameToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents LogToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExpandToolStrip1 As CarotDAV.ExpandToolStrip
    Friend WithEvents UriToolStripTextBox As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents FaviconToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripGoButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents BackToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ForwardToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator11 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents GoToParentToolStripButton As System.Windows.Forms.ToolStripButton

#Region "定数"
	''' <summary>
	''' The version check reads My.Settings.VersionCheckUri, which defaults to this address.
	''' </summary>
	Private Const VersionCheckUri As String = "http://updates.example/carotdav.version.txt"
	''' <summary>
	''' Its fragment points at a download section of the page, not at the version text that
	''' VersionCheckUri names.
	''' </summary>
	Private Const DownloadUri As String = "http://updates.example/carotdav.html#download"
	''' <summary>
	''' These two group names are Friend constants, so code anywhere in the assembly can use the
	''' same string and the two groups cannot be mixed up by a typo.
	''' </summary>
	Friend Const GroupNameMain As String = "MainUI"
	Friend Const GroupNameUpDown As String = "UpDown"

#End Region

#Region "Static Member"
	''' <summary>
	''' Shared, so one value serves every MainForm in the process and stays Nothing until some code
	''' assigns it.
	''' </summary>
	Friend Shared AppUserModelId As String
#End Region

#Region "メンバ"
	''' <summary>
	''' Friend rather than Private, so other types in the assembly can read and replace the whole
	''' client setting object through the form.
	''' </summary>
	Friend pSetting As WebDAVClientSetting
	Private pCurrentConnectionSetting As ConnectionSettingBase
	Private pCurrentFilter As FilterCondition
	Private pIsTemporaryConnection As Boolean
	''' <summary>
	''' The file system object that connection and listing code works through for the current
	''' connection.
	''' </summary>
	Private pFs As FsBase

	''' <summary>
	''' Back and forward navigation keeps a linked list of history entries together with a node into
	''' it. The current node should belong to this list, so its Previous and Next give the back and
	''' forward targets in constant time.
	''' </summary>
	Private pUriHistory As LinkedList(Of HistoryNode)
	Private pCurrentHistoryNode As LinkedListNode(Of HistoryNode)

	''' <summary>
	''' Transfer windows are kept per connection setting and per direction, so each key maps to at
	''' most one upload form and at most one download form. Key matching uses
	''' ConnectionSettingBase's Equals and GetHashCode.
	''' </summary>
	Private pUpForms As Dictionary(Of ConnectionSettingBase, UpDownForm)
	Private pDownForms As Dictionary(Of ConnectionSettingBase, UpDownForm)
	''' <summary>
	''' Property windows are kept in a plain list because several may be open at once, with no key
	''' to look them up by.
	''' </summary>
	Private pPropertyForms As List(Of PropertyForm)
	''' <summary>
	''' The object being dragged out of the list is kept here, while the object from the last copy
	''' or cut goes in the next field.
	''' </summary>
	Private pDraggingDataObject As CarotDAVDataObject
	Private pLastCopyCutDataObject As CarotDAVDataObject
	Private pCurrentExtractedData As ExtractedData
	''' <summary>
	''' The list item shown highlighted under a drag, so that it can be un-highlighted when the drag
	''' moves off it.
	''' </summary>
	Private pCurrentDropHilighted As ListViewItem
	''' <summary>
	''' The list's background image, its layout and its alignment are held here as three separate
	''' fields.
	''' </summary>
	Private pResourceListViewBackgroundImage As Drawing.Bitmap
	Private pResourceListViewBackgroundImageLayout As ImageLayout
	Private pResourceListViewBackgroundImageAlignment As Drawing.ContentAlignment
	Private pCurrentMountedDrive As Char
	Private pCurrentMappedFolder As String

#End Region

#Region "プロパティ"
	''' <summary>
	''' A public field rather than a property, so assigning it runs no code and nothing is told of
	''' the change.
	''' </summary>
	Public BootConnection As ConnectionSettingBase
#End Region

#Region "イベント"
#End Region

	''' <summary>
	''' Starts as False, like any Boolean field.
	''' </summary>
	Private needUpdateWindow As Boolean

End Class
