''' <summary>
''' Shows a modal error prompt and reports which action the user chose. The shared ShowDialog fills
''' the private fields, shows the form, and copies Action and ToAll into an ErrorPromptFormResult.
''' Load picks the buttons for the ErrorPromptType. Shown puts the taskbar entry into an error state
''' and starts Timer1. Each button sets Action and ToAll and closes the form, while each timer tick
''' runs a countdown that picks AutoRetry once the user has been away or the window inactive for
''' pRetryMinutes.
''' </summary>
Public Class ErrorPromptForm
    Private pEx As Exception
    Private pMessage As String = String.Empty
    Private pTarget As String = String.Empty
    Private pType As ErrorPromptType
    Private pAction As ErrorAction
    Private pToAll As Boolean
    Private pRetryCount As Integer
    ''' <summary>
    ''' A negative value turns the countdown off, because Timer1_Tick returns at once.
    ''' </summary>
    Private pRetryMinutes As Integer
    ''' <summary>
    ''' DateTime.MaxValue means no countdown is running; any other value is the moment the countdown
    ''' started.
    ''' </summary>
    Private pIdleStartTime As DateTime
    Private pCost As Long
    Private pProgress As Long
    ''' <summary>
    ''' True until a flash is requested; False while the window is flashing, so flashing starts and
    ''' stops only once per change.
    ''' </summary>
    Private pFormActive As Boolean


    Public Property Exception() As Exception
        Get
            Exception = pEx
        End Get
        Set(ByVal value As Exception)
            pEx = value
        End Set
    End Property

    Public Property Message() As String
        Get
            Message = pMessage
        End Get
        Set(ByVal value As String)
            ' Null and empty values both become the default text, so the label is never blank.
            If value Is Nothing Then
                value = String.Empty
            End If

            If value.Length = 0 Then
                value = "Unknown error occurred."
            End If
            pMessage = value
        End Set
    End Property

    Public Property Target() As String
        Get
            Target = pTarget
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            pTarget = value
        End Set
    End Property

    Public Property Type() As ErrorPromptType
        Get
            Type = pType
        End Get
        Set(ByVal value As ErrorPromptType)
            pType = value
        End Set
    End Property

    Public Property Action() As ErrorAction
        Get
            Action = pAction
        End Get
        Set(ByVal value As ErrorAction)
            pAction = value
        End Set
    End Property

    Public Property ToAll() As Boolean
        Get
            ToAll = pToAll
        End Get
        Set(ByVal value As Boolean)
            pToAll = value
        End Set
    End Property

    Private Sub ErrorPromptForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.CarotDAV
        Me.MessageLabel.Text = pMessage
        Me.TargetTextBox.Text = pTarget
        Me.DescTextBox.Text = pEx.ToString()

        ' Cancel is visible for every type; a type not listed here makes Load throw
        ' NotImplementedException.
        Select Case Me.Type
            Case ErrorPromptType.RetryCancel
                Me.IgnoreAllButton.Visible = False
                Me.IgnoreButton.Visible = False
                Me.RetryButton.Visible = True
                Me.m_CancelButton.Visible = True

            Case ErrorPromptType.IgnoreCancel
                Me.IgnoreAllButton.Visible = False
                Me.IgnoreButton.Visible = True
                Me.RetryButton.Visible = False
                Me.m_CancelButton.Visible = True

            Case ErrorPromptType.IgnoreRetryCancel
                Me.IgnoreAllButton.Visible = False
                Me.IgnoreButton.Visible = True
                Me.RetryButton.Visible = True
                Me.m_CancelButton.Visible = True

            Case ErrorPromptType.IgnoreAllIgnoreCancel
                Me.IgnoreAllButton.Visible = True
                Me.IgnoreButton.Visible = True
                Me.RetryButton.Visible = False
                Me.m_CancelButton.Visible = True

            Case ErrorPromptType.IgnoreAllIgnoreRetryCancel
                Me.IgnoreAllButton.Visible = True
                Me.IgnoreButton.Visible = True
                Me.RetryButton.Visible = True
                Me.m_CancelButton.Visible = True

            Case Else
                Throw New NotImplementedException()
        End Select

        If pRetryCount >= 2 Then
            Me.Text = "Error"
        Else
            Me.Text = "Error"
        End If
    End Sub

    Private Sub ErrorPromptForm_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        TaskbarManager.SetProgressState(Me, TaskbarManager.TaskbarProgressBarStatus.Error)

        ' The progress value is set only when there is a positive total.
        If pCost > 0 Then
            TaskbarManager.SetProgressValue(Me, CULng(pProgress), CULng(pCost))
        End If

        pFormActive = True
        pIdleStartTime = DateTime.MaxValue
        Me.Timer1.Start()
    End Sub

    ''' <summary>
    ''' Only this handler sets ToAll to True. Every button returns DialogResult.OK, so callers must
    ''' read Action rather than DialogResult.
    ''' </summary>
    Private Sub IgnoreAllButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles IgnoreAllButton.Click
        Me.ToAll = True
        Me.Action = ErrorAction.Ignore
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub IgnoreButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles IgnoreButton.Click
        Me.ToAll = False
        Me.Action = ErrorAction.Ignore
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub RetryButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RetryButton.Click
        Me.ToAll = False
        Me.Action = ErrorAction.Retry
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub m_CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_CancelButton.Click
        Me.ToAll = False
        Me.Action = ErrorAction.Cancel
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    ''' <summary>
    ''' The fields must be set before f.ShowDialog, because Load and Shown read them. The retry
    ''' period from Misc.CalcRandomizedRetryPeriod is used as a number of minutes. If the form
    ''' closes without a button or a timeout, Action keeps its default value.
    ''' </summary>
    Public Overloads Shared Function ShowDialog(ByVal owner As IWin32Window, ByVal message As String, ByVal target As String, ByVal ex As Exception, ByVal type As ErrorPromptType, ByVal userretrycount As Integer, ByVal progress As Long, ByVal cost As Long) As ErrorPromptFormResult
        Dim result As New ErrorPromptFormResult()

        Using f As New ErrorPromptForm()
            f.Message = message
            f.Target = target
            f.Exception = ex
            f.Type = type
            f.pRetryCount = userretrycount
            f.pRetryMinutes = Misc.CalcRandomizedRetryPeriod(userretrycount)
            f.pCost = cost
            f.pProgress = progress
            f.ShowDialog(owner)

            result.Action = f.Action
            result.ToAll = f.ToAll
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Each tick either starts the countdown, resets it, or updates the Retry label and ends with
    ''' AutoRetry when time runs out.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If pRetryMinutes < 0 Then
            Exit Sub
        End If

        ' When the value from Misc.GetIdleTime exceeds 10*60*1000 (600000), the user counts as
        ' idle, and the countdown starts if it is not already running.
        If Misc.GetIdleTime() > (10 * 60 * 1000) Then
            If pIdleStartTime = DateTime.MaxValue Then
                pIdleStartTime = Date.Now
            End If
        ElseIf Me Is Form.ActiveForm Then
            If pIdleStartTime = DateTime.MaxValue Then
                Exit Sub
            Else
                pIdleStartTime = DateTime.MaxValue
                Me.RetryButton.Text = "Retry"

                If pFormActive = False Then
                    Misc.FlashWindow(Me, Misc.FLASHWINFOFlags.FLASHW_STOP, 0, 0)
                    pFormActive = True
                End If

                Exit Sub
            End If
        Else
            If pIdleStartTime = DateTime.MaxValue Then
                pIdleStartTime = Date.Now
            End If
        End If

        ' The flash is requested once when the countdown begins; pFormActive stays False until the
        ' form is focused again.
        If pFormActive Then
            Misc.FlashWindow(Me, Misc.FLASHWINFOFlags.FLASHW_CAPTION Or Misc.FLASHWINFOFlags.FLASHW_TRAY Or Misc.FLASHWINFOFlags.FLASHW_TIMER, 0, 0)
            pFormActive = False
        End If

        If pIdleStartTime = DateTime.MaxValue Then
            Exit Sub
        End If

        ' For example, pRetryMinutes = 5 with 4 minutes 30 seconds elapsed since pIdleStartTime
        ' gives rest = 30 seconds.
        Dim rest As TimeSpan = TimeSpan.FromMinutes(pRetryMinutes).Subtract(Date.Now.Subtract(pIdleStartTime))

        ' Once the period has passed, the dialog closes with AutoRetry, which lets callers tell it
        ' apart from a Retry click.
        If rest.TotalSeconds < 0 Then
            Me.ToAll = False
            Me.Action = ErrorAction.AutoRetry
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Else
            ' f0 rounds the value, so rest = 90 s shows "Retry 2[min]", and 30 s shows "Retry
            ' 30[s]".
            If rest.TotalSeconds <= 60 Then
                Me.RetryButton.Text = String.Format(System.Globalization.CultureInfo.InvariantCulture, "Retry {0:f0}[s]", rest.TotalSeconds)
            ElseIf rest.TotalMinutes <= 60 Then
                Me.RetryButton.Text = String.Format(System.Globalization.CultureInfo.InvariantCulture, "Retry {0:f0}[min]", rest.TotalMinutes)
            ElseIf rest.TotalHours <= 24 Then
                Me.RetryButton.Text = String.Format(System.Globalization.CultureInfo.InvariantCulture, "Retry {0:f0}[h]", rest.TotalHours)
            Else
                Me.RetryButton.Text = "Retry"
            End If
        End If
    End Sub
End Class

Public Class ErrorPromptFormResult
    Public Action As ErrorAction
    Public ToAll As Boolean
End Class
