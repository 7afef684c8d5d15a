''' <summary>
''' Exchanges the typed user name and password for a token and secret through the client built from
''' Settings, which must be assigned before OK is clicked. Token and Secret are set only on success,
''' which returns OK and closes the dialog; errors show a message box and leave it open.
''' </summary>
Public Class AuthenticationDialog
    Friend Settings As DropBoxConnectionSetting
    Friend Token As String
    Friend Secret As String

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Try
            Dim cli As DropBoxFs = Settings.InnerGetClient()
            Dim l As String() = cli.GetTokenSecretPair(Me.UserNameTextBox.Text, Me.PasswordTextBox.Text)
            ' The returned array holds the token first and the secret second.
            Token = l(0)
            Secret = l(1)

            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception
            Windows.Forms.MessageBox.Show(ex.ToString)
        End Try

        ' Runs on success and on failure, since the Catch does not exit.
        Windows.Forms.Cursor.Current = Cursors.Default
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub


End Class
