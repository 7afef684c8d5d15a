' Modal dialog that reports a server certificate validation failure and lets the user choose
' Ignore, Retry or Cancel. The shared ShowDialog creates the form, sets the message, target and
' policy error flags, shows it, and returns the button's DialogResult. Setting PolicyError
' rewrites three status labels, each red when its flag bit is set and black otherwise. The form is
' disposed when ShowDialog returns, so the caller receives only the DialogResult.
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Public Class ServerCertErrorPromptForm
    Private pMessage As String = String.Empty
    Private pPolicyError As SslPolicyErrors
    Private pTarget As String = String.Empty

    Public Property Message() As String
        Get
            Return pMessage
        End Get
        Set(ByVal value As String)
            ' Both Nothing and an empty string become the default text, so after any set Message
            ' is never empty.
            If value Is Nothing Then value = String.Empty
            If value.Length = 0 Then value = "Server certificate error occurred."
            pMessage = value
        End Set
    End Property

    Public Property PolicyError() As SslPolicyErrors
        Get
            Return pPolicyError
        End Get
        Set(ByVal value As SslPolicyErrors)
            pPolicyError = value

            ' SslPolicyErrors is a bit mask, so each check uses And to test a single bit. For
            ' example, a value with both chain errors and name mismatch turns the first two labels
            ' red and leaves the third black.
            If (pPolicyError And System.Net.Security.SslPolicyErrors.RemoteCertificateChainErrors) <> 0 Then
                Me.ChainErrorLabel.Text = "Server certificate is not issued by trusted authority."
                Me.ChainErrorLabel.ForeColor = Color.Red
            Else
                Me.ChainErrorLabel.Text = "Server certificate is issued by trusted authority."
                Me.ChainErrorLabel.ForeColor = Color.Black
            End If

            If (pPolicyError And System.Net.Security.SslPolicyErrors.RemoteCertificateNameMismatch) <> 0 Then
                Me.NameMismatchLabel.Text = "Server certificate is not issued for the connected server."
                Me.NameMismatchLabel.ForeColor = Color.Red
            Else
                Me.NameMismatchLabel.Text = "Server certificate is issued for the connected server."
                Me.NameMismatchLabel.ForeColor = Color.Black
            End If

            If (pPolicyError And System.Net.Security.SslPolicyErrors.RemoteCertificateNotAvailable) <> 0 Then
                Me.NotAvailableLabel.Text = "Server certificate is not available any more."
                Me.NotAvailableLabel.ForeColor = Color.Red
            Else
                Me.NotAvailableLabel.Text = "Server Certificate is still available."
                Me.NotAvailableLabel.ForeColor = Color.Black

            End If

        End Set
    End Property

    Public Property Target() As String
        Get
            Return pTarget
        End Get
        Set(ByVal value As String)
            ' Nothing is turned into an empty string, so the text box never receives Nothing.
            If value Is Nothing Then value = String.Empty
            pTarget = value
            Me.TargetTextBox.Text = pTarget
        End Set
    End Property

    Private Sub ServerCertErrorPromptForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Me.Activate()
        ' Shown fires once the form is visible, so focus moves to the accept button here.
        ' AcceptButton must be a Button; if it is Nothing, Focus throws a NullReferenceException.
        DirectCast(Me.AcceptButton, Button).Focus()
    End Sub

    Private Sub IgnoreButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles IgnoreButton.Click
        ' Setting DialogResult on a modal form closes it, and ShowDialog returns this value.
        Me.DialogResult = Windows.Forms.DialogResult.Ignore
    End Sub

    Private Sub RetryButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RetryButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.Retry
    End Sub

    Private Sub m_CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_CancelButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Public Overloads Shared Function ShowDialog(ByVal owner As IWin32Window, ByVal message As String, ByVal policyerror As SslPolicyErrors, ByVal target As String) As DialogResult
        ' Using disposes the form after the dialog closes, including when an exception is thrown.
        Using f As New ServerCertErrorPromptForm
            f.Message = message
            f.Target = target
            f.PolicyError = policyerror
            ' The Shown handler later moves focus to the accept button.
            f.RetryButton.Focus()
            Return f.ShowDialog(owner)
        End Using
    End Function

    Private Sub ServerCertErrorPromptForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.CarotDAV
    End Sub
End Class
