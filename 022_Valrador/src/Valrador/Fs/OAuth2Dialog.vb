Imports System.Windows.Forms

Namespace Valrador.Fs
    ''' <summary>
    ''' Shows the authorization link for Target; the user authorizes in the browser and pastes the
    ''' code the site gives. OK closes with DialogResult.OK; the caller then reads Code and Remember.
    ''' </summary>
    Public Class OAuth2Dialog
        Inherits Form

        Private UriTextBox As TextBox
        Private LinkLabel1 As LinkLabel
        Private CodeTextBox As TextBox
        Private RememberCheckBox As CheckBox
        ''' <summary>
        ''' Backs the getter because Visible reads False while the form is not shown, even after the
        ''' check box has been made visible.
        ''' </summary>
        Private pShowRememberCheckBox As Boolean = True

        Public Sub New()
            InitDialog(Me, "Web Authorization", 216)
            AddLabel(Me, "Authorization for", 8)
            UriTextBox = AddTextBox(Me, 24, True)
            AddLabel(Me, "Step1: Open Link Below", 48)
            LinkLabel1 = AddLink(Me, 64)
            AddLabel(Me, "Step2: Authorize the application on the site", 88)
            AddLabel(Me, "Step3: Paste the code and click ""OK""", 108)
            CodeTextBox = AddTextBox(Me, 124, False)
            RememberCheckBox = AddCheckBox(Me, "Remember Authorization Info", 156)
            AddButtons(Me, True)
            ' Focus starts in the code box, so the user can paste the code straight away.
            Me.ActiveControl = CodeTextBox
        End Sub

        Public Property Target() As String
            Get
                Return UriTextBox.Text
            End Get
            Set(ByVal value As String)
                UriTextBox.Text = value
            End Set
        End Property

        Public Property AuthorizationEndpoint() As String
            Get
                Return LinkLabel1.Text
            End Get
            Set(ByVal value As String)
                ' The link shows the authorization address itself as its text.
                LinkLabel1.Text = value
            End Set
        End Property

        Public ReadOnly Property Code() As String
            Get
                ' Trimmed, so blanks picked up when pasting are dropped; it is empty when nothing
                ' was pasted.
                Return CodeTextBox.Text.Trim
            End Get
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
                pShowRememberCheckBox = value
                ' Hiding the check box does not change Remember, which keeps whatever value was
                ' set.
                RememberCheckBox.Visible = value
            End Set
        End Property
    End Class
End Namespace
