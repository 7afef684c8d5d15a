' Runs a one-shot connection check when the form loads. The load handler disables OK and starts a
' timer, and the timer's first tick runs Check under a wait cursor before re-enabling OK. Check
' gets a client from Setting, resolves the host of each configured endpoint in turn, then fetches
' account details and file API credentials, ticking a box after each step. The first failure ends
' the sequence and replaces the detail text with the error message, so the ticked boxes show how
' far the check got.
Imports System.Net
Public Class HubicTestForm

    Dim puser As String
    Dim ppass As String
    Public Property UserName() As String
        Set(ByVal value As String)
            puser = value
        End Set
        Get
            Return puser
        End Get
    End Property
    Public Property Password() As String
        Set(ByVal value As String)
            ppass = value
        End Set
        Get
            Return ppass
        End Get
    End Property
    Dim pSetting As HubicConnectionSetting
    Public Property Setting() As HubicConnectionSetting
        Get
            Return pSetting
        End Get
        Set(ByVal value As HubicConnectionSetting)
            pSetting = value
        End Set
    End Property

    Const GroupName As String = "Test"

    ''' <summary>
    ''' If Setting is Nothing, the resulting exception is caught and shown like any other failure.
    ''' </summary>
    Private Sub Check()

        Dim con As HubicFs = Nothing
        Try

            con = Setting.InnerGetClient
            con.GroupName = GroupName
            Me.AuthEndpointTextBox.Text = My.Settings.AuthorizeUri
            Dim au As New Uri(Me.AuthEndpointTextBox.Text)
            ' GetHostEntry throws when the name does not resolve, which skips the tick below and
            ' every later step.
            Dns.GetHostEntry(au.Host)
            Me.AuthEndpointResolvedCheck.Checked = True

            Me.TokenEndpointTextBox.Text = My.Settings.TokenUri
            Dim au2 As New Uri(Me.TokenEndpointTextBox.Text)
            Dns.GetHostEntry(au2.Host)
            Me.TokenEndpointResolvedCheck.Checked = True

            Me.RedirectUriTextBox.Text = My.Settings.RedirectUri
            Dim au3 As New Uri(Me.RedirectUriTextBox.Text)
            Dns.GetHostEntry(au3.Host)
            Me.RedirectUriResolvedCheckBox.Checked = True


            Me.ApiUriTextBox.Text = My.Settings.ApiUri
            Dim au4 As New Uri(Me.ApiUriTextBox.Text)
            Dns.GetHostEntry(au4.Host)
            Me.ApiUriResolvedCheckBox.Checked = True

            Dim a As HubicFs.AccountInfo = con.GetAccountInfo
            Me.AccountInfoCheckBox.Checked = True

            Me.DetailTextBox.Text = "name: " + a.firstname + " " + a.lastname + vbCrLf + _
            "email: " + a.email + vbCrLf + _
            "activated: " + a.activated.ToString + vbCrLf + _
            "creationdate: " + a.creationdate.ToString + vbCrLf + _
            "language: " + a.language + vbCrLf + _
            "status: " + a.status + vbCrLf + _
            "offer: " + a.offer + vbCrLf

            Dim api As HubicFs.SwiftTokenEndpoint = con.GetFileApiCredentials
            Me.FileApiCredentialCheckBox.Checked = True
            ' Appends to the account details, so both blocks appear together only when every step
            ' succeeds.
            Me.DetailTextBox.Text += "file api token: " + api.token + vbCrLf + _
            "file api endpoint: " + api.endpoint + vbCrLf + _
            "file api expires: " + api.expires.ToString + vbCrLf

        Catch e As Exception
            Me.DetailTextBox.Text = e.Message
        End Try

        ' Runs after both success and failure; con is still Nothing only if getting the client
        ' itself failed.
        If con IsNot Nothing Then
            con.ResetConnection()
        End If
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Stopping the timer first makes the check run once per load instead of on every interval.
        Me.Timer1.Stop()
        Cursor.Current = Cursors.WaitCursor
        Check()
        Cursor.Current = Cursors.Default
        Me.OKButton.Enabled = True
    End Sub

    Private Sub ConnectionTestForm_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Me.Icon = HubicConnectionSetting.GetDefaultFavicon()
        Me.Timer1.Start()
        Me.OKButton.Enabled = False
    End Sub
End Class
