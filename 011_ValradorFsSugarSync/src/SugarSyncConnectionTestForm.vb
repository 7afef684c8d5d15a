''' <summary>
''' Runs a one-shot connection check for Setting. Load disables OK and starts Timer1, so the form is
''' shown before the blocking network work; the first tick stops the timer and runs Check. Check
''' builds a "Test"-group client, confirms the API host resolves, then fills the user, nickname and
''' quota boxes. The message of any failure goes to DetailTextBox, and OK is re-enabled afterwards.
''' </summary>
Public Class SugarSyncConnectionTestForm
    Public Setting As SugarSyncConnectionSetting
    Const GroupName = "Test"
    Private Sub Check()
        Dim scs As SugarSyncFs = Nothing
        Try
            scs = Setting.InnerGetClient()
            scs.GroupName = GroupName

            Me.TextBoxApiUri.Text = My.Settings.ApiUri
            Dim uri As New Uri(Me.TextBoxApiUri.Text)
            ' Throws if the host does not resolve, so Resolved stays unchecked and the sign-in is
            ' skipped.
            System.Net.Dns.GetHostEntry(uri.Host)
            Me.CheckBoxApiUri.Checked = True

            ' Signs in with the refresh token, then reads the user.
            Dim info As SugarSyncFs.AccountInfo = scs.GetAccountInfo()

            Me.TextBoxUserName.Text = info.username
            Me.TextBoxNickname.Text = info.nickname
            Me.TextBoxQLimit.Text = info.quota_limit.ToString
            Me.TextBoxQUsage.Text = info.quota_usage.ToString
        Catch ex As Exception
            Me.DetailTextBox.Text = ex.Message
        End Try

        ' Reached whether Check succeeded or failed midway, so any connections the test opened are
        ' reset; scs stays Nothing only if building the client failed.
        If scs IsNot Nothing Then
            scs.ResetConnection()
        End If
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Timer1.Stop()
        Cursor.Current = Cursors.WaitCursor
        Check()
        Cursor.Current = Cursors.Default
        OKButton.Enabled = True
    End Sub

    Private Sub ConnectionTestForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = SugarSyncConnectionSetting.GetDefaultFavicon
        Timer1.Start()
        OKButton.Enabled = False
    End Sub
End Class
