' A progress dialog that runs BackgroundWorker1 over a list of URIs and, when the work ends
' without error or cancellation, puts the worker's result on the clipboard. The caller supplies
' connection settings, a cache manager and the URIs before showing the form, and MainForm must be
' set by then. The worker starts when the form is first shown. Closing while it runs asks for
' confirmation and then requests cancellation. Errors met in the background are raised through a
' prompt dialog.
Imports System.ComponentModel
Imports Valrador.Fs

Public Class GetPropertyForm
    Public Event TransferFinished As EventHandler
    Public Event RemoteResourceChanged As EventHandler(Of ResourceChangedEventArgs)
    Dim pTitle As String
    Public Property MainForm As MainForm
        Get
            Return pMainForm
        End Get
        Set(ByVal value As MainForm)
            pMainForm = value
        End Set
    End Property

    Dim pMainForm As MainForm
    Dim pCache As CacheManager
    Dim pUriList As List(Of Uri) = New List(Of System.Uri)
    Dim pSetting As ConnectionSettingBase
    Dim pTempSetting As TemporarySetting
    Dim pOnMessageDelegate As EventHandler(Of LogMessageEventArgs)
    Dim pBackgroundException As ExceptionDelegate
    Dim pShowCancelDialog As Boolean

    Sub SetConnectionSetting(ByVal setting As ConnectionSettingBase, ByVal tempsetting As TemporarySetting, ByVal OnMessageDelegate As EventHandler(Of LogMessageEventArgs))
        pSetting = setting
        pTempSetting = tempsetting
        pOnMessageDelegate = OnMessageDelegate
    End Sub

    Sub SetCacheManager(ByVal cm As CacheManager)
        pCache = cm
    End Sub

    ''' <summary>
    ''' Each call appends to the existing list, so repeated calls accumulate URIs. A plain Exception
    ''' is thrown if the worker is already running.
    ''' </summary>
    Sub SetUri(ByVal uris() As Uri)
        If Me.BackgroundWorker1.IsBusy Then
            Throw New Exception()
        End If
        Me.pUriList.AddRange(uris)
    End Sub

    Private Sub GetPropertyForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.MessageTextBox.Text = "Copying Properties"
    End Sub

    ''' <summary>
    ''' The work starts on Shown rather than Load so the dialog is visible first. Focus then returns
    ''' to MainForm, so a Nothing MainForm fails here.
    ''' </summary>
    Private Sub GetPropertyForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Me.MessageTextBox.Focus()
        Me.BackgroundWorker1.WorkerSupportsCancellation = True
        Me.BackgroundWorker1.WorkerReportsProgress = True
        Me.BackgroundWorker1.RunWorkerAsync()
        pBackgroundException = AddressOf BackgroundException
        MainForm.Focus()
    End Sub

    ''' <summary>
    ''' The type argument is ignored. The prompt always offers IgnoreAll, Ignore, Retry and Cancel.
    ''' </summary>
    Private Function BackgroundException(ByVal name As String, ByVal ex As Exception, ByVal type As ErrorPromptType) As ErrorPromptFormResult
        Return ErrorPromptForm.ShowDialog(Me, "Error occurred during retrieving properties.", name, ex, ErrorPromptType.IgnoreAllIgnoreRetryCancel)
    End Function

    ''' <summary>
    ''' Only user closes are filtered. If the worker is idle, the form closes. If a confirmation is
    ''' already open, repeat close requests are swallowed. Answering No keeps the form open, unless
    ''' the worker finished while the box was up. Yes requests cancellation and lets the close
    ''' proceed.
    ''' </summary>
    Private Sub GetPropertyForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            If Not Me.BackgroundWorker1.IsBusy Then
                e.Cancel = False
            ElseIf Me.pShowCancelDialog Then
                e.Cancel = True
            Else
                Me.pShowCancelDialog = True
                Dim ret As DialogResult = MessageBox.Show("Are you sure to cancel copy?", _
                        "Cancel copy", _
                        MessageBoxButtons.YesNo, _
                        MessageBoxIcon.Question, _
                        MessageBoxDefaultButton.Button2)
                Me.pShowCancelDialog = False
                If ret <> System.Windows.Forms.DialogResult.Yes AndAlso Me.BackgroundWorker1.IsBusy Then
                    e.Cancel = True
                Else
                    Me.BackgroundWorker1.CancelAsync()
                End If
            End If
        End If
    End Sub

    Private Sub GetPropertyForm_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        ' Requests cancellation so the worker is asked to stop once the form is gone.
        Me.BackgroundWorker1.CancelAsync()
    End Sub

    Private Delegate Function ExceptionDelegate(ByVal name As String, ByVal ex As Exception, ByVal type As ErrorPromptType) As ErrorPromptFormResult

    Private Delegate Sub MessageDelegate(ByVal message As String)
    ''' <summary>
    ''' Text may come from the worker thread, so the call is re-posted to the UI thread with
    ''' BeginInvoke before the text box is touched.
    ''' </summary>
    Private Sub SetMessage(ByVal message As String)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New MessageDelegate(AddressOf SetMessage), message)
        Else
            Me.SourceTextBox.Text = message
        End If
    End Sub

    Private Sub m_CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_CancelButton.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Pairs a target URI with its resource info and a download name.
    ''' </summary>
    Private Class OleDownList
        Public Target As Uri
        Public ResourceInfo As ResourceInfo
        Public DownName As String
        Public Sub New(ByVal target As Uri, ByVal ris As ResourceInfo, ByVal downname As String)
            Me.Target = target
            Me.ResourceInfo = ris
            Me.DownName = downname
        End Sub
    End Class

    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        ' The clipboard is set only on clean completion. The form closes in every case, including
        ' errors and cancellation.
        If e.Error Is Nothing AndAlso Not e.Cancelled Then
            Clipboard.SetDataObject(e.Result)
        End If
        Me.Close()
    End Sub
End Class
