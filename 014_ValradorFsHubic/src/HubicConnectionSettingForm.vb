''' <summary>
''' Form for HubicConnectionSetting. The caller puts the setting in Tag; after OK, Tag holds an
''' edited copy of it, which keeps the saved sign-in tokens (the sign-in is DoAuthorization's).
''' </summary>
Public Class HubicConnectionSettingForm

    ''' <summary>
    ''' Tag must hold a HubicConnectionSetting before Load; MakeSetting reads the saved tokens from
    ''' it.
    ''' </summary>
    Private ReadOnly Property Setting() As HubicConnectionSetting
        Get
            Return DirectCast(Me.Tag, HubicConnectionSetting)
        End Get
    End Property

    Private Sub HubicConnectionSettingForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = HubicConnectionSetting.GetDefaultFavicon
        ' The lists are filled with the enum names, so the ToString values set below match an item
        ' exactly and can be selected.
        DownloadFilenameNormalization2ComboBox.Items.AddRange([Enum].GetNames(GetType(UCSNormalization)))
        UploadFilenameNormalization2ComboBox.Items.AddRange([Enum].GetNames(GetType(UCSNormalization)))
        ComboBoxLargeObjectType.Items.AddRange([Enum].GetNames(GetType(LargeObjectType)))
        ' These values are in MiB, the same unit MakeSetting checks and converts to bytes.
        ComboBoxSegmentSize.Items.AddRange(New String() {"10", "20", "50", "100", "200", "500", "1000", "2000", "5000"})
        ' The values are in seconds, and the one array is shared by both timeout lists.
        Dim timeouts() As String = New String() {"1", "2", "5", "10", "20", "30", "60", "120", "300", "600", "1800"}
        ConnectionTimeoutComboBox.Items.AddRange(timeouts)
        StreamTimeoutComboBox.Items.AddRange(timeouts)
        SplitSizeComboBox.Items.AddRange(New String() {"1", "2", "5", "10", "20", "50", "100", "200", "500"})

        With Setting
            SettingNameTextBox.Text = .Name
            URITextBox.Text = If(.TargetUri Is Nothing, HubicFs.Scheme + ":/", .TargetUri.ToString())
            DontSaveCheckBox.Checked = .DontSave
            DownloadFilenameNormalization2ComboBox.SelectedItem = .DownloadFilenameNormalization.ToString()
            UploadFilenameNormalization2ComboBox.SelectedItem = .UploadFilenameNormalization.ToString()
            ' The stored value is compared with the name strings filled in above.
            ComboBoxLargeObjectType.SelectedItem = .LargeObjectType
            ' SegmentSize is kept in bytes and shown in MiB; for example 104857600 \ 1024 \ 1024 =
            ' 100.
            ComboBoxSegmentSize.Text = (.SegmentSize \ 1024 \ 1024).ToString()
            CheckBoxDeleteSegments.Checked = .DeleteSegments
            ' The setting stores "don't request" flags, so each check box shows the inverse.
            CheckBoxDeflate.Checked = Not .DontRequestDeflate
            CheckBoxZip.Checked = Not .DontRequestGzip
            CheckBoxBrotli.Checked = Not .DontRequestBrotli
            Select Case .Proxy
                Case ProxyType.Specify
                    SpecifyProxyRadio.Checked = True
                    ProxyURITextBox.Text = .ProxyUri.ToString()
                    ' The list is joined with "; ", and MakeSetting splits on spaces, commas and
                    ' semicolons, so the entries read back unchanged.
                    ProxyBypassListTextBox.Text = String.Join("; ", .ProxyByPassList)
                    ProxyBypassLocalCheckBox.Checked = .ProxyByPassLocal
                    ProxyUseDefaultCredential.Checked = .ProxyUseDefaultCredential
                    ProxyUsernameTextBox.Text = .ProxyUserName
                    ProxyPasswordTextBox.Text = .ProxyPassword
                Case ProxyType.NoProxy
                    NoProxyRadio.Checked = True
                Case Else
                    DefaultProxyRadio.Checked = True
            End Select
            ' Integer division turns milliseconds into seconds and truncates, so 2500 shows as 2.
            ConnectionTimeoutComboBox.Text = (.ConnectTimeout \ 1000).ToString()
            StreamTimeoutComboBox.Text = (.ReadWriteTimeout \ 1000).ToString()
            EncryptionCheck.Checked = .UseEncryption
            EncryptKeyTextBox.Text = .EncryptionKey
            AutoSplitCheckBox.Checked = .AutoSplit
            SplitSizeComboBox.Text = .SplitSizeMB.ToString()
            ComboBoxEscapeString.Text = .EscapeString
            HideUnencFileCheckBox.Checked = .HideUnencryptedFile
            HideUnencDirCheckBox.Checked = .HideUnencryptedDirectory
        End With
        ' This final call makes the enabled state match every field, including those whose events
        ' are not handled by Changed.
        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' LargeObjectType and ProxyUseDefaultCredential are included because UpdateEnabled enables the
    ''' segment size and the proxy login fields from them.
    ''' </summary>
    Private Sub Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles SettingNameTextBox.TextChanged, URITextBox.TextChanged, _
        EncryptionCheck.CheckedChanged, AutoSplitCheckBox.CheckedChanged, NoProxyRadio.CheckedChanged, SpecifyProxyRadio.CheckedChanged, _
        DefaultProxyRadio.CheckedChanged, ProxyUseDefaultCredential.CheckedChanged, ComboBoxLargeObjectType.SelectedIndexChanged
        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' The test form gets an unsaved setting built from the fields; Tag is left unchanged.
    ''' </summary>
    Private Sub TestButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TestButton.Click
        Dim setting As HubicConnectionSetting = MakeSetting()
        If setting Is Nothing Then Return
        Using f As New HubicTestForm()
            f.Setting = setting
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub OKButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Dim setting As HubicConnectionSetting = MakeSetting()
        If setting Is Nothing Then Return
        ' Tag is replaced with a new object, so the caller must read it back after OK.
        Me.Tag = setting
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>Returns Nothing after showing a message when a field is wrong.</summary>
    Private Function MakeSetting() As HubicConnectionSetting
        Dim target As Uri = Nothing
        ' The URI must be absolute, use HubicFs.Scheme and have no host, user info, query or
        ' fragment, so only the path form "scheme:/path" passes.
        If Not Uri.TryCreate(URITextBox.Text, UriKind.Absolute, target) OrElse target.Scheme <> HubicFs.Scheme _
            OrElse target.Host.Length > 0 OrElse target.UserInfo.Length > 0 OrElse target.Query.Length > 0 OrElse target.Fragment.Length > 0 Then
            MessageBox.Show("Enter valid URI." & vbCrLf & "host, userinfo, query, or fragment are not supported on this scheme.")
            URITextBox.Focus()
            Return Nothing
        End If
        ' Any value whose check is skipped stays 0, and the code below treats 0 as "keep the new
        ' setting's value".
        Dim segsize, ctimeout, rwtimeout, splitsize As Integer
        ' The segment size is checked only when a large-object type other than None is chosen; it
        ' must be between 1 and 5000 MiB.
        If ComboBoxLargeObjectType.Text <> LargeObjectType.None.ToString() AndAlso (Not Integer.TryParse(ComboBoxSegmentSize.Text, segsize) OrElse segsize < 1 OrElse segsize > 5000) Then
            MessageBox.Show("Object Length should be between 1 and 5000 MiB")
            ComboBoxSegmentSize.Focus()
            Return Nothing
        End If
        ' Unlike the segment size, 0 is accepted here; the upper limit 2147483 keeps the
        ' conversion to milliseconds within Integer range.
        If Not Integer.TryParse(ConnectionTimeoutComboBox.Text, ctimeout) OrElse ctimeout < 0 OrElse ctimeout > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            ConnectionTimeoutComboBox.Focus()
            Return Nothing
        End If
        If Not Integer.TryParse(StreamTimeoutComboBox.Text, rwtimeout) OrElse rwtimeout < 0 OrElse rwtimeout > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            StreamTimeoutComboBox.Focus()
            Return Nothing
        End If
        ' When splitting is off, any text passes and splitsize stays 0, so SplitSizeMB keeps the
        ' new setting's value.
        If Not Integer.TryParse(SplitSizeComboBox.Text, splitsize) AndAlso AutoSplitCheckBox.Checked Then
            MessageBox.Show("Enter valid number.")
            SplitSizeComboBox.Focus()
            Return Nothing
        End If
        Dim proxyuri As Uri = Nothing
        ' The list is split before the proxy check so the same array is validated here and then
        ' stored as ProxyByPassList.
        Dim bypass() As String = ProxyBypassListTextBox.Text.Split(New Char() {" "c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
        If SpecifyProxyRadio.Checked Then
            ' Only absolute http or https proxy URIs are accepted.
            If Not Uri.TryCreate(ProxyURITextBox.Text, UriKind.Absolute, proxyuri) OrElse (proxyuri.Scheme <> Uri.UriSchemeHttp AndAlso proxyuri.Scheme <> Uri.UriSchemeHttps) Then
                MessageBox.Show("Enter valid Proxy URI.")
                ProxyURITextBox.Focus()
                Return Nothing
            End If
            Try
                ' The proxy is built only as a check: any exception from building it or setting
                ' its bypass list is reported as a bad list, and the object is then discarded.
                Dim p As New System.Net.WebProxy(proxyuri)
                p.BypassList = bypass
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy Bypass list.")
                ProxyBypassListTextBox.Focus()
                Return Nothing
            End Try
        End If

        ' This is a new setting rather than a copy of Tag, so it holds only the fields set below
        ' and the saved sign-in tokens.
        Dim setting As New HubicConnectionSetting()
        setting.Name = SettingNameTextBox.Text
        setting.TargetUri = UriUtil.AddLastSlash(target)
        setting.DontSave = DontSaveCheckBox.Checked
        ' With DontSave, no tokens are carried over, so the new setting has no saved sign-in.
        If Not setting.DontSave Then setting.SetUserPass(Me.Setting.PersistUserName, Me.Setting.PersistPassword)
        setting.PersistAuthInfo()
        ' Enum.Parse reverses Load's ToString, turning the chosen name back into the enum value.
        setting.DownloadFilenameNormalization = DirectCast([Enum].Parse(GetType(UCSNormalization), DownloadFilenameNormalization2ComboBox.Text), UCSNormalization)
        setting.UploadFilenameNormalization = DirectCast([Enum].Parse(GetType(UCSNormalization), UploadFilenameNormalization2ComboBox.Text), UCSNormalization)
        ' The large-object type is stored as the chosen name text.
        setting.LargeObjectType = ComboBoxLargeObjectType.Text
        ' The Long factors keep the product in range, because 5000 MiB is 5242880000 bytes, more
        ' than Integer.MaxValue; for example 100 becomes 104857600.
        If segsize > 0 Then setting.SegmentSize = segsize * 1024L * 1024L
        setting.DeleteSegments = CheckBoxDeleteSegments.Checked
        setting.DontRequestDeflate = Not CheckBoxDeflate.Checked
        setting.DontRequestGzip = Not CheckBoxZip.Checked
        setting.DontRequestBrotli = Not CheckBoxBrotli.Checked
        If SpecifyProxyRadio.Checked Then
            setting.Proxy = ProxyType.Specify
            setting.ProxyUri = proxyuri
            setting.ProxyByPassList = bypass
            setting.ProxyByPassLocal = ProxyBypassLocalCheckBox.Checked
            setting.ProxyUseDefaultCredential = ProxyUseDefaultCredential.Checked
            setting.ProxyUserName = ProxyUsernameTextBox.Text
            setting.ProxyPassword = ProxyPasswordTextBox.Text
        Else
            ' When Specify is not chosen, No proxy maps to NoProxy and every other choice maps to
            ' Default.
            setting.Proxy = If(NoProxyRadio.Checked, ProxyType.NoProxy, ProxyType.Default)
        End If
        ' Seconds are stored as milliseconds, for example 30 becomes 30000.
        setting.ConnectTimeout = ctimeout * 1000
        setting.ReadWriteTimeout = rwtimeout * 1000
        setting.UseEncryption = EncryptionCheck.Checked
        setting.EncryptionKey = EncryptKeyTextBox.Text
        setting.AutoSplit = AutoSplitCheckBox.Checked
        If splitsize > 0 Then setting.SplitSizeMB = splitsize
        setting.EscapeString = ComboBoxEscapeString.Text
        setting.HideUnencryptedFile = HideUnencFileCheckBox.Checked
        setting.HideUnencryptedDirectory = HideUnencDirCheckBox.Checked
        Return setting
    End Function

    Private Sub UpdateEnabled()
        Dim target As Uri = Nothing
        ' This is only a parse check for enabling buttons; the stricter URI rules run in
        ' MakeSetting.
        Dim valid As Boolean = Uri.TryCreate(URITextBox.Text, UriKind.Absolute, target)
        OKButton.Enabled = valid AndAlso SettingNameTextBox.Text.Length > 0
        TestButton.Enabled = valid
        ComboBoxSegmentSize.Enabled = ComboBoxLargeObjectType.Text <> LargeObjectType.None.ToString()
        ProxyURITextBox.Enabled = SpecifyProxyRadio.Checked
        ProxyBypassLocalCheckBox.Enabled = SpecifyProxyRadio.Checked
        ProxyBypassListTextBox.Enabled = SpecifyProxyRadio.Checked
        ProxyUseDefaultCredential.Enabled = SpecifyProxyRadio.Checked
        ' The user name and password are editable only when a proxy is specified and it does not
        ' use the default credentials.
        ProxyUsernameTextBox.Enabled = SpecifyProxyRadio.Checked AndAlso Not ProxyUseDefaultCredential.Checked
        ProxyPasswordTextBox.Enabled = ProxyUsernameTextBox.Enabled
        EncryptKeyTextBox.Enabled = EncryptionCheck.Checked
        HideUnencFileCheckBox.Enabled = EncryptionCheck.Checked
        HideUnencDirCheckBox.Enabled = EncryptionCheck.Checked
        SplitSizeComboBox.Enabled = AutoSplitCheckBox.Checked
        ComboBoxEscapeString.Enabled = EncryptionCheck.Checked OrElse AutoSplitCheckBox.Checked
    End Sub
End Class
