' Builds the main window's startup and shutdown path and the per-connection setup it triggers.
' Construction does one-time process setup for the first form only, such as the taskbar identity,
' the log path and loading the file systems. Load reads the settings, with a master-password
' prompt if needed, then restores the list view layout and picks a command-line connection, which
' Shown then opens. Connect creates a client, shows the target and starts a background favicon
' download. When that download completes, the icon is saved, the setting is stored and the
' recent-items list is updated.
Imports System.ComponentModel
Imports System.IO

Imports Valrador.Fs

Partial Public Class MainForm
    Inherits Form


#Region "const"

    Public Shared ReadOnly pSizeGroupList As String() = New String() {"0-10 kiB", "10-100 kiB", "100 kiB - 1 MiB", "1-16 MiB", "16-128 MiB", "> 128 MiB", "Other"}
    Public Shared ReadOnly pNameGroupList As String() = New String() {"0-9", "A-H", "I-P", "Q-Z", "Other"}

    ''' <summary>
    ''' The order matters: Load adds the columns in this order, column 3 ("Size") is right-aligned
    ''' by index, and the saved ColumnIndexs and ColumnWidth arrays are read per position in this
    ''' list.
    ''' </summary>
    Public Shared ReadOnly ResourceListViewColumnNames As String() = New String() {"Name", "URL", "State", "Size", "Last Modified", "Creation"}

    Private Shared sEncryptedColor As Color = Color.Empty

    ''' <summary>
    ''' Read lazily from the current user's registry; once a non-empty color has been stored, later
    ''' calls return it without reading the registry again.
    ''' </summary>
    Public Shared ReadOnly Property EncryptedColor() As Color
        Get
            If sEncryptedColor = Color.Empty Then
                Try
                    Dim key As Microsoft.Win32.RegistryKey
                    key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer", False)
                    If key IsNot Nothing Then
                        Dim vals As Byte() = DirectCast(key.GetValue("AltEncryptionColor", New Byte() {&H0, &H80, &H40, &H0}), Byte())
                        ' The stored bytes map as red, green, blue from the first three and alpha
                        ' from the fourth; a value that is not a byte array, or has fewer than
                        ' four bytes, throws and is ignored here.
                        sEncryptedColor = Color.FromArgb(vals(3), vals(0), vals(1), vals(2))
                    End If
                Catch ex As Exception

                End Try
                ' Reached when the key is missing or reading it failed, so the property falls back
                ' to a fixed RGB color.
                If sEncryptedColor = Color.Empty Then
                    sEncryptedColor = Color.FromArgb(&H0, &H80, &H40)
                End If
            End If
            Return sEncryptedColor
        End Get
    End Property

    Private Shared sCompressedColor As Color = Color.Empty
    ''' <summary>
    ''' Works the same way as EncryptedColor, but reads the "AltColor" value and has its own
    ''' fallback color.
    ''' </summary>
    Public Shared ReadOnly Property CompressedColor() As Color
        Get
            If sCompressedColor = Color.Empty Then
                Try
                    Dim key As Microsoft.Win32.RegistryKey
                    key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer", False)
                    If key IsNot Nothing Then
                        Dim vals As Byte() = DirectCast(key.GetValue("AltColor", New Byte() {&H0, &H0, &HFF, &H0}), Byte())
                        sCompressedColor = Color.FromArgb(vals(3), vals(0), vals(1), vals(2))
                    End If
                Catch ex As Exception

                End Try
                If sCompressedColor = Color.Empty Then
                    sCompressedColor = Color.FromArgb(&H0, &H0, &HFF)
                End If
            End If
            Return sCompressedColor
        End Get
    End Property

    Public Shared ReadOnly SplitColor As Color = Color.DarkRed
    Public Shared ReadOnly MinorColor As Color = Color.Gray

    ''' <summary>
    ''' WithEvents lets the Handles clauses below follow whichever worker this field holds, so
    ''' assigning a new worker moves the DoWork and RunWorkerCompleted handlers to it.
    ''' </summary>
    Private WithEvents pFaviconDownloadWorker As BackgroundWorker

    Private WithEvents pVersionChecker As BackgroundWorker

    ''' <summary>
    ''' Created fresh on each Load; the favicon download reads through it with OpenRead.
    ''' </summary>
    Private WithEvents pCache As CacheManager


    ' メイン フォームの数
    Private Shared MainFormCounter As Integer = 0

#End Region

#Region "message"

    ''' <summary>
    ''' Records when the shell's taskbar-button-created message arrives, then passes every message
    ''' on to the base handler unchanged.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If (m.Msg = TaskbarManager.TaskbarButtonCreatedMessage) Then
            pTaskbarButtonCreated = True
        End If
        MyBase.WndProc(m)
    End Sub

    Public ReadOnly Property TaskbarButtonCreated() As Boolean
        Get
            Return pTaskbarButtonCreated
        End Get
    End Property
#End Region

#Region "member variable"
    '---------------------------------------------------------------------------------
    ' member variable
    '---------------------------------------------------------------------------------

    ' 現在の接続設定
    Public ReadOnly Property CurrentConnectionSetting() As ConnectionSettingBase
        Get
            Return pCurrentConnectionSetting
        End Get
    End Property

    ' サーバからのファイル一覧
    Private pCurrentResourceInfoList As New List(Of ResourceInfo)

    ' 現在フォーカスがあるリソースid
    Public ReadOnly Property CurrentId() As ResourceId
        Get
            ' Nothing when no resource is loaded; IsConnected relies on this.
            If CurrentInfo Is Nothing Then Return Nothing
            Return CurrentInfo.Id
        End Get
    End Property
    ''' <summary>
    ''' The first entry of the server list is treated as the resource that has focus.
    ''' </summary>
    Public ReadOnly Property CurrentInfo() As ResourceInfo
        Get
            If (pCurrentResourceInfoList.Count <= 0) Then Return Nothing
            Return pCurrentResourceInfoList(0)
        End Get
    End Property
    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return CurrentId IsNot Nothing
        End Get
    End Property

    ' このフォームで作成したデータオブジェクト
    Private pDataObjectList As New List(Of CarotDAVDataObject)

    ' 一時的な接続かどうか
    Public ReadOnly Property IsTemporaryConnection() As Boolean
        Get
            Return pIsTemporaryConnection
        End Get
    End Property

    ''' <summary>
    ''' Held as a delegate so the favicon worker thread can pass it to Invoke and write the log line
    ''' on the UI thread.
    ''' </summary>
    Public ReadOnly WriteLineLogHandler As WriteLineLogDel = AddressOf WriteLineLog

    ' タスクバーボタン生成完了
    Private pTaskbarButtonCreated As Boolean = False

    Private RemoteResourceChangedHandler As EventHandler(Of ResourceChangedEventArgs) = AddressOf Cache_RemoteResourceChanged

#End Region

#Region "member function"
    '---------------------------------------------------------------------------------
    ' member function
    '---------------------------------------------------------------------------------

    Public Sub New()

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' Only the first form of the process does the one-time setup below.
        MainFormCounter += 1
        If (MainFormCounter = 1) Then ' 1 番目に起動したフォームの時

            ' The shell app ID is the company and product names joined by a dot with all spaces
            ' removed; for example "My Co" and "My App" give "MyCo.MyApp".
            AppUserModelId = (Application.CompanyName + "." + Application.ProductName).Replace(" ", "")

            ' When not portable, the taskbar ID and jump list are registered and the log goes next
            ' to the executable; otherwise the log goes under the roaming application-data folder,
            ' in company and product subfolders.
            If (XmlSettingManager.IsPortable = False) Then
                TaskbarManager.SetAppUserModelID(AppUserModelId)
                TaskbarManager.SetJumpListKnownCategory(AppUserModelId, True)
                LogWriter.LogFilePath = Path.Combine(Application.StartupPath, "log.txt")
            Else
                LogWriter.LogFilePath = String.Join(CStr(Path.DirectorySeparatorChar), {Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Application.CompanyName, Application.ProductName, "log.txt"})
            End If

            TaskbarManager.RegisterTaskbarMessage()

            FsManager.LoadFs()
        End If

    End Sub

    ''' <summary>
    ''' Settings are loaded only once per form, and always before the member resets and layout
    ''' restore below.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' 設定を読み込む
        If (pSetting Is Nothing) Then
            Dim masterPassword As String = Nothing
            ' Loops until the settings load or the user gives up; the first try uses no master
            ' password.
            Do
                Try
                    pSetting = XmlSettingManager.LoadSetting(masterPassword)
                Catch mex As MasterPasswordException
                    Dim form As New MasterPasswordInputForm
                    ' The prompt shows the password as invalid only when a non-empty password has
                    ' already been tried and rejected.
                    form.PasswordInvalid = (String.IsNullOrEmpty(masterPassword) = False)
                    Dim res As DialogResult = form.ShowDialog()
                    If (res = Windows.Forms.DialogResult.OK) Then
                        masterPassword = form.MasterPassword
                        Continue Do
                    ElseIf (res = Windows.Forms.DialogResult.Ignore) Then
                        ' Ignore continues with new default settings and does not retry the load.
                        pSetting = New WebDAVClientSetting
                    Else
                        Environment.Exit(1)
                    End If
                Catch ex As Exception
                    ' Retry clears any entered password, so the next attempt starts again without
                    ' one; Abort ends the process with exit code 1.
                    Dim dr As DialogResult = MessageBox.Show("Error occurred during loading settings." + vbCrLf + ex.Message, "Error", MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Error)
                    If (dr = Windows.Forms.DialogResult.Retry) Then
                        masterPassword = Nothing
                        Continue Do
                    ElseIf (dr = Windows.Forms.DialogResult.Ignore) Then
                        pSetting = New WebDAVClientSetting
                    Else
                        Environment.Exit(1)
                    End If
                End Try

                ' Reached after a successful load or after Ignore.
                Exit Do
            Loop
        End If

        ' メンバー初期化
        pCurrentConnectionSetting = Nothing
        ' Resets connection state so the form starts disconnected; the history node starts as
        ' Nothing because the new list is empty.
        pFs = Nothing
        pCurrentResourceInfoList.Clear()
        pCache = New CacheManager
        pUriHistory = New LinkedList(Of HistoryNode)
        pCurrentHistoryNode = pUriHistory.First
        pDownForms = New Dictionary(Of ConnectionSettingBase, UpDownForm)
        pUpForms = New Dictionary(Of ConnectionSettingBase, UpDownForm)
        pPropertyForms = New List(Of PropertyForm)

        ' 画面上の設定をしておく
        Me.Size = pSetting.FormSize
        ' Windows raises a size below MinimumSize (as the empty size of new settings) to it; Mono does not.
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Me.Size = New Size(Math.Max(Me.Width, MinimumSize.Width), Math.Max(Me.Height, MinimumSize.Height))

        ' ステータスバーの表示
        StatusBarChange(pSetting.ShowStatusBar)

        ' ログビューの表示
        LogViewChange(pSetting.ShowLogWindow)

        ' ログファイル
        FileLoggingChange(pSetting.EnableFileLogging)

        ' フォームが IDLE に入った時の処理
        AddHandler Application.Idle, AddressOf Application_Idle

        ' ImageList の初期化
        InitImageList()

        ' A first command-line argument that matches a connection name picks it as the boot
        ' connection, and the first match wins; Shown connects to it after the window appears.
        If (MainFormCounter = 1) Then
            ' デフォルト接続先判定
            Dim args = Environment.GetCommandLineArgs
            If (args.Length >= 2) Then
                For i As Integer = 0 To pSetting.ConnectionSettings.Count - 1
                    If args(1) = pSetting.ConnectionSettings(i).Name Then
                        Me.BootConnection = pSetting.ConnectionSettings(i)
                        Exit For
                    End If
                Next
            End If
        End If

        Me.Icon = My.Resources.CarotDAV

        ResourceListView.BeginUpdate()
        ResourceListView.AutoArrange = True
        For i As Integer = 0 To ResourceListViewColumnNames.Length - 1
            ResourceListView.Columns.Add(ResourceListViewColumnNames(i))
        Next
        ' Index 3 is the "Size" column.
        ResourceListView.Columns(3).TextAlign = HorizontalAlignment.Right

        'ソートなどして復元
        Dim layoutValid As Boolean = False

        ResourceListView.View = View.Details
        ' The saved layout is used only when both saved arrays have exactly one entry per column.
        If pSetting.ColumnIndexs.Length = ResourceListView.Columns.Count AndAlso pSetting.ColumnWidth.Length = ResourceListView.Columns.Count Then

            Dim list As New List(Of Integer)
            For i As Integer = 0 To ResourceListView.Columns.Count - 1
                list.Add(i)
            Next

            ' layoutValid ends True only when the stored layout is usable: both arrays have one
            ' entry per column and ColumnIndexs is a permutation of 0 to n-1. For six columns
            ' {0,2,1,3,4,5} passes; {0,0,1,2,3,4} fails at the repeated 0.
            layoutValid = True
            For i As Integer = 0 To ResourceListView.Columns.Count - 1
                If (list.Contains(pSetting.ColumnIndexs(i))) Then
                    list.Remove(pSetting.ColumnIndexs(i))
                Else
                    layoutValid = False
                    Exit For
                End If
                ' Negative saved widths are clamped to zero.
                If pSetting.ColumnWidth(i) < 0 Then
                    pSetting.ColumnWidth(i) = 0
                End If
            Next

        End If

        ' The fallback gives the natural column order and a width of 50 for each column; the new
        ' arrays replace the saved ones, so they are persisted later.
        If Not layoutValid Then

            ReDim pSetting.ColumnIndexs(ResourceListView.Columns.Count - 1)
            ReDim pSetting.ColumnWidth(ResourceListView.Columns.Count - 1)

            For i As Integer = 0 To ResourceListView.Columns.Count - 1
                pSetting.ColumnIndexs(i) = i
                pSetting.ColumnWidth(i) = 50
            Next

        End If

        ' Applies the saved display order and widths to each column by its index in
        ' ResourceListViewColumnNames.
        For i As Integer = 0 To ResourceListView.Columns.Count - 1
            ResourceListView.Columns(i).DisplayIndex = pSetting.ColumnIndexs(i)
            ResourceListView.Columns(i).Width = pSetting.ColumnWidth(i)
        Next

        For i As Integer = 0 To ResourceListView.Columns.Count - 1
            ResourceListView.Columns(i).DisplayIndex = pSetting.ColumnIndexs(i)
            ResourceListView.Columns(i).Width = pSetting.ColumnWidth(i)
        Next
        ' The saved sort string sets up the comparer, so the earlier sort order is restored.
        ResourceListView.ListViewItemSorter = New ResourceListViewItemComparer(pSetting.SortString)
        ResourceListView.EndUpdate()

        CreateAddNewSettingMenu()
        UpdateResourceListViewItem(Nothing, Nothing)

        UpdateImageList()

        ' 設定項目を表示しておく
        ShowConnectionSettings(Nothing, Nothing, True)

        ' Window の更新
        UpdateWindow()

        ' 背景画像読み込み
        LoadBackgroundImage()

        ' バージョンチェック
        VersionCheck()
        TestToolStripMenuItem.Visible = False

    End Sub

    ''' <summary>
    ''' Connecting here rather than in Load lets the window be visible while the first listing
    ''' loads; a boot connection is opened as non-temporary.
    ''' </summary>
    Private Sub MainForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown

        If (BootConnection IsNot Nothing) Then
            Connect(BootConnection, False)
        End If

        ' Only the first form can auto-start the DAV server.
        If (pSetting.AutoEnableDAVServer AndAlso MainFormCounter = 1) Then
            EnableDAVServer()
        End If

    End Sub

    Private Sub MainForm_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        ' The size is kept in the settings and reaches the file through SaveCurrentSetting when
        ' the form closes.
        pSetting.FormSize = Me.Size
    End Sub

    ''' <summary>
    ''' Each Try step can refuse, and each refusal cancels the close before anything is saved or
    ''' unhooked, so the user can go back to the form.
    ''' </summary>
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' フォームを閉じようとしている時の最後の SaveSetting
        ' 何かのタイミングで、一度 SaveSetting したとしても、
        ' その後 SaveSetting しないと、
        ' ユーザーの操作による内容はファイルに保存されない

        If Not TryClosePropertyForms() Then
            e.Cancel = True
            Exit Sub
        End If
        If Not TryCloseUpDownForms() Then
            e.Cancel = True
            Exit Sub
        End If
        If Not TryDisconnectOLE() Then
            e.Cancel = True
            Exit Sub
        End If

        SaveCurrentSetting()

        ' イベントハンドラの削除
        ' 正しく削除されないと、メモリーリークする
        RemoveHandler Application.Idle, AddressOf Application_Idle

        ' WebDAVServer終了
        DisableDAVServer()

    End Sub

    ''' <summary>
    ''' Each file-system type gets three separate menu items for the context menu, the main menu and
    ''' the toolbar dropdown, because a ToolStripItem can belong to only one owner at a time.
    ''' </summary>
    Private Sub CreateAddNewSettingMenu()
        Dim list = FsManager.GetFsNameAndType()

        Dim handler As New EventHandler(AddressOf AddNewSettingToolStripMenuItem_Click)

        For index As Integer = 0 To list.Length - 1
            Try
                Dim toolstripItem1 As New ToolStripMenuItem(list(index).Name)
                ' The shared click handler reads the type from Tag to know which kind of setting
                ' to create.
                toolstripItem1.Tag = list(index).Type
                Using icon As New Icon(FsManager.GetDefaultFavicon(list(index).Type), 16, 16)
                    toolstripItem1.Image = icon.ToBitmap()
                End Using
                AddHandler toolstripItem1.Click, handler
                NewConnectionContextMenuItem.DropDownItems.Add(toolstripItem1)
                Dim toolstripItem2 As New ToolStripMenuItem(list(index).Name)
                toolstripItem2.Tag = list(index).Type
                Using icon As New Icon(FsManager.GetDefaultFavicon(list(index).Type), 16, 16)
                    toolstripItem2.Image = icon.ToBitmap()
                End Using
                AddHandler toolstripItem2.Click, handler
                NewConnectionToolStripMenuItem.DropDownItems.Add(toolstripItem2)
                Dim toolstripItem3 As New ToolStripMenuItem(list(index).Name)
                toolstripItem3.Tag = list(index).Type
                Using icon As New Icon(FsManager.GetDefaultFavicon(list(index).Type), 16, 16)
                    toolstripItem3.Image = icon.ToBitmap()
                End Using
                AddHandler toolstripItem3.Click, handler
                NewConnectionToolStripDropDownButton.DropDownItems.Add(toolstripItem3)
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Drops any current connection first, so only one client per form is active.
    ''' </summary>
    Private Sub Connect(ByVal cs As ConnectionSettingBase, ByVal istemporary As Boolean)

        InnerDisconnect()

        pCurrentConnectionSetting = cs
        pIsTemporaryConnection = istemporary

        If (istemporary) Then
            ' Temporary connections have no meaningful name, so the title shows the target URI
            ' instead.
            Me.Text = Application.ProductName & " - " & cs.TargetUri.ToString
        Else
            Me.Text = Application.ProductName & " - " & Me.CurrentConnectionSetting.Name
        End If

        ' favicon の更新
        UpdateFavicon()

        ' クライアントの生成
        pFs = CurrentConnectionSetting.GetClient()
        pFs.GroupName = GroupNameMain

        ' ログの追加
        AddHandler pFs.LogMessage, AddressOf Client_OnMessage

        ' ターゲットユーリに切り替え
        Dim success As Boolean = ShowEntriesByUri(CurrentConnectionSetting.TargetUri, False)

        ' When the first listing fails, the form goes back to the disconnected state and title,
        ' and no favicon download starts.
        If (success = False) Then
            InnerDisconnect()
            Me.Text = Application.ProductName
            UpdateClipBoard()
            UpdateWindow()
            Exit Sub
        End If

        UpdateClipBoard()

        ' favicon のダウンロード
        StartDownloadFavicon()

    End Sub

    ''' <summary>
    ''' A URI with the same authority as the current resource is browsed inside the current
    ''' connection; any other URI gets a new temporary connection when a file-system type accepts
    ''' it.
    ''' </summary>
    Private Sub GoToUri(ByVal target As Uri)

        If (Me.IsConnected) Then
            If (UriUtil.GetAuthority(target) = UriUtil.GetAuthority(Me.CurrentId.Uri)) Then
                ShowEntriesByUri(target, False)
                Exit Sub
            End If
        End If

        Dim cs As ConnectionSettingBase = Nothing
        If (FsManager.TryCreate(target, cs)) Then
            Connect(cs, True)
            Exit Sub
        End If

        MessageBox.Show("unsupported uri", "error", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    ''' <summary>
    ''' Disposes the old toolbar image before replacing it; with no connection the image is cleared.
    ''' </summary>
    Private Sub UpdateFavicon()
        If (Me.CurrentConnectionSetting IsNot Nothing) Then
            Using orgicon As Icon = GetFavicon(Me.CurrentConnectionSetting)
                If (orgicon IsNot Nothing) Then
                    If (FaviconToolStripButton.Image IsNot Nothing) Then
                        FaviconToolStripButton.Image.Dispose()
                    End If
                    ' Scaled to 16x16 and converted to a bitmap, because the toolbar button takes
                    ' an Image.
                    Using icon = New Icon(orgicon, 16, 16)
                        FaviconToolStripButton.Image = icon.ToBitmap()
                    End Using
                End If
            End Using
        Else
            If (FaviconToolStripButton.Image IsNot Nothing) Then FaviconToolStripButton.Image.Dispose()
            FaviconToolStripButton.Image = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Uses the downloaded favicon file when the setting names one that exists; a missing name, a
    ''' missing file or a load error falls back to the default icon for the setting's type.
    ''' </summary>
    Public Shared Function GetFavicon(ByVal cs As ConnectionSettingBase) As Icon
        Try
            If (String.IsNullOrEmpty(cs.FaviconName) = False) Then
                Dim faviconpath As String = Path.Combine(XmlSettingManager.FaviconFolder, cs.FaviconName)
                If (File.Exists(faviconpath)) Then
                    Return New Icon(faviconpath, 16, 16)
                End If
            End If
        Catch ex As Exception
        End Try
        Return FsManager.GetDefaultFavicon(cs.GetType)
    End Function
    ''' <summary>
    ''' Uses the same lookup as GetFavicon but returns a path; the recent-items entry uses this path
    ''' as its icon.
    ''' </summary>
    Private Shared Function GetFaviconPath(ByVal cs As ConnectionSettingBase) As String
        If (String.IsNullOrEmpty(cs.FaviconName) = False) Then
            Dim faviconpath As String = Path.Combine(XmlSettingManager.FaviconFolder, cs.FaviconName)
            If (File.Exists(faviconpath)) Then
                Return faviconpath
            End If
        End If
        Return FsManager.GetDefaultFaviconPath(cs.GetType)
    End Function

    ''' <summary>
    ''' Cancels any running download, then starts a new worker with its own client so the download
    ''' does not share pFs.
    ''' </summary>
    Private Sub StartDownloadFavicon()
        If (pFaviconDownloadWorker IsNot Nothing) Then pFaviconDownloadWorker.CancelAsync()
        pFaviconDownloadWorker = New BackgroundWorker
        pFaviconDownloadWorker.WorkerSupportsCancellation = True
        Dim fs = Me.CurrentConnectionSetting.GetClient
        AddHandler fs.LogMessage, AddressOf Client_OnMessage
        fs.GroupName = GroupNameMain
        ' The argument array holds the client, the setting and the temporary flag; DoWork copies
        ' them into its result.
        pFaviconDownloadWorker.RunWorkerAsync(New Object() {fs, Me.CurrentConnectionSetting, Me.pIsTemporaryConnection})
    End Sub
    Private Sub pFaviconDownloadWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles pFaviconDownloadWorker.DoWork
        Dim worker As BackgroundWorker = DirectCast(sender, BackgroundWorker)
        Dim arg() As Object = DirectCast(e.Argument, Object())

        Dim fs As FsBase = DirectCast(arg(0), FsBase)
        Dim cs As ConnectionSettingBase = DirectCast(arg(1), ConnectionSettingBase)
        ' The result array holds the client, the setting, the temporary flag, and the icon bytes
        ' in slot 3, which stay Nothing unless a download succeeds.
        Dim res() As Object = New Object() {fs, cs, arg(2), Nothing}
        e.Cancel = False
        e.Result = res

        ' Candidates are favicon.ico combined with the target URI, then favicon.ico at the
        ' authority root; when both combine to the same URI it is tried only once.
        Dim targetUri As Uri = cs.TargetUri
        If targetUri Is Nothing Then Exit Sub
        Dim targets As New List(Of Uri)
        targets.Add(UriUtil.CombineName(targetUri, "favicon.ico"))
        Dim rootFaviconUri = UriUtil.CombineName(New Uri(UriUtil.GetAuthority(targetUri)), "favicon.ico")
        If targets.Contains(rootFaviconUri) = False Then
            targets.Add(rootFaviconUri)
        End If

        ' A VB array bound of 4096 gives 4097 bytes per read.
        Dim buffer(4096) As Byte
        Dim totalCount As Integer
        For Each t As Uri In targets

            Try
                Using stream As System.IO.Stream = pCache.OpenRead(fs, t)
                    Using ms As New System.IO.MemoryStream
                        Dim readCount As Integer
                        Do
                            readCount = stream.Read(buffer, 0, buffer.Length)
                            If (readCount <= 0) Then Exit Do
                            ms.Write(buffer, 0, readCount)
                            totalCount += readCount
                            ' Going over MaxFaviconSize throws; the general catch below logs it
                            ' and the loop moves on to the next candidate.
                            If (totalCount >= pSetting.MaxFaviconSize) Then
                                Throw New Exception("Favicon too large")
                            End If
                            ' Cancellation is checked after each chunk; setting e.Cancel makes the
                            ' completion handler return without saving.
                            If (worker.CancellationPending) Then
                                e.Cancel = True
                                Exit Sub
                            End If
                        Loop
                        ms.Position = 0
                        ' Building an Icon from the bytes checks that they parse as an icon; if
                        ' they don't, it throws and the next candidate is tried.
                        Using icon As New Icon(ms)
                        End Using
                        buffer = ms.ToArray
                    End Using
                End Using
                res(3) = buffer
                ' The first candidate that downloads as a valid icon wins.
                Exit For
            Catch rex As RemoteResourceNotFoundException
                ' かえってこない時
            Catch ex As Exception
                Try
                    ' DoWork runs off the UI thread, so the log view is written through Invoke;
                    ' failures there and in the file log are swallowed so logging cannot stop the
                    ' loop.
                    Invoke(WriteLineLogHandler, New Object() {ex.ToString()})
                Catch ex2 As Exception
                End Try
                Try
                    LogWriter.WriteException(ex)
                Catch ex3 As Exception
                End Try
            End Try

        Next

    End Sub
    Private Sub pFaviconDownloadWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles pFaviconDownloadWorker.RunWorkerCompleted
        pFaviconDownloadWorker = Nothing
        ' Returns before reading e.Result, which throws when the work was cancelled or failed, so
        ' no icon is saved and no recent entry is added.
        If e.Cancelled Then Exit Sub
        If e.Error IsNot Nothing Then Exit Sub

        Dim res() As Object = DirectCast(e.Result, Object())
        Dim cs As ConnectionSettingBase = DirectCast(res(1), ConnectionSettingBase)
        Dim istemp As Boolean = DirectCast(res(2), Boolean)
        Dim buffer() As Byte = DirectCast(res(3), Byte())

        If Not buffer Is Nothing Then
            Try
                ' favicon の保存
                Dim rand As New Random
                Dim faviconname As String = cs.FaviconName
                Dim tempPath As String = Nothing

                ' An existing name is reused so the file is overwritten; otherwise the name is a
                ' 14-digit timestamp plus a zero-padded random number from 0 to 9999 (for example
                ' 42 gives "0042") and ".ico".
                If (String.IsNullOrEmpty(faviconname)) Then
                    faviconname = DateTime.Now.ToString("yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture) + rand.Next(0, 10000).ToString("0000", System.Globalization.CultureInfo.InvariantCulture) + ".ico"
                End If
                tempPath = XmlSettingManager.FaviconFolder
                If Not Directory.Exists(tempPath) Then
                    Directory.CreateDirectory(tempPath)
                End If
                tempPath = Path.Combine(tempPath, faviconname)
                Using fs As New System.IO.FileStream(tempPath, FileMode.Create)
                    fs.Write(buffer, 0, buffer.Length)
                End Using
                ' Reloading the written file at 16x16 checks it before the name is stored; on
                ' failure the catch logs "Invalid favicon" and FaviconName keeps its old value.
                Using icon As New Icon(tempPath, 16, 16)
                    icon.ToBitmap.Dispose()
                End Using
                cs.FaviconName = faviconname
                SaveCurrentSetting()
                UpdateFavicon()
            Catch ex As Exception
                LogWriter.WriteMessage("Main Form", "Invalid favicon")
                LogWriter.WriteException(ex)
            End Try
        End If

        ' 最近使ったファイル
        If (XmlSettingManager.IsPortable = False) AndAlso (istemp = False) Then
            Dim arg As String = cs.Name
            ' Names with spaces or quotes are wrapped in quotes so the shell passes them as one
            ' argument, which Load then compares with connection names.
            If (arg.Contains(" ") OrElse arg.Contains("""")) Then
                arg = """" + cs.Name + """"
            End If
            TaskbarManager.AddToRecent(AppUserModelId, Application.ExecutablePath, arg, cs.Name, cs.Name, GetFaviconPath(cs), 0)
        End If

    End Sub

    ''' <summary>
    ''' The worker starts only when version checking is enabled in the settings.
    ''' </summary>
    Private Sub VersionCheck()
        If (pSetting.VersionCheckEnabled) Then
            pVersionChecker = New BackgroundWorker()
            pVersionChecker.RunWorkerAsync()
        End If
    End Sub

#End Region



End Class
