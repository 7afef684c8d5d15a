Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.ResourceListView = New CarotDAV.WallMarkListView()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.NewConnectionContextMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuSeparatorConnection = New System.Windows.Forms.ToolStripSeparator()
        Me.DownloadContextMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuSeparatorDownload = New System.Windows.Forms.ToolStripSeparator()
        Me.CutContextMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyContextMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PasteContextMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DuplicateContextMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeleteContextMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RenameContextMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportContextMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExportContextMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.NewFolderContextMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparatorCustomMenuStart = New System.Windows.Forms.ToolStripSeparator()
        Me.CopyURIContextMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyResourceNameContextMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuSeparatorCopy = New System.Windows.Forms.ToolStripSeparator()
        Me.ViewToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.LargeIconToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.SmallIconToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ListToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TileToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.DetailToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator20 = New System.Windows.Forms.ToolStripSeparator()
        Me.AutoColumnWidthToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SortToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SortNameToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SortSizeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SortLastModifiedDateToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SortCreationDateToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SortStatusToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SortURIToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GroupToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GroupNoneToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator24 = New System.Windows.Forms.ToolStripSeparator()
        Me.GroupNameToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GroupSizeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GroupTypeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator19 = New System.Windows.Forms.ToolStripSeparator()
        Me.GoToParentContextMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RefreshContextMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator16 = New System.Windows.Forms.ToolStripSeparator()
        Me.PropertyContextMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LargeImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.SmallImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.LogTextBox = New System.Windows.Forms.TextBox()
        Me.ToolStrip1 = New CarotDAV.NoEatToolStrip()
        Me.ConnectToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.NewConnectionToolStripDropDownButton = New System.Windows.Forms.ToolStripDropDownButton()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.BackToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.ForwardToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator()
        Me.GoToParentToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.RefreshToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.NewFolderToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator27 = New System.Windows.Forms.ToolStripSeparator()
        Me.CutToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.CopyToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.PasteToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.DeleteToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator28 = New System.Windows.Forms.ToolStripSeparator()
        Me.PropertyToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.UploadFolderToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.UploadToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.DownloadToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripSplitButton1 = New System.Windows.Forms.ToolStripSplitButton()
        Me.LargeIconToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SmallIconToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ListToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DetailToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator23 = New System.Windows.Forms.ToolStripSeparator()
        Me.AutoColumnWidthToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.NewConnectionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConnectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PasteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DuplicateToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeleteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RenameToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.NewFolderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator15 = New System.Windows.Forms.ToolStripSeparator()
        Me.UploadFolderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UploadToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DownloadToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuSeparatorUpDown = New System.Windows.Forms.ToolStripSeparator()
        Me.SelectAllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator()
        Me.PropertyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuStrip1 = New CarotDAV.NoEatMenuStrip()
        Me.ViewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RefreshToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.BackToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ForwardToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GoToParentToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GoToHomeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator12 = New System.Windows.Forms.ToolStripSeparator()
        Me.LargeIconToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.SmallIconToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ListToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TileToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.DetailToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator22 = New System.Windows.Forms.ToolStripSeparator()
        Me.AutoColumnWidthToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator21 = New System.Windows.Forms.ToolStripSeparator()
        Me.SortToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.SortNameToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.SortLastModifiedDateToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.SortCreationDateToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.SortStatusToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.SortURIToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.GroupToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.GroupNoneToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator25 = New System.Windows.Forms.ToolStripSeparator()
        Me.GroupNameToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.GroupSizeToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.GroupTypeToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.LogToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusBarToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LogToFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.EnableWebDAVServerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.SettingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.NewVersionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.ExpandToolStrip1 = New CarotDAV.ExpandToolStrip()
        Me.UriToolStripTextBox = New System.Windows.Forms.ToolStripTextBox()
        Me.FaviconToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.SecureToolStripLabel = New System.Windows.Forms.ToolStripLabel()
        Me.ToolStripGoButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator13 = New System.Windows.Forms.ToolStripSeparator()
        Me.SearchToolStripTextBox = New System.Windows.Forms.ToolStripTextBox()
        Me.SearchToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripContainer1 = New System.Windows.Forms.ToolStripContainer()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.TotalToolStrip = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ShownToolStrip = New System.Windows.Forms.ToolStripStatusLabel()
        Me.SelectedToolStrip = New System.Windows.Forms.ToolStripStatusLabel()
        Me.DavServer1 = New CarotDAV.DAVServer(Me.components)
        Dim SortSizeToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
        SortSizeToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.ExpandToolStrip1.SuspendLayout()
        Me.ToolStripContainer1.BottomToolStripPanel.SuspendLayout()
        Me.ToolStripContainer1.ContentPanel.SuspendLayout()
        Me.ToolStripContainer1.TopToolStripPanel.SuspendLayout()
        Me.ToolStripContainer1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        SortSizeToolStripMenuItem1.Name = "SortSizeToolStripMenuItem1"
        SortSizeToolStripMenuItem1.Size = New System.Drawing.Size(173, 22)
        SortSizeToolStripMenuItem1.Text = "Size"
        AddHandler SortSizeToolStripMenuItem1.Click, AddressOf Me.SortSizeToolStripMenuItem_Click
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.ResourceListView)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.LogTextBox)
        Me.SplitContainer1.Panel2MinSize = 0
        Me.SplitContainer1.Size = New System.Drawing.Size(456, 187)
        Me.SplitContainer1.SplitterDistance = 146
        Me.SplitContainer1.TabIndex = 2
        '
        'ResourceListView
        '
        Me.ResourceListView.Alignment = System.Windows.Forms.ListViewAlignment.SnapToGrid
        Me.ResourceListView.AllowColumnReorder = True
        Me.ResourceListView.AllowDrop = True
        Me.ResourceListView.ContextMenuStrip = Me.ContextMenuStrip1
        Me.ResourceListView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ResourceListView.FullRowSelect = True
        Me.ResourceListView.LabelEdit = True
        Me.ResourceListView.LargeImageList = Me.LargeImageList
        Me.ResourceListView.Location = New System.Drawing.Point(0, 0)
        Me.ResourceListView.Name = "ResourceListView"
        Me.ResourceListView.Size = New System.Drawing.Size(456, 146)
        Me.ResourceListView.SmallImageList = Me.SmallImageList
        Me.ResourceListView.TabIndex = 0
        Me.ResourceListView.UseCompatibleStateImageBehavior = False
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NewConnectionContextMenuItem, Me.ContextMenuSeparatorConnection, Me.DownloadContextMenuItem, Me.ContextMenuSeparatorDownload, Me.CutContextMenuItem, Me.CopyContextMenuItem, Me.PasteContextMenuItem, Me.DuplicateContextMenuItem, Me.DeleteContextMenuItem, Me.RenameContextMenuItem, Me.ImportContextMenuItem, Me.ExportContextMenuItem, Me.NewFolderContextMenuItem, Me.ToolStripSeparatorCustomMenuStart, Me.CopyURIContextMenuItem, Me.CopyResourceNameContextMenuItem, Me.ContextMenuSeparatorCopy, Me.ViewToolStripMenuItem1, Me.SortToolStripMenuItem, Me.GroupToolStripMenuItem, Me.ToolStripSeparator19, Me.GoToParentContextMenuItem, Me.RefreshContextMenuItem, Me.ToolStripSeparator16, Me.PropertyContextMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(187, 458)
        '
        'NewConnectionContextMenuItem
        '
        Me.NewConnectionContextMenuItem.Image = My.Resources.Resources.ConnectNew
        Me.NewConnectionContextMenuItem.Name = "NewConnectionContextMenuItem"
        Me.NewConnectionContextMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.NewConnectionContextMenuItem.Text = "New Connection"
        '
        'ContextMenuSeparatorConnection
        '
        Me.ContextMenuSeparatorConnection.Name = "ContextMenuSeparatorConnection"
        Me.ContextMenuSeparatorConnection.Size = New System.Drawing.Size(183, 6)
        '
        'DownloadContextMenuItem
        '
        Me.DownloadContextMenuItem.Image = My.Resources.Resources.Download
        Me.DownloadContextMenuItem.Name = "DownloadContextMenuItem"
        Me.DownloadContextMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.DownloadContextMenuItem.Text = "Download"
        '
        'ContextMenuSeparatorDownload
        '
        Me.ContextMenuSeparatorDownload.Name = "ContextMenuSeparatorDownload"
        Me.ContextMenuSeparatorDownload.Size = New System.Drawing.Size(183, 6)
        '
        'CutContextMenuItem
        '
        Me.CutContextMenuItem.Image = My.Resources.Resources.Cut
        Me.CutContextMenuItem.Name = "CutContextMenuItem"
        Me.CutContextMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.CutContextMenuItem.Text = "Cut"
        '
        'CopyContextMenuItem
        '
        Me.CopyContextMenuItem.Image = My.Resources.Resources.Copy2
        Me.CopyContextMenuItem.Name = "CopyContextMenuItem"
        Me.CopyContextMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.CopyContextMenuItem.Text = "Copy"
        '
        'PasteContextMenuItem
        '
        Me.PasteContextMenuItem.Image = My.Resources.Resources.Paste
        Me.PasteContextMenuItem.Name = "PasteContextMenuItem"
        Me.PasteContextMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.PasteContextMenuItem.Text = "Paste"
        '
        'DuplicateContextMenuItem
        '
        Me.DuplicateContextMenuItem.Image = My.Resources.Resources.Copy
        Me.DuplicateContextMenuItem.Name = "DuplicateContextMenuItem"
        Me.DuplicateContextMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.DuplicateContextMenuItem.Text = "Duplicate"
        '
        'DeleteContextMenuItem
        '
        Me.DeleteContextMenuItem.Image = My.Resources.Resources.Delete
        Me.DeleteContextMenuItem.Name = "DeleteContextMenuItem"
        Me.DeleteContextMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.DeleteContextMenuItem.Text = "Delete(&D)"
        '
        'RenameContextMenuItem
        '
        Me.RenameContextMenuItem.Image = My.Resources.Resources.RenameFolderHS
        Me.RenameContextMenuItem.Name = "RenameContextMenuItem"
        Me.RenameContextMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.RenameContextMenuItem.Text = "Rename(&M)"
        '
        'ImportContextMenuItem
        '
        Me.ImportContextMenuItem.Image = My.Resources.Resources.Import
        Me.ImportContextMenuItem.Name = "ImportContextMenuItem"
        Me.ImportContextMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.ImportContextMenuItem.Text = "Import"
        '
        'ExportContextMenuItem
        '
        Me.ExportContextMenuItem.Image = My.Resources.Resources.Export
        Me.ExportContextMenuItem.Name = "ExportContextMenuItem"
        Me.ExportContextMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.ExportContextMenuItem.Text = "Export"
        '
        'NewFolderContextMenuItem
        '
        Me.NewFolderContextMenuItem.Image = My.Resources.Resources.NewFolder
        Me.NewFolderContextMenuItem.Name = "NewFolderContextMenuItem"
        Me.NewFolderContextMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.NewFolderContextMenuItem.Text = "New Folder(&F)"
        '
        'ToolStripSeparatorCustomMenuStart
        '
        Me.ToolStripSeparatorCustomMenuStart.Name = "ToolStripSeparatorCustomMenuStart"
        Me.ToolStripSeparatorCustomMenuStart.Size = New System.Drawing.Size(183, 6)
        '
        'CopyURIContextMenuItem
        '
        Me.CopyURIContextMenuItem.Name = "CopyURIContextMenuItem"
        Me.CopyURIContextMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.CopyURIContextMenuItem.Text = "Copy URI(&C)"
        '
        'CopyResourceNameContextMenuItem
        '
        Me.CopyResourceNameContextMenuItem.Name = "CopyResourceNameContextMenuItem"
        Me.CopyResourceNameContextMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.CopyResourceNameContextMenuItem.Text = "Copy Resource Name"
        '
        'ContextMenuSeparatorCopy
        '
        Me.ContextMenuSeparatorCopy.Name = "ContextMenuSeparatorCopy"
        Me.ContextMenuSeparatorCopy.Size = New System.Drawing.Size(183, 6)
        '
        'ViewToolStripMenuItem1
        '
        Me.ViewToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LargeIconToolStripMenuItem2, Me.SmallIconToolStripMenuItem2, Me.ListToolStripMenuItem2, Me.TileToolStripMenuItem2, Me.DetailToolStripMenuItem2, Me.ToolStripSeparator20, Me.AutoColumnWidthToolStripMenuItem})
        Me.ViewToolStripMenuItem1.Name = "ViewToolStripMenuItem1"
        Me.ViewToolStripMenuItem1.Size = New System.Drawing.Size(186, 22)
        Me.ViewToolStripMenuItem1.Text = "View"
        '
        'LargeIconToolStripMenuItem2
        '
        Me.LargeIconToolStripMenuItem2.Name = "LargeIconToolStripMenuItem2"
        Me.LargeIconToolStripMenuItem2.Size = New System.Drawing.Size(179, 22)
        Me.LargeIconToolStripMenuItem2.Text = "Large Icon"
        '
        'SmallIconToolStripMenuItem2
        '
        Me.SmallIconToolStripMenuItem2.Name = "SmallIconToolStripMenuItem2"
        Me.SmallIconToolStripMenuItem2.Size = New System.Drawing.Size(179, 22)
        Me.SmallIconToolStripMenuItem2.Text = "Small Icon"
        '
        'ListToolStripMenuItem2
        '
        Me.ListToolStripMenuItem2.Name = "ListToolStripMenuItem2"
        Me.ListToolStripMenuItem2.Size = New System.Drawing.Size(179, 22)
        Me.ListToolStripMenuItem2.Text = "List"
        '
        'TileToolStripMenuItem2
        '
        Me.TileToolStripMenuItem2.Name = "TileToolStripMenuItem2"
        Me.TileToolStripMenuItem2.Size = New System.Drawing.Size(179, 22)
        Me.TileToolStripMenuItem2.Text = "Tile"
        '
        'DetailToolStripMenuItem2
        '
        Me.DetailToolStripMenuItem2.Name = "DetailToolStripMenuItem2"
        Me.DetailToolStripMenuItem2.Size = New System.Drawing.Size(179, 22)
        Me.DetailToolStripMenuItem2.Text = "Detail"
        '
        'ToolStripSeparator20
        '
        Me.ToolStripSeparator20.Name = "ToolStripSeparator20"
        Me.ToolStripSeparator20.Size = New System.Drawing.Size(176, 6)
        '
        'AutoColumnWidthToolStripMenuItem
        '
        Me.AutoColumnWidthToolStripMenuItem.Name = "AutoColumnWidthToolStripMenuItem"
        Me.AutoColumnWidthToolStripMenuItem.Size = New System.Drawing.Size(179, 22)
        Me.AutoColumnWidthToolStripMenuItem.Text = "Auto Column Width"
        '
        'SortToolStripMenuItem
        '
        Me.SortToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SortNameToolStripMenuItem, Me.SortSizeToolStripMenuItem, Me.SortLastModifiedDateToolStripMenuItem, Me.SortCreationDateToolStripMenuItem, Me.SortStatusToolStripMenuItem, Me.SortURIToolStripMenuItem})
        Me.SortToolStripMenuItem.Name = "SortToolStripMenuItem"
        Me.SortToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.SortToolStripMenuItem.Text = "Sort"
        '
        'SortNameToolStripMenuItem
        '
        Me.SortNameToolStripMenuItem.Name = "SortNameToolStripMenuItem"
        Me.SortNameToolStripMenuItem.Size = New System.Drawing.Size(173, 22)
        Me.SortNameToolStripMenuItem.Text = "Name"
        '
        'SortSizeToolStripMenuItem
        '
        Me.SortSizeToolStripMenuItem.Name = "SortSizeToolStripMenuItem"
        Me.SortSizeToolStripMenuItem.Size = New System.Drawing.Size(173, 22)
        Me.SortSizeToolStripMenuItem.Text = "Size"
        '
        'SortLastModifiedDateToolStripMenuItem
        '
        Me.SortLastModifiedDateToolStripMenuItem.Name = "SortLastModifiedDateToolStripMenuItem"
        Me.SortLastModifiedDateToolStripMenuItem.Size = New System.Drawing.Size(173, 22)
        Me.SortLastModifiedDateToolStripMenuItem.Text = "Last Modified Date"
        '
        'SortCreationDateToolStripMenuItem
        '
        Me.SortCreationDateToolStripMenuItem.Name = "SortCreationDateToolStripMenuItem"
        Me.SortCreationDateToolStripMenuItem.Size = New System.Drawing.Size(173, 22)
        Me.SortCreationDateToolStripMenuItem.Text = "Creation Date"
        '
        'SortStatusToolStripMenuItem
        '
        Me.SortStatusToolStripMenuItem.Name = "SortStatusToolStripMenuItem"
        Me.SortStatusToolStripMenuItem.Size = New System.Drawing.Size(173, 22)
        Me.SortStatusToolStripMenuItem.Text = "Status"
        '
        'SortURIToolStripMenuItem
        '
        Me.SortURIToolStripMenuItem.Name = "SortURIToolStripMenuItem"
        Me.SortURIToolStripMenuItem.Size = New System.Drawing.Size(173, 22)
        Me.SortURIToolStripMenuItem.Text = "URI"
        '
        'GroupToolStripMenuItem
        '
        Me.GroupToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GroupNoneToolStripMenuItem, Me.ToolStripSeparator24, Me.GroupNameToolStripMenuItem, Me.GroupSizeToolStripMenuItem, Me.GroupTypeToolStripMenuItem})
        Me.GroupToolStripMenuItem.Name = "GroupToolStripMenuItem"
        Me.GroupToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.GroupToolStripMenuItem.Text = "Group"
        '
        'GroupNoneToolStripMenuItem
        '
        Me.GroupNoneToolStripMenuItem.Name = "GroupNoneToolStripMenuItem"
        Me.GroupNoneToolStripMenuItem.Size = New System.Drawing.Size(105, 22)
        Me.GroupNoneToolStripMenuItem.Text = "None"
        '
        'ToolStripSeparator24
        '
        Me.ToolStripSeparator24.Name = "ToolStripSeparator24"
        Me.ToolStripSeparator24.Size = New System.Drawing.Size(102, 6)
        '
        'GroupNameToolStripMenuItem
        '
        Me.GroupNameToolStripMenuItem.Name = "GroupNameToolStripMenuItem"
        Me.GroupNameToolStripMenuItem.Size = New System.Drawing.Size(105, 22)
        Me.GroupNameToolStripMenuItem.Text = "Name"
        '
        'GroupSizeToolStripMenuItem
        '
        Me.GroupSizeToolStripMenuItem.Name = "GroupSizeToolStripMenuItem"
        Me.GroupSizeToolStripMenuItem.Size = New System.Drawing.Size(105, 22)
        Me.GroupSizeToolStripMenuItem.Text = "Size"
        '
        'GroupTypeToolStripMenuItem
        '
        Me.GroupTypeToolStripMenuItem.Name = "GroupTypeToolStripMenuItem"
        Me.GroupTypeToolStripMenuItem.Size = New System.Drawing.Size(105, 22)
        Me.GroupTypeToolStripMenuItem.Text = "Type"
        '
        'ToolStripSeparator19
        '
        Me.ToolStripSeparator19.Name = "ToolStripSeparator19"
        Me.ToolStripSeparator19.Size = New System.Drawing.Size(183, 6)
        '
        'GoToParentContextMenuItem
        '
        Me.GoToParentContextMenuItem.Image = My.Resources.Resources.GoToParentFolder
        Me.GoToParentContextMenuItem.Name = "GoToParentContextMenuItem"
        Me.GoToParentContextMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.GoToParentContextMenuItem.Text = "Go To Parent"
        '
        'RefreshContextMenuItem
        '
        Me.RefreshContextMenuItem.Image = My.Resources.Resources.Refresh
        Me.RefreshContextMenuItem.Name = "RefreshContextMenuItem"
        Me.RefreshContextMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.RefreshContextMenuItem.Text = "Refresh(&E)"
        '
        'ToolStripSeparator16
        '
        Me.ToolStripSeparator16.Name = "ToolStripSeparator16"
        Me.ToolStripSeparator16.Size = New System.Drawing.Size(183, 6)
        '
        'PropertyContextMenuItem
        '
        Me.PropertyContextMenuItem.Image = My.Resources.Resources.Properties
        Me.PropertyContextMenuItem.Name = "PropertyContextMenuItem"
        Me.PropertyContextMenuItem.ShortcutKeyDisplayString = ""
        Me.PropertyContextMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.PropertyContextMenuItem.Text = "Property(&R)"
        '
        'LargeImageList
        '
        Me.LargeImageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.LargeImageList.ImageSize = New System.Drawing.Size(48, 48)
        Me.LargeImageList.TransparentColor = System.Drawing.Color.Transparent
        '
        'SmallImageList
        '
        Me.SmallImageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.SmallImageList.ImageSize = New System.Drawing.Size(16, 16)
        Me.SmallImageList.TransparentColor = System.Drawing.Color.Transparent
        '
        'LogTextBox
        '
        Me.LogTextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LogTextBox.Location = New System.Drawing.Point(0, 0)
        Me.LogTextBox.Multiline = True
        Me.LogTextBox.Name = "LogTextBox"
        Me.LogTextBox.ReadOnly = True
        Me.LogTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.LogTextBox.Size = New System.Drawing.Size(456, 37)
        Me.LogTextBox.TabIndex = 0
        Me.LogTextBox.TabStop = False
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ConnectToolStripButton, Me.NewConnectionToolStripDropDownButton, Me.ToolStripSeparator6, Me.BackToolStripButton, Me.ForwardToolStripButton, Me.ToolStripSeparator11, Me.GoToParentToolStripButton, Me.RefreshToolStripButton, Me.ToolStripSeparator5, Me.NewFolderToolStripButton, Me.ToolStripSeparator27, Me.CutToolStripButton, Me.CopyToolStripButton, Me.PasteToolStripButton, Me.DeleteToolStripButton, Me.ToolStripSeparator28, Me.PropertyToolStripButton, Me.ToolStripSeparator7, Me.UploadFolderToolStripButton, Me.UploadToolStripButton, Me.DownloadToolStripButton, Me.ToolStripSeparator8, Me.ToolStripSplitButton1})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 24)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(456, 25)
        Me.ToolStrip1.Stretch = True
        Me.ToolStrip1.TabIndex = 1
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'ConnectToolStripButton
        '
        Me.ConnectToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ConnectToolStripButton.Image = My.Resources.Resources.Connect
        Me.ConnectToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ConnectToolStripButton.Name = "ConnectToolStripButton"
        Me.ConnectToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.ConnectToolStripButton.Text = "Connections"
        '
        'NewConnectionToolStripDropDownButton
        '
        Me.NewConnectionToolStripDropDownButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.NewConnectionToolStripDropDownButton.Image = My.Resources.Resources.ConnectNew
        Me.NewConnectionToolStripDropDownButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.NewConnectionToolStripDropDownButton.Name = "NewConnectionToolStripDropDownButton"
        Me.NewConnectionToolStripDropDownButton.Size = New System.Drawing.Size(29, 22)
        Me.NewConnectionToolStripDropDownButton.Text = "New Connection"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(6, 25)
        '
        'BackToolStripButton
        '
        Me.BackToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BackToolStripButton.Image = My.Resources.Resources.NavBack
        Me.BackToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BackToolStripButton.Name = "BackToolStripButton"
        Me.BackToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.BackToolStripButton.Text = "Back"
        '
        'ForwardToolStripButton
        '
        Me.ForwardToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ForwardToolStripButton.Image = My.Resources.Resources.NavForward
        Me.ForwardToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ForwardToolStripButton.Name = "ForwardToolStripButton"
        Me.ForwardToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.ForwardToolStripButton.Text = "Forward"
        '
        'ToolStripSeparator11
        '
        Me.ToolStripSeparator11.Name = "ToolStripSeparator11"
        Me.ToolStripSeparator11.Size = New System.Drawing.Size(6, 25)
        '
        'GoToParentToolStripButton
        '
        Me.GoToParentToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.GoToParentToolStripButton.Image = My.Resources.Resources.GoToParentFolder
        Me.GoToParentToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.GoToParentToolStripButton.Name = "GoToParentToolStripButton"
        Me.GoToParentToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.GoToParentToolStripButton.Text = "Parent"
        '
        'RefreshToolStripButton
        '
        Me.RefreshToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.RefreshToolStripButton.Image = My.Resources.Resources.Refresh
        Me.RefreshToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.RefreshToolStripButton.Name = "RefreshToolStripButton"
        Me.RefreshToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.RefreshToolStripButton.Text = "Refresh"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(6, 25)
        '
        'NewFolderToolStripButton
        '
        Me.NewFolderToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.NewFolderToolStripButton.Image = My.Resources.Resources.NewFolder
        Me.NewFolderToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.NewFolderToolStripButton.Name = "NewFolderToolStripButton"
        Me.NewFolderToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.NewFolderToolStripButton.Text = "New Folder"
        '
        'ToolStripSeparator27
        '
        Me.ToolStripSeparator27.Name = "ToolStripSeparator27"
        Me.ToolStripSeparator27.Size = New System.Drawing.Size(6, 25)
        '
        'CutToolStripButton
        '
        Me.CutToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.CutToolStripButton.Image = My.Resources.Resources.Cut
        Me.CutToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CutToolStripButton.Name = "CutToolStripButton"
        Me.CutToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.CutToolStripButton.Text = "Cut"
        '
        'CopyToolStripButton
        '
        Me.CopyToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.CopyToolStripButton.Image = My.Resources.Resources.Copy2
        Me.CopyToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CopyToolStripButton.Name = "CopyToolStripButton"
        Me.CopyToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.CopyToolStripButton.Text = "Copy"
        '
        'PasteToolStripButton
        '
        Me.PasteToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.PasteToolStripButton.Image = My.Resources.Resources.Paste
        Me.PasteToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PasteToolStripButton.Name = "PasteToolStripButton"
        Me.PasteToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.PasteToolStripButton.Text = "Paste"
        '
        'DeleteToolStripButton
        '
        Me.DeleteToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.DeleteToolStripButton.Image = My.Resources.Resources.Delete
        Me.DeleteToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.DeleteToolStripButton.Name = "DeleteToolStripButton"
        Me.DeleteToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.DeleteToolStripButton.Text = "Delete"
        '
        'ToolStripSeparator28
        '
        Me.ToolStripSeparator28.Name = "ToolStripSeparator28"
        Me.ToolStripSeparator28.Size = New System.Drawing.Size(6, 25)
        '
        'PropertyToolStripButton
        '
        Me.PropertyToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.PropertyToolStripButton.Image = My.Resources.Resources.Properties
        Me.PropertyToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PropertyToolStripButton.Name = "PropertyToolStripButton"
        Me.PropertyToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.PropertyToolStripButton.Text = "Property"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(6, 25)
        '
        'UploadFolderToolStripButton
        '
        Me.UploadFolderToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.UploadFolderToolStripButton.Image = My.Resources.Resources.FolderUpload
        Me.UploadFolderToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.UploadFolderToolStripButton.Name = "UploadFolderToolStripButton"
        Me.UploadFolderToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.UploadFolderToolStripButton.Text = "Upload Folder"
        '
        'UploadToolStripButton
        '
        Me.UploadToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.UploadToolStripButton.Image = My.Resources.Resources.Upload
        Me.UploadToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.UploadToolStripButton.Name = "UploadToolStripButton"
        Me.UploadToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.UploadToolStripButton.Text = "Upload"
        '
        'DownloadToolStripButton
        '
        Me.DownloadToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.DownloadToolStripButton.Image = My.Resources.Resources.Download
        Me.DownloadToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.DownloadToolStripButton.Name = "DownloadToolStripButton"
        Me.DownloadToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.DownloadToolStripButton.Text = "Download"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(6, 25)
        '
        'ToolStripSplitButton1
        '
        Me.ToolStripSplitButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripSplitButton1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LargeIconToolStripMenuItem, Me.SmallIconToolStripMenuItem, Me.ListToolStripMenuItem, Me.TileToolStripMenuItem, Me.DetailToolStripMenuItem, Me.ToolStripSeparator23, Me.AutoColumnWidthToolStripMenuItem2})
        Me.ToolStripSplitButton1.Image = My.Resources.Resources.View
        Me.ToolStripSplitButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripSplitButton1.Name = "ToolStripSplitButton1"
        Me.ToolStripSplitButton1.Size = New System.Drawing.Size(32, 22)
        Me.ToolStripSplitButton1.Text = "View"
        '
        'LargeIconToolStripMenuItem
        '
        Me.LargeIconToolStripMenuItem.Name = "LargeIconToolStripMenuItem"
        Me.LargeIconToolStripMenuItem.Size = New System.Drawing.Size(179, 22)
        Me.LargeIconToolStripMenuItem.Text = "Large Icon"
        '
        'SmallIconToolStripMenuItem
        '
        Me.SmallIconToolStripMenuItem.Name = "SmallIconToolStripMenuItem"
        Me.SmallIconToolStripMenuItem.Size = New System.Drawing.Size(179, 22)
        Me.SmallIconToolStripMenuItem.Text = "Small Icon"
        '
        'ListToolStripMenuItem
        '
        Me.ListToolStripMenuItem.Name = "ListToolStripMenuItem"
        Me.ListToolStripMenuItem.Size = New System.Drawing.Size(179, 22)
        Me.ListToolStripMenuItem.Text = "List"
        '
        'TileToolStripMenuItem
        '
        Me.TileToolStripMenuItem.Name = "TileToolStripMenuItem"
        Me.TileToolStripMenuItem.Size = New System.Drawing.Size(179, 22)
        Me.TileToolStripMenuItem.Text = "Tile"
        '
        'DetailToolStripMenuItem
        '
        Me.DetailToolStripMenuItem.Name = "DetailToolStripMenuItem"
        Me.DetailToolStripMenuItem.Size = New System.Drawing.Size(179, 22)
        Me.DetailToolStripMenuItem.Text = "Detail"
        '
        'ToolStripSeparator23
        '
        Me.ToolStripSeparator23.Name = "ToolStripSeparator23"
        Me.ToolStripSeparator23.Size = New System.Drawing.Size(176, 6)
        '
        'AutoColumnWidthToolStripMenuItem2
        '
        Me.AutoColumnWidthToolStripMenuItem2.Name = "AutoColumnWidthToolStripMenuItem2"
        Me.AutoColumnWidthToolStripMenuItem2.Size = New System.Drawing.Size(179, 22)
        Me.AutoColumnWidthToolStripMenuItem2.Text = "Auto Column Width"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NewConnectionToolStripMenuItem, Me.ConnectToolStripMenuItem, Me.ToolStripSeparator1, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'NewConnectionToolStripMenuItem
        '
        Me.NewConnectionToolStripMenuItem.Image = My.Resources.Resources.ConnectNew
        Me.NewConnectionToolStripMenuItem.Name = "NewConnectionToolStripMenuItem"
        Me.NewConnectionToolStripMenuItem.Size = New System.Drawing.Size(182, 22)
        Me.NewConnectionToolStripMenuItem.Text = "New Connection"
        '
        'ConnectToolStripMenuItem
        '
        Me.ConnectToolStripMenuItem.Image = My.Resources.Resources.Connect
        Me.ConnectToolStripMenuItem.Name = "ConnectToolStripMenuItem"
        Me.ConnectToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
        Me.ConnectToolStripMenuItem.Size = New System.Drawing.Size(182, 22)
        Me.ConnectToolStripMenuItem.Text = "Connections"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(179, 6)
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(182, 22)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'EditToolStripMenuItem
        '
        Me.EditToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CutToolStripMenuItem, Me.CopyToolStripMenuItem, Me.PasteToolStripMenuItem, Me.DuplicateToolStripMenuItem, Me.DeleteToolStripMenuItem, Me.RenameToolStripMenuItem, Me.ImportToolStripMenuItem, Me.ExportToolStripMenuItem, Me.NewFolderToolStripMenuItem, Me.ToolStripSeparator15, Me.UploadFolderToolStripMenuItem, Me.UploadToolStripMenuItem, Me.DownloadToolStripMenuItem, Me.ToolStripMenuSeparatorUpDown, Me.SelectAllToolStripMenuItem, Me.ToolStripSeparator10, Me.PropertyToolStripMenuItem})
        Me.EditToolStripMenuItem.Name = "EditToolStripMenuItem"
        Me.EditToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.S), System.Windows.Forms.Keys)
        Me.EditToolStripMenuItem.Size = New System.Drawing.Size(39, 20)
        Me.EditToolStripMenuItem.Text = "Edit"
        '
        'CutToolStripMenuItem
        '
        Me.CutToolStripMenuItem.Image = My.Resources.Resources.Cut
        Me.CutToolStripMenuItem.Name = "CutToolStripMenuItem"
        Me.CutToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.X), System.Windows.Forms.Keys)
        Me.CutToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.CutToolStripMenuItem.Text = "Cut"
        '
        'CopyToolStripMenuItem
        '
        Me.CopyToolStripMenuItem.Image = My.Resources.Resources.Copy2
        Me.CopyToolStripMenuItem.Name = "CopyToolStripMenuItem"
        Me.CopyToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.C), System.Windows.Forms.Keys)
        Me.CopyToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.CopyToolStripMenuItem.Text = "Copy"
        '
        'PasteToolStripMenuItem
        '
        Me.PasteToolStripMenuItem.Image = My.Resources.Resources.Paste
        Me.PasteToolStripMenuItem.Name = "PasteToolStripMenuItem"
        Me.PasteToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.V), System.Windows.Forms.Keys)
        Me.PasteToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.PasteToolStripMenuItem.Text = "Paste"
        '
        'DuplicateToolStripMenuItem
        '
        Me.DuplicateToolStripMenuItem.Image = My.Resources.Resources.Copy
        Me.DuplicateToolStripMenuItem.Name = "DuplicateToolStripMenuItem"
        Me.DuplicateToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.DuplicateToolStripMenuItem.Text = "Duplicate"
        '
        'DeleteToolStripMenuItem
        '
        Me.DeleteToolStripMenuItem.Image = My.Resources.Resources.Delete
        Me.DeleteToolStripMenuItem.Name = "DeleteToolStripMenuItem"
        Me.DeleteToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.Delete
        Me.DeleteToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.DeleteToolStripMenuItem.Text = "Delete"
        '
        'RenameToolStripMenuItem
        '
        Me.RenameToolStripMenuItem.Image = My.Resources.Resources.RenameFolderHS
        Me.RenameToolStripMenuItem.Name = "RenameToolStripMenuItem"
        Me.RenameToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.F2
        Me.RenameToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.RenameToolStripMenuItem.Text = "Rename"
        '
        'ImportToolStripMenuItem
        '
        Me.ImportToolStripMenuItem.Image = My.Resources.Resources.Import
        Me.ImportToolStripMenuItem.Name = "ImportToolStripMenuItem"
        Me.ImportToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.ImportToolStripMenuItem.Text = "Import"
        '
        'ExportToolStripMenuItem
        '
        Me.ExportToolStripMenuItem.Image = My.Resources.Resources.Export
        Me.ExportToolStripMenuItem.Name = "ExportToolStripMenuItem"
        Me.ExportToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.ExportToolStripMenuItem.Text = "Export"
        '
        'NewFolderToolStripMenuItem
        '
        Me.NewFolderToolStripMenuItem.Image = My.Resources.Resources.NewFolder
        Me.NewFolderToolStripMenuItem.Name = "NewFolderToolStripMenuItem"
        Me.NewFolderToolStripMenuItem.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
                    Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        Me.NewFolderToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.NewFolderToolStripMenuItem.Text = "New Folder"
        '
        'ToolStripSeparator15
        '
        Me.ToolStripSeparator15.Name = "ToolStripSeparator15"
        Me.ToolStripSeparator15.Size = New System.Drawing.Size(205, 6)
        '
        'UploadFolderToolStripMenuItem
        '
        Me.UploadFolderToolStripMenuItem.Image = My.Resources.Resources.FolderUpload
        Me.UploadFolderToolStripMenuItem.Name = "UploadFolderToolStripMenuItem"
        Me.UploadFolderToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.F), System.Windows.Forms.Keys)
        Me.UploadFolderToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.UploadFolderToolStripMenuItem.Text = "Upload Folder"
        '
        'UploadToolStripMenuItem
        '
        Me.UploadToolStripMenuItem.Image = My.Resources.Resources.Upload
        Me.UploadToolStripMenuItem.Name = "UploadToolStripMenuItem"
        Me.UploadToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.U), System.Windows.Forms.Keys)
        Me.UploadToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.UploadToolStripMenuItem.Text = "Upload"
        '
        'DownloadToolStripMenuItem
        '
        Me.DownloadToolStripMenuItem.Image = My.Resources.Resources.Download
        Me.DownloadToolStripMenuItem.Name = "DownloadToolStripMenuItem"
        Me.DownloadToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.D), System.Windows.Forms.Keys)
        Me.DownloadToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.DownloadToolStripMenuItem.Text = "Download"
        '
        'ToolStripMenuSeparatorUpDown
        '
        Me.ToolStripMenuSeparatorUpDown.Name = "ToolStripMenuSeparatorUpDown"
        Me.ToolStripMenuSeparatorUpDown.Size = New System.Drawing.Size(205, 6)
        '
        'SelectAllToolStripMenuItem
        '
        Me.SelectAllToolStripMenuItem.Name = "SelectAllToolStripMenuItem"
        Me.SelectAllToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.A), System.Windows.Forms.Keys)
        Me.SelectAllToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.SelectAllToolStripMenuItem.Text = "Select All"
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        Me.ToolStripSeparator10.Size = New System.Drawing.Size(205, 6)
        '
        'PropertyToolStripMenuItem
        '
        Me.PropertyToolStripMenuItem.Image = My.Resources.Resources.Properties
        Me.PropertyToolStripMenuItem.Name = "PropertyToolStripMenuItem"
        Me.PropertyToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.Enter), System.Windows.Forms.Keys)
        Me.PropertyToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.PropertyToolStripMenuItem.Text = "Property"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AboutToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(107, 22)
        Me.AboutToolStripMenuItem.Text = "About"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Dock = System.Windows.Forms.DockStyle.None
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.EditToolStripMenuItem, Me.ViewToolStripMenuItem, Me.ToolToolStripMenuItem, Me.HelpToolStripMenuItem, Me.NewVersionToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(456, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'ViewToolStripMenuItem
        '
        Me.ViewToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RefreshToolStripMenuItem, Me.ToolStripSeparator2, Me.BackToolStripMenuItem, Me.ForwardToolStripMenuItem, Me.GoToParentToolStripMenuItem, Me.GoToHomeToolStripMenuItem, Me.ToolStripSeparator12, Me.LargeIconToolStripMenuItem1, Me.SmallIconToolStripMenuItem1, Me.ListToolStripMenuItem1, Me.TileToolStripMenuItem1, Me.DetailToolStripMenuItem1, Me.ToolStripSeparator22, Me.AutoColumnWidthToolStripMenuItem1, Me.ToolStripSeparator21, Me.SortToolStripMenuItem1, Me.GroupToolStripMenuItem1, Me.ToolStripSeparator9, Me.LogToolStripMenuItem, Me.StatusBarToolStripMenuItem})
        Me.ViewToolStripMenuItem.Name = "ViewToolStripMenuItem"
        Me.ViewToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.ViewToolStripMenuItem.Text = "View"
        '
        'RefreshToolStripMenuItem
        '
        Me.RefreshToolStripMenuItem.Image = My.Resources.Resources.Refresh
        Me.RefreshToolStripMenuItem.Name = "RefreshToolStripMenuItem"
        Me.RefreshToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.F5
        Me.RefreshToolStripMenuItem.Size = New System.Drawing.Size(201, 22)
        Me.RefreshToolStripMenuItem.Text = "Refresh"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(198, 6)
        '
        'BackToolStripMenuItem
        '
        Me.BackToolStripMenuItem.Image = My.Resources.Resources.NavBack
        Me.BackToolStripMenuItem.Name = "BackToolStripMenuItem"
        Me.BackToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.Left), System.Windows.Forms.Keys)
        Me.BackToolStripMenuItem.Size = New System.Drawing.Size(201, 22)
        Me.BackToolStripMenuItem.Text = "Back"
        '
        'ForwardToolStripMenuItem
        '
        Me.ForwardToolStripMenuItem.Image = My.Resources.Resources.NavForward
        Me.ForwardToolStripMenuItem.Name = "ForwardToolStripMenuItem"
        Me.ForwardToolStripMenuItem.ShortcutKeys = CType(((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.Right) _
                    Or System.Windows.Forms.Keys.Space), System.Windows.Forms.Keys)
        Me.ForwardToolStripMenuItem.Size = New System.Drawing.Size(201, 22)
        Me.ForwardToolStripMenuItem.Text = "Forward"
        '
        'GoToParentToolStripMenuItem
        '
        Me.GoToParentToolStripMenuItem.Image = My.Resources.Resources.GoToParentFolder
        Me.GoToParentToolStripMenuItem.Name = "GoToParentToolStripMenuItem"
        Me.GoToParentToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.Up), System.Windows.Forms.Keys)
        Me.GoToParentToolStripMenuItem.Size = New System.Drawing.Size(201, 22)
        Me.GoToParentToolStripMenuItem.Text = "Go To Parent"
        '
        'GoToHomeToolStripMenuItem
        '
        Me.GoToHomeToolStripMenuItem.Image = My.Resources.Resources.Home
        Me.GoToHomeToolStripMenuItem.Name = "GoToHomeToolStripMenuItem"
        Me.GoToHomeToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.Home), System.Windows.Forms.Keys)
        Me.GoToHomeToolStripMenuItem.Size = New System.Drawing.Size(201, 22)
        Me.GoToHomeToolStripMenuItem.Text = "Go To Home"
        '
        'ToolStripSeparator12
        '
        Me.ToolStripSeparator12.Name = "ToolStripSeparator12"
        Me.ToolStripSeparator12.Size = New System.Drawing.Size(198, 6)
        '
        'LargeIconToolStripMenuItem1
        '
        Me.LargeIconToolStripMenuItem1.Name = "LargeIconToolStripMenuItem1"
        Me.LargeIconToolStripMenuItem1.Size = New System.Drawing.Size(201, 22)
        Me.LargeIconToolStripMenuItem1.Text = "Large Icon"
        '
        'SmallIconToolStripMenuItem1
        '
        Me.SmallIconToolStripMenuItem1.Name = "SmallIconToolStripMenuItem1"
        Me.SmallIconToolStripMenuItem1.Size = New System.Drawing.Size(201, 22)
        Me.SmallIconToolStripMenuItem1.Text = "Small Icon"
        '
        'ListToolStripMenuItem1
        '
        Me.ListToolStripMenuItem1.Name = "ListToolStripMenuItem1"
        Me.ListToolStripMenuItem1.Size = New System.Drawing.Size(201, 22)
        Me.ListToolStripMenuItem1.Text = "List"
        '
        'TileToolStripMenuItem1
        '
        Me.TileToolStripMenuItem1.Name = "TileToolStripMenuItem1"
        Me.TileToolStripMenuItem1.Size = New System.Drawing.Size(201, 22)
        Me.TileToolStripMenuItem1.Text = "Tile"
        '
        'DetailToolStripMenuItem1
        '
        Me.DetailToolStripMenuItem1.Name = "DetailToolStripMenuItem1"
        Me.DetailToolStripMenuItem1.Size = New System.Drawing.Size(201, 22)
        Me.DetailToolStripMenuItem1.Text = "Detail"
        '
        'ToolStripSeparator22
        '
        Me.ToolStripSeparator22.Name = "ToolStripSeparator22"
        Me.ToolStripSeparator22.Size = New System.Drawing.Size(198, 6)
        '
        'AutoColumnWidthToolStripMenuItem1
        '
        Me.AutoColumnWidthToolStripMenuItem1.Name = "AutoColumnWidthToolStripMenuItem1"
        Me.AutoColumnWidthToolStripMenuItem1.Size = New System.Drawing.Size(201, 22)
        Me.AutoColumnWidthToolStripMenuItem1.Text = "Auto Column Width"
        '
        'ToolStripSeparator21
        '
        Me.ToolStripSeparator21.Name = "ToolStripSeparator21"
        Me.ToolStripSeparator21.Size = New System.Drawing.Size(198, 6)
        '
        'SortToolStripMenuItem1
        '
        Me.SortToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SortNameToolStripMenuItem1, SortSizeToolStripMenuItem1, Me.SortLastModifiedDateToolStripMenuItem1, Me.SortCreationDateToolStripMenuItem1, Me.SortStatusToolStripMenuItem1, Me.SortURIToolStripMenuItem1})
        Me.SortToolStripMenuItem1.Name = "SortToolStripMenuItem1"
        Me.SortToolStripMenuItem1.Size = New System.Drawing.Size(201, 22)
        Me.SortToolStripMenuItem1.Text = "Sort"
        '
        'SortNameToolStripMenuItem1
        '
        Me.SortNameToolStripMenuItem1.Name = "SortNameToolStripMenuItem1"
        Me.SortNameToolStripMenuItem1.Size = New System.Drawing.Size(173, 22)
        Me.SortNameToolStripMenuItem1.Text = "Name"
        '
        'SortLastModifiedDateToolStripMenuItem1
        '
        Me.SortLastModifiedDateToolStripMenuItem1.Name = "SortLastModifiedDateToolStripMenuItem1"
        Me.SortLastModifiedDateToolStripMenuItem1.Size = New System.Drawing.Size(173, 22)
        Me.SortLastModifiedDateToolStripMenuItem1.Text = "Last Modified Date"
        '
        'SortCreationDateToolStripMenuItem1
        '
        Me.SortCreationDateToolStripMenuItem1.Name = "SortCreationDateToolStripMenuItem1"
        Me.SortCreationDateToolStripMenuItem1.Size = New System.Drawing.Size(173, 22)
        Me.SortCreationDateToolStripMenuItem1.Text = "Creation Date"
        '
        'SortStatusToolStripMenuItem1
        '
        Me.SortStatusToolStripMenuItem1.Name = "SortStatusToolStripMenuItem1"
        Me.SortStatusToolStripMenuItem1.Size = New System.Drawing.Size(173, 22)
        Me.SortStatusToolStripMenuItem1.Text = "Status"
        '
        'SortURIToolStripMenuItem1
        '
        Me.SortURIToolStripMenuItem1.Name = "SortURIToolStripMenuItem1"
        Me.SortURIToolStripMenuItem1.Size = New System.Drawing.Size(173, 22)
        Me.SortURIToolStripMenuItem1.Text = "URI"
        '
        'GroupToolStripMenuItem1
        '
        Me.GroupToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GroupNoneToolStripMenuItem1, Me.ToolStripSeparator25, Me.GroupNameToolStripMenuItem1, Me.GroupSizeToolStripMenuItem1, Me.GroupTypeToolStripMenuItem1})
        Me.GroupToolStripMenuItem1.Name = "GroupToolStripMenuItem1"
        Me.GroupToolStripMenuItem1.Size = New System.Drawing.Size(201, 22)
        Me.GroupToolStripMenuItem1.Text = "Group"
        '
        'GroupNoneToolStripMenuItem1
        '
        Me.GroupNoneToolStripMenuItem1.Name = "GroupNoneToolStripMenuItem1"
        Me.GroupNoneToolStripMenuItem1.Size = New System.Drawing.Size(105, 22)
        Me.GroupNoneToolStripMenuItem1.Text = "None"
        '
        'ToolStripSeparator25
        '
        Me.ToolStripSeparator25.Name = "ToolStripSeparator25"
        Me.ToolStripSeparator25.Size = New System.Drawing.Size(102, 6)
        '
        'GroupNameToolStripMenuItem1
        '
        Me.GroupNameToolStripMenuItem1.Name = "GroupNameToolStripMenuItem1"
        Me.GroupNameToolStripMenuItem1.Size = New System.Drawing.Size(105, 22)
        Me.GroupNameToolStripMenuItem1.Text = "Name"
        '
        'GroupSizeToolStripMenuItem1
        '
        Me.GroupSizeToolStripMenuItem1.Name = "GroupSizeToolStripMenuItem1"
        Me.GroupSizeToolStripMenuItem1.Size = New System.Drawing.Size(105, 22)
        Me.GroupSizeToolStripMenuItem1.Text = "Size"
        '
        'GroupTypeToolStripMenuItem1
        '
        Me.GroupTypeToolStripMenuItem1.Name = "GroupTypeToolStripMenuItem1"
        Me.GroupTypeToolStripMenuItem1.Size = New System.Drawing.Size(105, 22)
        Me.GroupTypeToolStripMenuItem1.Text = "Type"
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(198, 6)
        '
        'LogToolStripMenuItem
        '
        Me.LogToolStripMenuItem.Name = "LogToolStripMenuItem"
        Me.LogToolStripMenuItem.Size = New System.Drawing.Size(201, 22)
        Me.LogToolStripMenuItem.Text = "Log"
        '
        'StatusBarToolStripMenuItem
        '
        Me.StatusBarToolStripMenuItem.Name = "StatusBarToolStripMenuItem"
        Me.StatusBarToolStripMenuItem.Size = New System.Drawing.Size(201, 22)
        Me.StatusBarToolStripMenuItem.Text = "Status Bar"
        '
        'ToolToolStripMenuItem
        '
        Me.ToolToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LogToFileToolStripMenuItem, Me.TestToolStripMenuItem, Me.ToolStripSeparator3, Me.EnableWebDAVServerToolStripMenuItem, Me.ToolStripSeparator4, Me.SettingToolStripMenuItem})
        Me.ToolToolStripMenuItem.Name = "ToolToolStripMenuItem"
        Me.ToolToolStripMenuItem.Size = New System.Drawing.Size(41, 20)
        Me.ToolToolStripMenuItem.Text = "Tool"
        '
        'LogToFileToolStripMenuItem
        '
        Me.LogToFileToolStripMenuItem.Name = "LogToFileToolStripMenuItem"
        Me.LogToFileToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.LogToFileToolStripMenuItem.Text = "Log to File"
        '
        'TestToolStripMenuItem
        '
        Me.TestToolStripMenuItem.Name = "TestToolStripMenuItem"
        Me.TestToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.TestToolStripMenuItem.Text = "Test"
        Me.TestToolStripMenuItem.Visible = False
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(191, 6)
        '
        'EnableWebDAVServerToolStripMenuItem
        '
        Me.EnableWebDAVServerToolStripMenuItem.Name = "EnableWebDAVServerToolStripMenuItem"
        Me.EnableWebDAVServerToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.EnableWebDAVServerToolStripMenuItem.Text = "Enable WebDAV Server"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(191, 6)
        '
        'SettingToolStripMenuItem
        '
        Me.SettingToolStripMenuItem.Name = "SettingToolStripMenuItem"
        Me.SettingToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.SettingToolStripMenuItem.Text = "Setting"
        '
        'NewVersionToolStripMenuItem
        '
        Me.NewVersionToolStripMenuItem.ForeColor = System.Drawing.Color.Red
        Me.NewVersionToolStripMenuItem.Name = "NewVersionToolStripMenuItem"
        Me.NewVersionToolStripMenuItem.Size = New System.Drawing.Size(84, 20)
        Me.NewVersionToolStripMenuItem.Text = "New Version"
        Me.NewVersionToolStripMenuItem.Visible = False
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Multiselect = True
        Me.OpenFileDialog1.SupportMultiDottedExtensions = True
        '
        'ExpandToolStrip1
        '
        Me.ExpandToolStrip1.Dock = System.Windows.Forms.DockStyle.None
        Me.ExpandToolStrip1.ExpandItem = Me.UriToolStripTextBox
        Me.ExpandToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FaviconToolStripButton, Me.SecureToolStripLabel, Me.UriToolStripTextBox, Me.ToolStripGoButton, Me.ToolStripSeparator13, Me.SearchToolStripTextBox, Me.SearchToolStripButton})
        Me.ExpandToolStrip1.Location = New System.Drawing.Point(0, 49)
        Me.ExpandToolStrip1.Name = "ExpandToolStrip1"
        Me.ExpandToolStrip1.Size = New System.Drawing.Size(456, 25)
        Me.ExpandToolStrip1.Stretch = True
        Me.ExpandToolStrip1.TabIndex = 2
        Me.ExpandToolStrip1.Text = "ExpandToolStrip1"
        '
        'UriToolStripTextBox
        '
        Me.UriToolStripTextBox.AutoToolTip = True
        Me.UriToolStripTextBox.Name = "UriToolStripTextBox"
        Me.UriToolStripTextBox.Size = New System.Drawing.Size(200, 25)
        Me.UriToolStripTextBox.ToolTipText = "Address"
        '
        'FaviconToolStripButton
        '
        Me.FaviconToolStripButton.Name = "FaviconToolStripButton"
        Me.FaviconToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.FaviconToolStripButton.ToolTipText = "To Home"
        '
        'SecureToolStripLabel
        '
        Me.SecureToolStripLabel.AutoSize = False
        Me.SecureToolStripLabel.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.SecureToolStripLabel.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.SecureToolStripLabel.Name = "SecureToolStripLabel"
        Me.SecureToolStripLabel.Size = New System.Drawing.Size(23, 22)
        '
        'ToolStripGoButton
        '
        Me.ToolStripGoButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripGoButton.Image = My.Resources.Resources.Go
        Me.ToolStripGoButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripGoButton.Name = "ToolStripGoButton"
        Me.ToolStripGoButton.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.ToolStripGoButton.RightToLeftAutoMirrorImage = True
        Me.ToolStripGoButton.Size = New System.Drawing.Size(23, 22)
        Me.ToolStripGoButton.Text = "Go"
        '
        'ToolStripSeparator13
        '
        Me.ToolStripSeparator13.Name = "ToolStripSeparator13"
        Me.ToolStripSeparator13.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.ToolStripSeparator13.Size = New System.Drawing.Size(6, 25)
        '
        'SearchToolStripTextBox
        '
        Me.SearchToolStripTextBox.AutoToolTip = True
        Me.SearchToolStripTextBox.Name = "SearchToolStripTextBox"
        Me.SearchToolStripTextBox.Size = New System.Drawing.Size(100, 25)
        Me.SearchToolStripTextBox.ToolTipText = resources.GetString("SearchToolStripTextBox.ToolTipText")
        '
        'SearchToolStripButton
        '
        Me.SearchToolStripButton.BackColor = System.Drawing.SystemColors.Window
        Me.SearchToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.SearchToolStripButton.Enabled = False
        Me.SearchToolStripButton.Image = My.Resources.Resources.CrossHS
        Me.SearchToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SearchToolStripButton.Name = "SearchToolStripButton"
        Me.SearchToolStripButton.Size = New System.Drawing.Size(23, 22)
        '
        'ToolStripContainer1.BottomToolStripPanel
        '
        Me.ToolStripContainer1.BottomToolStripPanel.Controls.Add(Me.StatusStrip1)
        '
        'ToolStripContainer1.ContentPanel
        '
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.SplitContainer1)
        Me.ToolStripContainer1.ContentPanel.Size = New System.Drawing.Size(456, 187)
        '
        'ToolStripContainer1
        '
        Me.ToolStripContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolStripContainer1.LeftToolStripPanelVisible = False
        Me.ToolStripContainer1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStripContainer1.Name = "ToolStripContainer1"
        Me.ToolStripContainer1.RightToolStripPanelVisible = False
        Me.ToolStripContainer1.Size = New System.Drawing.Size(456, 283)
        Me.ToolStripContainer1.TabIndex = 4
        Me.ToolStripContainer1.Text = "ToolStripContainer1"
        '
        'ToolStripContainer1.TopToolStripPanel
        '
        Me.ToolStripContainer1.TopToolStripPanel.Controls.Add(Me.MenuStrip1)
        Me.ToolStripContainer1.TopToolStripPanel.Controls.Add(Me.ToolStrip1)
        Me.ToolStripContainer1.TopToolStripPanel.Controls.Add(Me.ExpandToolStrip1)
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Dock = System.Windows.Forms.DockStyle.None
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TotalToolStrip, Me.ShownToolStrip, Me.SelectedToolStrip})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 0)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(456, 22)
        Me.StatusStrip1.TabIndex = 0
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'TotalToolStrip
        '
        Me.TotalToolStrip.Name = "TotalToolStrip"
        Me.TotalToolStrip.Size = New System.Drawing.Size(63, 17)
        Me.TotalToolStrip.Text = "total - files"
        '
        'ShownToolStrip
        '
        Me.ShownToolStrip.Name = "ShownToolStrip"
        Me.ShownToolStrip.Size = New System.Drawing.Size(50, 17)
        Me.ShownToolStrip.Text = "- shown"
        '
        'SelectedToolStrip
        '
        Me.SelectedToolStrip.Name = "SelectedToolStrip"
        Me.SelectedToolStrip.Size = New System.Drawing.Size(82, 17)
        Me.SelectedToolStrip.Text = "- files selected"
        '
        'DavServer1
        '
        Me.DavServer1.IpAddress = Nothing
        Me.DavServer1.ServerName = ""
        Me.DavServer1.ServerPort = 0
        Me.DavServer1.Setting = Nothing
        '
        'MainForm
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(456, 283)
        Me.Controls.Add(Me.ToolStripContainer1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MinimumSize = New System.Drawing.Size(364, 300)
        Me.Name = "MainForm"
        Me.Text = "CarotDAV"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ExpandToolStrip1.ResumeLayout(False)
        Me.ExpandToolStrip1.PerformLayout()
        Me.ToolStripContainer1.BottomToolStripPanel.ResumeLayout(False)
        Me.ToolStripContainer1.BottomToolStripPanel.PerformLayout()
        Me.ToolStripContainer1.ContentPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.PerformLayout()
        Me.ToolStripContainer1.ResumeLayout(False)
        Me.ToolStripContainer1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
