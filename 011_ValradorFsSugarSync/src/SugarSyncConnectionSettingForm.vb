' Edits one SugarSyncConnectionSetting that the caller places in the form's Tag, and returns the
' edited result through the same Tag. Load copies the stored values into the controls. The change
' handlers call UpdateEnabled to keep control availability in step with the radio buttons and
' check boxes. The OK, Test and Auth buttons each call MakeSetting, which checks the controls in
' order and builds a new setting. On the first bad value it shows a message, focuses that control
' and returns Nothing. OK then replaces Tag and closes with DialogResult.OK, Test opens a test
' dialog on the result, and Auth authorizes with it and copies the returned password back.
Imports System.Windows.Forms
Imports System.Uri
Imports System.Net

Public Class SugarSyncConnectionSettingForm

    ''' <summary>
    ''' Casts Tag, so Tag must already hold a SugarSyncConnectionSetting before Load runs. OK later
    ''' replaces Tag with a new instance instead of changing this one.
    ''' </summary>
    Private ReadOnly Property Setting() As SugarSyncConnectionSetting
        Get
            Return CType(Me.Tag, SugarSyncConnectionSetting)
        End Get
    End Property

    Private Sub ConnectionSettingForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim as1 As SugarSyncConnectionSetting

        Me.Icon = SugarSyncConnectionSetting.GetDefaultFavicon()

        'value set
        DownloadFilenameNormalization2ComboBox.Items.AddRange(System.Enum.GetNames(GetType(UCSNormalization)))
        ' Both lists hold enum names as strings. Load selects by the value's ToString, and
        ' MakeSetting maps the selection back with Enum.Parse, so the names must match on both
        ' sides.
        UploadFilenameNormalization2ComboBox.Items.AddRange(System.Enum.GetNames(GetType(UCSNormalization)))

        ' These choices are in seconds, while the setting stores milliseconds. Both timeout boxes
        ' share this one array.
        Dim toitems As String() = {
            "1",
            "2",
            "5",
            "10",
            "20",
            "30",
            "60",
            "120",
            "300",
            "600",
            "1800"
        }
        ConnectionTimeoutComboBox.Items.AddRange(toitems)
        StreamTimeoutComboBox.Items.AddRange(toitems)

        ' Split sizes are in megabytes, matching SplitSizeMB.
        SplitSizeComboBox.Items.AddRange(New String() {
                                        "1",
                                        "2",
                                        "5",
                                        "10",
                                        "20",
                                        "50",
                                        "100",
                                        "200",
                                        "500"})

        'value from setting
        as1 = Setting

        SettingNameTextBox.Text = as1.Name
        ' With no stored target, the box shows the scheme followed by ":/", which MakeSetting
        ' accepts because it has no host, user info, query or fragment.
        If as1.TargetUri Is Nothing Then
            URITextBox.Text = SugarSyncFs.Scheme & ":/"
        Else
            URITextBox.Text = as1.TargetUri.ToString()
        End If
        DontSaveCheckBox.Checked = as1.DontSave
        ' A stored password is shown only when the setting is allowed to save it.
        If DontSaveCheckBox.Checked = False Then
            PasswordTextBox.Text = as1.PersistPassword
        End If
        ' Selecting by name only works when the stored value's name is one of the items added
        ' above, and MakeSetting needs a selection here to parse.
        DownloadFilenameNormalization2ComboBox.SelectedItem = as1.DownloadFilenameNormalization.ToString
        UploadFilenameNormalization2ComboBox.SelectedItem = as1.UploadFilenameNormalization.ToString
        ' The setting stores "don't request" flags, so each check box shows the inverse.
        CheckBoxDeflate.Checked = Not as1.DontRequestDeflate
        CheckBoxZip.Checked = Not as1.DontRequestGzip
        CheckBoxBrotli.Checked = Not as1.DontRequestBrotli

        Select Case as1.Proxy
            Case ProxyType.Specify
                SpecifyProxyRadio.Checked = True
                ProxyURITextBox.Text = as1.ProxyUri.ToString
                ' Joined with "; ", which MakeSetting splits again on spaces, commas and
                ' semicolons, so a saved list round-trips.
                ProxyBypassListTextBox.Text = String.Join("; ", as1.ProxyByPassList)
                ProxyBypassLocalCheckBox.Checked = as1.ProxyByPassLocal
                ProxyUseDefaultCredential.Checked = as1.ProxyUseDefaultCredential
                ProxyUsernameTextBox.Text = as1.ProxyUserName
                ProxyPasswordTextBox.Text = as1.ProxyPassword
            Case ProxyType.NoProxy
                NoProxyRadio.Checked = True
            Case Else
                DefaultProxyRadio.Checked = True
        End Select

        ' Milliseconds become seconds for display, for example 30000 becomes "30".
        ConnectionTimeoutComboBox.Text = (as1.ConnectTimeout / 1000.0).ToString
        StreamTimeoutComboBox.Text = (as1.ReadWriteTimeout / 1000.0).ToString
        EncryptionCheck.Checked = as1.UseEncryption
        EncryptKeyTextBox.Text = as1.EncryptionKey
        AutoSplitCheckBox.Checked = as1.AutoSplit
        SplitSizeComboBox.Text = as1.SplitSizeMB.ToString
        ComboBoxEscapeString.Text = as1.EscapeString
        HideUnencFileCheckBox.Checked = as1.HideUnencryptedFile
        HideUnencDirCheckBox.Checked = as1.HideUnencryptedDirectory


        ' Called last so the enabled states reflect the values just loaded rather than the
        ' designer defaults.
        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' The name and target URI decide whether OK and Test are enabled, so every edit rechecks them.
    ''' </summary>
    Private Sub TextBox_TextChanged(sender As Object, e As EventArgs) Handles SettingNameTextBox.TextChanged, URITextBox.TextChanged
        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Every check box or radio button that gates other controls routes here.
    ''' </summary>
    Private Sub CheckedChanged(sender As Object, e As System.EventArgs) Handles SpecifyProxyRadio.CheckedChanged, NoProxyRadio.CheckedChanged, DefaultProxyRadio.CheckedChanged, DontSaveCheckBox.CheckedChanged, AutoSplitCheckBox.CheckedChanged, EncryptionCheck.CheckedChanged, ProxyUseDefaultCredential.CheckedChanged
        UpdateEnabled()
    End Sub

    Private Sub TestButton_Click(sender As Object, e As EventArgs) Handles TestButton.Click
        Dim ac As SugarSyncConnectionSetting
        ac = Me.MakeSetting
        If ac Is Nothing Then
            Return
        End If

        ' The test dialog gets its own freshly built setting, so a test never changes Tag. The
        ' Using block disposes the dialog after it closes.
        Using cptf As New SugarSyncConnectionTestForm
            cptf.Setting = ac
            cptf.ShowDialog()
        End Using
    End Sub

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        Dim as1 As SugarSyncConnectionSetting
        as1 = Me.MakeSetting()
        If as1 Is Nothing Then
            Return
        End If
        ' The caller reads the result from Tag once DialogResult is OK, and setting DialogResult
        ' closes the modal form.
        Tag = as1
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Validates in a fixed order (target URI, timeouts, split size, then proxy) before building
    ''' anything, and returns Nothing at the first failure. Because of that, callers need no checks
    ''' of their own beyond testing for Nothing.
    ''' </summary>
    Private Function MakeSetting() As SugarSyncConnectionSetting
        Dim uri As System.Uri = Nothing
        Dim tot As Integer

        'validation
        '(target URI)
        If Not TryCreate(URITextBox.Text, UriKind.Absolute, uri) Then
            uri = Nothing
            MessageBox.Show("Enter valid URI.")
            URITextBox.Focus()
            Return Nothing
        End If

        ' The scheme must equal SugarSyncFs.Scheme exactly.
        If uri.Scheme <> SugarSyncFs.Scheme Then
            MessageBox.Show("Unsupported scheme")
            URITextBox.Focus()
            Return Nothing
        End If

        'check userinfo, host, query, fragment
        If uri.UserInfo.Length > 0 OrElse uri.Host.Length > 0 OrElse uri.Query.Length > 0 OrElse uri.Fragment.Length > 0 Then
            ' Only the path may carry information for this scheme, so for example a URI containing
            ' a host is rejected.
            MessageBox.Show("Enter valid URI." & vbCrLf & "host, userinfo, query, or fragment are not supported on this scheme.")
            URITextBox.Focus()
            Return Nothing
        End If

        '(dam value)
        If Not Integer.TryParse(ConnectionTimeoutComboBox.Text, tot) OrElse tot < 0 OrElse tot > Integer.MaxValue \ 1000 Then
            ' The upper bound Integer.MaxValue \ 1000 = 2147483 keeps the later multiplication by
            ' 1000 from overflowing: 2147483 seconds becomes 2147483000 ms, which still fits.
            MessageBox.Show("Enter valid number.")
            ConnectionTimeoutComboBox.Focus()
            Return Nothing
        End If
        ' Same range rule for the read/write timeout, since it is multiplied by 1000 as well.
        If Not Integer.TryParse(StreamTimeoutComboBox.Text, tot) OrElse tot < 0 OrElse tot > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            StreamTimeoutComboBox.Focus()
            Return Nothing
        End If

        ' A split size is required only when auto split is on. Otherwise an unparsable value is
        ' replaced by the first item "1", so the Integer.Parse further down cannot fail.
        If Not Integer.TryParse(SplitSizeComboBox.Text, tot) Then
            If AutoSplitCheckBox.Checked Then
                MessageBox.Show("Enter valid number.")
                SplitSizeComboBox.Focus()
                Return Nothing
            Else
                SplitSizeComboBox.SelectedIndex = 0 '"1"
            End If
        End If

        '----------------------------

        Dim newSetting As New SugarSyncConnectionSetting
        '(general)
        newSetting.Name = SettingNameTextBox.Text()
        newSetting.TargetUri = uri
        newSetting.DontSave = DontSaveCheckBox.Checked()
        ' The user name is always empty. When the password must not be saved, it is blanked too,
        ' whatever the text box holds.
        If newSetting.DontSave Then
            newSetting.SetUserPass("", "")
        Else
            newSetting.SetUserPass("", PasswordTextBox.Text())
        End If
        newSetting.PersistAuthInfo()
        'encoding
        newSetting.DownloadFilenameNormalization = CType([Enum].Parse(GetType(UCSNormalization), DownloadFilenameNormalization2ComboBox.SelectedItem.ToString()), UCSNormalization)
        newSetting.UploadFilenameNormalization = CType([Enum].Parse(GetType(UCSNormalization), UploadFilenameNormalization2ComboBox.SelectedItem.ToString()), UCSNormalization)

        newSetting.DontRequestGzip = Not CheckBoxZip.Checked
        newSetting.DontRequestDeflate = Not CheckBoxDeflate.Checked
        newSetting.DontRequestBrotli = Not CheckBoxBrotli.Checked

        '(proxy)
        Dim puri As System.Uri = Nothing
        ' Starts as an empty array, so the Specify branch always has a non-Nothing list even
        ' before the split runs.
        Dim pa(-1) As String
        If SpecifyProxyRadio.Checked Then
            ' Proxy fields are validated only in Specify mode; with the other radio buttons their
            ' text is ignored.
            If Not TryCreate(ProxyURITextBox.Text, UriKind.Absolute, puri) Then
                MessageBox.Show("Enter valid Proxy URI.")
                ProxyURITextBox.Focus()
                Return Nothing
            End If

            'only http
            If puri.Scheme <> UriSchemeHttp AndAlso puri.Scheme <> UriSchemeHttps Then
                MessageBox.Show("Enter valid Proxy URI." & vbCrLf & "Only http and https are supported.")
                ProxyURITextBox.Focus()
                Return Nothing
            End If

            'not support userinfo, path, query, fragment
            If puri.UserInfo.Length > 0 OrElse puri.PathAndQuery.Length > 1 OrElse puri.Fragment.Length > 0 Then
                MessageBox.Show("Enter valid URI." & vbCrLf & "userinfo, path, query, or fragment are not supported.")
                ProxyURITextBox.Focus()
                Return Nothing
            End If

            Dim wp As WebProxy
            Dim ep As Exception
            Try
                ' A WebProxy is built only to check that the URI, bypass list and credentials are
                ' accepted. The setting keeps the URI, list and texts, not this object.
                wp = New WebProxy(puri)
            Catch ex As Exception
                ep = ex
                MessageBox.Show("Enter valid Proxy URI.")
                ProxyURITextBox.Focus()
                Return Nothing
            End Try

            Try
                pa = ProxyBypassListTextBox.Text.Split(New Char() {" "c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                ' Assigning BypassList makes WebProxy check each entry, so a bad entry throws here
                ' and is reported against the bypass box.
                wp.BypassList = pa
            Catch ex As Exception
                ep = ex
                MessageBox.Show("Enter valid Proxy Bypass list.")
                ProxyBypassListTextBox.Focus()
                Return Nothing
            End Try

            If Not ProxyUseDefaultCredential.Checked Then
                Try
                    Dim nc As NetworkCredential

                    Dim i As Integer = ProxyUsernameTextBox.Text.IndexOf("\")
                    If i >= 0 Then
                        nc = New NetworkCredential(ProxyUsernameTextBox.Text.Substring(i + 1), _
                                   ProxyPasswordTextBox.Text, _
                                   ProxyUsernameTextBox.Text.Substring(0, i))
                    Else
                        nc = New NetworkCredential(ProxyUsernameTextBox.Text, ProxyPasswordTextBox.Text)
                    End If

                    wp.Credentials = nc
                Catch ex As Exception
                    ep = ex
                    MessageBox.Show("Enter valid Proxy username and password.")
                    ProxyUsernameTextBox.Focus()
                    Return Nothing
                End Try
            End If
        End If

        ' Only the Specify choice stores proxy details; Default and NoProxy record the type alone.
        If DefaultProxyRadio.Checked Then
            newSetting.Proxy = ProxyType.Default
        ElseIf SpecifyProxyRadio.Checked Then
            newSetting.Proxy = ProxyType.Specify
            newSetting.ProxyUri = puri
            newSetting.ProxyByPassList = pa
            newSetting.ProxyByPassLocal = ProxyBypassLocalCheckBox.Checked
            newSetting.ProxyUseDefaultCredential = ProxyUseDefaultCredential.Checked
            newSetting.ProxyUserName = ProxyUsernameTextBox.Text
            newSetting.ProxyPassword = ProxyPasswordTextBox.Text
        Else
            newSetting.Proxy = ProxyType.NoProxy
        End If
        '(timeout)
        newSetting.ConnectTimeout = Integer.Parse(ConnectionTimeoutComboBox.Text) * 1000
        ' Seconds become milliseconds again, for example "30" becomes 30000. Both values were
        ' range-checked above, so Parse and the multiplication cannot fail.
        newSetting.ReadWriteTimeout = Integer.Parse(StreamTimeoutComboBox.Text) * 1000
        '(special)
        newSetting.UseEncryption = EncryptionCheck.Checked
        newSetting.EncryptionKey = EncryptKeyTextBox.Text
        newSetting.AutoSplit = AutoSplitCheckBox.Checked
        ' Parses safely because the split size either passed the check above or was reset to "1".
        newSetting.SplitSizeMB = Integer.Parse(SplitSizeComboBox.Text)
        newSetting.EscapeString = ComboBoxEscapeString.Text
        newSetting.HideUnencryptedFile = HideUnencFileCheckBox.Checked
        newSetting.HideUnencryptedDirectory = HideUnencDirCheckBox.Checked

        Return newSetting
    End Function

    ''' <summary>
    ''' Recomputes every enabled state from the current control values, so it can be called any
    ''' number of times and in any order after a change.
    ''' </summary>
    Sub UpdateEnabled()

        DontSaveCheckBox.Enabled = True
        ' Authorization and clearing relate to the saved password, so they are unavailable when
        ' saving is off.
        If DontSaveCheckBox.Checked Then
            PasswordTextBox.Enabled = False
            ButtonAuth.Enabled = False
            ButtonClear.Enabled = False
        Else
            PasswordTextBox.Enabled = True
            ButtonAuth.Enabled = True
            ButtonClear.Enabled = True
        End If

        '(proxy)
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

        ' The escape string matters to both encryption and splitting, so it is enabled if either
        ' is on; hiding unencrypted items depends on encryption alone.
        EncryptKeyTextBox.Enabled = EncryptionCheck.Checked
        SplitSizeComboBox.Enabled = AutoSplitCheckBox.Checked
        ComboBoxEscapeString.Enabled = (EncryptionCheck.Checked OrElse AutoSplitCheckBox.Checked)
        HideUnencFileCheckBox.Enabled = EncryptionCheck.Checked
        HideUnencDirCheckBox.Enabled = EncryptionCheck.Checked


        'ok button
        Dim uri As Uri = Nothing
        ' OK needs an absolute URI and a non-empty name, while Test needs only the URI. Scheme and
        ' other checks are left to MakeSetting.
        If Not TryCreate(URITextBox.Text, UriKind.Absolute, uri) Then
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
    ''' Builds a setting from the current controls so authorization uses the URI as typed. On
    ''' success it copies the obtained password into the box, and any exception is shown instead of
    ''' propagating.
    ''' </summary>
    Private Sub ButtonAuth_Click(sender As Object, e As EventArgs) Handles ButtonAuth.Click
        Dim as1 As SugarSyncConnectionSetting = MakeSetting()
        If as1 Is Nothing Then
            Return
        End If

        Try
            If as1.DoAuthorization(Me, as1.TargetUri, False) Then
                PasswordTextBox.Text = as1.Password
            End If
        Catch ex As Exception
            MessageBox.Show("Authorization Fail" & vbCrLf & ex.ToString)
        End Try

        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' An empty box means an empty password is stored when OK is pressed with saving allowed.
    ''' </summary>
    Private Sub ButtonClear_Click(sender As Object, e As EventArgs) Handles ButtonClear.Click
        PasswordTextBox.Text = ""
        UpdateEnabled()
    End Sub

End Class
