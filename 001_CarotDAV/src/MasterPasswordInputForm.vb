''' <summary>
''' Asks for the master password of encrypted settings at start. OK tries the password, Ignore
''' starts with empty settings, Exit (Cancel) ends the program.
''' </summary>
Public Class MasterPasswordInputForm

    ''' <summary>
    ''' Set when the password tried before was wrong; the dialog then says so.
    ''' </summary>
    Public Property PasswordInvalid() As Boolean
        Get
            Return InvalidLabel.Visible
        End Get
        Set(ByVal value As Boolean)
            InvalidLabel.Visible = value
        End Set
    End Property

    Public ReadOnly Property MasterPassword() As String
        Get
            Return PasswordTextBox.Text
        End Get
    End Property

    Private Sub MasterPasswordInputForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.CarotDAV
    End Sub
End Class
