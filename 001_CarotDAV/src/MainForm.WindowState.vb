' Keeps the main window's commands in step with its state and runs the side features hung off it.
' UpdateWindow rebuilds the enabled and visible state of the toolbar, main menu and context menu
' in one of two modes: browsing resources while connected, or listing saved connections.
' Application_Idle runs it only when needUpdateWindow is set, so handlers can request a refresh
' cheaply. The embedded WebDAV server is started and stopped here, and on Windows a drive or web
' folder is mounted for it. pCurrentMountedDrive and pCurrentMappedFolder record what is mounted
' so each is undone once. The context menu gains file-system-specific items between named
' separators on opening and loses them on closing.
Imports System.IO
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Valrador.Fs

Partial Public Class MainForm
	Inherits Form

#Region " Handlers "

	''' <summary>
	''' Every control state is set from scratch on each call, in both branches, so the result
	''' depends only on the current connection, selection, filter, history and file-system
	''' abilities, not on what the previous call left behind.
	''' </summary>
	Private Sub UpdateWindow()
		Dim showCount As Integer, sumCount As Integer
		If Me.IsConnected Then
			sumCount = 0
			' The resource total leaves one entry of the list out: an empty or one-entry list
			' shows 0, and 5 entries show "4 resources".
			If pCurrentResourceInfoList.Count <= 1 Then
				sumCount = 0
			Else
				sumCount = pCurrentResourceInfoList.Count - 1
			End If
			showCount = Me.ResourceListView.Items.Count
			Me.TotalToolStrip.Text = sumCount.ToString() + " resources"

			' The "shown" count appears only while a filter is active, when it can differ from the
			' total.
			Me.ShownToolStrip.Text = If(pCurrentFilter Is Nothing, "", "(" + showCount.ToString() + " shown)")
			Me.SelectAllToolStripMenuItem.Enabled = showCount > 0

			Me.ConnectToolStripButton.Enabled = True
			Me.ConnectToolStripMenuItem.Enabled = True
			Me.GoToParentToolStripMenuItem.Visible = True
			Me.GoToParentContextMenuItem.Visible = True
			' At the root there is no parent, so all three go-to-parent commands are disabled
			' there while staying visible.
			If UriUtil.IsRoot(Me.CurrentId.Uri) Then
				Me.GoToParentToolStripButton.Enabled = False
				Me.GoToParentToolStripMenuItem.Enabled = False
				Me.GoToParentContextMenuItem.Enabled = False
			Else
				Me.GoToParentToolStripButton.Enabled = True
				Me.GoToParentToolStripMenuItem.Enabled = True
				Me.GoToParentContextMenuItem.Enabled = True
			End If
			Me.FaviconToolStripButton.Enabled = True
			Me.GoToHomeToolStripMenuItem.Visible = True
			Me.RefreshToolStripButton.Enabled = True
			Me.RefreshToolStripMenuItem.Enabled = True
			Me.RefreshContextMenuItem.Enabled = True
			' Only what the file system can do is offered: a read-only one (IMAP) gets no new
			' folder, upload or in-place rename.
			Dim canCreate As Boolean = (pFs.Ability And FsAbility.CreateCollection) <> FsAbility.None
			' One Write bit gates both the file upload and the folder upload commands.
			Dim canWrite As Boolean = (pFs.Ability And FsAbility.Write) <> FsAbility.None
			Me.NewFolderToolStripButton.Enabled = canCreate
			Me.NewFolderToolStripMenuItem.Visible = canCreate
			Me.NewFolderToolStripMenuItem.Enabled = canCreate
			Me.NewFolderContextMenuItem.Visible = canCreate
			Me.UploadToolStripButton.Enabled = canWrite
			Me.UploadToolStripMenuItem.Visible = canWrite
			Me.UploadToolStripMenuItem.Enabled = canWrite
			Me.UploadFolderToolStripButton.Enabled = canWrite
			Me.UploadFolderToolStripMenuItem.Visible = canWrite
			Me.UploadFolderToolStripMenuItem.Enabled = canWrite
			' In-place label editing is allowed when either the Rename or the Move bit is set.
			Me.ResourceListView.LabelEdit = (pFs.Ability And (FsAbility.Rename Or FsAbility.Move)) <> FsAbility.None
			Me.DownloadToolStripMenuItem.Visible = True
			Me.DownloadContextMenuItem.Visible = True
			Me.ToolStripMenuSeparatorUpDown.Visible = True
			Me.ContextMenuSeparatorDownload.Visible = True
			Me.TestToolStripMenuItem.Enabled = True

			' Secure shows a lock and a green address box, None shows a warning and a pink box,
			' and any other value hides the label and restores the normal window colour.
			If pFs.LastSecureType = SecureType.Secure Then
				Me.SecureToolStripLabel.Image = My.Resources.Lock
				Me.SecureToolStripLabel.Visible = True
				Me.UriToolStripTextBox.BackColor = Color.PaleGreen
			ElseIf pFs.LastSecureType = SecureType.None Then
				Me.SecureToolStripLabel.Image = My.Resources.Warning
				Me.SecureToolStripLabel.Visible = True
				Me.UriToolStripTextBox.BackColor = Color.Pink
			Else
				Me.SecureToolStripLabel.Visible = False
				Me.SecureToolStripLabel.Image = Nothing
				Me.UriToolStripTextBox.BackColor = SystemColors.Window
			End If

			Me.PasteToolStripMenuItem.Visible = True
			Me.PasteContextMenuItem.Visible = True
			Me.CutToolStripMenuItem.Visible = True
			Me.CutContextMenuItem.Visible = True
			Me.CopyToolStripMenuItem.Visible = True
			Me.CopyContextMenuItem.Visible = True
			Me.CopyResourceNameContextMenuItem.Visible = True
			Me.CopyURIContextMenuItem.Visible = True
			Me.ContextMenuSeparatorCopy.Visible = True

			' With nothing selected, every selection-based command is disabled and the selection
			' text is cleared.
			If Me.ResourceListView.SelectedIndices.Count = 0 Then
				Me.SelectedToolStrip.Text = ""
				Me.DeleteToolStripButton.Enabled = False
				Me.DeleteToolStripMenuItem.Enabled = False
				Me.DeleteContextMenuItem.Enabled = False
				Me.PropertyToolStripButton.Enabled = False
				Me.PropertyToolStripMenuItem.Enabled = False
				Me.PropertyContextMenuItem.Enabled = False
				Me.RenameToolStripMenuItem.Enabled = False
				Me.RenameContextMenuItem.Enabled = False
				Me.DownloadToolStripButton.Enabled = False
				Me.DownloadToolStripMenuItem.Enabled = False
				Me.DownloadContextMenuItem.Enabled = False
				Me.CutToolStripButton.Enabled = False
				Me.CutToolStripMenuItem.Enabled = False
				Me.CutContextMenuItem.Enabled = False
				Me.CopyToolStripButton.Enabled = False
				Me.CopyToolStripMenuItem.Enabled = False
				Me.CopyContextMenuItem.Enabled = False
				Me.CopyResourceNameContextMenuItem.Enabled = False
				Me.CopyURIContextMenuItem.Enabled = False
			Else
				' handle selected item
				Dim canCopy As Boolean = True, canDelete As Boolean = True, canMove As Boolean = True
				' The capability flags start True and are ANDed over every selected item below, so
				' one item lacking a capability disables that command for the whole selection;
				' properties and rename also need exactly one item.
				Dim canProperty As Boolean = Me.ResourceListView.SelectedItems.Count = 1
				Dim canRename As Boolean = Me.ResourceListView.SelectedItems.Count = 1
				Dim resInfo As Valrador.Fs.ResourceInfo
				Dim i As Integer
				Dim filesize As Long = 0
				Dim folderCount As Integer = 0
				Dim fileCount As Integer = 0

				For i = 0 To Me.ResourceListView.SelectedItems.Count - 1
					' The cast expects every list item's Tag to hold a ResourceInfo; a Tag of any
					' other type would throw here.
					resInfo = CType(Me.ResourceListView.SelectedItems(i).Tag, Valrador.Fs.ResourceInfo)

					canCopy = canCopy AndAlso resInfo.CanCopy
					canDelete = canDelete AndAlso resInfo.CanDelete
					canMove = canMove AndAlso resInfo.CanMove
					canRename = canRename AndAlso resInfo.CanRename
					If resInfo.IsCollection Then
						folderCount += 1
					Else
						fileCount += 1
						' Sizes of zero or below are left out of the total, so an unknown size
						' cannot lower it: file sizes 100, -1 and 2048 give 2,148 Bytes.
						If resInfo.Size > 0 Then
							filesize += resInfo.Size
						End If
					End If
				Next

				' The text depends on the mix: 2 folders plus 3 files totalling 1234567 bytes
				' gives "(2 folders and 3 files(1,234,567 Bytes) selected)", while folders alone
				' omit the byte count. Invariant culture keeps the comma grouping whatever the
				' user's locale.
				If folderCount > 0 Then
					If fileCount > 0 Then
						SelectedToolStrip.Text = String.Format(CultureInfo.InvariantCulture, "({0} folders and {1} files({2:#,0} Bytes) selected)", folderCount, fileCount, filesize)
					Else
						SelectedToolStrip.Text = String.Format(CultureInfo.InvariantCulture, "({0} folders selected)", folderCount)
					End If
				ElseIf fileCount > 0 Then
					SelectedToolStrip.Text = String.Format(CultureInfo.InvariantCulture, "({0} files({1:#,0} Bytes) selected)", fileCount, filesize)
				End If

				DeleteToolStripButton.Enabled = canDelete
				DeleteToolStripMenuItem.Enabled = canDelete
				DeleteContextMenuItem.Enabled = canDelete

				PropertyToolStripButton.Enabled = canProperty
				PropertyToolStripMenuItem.Enabled = canProperty
				PropertyContextMenuItem.Enabled = canProperty

				RenameToolStripMenuItem.Enabled = canRename
				RenameContextMenuItem.Enabled = canRename

				' Download needs only a non-empty selection; no per-item capability is checked.
				DownloadToolStripButton.Enabled = True
				DownloadToolStripMenuItem.Enabled = True
				DownloadContextMenuItem.Enabled = True

				CutToolStripButton.Enabled = canMove
				CutToolStripMenuItem.Enabled = canMove
				CutContextMenuItem.Enabled = canMove

				CopyToolStripButton.Enabled = canCopy
				CopyToolStripMenuItem.Enabled = canCopy
				CopyContextMenuItem.Enabled = canCopy
				' Copying names or URIs needs no capability of the items, so these two are always
				' enabled when something is selected.
				CopyResourceNameContextMenuItem.Enabled = True
				CopyURIContextMenuItem.Enabled = True
			End If

			' Back and forward follow the neighbours of the current history node; without a node
			' both are off.
			If pCurrentHistoryNode Is Nothing Then
				Me.BackToolStripButton.Enabled = False
				Me.BackToolStripMenuItem.Enabled = False
				Me.ForwardToolStripButton.Enabled = False
				Me.ForwardToolStripMenuItem.Enabled = False
			Else
				If pCurrentHistoryNode.Previous Is Nothing Then
					Me.BackToolStripButton.Enabled = False
					Me.BackToolStripMenuItem.Enabled = False
				Else
					Me.BackToolStripButton.Enabled = True
					Me.BackToolStripMenuItem.Enabled = True
				End If

				If pCurrentHistoryNode.Next Is Nothing Then
					Me.ForwardToolStripButton.Enabled = False
					Me.ForwardToolStripMenuItem.Enabled = False
				Else
					Me.ForwardToolStripButton.Enabled = True
					Me.ForwardToolStripMenuItem.Enabled = True
				End If
			End If

			' Connection-management commands belong to the connection list and are hidden while
			' connected.
			Me.ImportContextMenuItem.Visible = False
			Me.ImportToolStripMenuItem.Visible = False
			Me.ExportContextMenuItem.Visible = False
			Me.ExportToolStripMenuItem.Visible = False
			Me.NewConnectionContextMenuItem.Visible = False
			Me.NewConnectionToolStripMenuItem.Visible = False
			Me.NewConnectionToolStripDropDownButton.Enabled = False
			Me.ContextMenuSeparatorConnection.Visible = False
			Me.DuplicateToolStripMenuItem.Visible = False
			Me.DuplicateContextMenuItem.Visible = False
		Else
			' The total here is the number of saved connections, read from the settings rather
			' than from the list view. Label editing is always on in this mode.
			sumCount = pSetting.ConnectionSettings.Count
			Me.ResourceListView.LabelEdit = True
			showCount = Me.ResourceListView.Items.Count
			Me.TotalToolStrip.Text = sumCount.ToString() + " connections"

			Me.ShownToolStrip.Text = If(pCurrentFilter Is Nothing, "", "(" + showCount.ToString() + " shown)")
			Me.SelectAllToolStripMenuItem.Enabled = showCount > 0

			Me.ConnectToolStripButton.Enabled = False
			Me.ConnectToolStripMenuItem.Enabled = False
			Me.GoToParentToolStripButton.Enabled = False
			Me.GoToParentToolStripMenuItem.Visible = False
			Me.GoToParentContextMenuItem.Visible = False
			Me.FaviconToolStripButton.Enabled = False
			Me.GoToHomeToolStripMenuItem.Visible = False
			Me.RefreshToolStripButton.Enabled = True
			Me.RefreshToolStripMenuItem.Enabled = True
			Me.RefreshContextMenuItem.Enabled = True
			Me.NewFolderToolStripButton.Enabled = False
			Me.NewFolderToolStripMenuItem.Visible = False
			Me.NewFolderContextMenuItem.Visible = False
			Me.UploadToolStripButton.Enabled = False
			Me.UploadToolStripMenuItem.Visible = False
			Me.UploadFolderToolStripButton.Enabled = False
			Me.UploadFolderToolStripMenuItem.Visible = False
			Me.DownloadToolStripButton.Enabled = False
			Me.DownloadToolStripMenuItem.Visible = False
			Me.DownloadContextMenuItem.Visible = False
			Me.ToolStripMenuSeparatorUpDown.Visible = False
			Me.ContextMenuSeparatorDownload.Visible = False
			Me.TestToolStripMenuItem.Enabled = False

			Me.SecureToolStripLabel.Visible = False
			Me.SecureToolStripLabel.Image = Nothing
			Me.UriToolStripTextBox.BackColor = SystemColors.Window

			Me.PasteToolStripMenuItem.Visible = False
			Me.PasteContextMenuItem.Visible = False
			Me.CutToolStripButton.Enabled = False
			Me.CutToolStripMenuItem.Visible = False
			Me.CutContextMenuItem.Visible = False
			Me.CopyToolStripButton.Enabled = False
			Me.CopyToolStripMenuItem.Visible = False
			Me.CopyContextMenuItem.Visible = False
			Me.CopyResourceNameContextMenuItem.Visible = False
			Me.CopyURIContextMenuItem.Visible = False
			Me.ContextMenuSeparatorCopy.Visible = False

			' For connections, none selected disables everything, exactly one enables every
			' command, and several enable only delete.
			If Me.ResourceListView.SelectedIndices.Count = 0 Then
				Me.SelectedToolStrip.Text = ""
				Me.DeleteToolStripButton.Enabled = False
				Me.DeleteToolStripMenuItem.Enabled = False
				Me.DeleteContextMenuItem.Enabled = False
				Me.PropertyToolStripButton.Enabled = False
				Me.PropertyToolStripMenuItem.Enabled = False
				Me.PropertyContextMenuItem.Enabled = False
				Me.RenameToolStripMenuItem.Enabled = False
				Me.RenameContextMenuItem.Enabled = False
				Me.DuplicateToolStripMenuItem.Enabled = False
				Me.DuplicateContextMenuItem.Enabled = False
				Me.ExportToolStripMenuItem.Enabled = False
				Me.ExportContextMenuItem.Enabled = False
			ElseIf Me.ResourceListView.SelectedIndices.Count = 1 Then
				Me.SelectedToolStrip.Text = ""
				Me.DeleteToolStripButton.Enabled = True
				Me.DeleteToolStripMenuItem.Enabled = True
				Me.DeleteContextMenuItem.Enabled = True
				Me.PropertyToolStripButton.Enabled = True
				Me.PropertyToolStripMenuItem.Enabled = True
				Me.PropertyContextMenuItem.Enabled = True
				Me.RenameToolStripMenuItem.Enabled = True
				Me.RenameContextMenuItem.Enabled = True
				Me.DuplicateToolStripMenuItem.Enabled = True
				Me.DuplicateContextMenuItem.Enabled = True
				Me.ExportToolStripMenuItem.Enabled = True
				Me.ExportContextMenuItem.Enabled = True
			Else
				Me.SelectedToolStrip.Text = ""
				Me.DeleteToolStripButton.Enabled = True
				Me.DeleteToolStripMenuItem.Enabled = True
				Me.DeleteContextMenuItem.Enabled = True
				Me.PropertyToolStripButton.Enabled = False
				Me.PropertyToolStripMenuItem.Enabled = False
				Me.PropertyContextMenuItem.Enabled = False
				Me.RenameToolStripMenuItem.Enabled = False
				Me.RenameContextMenuItem.Enabled = False
				Me.DuplicateToolStripMenuItem.Enabled = False
				Me.DuplicateContextMenuItem.Enabled = False
				Me.ExportToolStripMenuItem.Enabled = False
				Me.ExportContextMenuItem.Enabled = False
			End If

			' History navigation is not used in the connection list, so back and forward are
			' always off here.
			Me.BackToolStripButton.Enabled = False
			Me.BackToolStripMenuItem.Enabled = False
			Me.ForwardToolStripButton.Enabled = False
			Me.ForwardToolStripMenuItem.Enabled = False

			Me.ImportContextMenuItem.Visible = True
			Me.ImportToolStripMenuItem.Visible = True
			Me.ExportContextMenuItem.Visible = True
			Me.ExportToolStripMenuItem.Visible = True
			Me.NewConnectionContextMenuItem.Visible = True
			Me.NewConnectionToolStripMenuItem.Visible = True
			Me.NewConnectionToolStripDropDownButton.Enabled = True
			Me.ContextMenuSeparatorConnection.Visible = True
			Me.DuplicateToolStripMenuItem.Visible = True
			Me.DuplicateContextMenuItem.Visible = True
		End If
	End Sub

	''' <summary>
	''' Paste is enabled only while connected and only when the clipboard contents, extracted with
	''' all drop effects allowed, give an effect other than None from CalcDataTransferEffect.
	''' </summary>
	Private Sub UpdateClipBoard()
		Dim canPaste As Boolean = False
		If Me.IsConnected Then
			Dim dataObj As IDataObject = Clipboard.GetDataObject()
			Dim extractedData As ExtractedData = Me.ExtractDataObject(dataObj, DragDropEffects.All)
			Dim dde As DragDropEffects = Me.CalcDataTransferEffect(extractedData, 0, False)
			canPaste = (dde <> DragDropEffects.None)
		End If
		Me.PasteToolStripButton.Enabled = canPaste
		Me.PasteToolStripMenuItem.Enabled = canPaste
		Me.PasteContextMenuItem.Enabled = canPaste
	End Sub


	''' <summary>
	''' Sets the wait cursor and, once the taskbar button exists, an indeterminate taskbar progress.
	''' Any failure of the taskbar call is ignored, so the cursor change always holds. Each call
	''' must be paired with LeaveWaitState.
	''' </summary>
	Private Sub EnterWaitState()
		Me.Cursor = Cursors.WaitCursor
		Try
			If TaskbarButtonCreated Then
				TaskbarManager.SetProgressState(Me, TaskbarManager.TaskbarProgressBarStatus.Indeterminate)
			End If
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Clears the taskbar progress first, ignoring failures, then restores the default cursor, so
	''' the cursor is reset even when the taskbar call throws.
	''' </summary>
	Private Sub LeaveWaitState()
		Try
			If TaskbarButtonCreated Then
				TaskbarManager.SetProgressState(Me, TaskbarManager.TaskbarProgressBarStatus.NoProgress)
			End If
		Catch ex As Exception
		End Try
		Me.Cursor = Cursors.Default
	End Sub

	''' <summary>
	''' The configured path is tried first, then background.bmp, .png, .gif and .jpg in the settings
	''' folder. The first file that exists and loads wins, and a file that fails to load is skipped.
	''' If none loads, the list background is cleared.
	''' </summary>
	Private Sub LoadBackgroundImage()
		Dim imagePath() As String = New String() {pSetting.BackgroundImagePath, XmlSettingManager.SettingFolder + "\background.bmp", XmlSettingManager.SettingFolder + "\background.png", XmlSettingManager.SettingFolder + "\background.gif", XmlSettingManager.SettingFolder + "\background.jpg"}
		Dim loadImage As Bitmap = Nothing
		For i As Integer = 0 To imagePath.Length - 1
			Try
				If File.Exists(imagePath(i)) Then
					loadImage = New Bitmap(imagePath(i))
					Exit For
				End If
			Catch ex As Exception
			End Try
		Next
		' The old image is disposed only after it is replaced, so the list never shows a disposed
		' image; Finally disposes it even if the assignment throws.
		Dim bgImage As Image = ResourceListView.BackgroundImage
		Try
			ResourceListView.BackgroundImage = loadImage
		Finally
			If bgImage IsNot Nothing Then
				bgImage.Dispose()
			End If
		End Try
	End Sub


	''' <summary>
	''' Opens a separate test window on a new client built from the current connection setting, not
	''' on pFs, so test traffic has its own connection. Its log messages go to the same handler as
	''' the main client, under the group name "test".
	''' </summary>
	Private Sub TestToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TestToolStripMenuItem.Click
		If Not Me.IsConnected Then
			Return
		End If
		Dim testForm As New FsTestForm()
		testForm.Name = Me.CurrentConnectionSetting.Name
		Dim client As Valrador.Fs.FsBase = Me.CurrentConnectionSetting.GetClient()
		AddHandler client.LogMessage, AddressOf Client_OnMessage
		client.GroupName = "test"
		testForm.SetClient(client, pCache, Me.CurrentConnectionSetting.DownloadFilenameNormalization, Me.CurrentConnectionSetting.UploadFilenameNormalization, Me.CurrentConnectionSetting.TargetUri)
		testForm.SetUri(Me.CurrentId.Uri)
		testForm.Show()
	End Sub


	''' <summary>
	''' The update flag is cleared before UpdateWindow runs, so a request raised during the update
	''' is served on the next idle pass.
	''' </summary>
	Private Sub Application_Idle(ByVal sender As Object, ByVal e As EventArgs)
		If Me.needUpdateWindow Then
			Me.needUpdateWindow = False
			Me.UpdateWindow()
		End If

		' The list is copied to an array under the lock, so the loop stays valid if
		' DataObject_Release removes entries from pDataObjectList while it runs.
		Dim dataObjects() As CarotDAVDataObject
		SyncLock pDataObjectList
			dataObjects = pDataObjectList.ToArray()
			Dim i As Integer
			For i = 0 To dataObjects.Length - 1
				' GetIUnknownForObject adds a COM reference and Release returns the count left
				' after dropping it, so 0 means no outside COM client still holds this data
				' object. Objects still in use by this window are skipped. Off Windows no program
				' holds COM references to them, so they stay until replaced or the window closes.
				If Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Not dataObjects(i).IsInUsebymyself AndAlso Marshal.Release(Marshal.GetIUnknownForObject(dataObjects(i))) = 0 Then
					DataObject_Release(dataObjects(i), EventArgs.Empty)
				End If
			Next
		End SyncLock
	End Sub

#End Region


#Region "WebDAV-Server"

	Private Sub EnableDAVServer()
		Dim a As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
		Dim product As String = CType(a.GetCustomAttributes(GetType(AssemblyProductAttribute), False)(0), AssemblyProductAttribute).Product
		Dim version As String = a.GetName().Version.ToString(3)

		DavServer1.Setting = pSetting
		DavServer1.IpAddress = pSetting.ServerIP
		DavServer1.ServerPort = pSetting.ServerPort
		DavServer1.ServerName = product & "/" & version
		Try
			DavServer1.Start()
		Catch ex As Exception
			MessageBox.Show(ex.ToString())
			Return
		End Try

		Me.EnableWebDAVServerToolStripMenuItem.Checked = True

		If Environment.OSVersion.Platform <> PlatformID.Win32NT Then
			Client_OnMessage(Me, New LogMessageEventArgs("WebDAV server started; mounting a drive or web folder is Windows-only."))
			Return
		End If

		If Not String.IsNullOrEmpty(pSetting.AutoMoundDriveLetter) Then
			MountDrive()
		End If

		If pSetting.AutoMoundWebFolder Then
			MapDAVFolder()
		End If
	End Sub

	''' <summary>
	''' Does nothing unless the server is running. Unmounting, unmapping and unchecking the menu
	''' still happen when Stop throws.
	''' </summary>
	Private Sub DisableDAVServer()
		If DavServer1.IsRunning Then
			Try
				DavServer1.Stop()
			Catch ex As Exception
				MessageBox.Show(ex.ToString())
			End Try

			UnmountDrive()
			UnmapDAVFolder()
			Me.EnableWebDAVServerToolStripMenuItem.Checked = False
		End If
	End Sub

	''' <summary>
	''' Returns at once when this form already holds a mounted drive.
	''' </summary>
	Private Sub MountDrive()
		If pCurrentMountedDrive <> ControlChars.NullChar Then
			Return
		End If

		' Drops every existing mapping of the server's UNC path, one letter per pass, until none
		' is found. If an unmount throws, the loop stops so it cannot spin on a letter that cannot
		' be freed.
		Dim existDrive As Char
		While True
			existDrive = NetDriveManager.FindMountedDriveLetter(DavServer1.DavUNC)
			If existDrive = ControlChars.NullChar Then
				Exit While
			End If

			Try
				NetDriveManager.UnmountDrive(existDrive)
			Catch ex As Exception
				Exit While
			End Try
		End While

		Dim d As Char = ControlChars.NullChar
		' A setting longer than one character means pick a letter automatically. x from 3 to 25
		' gives Chr(68) "D" through Chr(90) "Z", and each is compared with GetLogicalDrives
		' entries such as "C:\". The first unused letter is taken, and if all are used nothing is
		' mounted. Otherwise the setting's first character is the letter.
		If pSetting.AutoMoundDriveLetter.Length > 1 Then
			Dim Drives() As String = Environment.GetLogicalDrives()
			Dim i As Integer
			For x As Integer = 3 To 25
				Dim c As String = Chr(x + 65)
				Dim used As Boolean = False
				For i = 0 To Drives.Length - 1
					If Drives(i).ToUpperInvariant() = c.ToUpperInvariant() + ":\" Then
						used = True
						Exit For
					End If
				Next
				If Not used Then
					d = c(0)
					Exit For
				End If
			Next
			If d = ControlChars.NullChar Then
				Return
			End If
		Else
			d = pSetting.AutoMoundDriveLetter.Chars(0)
		End If
		' The letter is recorded before mounting is tried, so it stays recorded even when
		' MountDrive throws, and UnmountDrive will try it later.
		pCurrentMountedDrive = d

		Try
			Dim webHost As String = "@" + pSetting.ServerIP
			Dim webPort As String = ""
			If pSetting.ServerPort <> 80 Then
				webPort = ":" + pSetting.ServerPort.ToString(CultureInfo.InvariantCulture)
			End If
			NetDriveManager.MountDrive(pCurrentMountedDrive, DavServer1.DavUNC, "CarotDAV" + webHost + webPort, Application.ExecutablePath, 1)
		Catch ex As Exception
			MessageBox.Show(ex.ToString())
		End Try
	End Sub

	''' <summary>
	''' The recorded letter is cleared even when unmounting fails, so a later MountDrive is not
	''' blocked by a stale letter.
	''' </summary>
	Private Sub UnmountDrive()
		If pCurrentMountedDrive = ControlChars.NullChar Then
			Return
		End If

		Try
			NetDriveManager.UnmountDrive(pCurrentMountedDrive)
		Catch ex As Exception
			MessageBox.Show(ex.ToString())
		End Try
		pCurrentMountedDrive = ControlChars.NullChar
	End Sub

	Private Sub MapDAVFolder()
		If Not String.IsNullOrEmpty(pCurrentMappedFolder) Then
			Return
		End If

		Dim webHost As String = "@" + pSetting.ServerIP
		Dim webPort As String = ""
		If pSetting.ServerPort <> 80 Then
			webPort = "@" + pSetting.ServerPort.ToString(CultureInfo.InvariantCulture)
		End If
		pCurrentMappedFolder = "CarotDAV" + webHost + webPort
		Try
			NetDriveManager.MapFolder(DavServer1.DavUNC, pCurrentMappedFolder, Application.ExecutablePath, 1)
		Catch ex As Exception
			MessageBox.Show(ex.ToString())
		End Try
	End Sub

	''' <summary>
	''' The stored name is cleared even when unmapping fails, so MapDAVFolder can map again.
	''' </summary>
	Private Sub UnmapDAVFolder()
		If String.IsNullOrEmpty(pCurrentMappedFolder) Then
			Return
		End If

		Try
			NetDriveManager.UnmapFolder(pCurrentMappedFolder)
		Catch ex As Exception
			MessageBox.Show(ex.ToString())
		End Try
		pCurrentMappedFolder = Nothing
	End Sub


	''' <summary>
	''' Toggles according to the server's real running state rather than the check mark.
	''' </summary>
	Private Sub EnableWebDAVServerToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles EnableWebDAVServerToolStripMenuItem.Click
		If DavServer1.IsRunning Then
			DisableDAVServer()
		Else
			EnableDAVServer()
		End If
	End Sub

	''' <summary>
	''' Refreshes the check mark each time the menu opens, so it matches the server even after a
	''' failed start.
	''' </summary>
	Private Sub ToolToolStripMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolToolStripMenuItem.DropDownOpening
		Me.EnableWebDAVServerToolStripMenuItem.Checked = DavServer1.IsRunning
	End Sub

	''' <summary>
	''' The dialog edits the settings object passed through Tag, and any result other than OK
	''' changes nothing. On OK, a running server is stopped and unmounted before pSetting is
	''' replaced. The settings are then saved, the server is restarted if auto-enable is set, and
	''' the background is reloaded from the new paths.
	''' </summary>
	Private Sub SettingToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SettingToolStripMenuItem.Click
		Dim setting As New WebDAVClientSettingForm()
		setting.Tag = pSetting

		If setting.ShowDialog(Me) <> System.Windows.Forms.DialogResult.OK Then
			Return
		End If
		If DavServer1.IsRunning Then
			DisableDAVServer()
		End If

		pSetting = CType(setting.Tag, WebDAVClientSetting)
		Me.SaveCurrentSetting()

		If pSetting.AutoEnableDAVServer Then
			EnableDAVServer()
		End If
		LoadBackgroundImage()
	End Sub

#End Region

#Region "ContextMenu"

	''' <summary>
	''' The array passed to the connection setting always starts with the current folder's info,
	''' followed by each selected item whose Tag is a ResourceInfo. New items go just after the
	''' start separator, or at the end if that separator is missing, and are followed by an end
	''' separator that Closed looks for. The array is kept in the menu's Tag. Nothing is inserted
	''' when disconnected or when no items are returned.
	''' </summary>
	Private Sub ContextMenuStrip1_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip1.Opening
		If Not Me.IsConnected Then
			Return
		End If
		Dim resInfoList As New List(Of ResourceInfo)()
		resInfoList.Add(Me.CurrentInfo)
		Dim i As Integer
		For i = 0 To ResourceListView.SelectedIndices.Count - 1
			Dim cri As ResourceInfo = TryCast(ResourceListView.Items(ResourceListView.SelectedIndices(i)).Tag, ResourceInfo)
			If cri IsNot Nothing Then
				resInfoList.Add(cri)
			End If
		Next
		Dim targetArray() As ResourceInfo = resInfoList.ToArray()
		Dim menus() As FsSpecificContextMenuItem = Me.CurrentConnectionSetting.GetExtensionMethod(targetArray)
		If menus Is Nothing OrElse menus.Length <= 0 Then
			Return
		End If
		Dim pos As Integer = ContextMenuStrip1.Items.IndexOfKey("ToolStripSeparatorCustomMenuStart")
		If pos < 0 Then
			pos = ContextMenuStrip1.Items.Count
		Else
			pos += 1
		End If
		For i = 0 To menus.Length - 1
			Dim newMenuItem As New System.Windows.Forms.ToolStripMenuItem(menus(i).Title, menus(i).Image, New EventHandler(AddressOf FsSpecificContextMenuItem_Click))
			newMenuItem.AutoSize = True
			newMenuItem.Tag = menus(i)
			ContextMenuStrip1.Items.Insert(pos, newMenuItem)
			pos += 1
		Next
		Dim toolStripSep As New ToolStripSeparator()
		toolStripSep.Name = "ToolStripSeparatorCustomMenuEnd"
		ContextMenuStrip1.Items.Insert(pos, toolStripSep)
		ContextMenuStrip1.Tag = targetArray
	End Sub

	''' <summary>
	''' Removes the item just after the start separator, disposing it, until the end separator is
	''' gone. The inserted items must therefore sit contiguously after the start separator, and the
	''' end separator is the last one removed. Without the start separator nothing is removed.
	''' </summary>
	Private Sub ContextMenuStrip1_Closed(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripDropDownClosedEventArgs) Handles ContextMenuStrip1.Closed
		Dim pos As Integer = ContextMenuStrip1.Items.IndexOfKey("ToolStripSeparatorCustomMenuStart")
		If pos < 0 Then
			Return
		End If
		While ContextMenuStrip1.Items.IndexOfKey("ToolStripSeparatorCustomMenuEnd") >= 0
			Dim disposeItem As ToolStripItem = ContextMenuStrip1.Items(pos + 1)
			ContextMenuStrip1.Items.RemoveAt(pos + 1)
			disposeItem.Dispose()
		End While
	End Sub

	''' <summary>
	''' The target list is rebuilt from the current selection in the same shape as on opening: the
	''' current folder first, then the selected resources. The wait state is left on both success
	''' and failure. On any exception the error is logged, pFs's connection is reset and a generic
	''' message is shown.
	''' </summary>
	Private Sub FsSpecificContextMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
		Dim menuItem As ToolStripItem = CType(sender, ToolStripItem)
		Dim fscmi As FsSpecificContextMenuItem = CType(menuItem.Tag, FsSpecificContextMenuItem)
		Dim resInfoList As New List(Of ResourceInfo)()
		resInfoList.Add(Me.CurrentInfo)
		Dim i As Integer
		For i = 0 To ResourceListView.SelectedIndices.Count - 1
			Dim cri As ResourceInfo = TryCast(ResourceListView.Items(ResourceListView.SelectedIndices(i)).Tag, ResourceInfo)
			If cri IsNot Nothing Then
				resInfoList.Add(cri)
			End If
		Next
		Try
			If fscmi.UseWaitCursor Then
				Me.EnterWaitState()
			End If
			fscmi.Invoke(Me, pFs, resInfoList.ToArray())
			If fscmi.UseWaitCursor Then
				Me.LeaveWaitState()
			End If
		Catch ex As Exception
			If fscmi.UseWaitCursor Then
				Me.LeaveWaitState()
			End If
			Me.WriteLineLog(ex.ToString())
			LogWriter.WriteException(ex)
			pFs.ResetConnection()
			MessageBox.Show("unknown error occured.")
		End Try
	End Sub

#End Region

#Region "ToolStrip"

	''' <summary>
	''' Enter moves focus to the resource list and is marked handled only when the focus change
	''' succeeds. Space runs validation of the child controls and is not marked handled, so the
	''' space is still typed.
	''' </summary>
	Private Sub SearchToolStripTextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles SearchToolStripTextBox.KeyPress
		If e.KeyChar = ControlChars.Cr Then
			e.Handled = ResourceListView.Focus()
		ElseIf e.KeyChar = " "c Then
			ValidateChildren()
		End If
	End Sub

#End Region

End Class
