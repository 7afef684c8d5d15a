Public Class DestinationForm

    Private pMethod As DestinationMethodType

    Public Property Method() As DestinationMethodType
        Get
            Return pMethod
        End Get
        Set(ByVal value As DestinationMethodType)
            pMethod = value
        End Set
    End Property

    Public Property Source() As String
        Get
            Return SourceTextBox.Text
        End Get
        Set(ByVal value As String)
            SourceTextBox.Text = value
        End Set
    End Property

    Public Property Destination() As String
        Get
            Return DestinationTextBox.Text
        End Get
        Set(ByVal value As String)
            DestinationTextBox.Text = value
        End Set
    End Property


    Public Sub Initialize(ByVal method As DestinationMethodType, _
                          ByVal sourceuri As Uri)
        Me.Method = method
        ' Call before showing, since Load copies this source into the destination.
        SourceTextBox.Text = sourceuri.ToString
    End Sub

    Private Sub DestinationForm_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Me.Icon = My.Resources.CarotDAV

        '初期値
        DestinationTextBox.Text = SourceTextBox.Text

        ' Any other method keeps the designer's "OK" label and hidden depth panel.
        Select Case Method
            Case DestinationMethodType.Copy
                OKButton.Text = "Copy"
                DepthPanel.Visible = True

            Case DestinationMethodType.Move
                OKButton.Text = "Move"
                DepthPanel.Visible = False
        End Select

        '選択範囲指定
        Dim idx As Integer = DestinationTextBox.Text.LastIndexOf("/")
        If idx = DestinationTextBox.Text.Length - 1 Then
            idx = DestinationTextBox.Text.LastIndexOf("/", idx - 1)
        End If
        If idx >= 0 Then
            DestinationTextBox.Select(idx + 1, DestinationTextBox.Text.Length - idx - 1)
        End If
    End Sub

    Private Sub DestinationForm_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown
        '表示後
        DestinationTextBox.Focus()
    End Sub

    Private Sub OKButton_Click(sender As System.Object, e As System.EventArgs) Handles OKButton.Click
        ' Only Cancel gets its result from the designer, so OK sets it here.
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub DestinationTextBox_TextChanged(sender As System.Object, e As System.EventArgs) Handles DestinationTextBox.TextChanged
        ' Comparison is exact and case-sensitive. When Load copies a non-empty source in, this
        ' fires with equal texts, so OK starts disabled.
        OKButton.Enabled = SourceTextBox.Text <> DestinationTextBox.Text
    End Sub
End Class
