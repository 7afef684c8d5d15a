''' <summary>
''' Sets, changes or (with an empty new password) removes the master password. An existing
''' password must be typed again first, and the new one twice.
''' </summary>
Public Class MasterPasswordChangeForm

    Private pMasterPassword As String = ""

    ''' <summary>
    ''' The password in force now; empty or Nothing when there is none.
    ''' </summary>
    Public Property MasterPassword() As String
        Get
            Return pMasterPassword
        End Get
        Set(ByVal value As String)
            pMasterPassword = If(value, "")
            CurrentTextBox.Enabled = (pMasterPassword <> "")
            UpdateEnabled()
        End Set
    End Property

    Public ReadOnly Property NewMasterPassword() As String
        Get
            Return NewTextBox.Text
        End Get
    End Property

    Private Sub UpdateEnabled()
        OKButton.Enabled = (CurrentTextBox.Text = pMasterPassword) AndAlso (NewTextBox.Text = ConfirmTextBox.Text)
    End Sub

    Private Sub TextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CurrentTextBox.TextChanged, NewTextBox.TextChanged, ConfirmTextBox.TextChanged
        UpdateEnabled()
    End Sub

    Private Sub MasterPasswordChangeForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.CarotDAV
    End Sub
End Class
