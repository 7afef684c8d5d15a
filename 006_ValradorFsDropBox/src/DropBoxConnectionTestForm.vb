' Runs a one-time connection test for a DropBox setting and shows the results. Load disables OK
' and starts the timer, whose first tick runs Check: it resolves each configured endpoint's host,
' then fills the account fields, and afterwards OK is re-enabled.
Imports System.Net

Public Class DropBoxConnectionTestForm
	Public Setting As DropBoxConnectionSetting

	Const GroupName = "Test"

	Private Sub Check()
		Dim conn As DropBoxFs = Nothing
		Try
			' Setting must be assigned before the form loads; if it is Nothing, the error lands in
			' the Catch below.
			conn = Setting.InnerGetClient()
			conn.GroupName = GroupName

                '----------------
                ' endpoint問い合わせ
                '----------------

                OAuthUriTextBox.Text = My.Settings.AuthorizeUri
            Dim oau = New Uri(OAuthUriTextBox.Text)
            ' Throws if the host cannot be resolved, so the checkbox below stays unchecked and
            ' every later step is skipped.
            Dns.GetHostEntry(oau.Host)
            OAuthUriCheckBox.Checked = True

            ApiUriTextBox.Text = My.Settings.ApiUri
			Dim api = New Uri(ApiUriTextBox.Text)
			Dns.GetHostEntry(api.Host)
			ApiUriCheckBox.Checked = True

                ContentUriTextBox.Text = My.Settings.ContentUri
            Dim cont = New Uri(ContentUriTextBox.Text)
            Dns.GetHostEntry(cont.Host)
            ContentUriResolvedCheck.Checked = True

                '----------------
                ' AccountInfo 問い合わせ
                '----------------

                Dim info = conn.GetAccountInfo()

            TextBoxUri.Text = info.referral_link
            TextBoxName.Text = info.display_name
            TextBoxUID.Text = info.account_id.ToString()
            TextBoxEMail.Text = info.email
            TextBoxCountry.Text = info.country
            TextBoxLocale.Text = info.locale
            DetailTextBox.Text = info.orgstring

        Catch ex As Exception
			' Checkboxes ticked before the failure stay ticked, showing how far the test got.
			DetailTextBox.Text = ex.Message
		End Try

            ' Runs after success or failure, but only when a client was obtained.
            If Not conn Is Nothing Then conn.ResetConnection()

    End Sub

        Private Sub Timer1_Tick(sender As Object, e As System.EventArgs) Handles Timer1.Tick
            ' Stopping first keeps the check to a single run.
            Timer1.Stop()
            Cursor.Current = Cursors.WaitCursor
            Check()
            Cursor.Current = Cursors.Default
            OKButton.Enabled = True
        End Sub

        Private Sub ConnectionTestForm_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
            Me.Icon = DropBoxConnectionSetting.GetDefaultFavicon()
            Timer1.Start()
            OKButton.Enabled = False
        End Sub

    End Class
