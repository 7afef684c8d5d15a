' Builds the sign-in dialog in code from the AuthDialogLayout helpers. A read-only target box, the
' user name and password boxes, the Remember check box and the buttons are placed at fixed
' heights. Each property reads or writes its control directly, so callers set them before
' ShowDialog and read them afterwards.
Imports System.Windows.Forms

Namespace Valrador.Fs
    ''' <summary>
    ''' Asks for the user name and password for Target. OK closes with DialogResult.OK; the caller
    ''' then reads UserName, Password and Remember.
    ''' </summary>
    Public Class AuthDialog
        Inherits Form

        Private UriTextBox As TextBox
        Private UserNameTextBox As TextBox
        Private PasswordTextBox As TextBox
        Private RememberCheckBox As CheckBox
        ''' <summary>
        ''' Kept apart from the control because Visible reads False while the form is not shown, so
        ''' the check box could not report the value set here.
        ''' </summary>
        Private pShowRememberCheckBox As Boolean = True

        Public Sub New()
            ' With a height of 192, the buttons land at 160, below the check box at 136.
            InitDialog(Me, "Authorization", 192)
            AddLabel(Me, "Enter User Name and Password for", 8)
            UriTextBox = AddTextBox(Me, 24, True)
            AddLabel(Me, "User Name", 48)
            UserNameTextBox = AddTextBox(Me, 64, False)
            AddLabel(Me, "Password", 88)
            PasswordTextBox = AddTextBox(Me, 104, False)
            PasswordTextBox.UseSystemPasswordChar = True
            RememberCheckBox = AddCheckBox(Me, "Remember User Name and Password", 136)
            AddButtons(Me, True)
            ' The target box is read-only and out of the tab order, so typing begins in the user
            ' name box.
            Me.ActiveControl = UserNameTextBox
        End Sub

        Public Property Target() As String
            Get
                Return UriTextBox.Text
            End Get
            Set(ByVal value As String)
                UriTextBox.Text = value
            End Set
        End Property

        Public Property UserName() As String
            Get
                Return UserNameTextBox.Text
            End Get
            Set(ByVal value As String)
                UserNameTextBox.Text = value
            End Set
        End Property

        Public Property Password() As String
            Get
                Return PasswordTextBox.Text
            End Get
            Set(ByVal value As String)
                PasswordTextBox.Text = value
            End Set
        End Property

        Public Property Remember() As Boolean
            Get
                Return RememberCheckBox.Checked
            End Get
            Set(ByVal value As Boolean)
                RememberCheckBox.Checked = value
            End Set
        End Property

        Public Property ShowRememberCheckBox() As Boolean
            Get
                Return pShowRememberCheckBox
            End Get
            Set(ByVal value As Boolean)
                ' Hiding the check box does not clear it; Remember still returns whatever value
                ' was set.
                pShowRememberCheckBox = value
                RememberCheckBox.Visible = value
            End Set
        End Property
    End Class
End Namespace
