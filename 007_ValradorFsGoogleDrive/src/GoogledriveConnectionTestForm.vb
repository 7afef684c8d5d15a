' Tests a Google Drive connection in a dialog: loading disables OK and starts Timer1, whose tick
' runs Check once under a wait cursor. Check resolves the OAuth and API hosts through DNS, ticking
' a box for each, then fills the account fields from the client. Any exception stops the sequence
' and shows its message in the detail box.
Imports Valrador.Fs

Public Class GoogledriveConnectionTestForm
    ''' <summary>
    ''' If left Nothing, Check fails at its first step and shows the exception message.
    ''' </summary>
    Public Setting As GoogledriveConnectionSetting

    Const GroupName = "Test"

    Private Sub Check()
        Dim Client As GoogledriveFs = Nothing
        Try
            Client = Setting.InnerGetClient
            Client.GroupName = GroupName

            '' OAuth API
            OAuthApiUriTextBox.Text = My.Settings.AuthorizeUri
            Dim EndPoint1 As New Uri(OAuthApiUriTextBox.Text)
            ' A failed lookup throws, so its checkbox stays unticked and every later step is
            ' skipped.
            System.Net.Dns.GetHostEntry(EndPoint1.Host)
            OAuthApiUriResolvedCheck.Checked = True

            '' API
            ApiUriTextBox.Text = My.Settings.ApiUri
            Dim EndPoint2 As New Uri(ApiUriTextBox.Text)
            System.Net.Dns.GetHostEntry(EndPoint2.Host)
            ApiUriResolvedCheck.Checked = True

            Dim Account As GoogledriveFs.AccountInfo = Client.GetAccountInfo
            ' Empty fields are skipped, so those boxes keep whatever text they already held.
            If Not String.IsNullOrEmpty(Account.originalstring) Then
                Me.DetailTextBox.Text = Account.originalstring
            End If
            If Not String.IsNullOrEmpty(Account.name) Then
                TextBoxName.Text = Account.name
            End If
            If Not String.IsNullOrEmpty(Account.email) Then
                TextBoxEMail.Text = Account.email
            End If
            If Not String.IsNullOrEmpty(Account.storageQuota_limit) Then
                TextBoxQTotal.Text = Account.storageQuota_limit
            End If
            If Not String.IsNullOrEmpty(Account.storageQuota_usageInDrive) Then
                TextBoxQUsed.Text = Account.storageQuota_usageInDrive
            End If
            If Not String.IsNullOrEmpty(Account.storageQuota_usageInDriveTrash) Then
                TextBoxQTrash.Text = Account.storageQuota_usageInDriveTrash
            End If
        Catch ex As Exception
            Me.DetailTextBox.Text = ex.Message
        End Try
        ' Sits outside the Try so the connection is reset after a failure too. Client is still
        ' Nothing if getting it threw.
        If Not Client Is Nothing Then
            Client.ResetConnection()
        End If
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Stopped first so the check runs only once.
        Timer1.Stop()
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Call Check()
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        OKButton.Enabled = True
    End Sub

    Private Sub ConnectionTestForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Icon = GoogledriveConnectionSetting.GetDefaultFavicon

        Timer1.Start()
        OKButton.Enabled = False
    End Sub
End Class
