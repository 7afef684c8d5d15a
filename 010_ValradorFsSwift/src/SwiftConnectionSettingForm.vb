''' <summary>
''' Dialog for editing one Swift connection setting: the caller puts a SwiftConnectionSetting in
''' Tag, Load copies its fields into the controls, and OK replaces Tag with a new setting built from
''' the controls. MakeSetting is the single path from controls to a setting, shared by OK and Test;
''' it checks the input in a fixed order and returns Nothing at the first invalid field, after
''' showing a message and focusing that field. UpdateEnabled recomputes which controls and buttons
''' are usable, and every checkbox, radio, text and large-object-type change handler calls it. Tag
''' is only overwritten when validation succeeds, so a cancelled or failed edit leaves the caller's
''' original object in place.
''' </summary>
Public Class SwiftConnectionSettingForm
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Reads the incoming setting from Tag; the cast assumes the caller stored a
    ''' SwiftConnectionSetting there before showing the form.
    ''' </summary>
    Private ReadOnly Property Setting() As SwiftConnectionSetting
        Get
            Return DirectCast(Tag, SwiftConnectionSetting)
        End Get
    End Property

    ''' <summary>
    ''' Fills the choice lists first and only then selects values, because SelectedItem can only
    ''' pick an entry already in Items.
    ''' </summary>
    Private Sub ConnectionSettingForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Icon = SwiftConnectionSetting.GetDefaultFavicon()

        ' Items are enum names, so the later SelectedItem = value.ToString() and the Enum.Parse
        ' calls in MakeSetting round-trip through the same strings.
        ComboBoxAuthVer.Items.AddRange(System.Enum.GetNames(GetType(Swift.AuthType)))

        DownloadFilenameNormalization2ComboBox.Items.AddRange(System.Enum.GetNames(GetType(UCSNormalization)))
        UploadFilenameNormalization2ComboBox.Items.AddRange(System.Enum.GetNames(GetType(UCSNormalization)))
        ComboBoxLargeObjectType.Items.AddRange(System.Enum.GetNames(GetType(LargeObjectType)))
        ComboBoxSegmentSize.Items.AddRange(New String() {"10", "20", "50", "100", "200", "500", "1000", "2000", "5000"})
        ' Timeout choices are in seconds; the setting holds milliseconds and the values are
        ' converted on load and on save.
        Dim timeouts() As String = New String() {"1", "2", "5", "10", "20", "30", "60", "120", "300", "600", "1800"}

        ConnectionTimeoutComboBox.Items.AddRange(timeouts)
        StreamTimeoutComboBox.Items.AddRange(timeouts)

        SplitSizeComboBox.Items.AddRange(New String() {"1", "2", "5", "10", "20", "50", "100", "200", "500"})

        #Region "UI傳set"
        With Setting
            SettingNameTextBox.Text = .Name
            ' A setting with no target yet gets only the scheme prefix, so the user starts from a
            ' URI of the expected scheme.
            If .TargetUri Is Nothing Then
                URITextBox.Text = SwiftFs.Scheme + "://"
            Else
                URITextBox.Text = .TargetUri.ToString()
            End If

            DontSaveCheckBox.Checked = .DontSave
            If DontSaveCheckBox.Checked = False Then
                ' The stored user name is "tenant:user", split on the first colon only:
                ' "proj:alice" gives tenant "proj" and user "alice", "a:b:c" gives "a" and "b:c",
                ' and "alice" gives an empty tenant.
                Dim splittedUserName() As String = .PersistUserName.Split(New Char() {":"c}, 2)
                If splittedUserName.Length = 1 Then
                    TextBoxTenant.Text = ""
                    UserNameTextBox.Text = splittedUserName(0)
                Else
                    TextBoxTenant.Text = splittedUserName(0)
                    UserNameTextBox.Text = splittedUserName(1)
                End If
                PasswordTextBox.Text = .PersistPassword
            End If

            ComboBoxAuthVer.SelectedItem = .AuthType.ToString()

            DownloadFilenameNormalization2ComboBox.SelectedItem = .DownloadFilenameNormalization.ToString()
            UploadFilenameNormalization2ComboBox.SelectedItem = .UploadFilenameNormalization.ToString()
            ComboBoxLargeObjectType.SelectedItem = .LargeObjectType.ToString()
            ' SegmentSize is stored in bytes and shown in MiB by integer division: 104857600 bytes
            ' becomes "100".
            ComboBoxSegmentSize.Text = (.SegmentSize \ 1024 \ 1024).ToString()

            CheckBoxDeleteSegments.Checked = .DeleteSegments

            TextBoxOverrideSwiftAddress.Text = .OverrideSwiftAddress

            ' The setting stores "don't request" flags while the checkboxes show the positive
            ' choice, so each value is inverted here and again when saving.
            CheckBoxDeflate.Checked = Not .DontRequestDeflate
            CheckBoxZip.Checked = Not .DontRequestGzip
            CheckBoxBrotli.Checked = Not .DontRequestBrotli


            ' Only the Specify mode fills the proxy detail fields; any value other than Specify or
            ' NoProxy is shown as the default proxy.
            Select Case .Proxy
                Case ProxyType.Specify
                    SpecifyProxyRadio.Checked = True
                    ProxyURITextBox.Text = .ProxyUri.ToString()
                    ProxyBypassListTextBox.Text = String.Join(", ", .ProxyByPassList)
                    ProxyBypassLocalCheckBox.Checked = .ProxyByPassLocal
                    ProxyUseDefaultCredential.Checked = .ProxyUseDefaultCredential
                    ProxyUsernameTextBox.Text = .ProxyUserName
                    ProxyPasswordTextBox.Text = .ProxyPassword
                Case ProxyType.NoProxy
                    NoProxyRadio.Checked = True
                Case Else
                    DefaultProxyRadio.Checked = True
            End Select
            ' The "/" operator divides as a Double, so 30000 ms shows as "30" while a value that
            ' is not a whole number of seconds would show a fraction.
            ConnectionTimeoutComboBox.Text = (.ConnectTimeout / 1000).ToString()
            StreamTimeoutComboBox.Text = (.ReadWriteTimeout / 1000).ToString()

            EncryptionCheck.Checked = .UseEncryption
            EncryptKeyTextBox.Text = .EncryptionKey
            AutoSplitCheckBox.Checked = .AutoSplit
            SplitSizeComboBox.Text = .SplitSizeMB.ToString()
            ComboBoxEscapeString.Text = .EscapeString
            HideUnencFileCheckBox.Checked = .HideUnencryptedFile
            HideUnencDirCheckBox.Checked = .HideUnencryptedDirectory
        End With
        #End Region

        ' Applies the enabled state once all controls hold the loaded values.
        UpdateEnabled()
    End Sub

    Private Sub TextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles SettingNameTextBox.TextChanged, URITextBox.TextChanged
        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Each of these controls affects which other controls are enabled, so a change to any of them
    ''' refreshes the whole state.
    ''' </summary>
    Private Sub CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles EncryptionCheck.CheckedChanged, _
        DontSaveCheckBox.CheckedChanged, _
        NoProxyRadio.CheckedChanged, _
        SpecifyProxyRadio.CheckedChanged, _
        DefaultProxyRadio.CheckedChanged, _
        ProxyUseDefaultCredential.CheckedChanged, _
        AutoSplitCheckBox.CheckedChanged

        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Builds a setting from the current input without touching Tag and shows it in a modal test
    ''' dialog, which the Using block disposes afterwards.
    ''' </summary>
    Private Sub TestButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles TestButton.Click

        Dim connectionSetting As SwiftConnectionSetting = MakeSetting()
        If connectionSetting Is Nothing Then
            Exit Sub
        End If

        Using testForm As New SwiftTestForm()
            testForm.Setting = connectionSetting
            testForm.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' On success the new setting replaces Tag and setting DialogResult closes the modal dialog
    ''' with OK; on failure the dialog stays open with the bad field focused.
    ''' </summary>
    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles OKButton.Click

        Dim setting As SwiftConnectionSetting = MakeSetting()
        If setting Is Nothing Then
            Exit Sub
        End If

        Me.Tag = setting

        DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    ''' <summary>
    ''' Validates the URI, segment size, override address, timeouts, split size and proxy, in that
    ''' order, before creating anything, so a Nothing result means no partial setting exists; the
    ''' integer l is reused as scratch for each numeric check.
    ''' </summary>
    Private Function MakeSetting() As SwiftConnectionSetting
        Dim targetUri As Uri = Nothing
        ' Absolute URIs only; a relative or malformed entry stops here.
        If Uri.TryCreate(URITextBox.Text, UriKind.Absolute, targetUri) = False Then
            targetUri = Nothing
            MessageBox.Show("Enter valid URI.")
            URITextBox.Focus()
            Return Nothing
        End If

        ' The scheme must be exactly the one SwiftFs declares; other absolute URIs such as http
        ' are rejected.
        If targetUri.Scheme <> SwiftFs.Scheme Then
            MessageBox.Show("Unsupported scheme")
            URITextBox.Focus()
            Return Nothing
        End If

        ' The URI may carry only host, port and path; credentials come from the separate user name
        ' and password fields.
        If targetUri.UserInfo.Length > 0 _
             OrElse targetUri.Query.Length > 0 _
             OrElse targetUri.Fragment.Length > 0 Then
            MessageBox.Show("Enter valid URI." & vbCrLf & _
                "userinfo, query, or fragment " & _
                "are not supported on this scheme.")
            URITextBox.Focus()
            Return Nothing
        End If

        If targetUri.Host.Length = 0 Then
            MessageBox.Show("Enter valid URI." & vbCrLf & _
                "host should be contained.")
            URITextBox.Focus()
            Return Nothing
        End If

        Dim l As Integer

        ' Segment size is checked only when a large object type other than None is chosen,
        ' matching UpdateEnabled, which disables the box for None.
        If ComboBoxLargeObjectType.SelectedItem.ToString = LargeObjectType.None.ToString Then
            '処理なし
        Else
            If Integer.TryParse(ComboBoxSegmentSize.Text, l) = False OrElse l < 0 Then
                MessageBox.Show("Enter valid number.")
                ComboBoxSegmentSize.Focus()
                Return Nothing
            End If

            ' Accepted range is 1 to 5000 MiB, so 0 is rejected here even though it passed the
            ' non-negative check above.
            If l < 1 OrElse l > 5000 Then
                MessageBox.Show("Object Length should be between 1 and 5000 MiB")
                ComboBoxSegmentSize.Focus()
                Return Nothing
            End If
        End If

        If Not String.IsNullOrEmpty(TextBoxOverrideSwiftAddress.Text.Trim()) Then
            Dim overrideHostStr As String = "http://" & TextBoxOverrideSwiftAddress.Text.Trim() & "/aaa"
            Dim overrideHost As Uri = Nothing
            If Uri.TryCreate(overrideHostStr, UriKind.Absolute, overrideHost) = False Then
                MessageBox.Show("Enter valid override host")
                TextBoxOverrideSwiftAddress.Focus()
                Return Nothing
            End If
        End If

        #Region "時間設定"
        ' The upper bound Integer.MaxValue \ 1000 = 2147483 keeps the later multiplication by 1000
        ' inside Integer range: 2147483 * 1000 = 2147483000.
        If Integer.TryParse(ConnectionTimeoutComboBox.Text, l) = False OrElse l < 0 OrElse l > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            ConnectionTimeoutComboBox.Focus()
            Return Nothing
        End If

        If Integer.TryParse(StreamTimeoutComboBox.Text, l) = False OrElse l < 0 OrElse l > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            StreamTimeoutComboBox.Focus()
            Return Nothing
        End If

        ' An unparsable split size is an error only when auto split is on; otherwise the first
        ' list entry ("1") is selected so the Integer.Parse when saving cannot fail.
        If Integer.TryParse(SplitSizeComboBox.Text, l) = False Then
            If AutoSplitCheckBox.Checked Then
                MessageBox.Show("Enter valid number.")
                SplitSizeComboBox.Focus()
                Return Nothing
            End If

            SplitSizeComboBox.SelectedIndex = 0
        End If

        #End Region

        Dim setting As New SwiftConnectionSetting()
        setting.Name = SettingNameTextBox.Text
        setting.TargetUri = targetUri
        setting.DontSave = DontSaveCheckBox.Checked
        ' When credentials are not saved both are blanked; otherwise tenant and user are joined
        ' with a colon, so an empty tenant gives ":alice", which Load splits back into an empty
        ' tenant and "alice".
        If setting.DontSave Then
            setting.SetUserPass("", "")
        Else
            setting.SetUserPass(TextBoxTenant.Text + ":" + UserNameTextBox.Text, PasswordTextBox.Text)
        End If

        ' Called after SetUserPass so it acts on the credentials just assigned.
        setting.PersistAuthInfo()

        setting.AuthType = CType(System.Enum.Parse(GetType(Swift.AuthType), ComboBoxAuthVer.SelectedItem.ToString()), Swift.AuthType)


        setting.DownloadFilenameNormalization = CType(System.Enum.Parse(GetType(UCSNormalization), DownloadFilenameNormalization2ComboBox.SelectedItem.ToString()), UCSNormalization)
        setting.UploadFilenameNormalization = CType(System.Enum.Parse(GetType(UCSNormalization), UploadFilenameNormalization2ComboBox.SelectedItem.ToString()), UCSNormalization)
        setting.LargeObjectType = DirectCast(System.Enum.Parse(GetType(LargeObjectType), ComboBoxLargeObjectType.SelectedItem.ToString()), LargeObjectType)
        ' Falls back to 100 MiB when the box is unparsable, which can only happen with large
        ' object type None because the other types were validated above.
        Dim l2 As Integer
        If Integer.TryParse(ComboBoxSegmentSize.Text, l2) = False Then
            l2 = 100
        End If

        ' The 1024L factors force Long arithmetic: 5000 MiB is 5242880000 bytes, beyond Integer
        ' range.
        setting.SegmentSize = l2 * 1024L * 1024L
        setting.DeleteSegments = CheckBoxDeleteSegments.Checked
        setting.OverrideSwiftAddress = TextBoxOverrideSwiftAddress.Text.Trim()

        setting.DontRequestGzip = Not CheckBoxZip.Checked
        setting.DontRequestDeflate = Not CheckBoxDeflate.Checked
        setting.DontRequestBrotli = Not CheckBoxBrotli.Checked

        ' Stay Nothing and empty unless a specific proxy is chosen, and only then are they copied
        ' into the setting.
        Dim proxyUri As Uri = Nothing
        Dim proxyByPassList() As String = New String() {}

        If SpecifyProxyRadio.Checked Then
            If Uri.TryCreate(ProxyURITextBox.Text, UriKind.Absolute, proxyUri) = False Then
                MessageBox.Show("Enter valid Proxy URI.")
                ProxyURITextBox.Focus()
                Return Nothing
            End If

            ' Only http and https proxies are accepted.
            If proxyUri.Scheme <> Uri.UriSchemeHttp AndAlso _
                proxyUri.Scheme <> Uri.UriSchemeHttps Then
                MessageBox.Show("Enter valid Proxy URI." & vbCrLf & _
                    "Only http and https are supported.")
                ProxyURITextBox.Focus()
                Return Nothing
            End If

            ' PathAndQuery is "/" for a bare host, so any length above 1 means a path or query was
            ' entered.
            If proxyUri.UserInfo.Length > 0 _
                OrElse proxyUri.PathAndQuery.Length > 1 _
                OrElse proxyUri.Fragment.Length > 0 Then
                MessageBox.Show("Enter valid URI." & vbCrLf & _
                    "userinfo, path, query, or fragment " & _
                    "are not supported.")
                ProxyURITextBox.Focus()
                Return Nothing
            End If

            ' This WebProxy is built only to validate the URI, bypass list and credentials by
            ' letting their setters throw; it is discarded and the setting keeps the raw text
            ' fields.
            Dim proxy As System.Net.WebProxy
            Try
                proxy = New System.Net.WebProxy(proxyUri)
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy URI.")
                ProxyURITextBox.Focus()
                Return Nothing
            End Try

            Try
                ' Entries are split on spaces and commas with empty pieces dropped, so "a.com,
                ' b.com" gives two entries; WebProxy treats them as regular expressions and throws
                ' on an invalid one.
                proxyByPassList = ProxyBypassListTextBox.Text.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                proxy.BypassList = proxyByPassList
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy Bypass list.")
                ProxyBypassListTextBox.Focus()
                Return Nothing
            End Try

            If Not ProxyUseDefaultCredential.Checked Then
                Try
                    l = ProxyUsernameTextBox.Text.IndexOf("\")
                    Dim cred As System.Net.NetworkCredential
                    If l >= 0 Then
                        cred = New System.Net.NetworkCredential( _
                            ProxyUsernameTextBox.Text.Substring(l + 1), _
                            ProxyPasswordTextBox.Text, _
                            ProxyUsernameTextBox.Text.Substring(0, l))
                    Else
                        cred = New System.Net.NetworkCredential( _
                        ProxyUsernameTextBox.Text, _
                        ProxyPasswordTextBox.Text)
                    End If
                    proxy.Credentials = cred
                Catch ex As Exception
                    MessageBox.Show("Enter valid Proxy username and password.")
                    ProxyUsernameTextBox.Focus()
                    Return Nothing
                End Try
            End If
        End If

        ' The radio buttons are mutually exclusive, so exactly one branch records the proxy mode.
        If DefaultProxyRadio.Checked Then
            setting.Proxy = ProxyType.Default
        ElseIf SpecifyProxyRadio.Checked Then
            setting.Proxy = ProxyType.Specify
            setting.ProxyUri = proxyUri
            setting.ProxyByPassList = proxyByPassList
            setting.ProxyByPassLocal = ProxyBypassLocalCheckBox.Checked
            setting.ProxyUseDefaultCredential = ProxyUseDefaultCredential.Checked
            setting.ProxyUserName = ProxyUsernameTextBox.Text
            setting.ProxyPassword = ProxyPasswordTextBox.Text
        Else
            setting.Proxy = ProxyType.NoProxy
        End If

        ' Seconds become milliseconds; the range checks above guarantee these parses succeed
        ' without overflow.
        setting.ConnectTimeout = Integer.Parse(ConnectionTimeoutComboBox.Text) * 1000
        setting.ReadWriteTimeout = Integer.Parse(StreamTimeoutComboBox.Text) * 1000

        setting.UseEncryption = EncryptionCheck.Checked
        setting.EncryptionKey = EncryptKeyTextBox.Text
        setting.AutoSplit = AutoSplitCheckBox.Checked
        ' Safe to parse because the split-size step above either validated the text or reset it to
        ' the first entry.
        setting.SplitSizeMB = Integer.Parse(SplitSizeComboBox.Text)
        setting.EscapeString = ComboBoxEscapeString.Text
        setting.HideUnencryptedFile = HideUnencFileCheckBox.Checked
        setting.HideUnencryptedDirectory = HideUnencDirCheckBox.Checked

        Return setting
    End Function

    ''' <summary>
    ''' Pure UI state: derives every Enabled flag from the current control values and changes no
    ''' setting data.
    ''' </summary>
    Public Sub UpdateEnabled()
        ' Returns early until the form has been created, so change events raised during
        ' initialisation do nothing.
        If Not Created Then
            Exit Sub
        End If

        DontSaveCheckBox.Enabled = True
        If DontSaveCheckBox.Checked Then
            TextBoxTenant.Enabled = False
            UserNameTextBox.Enabled = False
            PasswordTextBox.Enabled = False
        Else
            TextBoxTenant.Enabled = True
            UserNameTextBox.Enabled = True
            PasswordTextBox.Enabled = True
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

        ' The segment size box is enabled only for DLO and SLO; with no selection its state is
        ' left as it was.
        If ComboBoxLargeObjectType.SelectedItem IsNot Nothing Then
            Select Case DirectCast(System.Enum.Parse(GetType(LargeObjectType), ComboBoxLargeObjectType.SelectedItem.ToString()), LargeObjectType)
                Case LargeObjectType.None
                    ComboBoxSegmentSize.Enabled = False
                Case LargeObjectType.DLO
                    ComboBoxSegmentSize.Enabled = True
                Case LargeObjectType.SLO
                    ComboBoxSegmentSize.Enabled = True
            End Select
        End If

        EncryptKeyTextBox.Enabled = EncryptionCheck.Checked
        SplitSizeComboBox.Enabled = AutoSplitCheckBox.Checked
        ' The escape string is used by both encryption and auto split, so it stays available when
        ' either is on.
        ComboBoxEscapeString.Enabled = EncryptionCheck.Checked OrElse AutoSplitCheckBox.Checked
        HideUnencFileCheckBox.Enabled = EncryptionCheck.Checked
        HideUnencDirCheckBox.Enabled = EncryptionCheck.Checked

        ' Test needs only a parsable absolute URI, while OK also needs a setting name; the
        ' stricter URI checks run in MakeSetting.
        Dim u As Uri = Nothing
        If Uri.TryCreate(URITextBox.Text, UriKind.Absolute, u) = False Then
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
    End Sub

    ''' <summary>
    ''' Switching the large object type changes whether the segment size box is usable.
    ''' </summary>
    Private Sub ComboBoxLargeObjectType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxLargeObjectType.SelectedIndexChanged
        UpdateEnabled()
    End Sub
End Class
