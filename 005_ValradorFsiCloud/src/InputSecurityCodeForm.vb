''' <summary>Asks for a verification code of CodeLength digits; Message tells of a failed try.</summary>
Public Class InputSecurityCodeForm
    Inherits Form

    ''' <summary>
    ''' The label starts with a prompt. DoAuthorization replaces it through Message with the
    ''' exception's text after a rejected code, then shows this same instance again.
    ''' </summary>
    Private ReadOnly MessageLabel As New Label With {.Dock = DockStyle.Top, .Text = "Enter the verification code."}
    Private ReadOnly CodeTextBox As New TextBox With {.Dock = DockStyle.Top}
    Private ReadOnly TrustCheckBox As New CheckBox With {.Dock = DockStyle.Top, .Text = "Trust this computer"}

    Public Sub New()
        Me.Text = "Verification Code"
        Me.ClientSize = New Size(288, 112)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True}
        buttons.Controls.Add(cancel)
        buttons.Controls.Add(ok)
        ' Docked controls are laid out in reverse of the order they are added, so adding the label
        ' last puts it at the top, with the text box under it, then the check box. The button
        ' panel docks to the bottom.
        Me.Controls.Add(TrustCheckBox)
        Me.Controls.Add(CodeTextBox)
        Me.Controls.Add(MessageLabel)
        Me.Controls.Add(buttons)
        Me.AcceptButton = ok
        Me.CancelButton = cancel
        ' Focus starts in the code box so the user can type the code and press Enter.
        Me.ActiveControl = CodeTextBox
    End Sub

    ''' <summary>
    ''' This only caps how many characters can be typed. DoAuthorization sets 6 for hsa2 and 4 for
    ''' hsa.
    ''' </summary>
    Public Property CodeLength As Integer
        Get
            Return CodeTextBox.MaxLength
        End Get
        Set(value As Integer)
            CodeTextBox.MaxLength = value
        End Set
    End Property

    Public Property ShowTrustCheckBox As Boolean
        Get
            Return TrustCheckBox.Visible
        End Get
        Set(value As Boolean)
            TrustCheckBox.Visible = value
        End Set
    End Property

    Public Property Trust As Boolean
        Get
            Return TrustCheckBox.Checked
        End Get
        Set(value As Boolean)
            TrustCheckBox.Checked = value
        End Set
    End Property

    Public ReadOnly Property SecurityCode As String
        Get
            ' The code is trimmed so stray spaces are not sent to Verify.
            Return CodeTextBox.Text.Trim
        End Get
    End Property

    Public Property Message As String
        Get
            Return MessageLabel.Text
        End Get
        Set(value As String)
            MessageLabel.Text = value
        End Set
    End Property
End Class
