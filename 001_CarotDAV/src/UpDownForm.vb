Imports System.Globalization
Imports Valrador.Fs

''' <summary>
''' The window of one connection's uploads or downloads. It queues the transfers on its AsyncCopy,
''' shows the progress and answers the engine's conflicts and errors with the prompt dialogs.
''' </summary>
Public Class UpDownForm

    ''' <summary>
    ''' Only the window title reads the direction. Which way files move is decided by the Upload,
    ''' UploadDescriptors and Download calls made on the engine.
    ''' </summary>
    Public Enum TransferDirectionType
        Upload
        Download
    End Enum

    ''' <summary>
    ''' Raised at the end of every run, including a run stopped after the current file. It is not
    ''' raised for a run restarted because tasks were still queued.
    ''' </summary>
    Public Event TransferFinished As EventHandler
    Public Event RemoteResourceChanged As EventHandler(Of ResourceChangedEventArgs)

    ''' <summary>
    ''' Can be Nothing. It is read only to decide whether the taskbar button shows the total
    ''' progress.
    ''' </summary>
    Public MainForm As MainForm

    Private pTitle As String
    Private pDirection As TransferDirectionType
    ''' <summary>
    ''' Lives as long as the window, so an answer kept for all conflicts also applies to transfers
    ''' queued later into the same window.
    ''' </summary>
    Private pConflictManager As New ConflictPromptManager
    Private pErrorManager As New ErrorPromptManager
    ''' <summary>
    ''' Set when the user confirms cancelling. It tells CopyCompleted to close the window even
    ''' though the tasks stopped part way.
    ''' </summary>
    Private pCloseAfterFinished As Boolean

    Public Property Title() As String
        Get
            Return pTitle
        End Get
        Set(ByVal value As String)
            pTitle = value
            UpdateTitle()
        End Set
    End Property

    Private Sub UpdateTitle()
        ' For example, a Title of "host" with direction Upload gives the window text "host -
        ' Upload".
        Me.Text = pTitle & If(pDirection = TransferDirectionType.Upload, " - Upload", " - Download")
    End Sub

    ''' <summary>
    ''' The direction is stored before the engine is set up, so the title is right before any
    ''' transfer is queued.
    ''' </summary>
    Public Sub SetClient(ByVal direction As TransferDirectionType, ByVal fs As FsBase, ByVal cm As CacheManager, ByVal downnormalization As UCSNormalization, ByVal uploadnormalization As UCSNormalization)
        pDirection = direction
        UpdateTitle()
        AsyncCopy1.SetClient(fs, cm, downnormalization, uploadnormalization)
    End Sub

    ''' <summary>
    ''' Each entry point queues its tasks first and then calls StartTransfer. A call made while a
    ''' run is busy only adds tasks, which that run or the restart in CopyCompleted picks up.
    ''' </summary>
    Public Sub Upload(ByVal localfiles() As String, ByVal remoteid As ResourceId, ByVal dobj As IDataObject, ByVal finisheffect As DragDropEffects)
        AsyncCopy1.Upload(localfiles, remoteid, dobj, finisheffect)
        StartTransfer()
    End Sub

    Public Sub UploadDescriptors(ByVal vfinfos() As Valrador.Com.VirtualFileInfo, ByVal remoteid As ResourceId, ByVal dobj As IDataObject, ByVal finisheffect As DragDropEffects)
        AsyncCopy1.UploadDescriptors(vfinfos, remoteid, dobj, finisheffect)
        StartTransfer()
    End Sub

    Public Sub Download(ByVal remoteids() As ResourceId, ByVal localdir As String)
        AsyncCopy1.Download(remoteids, localdir)
        StartTransfer()
    End Sub

    ''' <summary>
    ''' Called after every queuing. Adding work clears any earlier request to close after
    ''' cancelling.
    ''' </summary>
    Private Sub StartTransfer()
        pCloseAfterFinished = False
        ' The stop-after-file setting is cleared only when a new run starts, not when tasks join a
        ' run already going.
        If Not AsyncCopy1.IsBusy Then
            AsyncCopy1.StopAfterFile = False
            StopAfterFileCheckBox.Checked = False
            AsyncCopy1.DavCopyAsync()
        End If
        ' The timer refreshes the progress display until CopyCompleted stops it.
        Timer1.Start()
    End Sub

    Private Sub UpDownForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.CarotDAV
    End Sub

    Private Sub AsyncCopy1_CopyCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs) Handles AsyncCopy1.CopyCompleted
        ' Tasks queued while the worker was finishing start a new run.
        If e.Error Is Nothing AndAlso Not e.Cancelled AndAlso AsyncCopy1.UncompleteTaskCount > 0 Then
            AsyncCopy1.DavCopyAsync()
            Exit Sub
        End If
        ' The timer stops first so that the last UpdateProgress shows the final state and no tick
        ' overwrites it.
        Timer1.Stop()
        UpdateProgress()
        If e.Error IsNot Nothing Then
            LogWriter.WriteException(e.Error)
            MessageBox.Show(Me, "Error occurred during transfer." & vbCrLf & e.Error.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        ' Raised before the window decides whether to stay open, so listeners hear about every
        ' finished run.
        RaiseEvent TransferFinished(Me, EventArgs.Empty)
        ' A stop after the current file keeps the rest queued, so the window stays to go on.
        If e.Error Is Nothing AndAlso e.Cancelled AndAlso AsyncCopy1.StopAfterFile AndAlso Not pCloseAfterFinished AndAlso AsyncCopy1.UncompleteTaskCount > 0 Then
            DescTextBox.Text = "Stopped"
            Exit Sub
        End If
        ' Clearing the queue first matters: with an empty queue IsBusy is False and no tasks
        ' remain, so FormClosing lets the window close without asking again.
        AsyncCopy1.Clear()
        Me.Close()
    End Sub

    ''' <summary>
    ''' The engine's event is passed on with this window as the sender.
    ''' </summary>
    Private Sub AsyncCopy1_RemoteResourceChanged(ByVal sender As Object, ByVal e As ResourceChangedEventArgs) Handles AsyncCopy1.RemoteResourceChanged
        RaiseEvent RemoteResourceChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Raised on the worker thread; the prompt is shown on the UI thread, and an answer for all is
    ''' kept for later conflicts of the same type.
    ''' </summary>
    Private Sub AsyncCopy1_ConflictionOccurred(ByVal sender As Object, ByVal e As AsyncCopy.CopyConflictedEventArgs) Handles AsyncCopy1.ConflictionOccurred
        ' A stored answer is applied on the worker thread without showing any window.
        If pConflictManager.IsRegistered(e.Type) Then
            e.Result.Type = e.Type
            e.Result.Action = pConflictManager.GetAction(e.Type)
            Exit Sub
        End If
        Dim state As AsyncCopy.StateContainer = AsyncCopy1.GetState()
        ' Invoke blocks the worker thread until the dialog closes on the UI thread. The engine
        ' therefore waits for the answer before it goes on.
        Dim r As ConflictPromptFormResult = DirectCast(Me.Invoke(Function() ConflictPromptForm.ShowDialog(Me, e.Source, e.Destination, e.Type, e.EnableResume, e.DestinationAbility, e.UserRetryCount, state.TotalProgress, state.TotalCost)), ConflictPromptFormResult)
        ' The manager decides whether the answer is kept for later conflicts of the same type.
        pConflictManager.RegisterAction(r)
        e.Result = r
    End Sub

    Private Sub AsyncCopy1_ExceptionOccurred(ByVal sender As Object, ByVal e As ExceptionOccurredEventArgs) Handles AsyncCopy1.ExceptionOccurred
        LogWriter.WriteException(e.Exception)
        ' Errors of type RetryCancel offer no Ignore, so a stored ignore-all answer is not applied
        ' to them and the user is asked every time.
        Dim canignore As Boolean = e.Type <> ErrorPromptType.RetryCancel
        If canignore AndAlso pErrorManager.IgnoreAll() Then
            e.Result.Action = ErrorAction.Ignore
            Exit Sub
        End If
        Dim state As AsyncCopy.StateContainer = AsyncCopy1.GetState()
        ' As with conflicts, Invoke holds the worker thread until the dialog closes. The progress
        ' totals are read just before the dialog opens.
        Dim r As ErrorPromptFormResult = DirectCast(Me.Invoke(Function() ErrorPromptForm.ShowDialog(Me, e.Message, e.Target, e.Exception, e.Type, e.UserRetryCount, state.TotalProgress, state.TotalCost)), ErrorPromptFormResult)
        pErrorManager.RegisterAction(r)
        e.Result = r
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        UpdateProgress()
    End Sub

    ''' <summary>
    ''' Returns the progress as a value from 0 to 1000. A cost that is zero, or negative (unknown),
    ''' gives 0, and progress beyond the cost is capped at 1000.
    ''' </summary>
    Private Shared Function Ratio(ByVal progress As Long, ByVal cost As Long) As Integer
        If cost <= 0 OrElse progress < 0 Then Return 0
        ' For example, a progress of 512 and a cost of 2048 give 512 × 1000 \ 2048 = 250.
        Return CInt(Math.Min(1000L, progress * 1000L \ cost))
    End Function

    Private Sub UpdateProgress()
        Dim s As AsyncCopy.StateContainer = AsyncCopy1.GetState()
        DescTextBox.Text = s.CurrentDesc
        CurrentProgressBar.Value = Ratio(s.CurrentProgress, s.CurrentCost)
        TotalProgressBar.Value = Ratio(s.TotalProgress, s.TotalCost)
        ' A negative cost means the size is unknown and is shown as "?". For example, "Upload:
        ' 1,024 / ? Bytes".
        CurrentLabel.Text = String.Format(CultureInfo.InvariantCulture, "{0}: {1:#,0} / {2} Bytes", s.CurrentState, s.CurrentProgress, If(s.CurrentCost < 0, "?", s.CurrentCost.ToString("#,0", CultureInfo.InvariantCulture)))
        ' This is the average over the whole run, not the current rate. For example, 10,485,760
        ' bytes in 20 seconds gives 10,485,760 / 20 / 1024 = "512.0 kB/s".
        Dim speed As String = If(s.TotalSeconds > 0, (s.TotalProgress / s.TotalSeconds / 1024).ToString("#,0.0", CultureInfo.InvariantCulture) & " kB/s", "")
        TotalLabel.Text = String.Format(CultureInfo.InvariantCulture, "Files {0}/{1}  Folders {2}/{3}  {4:#,0} / {5} Bytes  {6}", s.CurrentFiles, s.TotalFiles, s.CurrentFolders, s.TotalFolders, s.TotalProgress, If(s.TotalCost < 0, "?", s.TotalCost.ToString("#,0", CultureInfo.InvariantCulture)), speed)
        ' Any exception from the taskbar call is caught and dropped, so a taskbar failure does not
        ' stop the labels from updating on each tick.
        Try
            ' The taskbar is updated only after MainForm saw this window's taskbar button appear,
            ' and only with a known, nonzero total. Negative progress is clamped to 0 before the
            ' conversion to ULong.
            If MainForm IsNot Nothing AndAlso MainForm.TaskbarButtonCreated AndAlso s.TotalCost > 0 Then
                TaskbarManager.SetProgressValue(Me, CULng(Math.Max(0L, s.TotalProgress)), CULng(s.TotalCost))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Checking the box asks the running engine to stop after the current file.
    ''' </summary>
    Private Sub StopAfterFileCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StopAfterFileCheckBox.CheckedChanged
        AsyncCopy1.StopAfterFile = StopAfterFileCheckBox.Checked
        ' Unchecking the box while a stopped window still has queued tasks resumes them with a new
        ' run.
        If Not StopAfterFileCheckBox.Checked AndAlso Not AsyncCopy1.IsBusy AndAlso AsyncCopy1.UncompleteTaskCount > 0 Then
            StartTransfer()
        End If
    End Sub

    Private Sub m_CancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_CancelButton.Click
        ' Goes through FormClosing, which asks before cancelling a busy transfer.
        Me.Close()
    End Sub

    ''' <summary>
    ''' A running transfer is cancelled after asking; the window closes once the engine stopped.
    ''' </summary>
    Private Sub UpDownForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' While the engine is busy, closing is refused. The actual close happens later, in
        ' CopyCompleted.
        If AsyncCopy1.IsBusy Then
            e.Cancel = True
            If MessageBox.Show(Me, "Cancel the transfer?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                pCloseAfterFinished = True
                ' Only requests the cancel. CopyCompleted then sees pCloseAfterFinished set, skips
                ' the "Stopped" branch, clears the queue and closes the window.
                AsyncCopy1.DavCopyAsyncCancel()
            End If
        End If
    End Sub
End Class
