' Lets the user edit a DropBox connection setting in a dialog. The caller passes the setting in
' through the form's Tag before showing it, and Load copies it into the controls. Every input
' event goes to UpdateEnabled, which turns controls on or off to match the chosen options. The
' Test, OK and Auth buttons all call MakeSetting, which checks the inputs and builds a new setting
' object. OK puts that new object back into Tag, so the caller reads the edited setting from Tag
' and not from the object it passed in.
Imports Valrador.Fs
Imports Valrador.Fs.Utility


Public Class DropBoxConnectionSettingForm
    ''' <summary>
    ''' Reads Tag back as the setting. Load dereferences it at once, so Tag must hold a setting
    ''' before the form loads.
    ''' </summary>
    Private ReadOnly Property Setting() As DropBoxConnectionSetting
        Get
            Return Me.Tag
        End Get
    End Property


    Private Sub ConnectionSettingForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = DropBoxConnectionSetting.GetDefaultFavicon()


        ' Both lists hold the enum member names, so the ToString values set in Load select an
        ' entry, and MakeSetting can turn the selected name back into the enum with Enum.Parse.
        Me.DownloadFilenameNormalization2ComboBox.Items.AddRange(System.Enum.GetNames(GetType(UCSNormalization)))
        Me.UploadFilenameNormalization2ComboBox.Items.AddRange(System.Enum.GetNames(GetType(UCSNormalization)))

        ' The values are seconds, and both timeout lists share them. The user can also type a
        ' value, which MakeSetting checks later.
        Dim NumStrings() As String = New String() {"1", "2", "5", "10", "20", "30", "60", "120", "300", "600", "1800"}
        Me.ConnectionTimeoutComboBox.Items.AddRange(NumStrings)
        Me.StreamTimeoutComboBox.Items.AddRange(NumStrings)

        ' Split sizes are in megabytes, the unit of SplitSizeMB.
        Me.SplitSizeComboBox.Items.AddRange(New String() {"1", "2", "5", "10", "20", "50", "100", "200", "500"})

        Dim S As DropBoxConnectionSetting = Me.Setting

        SettingNameTextBox.Text = S.Name


        ' An empty target starts as the bare scheme root, for example the scheme followed by ":/".
        If S.TargetUri Is Nothing Then
            URITextBox.Text = DropBoxFs.Scheme & ":/"
        Else
            URITextBox.Text = S.TargetUri.ToString
        End If

        Me.DontSaveCheckBox.Checked = S.DontSave
        ' Saved credentials are shown only when the setting keeps them, so a DontSave setting
        ' opens with empty boxes.
        If Me.DontSaveCheckBox.Checked = False Then
            UserNameTextBox.Text = S.PersistUserName
            PasswordTextBox.Text = S.PersistPassword
        End If

        Me.DownloadFilenameNormalization2ComboBox.SelectedItem = S.DownloadFilenameNormalization.ToString()
        Me.UploadFilenameNormalization2ComboBox.SelectedItem = S.UploadFilenameNormalization.ToString()

        Me.CheckBoxDontCheckHash.Checked = S.DontCheckHash
        Me.CheckBoxDeflate.Checked = Not S.DontRequestDeflate
        Me.CheckBoxZip.Checked = Not S.DontRequestGzip
        Me.CheckBoxBrotli.Checked = Not S.DontRequestBrotli

        ' Only Specify fills the proxy detail fields. Any other value, Default included, checks
        ' the default radio.
        Select Case S.Proxy
            Case ProxyType.Specify
                SpecifyProxyRadio.Checked = True
                ProxyURITextBox.Text = S.ProxyUri.ToString
                ProxyBypassListTextBox.Text = String.Join("; ", S.ProxyByPassList)
                ProxyBypassLocalCheckBox.Checked = S.ProxyByPassLocal
                ProxyUseDefaultCredential.Checked = S.ProxyUseDefaultCredential
                ProxyUsernameTextBox.Text = S.ProxyUserName
                ProxyPasswordTextBox.Text = S.ProxyPassword

            Case ProxyType.NoProxy
                NoProxyRadio.Checked = True
            Case Else
                DefaultProxyRadio.Checked = True
        End Select

        ' Stored milliseconds are shown as seconds with floating division, so 30000 shows 30 and
        ' 1500 shows 1.5. MakeSetting accepts whole numbers only.
        ConnectionTimeoutComboBox.Text = (S.ConnectTimeout / 1000).ToString
        StreamTimeoutComboBox.Text = (S.ReadWriteTimeout / 1000).ToString


        EncryptionCheck.Checked = S.UseEncryption
        EncryptKeyTextBox.Text = S.EncryptionKey
        AutoSplitCheckBox.Checked = S.AutoSplit
        SplitSizeComboBox.Text = S.SplitSizeMB.ToString
        ComboBoxEscapeString.Text = S.EscapeString
        HideUnencFileCheckBox.Checked = S.HideUnencryptedFile
        HideUnencDirCheckBox.Checked = S.HideUnencryptedDirectory

        ' Runs once so the enabled state matches the loaded values before the user changes
        ' anything.
        UpdateEnabled()
    End Sub


    Private Sub TextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SettingNameTextBox.TextChanged, URITextBox.TextChanged
        UpdateEnabled()
    End Sub

    Private Sub CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles NoProxyRadio.CheckedChanged, SpecifyProxyRadio.CheckedChanged, DefaultProxyRadio.CheckedChanged, EncryptionCheck.CheckedChanged, AutoSplitCheckBox.CheckedChanged, ProxyUseDefaultCredential.CheckedChanged, DontSaveCheckBox.CheckedChanged
        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Builds a throwaway setting from the current controls and leaves Tag unchanged. The test form
    ''' is disposed when the Using block ends.
    ''' </summary>
    Private Sub TestButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestButton.Click
        Dim s As DropBoxConnectionSetting = MakeSetting()
        If s Is Nothing Then
            Return
        End If

        Using frm As New DropBoxConnectionTestForm
            frm.Setting = s

            frm.ShowDialog()
        End Using
    End Sub


    ''' <summary>
    ''' When MakeSetting fails, DialogResult stays unset, so the modal dialog stays open and the
    ''' user can correct the field that has focus.
    ''' </summary>
    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Dim Setting As DropBoxConnectionSetting = MakeSetting()

        If Setting Is Nothing Then
            Return
        End If

        ' Tag now points to the new object. Setting DialogResult closes the modal dialog and
        ' returns OK to the caller.
        Me.Tag = Setting
        Me.DialogResult = Windows.Forms.DialogResult.OK

    End Sub

    ''' <summary>
    ''' Checks the inputs in order: target URI, the two timeouts, split size, then the proxy fields.
    ''' At the first failure it shows a message, focuses the control at fault and returns Nothing,
    ''' which every caller checks. On success it returns a new setting filled from all controls.
    ''' </summary>
    Private Function MakeSetting() As DropBoxConnectionSetting
        Dim Uri As Uri = Nothing

        If Uri.TryCreate(URITextBox.Text, UriKind.Absolute, Uri) = False Then
            Uri = Nothing
            MessageBox.Show("Enter valid URI.")
            URITextBox.Focus()
            Return Nothing
        End If

        If Uri.Scheme <> DropBoxFs.Scheme Then
            MessageBox.Show("Unsupported scheme")
            URITextBox.Focus()
            Return Nothing
        End If

        If Uri.UserInfo.Length > 0 OrElse Uri.Host.Length > 0 OrElse Uri.Query.Length > 0 OrElse Uri.Fragment.Length > 0 Then
            MessageBox.Show("Enter valid URI." & ControlChars.NewLine & "host, userinfo, query, or fragment are not supported on this scheme.")
            URITextBox.Focus()
            Return Nothing
        End If

        Dim Number As Integer

        ' Integer.MaxValue \ 1000 is 2147483, the largest number of seconds whose milliseconds
        ' still fit in Integer. Negative values are refused and zero is accepted.
        If Integer.TryParse(ConnectionTimeoutComboBox.Text, Number) = False OrElse Number > Integer.MaxValue \ 1000 OrElse Number < 0 Then
            MessageBox.Show("Enter valid number.")
            ConnectionTimeoutComboBox.Focus()
            Return Nothing
        End If
        If Integer.TryParse(StreamTimeoutComboBox.Text, Number) = False OrElse Number > Integer.MaxValue \ 1000 OrElse Number < 0 Then
            MessageBox.Show("Enter valid number.")
            StreamTimeoutComboBox.Focus()
            Return Nothing
        End If
        ' Only whether the text parses is checked here. With auto split off, bad text is reset to
        ' the first entry ("1") so the Integer.Parse near the end cannot throw.
        If Integer.TryParse(SplitSizeComboBox.Text, Number) = False Then
            If AutoSplitCheckBox.Checked Then
                MessageBox.Show("Enter valid number.")
                SplitSizeComboBox.Focus()
                Return Nothing
            Else
                SplitSizeComboBox.SelectedIndex = 0
            End If
        End If

        Dim Setting As New DropBoxConnectionSetting
        Setting.Name = SettingNameTextBox.Text
        Setting.TargetUri = Uri
        Setting.DontSave = DontSaveCheckBox.Checked
        ' A DontSave setting gets empty credentials, whatever the boxes hold.
        If Setting.DontSave Then
            Setting.SetUserPass("", "")
        Else
            Setting.SetUserPass(UserNameTextBox.Text, PasswordTextBox.Text)
        End If

        Setting.PersistAuthInfo()
        Setting.DownloadFilenameNormalization = CType([Enum].Parse(GetType(UCSNormalization), Me.DownloadFilenameNormalization2ComboBox.SelectedItem.ToString()), UCSNormalization)
        Setting.UploadFilenameNormalization = CType([Enum].Parse(GetType(UCSNormalization), Me.UploadFilenameNormalization2ComboBox.SelectedItem.ToString()), UCSNormalization)

        ' The checkboxes mean "request this encoding", so each is inverted into its Dont property.
        Setting.DontCheckHash = Me.CheckBoxDontCheckHash.Checked
        Setting.DontRequestGzip = Not Me.CheckBoxZip.Checked
        Setting.DontRequestDeflate = Not Me.CheckBoxDeflate.Checked
        Setting.DontRequestBrotli = Not Me.CheckBoxBrotli.Checked

        Dim ProxyUri As Uri = Nothing
        Dim ProxyByPassList() As String = New String() {}
        ' This WebProxy only checks that the URI, bypass list and credentials are accepted. It is
        ' never stored; the setting keeps the raw values.
        Dim Cred As System.Net.WebProxy = Nothing

        If SpecifyProxyRadio.Checked Then
            If Uri.TryCreate(ProxyURITextBox.Text, UriKind.Absolute, ProxyUri) = False Then
                MessageBox.Show("Enter valid Proxy URI.")
                ProxyURITextBox.Focus()
                Return Nothing
            End If

            If ProxyUri.Scheme <> Uri.UriSchemeHttp AndAlso ProxyUri.Scheme <> Uri.UriSchemeHttps Then
                MessageBox.Show("Enter valid Proxy URI." & ControlChars.NewLine & "Only http and https are supported.")
                ProxyURITextBox.Focus()
                Return Nothing
            End If
            If ProxyUri.UserInfo.Length > 0 OrElse ProxyUri.PathAndQuery.Length > 1 OrElse ProxyUri.Fragment.Length > 0 Then
                MessageBox.Show("Enter valid URI." & ControlChars.NewLine & "userinfo, path, query, or fragment are not supported.")
                ProxyURITextBox.Focus()
                Return Nothing
            End If

            Try
                Cred = New System.Net.WebProxy(ProxyUri)
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy URI.")
                ProxyURITextBox.Focus()
                Return Nothing
            End Try

            Try
                ' Entries are split on spaces, commas and semicolons, and empty ones are dropped, so "a.local,
                ' b.local" gives two entries. Setting BypassList throws when an entry is not a
                ' valid regular expression.
                ProxyByPassList = ProxyBypassListTextBox.Text.Split(New Char() {" "c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                Cred.BypassList = ProxyByPassList
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy Bypass list.")
                ProxyBypassListTextBox.Focus()
                Return Nothing
            End Try
            If ProxyUseDefaultCredential.Checked = False Then
                Try
                    Dim Index As Integer = ProxyUsernameTextBox.Text.IndexOf("\")
                    Dim NetCred As System.Net.NetworkCredential
                    If Index >= 0 Then
                        NetCred = New System.Net.NetworkCredential(ProxyUsernameTextBox.Text.Substring(Index + 1), ProxyPasswordTextBox.Text, ProxyUsernameTextBox.Text.Substring(0, Index))
                    Else
                        NetCred = New System.Net.NetworkCredential(ProxyUsernameTextBox.Text, ProxyPasswordTextBox.Text)
                    End If

                    Cred.Credentials = NetCred
                Catch ex As Exception
                    MessageBox.Show("Enter valid Proxy username and password.")
                    ProxyUsernameTextBox.Focus()
                    Return Nothing
                End Try

            End If
        End If

        ' Proxy details are stored only under Specify. User name and password are stored there
        ' even when default credentials are chosen.
        If DefaultProxyRadio.Checked Then
            Setting.Proxy = ProxyType.Default
        ElseIf SpecifyProxyRadio.Checked Then
            Setting.Proxy = ProxyType.Specify
            Setting.ProxyUri = ProxyUri
            Setting.ProxyByPassList = ProxyByPassList
            Setting.ProxyByPassLocal = ProxyBypassLocalCheckBox.Checked
            Setting.ProxyUseDefaultCredential = ProxyUseDefaultCredential.Checked
            Setting.ProxyUserName = ProxyUsernameTextBox.Text
            Setting.ProxyPassword = ProxyPasswordTextBox.Text
        Else
            Setting.Proxy = ProxyType.NoProxy
        End If


        ' Seconds become milliseconds, so 30 gives 30000. Inputs that would overflow Integer
        ' are refused by the checks above.
        Setting.ConnectTimeout = Integer.Parse(ConnectionTimeoutComboBox.Text) * 1000
        Setting.ReadWriteTimeout = Integer.Parse(StreamTimeoutComboBox.Text) * 1000

        Setting.UseEncryption = EncryptionCheck.Checked
        Setting.EncryptionKey = EncryptKeyTextBox.Text
        Setting.AutoSplit = AutoSplitCheckBox.Checked
        ' Safe to parse: the text either passed TryParse above or was reset to "1".
        Setting.SplitSizeMB = Integer.Parse(SplitSizeComboBox.Text)
        Setting.EscapeString = ComboBoxEscapeString.Text
        Setting.HideUnencryptedFile = HideUnencFileCheckBox.Checked
        Setting.HideUnencryptedDirectory = HideUnencDirCheckBox.Checked

        Return Setting
    End Function

    ''' <summary>
    ''' Is Public and is called after every relevant change. It enables the credential controls only
    ''' when credentials are kept, the proxy fields only under Specify, and the name and password
    ''' fields only when default proxy credentials are off.
    ''' </summary>
    Public Sub UpdateEnabled()
        Me.DontSaveCheckBox.Enabled = True
        If Me.DontSaveCheckBox.Checked = True Then
            UserNameTextBox.Enabled = False
            PasswordTextBox.Enabled = False
            Me.ButtonAuth.Enabled = False
            Me.ButtonClear.Enabled = False
        Else
            UserNameTextBox.Enabled = True
            PasswordTextBox.Enabled = True
            Me.ButtonAuth.Enabled = True
            Me.ButtonClear.Enabled = True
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
        ' The escape string applies to both encryption and auto split, so it stays enabled if
        ' either is on.
        ComboBoxEscapeString.Enabled = (EncryptionCheck.Checked OrElse AutoSplitCheckBox.Checked)

        HideUnencFileCheckBox.Enabled = EncryptionCheck.Checked
        HideUnencDirCheckBox.Enabled = EncryptionCheck.Checked

        Dim Uri As Uri = Nothing
        ' Only whether the URI parses is checked here. Scheme and parts are checked in MakeSetting
        ' when a button is pressed. OK also needs a non-empty name, while Test needs only the URI.
        If Uri.TryCreate(URITextBox.Text, UriKind.Absolute, Uri) = False Then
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
    ''' Builds a setting from the controls and runs authorization with this form as owner. On
    ''' success the credentials it returns are copied into the boxes, and OK saves them from there.
    ''' </summary>
    Private Sub ButtonAuth_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAuth.Click
        Dim Setting As DropBoxConnectionSetting = MakeSetting()

        If Setting Is Nothing Then
            Return
        End If

        Try
            If Setting.DoAuthorization(Me, Setting.TargetUri, False) Then
                UserNameTextBox.Text = Setting.UserName
                PasswordTextBox.Text = Setting.Password
            End If
        Catch ex As Exception
            ' The full exception text is shown, so the user sees the inner cause and stack.
            MessageBox.Show("Authorization Fail" & ControlChars.NewLine & ex.ToString)
        End Try
        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Clears only the boxes. The stored credentials change only when OK builds a new setting from
    ''' them.
    ''' </summary>
    Private Sub ButtonClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonClear.Click

        UserNameTextBox.Text = ""
        PasswordTextBox.Text = ""

        UpdateEnabled()
    End Sub
End Class
