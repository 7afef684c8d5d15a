''' <summary>
''' 生成された FTP 接続のテストを行います。
''' </summary>
Public Class FtpConnectionTestForm
    ''' <summary>
    ''' Group name given to the client created in Check before its connection test runs.
    ''' </summary>
    Private Const GroupName As String = "Test"

    ''' <summary>
    ''' テストする FTP サイトの URI を取得または設定します。
    ''' </summary>
    Public Property TargetUri() As String
        Get
            Return Me.UriTextBox.Text
        End Get
        Set(ByVal value As String)
            Me.UriTextBox.Text = value
        End Set
    End Property

    Private puser As String

    Public Property Username() As String
        Get
            Return Me.puser
        End Get
        Set(ByVal value As String)
            Me.puser = value
        End Set
    End Property

    Private ppass As String

    Public Property Password() As String
        Get
            Return Me.ppass
        End Get
        Set(ByVal value As String)
            Me.ppass = value
        End Set
    End Property

    ''' <summary>
    ''' テストする接続設定 を設定／取得します。
    ''' </summary>
    Public Property Setting() As FTPConnectionSetting
        Get
            Return pSetting
        End Get
        Set(ByVal value As FTPConnectionSetting)
            pSetting = value
        End Set
    End Property

    ''' <summary>
    ''' Must be assigned before the form loads, because Check calls its InnerGetClient; if it is
    ''' Nothing, the resulting exception is caught and shown in DetailTextBox.
    ''' </summary>
    Private pSetting As FTPConnectionSetting

    ''' <summary>
    ''' Runs each check in order and ticks its box only on success; an early failure exits and
    ''' leaves the later boxes unchecked.
    ''' </summary>
    Private Sub Check()
        Dim client As FtpFs
        Dim testUri As Uri = Nothing

        client = Nothing
        Try
            ' Relative or malformed text exits without any message or ticked box.
            If Uri.TryCreate(Me.UriTextBox.Text, UriKind.Absolute, testUri) = False Then
                Exit Sub
            End If

            Me.ValidURICheck.Checked = True


            ' The three certificate boxes apply only to the FTPS scheme, so they are disabled
            ' otherwise.
            If testUri.Scheme = FtpsUriParser.Scheme Then
                Me.CertChainCheckBox.Enabled = True
                Me.CertNameCheckBox.Enabled = True
                Me.CertAvailCheckBox.Enabled = True
            Else
                Me.CertChainCheckBox.Enabled = False
                Me.CertNameCheckBox.Enabled = False
                Me.CertAvailCheckBox.Enabled = False
            End If

            Dim ipad As System.Net.IPAddress = Nothing
            ' An IP literal needs no DNS lookup, so the DNS box is set to Indeterminate rather
            ' than checked.
            If System.Net.IPAddress.TryParse(testUri.Host, ipad) = True Then
                Me.ResolveDNSCheck.CheckState = CheckState.Indeterminate
            Else
                Try
                    System.Net.Dns.GetHostEntry(testUri.Host)
                Catch ex As Exception
                    Me.DetailTextBox.Text = ex.Message
                    Exit Sub
                End Try
                Me.ResolveDNSCheck.Checked = True
            End If


            client = Me.Setting.InnerGetClient()
            client.GroupName = GroupName

            ' Ignores all three certificate errors for the duration of the test so that the
            ' connection can proceed and the errors are only recorded in LastCertError; the
            ' previous value is restored in Finally.
            Dim previousIgnores As System.Net.Security.SslPolicyErrors = Me.Setting.CertErrorIgnores
            Me.Setting.CertErrorIgnores = System.Net.Security.SslPolicyErrors.RemoteCertificateChainErrors _
                Or System.Net.Security.SslPolicyErrors.RemoteCertificateNameMismatch _
                Or System.Net.Security.SslPolicyErrors.RemoteCertificateNotAvailable


            Try
                Me.TextBoxSSLVersion.Text = client.TestConnection(testUri)
                Me.LISTCheck.Checked = True
            Finally
                Me.Setting.CertErrorIgnores = previousIgnores

                If testUri.Scheme = FtpsUriParser.Scheme Then
                    ' Each box is checked when its flag is absent, e.g. a LastCertError of only
                    ' NameMismatch unchecks the name box and checks the other two.
                    Me.CertChainCheckBox.Checked = (Me.Setting.LastCertError And System.Net.Security.SslPolicyErrors.RemoteCertificateChainErrors) = 0
                    Me.CertNameCheckBox.Checked = (Me.Setting.LastCertError And System.Net.Security.SslPolicyErrors.RemoteCertificateNameMismatch) = 0
                    Me.CertAvailCheckBox.Checked = (Me.Setting.LastCertError And System.Net.Security.SslPolicyErrors.RemoteCertificateNotAvailable) = 0
                End If

                ' Runs in Finally, so negotiated features are shown even when TestConnection
                ' throws.
                Me.ModeZCheck.Checked = client.ModeZEnabled
                Me.UTF8Check.Checked = client.Utf8Negotiated
                Me.FEATCheck.Checked = (client.LastFeatResponse Is Nothing = False)
                If client.LastFeatResponse Is Nothing = False Then
                    ' The FEAT lines are joined with no separator.
                    Me.FeatDescTextBox.Text = String.Join("", client.LastFeatResponse)
                End If
            End Try
        Catch ex As Exception
            ' Because Finally has already run, partial results stay visible beside the error.
            Me.DetailTextBox.Text = ex.Message & vbNewLine & ex.StackTrace
            If client Is Nothing = False Then
                ' The connection is reset on both the failure and success paths.
                client.ResetConnection()
            End If
            Exit Sub
        End Try

        If client Is Nothing = False Then
            client.ResetConnection()
        End If
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Stopping first makes the check run once; the blocking work runs on the UI thread after
        ' the form has shown.
        Me.Timer1.Stop()

        Cursor.Current = Cursors.WaitCursor
        Me.Check()
        Cursor.Current = Cursors.Default

        ' Enabled whether the check passed or failed.
        Me.OKButton.Enabled = True
    End Sub

    Private Sub ConnectionTestForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = ConnectionSettingBase.GetDefaultFavicon()
        Me.Timer1.Start()
        ' Disabled until the timer-driven check completes.
        Me.OKButton.Enabled = False
    End Sub
End Class
