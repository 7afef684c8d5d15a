''' <summary>
''' Edits one IMAP connection setting, which the caller passes in and gets back through the form's
''' Tag. On Load the form fills the choice lists and copies the setting's fields into the controls.
''' Every text or check change calls UpdateEnabled to switch dependent controls and the OK and Test
''' buttons. Test and OK both go through MakeSetting, which checks the input and builds a new
''' setting object. On bad input it shows a message, focuses the offending control and returns
''' Nothing. OK replaces Tag with the new object before setting DialogResult, so the caller must
''' read the result from Tag after the dialog closes.
''' </summary>
Public Class ImapConnectionSettingForm
    ''' <summary>
    ''' Casts Tag each time it is read. The caller must put an ImapConnectionSetting in Tag before
    ''' showing the form, because Load dereferences the result straight away.
    ''' </summary>
    Private ReadOnly Property Setting() As ImapConnectionSetting
        Get
            Return CType(Me.Tag, ImapConnectionSetting)
        End Get
    End Property


    Private Sub ConnectionSettingForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.IPML

        ' These are only suggestions in an editable combo box, so MakeSetting parses Text rather
        ' than SelectedItem.
        SplitSizeComboBox.Items.AddRange(New String() {"1", "2", "5", "10", "20", "50", "100", "200", "500"})

        ' Items are the enum's member names, so Load can select one with ToString and MakeSetting
        ' can turn it back with Enum.Parse.
        DownloadFilenameNormalization2ComboBox.Items.AddRange([Enum].GetNames(GetType(UCSNormalization)))
        UploadFilenameNormalization2ComboBox.Items.AddRange([Enum].GetNames(GetType(UCSNormalization)))

        ' Values are in seconds, while the setting stores milliseconds; Load and MakeSetting
        ' convert by 1000.
        Dim TimeoutValues() As String = New String() {"1", "2", "5", "10", "20", "30", "60", "120", "300", "600", "1800"}
        ConnectionTimeoutComboBox.Items.AddRange(TimeoutValues)
        StreamTimeoutComboBox.Items.AddRange(TimeoutValues)

        Dim c As ImapConnectionSetting = Setting

        SettingNameTextBox.Text = c.Name
        If c.TargetUri Is Nothing Then
            ' A setting without a target gets just the scheme prefix, for the user to complete.
            URITextBox.Text = ImapUriParser.Scheme & "://"
        Else
            URITextBox.Text = c.TargetUri.ToString
        End If

        DontSaveCheckBox.Checked = c.DontSave
        ' When DontSave is set, no stored credentials are loaded and both boxes keep their
        ' designer text.
        If DontSaveCheckBox.Checked = True Then
        Else
            UserNameTextBox.Text = c.PersistUserName
            PasswordTextBox.Text = c.PersistPassword
        End If

        DownloadFilenameNormalization2ComboBox.SelectedItem = c.DownloadFilenameNormalization.ToString  ' enum.toString
        UploadFilenameNormalization2ComboBox.SelectedItem = c.UploadFilenameNormalization.ToString

        AutoSplitCheckBox.Checked = c.AutoSplit
        SplitSizeComboBox.Text = c.SplitSizeMB.ToString
        FolderDeleteCheckBox.Checked = c.UseFolderDelete

        ' Proxy text fields are filled only for Specify. The other modes just check their radio
        ' button and leave those fields as designed.
        If c.Proxy = ProxyType.Specify Then
            SpecifyProxyRadio.Checked = True
            ProxyURITextBox.Text = c.ProxyUri.ToString
            ProxyBypassListTextBox.Text = String.Join(", ", c.ProxyByPassList)
            ProxyBypassLocalCheckBox.Checked = c.ProxyByPassLocal
            ProxyUseDefaultCredential.Checked = c.ProxyUseDefaultCredential
            ProxyUsernameTextBox.Text = c.ProxyUserName
            ProxyPasswordTextBox.Text = c.ProxyPassword
        ElseIf c.Proxy = ProxyType.NoProxy Then
            NoProxyRadio.Checked = True
        Else
            DefaultProxyRadio.Checked = True
        End If

        ' Milliseconds shown as seconds, for example 30000 becomes "30".
        ConnectionTimeoutComboBox.Text = (c.ConnectTimeout / 1000.0).ToString
        StreamTimeoutComboBox.Text = (c.ReadWriteTimeout / 1000.0).ToString

        ' Called once more at the end, because a control whose value did not change raised no
        ' event during Load and so was never updated.
        UpdateEnabled()
    End Sub


    Private Sub TextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SettingNameTextBox.TextChanged, URITextBox.TextChanged, UserNameTextBox.TextChanged, PasswordTextBox.TextChanged
        UpdateEnabled()
    End Sub
    Private Sub CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
            DontSaveCheckBox.CheckedChanged, NoProxyRadio.CheckedChanged, SpecifyProxyRadio.CheckedChanged, DefaultProxyRadio.CheckedChanged, _
            ProxyUseDefaultCredential.CheckedChanged, AutoSplitCheckBox.CheckedChanged
        UpdateEnabled()
    End Sub

    Private Sub TestButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestButton.Click
        ' Tests the settings currently entered, not the stored ones. Nothing means MakeSetting has
        ' already told the user what is wrong.
        Dim newSetting As ImapConnectionSetting = MakeSetting()
        If newSetting Is Nothing Then
            Return
        End If

        Using d As New ImapConnectionTestForm()

            ' The raw URI text and credentials are passed separately because the built setting
            ' holds empty credentials when DontSave is checked.
            d.TargetUri = URITextBox.Text
            d.Username = UserNameTextBox.Text
            d.Password = PasswordTextBox.Text

            d.Setting = newSetting

            d.ShowDialog()
        End Using
    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Dim settings As ImapConnectionSetting = MakeSetting()
        If settings Is Nothing Then
            Return
        End If

        ' The new object replaces the one the caller passed in, so the caller's original setting
        ' is left unchanged.
        Me.Tag = settings
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Function MakeSetting() As ImapConnectionSetting
        ' uri check
        Dim parsedUri As Uri = Nothing
        ' Only absolute URIs are accepted, so a bare host name fails here.
        If Uri.TryCreate(URITextBox.Text, UriKind.Absolute, parsedUri) = False Then
            parsedUri = Nothing
            MessageBox.Show("Enter valid URI.")
            URITextBox.Focus()
            Return Nothing
        End If
        If ImapUriParser.IsImapOrImaps(parsedUri) = False Then
            MessageBox.Show("Unsupported scheme")
            URITextBox.Focus()
            Return Nothing
        End If
        If parsedUri.UserInfo.Length > 0 OrElse parsedUri.Query.Length > 0 OrElse parsedUri.Fragment.Length > 0 Then
            MessageBox.Show("Enter valid URI." & vbCrLf & "userinfo, query, or fragment are not supported on this scheme.")
            URITextBox.Focus()
            Return Nothing
        End If

        ' numeric check
        Dim i As Integer
        ' The upper bound is Integer.MaxValue \ 1000 = 2147483, so the later multiplication by
        ' 1000 gives at most 2147483000 and cannot overflow Integer. Zero is accepted.
        If Integer.TryParse(ConnectionTimeoutComboBox.Text, i) = False OrElse i < 0 OrElse i > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            ConnectionTimeoutComboBox.Focus()
            Return Nothing
        End If
        If Integer.TryParse(StreamTimeoutComboBox.Text, i) = False OrElse i < 0 OrElse i > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            StreamTimeoutComboBox.Focus()
            Return Nothing
        End If
        ' Split size is only checked for being an integer, with no range. It is checked even when
        ' AutoSplit is off.
        If Integer.TryParse(SplitSizeComboBox.Text, i) = False Then
            MessageBox.Show("Enter valid number.")
            SplitSizeComboBox.Focus()
            Return Nothing
        End If

        Dim ret As New ImapConnectionSetting()
        ret.Name = SettingNameTextBox.Text
        ret.TargetUri = parsedUri


        If DontSaveCheckBox.Checked = True Then
        Else
            Try
                ' username
                i = UserNameTextBox.Text.IndexOf("\")
                If i >= 0 Then
                    Dim ncc As New System.Net.NetworkCredential(UserNameTextBox.Text.Substring(i + 1), PasswordTextBox.Text, UserNameTextBox.Text.Substring(0, i))
                Else
                    Dim ncc As New System.Net.NetworkCredential(UserNameTextBox.Text, PasswordTextBox.Text)
                End If
            Catch ex As Exception
                MessageBox.Show("Enter valid username and password.")
                UserNameTextBox.Focus()
                Return Nothing
            End Try
        End If

        ' ok

        ret.DontSave = DontSaveCheckBox.Checked
        If ret.DontSave = True Then
            ' With DontSave on, empty strings are stored instead of whatever the disabled boxes
            ' still contain.
            ret.SetUserPass("", "")
        Else
            ret.SetUserPass(UserNameTextBox.Text, PasswordTextBox.Text)
        End If
        ' Runs after SetUserPass on both branches, so it works on the values just set.
        ret.PersistAuthInfo()

        ret.DownloadFilenameNormalization = CType([Enum].Parse(GetType(UCSNormalization), DownloadFilenameNormalization2ComboBox.SelectedItem.ToString), UCSNormalization)
        ret.UploadFilenameNormalization = CType([Enum].Parse(GetType(UCSNormalization), UploadFilenameNormalization2ComboBox.SelectedItem.ToString), UCSNormalization)
        ret.AutoSplit = AutoSplitCheckBox.Checked

        ' Cannot fail here because TryParse above already accepted the same text.
        ret.SplitSizeMB = Integer.Parse(SplitSizeComboBox.Text)
        ret.UseFolderDelete = FolderDeleteCheckBox.Checked


        ' Proxy
        Dim proxyUri As Uri = Nothing
        ' Starts empty so the variable is defined outside the Specify branch; it is copied into
        ' the result only for Specify.
        Dim byPassList() As String = New String() {}

        If SpecifyProxyRadio.Checked = True Then
            If Uri.TryCreate(ProxyURITextBox.Text, UriKind.Absolute, proxyUri) = False Then
                MessageBox.Show("Enter valid Proxy URI.")
                ProxyURITextBox.Focus()
                Return Nothing
            End If

            If proxyUri.Scheme <> Uri.UriSchemeHttp AndAlso proxyUri.Scheme <> Uri.UriSchemeHttps Then
                MessageBox.Show("Enter valid Proxy URI." & vbCrLf & "Only http and https are supported.")
                ProxyURITextBox.Focus()
                Return Nothing
            End If
            If proxyUri.UserInfo.Length > 0 OrElse proxyUri.PathAndQuery.Length > 1 OrElse proxyUri.Fragment.Length > 0 Then
                MessageBox.Show("Enter valid URI." & vbCrLf & "userinfo, path, query, or fragment are not supported.")
                ProxyURITextBox.Focus()
                Return Nothing
            End If

            ' This WebProxy only checks the input through its constructor, BypassList setter and
            ' Credentials. The result keeps the raw fields, not this object.
            Dim prx As System.Net.WebProxy

            Try
                prx = New System.Net.WebProxy(proxyUri)
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy URI.")
                ProxyURITextBox.Focus()
                Return Nothing
            End Try

            Try
                ' Entries may be separated by spaces and commas, with empty entries dropped:
                ' "a.local, b.local" gives two. Load joins them with ", ", so the list
                ' round-trips. The BypassList setter throws on an entry that is not a valid
                ' regular expression.
                byPassList = ProxyBypassListTextBox.Text.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                prx.BypassList = byPassList
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy Bypass list.")
                ProxyBypassListTextBox.Focus()
                Return Nothing
            End Try

            If ProxyUseDefaultCredential.Checked = False Then
                Try
                    ' username
                    i = ProxyUsernameTextBox.Text.IndexOf("\")
                    Dim ncc As System.Net.NetworkCredential
                    If i >= 0 Then
                        ncc = New System.Net.NetworkCredential(ProxyUsernameTextBox.Text.Substring(i + 1), ProxyPasswordTextBox.Text, ProxyUsernameTextBox.Text.Substring(0, i))
                    Else
                        ncc = New System.Net.NetworkCredential(ProxyUsernameTextBox.Text, ProxyPasswordTextBox.Text)
                    End If
                    prx.Credentials = ncc
                Catch ex As Exception
                    MessageBox.Show("Enter valid Proxy username and password.")
                    ProxyUsernameTextBox.Focus()
                    Return Nothing
                End Try
            End If
        End If

        ' The radio buttons are tested Default first, then Specify. If neither is checked, NoProxy
        ' is stored.
        If DefaultProxyRadio.Checked = True Then
            ret.Proxy = ProxyType.Default
        ElseIf SpecifyProxyRadio.Checked = True Then
            ret.Proxy = ProxyType.Specify
            ret.ProxyUri = proxyUri
            ret.ProxyByPassList = byPassList
            ret.ProxyByPassLocal = ProxyBypassLocalCheckBox.Checked
            ret.ProxyUseDefaultCredential = ProxyUseDefaultCredential.Checked
            ret.ProxyUserName = ProxyUsernameTextBox.Text
            ret.ProxyPassword = ProxyPasswordTextBox.Text
        Else
            ret.Proxy = ProxyType.NoProxy
        End If

        ' Seconds to milliseconds: "30" becomes 30000. The range check above keeps this within
        ' Integer.
        ret.ConnectTimeout = Integer.Parse(ConnectionTimeoutComboBox.Text) * 1000
        ret.ReadWriteTimeout = Integer.Parse(StreamTimeoutComboBox.Text) * 1000

        Return ret
    End Function

    ''' <summary>
    ''' Recomputes every enabled state from the current control values and keeps no state of its
    ''' own, so calling it repeatedly is harmless.
    ''' </summary>
    Public Sub UpdateEnabled()
        ' General
        DontSaveCheckBox.Enabled = True
        If DontSaveCheckBox.Checked = True Then
            UserNameTextBox.Enabled = False
            PasswordTextBox.Enabled = False
        Else
            UserNameTextBox.Enabled = True
            PasswordTextBox.Enabled = True
        End If

        If AutoSplitCheckBox.Checked = True Then
            SplitSizeComboBox.Enabled = True
        Else
            SplitSizeComboBox.Enabled = False
        End If

        If DefaultProxyRadio.Checked = True Then
            ProxyURITextBox.Enabled = False
            ProxyBypassLocalCheckBox.Enabled = False
            ProxyBypassListTextBox.Enabled = False
            ProxyUseDefaultCredential.Enabled = False
            ProxyUsernameTextBox.Enabled = False
            ProxyPasswordTextBox.Enabled = False
        ElseIf SpecifyProxyRadio.Checked = True Then
            ProxyURITextBox.Enabled = True
            ProxyBypassLocalCheckBox.Enabled = True
            ProxyBypassListTextBox.Enabled = True
            ProxyUseDefaultCredential.Enabled = True
            If ProxyUseDefaultCredential.Checked = True Then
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

        Dim parsedUri As Uri = Nothing
        ' This is only a quick parse. OK also needs a non-empty name, while Test needs only the
        ' URI. Scheme and URI component checks wait until MakeSetting.
        If Uri.TryCreate(URITextBox.Text, UriKind.Absolute, parsedUri) = True Then
            If SettingNameTextBox.Text.Length > 0 Then
                OKButton.Enabled = True
            Else
                OKButton.Enabled = False
            End If
            TestButton.Enabled = True
        Else
            OKButton.Enabled = False
            TestButton.Enabled = False
        End If
    End Sub

End Class
