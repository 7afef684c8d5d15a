''' <summary>
''' Edits one iCloud connection setting in a dialog, using the form's Tag as both input and output.
''' The load handler copies the setting in Tag into the controls, and the OK handler replaces Tag
''' with a newly built setting. MakeSetting is the single path from the controls back to a setting:
''' it validates the target URI, credentials, timeouts, split size and proxy fields, and on the
''' first failure it focuses the offending control and returns Nothing. The OK, Test and trust-token
''' buttons all call it first. UpdateEnabled recomputes which controls are enabled after each
''' relevant text or check change. The trust-token button runs the sign-in and any code prompt, then
''' writes the resulting token into its text box, which in turn locks the username and password
''' boxes.
''' </summary>
Public Class iCloudConnectionSettingForm

    ''' <summary>
    ''' Tag must hold an iCloudConnectionSetting before the form loads. The cast throws if Tag holds
    ''' another type, and a Nothing Tag makes the load handler fail at its first member access.
    ''' </summary>
    Private ReadOnly Property Setting() As iCloudConnectionSetting
        Get
            Return CType(Me.Tag, iCloudConnectionSetting)
        End Get
    End Property


    Private Sub ConnectionSettingForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = iCloudConnectionSetting.GetDefaultFavicon()

        ' The combo items are the enum member names, so below the selected item is set from the
        ' value's ToString(), and MakeSetting turns it back with Enum.Parse; both sides depend on
        ' the names matching.
        Me.DownloadFilenameNormalization2ComboBox.Items.AddRange([Enum].GetNames(GetType(UCSNormalization)))
        Me.UploadFilenameNormalization2ComboBox.Items.AddRange([Enum].GetNames(GetType(UCSNormalization)))

        ' Timeout choices are in seconds while the setting stores milliseconds; the conversion
        ' happens on load and in MakeSetting. Text is assigned directly below, so a stored value
        ' not in this list still shows.
        Dim TIME_VARIATION As String() = {"1", "2", "5", "10", "20", "30", "60", "120", "300", "600", "1800"}
        Me.ConnectionTimeoutComboBox.Items.AddRange(TIME_VARIATION)
        Me.StreamTimeoutComboBox.Items.AddRange(TIME_VARIATION)
        ' Split sizes are whole megabytes, matching SplitSizeMB.
        Me.SplitSizeComboBox.Items.AddRange({"1", "2", "5", "10", "20", "50", "100", "200", "500"})

        Dim s = Setting

        Me.SettingNameTextBox.Text = s.Name
        ' With no target yet, the URI box is seeded with the bare scheme and an empty path, which
        ' is the shape MakeSetting accepts: no host, user info, query or fragment.
        If s.TargetUri Is Nothing Then
            Me.URITextBox.Text = iCloudFs.Scheme + ":/"
        Else
            Me.URITextBox.Text = s.TargetUri.ToString()
        End If

        Me.DontSaveCheckBox.Checked = s.DontSave
        ' Stored credentials and the trust token are shown only when saving is allowed. With
        ' DontSave on, these boxes stay empty and UpdateEnabled disables them.
        If Not Me.DontSaveCheckBox.Checked Then
            Me.UserNameTextBox.Text = s.PersistUserName
            Me.PasswordTextBox.Text = s.PersistPassword
            Me.TextBoxTrustInfo.Text = s.PersistTrustToken
        End If
        Me.DownloadFilenameNormalization2ComboBox.SelectedItem = s.DownloadFilenameNormalization.ToString()
        Me.UploadFilenameNormalization2ComboBox.SelectedItem = s.UploadFilenameNormalization.ToString()

        ' The setting stores opt-out flags, so each checkbox shows the inverse; MakeSetting
        ' inverts them back.
        Me.CheckBoxDeflate.Checked = Not s.DontRequestDeflate
        Me.CheckBoxZip.Checked = Not s.DontRequestGzip
        Me.CheckBoxBrotli.Checked = Not s.DontRequestBrotli


        ' Proxy detail fields are filled only for Specify. Case Else covers Default and any other
        ' value, so both select the default-proxy radio.
        Select Case s.Proxy
            Case ProxyType.Specify
                Me.SpecifyProxyRadio.Checked = True
                Me.ProxyURITextBox.Text = s.ProxyUri.ToString()
                Me.ProxyBypassListTextBox.Text = String.Join(", ", s.ProxyByPassList)
                Me.ProxyBypassLocalCheckBox.Checked = s.ProxyByPassLocal
                Me.ProxyUseDefaultCredential.Checked = s.ProxyUseDefaultCredential
                Me.ProxyUsernameTextBox.Text = s.ProxyUserName
                Me.ProxyPasswordTextBox.Text = s.ProxyPassword
            Case ProxyType.NoProxy
                Me.NoProxyRadio.Checked = True
            Case Else 'ProxyType.Default
                Me.DefaultProxyRadio.Checked = True
        End Select
        ' Milliseconds to seconds, e.g. 30000 becomes "30".
        Me.ConnectionTimeoutComboBox.Text = (s.ConnectTimeout / 1000).ToString()
        Me.StreamTimeoutComboBox.Text = (s.ReadWriteTimeout / 1000).ToString()
        Me.EncryptionCheck.Checked = s.UseEncryption
        Me.EncryptKeyTextBox.Text = s.EncryptionKey
        Me.AutoSplitCheckBox.Checked = s.AutoSplit
        Me.SplitSizeComboBox.Text = s.SplitSizeMB.ToString()
        Me.ComboBoxEscapeString.Text = s.EscapeString
        Me.HideUnencFileCheckBox.Checked = s.HideUnencryptedFile
        Me.HideUnencDirCheckBox.Checked = s.HideUnencryptedDirectory

        ' Run once after all values are set, so the enabled state matches the loaded setting.
        ' Setting Checked above may already have fired CheckedChanged while other controls were
        ' still unfilled.
        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' The name and URI decide whether OK and Test are enabled.
    ''' </summary>
    Private Sub TextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SettingNameTextBox.TextChanged, URITextBox.TextChanged
        Me.UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Each of these toggles controls which related inputs are enabled.
    ''' </summary>
    Private Sub CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EncryptionCheck.CheckedChanged, AutoSplitCheckBox.CheckedChanged, NoProxyRadio.CheckedChanged, SpecifyProxyRadio.CheckedChanged, DefaultProxyRadio.CheckedChanged, ProxyUseDefaultCredential.CheckedChanged, DontSaveCheckBox.CheckedChanged
        Me.UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Tests the values now in the form without touching Tag, so cancelling the main dialog
    ''' afterwards keeps the original setting.
    ''' </summary>
    Private Sub TestButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestButton.Click
        Dim s = Me.MakeSetting()

        If s Is Nothing Then
            Return
        End If

        Using TestForm = New iCloudConnectionTestForm()
            TestForm.Setting = s
            TestForm.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' On failure, MakeSetting has already moved focus, and the form stays open. On success the new
    ''' setting replaces Tag, and setting DialogResult closes a modally shown form.
    ''' </summary>
    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Dim s = MakeSetting()

        If s Is Nothing Then
            Return
        End If

        Me.Tag = s
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    ''' <summary>
    ''' Builds a new setting from the controls, checking fields in a fixed order and stopping at the
    ''' first bad one. It moves focus there and returns Nothing, which every caller treats as a
    ''' cancel.
    ''' </summary>
    Private Function MakeSetting() As iCloudConnectionSetting
        Dim FileUri As Uri = Nothing
        If Not Uri.TryCreate(URITextBox.Text, UriKind.Absolute, FileUri) Then
            FileUri = Nothing
            MessageBox.Show("Enter valid URI.")
            URITextBox.Focus()
            Return Nothing
        End If
        ' Only URIs whose scheme equals iCloudFs.Scheme pass.
        If FileUri.Scheme <> iCloudFs.Scheme Then
            MessageBox.Show("Unsupported scheme")
            URITextBox.Focus()
            Return Nothing
        End If
        ' The target is a path only: e.g. scheme:/folder passes, while anything carrying a host,
        ' user info, query or fragment is rejected.
        If FileUri.UserInfo.Length > 0 OrElse FileUri.Host.Length > 0 OrElse FileUri.Query.Length > 0 OrElse FileUri.Fragment.Length > 0 Then
            MessageBox.Show("Enter valid URI." + vbCrLf + "host, userinfo, query, or fragment are not supported on this scheme.")
            URITextBox.Focus()
            Return Nothing
        End If
        ' When credentials are to be saved, the username must contain "@" and the password must be
        ' non-empty. These two checks only move focus and show no message.
        If DontSaveCheckBox.Checked Then
        Else
            If Not Me.UserNameTextBox.Text.Contains("@") Then
                Me.UserNameTextBox.Focus()
                Return Nothing
            End If
            If Me.PasswordTextBox.Text = "" Then
                Me.PasswordTextBox.Focus()
                Return Nothing
            End If

        End If
        Dim i As Integer

        ' Seconds must be between 0 and Integer.MaxValue \ 1000 = 2147483, so the later
        ' multiplication by 1000 (at most 2147483000) cannot overflow an Integer.
        If Not Integer.TryParse(ConnectionTimeoutComboBox.Text, i) OrElse i < 0 OrElse i > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            ConnectionTimeoutComboBox.Focus()
            Return Nothing
        End If
        If Not Integer.TryParse(StreamTimeoutComboBox.Text, i) OrElse i < 0 OrElse i > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            StreamTimeoutComboBox.Focus()
            Return Nothing
        End If
        ' A bad split size is an error only when auto split is on. Otherwise the box is reset to
        ' its first item, "1", so the Integer.Parse further down cannot throw.
        If Not Integer.TryParse(SplitSizeComboBox.Text, i) Then
            If AutoSplitCheckBox.Checked Then
                MessageBox.Show("Enter valid number.")
                SplitSizeComboBox.Focus()
                Return Nothing
            Else
                Me.SplitSizeComboBox.SelectedIndex = 0
            End If
        End If

        ' All non-proxy validation has passed here. A proxy error below can still return Nothing,
        ' and this object is then dropped.
        Dim s As New iCloudConnectionSetting()

        s.Name = SettingNameTextBox.Text
        s.TargetUri = FileUri
        s.DontSave = Me.DontSaveCheckBox.Checked
        ' With DontSave, the username, password and trust token are blanked. Otherwise the trust
        ' token is assigned only when its box has text, so an empty box leaves the new setting's
        ' initial value.
        If s.DontSave Then
            s.SetUserPass("", "")
            s.TrustToken = ""
        Else
            s.SetUserPass(UserNameTextBox.Text, PasswordTextBox.Text)
            If String.IsNullOrEmpty(Me.TextBoxTrustInfo.Text) = False Then
                s.TrustToken = Me.TextBoxTrustInfo.Text
            End If
        End If
        ' Runs after the username, password and trust token are all assigned, so it sees their
        ' final values.
        s.PersistAuthInfo()

        s.DownloadFilenameNormalization = DirectCast([Enum].Parse(GetType(UCSNormalization), Me.DownloadFilenameNormalization2ComboBox.SelectedItem.ToString()), UCSNormalization)
        s.UploadFilenameNormalization = DirectCast([Enum].Parse(GetType(UCSNormalization), Me.UploadFilenameNormalization2ComboBox.SelectedItem.ToString()), UCSNormalization)

        s.DontRequestGzip = Not Me.CheckBoxZip.Checked
        s.DontRequestDeflate = Not Me.CheckBoxDeflate.Checked
        s.DontRequestBrotli = Not Me.CheckBoxBrotli.Checked

        ' These stay Nothing and empty unless the specify radio is on, and they are copied into
        ' the setting only in that case.
        Dim ProxyUri As Uri = Nothing
        Dim ProxyBypassList = New String() {}
        If Me.SpecifyProxyRadio.Checked Then
            If Not Uri.TryCreate(Me.ProxyURITextBox.Text, UriKind.Absolute, ProxyUri) Then
                MessageBox.Show("Enter valid Proxy URI.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End If
            If ProxyUri.Scheme <> Uri.UriSchemeHttp AndAlso ProxyUri.Scheme <> Uri.UriSchemeHttps Then
                MessageBox.Show("Enter valid Proxy URI." + vbCrLf + "Only http and https are supported.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End If
            If ProxyUri.UserInfo.Length > 0 OrElse ProxyUri.PathAndQuery.Length > 1 OrElse ProxyUri.Fragment.Length > 0 Then
                MessageBox.Show("Enter valid URI." + vbCrLf + "userinfo, path, query, or fragment are not supported.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End If

            ' The WebProxy is built only so its constructor and setters can reject bad input. The
            ' setting keeps the raw URI, list and names, not this object.
            Dim proxy_ As System.Net.WebProxy
            Try
                proxy_ = New System.Net.WebProxy(ProxyUri)
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy URI.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End Try

            Try
                ' Entries are split on spaces and commas, e.g. "a.local, b.local" gives two
                ' entries. WebProxy treats bypass entries as regular expressions, so an invalid
                ' pattern throws on assignment and is reported here.
                ProxyBypassList = Me.ProxyBypassListTextBox.Text.Split(New [Char]() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                proxy_.BypassList = ProxyBypassList
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy Bypass list.")
                Me.ProxyBypassListTextBox.Focus()
                Return Nothing
            End Try

            If Not Me.ProxyUseDefaultCredential.Checked Then
                Try
                    Dim p = Me.ProxyUsernameTextBox.Text.IndexOf("\"c)
                    Dim proxycred As System.Net.NetworkCredential
                    If p >= 0 Then
                        proxycred = New System.Net.NetworkCredential(
                            Me.ProxyUsernameTextBox.Text.Substring(p + 1),
                            Me.ProxyPasswordTextBox.Text,
                            Me.ProxyUsernameTextBox.Text.Substring(0, p))
                    Else
                        proxycred = New System.Net.NetworkCredential(
                            Me.ProxyUsernameTextBox.Text,
                            Me.ProxyPasswordTextBox.Text)
                    End If
                    proxy_.Credentials = proxycred
                Catch ex As Exception
                    MessageBox.Show("Enter valid Proxy username and password.")
                    Me.ProxyUsernameTextBox.Focus()
                    Return Nothing
                End Try
            End If

        End If

        ' Radio state decides the stored proxy mode. Only Specify copies the validated proxy
        ' values and the raw proxy username and password.
        If Me.DefaultProxyRadio.Checked Then
            s.Proxy = ProxyType.Default
        ElseIf Me.SpecifyProxyRadio.Checked Then
            s.Proxy = ProxyType.Specify
            s.ProxyUri = ProxyUri
            s.ProxyByPassList = ProxyBypassList
            s.ProxyByPassLocal = Me.ProxyBypassLocalCheckBox.Checked
            s.ProxyUseDefaultCredential = Me.ProxyUseDefaultCredential.Checked
            s.ProxyUserName = Me.ProxyUsernameTextBox.Text
            s.ProxyPassword = Me.ProxyPasswordTextBox.Text
        Else
            s.Proxy = ProxyType.NoProxy
        End If
        ' Parse cannot fail here because the same text passed TryParse above. Seconds become
        ' milliseconds, e.g. 30 becomes 30000.
        s.ConnectTimeout = Integer.Parse(Me.ConnectionTimeoutComboBox.Text) * 1000
        s.ReadWriteTimeout = Integer.Parse(Me.StreamTimeoutComboBox.Text) * 1000

        s.UseEncryption = Me.EncryptionCheck.Checked
        s.EncryptionKey = EncryptKeyTextBox.Text
        s.AutoSplit = Me.AutoSplitCheckBox.Checked
        ' Parses without throwing even with auto split off, because an invalid value was reset to
        ' "1" above.
        s.SplitSizeMB = Integer.Parse(Me.SplitSizeComboBox.Text)
        s.EscapeString = Me.ComboBoxEscapeString.Text
        s.HideUnencryptedFile = Me.HideUnencFileCheckBox.Checked
        s.HideUnencryptedDirectory = Me.HideUnencDirCheckBox.Checked

        Return s
    End Function

    ''' <summary>
    ''' Recomputes the enabled state from current control values alone. It keeps no state of its
    ''' own, so it can be called any number of times in any order.
    ''' </summary>
    Public Sub UpdateEnabled()
        Me.DontSaveCheckBox.Enabled = True
        ' A token in the trust box locks the username and password and swaps which of the clear
        ' and get buttons is available. Clearing the token unlocks them again.
        If Me.DontSaveCheckBox.Checked Then
            Me.UserNameTextBox.Enabled = False
            Me.PasswordTextBox.Enabled = False
            Me.TextBoxTrustInfo.Enabled = False
            Me.ButtonClearTrustInfo.Enabled = False
            Me.ButtonGetTrustInfo.Enabled = False
        Else
            Me.TextBoxTrustInfo.Enabled = True
            If String.IsNullOrEmpty(Me.TextBoxTrustInfo.Text) Then
                Me.UserNameTextBox.Enabled = True
                Me.PasswordTextBox.Enabled = True
                Me.ButtonClearTrustInfo.Enabled = False
                Me.ButtonGetTrustInfo.Enabled = True
            Else
                Me.UserNameTextBox.Enabled = False
                Me.PasswordTextBox.Enabled = False
                Me.ButtonClearTrustInfo.Enabled = True
                Me.ButtonGetTrustInfo.Enabled = False
            End If
        End If

        ' Proxy details are editable only with the specify radio, and the proxy username and
        ' password only when default credentials are off.
        If Me.DefaultProxyRadio.Checked Then
            Me.ProxyURITextBox.Enabled = False
            Me.ProxyBypassLocalCheckBox.Enabled = False
            Me.ProxyBypassListTextBox.Enabled = False
            Me.ProxyUseDefaultCredential.Enabled = False
            Me.ProxyUsernameTextBox.Enabled = False
            Me.ProxyPasswordTextBox.Enabled = False
        ElseIf Me.SpecifyProxyRadio.Checked Then
            Me.ProxyURITextBox.Enabled = True
            Me.ProxyBypassLocalCheckBox.Enabled = True
            Me.ProxyBypassListTextBox.Enabled = True
            Me.ProxyUseDefaultCredential.Enabled = True
            If Me.ProxyUseDefaultCredential.Checked Then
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
        Me.EncryptKeyTextBox.Enabled = Me.EncryptionCheck.Checked
        Me.SplitSizeComboBox.Enabled = Me.AutoSplitCheckBox.Checked
        Me.ComboBoxEscapeString.Enabled = (Me.EncryptionCheck.Checked OrElse Me.AutoSplitCheckBox.Checked)
        Me.HideUnencFileCheckBox.Enabled = Me.EncryptionCheck.Checked
        Me.HideUnencDirCheckBox.Enabled = Me.EncryptionCheck.Checked

        ' OK needs an absolute URI and a non-empty name, while Test needs only the URI. The
        ' stricter scheme and path checks happen in MakeSetting when either button is clicked.
        Dim FileUri As Uri = Nothing
        If Not Uri.TryCreate(URITextBox.Text, UriKind.Absolute, FileUri) Then
            Me.OKButton.Enabled = False
            Me.TestButton.Enabled = False
        Else
            If SettingNameTextBox.Text.Length > 0 Then
                Me.OKButton.Enabled = True
            Else
                Me.OKButton.Enabled = False
            End If

            Me.TestButton.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' With the box empty, UpdateEnabled re-enables the username, password and get button.
    ''' </summary>
    Private Sub ButtonClearTrustInfo_Click(sender As Object, e As EventArgs) Handles ButtonClearTrustInfo.Click
        Me.TextBoxTrustInfo.Text = ""
        Me.UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Obtains a trust token for the entered account and writes it into the trust box. MakeSetting
    ''' runs first, so the whole form must be valid. The built setting itself is then discarded;
    ''' only the token text remains.
    ''' </summary>
    Private Sub ButtonGetTrustInfo_Click(sender As Object, e As EventArgs) Handles ButtonGetTrustInfo.Click
        Dim s = Me.MakeSetting()

        If s Is Nothing Then
            Return
        End If

        Try
            ' Any token already in the setting is dropped, so the sign-in below starts without
            ' one.
            s.TrustToken = ""

            Dim con As iCloudFs = s.InnerGetClient()

            con.GroupName = "Auth"

            Me.Cursor = Cursors.WaitCursor
            ' Sign-in errors are ignored here, so the cursor is always restored on the next line.
            ' Whether to continue is decided only from s.AppleAuthInfo; if that is Nothing, the
            ' handler just refreshes the enabled state.
            Try
                con.DoAuth()
            Catch ex As Exception
            End Try
            Me.Cursor = Cursors.Default

            If s.AppleAuthInfo IsNot Nothing Then
                ' hsa: pick a device, have a code sent to it, then ask for a 4-digit code.
                If s.AppleAuthInfo.authtype = "hsa" Then
                    '2段階認証

                    'デバイス一覧を得る
                    Dim devices = con.ListDeviceHsa1()

                    '次に、デバイスを選択するダイアログ
                    Dim deviceid As String
                    Using selectform As New SelectDeviceForm()
                        selectform.Devices = devices
                        ' Cancelling any dialog in this flow returns at once. That leaves the
                        ' trust box unchanged and skips the final UpdateEnabled.
                        If selectform.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then
                            Return
                        End If
                        deviceid = selectform.SelectedDevice.id
                    End Using

                    con.RequestSendCodeHsa1(deviceid)

                    'ダイアログを表示
                    Using inputcode As New InputSecurityCodeForm()
                        inputcode.CodeLength = 4
                        inputcode.ShowTrustCheckBox = False
                        inputcode.Trust = False
                        ' Loops until the code is accepted or the user cancels. A wrong code shows
                        ' an error in the same dialog and asks again, while any other exception
                        ' reaches the outer message box.
                        Do
                            If inputcode.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then
                                Return
                            End If
                            Try
                                con.Do2StepAuth(deviceid, inputcode.SecurityCode)
                                Exit Do
                            Catch ex As iCloudFs.IncorrectVerificationCodeException
                                inputcode.Message = "Error. Invalid Verification Code."
                            End Try
                        Loop
                    End Using
                    ' After successful verification the returned token goes into the box, which
                    ' then locks the username and password through UpdateEnabled.
                    TextBoxTrustInfo.Text = con.Trust()
                ElseIf s.AppleAuthInfo.authtype = "hsa2" Then
                    '2ファクタ認証
                    Using inputcode As New InputSecurityCodeForm()
                        ' hsa2: there is no device choice; a 6-digit code is requested and checked
                        ' the same way.
                        inputcode.CodeLength = 6
                        inputcode.ShowTrustCheckBox = False
                        inputcode.Trust = False
                        Do
                            If inputcode.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then
                                Return
                            End If
                            Try
                                con.Do2FactorAuth(inputcode.SecurityCode)
                                Exit Do
                            Catch ex As iCloudFs.IncorrectVerificationCodeException
                                inputcode.Message = "Error. Invalid Code."
                            End Try
                        Loop
                    End Using
                    TextBoxTrustInfo.Text = con.Trust()
                Else
                    ' Any other auth type has no trust-token flow. This exception is caught below
                    ' and shown.
                    Throw New Exception("""sa"" type authorization cannot use trust token.")
                End If

            End If


        Catch ex As Exception
            ' Shows the full exception text, including the stack trace.
            MessageBox.Show(ex.ToString())
        End Try

        Me.UpdateEnabled()
    End Sub
End Class
