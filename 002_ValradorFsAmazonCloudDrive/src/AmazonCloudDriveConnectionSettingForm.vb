''' <summary>
''' Edits an AmazonCloudDriveConnectionSetting in a Windows Forms dialog. The caller passes the
''' setting in through Tag, and the Load handler copies its values into the controls. On OK, Tag is
''' replaced by a newly built setting and the dialog closes with DialogResult.OK. MakeSetting is the
''' one place that validates the controls and builds a setting; the Test, OK and Auth buttons all go
''' through it and stop when it returns Nothing. UpdateEnabled keeps each control's Enabled state in
''' line with the checkboxes, proxy radios, name and URI. Sizes are shown in megabytes and timeouts
''' in seconds, while the setting holds bytes and milliseconds.
''' </summary>
Public Class AmazonCloudDriveConnectionSettingForm

    ''' <summary>
    ''' Reads whatever setting Tag currently holds: the caller's object before OK, the new one after
    ''' it. DirectCast throws if Tag holds any other type.
    ''' </summary>
    Private ReadOnly Property Setting() As AmazonCloudDriveConnectionSetting
        Get
            Return DirectCast(Me.Tag, AmazonCloudDriveConnectionSetting)
        End Get
    End Property

    ''' <summary>
    ''' The choice lists are filled first so that the SelectedItem assignments further down can find
    ''' a match. After that, each stored value is copied into its control, with unit conversions
    ''' where needed.
    ''' </summary>
    Private Sub ConnectionSettingForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = AmazonCloudDriveConnectionSetting.GetDefaultFavicon()

        ' The items are enum member names, so a selection can be turned back into a value with
        ' Enum.Parse in MakeSetting.
        Me.DownloadFilenameNormalization2ComboBox.Items.AddRange(System.Enum.GetNames(GetType(UCSNormalization)))
        Me.UploadFilenameNormalization2ComboBox.Items.AddRange(System.Enum.GetNames(GetType(UCSNormalization)))

        ' These sizes are offered in megabytes; the Text can still be edited freely and is
        ' validated later in MakeSetting.
        Me.ComboBoxContentLengthMax.Items.AddRange(New String() {"0", "16", "32", "64", "128", "256", "512", "1024", "2048", "4096", "8192", "16384"})
        Me.ComboBoxUpdateUploadSize.Items.AddRange(New String() {"0", "16", "32", "64", "128", "256", "512", "1024", "2048", "4096"})
        Me.ComboBoxRequestWait.Items.AddRange(New String() {"0", "1000", "2000", "4000", "8000", "16000"})

        ' Both timeout lists share one array of second values.
        Dim timeouts As String() = New String() {"1", "2", "5", "10", "20", "30", "60", "120", "300", "600", "1800"}
        Me.ConnectionTimeoutComboBox.Items.AddRange(timeouts)
        Me.StreamTimeoutComboBox.Items.AddRange(timeouts)

        Me.SplitSizeComboBox.Items.AddRange(New String() {"1", "2", "5", "10", "20", "50", "100", "200", "500"})

        With Me.Setting
            Me.SettingNameTextBox.Text = .Name
            ' A setting with no target gets only the scheme and ":/", which already parses as an
            ' absolute URI of the accepted scheme.
            If (.TargetUri Is Nothing) Then
                Me.URITextBox.Text = AmazonCloudDriveFs.Scheme + ":/"
            Else
                Me.URITextBox.Text = .TargetUri.ToString()
            End If
            Me.DontSaveCheckBox.Checked = .DontSave
            ' Stored credentials are loaded only when the user chose to save them.
            If (Me.DontSaveCheckBox.Checked = False) Then
                Me.UserNameTextBox.Text = .PersistUserName
                Me.PasswordTextBox.Text = .PersistPassword
            End If

            ' SelectedItem takes effect only if the string equals one of the enum names added
            ' above.
            Me.DownloadFilenameNormalization2ComboBox.SelectedItem = .DownloadFilenameNormalization.ToString
            Me.UploadFilenameNormalization2ComboBox.SelectedItem = .UploadFilenameNormalization.ToString

            ' The stored byte count is shown as whole megabytes using integer division. For
            ' example, 268435456 shows as 256, and any value under 1 MB shows as 0.
            Me.ComboBoxContentLengthMax.Text = (.ContentLengthMaximum \ 1024 \ 1024).ToString
            Me.ComboBoxUpdateUploadSize.Text = (.TokenUpdateUploadSize \ 1024 \ 1024).ToString

            Me.CheckBoxUseAppProp.Checked = .UseAppProperty

            Me.ComboBoxRequestWait.Text = .SameUriRequestWait.ToString

            Me.CheckBoxDontCheckHash.Checked = .DontCheckHash

            ' The setting stores negative "Dont" flags, while the checkboxes show the positive
            ' request, hence the Not.
            Me.CheckBoxDeflate.Checked = Not .DontRequestDeflate
            Me.CheckBoxZip.Checked = Not .DontRequestGzip
            Me.CheckBoxBrotli.Checked = Not .DontRequestBrotli

            ' Any proxy value other than Specify or NoProxy falls back to the default-proxy radio.
            ' Only Specify fills the proxy fields.
            Select Case .Proxy
                Case ProxyType.Specify
                    Me.SpecifyProxyRadio.Checked = True
                    Me.ProxyURITextBox.Text = .ProxyUri.ToString()
                    ' The list is joined with "; ", which MakeSetting splits back on spaces,
                    ' commas and semicolons.
                    Me.ProxyBypassListTextBox.Text = String.Join("; ", .ProxyByPassList)
                    Me.ProxyBypassLocalCheckBox.Checked = .ProxyByPassLocal
                    Me.ProxyUseDefaultCredential.Checked = .ProxyUseDefaultCredential
                    Me.ProxyUsernameTextBox.Text = .ProxyUserName
                    Me.ProxyPasswordTextBox.Text = .ProxyPassword
                Case ProxyType.NoProxy
                    Me.NoProxyRadio.Checked = True
                Case Else
                    Me.DefaultProxyRadio.Checked = True
            End Select
            ' Milliseconds are shown as seconds using floating division; for example, 30000 shows
            ' as 30.
            Me.ConnectionTimeoutComboBox.Text = (.ConnectTimeout / 1000.0).ToString
            Me.StreamTimeoutComboBox.Text = (.ReadWriteTimeout / 1000.0).ToString

            Me.EncryptionCheck.Checked = .UseEncryption
            Me.EncryptKeyTextBox.Text = .EncryptionKey

            Me.AutoSplitCheckBox.Checked = .AutoSplit
            Me.SplitSizeComboBox.Text = .SplitSizeMB.ToString
            Me.ComboBoxEscapeString.Text = .EscapeString
            Me.HideUnencFileCheckBox.Checked = .HideUnencryptedFile
            Me.HideUnencDirCheckBox.Checked = .HideUnencryptedDirectory

        End With

        ' This final call makes the Enabled states reflect every loaded value, including changes
        ' made after the CheckedChanged handlers fired during loading.
        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' The name and URI decide whether OK and Test are enabled.
    ''' </summary>
    Private Sub TextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SettingNameTextBox.TextChanged, URITextBox.TextChanged
        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Each of these controls decides whether some other controls are enabled.
    ''' </summary>
    Private Sub CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SpecifyProxyRadio.CheckedChanged, NoProxyRadio.CheckedChanged, DefaultProxyRadio.CheckedChanged, ProxyUseDefaultCredential.CheckedChanged, EncryptionCheck.CheckedChanged, AutoSplitCheckBox.CheckedChanged, DontSaveCheckBox.CheckedChanged
        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Test builds a setting from the current controls but leaves Tag alone, so cancelling the
    ''' dialog after a test keeps the original setting.
    ''' </summary>
    Private Sub TestButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestButton.Click
        Dim setting As AmazonCloudDriveConnectionSetting = MakeSetting()
        If (setting Is Nothing) Then
            Return
        End If
        Using f As New AmazonCloudDriveConnectionTestForm
            f.Setting = setting
            f.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' On success, Tag is replaced by the new object and setting DialogResult closes the modal
    ''' dialog. On a validation failure the dialog stays open with focus on the control at fault.
    ''' </summary>
    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Dim setting As AmazonCloudDriveConnectionSetting = MakeSetting()
        If (setting Is Nothing) Then
            Return
        End If
        Me.Tag = setting
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    ''' <summary>
    ''' Checks are made in a fixed order and the first failure shows a message, focuses the control
    ''' and returns Nothing. The later Parse calls therefore only see text that has already been
    ''' checked here.
    ''' </summary>
    Private Function MakeSetting() As AmazonCloudDriveConnectionSetting

        Dim uri As Uri = Nothing
        ' The URI must be absolute; the default text, the scheme followed by ":/", passes this
        ' check with an empty host.
        If (Uri.TryCreate(Me.URITextBox.Text, UriKind.Absolute, uri) = False) Then
            uri = Nothing
            MessageBox.Show("Enter valid URI.")
            Me.URITextBox.Focus()
            Return Nothing
        Else
            If (uri.Scheme <> AmazonCloudDriveFs.Scheme) Then
                MessageBox.Show("Unsupported scheme")
                Me.URITextBox.Focus()
                Return Nothing
            End If
            ' The target is identified only by scheme and path, so any user info, host, query or
            ' fragment causes a rejection.
            If (uri.UserInfo.Length > 0 OrElse
                uri.Host.Length > 0 OrElse
                uri.Query.Length > 0 OrElse
                uri.Fragment.Length > 0) Then
                MessageBox.Show("Enter valid URI." + ControlChars.CrLf +
                                    "host, userinfo, query, or fragment are not supported on this scheme.")
                Me.URITextBox.Focus()
                Return Nothing
            End If
        End If

        ' These three values only have to parse as non-negative integers. Conversion to bytes
        ' happens later in Long arithmetic, so 16384 MB becomes 17179869184 bytes.
        Dim bi As Integer
        If (Integer.TryParse(Me.ComboBoxContentLengthMax.Text, bi) = False OrElse bi < 0) Then
            MessageBox.Show("Enter valid number.")
            Me.ComboBoxContentLengthMax.Focus()
            Return Nothing
        End If

        If (Integer.TryParse(Me.ComboBoxUpdateUploadSize.Text, bi) = False OrElse bi < 0) Then
            MessageBox.Show("Enter valid number.")
            Me.ComboBoxUpdateUploadSize.Focus()
            Return Nothing
        End If

        If (Integer.TryParse(Me.ComboBoxRequestWait.Text, bi) = False OrElse bi < 0) Then
            MessageBox.Show("Enter valid number.")
            Me.ComboBoxRequestWait.Focus()
            Return Nothing
        End If

        Dim i As Integer
        ' The upper bound, Integer.MaxValue \ 1000 (2147483), keeps the later seconds-times-1000
        ' multiplication within Integer. For example, 1800 seconds becomes 1800000 ms.
        If (Integer.TryParse(Me.ConnectionTimeoutComboBox.Text, i) = False OrElse i < 0 OrElse i > Integer.MaxValue \ 1000) Then
            MessageBox.Show("Enter valid number.")
            Me.ConnectionTimeoutComboBox.Focus()
            Return Nothing
        End If

        If (Integer.TryParse(Me.StreamTimeoutComboBox.Text, i) = False OrElse i < 0 OrElse i > Integer.MaxValue \ 1000) Then
            MessageBox.Show("Enter valid number.")
            Me.StreamTimeoutComboBox.Focus()
            Return Nothing
        End If

        ' Split size is required only when auto-split is on. Otherwise, unparseable text is
        ' replaced by selecting the first item, "1", so the later Integer.Parse has a number.
        If (Integer.TryParse(Me.SplitSizeComboBox.Text, i) = False) Then
            If (Me.AutoSplitCheckBox.Checked = True) Then
                MessageBox.Show("Enter valid number.")
                Me.SplitSizeComboBox.Focus()
                Return Nothing
            Else
                Me.SplitSizeComboBox.SelectedIndex = 0
            End If
        End If

        Dim setting As New AmazonCloudDriveConnectionSetting()
        setting.Name = Me.SettingNameTextBox.Text
        setting.TargetUri = uri

        '認証情報
        setting.DontSave = Me.DontSaveCheckBox.Checked
        ' With DontSave checked, blank credentials are set instead of the text box contents.
        If (setting.DontSave = True) Then
            setting.SetUserPass("", "")
        Else
            setting.SetUserPass(Me.UserNameTextBox.Text, Me.PasswordTextBox.Text)
        End If
        ' This is called after SetUserPass, so it works on the credentials chosen just above.
        setting.PersistAuthInfo()

        'ファイル名の正規化
        setting.DownloadFilenameNormalization = CInt([Enum].Parse(GetType(UCSNormalization), Me.DownloadFilenameNormalization2ComboBox.SelectedItem.ToString()))
        ' This mirrors the download line: the selected name is parsed back to its enum value and
        ' stored as an Integer.
        setting.UploadFilenameNormalization = CInt([Enum].Parse(GetType(UCSNormalization), Me.UploadFilenameNormalization2ComboBox.SelectedItem.ToString()))

        ' Megabytes are converted back to bytes in Long arithmetic; for example, 64 becomes
        ' 67108864.
        setting.ContentLengthMaximum = Long.Parse(Me.ComboBoxContentLengthMax.Text) * 1024 * 1024
        setting.TokenUpdateUploadSize = Long.Parse(Me.ComboBoxUpdateUploadSize.Text) * 1024 * 1024
        setting.UseAppProperty = Me.CheckBoxUseAppProp.Checked
        ' The wait is stored exactly as entered, in the same units the Load handler shows.
        setting.SameUriRequestWait = Integer.Parse(Me.ComboBoxRequestWait.Text)

        setting.DontCheckHash = Me.CheckBoxDontCheckHash.Checked

        ' These three lines invert the Load mapping: a checked box clears the matching "Dont"
        ' flag.
        setting.DontRequestGzip = Not Me.CheckBoxZip.Checked
        setting.DontRequestDeflate = Not Me.CheckBoxDeflate.Checked
        setting.DontRequestBrotli = Not Me.CheckBoxBrotli.Checked

        'プロキシ
        Dim proxyUri As Uri = Nothing
        ' Both values stay empty unless a specified proxy passes validation, and they are copied
        ' into the setting only in the Specify branch.
        Dim proxyBypass As String() = New String() {}

        If (Me.SpecifyProxyRadio.Checked = True) Then
            If (Uri.TryCreate(Me.ProxyURITextBox.Text, UriKind.Absolute, proxyUri) = False) Then
                MessageBox.Show("Enter valid Proxy URI.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End If
            If (proxyUri.Scheme <> Uri.UriSchemeHttp AndAlso
                    proxyUri.Scheme <> Uri.UriSchemeHttps) Then

                MessageBox.Show("Enter valid Proxy URI." + ControlChars.CrLf +
                                "Only http and https are supported.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End If
            If (proxyUri.UserInfo.Length > 0 OrElse
                    proxyUri.PathAndQuery.Length > 1 OrElse
                    proxyUri.Fragment.Length > 0) Then
                MessageBox.Show("Enter valid URI." + ControlChars.CrLf +
                                "userinfo, path, query, or fragment are not supported.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End If
            ' This WebProxy is used to test whether the URI, bypass list and credentials are
            ' accepted; the setting itself receives the raw values.
            Dim proxy As System.Net.WebProxy
            Try
                proxy = New System.Net.WebProxy(proxyUri)
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy URI.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End Try
            Try
                ' Entries are split on spaces, commas and semicolons with empty entries dropped,
                ' so "a.com; b.com" gives two entries. Assigning BypassList can throw for an entry
                ' it cannot use, which is reported here as an invalid list.
                proxyBypass = Me.ProxyBypassListTextBox.Text.Split(New Char() {" "c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                proxy.BypassList = proxyBypass
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy Bypass list.")
                Me.ProxyBypassListTextBox.Focus()
                Return Nothing
            End Try
            If (Not Me.ProxyUseDefaultCredential.Checked) Then
                Try
                    Dim i1 As Integer = Me.ProxyUsernameTextBox.Text.IndexOf("\")
                    Dim credential As System.Net.NetworkCredential
                    If (i1 >= 0) Then
                        credential = New System.Net.NetworkCredential(Me.ProxyUsernameTextBox.Text.Substring(i1 + 1),
                                                                      Me.ProxyPasswordTextBox.Text,
                                                                      Me.ProxyUsernameTextBox.Text.Substring(0, i1))
                    Else
                        credential = New System.Net.NetworkCredential(Me.ProxyUsernameTextBox.Text,
                                                                      Me.ProxyPasswordTextBox.Text)
                    End If
                    proxy.Credentials = credential
                Catch ex As Exception
                    MessageBox.Show("Enter valid Proxy username and password.")
                    Me.ProxyUsernameTextBox.Focus()
                    Return Nothing
                End Try
            End If
        End If

        ' The radio state decides the stored ProxyType. Only Specify copies the proxy fields, so
        ' other choices leave the new setting's own values for those fields.
        If (Me.DefaultProxyRadio.Checked = True) Then
            setting.Proxy = ProxyType.Default
        ElseIf (Me.SpecifyProxyRadio.Checked = True) Then
            setting.Proxy = ProxyType.Specify
            setting.ProxyUri = proxyUri
            setting.ProxyByPassList = proxyBypass
            setting.ProxyByPassLocal = Me.ProxyBypassLocalCheckBox.Checked
            setting.ProxyUseDefaultCredential = Me.ProxyUseDefaultCredential.Checked
            ' The username and password are stored as typed, even when default credentials are
            ' checked.
            setting.ProxyUserName = Me.ProxyUsernameTextBox.Text
            setting.ProxyPassword = Me.ProxyPasswordTextBox.Text
        Else
            setting.Proxy = ProxyType.NoProxy
        End If

        'タイムアウト
        setting.ConnectTimeout = Integer.Parse(Me.ConnectionTimeoutComboBox.Text) * 1000
        ' Seconds are converted to milliseconds; the bound checked earlier keeps this product
        ' within Integer.
        setting.ReadWriteTimeout = Integer.Parse(Me.StreamTimeoutComboBox.Text) * 1000

        '転送
        setting.UseEncryption = Me.EncryptionCheck.Checked
        ' The key is stored as typed, whether or not encryption is turned on.
        setting.EncryptionKey = Me.EncryptKeyTextBox.Text

        setting.AutoSplit = Me.AutoSplitCheckBox.Checked
        ' This parses text that was either validated earlier or reset to the first list item.
        setting.SplitSizeMB = Integer.Parse(Me.SplitSizeComboBox.Text)
        setting.EscapeString = Me.ComboBoxEscapeString.Text
        setting.HideUnencryptedFile = Me.HideUnencFileCheckBox.Checked
        setting.HideUnencryptedDirectory = Me.HideUnencDirCheckBox.Checked

        Return setting
    End Function

    ''' <summary>
    ''' Recomputes Enabled for every dependent control from the current control values alone and
    ''' keeps no state of its own. Calling it repeatedly always gives the same result.
    ''' </summary>
    Public Sub UpdateEnabled()

        'auth
        Me.DontSaveCheckBox.Enabled = True
        ' With DontSave checked, credential entry and the Auth and Clear buttons are disabled.
        If (Me.DontSaveCheckBox.Checked = True) Then
            Me.UserNameTextBox.Enabled = False
            Me.PasswordTextBox.Enabled = False
            Me.ButtonAuth.Enabled = False
            Me.ButtonClear.Enabled = False
        Else
            Me.UserNameTextBox.Enabled = True
            Me.PasswordTextBox.Enabled = True
            Me.ButtonAuth.Enabled = True
            Me.ButtonClear.Enabled = True
        End If

        'プロキシの選択
        If (Me.DefaultProxyRadio.Checked = True) Then
            Me.ProxyURITextBox.Enabled = False
            Me.ProxyBypassLocalCheckBox.Enabled = False
            Me.ProxyBypassListTextBox.Enabled = False
            Me.ProxyUseDefaultCredential.Enabled = False
            Me.ProxyUsernameTextBox.Enabled = False
            Me.ProxyPasswordTextBox.Enabled = False
        ElseIf (Me.SpecifyProxyRadio.Checked = True) Then
            Me.ProxyURITextBox.Enabled = True
            Me.ProxyBypassLocalCheckBox.Enabled = True
            Me.ProxyBypassListTextBox.Enabled = True
            Me.ProxyUseDefaultCredential.Enabled = True
            If (Me.ProxyUseDefaultCredential.Checked = True) Then
                Me.ProxyUsernameTextBox.Enabled = False
                Me.ProxyPasswordTextBox.Enabled = False
            Else
                Me.ProxyUsernameTextBox.Enabled = True
                Me.ProxyPasswordTextBox.Enabled = True
            End If
        Else
            Me.ProxyURITextBox.Enabled = False
            Me.ProxyBypassLocalCheckBox.Enabled = False
            Me.ProxyBypassListTextBox.Enabled = False
            Me.ProxyUseDefaultCredential.Enabled = False
            Me.ProxyUsernameTextBox.Enabled = False
            Me.ProxyPasswordTextBox.Enabled = False
        End If

        '転送
        Me.EncryptKeyTextBox.Enabled = Me.EncryptionCheck.Checked
        ' The key box follows the encryption checkbox, and the split size follows the auto-split
        ' checkbox.
        Me.SplitSizeComboBox.Enabled = Me.AutoSplitCheckBox.Checked

        ' The escape string can be edited when either encryption or auto-split is on.
        Me.ComboBoxEscapeString.Enabled = (Me.EncryptionCheck.Checked OrElse Me.AutoSplitCheckBox.Checked)
        Me.HideUnencFileCheckBox.Enabled = Me.EncryptionCheck.Checked
        Me.HideUnencDirCheckBox.Enabled = Me.EncryptionCheck.Checked

        'okボタンのenable
        Dim u As Uri = Nothing
        ' OK needs an absolute URI and a non-empty name, while Test needs only the URI. The scheme
        ' and other URI parts are checked later by MakeSetting when a button is clicked.
        If (Uri.TryCreate(Me.URITextBox.Text, UriKind.Absolute, u) = False) Then
            Me.OKButton.Enabled = False
            Me.TestButton.Enabled = False
        Else
            If (Me.SettingNameTextBox.Text.Length > 0) Then
                Me.OKButton.Enabled = True
            Else
                Me.OKButton.Enabled = False
            End If
            Me.TestButton.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Builds a setting from the controls so that authorization uses the current URI and options.
    ''' On success, the resulting UserName and Password are copied into the text boxes, where a
    ''' later OK stores them. Any exception is shown in full, and the fields are left unchanged.
    ''' </summary>
    Private Sub ButtonAuth_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAuth.Click
        Dim setting As AmazonCloudDriveConnectionSetting = MakeSetting()
        If (setting Is Nothing) Then
            Return
        End If

        Try
            If (setting.DoAuthorization(Me, setting.TargetUri, False)) Then
                Me.UserNameTextBox.Text = setting.UserName
                Me.PasswordTextBox.Text = setting.Password
            End If
        Catch ex As Exception
            MessageBox.Show("Authorization Fail" + ControlChars.CrLf + ex.ToString())
        End Try

        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Only the text boxes are cleared; the stored credentials change only when OK builds a new
    ''' setting.
    ''' </summary>
    Private Sub ButtonClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonClear.Click
        Me.UserNameTextBox.Text = ""
        Me.PasswordTextBox.Text = ""
        UpdateEnabled()
    End Sub

End Class
