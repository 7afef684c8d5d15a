Imports System.Net.Security
Imports Valrador.Data
Imports System.Net
Imports System.Windows.Forms
''' <summary>
''' A diagnostic dialog that tests an IMAP connection stage by stage and ticks one checkbox per
''' stage passed: the URI parses, the host resolves, the certificate checks (for imaps URIs only),
''' the listing succeeds and a capability response arrives. Load disables OK and starts a timer. Its
''' tick runs Check and then enables OK. Check gets its client from Setting and, after the listing
''' attempt, reads the setting's last certificate error. The dialog's caller must therefore assign
''' Setting before the timer fires.
''' </summary>
Public Class ImapConnectionTestForm

#Region "Properties"
    Public Property TargetUri() As String
        Get
            Return Me.UriTextBox.Text
        End Get
        Set(ByVal value As String)
            Me.UriTextBox.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Username and Password only store values for callers; Check never reads them.
    ''' </summary>
    Private puser, ppass As String
    Public Property Username() As String
        Get
            Return Me.puser
        End Get
        Set(ByVal value As String)
            puser = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return Me.ppass
        End Get
        Set(ByVal value As String)
            ppass = value
        End Set
    End Property

    ''' <summary>
    ''' Check uses this without a null test, so a missing setting surfaces through the outer catch
    ''' as an exception message.
    ''' </summary>
    Private pSetting As ImapConnectionSetting

    Public Property Setting() As ImapConnectionSetting
        Get
            Return pSetting
        End Get
        Set(ByVal value As ImapConnectionSetting)
            pSetting = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Given to the client as its GroupName for every test connection.
    ''' </summary>
    Private Const GroupName As String = "Test"
    Private Sub Check()
        Dim testUri As Uri = Nothing
        Dim client As Valrador.Fs.Imap.ImapFs = Nothing
        Dim info As ResourceInfo()
        Try
            ' An unparsable URI ends the test silently, leaving every box unticked.
            If Uri.TryCreate(Me.UriTextBox.Text, UriKind.Absolute, testUri) = False Then
                Return
            End If
            Me.ValidURICheck.Checked = True
            ' Certificate boxes are enabled only for imaps URIs, so plain connections leave them
            ' greyed out.
            If Valrador.Fs.Imap.ImapUriParser.IsImaps(testUri) Then
                Me.CertChainCheckBox.Enabled = True
                Me.CertNameCheckBox.Enabled = True
                Me.CertAvailCheckBox.Enabled = True
            Else
                Me.CertChainCheckBox.Enabled = False
                Me.CertNameCheckBox.Enabled = False
                Me.CertAvailCheckBox.Enabled = False
            End If

            Dim address As IPAddress = Nothing
            ' A literal IP address has no name to resolve, so that step shows as indeterminate.
            If IPAddress.TryParse(testUri.Host, address) Then
                Me.ResolveDNSCheck.CheckState = CheckState.Indeterminate
            Else
                ' A failed lookup shows its message and returns before any client exists, so there
                ' is no connection to reset.
                Try
                    Dns.GetHostEntry(testUri.Host)
                Catch ex As Exception
                    Me.DetailTextBox.Text = ex.Message
                    Return
                End Try
                Me.ResolveDNSCheck.Checked = True
            End If

            client = Me.Setting.InnerGetClient
            client.GroupName = GroupName

            ' The Finally records certificate and capability results even when the listing throws.
            ' A failed handshake still shows which certificate checks failed before the outer
            ' catch reports the error.
            Try
                info = client.GetInfoAndEntries(testUri)

                Me.LISTCheck.Checked = True
            Finally
                If Valrador.Fs.Imap.ImapUriParser.IsImaps(testUri) Then
                    ' Each box is ticked when its error flag is absent from the last certificate
                    ' result.
                    Me.CertChainCheckBox.Checked = (Me.Setting.LastCertError And System.Net.Security.SslPolicyErrors.RemoteCertificateChainErrors) = 0
                    ' For example, if LastCertError holds only RemoteCertificateNameMismatch, this
                    ' box stays unticked while the chain and availability boxes are ticked.
                    Me.CertNameCheckBox.Checked = (Me.Setting.LastCertError And System.Net.Security.SslPolicyErrors.RemoteCertificateNameMismatch) = 0
                    Me.CertAvailCheckBox.Checked = (Me.Setting.LastCertError And System.Net.Security.SslPolicyErrors.RemoteCertificateNotAvailable) = 0
                End If

                ' A missing capability response leaves the box unticked and the description text
                ' unchanged.
                Me.CapabilityCheck.Checked = client.LastCapabilityResponse IsNot Nothing
                If client.LastCapabilityResponse IsNot Nothing Then
                    Me.CapabilityDescTextBox.Text = String.Join(vbCrLf, client.LastCapabilityResponse)
                End If

            End Try
        Catch ex As Exception
            Me.DetailTextBox.Text = ex.Message
            ' The connection is reset on both the failure and success paths, so the test leaves no
            ' connection open.
            If client IsNot Nothing Then
                client.ResetConnection()
            End If
            Return
        End Try

        If client IsNot Nothing Then
            client.ResetConnection()
        End If


    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Stopping first makes the check run only once per dialog.
        Me.Timer1.Stop()
        Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Me.Check()
        Windows.Forms.Cursor.Current = Cursors.Default
        ' OK stays disabled until the check has returned, whether it passed or failed.
        Me.OKButton.Enabled = True

    End Sub

    Private Sub ConnectionTestForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.IPML
        ' The check runs from the first timer tick rather than here, so the dialog is shown before
        ' the blocking connection starts.
        Me.Timer1.Start()
        Me.OKButton.Enabled = False
    End Sub
End Class
