' Asks the user how to resolve a name collision during a transfer and returns that choice, plus
' whether it applies to all later conflicts. The shared ShowDialog fills the form's private fields
' from the two resources and the transfer state, then shows the form. Load enables only the
' choices that fit the conflict type and the destination's abilities, and picks a default. OK,
' Retry, Cancel and the timer set pSolution, which ShowDialog copies into a
' ConflictPromptFormResult after the dialog closes. While the user is idle or the form is not
' active, the timer counts down a retry period and closes the form with AutoRetry when the period
' ends.
Imports Valrador.Fs
Imports System.Globalization

Partial Public Class ConflictPromptForm

    ''' <summary>
    ''' Load reads this in its Select Case, so it must be set before the form is shown; ShowDialog
    ''' sets it.
    ''' </summary>
    Private pConflict As ConflictType
    Public Property Conflict() As ConflictType
        Get
            Return pConflict
        End Get
        Set(ByVal value As ConflictType)
            pConflict = value
        End Set
    End Property

    ''' <summary>
    ''' Only the button handlers and the timer set this. If the form closes any other way, it keeps
    ''' its initial value.
    ''' </summary>
    Private pSolution As ConflictAction
    Public ReadOnly Property Solution() As ConflictAction
        Get
            Return pSolution
        End Get
    End Property

    ''' <summary>
    ''' This reads the check box live, so it must be read before the form is disposed.
    ''' </summary>
    Public ReadOnly Property ToAll() As Boolean
        Get
            Return ToAllCheck.Checked
        End Get
    End Property

    ''' <summary>
    ''' This is computed in ShowDialog and only used by the FileToFile case in Load.
    ''' </summary>
    Private pEnableResume As Boolean

    Private Sub ConflictPromptForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.CarotDAV

        ' A conflict type not listed here leaves the radio buttons as the designer set them, with
        ' no default checked.
        Select Case Conflict
            Case ConflictType.FileToFile
                MessageTextBox.Text = "Same name file exists. Choose action."
                OverwriteRadio.Enabled = CBool(pDestinationAbility And FsAbility.OverWriteFile)
                OverwriteNewerRadio.Enabled = CBool(pDestinationAbility And FsAbility.OverWriteFile)
                ResumeRadio.Enabled = pEnableResume
                IntegrateRadio.Enabled = False
                DeleteRadio.Enabled = True
                SkipRadio.Enabled = True
                ChangeNameRadio.Enabled = True
                ' Without OverWriteFile both overwrite choices stay disabled, and Delete and write
                ' becomes the default.
                If OverwriteRadio.Enabled Then
                    OverwriteRadio.Checked = True
                ElseIf DeleteRadio.Enabled Then
                    DeleteRadio.Checked = True
                End If
            ' When a file meets a folder or a folder meets a file, overwriting is never offered,
            ' and Skip is the default.
            Case ConflictType.FileToFolder
                MessageTextBox.Text = "Same name folder exists. Choose action."
                OverwriteRadio.Enabled = False
                OverwriteNewerRadio.Enabled = False
                ResumeRadio.Enabled = False
                IntegrateRadio.Enabled = False
                DeleteRadio.Enabled = True
                SkipRadio.Enabled = True
                ChangeNameRadio.Enabled = True
                SkipRadio.Checked = True
            Case ConflictType.FolderToFile
                MessageTextBox.Text = "Same name file exists. Choose action."
                OverwriteRadio.Enabled = False
                OverwriteNewerRadio.Enabled = False
                ResumeRadio.Enabled = False
                IntegrateRadio.Enabled = False
                DeleteRadio.Enabled = True
                SkipRadio.Enabled = True
                ChangeNameRadio.Enabled = True
                SkipRadio.Checked = True
            Case ConflictType.FolderToFolder
                MessageTextBox.Text = "Same name folder exists. Choose action."
                OverwriteRadio.Enabled = False
                OverwriteNewerRadio.Enabled = False
                ResumeRadio.Enabled = False
                IntegrateRadio.Enabled = True
                DeleteRadio.Enabled = True
                SkipRadio.Enabled = True
                ChangeNameRadio.Enabled = True
                ' Only folder-onto-folder enables IntegrateRadio, and it makes that the default.
                IntegrateRadio.Checked = True
            Case ConflictType.Move
                MessageTextBox.Text = "Same name resource exists. Choose action."
                ' Move and Copy gate Overwrite on their own ability flags, MoveOver and CopyOver.
                OverwriteRadio.Enabled = CBool(pDestinationAbility And FsAbility.MoveOver)
                OverwriteNewerRadio.Enabled = False
                ResumeRadio.Enabled = False
                IntegrateRadio.Enabled = False
                DeleteRadio.Enabled = True
                SkipRadio.Enabled = True
                ChangeNameRadio.Enabled = True
                ' Move and Copy default to ChangeName even when Overwrite is enabled.
                ChangeNameRadio.Checked = True
            Case ConflictType.Copy
                MessageTextBox.Text = "Same name resource exists. Choose action."
                OverwriteRadio.Enabled = CBool(pDestinationAbility And FsAbility.CopyOver)
                OverwriteNewerRadio.Enabled = False
                ResumeRadio.Enabled = False
                IntegrateRadio.Enabled = False
                DeleteRadio.Enabled = True
                SkipRadio.Enabled = True
                ChangeNameRadio.Enabled = True
                ChangeNameRadio.Checked = True
        End Select

        If pRetryCount >= 2 Then
            Me.Text = "Conflict Confirmation"
        Else
            Me.Text = "Conflict Confirmation"
        End If

    End Sub

    ''' <summary>
    ''' Setting pIdleStartTime to MaxValue stops the countdown started by the value set in
    ''' ShowDialog. The timer restarts it only when the user goes idle or leaves the form.
    ''' </summary>
    Private Sub ConflictPromptForm_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        TaskbarManager.SetProgressState(Me, TaskbarManager.TaskbarProgressBarStatus.Paused)
        ' A cost of zero or less skips the taskbar progress value and leaves only the paused
        ' state.
        If pCost > 0 Then
            TaskbarManager.SetProgressValue(Me, CULng(pProgress), CULng(pCost))
        End If
        pFormActive = True
        pIdleStartTime = DateTime.MaxValue
        Timer1.Start()
    End Sub

    Private Sub RetryButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RetryButton.Click
        pSolution = ConflictAction.Retry
        Me.DialogResult = Windows.Forms.DialogResult.Retry
    End Sub

    ''' <summary>
    ''' The buttons are tested in this order, and if none is checked the result falls through to
    ''' Skip.
    ''' </summary>
    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        If OverwriteRadio.Checked Then
            pSolution = ConflictAction.Overwrite
        ElseIf OverwriteNewerRadio.Checked Then
            pSolution = ConflictAction.OverwriteNewer
        ElseIf ResumeRadio.Checked Then
            pSolution = ConflictAction.Resume
        ElseIf IntegrateRadio.Checked Then
            pSolution = ConflictAction.Integrate
        ElseIf DeleteRadio.Checked Then
            pSolution = ConflictAction.DeleteTarget
        ElseIf ChangeNameRadio.Checked Then
            pSolution = ConflictAction.ChangeName
        Else
            pSolution = ConflictAction.Skip
        End If
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    ''' <summary>
    ''' Only pSolution is set here; the dialog result comes from elsewhere.
    ''' </summary>
    Private Sub m_CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_CancelButton.Click
        pSolution = ConflictAction.CancelAll
    End Sub

    Private pDestinationAbility As FsAbility
    Private pRetryMinutes As Integer
    Private pRetryCount As Integer
    Private pIdleStartTime As DateTime
    Private pCost As Long
    Private pProgress As Long

    ''' <summary>
    ''' The retry count and the progress and cost values only drive the auto-retry countdown and the
    ''' taskbar display; the returned result carries the type, the action and ToAll.
    ''' </summary>
    Public Overloads Shared Function ShowDialog(ByVal owner As IWin32Window, ByVal source As SimpleResourceInfo, ByVal destination As SimpleResourceInfo, ByVal type As ConflictType, ByVal supportresume As Boolean, ByVal destability As FsAbility, ByVal userretrycount As Integer, ByVal progress As Long, ByVal cost As Long) As ConflictPromptFormResult
        Dim result As ConflictPromptFormResult = New ConflictPromptFormResult

        Using frm As ConflictPromptForm = New ConflictPromptForm
            frm.SourceTextBox.Text = source.Name
            ' Size and time use the invariant culture, so the text does not change with the user's
            ' locale.
            frm.SourceInfoTextBox.Text = source.Size.ToString(CultureInfo.InvariantCulture) + " Byte" + vbCrLf + _
                source.LastModifiedTime.ToString(CultureInfo.InvariantCulture)
            frm.DestinationTextBox.Text = destination.Name
            frm.DestInfoTextBox.Text = destination.Size.ToString(CultureInfo.InvariantCulture) + " Byte" + vbCrLf + _
                    destination.LastModifiedTime.ToString(CultureInfo.InvariantCulture)
            frm.Conflict = type
            ' Resume needs a larger, known source size. For example, source 1000 and destination
            ' 400 on FileToFile with supportresume gives True. A negative size on either side
            ' gives False.
            frm.pEnableResume = (source.Size > destination.Size AndAlso type = ConflictType.FileToFile AndAlso _
                supportresume AndAlso source.Size >= 0 AndAlso destination.Size >= 0)
            frm.pDestinationAbility = destability
            frm.pRetryCount = userretrycount
            ' A negative result turns off the countdown entirely, because Timer1_Tick returns at
            ' once.
            frm.pRetryMinutes = Misc.CalcRandomizedRetryPeriod(userretrycount)
            frm.pIdleStartTime = DateTime.Now
            frm.pProgress = progress
            frm.pCost = cost

            ' Solution and ToAll are read inside the Using block, before the form and its check
            ' box are disposed.
            frm.ShowDialog(owner)
            result.Type = type
            result.Action = frm.Solution
            result.ToAll = frm.ToAll
        End Using

        Return result
    End Function

    Private pFormActive As Boolean
    ''' <summary>
    ''' Each tick decides whether the countdown runs, flashes the window once when it stops being
    ''' active, and then updates or fires the retry.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If pRetryMinutes < 0 Then
            Exit Sub
        End If
        ' Once the idle time passes the threshold, the countdown starts even if the form has
        ' focus.
        If Misc.GetIdleTime() > 600000 Then
            If pIdleStartTime = DateTime.MaxValue Then
                pIdleStartTime = DateTime.Now
            End If
        Else
            ' While the user is active on this form, the countdown is cancelled and any flashing
            ' stops, then the tick ends.
            If System.Windows.Forms.Form.ActiveForm Is Me Then
                If pIdleStartTime <> DateTime.MaxValue Then
                    pIdleStartTime = DateTime.MaxValue
                    RetryButton.Text = "Retry"
                    If pFormActive = False Then
                        Misc.FlashWindow(Me, Misc.FLASHWINFOFlags.FLASHW_STOP, 0, 0)
                        pFormActive = True
                    End If
                End If
                Exit Sub
            Else
                ' The form is not focused, so the countdown starts from the first tick that sees
                ' it inactive.
                If pIdleStartTime = DateTime.MaxValue Then
                    pIdleStartTime = DateTime.Now
                End If
            End If
        End If

        ' pFormActive makes the flash start once per loss of focus, not on every tick.
        If pFormActive Then
            Misc.FlashWindow(Me, Misc.FLASHWINFOFlags.FLASHW_CAPTION Or Misc.FLASHWINFOFlags.FLASHW_TRAY Or Misc.FLASHWINFOFlags.FLASHW_TIMER, 0, 0)
            pFormActive = False
        End If

        If pIdleStartTime = DateTime.MaxValue Then
            Exit Sub
        End If

        ' ts is the time left. With pRetryMinutes 5, starting 4 minutes ago leaves 60 s and shows
        ' "Retry 60[s]"; starting 2 minutes ago leaves 180 s, which is over 60 s, so it shows
        ' "Retry 3[min]".
        Dim tmr As TimeSpan = TimeSpan.FromMinutes(CDbl(pRetryMinutes))
        Dim ts As TimeSpan = tmr.Subtract(DateTime.Now.Subtract(pIdleStartTime))
        ' Once the period has passed, the form closes itself with AutoRetry and a Retry dialog
        ' result, as if Retry had been pressed.
        If ts.TotalSeconds < 0 Then
            pSolution = ConflictAction.AutoRetry
            Me.DialogResult = Windows.Forms.DialogResult.Retry
            Me.Close()
        ElseIf ts.TotalSeconds <= 60 Then
            RetryButton.Text = String.Format(CultureInfo.InvariantCulture, "Retry {0:f0}[s]", ts.TotalSeconds)
        ElseIf ts.TotalMinutes <= 60 Then
            RetryButton.Text = String.Format(CultureInfo.InvariantCulture, "Retry {0:f0}[min]", ts.TotalMinutes)
        ElseIf ts.TotalHours <= 24 Then
            RetryButton.Text = String.Format(CultureInfo.InvariantCulture, "Retry {0:f0}[h]", ts.TotalHours)
        Else
            ' A remaining time over 24 hours shows no countdown.
            RetryButton.Text = "Retry"
        End If

    End Sub


End Class
