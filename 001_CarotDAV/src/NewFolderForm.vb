''' <summary>
''' Dialog that asks for a folder name. NewFolderName reads and writes the text box directly, and
''' the OK button sets DialogResult to OK, which closes the modal dialog.
''' </summary>
Public Class NewFolderForm
    Public Property NewFolderName() As String
        Get
            ' The text is returned exactly as typed, with no trimming or checks.
            Return FolderNameTextBox.Text
        End Get
        Set(ByVal value As String)
            FolderNameTextBox.Text = value
        End Set
    End Property

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub NewFolderForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.CarotDAV
    End Sub
End Class
