''' <summary>
''' Asks for the URL the service is to fetch (TargetUri) and the name to save it under
''' (TargetPath; blank means the URL's last name). OK closes only on an absolute http(s) URL.
''' </summary>
Public Class URLUploadForm
    Inherits Form

    ''' <summary>
    ''' Both text boxes stretch with the form's width through their left and right anchors, so the
    ''' URL box stays full width when the dialog is resized.
    ''' </summary>
    Private UrlTextBox As New TextBox With {.Location = New Point(8, 24), .Width = 352, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
    Private NameTextBox As New TextBox With {.Location = New Point(8, 72), .Width = 352, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}

    Public Sub New()
        Me.Text = "Save from URL"
        Me.ClientSize = New Size(368, 136)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Dim okbutton As New Button With {.Text = "OK", .Size = New Size(72, 24), .Location = New Point(208, 104), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        ' Cancel closes the dialog through its DialogResult alone, while OK has none, so only
        ' OKButton_Click decides whether OK closes.
        Dim cancelbutton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Size = New Size(72, 24), .Location = New Point(288, 104), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        AddHandler okbutton.Click, AddressOf OKButton_Click
        Me.Controls.AddRange(New Control() {New Label With {.Text = "URL", .AutoSize = True, .Location = New Point(8, 8)}, UrlTextBox,
            New Label With {.Text = "File name (blank: the name in the URL)", .AutoSize = True, .Location = New Point(8, 56)}, NameTextBox, okbutton, cancelbutton})
        ' Enter runs OKButton_Click and Esc cancels, through these two properties.
        Me.AcceptButton = okbutton
        Me.CancelButton = cancelbutton
    End Sub

    Public ReadOnly Property TargetUri() As Uri
        Get
            Dim u As Uri = Nothing
            ' The text is trimmed, and only an absolute http or https URI is accepted; a relative
            ' text such as "files/a.txt" or another scheme gives Nothing.
            If Uri.TryCreate(UrlTextBox.Text.Trim, UriKind.Absolute, u) AndAlso (u.Scheme = Uri.UriSchemeHttp OrElse u.Scheme = Uri.UriSchemeHttps) Then Return u
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property TargetPath() As String
        Get
            ' Returned as typed, without trimming.
            Return NameTextBox.Text
        End Get
    End Property

    Private Sub OKButton_Click(sender As Object, e As EventArgs)
        ' On an invalid URL the dialog stays open with focus back on the URL box, because
        ' DialogResult is left unset.
        If TargetUri Is Nothing Then
            MessageBox.Show("Enter valid URL.")
            UrlTextBox.Focus()
            Return
        End If
        Me.DialogResult = DialogResult.OK
    End Sub
End Class
