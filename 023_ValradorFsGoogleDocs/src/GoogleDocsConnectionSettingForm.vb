''' <summary>
''' A dialog for editing a Google Docs connection setting, which is handed in and handed back
''' through the form's Tag. Load copies the setting from Tag into the controls. Every checkbox,
''' radio and name change then calls UpdateEnabled, so that only the fields that matter stay
''' editable. Test and OK both call MakeSetting, which validates the fields in order and builds a
''' fresh setting, or shows a message, focuses the bad field and returns Nothing. OK puts the result
''' back in Tag and closes with DialogResult.OK, so callers must put a setting in Tag before showing
''' the form and read Tag afterwards.
''' </summary>
Public Class GoogleDocsConnectionSettingForm

    ''' <summary>
    ''' Casts Tag on every read, so before OK it is the caller's setting and after OK it is the one
    ''' built by MakeSetting.
    ''' </summary>
    Private ReadOnly Property Setting() As GoogleDocsConnectionSetting
        Get
            Return CType(Me.Tag, GoogleDocsConnectionSetting)
        End Get
    End Property

    Private Sub ConnectionSettingForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' The lists hold enum names, so selecting by ToString below and parsing with Enum.Parse in
        ' MakeSetting round-trip to the same value.
        DownloadFilenameNormalization2ComboBox.Items.AddRange(System.Enum.GetNames(GetType(UCSNormalization)))
        UploadFilenameNormalization2ComboBox.Items.AddRange(System.Enum.GetNames(GetType(UCSNormalization)))

        ' Candidates are in seconds, while the setting stores milliseconds.
        Dim TimeoutCandidateStrings As String() = New String() {"1", "2", "5", "10", "20", "30", "60", "120", "300", "600", "1800"}
        Me.ConnectionTimeoutComboBox.Items.AddRange(CType(TimeoutCandidateStrings.Clone, String()))
        Me.StreamTimeoutComboBox.Items.AddRange(TimeoutCandidateStrings)

        Dim s As GoogleDocsConnectionSetting = Me.Setting
        Me.SettingNameTextBox.Text = s.Name
        Me.DontSaveCheckBox.Checked = s.DontSave
        ' With DontSave set, the stored user name and password are not put into the boxes.
        If Not Me.DontSaveCheckBox.Checked Then
            Me.UserNameTextBox.Text = s.UserName
            Me.PasswordTextBox.Text = s.Password
        End If

        Me.DownloadFilenameNormalization2ComboBox.SelectedItem = s.DownloadFilenameNormalization.ToString
        Me.UploadFilenameNormalization2ComboBox.SelectedItem = s.UploadFilenameNormalization.ToString

        ' Any Proxy value other than Specify or NoProxy is shown as the default proxy.
        Select Case s.Proxy
            Case ProxyType.Specify
                Me.SpecifyProxyRadio.Checked = True
                Me.ProxyURITextBox.Text = s.ProxyUri.ToString
                ' Joined with "; ", which MakeSetting's split on space, comma and semicolon turns
                ' back into the same entries.
                Me.ProxyBypassListTextBox.Text = String.Join("; ", s.ProxyByPassList)
                Me.ProxyBypassLocalCheckBox.Checked = s.ProxyByPassLocal
                Me.ProxyUseDefaultCredential.Checked = s.ProxyUseDefaultCredential
                Me.ProxyUsernameTextBox.Text = s.ProxyUserName
                Me.ProxyPasswordTextBox.Text = s.ProxyPassword
            Case ProxyType.NoProxy
                Me.NoProxyRadio.Checked = True
            Case Else
                Me.DefaultProxyRadio.Checked = True
        End Select

        ' Milliseconds to seconds for display, e.g. 30000 becomes "30".
        Me.ConnectionTimeoutComboBox.Text = (s.ConnectTimeout / 1000.0).ToString
        Me.StreamTimeoutComboBox.Text = (s.ReadWriteTimeout / 1000.0).ToString

        ' Sets the enabled states to match the values just loaded.
        UpdateEnabled()
    End Sub

    Private Sub SettingNameTextBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles SettingNameTextBox.TextChanged
        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' One handler for every control whose state changes which fields are enabled.
    ''' </summary>
    Private Sub CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DontSaveCheckBox.CheckedChanged, NoProxyRadio.CheckedChanged, SpecifyProxyRadio.CheckedChanged, DefaultProxyRadio.CheckedChanged, ProxyUseDefaultCredential.CheckedChanged
        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Works on a freshly built setting that is not stored in Tag, so a test leaves the dialog's
    ''' result unchanged.
    ''' </summary>
    Private Sub TestButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TestButton.Click
        Dim newSetting As GoogleDocsConnectionSetting = MakeSetting()

        If newSetting Is Nothing Then
            Return
        End If

        ' A plain test: sign in and list the root.
        Try
            ' MakeSetting sets TargetUri to "gdocs:/"; GetInfo resolves that to an entry whose Id
            ' is then listed, and any failure's message is shown instead.
            Dim fs As GoogleDocsFs = newSetting.InnerGetClient
            fs.GroupName = "Test"
            fs.GetEntries(fs.GetInfo(newSetting.TargetUri).Id)
            MessageBox.Show("Signed in and listed the root.", "Test")
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Test")
        End Try
    End Sub

    Private Sub OKButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OKButton.Click
        Dim newSetting As GoogleDocsConnectionSetting = MakeSetting()

        If newSetting Is Nothing Then
            Return
        End If

        ' Reached only when validation passed; setting DialogResult closes a modal dialog.
        Me.Tag = newSetting
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Checks run in the order of the statements below, and the first failure returns Nothing, so
    ''' at most one message is shown per click.
    ''' </summary>
    Private Function MakeSetting() As GoogleDocsConnectionSetting
        Dim tmp As Integer

        ' The upper bound is 2147483 seconds, which keeps the "* 1000" at the end of this function
        ' within Integer range; for example "30" later becomes 30000 ms, while a negative or
        ' non-integer text is rejected here.
        If Not Integer.TryParse(Me.ConnectionTimeoutComboBox.Text, tmp) OrElse tmp < 0 OrElse tmp > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            Me.ConnectionTimeoutComboBox.Focus()
            Return Nothing
        End If

        If Not Integer.TryParse(Me.StreamTimeoutComboBox.Text, tmp) OrElse tmp < 0 OrElse tmp > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            Me.StreamTimeoutComboBox.Focus()
            Return Nothing
        End If

        Dim newsetting As New GoogleDocsConnectionSetting
        newsetting.Name = Me.SettingNameTextBox.Text
        newsetting.TargetUri = New Uri("gdocs:/")
        If newsetting.DontSave Then
        Else
            Try
                Dim cred As System.Net.NetworkCredential
                Dim domainNameLen As Integer = Me.UserNameTextBox.Text.IndexOf("\")
                If domainNameLen >= 0 Then
                    cred = New System.Net.NetworkCredential(Me.UserNameTextBox.Text.Substring(domainNameLen + 1), _
                                                     Me.PasswordTextBox.Text, Me.UserNameTextBox.Text.Substring(0, domainNameLen))
                Else
                    cred = New System.Net.NetworkCredential(Me.UserNameTextBox.Text, Me.PasswordTextBox.Text)
                End If
            Catch ex As Exception
                MessageBox.Show("Enter valid username and password.")
                Me.UserNameTextBox.Focus()
                Return Nothing
            End Try
        End If

        ' With DontSave checked, empty strings are stored in place of the typed user name and
        ' password.
        If Me.DontSaveCheckBox.Checked Then
            newsetting.SetUserPass(String.Empty, String.Empty)
            newsetting.DontSave = True
        Else
            newsetting.SetUserPass(Me.UserNameTextBox.Text, Me.PasswordTextBox.Text)
            newsetting.DontSave = False
        End If
        ' Called after SetUserPass and DontSave are assigned, so it runs with the values chosen
        ' just above.
        newsetting.PersistAuthInfo()
        newsetting.DownloadFilenameNormalization = CType(System.Enum.Parse(GetType(UCSNormalization), Me.DownloadFilenameNormalization2ComboBox.SelectedItem.ToString), UCSNormalization)
        newsetting.UploadFilenameNormalization = CType(System.Enum.Parse(GetType(UCSNormalization), Me.UploadFilenameNormalization2ComboBox.SelectedItem.ToString), UCSNormalization)

        ' These stay Nothing and empty unless Specify is chosen, and they are only read in that
        ' branch below.
        Dim url As Uri = Nothing
        Dim byPassList As String() = New String() {}
        If Me.SpecifyProxyRadio.Checked Then
            If Not Uri.TryCreate(Me.ProxyURITextBox.Text, UriKind.Absolute, url) Then
                MessageBox.Show("Enter valid Proxy URI.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End If
            If url.Scheme <> Uri.UriSchemeHttp AndAlso url.Scheme <> Uri.UriSchemeHttps Then
                MessageBox.Show("Enter valid Proxy URI." & ControlChars.NewLine & "Only http and https are supported.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End If
            If url.UserInfo.Length > 0 OrElse url.PathAndQuery.Length > 1 OrElse url.Fragment.Length > 0 Then
                MessageBox.Show("Enter valid URI." + ControlChars.NewLine + "userinfo, path, query, or fragment are not supported.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End If
            Dim proxy As System.Net.WebProxy
            Try
                ' The WebProxy is built only to check the input: any exception from its
                ' constructor or from assigning BypassList rejects the field.
                proxy = New System.Net.WebProxy(url)
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy URI.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End Try
            Try
                ' "a.com; b.com,c.com" splits into three entries, and runs of separators yield no
                ' empty entries.
                byPassList = Me.ProxyBypassListTextBox.Text.Split(New Char() {" "c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                proxy.BypassList = byPassList
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy Bypass list.")
                Me.ProxyBypassListTextBox.Focus()
                Return Nothing
            End Try

            ' Proxy credentials are only checked when default credentials are off, but the typed
            ' proxy name and password are stored below either way.
            If Not Me.ProxyUseDefaultCredential.Checked Then
                Try
                    Dim cred As System.Net.NetworkCredential
                    Dim domainNameLen As Integer = Me.ProxyUsernameTextBox.Text.IndexOf("\")
                    If domainNameLen >= 0 Then
                        cred = New System.Net.NetworkCredential(Me.ProxyUsernameTextBox.Text.Substring(domainNameLen + 1), _
                                                         Me.ProxyPasswordTextBox.Text, Me.ProxyUsernameTextBox.Text.Substring(0, domainNameLen))
                    Else
                        cred = New System.Net.NetworkCredential(Me.ProxyUsernameTextBox.Text, Me.ProxyPasswordTextBox.Text)
                    End If
                    proxy.Credentials = cred
                Catch ex As Exception
                    MessageBox.Show("Enter valid Proxy username and password.")
                    Me.ProxyUsernameTextBox.Focus()
                    Return Nothing
                End Try
            End If
        End If

        ' When no radio is checked, the final branch stores NoProxy.
        If Me.DefaultProxyRadio.Checked Then
            newsetting.Proxy = ProxyType.Default
        ElseIf Me.SpecifyProxyRadio.Checked Then
            newsetting.Proxy = ProxyType.Specify
            newsetting.ProxyUri = url
            ' Stores a copy of the array rather than the split result itself.
            newsetting.ProxyByPassList = CType(byPassList.Clone, String())
            newsetting.ProxyByPassLocal = Me.ProxyBypassLocalCheckBox.Checked
            newsetting.ProxyUseDefaultCredential = Me.ProxyUseDefaultCredential.Checked
            newsetting.ProxyUserName = Me.ProxyUsernameTextBox.Text
            newsetting.ProxyPassword = Me.ProxyPasswordTextBox.Text
        Else
            newsetting.Proxy = ProxyType.NoProxy
        End If

        ' Parse cannot fail here because both texts passed the TryParse checks above; for example
        ' "30" is stored as 30000.
        newsetting.ConnectTimeout = Integer.Parse(Me.ConnectionTimeoutComboBox.Text) * 1000
        newsetting.ReadWriteTimeout = Integer.Parse(Me.StreamTimeoutComboBox.Text) * 1000

        Return newsetting
    End Function

    ''' <summary>
    ''' Public, so callers may refresh the states after changing controls themselves. Proxy fields
    ''' are editable only with Specify, and proxy name and password also need default credentials
    ''' off.
    ''' </summary>
    Public Sub UpdateEnabled()
        Me.DontSaveCheckBox.Enabled = True
        If Me.DontSaveCheckBox.Checked Then
            Me.UserNameTextBox.Enabled = False
            Me.PasswordTextBox.Enabled = False
        Else
            Me.UserNameTextBox.Enabled = True
            Me.PasswordTextBox.Enabled = True
        End If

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

        ' OK needs a non-empty name, while Test is always enabled.
        If Me.SettingNameTextBox.Text.Length > 0 Then
            Me.OKButton.Enabled = True
        Else
            Me.OKButton.Enabled = False
        End If

        Me.TestButton.Enabled = True
    End Sub

End Class
