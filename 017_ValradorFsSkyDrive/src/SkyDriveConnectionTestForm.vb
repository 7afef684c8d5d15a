''' <summary>
''' Runs a one-time connection check for a SkyDrive setting and shows the results on this form. Load
''' disables OK and starts a timer. The first tick stops the timer, shows a wait cursor and calls
''' Check, which resolves the authorize and token hosts, then fills in the account fields. Any
''' exception ends Check early and shows its message in the detail box.
''' </summary>
Public Class SkyDriveConnectionTestForm
    Public Setting As SkyDriveConnectionSetting

    Private Const GroupName As String = "Test"

    Private Sub Check()
        Dim finder As SkyDriveFs = Nothing
        Try
            finder = Setting.InnerGetClient()
            finder.GroupName = GroupName
            Dim ainfo As SkyDriveFs.AccountInfo
            Me.OAuthUriTextBox.Text = My.Settings.AuthorizeUri
            Dim ouri As New Uri(Me.OAuthUriTextBox.Text)
            ' GetHostEntry throws if the host cannot be resolved, so the checkbox stays unticked
            ' and all later steps are skipped.
            System.Net.Dns.GetHostEntry(ouri.Host)
            Me.OAuthUriCheckBox.Checked = True

            Me.TokenUriTextBox.Text = My.Settings.TokenUri
            Dim turi As New Uri(Me.TokenUriTextBox.Text)
            System.Net.Dns.GetHostEntry(turi.Host)
            Me.TokenUriCheckBox.Checked = True

            ainfo = finder.GetAccountInfo()
            Me.TextBoxId.Text = ainfo.id
            Me.TextBoxName.Text = ainfo.name
            Me.TextBoxFirstName.Text = ainfo.first_name
            Me.TextBoxLastName.Text = ainfo.last_name
            Me.TextBoxLink.Text = ainfo.link
            Me.TextBoxGender.Text = ainfo.gender
            Me.TextBoxLocale.Text = ainfo.locale
            Me.TextBoxUpdate.Text = ainfo.update_time
        Catch ex As Exception
            Me.DetailTextBox.Text = ex.Message
        End Try
        ' This runs after both success and failure, so any client that was obtained has its
        ' connection reset.
        If finder IsNot Nothing Then finder.ResetConnection()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Stopping the timer first makes the check run only once.
        Me.Timer1.Stop()
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Me.Check()
        System.Windows.Forms.Cursor.Current = Cursors.Default
        ' OK is enabled only after Check returns, whatever its outcome.
        Me.OKButton.Enabled = True
    End Sub

    Private Sub ConnectionTestForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = SkyDriveConnectionSetting.GetDefaultFavicon
        Me.Timer1.Start()
        Me.OKButton.Enabled = False
    End Sub
End Class
