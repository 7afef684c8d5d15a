' Runs a connection test against the Copy service and shows the results on the form. Load disables
' OK and starts a timer, and the first tick runs the check under a wait cursor before enabling OK.
' The check resolves the OAuth and API hosts by DNS, then fills the text boxes with account
' details. Any exception's message goes to the detail box.
Imports System.Net

Public Class CopyConnectionTestForm
    Public Setting As CopyConnectionSetting

    Private Const GroupName As String = "Test"

    Private Sub Check()
        Dim f As CopyFs = Nothing

        ' The steps run in order and the first failure skips the rest, so the ticked boxes show
        ' how far the check got.
        Try
            f = Setting.InnerGetClient
            f.GroupName = GroupName

            OAuthUriTextBox.Text = CopyFs.OAuthAuthEndPoint
            Dim ou As New Uri(OAuthUriTextBox.Text)
            Dns.GetHostEntry(ou.Host)
            OAuthUriCheckBox.Checked = True

            ApiUriTextBox.Text = CopyFs.ApiUriBase
            Dim au As New Uri(ApiUriTextBox.Text)
            Dns.GetHostEntry(au.Host)
            ApiUriCheckBox.Checked = True

            Dim ai As CopyFs.AccountInfo = f.GetAccountInfo

            TextBoxID.Text = ai.id
            TextBoxFirstName.Text = ai.first_name
            TextBoxLastName.Text = ai.last_name
            TextBoxEMail.Text = ai.email
            TextBoxStorageSaved.Text = ai.storage_saved.ToString
            TextBoxStorageQuota.Text = ai.storage_quota.ToString
            TextBoxStorageUsed.Text = ai.storage_used.ToString

            DetailTextBox.Text = ai.orgstring

        Catch ex As Exception
            DetailTextBox.Text = ex.Message
        End Try

        ' Runs on success and on failure; f stays Nothing if InnerGetClient threw.
        If f IsNot Nothing Then
            f.ResetConnection()
        End If
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Stopping first makes the check run only once.
        Timer1.Stop()

        Cursor.Current = Cursors.WaitCursor
        Check()
        Cursor.Current = Cursors.Default

        OKButton.Enabled = True
    End Sub

    Private Sub ConnectionTestForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Icon = CopyConnectionSetting.GetDefaultFavicon
        ' The check runs from the timer rather than here, so Load returns before the blocking
        ' network calls start.
        Timer1.Start()

        OKButton.Enabled = False
    End Sub

End Class
