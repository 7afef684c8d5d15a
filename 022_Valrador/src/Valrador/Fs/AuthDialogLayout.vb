' Places controls at absolute pixel positions on a form. InitDialog fixes the client width at 288
' and the client height from the caller. The text boxes and links are sized from that width and
' anchored left and right, so they stretch with the form. AddButtons places the buttons from the
' client height. InitDialog must therefore run before the other helpers, and AddButtons after the
' height is final.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Valrador.Fs
    ''' <summary>
    ''' Builds the controls of the sign-in dialogs (AuthDialog, OAuth2Dialog, OAuth2LoopbackDialog):
    ''' one column, 8 pixels from the edges, buttons at the bottom right.
    ''' </summary>
    Friend Module AuthDialogLayout

        Friend Sub InitDialog(ByVal f As Form, ByVal title As String, ByVal height As Integer)
            f.Text = title
            f.Icon = My.Resources.Resources.security
            f.AutoScaleMode = AutoScaleMode.Font
            f.ClientSize = New Size(288, height)
            ' The minimum window size is the client size plus 16 and 37 pixels, so the window
            ' cannot be shrunk below the layout.
            f.MinimumSize = New Size(304, height + 37)
            f.StartPosition = FormStartPosition.CenterParent
            f.MaximizeBox = False
            f.MinimizeBox = False
            f.ShowInTaskbar = False
        End Sub

        Friend Function AddLabel(ByVal f As Form, ByVal text As String, ByVal y As Integer) As Label
            Dim c As New Label With {.Text = text, .AutoSize = True, .Location = New Point(8, y)}
            f.Controls.Add(c)
            Return c
        End Function

        Friend Function AddTextBox(ByVal f As Form, ByVal y As Integer, ByVal isreadonly As Boolean) As TextBox
            ' The width is the client width less 16, so 272 on a 288-wide form, leaving 8 pixels
            ' on each side. Read-only boxes are left out of the tab order.
            Dim c As New TextBox With {.Location = New Point(8, y), .Width = f.ClientSize.Width - 16, .ReadOnly = isreadonly, .TabStop = Not isreadonly, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
            f.Controls.Add(c)
            Return c
        End Function

        Friend Function AddCheckBox(ByVal f As Form, ByVal text As String, ByVal y As Integer) As CheckBox
            Dim c As New CheckBox With {.Text = text, .AutoSize = True, .Location = New Point(8, y)}
            f.Controls.Add(c)
            Return c
        End Function

        ''' <summary>Link that opens its own text in the browser; a failure to start one is ignored.</summary>
        Friend Function AddLink(ByVal f As Form, ByVal y As Integer) As LinkLabel
            Dim c As New LinkLabel With {.UseMnemonic = False, .Location = New Point(8, y), .Size = New Size(f.ClientSize.Width - 16, 16), .AutoEllipsis = True, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
            ' The handler captures c and reads its text at click time, so text set after creation
            ' is what opens.
            AddHandler c.LinkClicked, Sub(sender As Object, e As LinkLabelLinkClickedEventArgs)
                                          Try
                                              UriUtil.OpenInBrowser(c.Text)
                                          Catch ex As Exception
                                          End Try
                                      End Sub
            f.Controls.Add(c)
            Return c
        End Function

        ''' <summary>Adds Cancel and, when withok, OK (which closes with DialogResult.OK).</summary>
        Friend Sub AddButtons(ByVal f As Form, ByVal withok As Boolean)
            ' The 24-pixel buttons sit 32 above the bottom, leaving 8 below them; a height of 192
            ' gives y 160. Cancel at x 208 ends at 280, 8 from the edge, and OK at 128 ends 8
            ' before Cancel.
            Dim y As Integer = f.ClientSize.Height - 32
            Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Size = New Size(72, 24), .Location = New Point(208, y), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
            f.Controls.Add(cancel)
            ' CancelButton makes Escape close with Cancel; AcceptButton below makes Enter press
            ' OK.
            f.CancelButton = cancel
            If withok Then
                Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Size = New Size(72, 24), .Location = New Point(128, y), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
                f.Controls.Add(ok)
                f.AcceptButton = ok
            End If
        End Sub

    End Module
End Namespace
