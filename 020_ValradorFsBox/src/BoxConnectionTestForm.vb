''' <summary>
''' Checks a connection from a dialog. Loading disables OK and starts a timer, and the first tick
''' runs the check and then enables OK again. The check resolves the configured API host, shows the
''' account details in text boxes, puts any exception message in the detail box, and then resets the
''' client.
''' </summary>
Public Class BoxConnectionTestForm
    Public Setting As BoxConnectionSetting
    Const GroupName = "Test"
    Private Sub Check()
        Dim bcs As BoxFs = Nothing
        Try
            bcs = Setting.InnerGetClient()
            bcs.GroupName = GroupName

            Me.TextBoxApiUri2.Text = My.Settings.ApiUri
            Dim uri As New Uri(Me.TextBoxApiUri2.Text)
            ' If the lookup throws, the checkbox stays unchecked and no account details are
            ' requested.
            System.Net.Dns.GetHostEntry(uri.Host)
            Me.CheckBoxApiUri2.Checked = True

            Dim info As BoxFs.AccountInfo = bcs.GetAccountInfo()

            Me.TextBoxId.Text = info.id
            Me.TextBoxName.Text = info.name
            Me.TextBoxlogin.Text = info.login
            Me.TextBoxLanguage.Text = info.language
            Me.TextBoxQAmount.Text = info.space_amount.ToString
            Me.TextBoxQUsed.Text = info.space_used.ToString
            Me.TextBoxUploadSize.Text = info.max_upload_size.ToString
        Catch ex As Exception
            Me.DetailTextBox.Text = ex.Message
        End Try

        ' This runs after both success and failure; bcs stays Nothing if getting the client threw.
        If bcs IsNot Nothing Then
            bcs.ResetConnection()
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

    Private Sub ConnectionTestForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = BoxConnectionSetting.GetDefaultFavicon
        ' Starting the check from the timer lets the form appear before the blocking check runs.
        Timer1.Start()
        OKButton.Enabled = False
    End Sub
End Class
