' A modal dialog for editing one WebDAV connection setting. It receives an existing
' ConnectionSetting through Me.Tag, copies every field into the controls on Load, and keeps
' control enablement consistent through UpdateEnabled whenever a relevant text or check state
' changes. MakeSetting is the single path back from controls to a new ConnectionSetting: it
' validates in a fixed order, and on the first failure it shows a message, focuses the offending
' control and returns Nothing. The Test and OK buttons both depend on it. Client certificates are
' held as thumbprints in certlist, which is shared by loading, selection, display and MakeSetting.
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Public Class ConnectionSettingForm

    Private Sub ConnectionSettingForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The combo boxes are filled before any values are assigned, so that assigning Text or
        ' SelectedItem below can match a listed entry.
        Me.Icon = ConnectionSetting.GetDefaultFavicon()

        ' エンコーディングリストを初期化
        Dim elist As New List(Of String)
        For Each ei As System.Text.EncodingInfo In System.Text.Encoding.GetEncodings
            Try
                elist.Add(ei.Name)
            Catch ex As Exception
            End Try
        Next
        Dim earr(elist.Count - 1) As String
        elist.CopyTo(earr)
        RequestEncodingComboBox.Items.AddRange(earr)
        ResponseEncodingComboBox.Items.AddRange(earr)
        CredentialEncodingComboBox.Items.AddRange(earr)

        ' The items are the enum member names, so SelectedItem later holds a name that MakeSetting
        ' turns back into the enum with [Enum].Parse.
        DownloadFilenameNormalizationComboBox.Items.AddRange([Enum].GetNames(GetType(UCSNormalization)))
        UploadFilenameNormalizationComboBox.Items.AddRange([Enum].GetNames(GetType(UCSNormalization)))

        UploadCompressionComboBox.Items.AddRange(New String() {"None", "GZip", "Deflate"})

        ' The values are seconds, and the same list serves both timeout boxes; MakeSetting
        ' multiplies the chosen value by 1000 to get milliseconds.
        Dim timeouts() As String = New String() {"1", "2", "5", "10", "20", "30", "60", "120", "300", "600", "1800"}
        ConnectionTimeoutComboBox.Items.AddRange(timeouts)
        StreamTimeoutComboBox.Items.AddRange(timeouts)

        SplitSizeComboBox.Items.AddRange(New String() {"1", "2", "5", "10", "20", "50", "100", "200", "500"})


        ' 既存の値があればセット
        Dim t As ConnectionSetting = CType(Me.Tag, ConnectionSetting)
        If t Is Nothing Then t = New ConnectionSetting

        ' General
        SettingNameTextBox.Text = t.Name
        If t.TargetUri Is Nothing Then
            URITextBox.Text = "http://"
        Else
            URITextBox.Text = t.TargetUri.ToString
        End If
        UseDefaultCredentialCheckBox.Checked = t.UseDefaultCredential
        DontSaveCheckBox.Checked = t.DontSave
        ' The stored user name and password are shown only when the setting is allowed to keep
        ' them.
        If DontSaveCheckBox.Checked = False Then
            UserNameTextBox.Text = t.PersistUserName
            PasswordTextBox.Text = t.PersistPassword
        End If

        ' Proxy
        Select Case t.Proxy
            Case ProxyType.Specify
                SpecifyProxyRadio.Checked = True
                ProxyURITextBox.Text = t.ProxyUri.ToString
                ProxyBypassListTextBox.Text = String.Join("; ", t.ProxyByPassList)
                ProxyBypassLocalCheckBox.Checked = t.ProxyByPassLocal
                ProxyUseDefaultCredential.Checked = t.ProxyUseDefaultCredential
                ProxyUsernameTextBox.Text = t.ProxyUserName
                ProxyPasswordTextBox.Text = t.ProxyPassword

            Case ProxyType.NoProxy
                NoProxyRadio.Checked = True

            Case Else
                DefaultProxyRadio.Checked = True

        End Select

        ' Authentication
        PreAuthBasicCheckBox.Checked = t.UsePreAuthentication_Basic
        PreAuthWSSECheckBox.Checked = t.UsePreAuthentication_WSSE

        ' certlist receives the stored thumbprints, and UpdateClientcertListBox resolves them
        ' against the user's certificate store for display.
        certlist.AddRange(t.ClientCertificates.ToArray)
        UpdateClientcertListBox()

        ' An empty module list is shown as every method checked. MakeSetting never saves an empty
        ' list (it writes {"None"} instead), so a setting with all boxes cleared does not come
        ' back as all checked.
        If t.AuthModules.Length = 0 Then
            ' set default
            CheckBoxAuthBasic.Checked = True
            CheckBoxAuthDigest.Checked = True
            CheckBoxAuthNTLM.Checked = True
            CheckBoxAuthKerberos.Checked = True
            CheckBoxAuthNegotiate.Checked = True
            CheckBoxAuthWSSE.Checked = True
            CheckBoxAuthPassport.Checked = True
        Else
            ' The modules are matched by substring in one lowercased string. For example,
            ' {"Basic","NTLM"} becomes "basic,ntlm", which checks Basic and NTLM and leaves the
            ' others clear.
            Dim s As String = String.Join(",", t.AuthModules).ToLowerInvariant
            CheckBoxAuthBasic.Checked = s.Contains("basic")
            CheckBoxAuthDigest.Checked = s.Contains("digest")
            CheckBoxAuthNTLM.Checked = s.Contains("ntlm")
            CheckBoxAuthKerberos.Checked = s.Contains("kerberos")
            CheckBoxAuthNegotiate.Checked = s.Contains("negotiate")
            CheckBoxAuthWSSE.Checked = s.Contains("wsse")
            CheckBoxAuthPassport.Checked = s.Contains("passport")
        End If

        ' TLS/SSL
        CheckBoxSSL30.Checked = ((t.DisableTlsVersions And SslProtocols.Ssl3) <> 0)
        CheckBoxTLS10.Checked = ((t.DisableTlsVersions And SslProtocols.Tls) <> 0)
        CheckBoxTLS11.Checked = ((t.DisableTlsVersions And SslProtocols.Tls11) <> 0)
        CheckBoxTLS12.Checked = ((t.DisableTlsVersions And SslProtocols.Tls12) <> 0)

        ' Encoding
        RequestEncodingComboBox.Text = t.URIRequestEncoding
        ResponseEncodingComboBox.Text = t.URIResponseEncoding
        CredentialEncodingComboBox.Text = t.CredentialEncoding

        DownloadFilenameNormalizationComboBox.SelectedItem = t.DownloadFilenameNormalization.ToString
        UploadFilenameNormalizationComboBox.SelectedItem = t.UploadFilenameNormalization.ToString

        ' Advanvced
        SendTranslateFCheckBox.Checked = t.RequestTranslatef
        NotExpect100CheckBox.Checked = t.DontExpect100
        EmptyPUTCheckBox.Checked = t.SendEmptyPUT
        DontUpdatePropertyCheckBox.Checked = t.DontUpdateProperty
        FullUriDestCheckBox.Checked = t.UseFullUriInDestinationHeader
        NotVeryfyRange.Checked = t.DontVerifyContentRange
        RedirectionCollectionOnly.Checked = t.RedirectionCollectionOnly
        UploadCompressionComboBox.Text = t.UploadCompression
        RequestWithoutLastSlash.Checked = t.RemoveLastSlashOnMKCOL
        DisableUploadResumeCheckBox.Checked = t.DisableUploadResume
        ' These three settings are stored as "don't request" flags, so the checkboxes show their
        ' negation; MakeSetting negates them back.
        CheckBoxDeflate.Checked = Not t.DontRequestDeflate
        CheckBoxZip.Checked = Not t.DontRequestGzip
        CheckBoxBrotli.Checked = Not t.DontRequestBrotli

        ' Timeout
        ConnectionTimeoutComboBox.Text = (t.ConnectTimeout / 1000).ToString
        StreamTimeoutComboBox.Text = (t.ReadWriteTimeout / 1000).ToString

        ' Special
        EncryptionCheck.Checked = t.UseEncryption
        EncryptKeyTextBox.Text = t.EncryptionKey
        AutoSplitCheckBox.Checked = t.AutoSplit
        SplitSizeComboBox.Text = t.SplitSizeMB.ToString
        ComboBoxEscapeString.Text = t.EscapeString
        HideUnencFileCheckBox.Checked = t.HideUnencryptedFile
        HideUnencDirCheckBox.Checked = t.HideUnencryptedDirectory

        ' This is called once after all values are set, because the assignments above may run
        ' before the handlers' results are consistent.
        UpdateEnabled()

    End Sub


    ''' <summary>
    ''' The name and URI decide whether OK and Test are enabled, so any edit to them re-evaluates
    ''' enablement.
    ''' </summary>
    Private Sub TextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SettingNameTextBox.TextChanged, URITextBox.TextChanged
        Me.UpdateEnabled()
    End Sub
    Private Sub CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UseDefaultCredentialCheckBox.CheckedChanged, PreAuthBasicCheckBox.CheckedChanged, PreAuthWSSECheckBox.CheckedChanged, DefaultProxyRadio.CheckedChanged, SpecifyProxyRadio.CheckedChanged, NoProxyRadio.CheckedChanged, EncryptionCheck.CheckedChanged, AutoSplitCheckBox.CheckedChanged, ProxyUseDefaultCredential.CheckedChanged, DontSaveCheckBox.CheckedChanged
        Me.UpdateEnabled()
    End Sub

    ''' <summary>
    ''' The Test button builds a complete setting so that the test uses exactly what OK would save.
    ''' The raw user name and password are passed separately, because the setting itself holds
    ''' blanks when saving is turned off.
    ''' </summary>
    Private Sub TestButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestButton.Click

        Dim t As ConnectionSettingBase = MakeSetting()
        If t Is Nothing Then Return

        Using f As New ConnectionTestForm
            f.TargetUri = URITextBox.Text
            f.Username = UserNameTextBox.Text
            f.Password = PasswordTextBox.Text
            f.Setting = t
            f.ShowDialog()
        End Using

    End Sub

    ''' <summary>
    ''' Tag is replaced only when validation succeeds, so a failed OK leaves the caller's original
    ''' setting in Tag and the dialog open. When the form is shown modally, setting DialogResult
    ''' closes it.
    ''' </summary>
    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click

        ' 各値検査
        Dim t As ConnectionSetting = MakeSetting()
        If t Is Nothing Then Exit Sub
        Me.Tag = t

        DialogResult = DialogResult.OK

    End Sub

    ''' <summary>
    ''' Checks run in a fixed order: URI, credentials, timeouts, split size, encodings, then proxy.
    ''' A Nothing result means a message was already shown and focus moved to the offending control.
    ''' Callers must test for Nothing before using the result.
    ''' </summary>
    Private Function MakeSetting() As ConnectionSetting

        Dim tu As Uri = Nothing
        If Uri.TryCreate(URITextBox.Text, UriKind.Absolute, tu) = False Then
            tu = Nothing
            MessageBox.Show("Enter valid URI.")
            URITextBox.Focus()
            Return Nothing
        End If
        ' The target must be an absolute http or https URI with a host and with no user info,
        ' query or fragment.
        If tu.Scheme <> Uri.UriSchemeHttp AndAlso _
            tu.Scheme <> Uri.UriSchemeHttps Then
            MessageBox.Show("Unsupported scheme")
            URITextBox.Focus()
            Return Nothing
        End If
        If tu.UserInfo.Length > 0 OrElse tu.Query.Length > 0 OrElse tu.Fragment.Length > 0 Then
            MessageBox.Show("Enter valid URI." + vbNewLine + "userinfo, query, or fragment are not supported on this scheme.")
            URITextBox.Focus()
            Return Nothing
        End If
        If tu.Host.Length = 0 Then
            MessageBox.Show("Enter valid URI." + vbNewLine + "host are required on this scheme.")
            URITextBox.Focus()
            Return Nothing
        End If

        Dim certcred As NetworkCredential = Nothing
        If UseDefaultCredentialCheckBox.Checked = False Then
            If DontSaveCheckBox.Checked = False Then
                Try
                    Dim s As Integer = UserNameTextBox.Text.IndexOf("\")
                    If s >= 0 Then
                        certcred = New NetworkCredential(UserNameTextBox.Text.Substring(s + 1), PasswordTextBox.Text, UserNameTextBox.Text.Substring(0, s))
                    Else
                        certcred = New NetworkCredential(UserNameTextBox.Text, PasswordTextBox.Text)
                    End If
                Catch ex As Exception
                    MessageBox.Show("Enter valid username and password.")
                    UserNameTextBox.Focus()
                    Return Nothing
                End Try
            End If
        End If
        Dim a As Integer
        ' The upper limit keeps the later multiplication by 1000 inside Integer. Integer.MaxValue
        ' \ 1000 is 2147483, and 2147483 * 1000 = 2147483000, which still fits.
        If Integer.TryParse(ConnectionTimeoutComboBox.Text, a) = False OrElse a < 0 OrElse a > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            ConnectionTimeoutComboBox.Focus()
            Return Nothing
        End If
        If Integer.TryParse(StreamTimeoutComboBox.Text, a) = False OrElse a < 0 OrElse a > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            StreamTimeoutComboBox.Focus()
            Return Nothing
        End If
        ' A bad split size is an error only when auto-split is on. Otherwise index 0 resets the
        ' box to "1", so the Integer.Parse at the end cannot fail.
        If Integer.TryParse(SplitSizeComboBox.Text, a) = False Then
            If AutoSplitCheckBox.Checked Then
                MessageBox.Show("Enter valid number.")
                SplitSizeComboBox.Focus()
                Return Nothing
            Else
                SplitSizeComboBox.SelectedIndex = 0
            End If
        End If

        Dim t As New ConnectionSetting
        t.Name = SettingNameTextBox.Text
        t.TargetUri = tu

        t.UseDefaultCredential = UseDefaultCredentialCheckBox.Checked
        ' Using the default credential forces DontSave, so the stored user name and password are
        ' cleared with SetUserPass("", "").
        If t.UseDefaultCredential Then
            t.DontSave = True
        Else
            t.DontSave = DontSaveCheckBox.Checked
        End If
        If t.DontSave Then
            t.SetUserPass("", "")
        Else
            t.SetUserPass(UserNameTextBox.Text, PasswordTextBox.Text)
        End If
        t.PersistAuthInfo()

        ' The certificate list is replaced from certlist rather than merged, so it mirrors the
        ' dialog's current selection exactly.
        t.ClientCertificates.Clear()
        t.ClientCertificates.AddRange(certlist.ToArray)

        t.UsePreAuthentication_Basic = PreAuthBasicCheckBox.Checked
        t.UsePreAuthentication_WSSE = PreAuthWSSECheckBox.Checked

        ' 認証方式
        Dim authl As New List(Of String)
        If CheckBoxAuthBasic.Checked Then
            authl.Add("Basic")
        End If
        If CheckBoxAuthDigest.Checked Then
            authl.Add("Digest")
        End If
        If CheckBoxAuthNTLM.Checked Then
            authl.Add("NTLM")
        End If
        If CheckBoxAuthKerberos.Checked Then
            authl.Add("Kerberos")
        End If
        If CheckBoxAuthNegotiate.Checked Then
            authl.Add("Negotiate")
        End If
        If CheckBoxAuthWSSE.Checked Then
            authl.Add("WSSE")
        End If
        If CheckBoxAuthPassport.Checked Then
            authl.Add("Passport")
        End If
        ' {"None"} is stored instead of an empty array so that a setting with all methods cleared
        ' stays distinct from the all-checked default in the Load logic.
        If authl.Count = 0 Then
            t.AuthModules = New String() {"None"}
        Else
            t.AuthModules = authl.ToArray
        End If

        ' TLS
        t.DisableTlsVersions = 0
        If CheckBoxSSL30.Checked Then
            t.DisableTlsVersions = t.DisableTlsVersions Or SslProtocols.Ssl3
        End If
        If CheckBoxTLS10.Checked Then
            t.DisableTlsVersions = t.DisableTlsVersions Or SslProtocols.Tls
        End If
        If CheckBoxTLS11.Checked Then
            t.DisableTlsVersions = t.DisableTlsVersions Or SslProtocols.Tls11
        End If
        If CheckBoxTLS12.Checked Then
            t.DisableTlsVersions = t.DisableTlsVersions Or SslProtocols.Tls12
        End If


        ' エンコーディングチェック
        Try
            ' GetEncoding throws for an unknown name, and that serves as the only validation of
            ' free text typed into the encoding boxes.
            Dim datad As Encoding = Encoding.GetEncoding(RequestEncodingComboBox.Text)
        Catch ex As Exception
            MessageBox.Show("Enter valid encoding.")
            RequestEncodingComboBox.Focus()
            Return Nothing
        End Try
        Try
            Dim datad As Encoding = Encoding.GetEncoding(ResponseEncodingComboBox.Text)
        Catch ex As Exception
            MessageBox.Show("Enter valid encoding.")
            ResponseEncodingComboBox.Focus()
            Return Nothing
        End Try
        Try
            Dim datad As Encoding = Encoding.GetEncoding(CredentialEncodingComboBox.Text)
        Catch ex As Exception
            MessageBox.Show("Enter valid encoding.")
            CredentialEncodingComboBox.Focus()
            Return Nothing
        End Try

        t.URIRequestEncoding = RequestEncodingComboBox.Text
        t.URIResponseEncoding = ResponseEncodingComboBox.Text
        t.CredentialEncoding = CredentialEncodingComboBox.Text

        ' SelectedItem is one of the enum names added on Load, so Parse receives a valid member
        ' name.
        t.DownloadFilenameNormalization = CType([Enum].Parse(GetType(UCSNormalization), DownloadFilenameNormalizationComboBox.SelectedItem.ToString), UCSNormalization)
        t.UploadFilenameNormalization = CType([Enum].Parse(GetType(UCSNormalization), UploadFilenameNormalizationComboBox.SelectedItem.ToString), UCSNormalization)

        t.RequestTranslatef = SendTranslateFCheckBox.Checked
        t.DontExpect100 = NotExpect100CheckBox.Checked
        t.SendEmptyPUT = EmptyPUTCheckBox.Checked
        t.DontUpdateProperty = DontUpdatePropertyCheckBox.Checked
        t.UseFullUriInDestinationHeader = FullUriDestCheckBox.Checked
        t.DontVerifyContentRange = NotVeryfyRange.Checked
        t.RedirectionCollectionOnly = RedirectionCollectionOnly.Checked
        t.UploadCompression = UploadCompressionComboBox.Text.Trim
        t.RemoveLastSlashOnMKCOL = RequestWithoutLastSlash.Checked
        t.DisableUploadResume = DisableUploadResumeCheckBox.Checked
        t.DontRequestGzip = Not CheckBoxZip.Checked
        t.DontRequestDeflate = Not CheckBoxDeflate.Checked
        t.DontRequestBrotli = Not CheckBoxBrotli.Checked

        ' pru and bypasslist keep their empty defaults unless a specific proxy is chosen, and only
        ' that branch stores them.
        Dim pru As Uri = Nothing
        Dim bypasslist As String() = New String() {}
        If SpecifyProxyRadio.Checked Then
            If Uri.TryCreate(ProxyURITextBox.Text, UriKind.Absolute, pru) = False Then
                MessageBox.Show("Enter valid Proxy URI.")
                ProxyURITextBox.Focus()
                Return Nothing
            End If
            If pru.Scheme <> Uri.UriSchemeHttp AndAlso _
               pru.Scheme <> Uri.UriSchemeHttps Then
                MessageBox.Show("Enter valid Proxy URI." + vbNewLine + "Only http and https are supported.")
                ProxyURITextBox.Focus()
                Return Nothing
            End If
            If pru.UserInfo.Length > 0 OrElse pru.PathAndQuery.Length > 1 OrElse pru.Fragment.Length > 0 Then
                MessageBox.Show("Enter valid URI." + vbNewLine + "userinfo, path, query, or fragment are not supported.")
                ProxyURITextBox.Focus()
                Return Nothing
            End If
            ' The WebProxy object is built only to validate the URI, the bypass entries and the
            ' credentials; it is not stored in the setting.
            Dim webproxy As System.Net.WebProxy
            Try
                webproxy = New System.Net.WebProxy(pru)
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy URI.")
                ProxyURITextBox.Focus()
                Return Nothing
            End Try
            Try
                ' Entries are split on spaces, commas and semicolons, and empty entries are dropped.
                bypasslist = ProxyBypassListTextBox.Text.Split(New Char() {" "c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                ' WebProxy treats bypass entries as regular expressions, and the setter throws on
                ' a malformed one, which is what this Try catches.
                webproxy.BypassList = bypasslist
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy Bypass list.")
                ProxyBypassListTextBox.Focus()
                Return Nothing
            End Try
            If Not ProxyUseDefaultCredential.Checked Then
                Try
                    ' The same first-backslash rule as for the target credentials splits a domain
                    ' off the proxy user name.
                    Dim s As Integer = ProxyUsernameTextBox.Text.IndexOf("\")
                    Dim cred As NetworkCredential
                    If s >= 0 Then
                        cred = New NetworkCredential(ProxyUsernameTextBox.Text.Substring(s + 1), ProxyPasswordTextBox.Text, ProxyUsernameTextBox.Text.Substring(0, s))
                    Else
                        cred = New NetworkCredential(ProxyUsernameTextBox.Text, ProxyPasswordTextBox.Text)
                    End If
                    webproxy.Credentials = cred
                Catch ex As Exception
                    MessageBox.Show("Enter valid Proxy username and password.")
                    ProxyUsernameTextBox.Focus()
                    Return Nothing
                End Try
            End If
        End If

        If DefaultProxyRadio.Checked Then
            t.Proxy = ProxyType.Default
        ElseIf SpecifyProxyRadio.Checked Then
            t.Proxy = ProxyType.Specify
            t.ProxyUri = pru
            t.ProxyByPassList = bypasslist
            t.ProxyByPassLocal = ProxyBypassLocalCheckBox.Checked
            t.ProxyUseDefaultCredential = ProxyUseDefaultCredential.Checked
            t.ProxyUserName = ProxyUsernameTextBox.Text
            t.ProxyPassword = ProxyPasswordTextBox.Text
        Else
            t.Proxy = ProxyType.NoProxy
        End If

        ' The text was validated above, so Parse succeeds here, and the product stays within
        ' Integer.
        t.ConnectTimeout = Integer.Parse(ConnectionTimeoutComboBox.Text) * 1000
        t.ReadWriteTimeout = Integer.Parse(StreamTimeoutComboBox.Text) * 1000

        t.UseEncryption = EncryptionCheck.Checked
        t.EncryptionKey = EncryptKeyTextBox.Text
        t.AutoSplit = AutoSplitCheckBox.Checked
        t.SplitSizeMB = Integer.Parse(SplitSizeComboBox.Text)
        t.EscapeString = ComboBoxEscapeString.Text
        t.HideUnencryptedFile = HideUnencFileCheckBox.Checked
        t.HideUnencryptedDirectory = HideUnencDirCheckBox.Checked

        Return t

    End Function

    ''' <summary>
    ''' This keeps dependent controls in step with their checkboxes and radio buttons. It runs after
    ''' Load and on every change handled by TextBox_TextChanged and CheckedChanged, and it enables
    ''' OK and Test only for input that at least parses as an absolute URI.
    ''' </summary>
    Public Sub UpdateEnabled()
        ' With the default credential there is nothing to type or pre-authenticate, but the list
        ' of allowed methods still applies.
        If UseDefaultCredentialCheckBox.Checked Then
            DontSaveCheckBox.Enabled = False
            UserNameTextBox.Enabled = False
            PasswordTextBox.Enabled = False
            PreAuthBasicCheckBox.Enabled = False
            PreAuthWSSECheckBox.Enabled = False
            GroupBoxAuthMethods.Enabled = True
        Else
            DontSaveCheckBox.Enabled = True
            If DontSaveCheckBox.Checked Then
                UserNameTextBox.Enabled = False
                PasswordTextBox.Enabled = False
            Else
                UserNameTextBox.Enabled = True
                PasswordTextBox.Enabled = True
            End If
            PreAuthBasicCheckBox.Enabled = True
            PreAuthWSSECheckBox.Enabled = True
            ' When pre-authentication is selected, the list of allowed methods is disabled.
            If PreAuthBasicCheckBox.Checked OrElse PreAuthWSSECheckBox.Checked Then
                GroupBoxAuthMethods.Enabled = False
            Else
                GroupBoxAuthMethods.Enabled = True
            End If
        End If

        If DefaultProxyRadio.Checked Then
            ProxyURITextBox.Enabled = False
            ProxyBypassLocalCheckBox.Enabled = False
            ProxyBypassListTextBox.Enabled = False
            ProxyUseDefaultCredential.Enabled = False
            ProxyUsernameTextBox.Enabled = False
            ProxyPasswordTextBox.Enabled = False
        ElseIf SpecifyProxyRadio.Checked Then
            ProxyURITextBox.Enabled = True
            ProxyBypassLocalCheckBox.Enabled = True
            ProxyBypassListTextBox.Enabled = True
            ProxyUseDefaultCredential.Enabled = True
            If ProxyUseDefaultCredential.Checked Then
                ProxyUsernameTextBox.Enabled = False
                ProxyPasswordTextBox.Enabled = False
            Else
                ProxyUsernameTextBox.Enabled = True
                ProxyPasswordTextBox.Enabled = True
            End If
        Else
            ProxyURITextBox.Enabled = False
            ProxyBypassLocalCheckBox.Enabled = False
            ProxyBypassListTextBox.Enabled = False
            ProxyUseDefaultCredential.Enabled = False
            ProxyUsernameTextBox.Enabled = False
            ProxyPasswordTextBox.Enabled = False
        End If

        EncryptKeyTextBox.Enabled = EncryptionCheck.Checked
        SplitSizeComboBox.Enabled = AutoSplitCheckBox.Checked
        ComboBoxEscapeString.Enabled = EncryptionCheck.Checked OrElse AutoSplitCheckBox.Checked
        HideUnencFileCheckBox.Enabled = EncryptionCheck.Checked
        HideUnencDirCheckBox.Enabled = EncryptionCheck.Checked

        ' OK additionally needs a non-empty name, while Test needs only the URI. The stricter
        ' scheme and host checks happen in MakeSetting.
        Dim checkUri As Uri = Nothing
        If Uri.TryCreate(URITextBox.Text, UriKind.Absolute, checkUri) = False Then
            OKButton.Enabled = False
            TestButton.Enabled = False
        Else
            If SettingNameTextBox.Text.Length > 0 Then
                OKButton.Enabled = True
            Else
                OKButton.Enabled = False
            End If
            TestButton.Enabled = True
        End If
        ' TLS options and client certificates matter only for https targets.
        If checkUri IsNot Nothing AndAlso checkUri.Scheme = Uri.UriSchemeHttps Then
            GroupBoxTLS.Enabled = True
            SelectClientCertButton.Enabled = True
        Else
            GroupBoxTLS.Enabled = False
            SelectClientCertButton.Enabled = False
        End If
        ' A version checkbox can be used only if the protocol bit appears in the mask returned by
        ' FsBase.AvailableTlss.
        CheckBoxSSL30.Enabled = (FsBase.AvailableTlss() And SslProtocols.Ssl3) <> 0
        CheckBoxTLS10.Enabled = (FsBase.AvailableTlss() And SslProtocols.Tls) <> 0
        CheckBoxTLS11.Enabled = (FsBase.AvailableTlss() And SslProtocols.Tls11) <> 0
        CheckBoxTLS12.Enabled = (FsBase.AvailableTlss() And SslProtocols.Tls12) <> 0
    End Sub

    ''' <summary>
    ''' The selected client certificates, held as thumbprint strings. Load fills it from the
    ''' setting, the selection button replaces it, and MakeSetting copies it into the result.
    ''' </summary>
    Dim certlist As New List(Of String)


    ' ClientCertificateListBox を再初期化する
    Private Sub UpdateClientcertListBox()
        Me.ClientCertificateListBox.BeginUpdate()
        Try
            Me.ClientCertificateListBox.Items.Clear()
            Dim xst As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            xst.Open(OpenFlags.ReadOnly)
            Try
                ' The inner loop stops at the first store certificate whose thumbprint matches, so
                ' each saved thumbprint yields at most one line.
                For i As Integer = 0 To certlist.Count - 1
                    For j As Integer = 0 To xst.Certificates.Count - 1
                        If certlist(i) = xst.Certificates(j).Thumbprint Then
                            Dim c As X509Certificate2 = xst.Certificates(j)
                            Me.ClientCertificateListBox.Items.Add(c.Subject & " | " & c.NotAfter.ToString & " | " & c.Thumbprint)
                            Exit For
                        End If
                    Next
                Next
            Finally
                xst.Close()
            End Try
        Catch ex As Exception
        End Try
        Me.ClientCertificateListBox.EndUpdate()

    End Sub


    ''' <summary>
    ''' Only certificates valid at the current time are offered, and several can be picked at once.
    ''' The new selection replaces certlist entirely rather than adding to it.
    ''' </summary>
    Private Sub SelectClientCertButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectClientCertButton.Click
        Dim newlist As New List(Of String)
        Dim xst As New X509Store(StoreName.My, StoreLocation.CurrentUser)

        ' If opening the store or showing the picker throws, the exception leaves this method
        ' before certlist is touched, so the previous selection survives.
        Try
            xst.Open(OpenFlags.OpenExistingOnly)
            Dim certs As X509Certificate2Collection = xst.Certificates.Find(X509FindType.FindByTimeValid, DateTime.Now, True)
            Dim sc As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(certs, Nothing, Nothing, X509SelectionFlag.MultiSelection, Me.Handle)

            For i As Integer = 0 To sc.Count - 1
                newlist.Add(sc(i).Thumbprint)
            Next i
        Finally
            xst.Close()
        End Try

        certlist.Clear()
        certlist = newlist

        ' The list box is rebuilt from the new thumbprints by looking them up in the store again.
        UpdateClientcertListBox()
    End Sub

End Class
