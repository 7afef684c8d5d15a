Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Forms
Imports Valrador.Fs

''' <summary>
''' Dialog that probes a WebDAV address in stages and ticks one check box per stage passed. Setting
''' must be assigned before the form loads, because Check dereferences it without a null test.
''' </summary>
Public Class ConnectionTestForm
    Private Const GroupName As String = "Test"

    Public Property TargetUri As String
        Get
            Return UriTextBox.Text
        End Get
        Set(value As String)
            UriTextBox.Text = value
        End Set
    End Property
    Private puser, ppass As String
    Public Property Username As String
        Get
            Return puser
        End Get
        Set(value As String)
            puser = value
        End Set
    End Property
    Public Property Password As String
        Get
            Return ppass
        End Get
        Set(value As String)
            ppass = value
        End Set
    End Property
    Private pSetting As ConnectionSetting
    Public Property Setting As ConnectionSetting
        Get
            Return pSetting
        End Get
        Set(value As ConnectionSetting)
            pSetting = value
        End Set
    End Property


    ''' <summary>
    ''' Stages run in order: URI parse, DNS, OPTIONS, then PROPFIND. The first failure writes its
    ''' message to DetailTextBox and returns, so the boxes for later stages stay unticked.
    ''' </summary>
    Private Sub Check()
        Dim testUri As Uri = Nothing
        ' An unparsable address returns silently, with no box ticked and no detail text.
        If Not Uri.TryCreate(UriTextBox.Text, UriKind.Absolute, testUri) Then
            Return
        End If
        ValidURICheck.Checked = True
        If testUri.Scheme = "https" Then
            CertChainCheckBox.Enabled = True
            CertNameCheckBox.Enabled = True
            CertAvailCheckBox.Enabled = True
        Else
            CertChainCheckBox.Enabled = False
            CertNameCheckBox.Enabled = False
            CertAvailCheckBox.Enabled = False
        End If

        Dim addr As IPAddress = Nothing
        ' A literal IP address needs no lookup, so the DNS box is set to indeterminate rather than
        ' checked.
        If IPAddress.TryParse(testUri.Host, addr) Then
            ResolveDNSCheck.CheckState = CheckState.Indeterminate
        Else
            Try
                ' The lookup result is unused; only the absence of an exception matters.
                Dim r = Dns.GetHostEntry(testUri.Host)
            Catch ex As Exception
                DetailTextBox.Text = ex.Message
                Return
            End Try
            ResolveDNSCheck.Checked = True
        End If


        Dim client = Setting.InnerGetClient()
        client.GroupName = GroupName
        ' All three certificate error flags are set before the first request. The Finally block
        ' below then reads LastCertError for each of the same flags.
        Setting.CertErrorIgnores = SslPolicyErrors.RemoteCertificateNotAvailable Or _
                            SslPolicyErrors.RemoteCertificateNameMismatch Or _
                            SslPolicyErrors.RemoteCertificateChainErrors

        Try
            Dim opt As DavResourceOptions = client.GetResourceOptions(testUri)
            ' For example, version 1.1 ticks the HTTP/1.1 box, while 1.0 leaves it unticked.
            If opt.ProtocolVersion > New Version(1, 0) Then
                HTTP11Check.Checked = True
            End If
            OPTIONSCheck.Checked = True
            OPTIONSAuthText.Text = client.LastAuthType
            DAVClass1Check.Checked = opt.DAVSupported("1")
            DAVClass2Check.Checked = opt.DAVSupported("2")
            DAVClass3Check.Checked = opt.DAVSupported("3")
            MethodsTextBox.Text = opt.AllowedMethods
            TextBoxSSLVersion.Text = opt.SSLVersionString
        Catch ex As Exception
            DetailTextBox.Text = ex.Message & vbCrLf & ex.StackTrace
            ' The client's connection is reset on every exit path that follows its creation.
            client.ResetConnection()
            Return
        Finally
            ' This runs even when OPTIONS fails, so the certificate boxes still reflect the
            ' handshake. A box is ticked when its bit is clear. For example, if LastCertError is
            ' only NameMismatch, the name box is unticked and the other two are ticked.
            If testUri.Scheme = "https" Then
                CertChainCheckBox.Checked = (Setting.LastCertError And SslPolicyErrors.RemoteCertificateChainErrors) = 0
                CertNameCheckBox.Checked = (Setting.LastCertError And SslPolicyErrors.RemoteCertificateNameMismatch) = 0
                CertAvailCheckBox.Checked = (Setting.LastCertError And SslPolicyErrors.RemoteCertificateNotAvailable) = 0
            End If
        End Try

        Try
            Dim r = client.GetInfoAndEntries(testUri)
            PROPFINDCheck.Checked = True
            PROPFINDAuthText.Text = client.LastAuthType
        Catch ex As Exception
            DetailTextBox.Text = ex.Message & vbCrLf & ex.StackTrace
            client.ResetConnection()
            Return
        End Try

        client.ResetConnection()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The timer is stopped first so the test runs once, after the form is shown rather than
        ' during Load.
        Timer1.Stop()
        Cursor.Current = Cursors.WaitCursor
        Check()
        Cursor.Current = Cursors.Default
        OKButton.Enabled = True
    End Sub

    Private Sub ConnectionTestForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Icon = ConnectionSetting.GetDefaultFavicon()
        Timer1.Start()
        ' OK stays disabled until the tick handler finishes Check.
        OKButton.Enabled = False
    End Sub
End Class
