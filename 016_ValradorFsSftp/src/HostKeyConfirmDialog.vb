''' <summary>
''' Lets the user review a server's host key before accepting it. Target, HostKey and
''' HostKeyFingerPrint read and write the dialog's text boxes directly, and clicking OK closes the
''' dialog with DialogResult.OK. IsSame is only a stored flag that the Load handler reads once, so
''' callers must set it before showing the dialog. When it is true, the label reports an unchanged
''' key, the OK button is hidden, and Cancel is relabelled "OK" and becomes the accept button.
''' </summary>
Public Class HostKeyConfirmDialog
    Private _same As Boolean

    Private Sub ButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Public Property IsSame() As Boolean
        Get
            Return Me._same
        End Get
        Set(ByVal value As Boolean)
            Me._same = value
        End Set
    End Property

    Public Property Target() As String
        Get
            Return Me.UriTextBox.Text
        End Get
        Set(ByVal value As String)
            Me.UriTextBox.Text = value
        End Set
    End Property

    Public Property HostKey() As String
        Get
            Return Me.TextBoxHostKey.Text
        End Get
        Set(ByVal value As String)
            Me.TextBoxHostKey.Text = value
        End Set
    End Property

    Public Property HostKeyFingerPrint() As String
        Get
            Return Me.TextBoxFingerPrint.Text
        End Get
        Set(ByVal value As String)
            Me.TextBoxFingerPrint.Text = value
        End Set
    End Property

    Private Sub HostKeyConfirmDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = Global.Valrador.Fs.Sftp.My.Resources.Resources.security
        If Me.IsSame Then
            Me.Label1.Text = "Same HostKey."
            Me.ButtonOK.Visible = False
            Me.ButtonCancel.Text = "OK"
            Me.AcceptButton = Me.ButtonCancel
        End If
    End Sub
End Class
