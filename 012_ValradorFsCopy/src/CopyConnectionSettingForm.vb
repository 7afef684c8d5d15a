Imports System.Xml.Serialization

''' <summary>
''' Form for CopyConnectionSetting. The caller puts the setting in Tag; after OK, Tag holds an
''' edited copy of it. The access token and secret are got with Authorize and are not shown.
''' </summary>
Public Class CopyConnectionSettingForm

    ''' <summary>
    ''' Holds the token from the setting or from Authorize until MakeSetting passes it to
    ''' SetUserPass; UpdateEnabled treats an empty pSecret as not authorized.
    ''' </summary>
    Private pToken As String = ""
    Private pSecret As String = ""

    ''' <summary>
    ''' Tag must hold a CopyConnectionSetting before the form loads, because Load reads its fields
    ''' directly; MakeSetting reads it again to copy the fields the form does not show.
    ''' </summary>
    Private ReadOnly Property Setting() As CopyConnectionSetting
        Get
            Return DirectCast(Me.Tag, CopyConnectionSetting)
        End Get
    End Property

    Private Sub CopyConnectionSettingForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = CopyConnectionSetting.GetDefaultFavicon
        Dim s As CopyConnectionSetting = Me.Setting
        SettingNameTextBox.Text = s.Name
        ' A setting without a target starts as "scheme:/", which is the form MakeSetting accepts:
        ' the scheme, an empty authority and a path.
        URITextBox.Text = If(s.TargetUri Is Nothing, CopyFs.Scheme & ":/", s.TargetUri.ToString)
        DontSaveCheckBox.Checked = s.DontSave
        ' With DontSave set, the stored tokens are not loaded, so the form opens as "Not
        ' authorized" and OK saves empty tokens unless Authorize is run again.
        If Not s.DontSave Then
            pToken = s.PersistUserName
            pSecret = s.PersistPassword
        End If
        Select Case s.Proxy
            Case ProxyType.Specify
                SpecifyProxyRadio.Checked = True
                If s.ProxyUri IsNot Nothing Then ProxyURITextBox.Text = s.ProxyUri.ToString
                ' The list is joined with ", " so that MakeSetting, which splits on spaces and
                ' commas, reads it back as the same entries.
                ProxyBypassListTextBox.Text = String.Join(", ", s.ProxyByPassList)
                ProxyBypassLocalCheckBox.Checked = s.ProxyByPassLocal
                ProxyUsernameTextBox.Text = s.ProxyUserName
                ProxyPasswordTextBox.Text = s.ProxyPassword
            Case ProxyType.NoProxy
                NoProxyRadio.Checked = True
            Case Else
                DefaultProxyRadio.Checked = True
        End Select
        ' The setting keeps milliseconds; the form shows seconds.
        ConnectionTimeoutComboBox.Text = (s.ConnectTimeout \ 1000).ToString
        ' Integer division truncates, so 1500 ms shows as 1 and is saved back as 1000 ms.
        StreamTimeoutComboBox.Text = (s.ReadWriteTimeout \ 1000).ToString
        EncryptionCheck.Checked = s.UseEncryption
        EncryptKeyTextBox.Text = s.EncryptionKey
        AutoSplitCheckBox.Checked = s.AutoSplit
        SplitSizeComboBox.Text = s.SplitSizeMB.ToString
        ComboBoxEscapeString.Text = s.EscapeString
        HideUnencFileCheckBox.Checked = s.HideUnencryptedFile
        HideUnencDirCheckBox.Checked = s.HideUnencryptedDirectory
        ' Setting the check boxes above already fires Changed for some controls, but this last
        ' call also covers pSecret and every field set after them.
        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Only these controls change what is enabled; edits to other fields need no refresh.
    ''' </summary>
    Private Sub Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles SettingNameTextBox.TextChanged, URITextBox.TextChanged, DontSaveCheckBox.CheckedChanged, SpecifyProxyRadio.CheckedChanged, EncryptionCheck.CheckedChanged, AutoSplitCheckBox.CheckedChanged
        UpdateEnabled()
    End Sub

    Private Sub AuthButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AuthButton.Click
        ' Authorization runs on a copy built from the current fields, so a URI or proxy that is
        ' not yet saved is used, and Tag is not touched.
        Dim s As CopyConnectionSetting = MakeSetting()
        If s Is Nothing Then Return
        Try
            ' Only a True result replaces the tokens; a False result or an exception keeps the
            ' ones already held.
            If s.DoAuthorization(Me, s.TargetUri, False) Then
                pToken = s.UserName
                pSecret = s.Password
            End If
        Catch ex As Exception
            MessageBox.Show("Authorization Fail" & ControlChars.NewLine & ex.Message)
        End Try
        UpdateEnabled()
    End Sub

    Private Sub ClearButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ClearButton.Click
        ' Only the form's copy of the tokens is cleared; the setting in Tag keeps its tokens until
        ' OK saves the empty pair.
        pToken = ""
        pSecret = ""
        UpdateEnabled()
    End Sub

    Private Sub TestButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TestButton.Click
        Dim s As CopyConnectionSetting = MakeSetting()
        If s Is Nothing Then Return
        ' The test form gets an unsaved copy; Tag and the caller's setting stay as they were.
        Using f As New CopyConnectionTestForm
            f.Setting = s
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub OKButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Dim s As CopyConnectionSetting = MakeSetting()
        If s Is Nothing Then Return
        ' Tag now refers to a new object, so the caller has to read Tag again after OK instead of
        ' keeping the reference it passed in.
        Me.Tag = s
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Returns Nothing after showing a message when a field is wrong. The setting in Tag is copied
    ''' through XML, so the fields this form does not show are kept.
    ''' </summary>
    Private Function MakeSetting() As CopyConnectionSetting
        Dim target As Uri = Nothing
        If Not Uri.TryCreate(URITextBox.Text, UriKind.Absolute, target) OrElse target.Scheme <> CopyFs.Scheme OrElse target.Authority.Length > 0 OrElse target.Query.Length > 0 OrElse target.Fragment.Length > 0 Then
            MessageBox.Show("Enter valid URI (" & CopyFs.Scheme & ":/path/).")
            URITextBox.Focus()
            Return Nothing
        End If
        Dim proxyuri As Uri = Nothing
        ' The proxy URI is checked only when Specify is chosen; otherwise proxyuri stays Nothing
        ' and is not used.
        If SpecifyProxyRadio.Checked AndAlso Not Uri.TryCreate(ProxyURITextBox.Text, UriKind.Absolute, proxyuri) Then
            MessageBox.Show("Enter valid Proxy URI.")
            ProxyURITextBox.Focus()
            Return Nothing
        End If
        Dim ctimeout, stimeout, splitsize As Integer
        ' The upper limit keeps the later multiplication in range: Integer.MaxValue \ 1000 is
        ' 2147483, and 2147483 * 1000 = 2147483000 still fits in an Integer.
        If Not Integer.TryParse(ConnectionTimeoutComboBox.Text, ctimeout) OrElse ctimeout <= 0 OrElse ctimeout > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            ConnectionTimeoutComboBox.Focus()
            Return Nothing
        End If
        If Not Integer.TryParse(StreamTimeoutComboBox.Text, stimeout) OrElse stimeout <= 0 OrElse stimeout > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            StreamTimeoutComboBox.Focus()
            Return Nothing
        End If
        ' When splitting is off, any text is accepted and splitsize stays 0, so the SplitSizeMB
        ' copied from the old setting is kept.
        If Not Integer.TryParse(SplitSizeComboBox.Text, splitsize) AndAlso AutoSplitCheckBox.Checked Then
            MessageBox.Show("Enter valid number.")
            SplitSizeComboBox.Focus()
            Return Nothing
        End If

        ' A new setting has no TargetUri yet, which the XML copy cannot write.
        Dim s As New CopyConnectionSetting
        If Me.Setting.TargetUri IsNot Nothing Then
            Dim xs As New XmlSerializer(GetType(CopyConnectionSetting))
            Dim sw As New System.IO.StringWriter()
            xs.Serialize(sw, Me.Setting)
            ' The copy is a new object in both branches, so MakeSetting never changes the setting
            ' held in Tag, and Test and Authorize work on objects that are thrown away.
            s = DirectCast(xs.Deserialize(New System.IO.StringReader(sw.ToString())), CopyConnectionSetting)
        End If

        s.Name = SettingNameTextBox.Text
        ' AddLastSlash is applied so the stored target gets a trailing slash.
        s.TargetUri = UriUtil.AddLastSlash(target)
        s.DontSave = DontSaveCheckBox.Checked
        ' The tokens and DontSave are set before PersistAuthInfo is called; Load later reads the
        ' pair back through PersistUserName and PersistPassword.
        s.SetUserPass(pToken, pSecret)
        s.PersistAuthInfo()
        If DefaultProxyRadio.Checked Then
            s.Proxy = ProxyType.Default
        ElseIf SpecifyProxyRadio.Checked Then
            s.Proxy = ProxyType.Specify
            s.ProxyUri = proxyuri
            ' Entries may be separated by spaces, commas or both, and the empty pieces between
            ' them are dropped.
            s.ProxyByPassList = ProxyBypassListTextBox.Text.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
            s.ProxyByPassLocal = ProxyBypassLocalCheckBox.Checked
            s.ProxyUserName = ProxyUsernameTextBox.Text
            s.ProxyPassword = ProxyPasswordTextBox.Text
        Else
            s.Proxy = ProxyType.NoProxy
        End If
        ' Seconds from the form become the milliseconds the setting keeps, for example 30 becomes
        ' 30000.
        s.ConnectTimeout = ctimeout * 1000
        s.ReadWriteTimeout = stimeout * 1000
        s.UseEncryption = EncryptionCheck.Checked
        s.EncryptionKey = EncryptKeyTextBox.Text
        s.AutoSplit = AutoSplitCheckBox.Checked
        ' A parsed value of 0, or a field that was not parsed, keeps the copied size.
        If splitsize > 0 Then s.SplitSizeMB = splitsize
        s.EscapeString = ComboBoxEscapeString.Text
        s.HideUnencryptedFile = HideUnencFileCheckBox.Checked
        s.HideUnencryptedDirectory = HideUnencDirCheckBox.Checked
        Return s
    End Function

    Private Sub UpdateEnabled()
        Dim target As Uri = Nothing
        ' This is only a quick parse check that enables buttons; the scheme and part rules are
        ' enforced in MakeSetting.
        Dim valid As Boolean = Uri.TryCreate(URITextBox.Text, UriKind.Absolute, target)
        OKButton.Enabled = valid AndAlso SettingNameTextBox.Text.Length > 0
        TestButton.Enabled = valid
        AuthButton.Enabled = valid
        ' The label and the Clear button depend only on pSecret, not on pToken.
        AuthStateLabel.Text = If(pSecret = "", "Not authorized", "Authorized")
        ClearButton.Enabled = pSecret <> ""
        Dim sp As Boolean = SpecifyProxyRadio.Checked
        ProxyURITextBox.Enabled = sp
        ProxyBypassListTextBox.Enabled = sp
        ProxyBypassLocalCheckBox.Enabled = sp
        ProxyUsernameTextBox.Enabled = sp
        ProxyPasswordTextBox.Enabled = sp
        EncryptKeyTextBox.Enabled = EncryptionCheck.Checked
        HideUnencFileCheckBox.Enabled = EncryptionCheck.Checked
        HideUnencDirCheckBox.Enabled = EncryptionCheck.Checked
        SplitSizeComboBox.Enabled = AutoSplitCheckBox.Checked
        ' The escape string is used by both encryption and splitting.
        ComboBoxEscapeString.Enabled = EncryptionCheck.Checked OrElse AutoSplitCheckBox.Checked
    End Sub
End Class
