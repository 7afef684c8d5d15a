' A Windows Forms dialog that edits a Google Drive connection setting handed in through the form's
' Tag. Load fills the combo boxes and copies the incoming setting's values into the controls, and
' UpdateEnabled then enables or disables controls from the current checkbox and radio state,
' running again on each relevant change. MakeSetting checks the controls and builds a new setting
' object, or shows a message, focuses the bad control and returns Nothing. The Test, OK and Auth
' buttons all go through MakeSetting, and OK puts the new object back into Tag with
' DialogResult.OK, so the caller sets Tag before showing and reads it afterwards.
Imports Valrador.Fs
Imports System.Net

Public Class GoogledriveConnectionSettingForm

    ''' <summary>
    ''' Typed view of Tag. A Tag holding another type makes CType throw, and a Nothing Tag makes
    ''' Load fail at the first member access, so Tag must be set before the form loads.
    ''' </summary>
    Private ReadOnly Property Setting() As GoogledriveConnectionSetting
        Get
            Return CType(Me.Tag, GoogledriveConnectionSetting)
        End Get
    End Property

    Private Sub ConnectionSettingForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = GoogledriveConnectionSetting.GetDefaultFavicon()
        'Filename NormalizeForm
        Me.DownloadFilenameNormalization2ComboBox.Items.AddRange([Enum].GetNames(GetType(UCSNormalization)))
        Me.UploadFilenameNormalization2ComboBox.Items.AddRange([Enum].GetNames(GetType(UCSNormalization)))

        'Timeout
        Dim timeoutStr() As String = New String() {"1", "2", "5", "10", "20", "30", "60", "120", "300", "600", "1800"}
        ' Timeout choices are whole seconds, while the setting keeps milliseconds: Load divides by
        ' 1000 and MakeSetting multiplies by 1000.
        Me.ConnectionTimeoutComboBox.Items.AddRange(timeoutStr)
        Me.StreamTimeoutComboBox.Items.AddRange(timeoutStr)

        'split
        Me.SplitSizeComboBox.Items.AddRange(New String() {"1", "2", "5", "10", "20", "50", "100", "200", "500"})

        Dim connectionSetting As GoogledriveConnectionSetting = Me.Setting

        'Name
        Me.SettingNameTextBox.Text = connectionSetting.Name

        'URI
        If connectionSetting.TargetUri Is Nothing Then
            ' With no stored URI the box starts as the scheme followed by ":/", which passes
            ' MakeSetting's URI checks.
            Me.URITextBox.Text = GoogledriveFs.Scheme & ":/"
        Else
            Me.URITextBox.Text = connectionSetting.TargetUri.ToString()
        End If

        ' A Nothing client ID or secret shows as an empty box, and MakeSetting stores the trimmed
        ' box text, so Nothing comes back as an empty string.
        If connectionSetting.CustomClientID Is Nothing Then
            Me.CustomClientIDTextBox.Text = ""
        Else
            Me.CustomClientIDTextBox.Text = connectionSetting.CustomClientID
        End If

        If connectionSetting.CustomClientSecret Is Nothing Then
            Me.CustomClientSecretTextBox.Text = ""
        Else
            Me.CustomClientSecretTextBox.Text = connectionSetting.CustomClientSecret
        End If

        'Auth
        Me.DontSaveCheckBox.Checked = connectionSetting.DontSave
        ' Stored user name and password appear only when they are meant to be saved, and otherwise
        ' the boxes stay empty.
        If Me.DontSaveCheckBox.Checked = False Then
            Me.UserNameTextBox.Text = connectionSetting.PersistUserName
            Me.PasswordTextBox.Text = connectionSetting.PersistPassword
        End If

        'Filename Normalize
        Me.DownloadFilenameNormalization2ComboBox.SelectedItem = connectionSetting.DownloadFilenameNormalization.ToString()
        Me.UploadFilenameNormalization2ComboBox.SelectedItem = connectionSetting.UploadFilenameNormalization.ToString

        'Advanced
        Me.CheckBoxDontTrash.Checked = connectionSetting.DontUseTrashBox
        Me.CheckBoxUseProp.Checked = connectionSetting.UseProperty
        Me.CheckBoxDontCheckHash.Checked = connectionSetting.DontCheckHash
        ' These three boxes show the inverse of the Dont* flags, and MakeSetting inverts them
        ' back.
        Me.CheckBoxDeflate.Checked = Not connectionSetting.DontRequestDeflate
        Me.CheckBoxZip.Checked = Not connectionSetting.DontRequestGzip
        Me.CheckBoxBrotli.Checked = Not connectionSetting.DontRequestBrotli


        'proxy
        Select Case connectionSetting.Proxy
            Case ProxyType.Specify
                Me.SpecifyProxyRadio.Checked = True
                Me.ProxyURITextBox.Text = connectionSetting.ProxyUri.ToString()
                ' The bypass list is joined with "; ", and MakeSetting splits on space, comma and
                ' semicolon with empty entries removed, so {"a","b"} becomes "a; b" and comes back
                ' as {"a","b"}.
                Me.ProxyBypassListTextBox.Text = String.Join("; ", connectionSetting.ProxyByPassList)
                Me.ProxyBypassLocalCheckBox.Checked = connectionSetting.ProxyByPassLocal
                Me.ProxyUseDefaultCredential.Checked = connectionSetting.ProxyUseDefaultCredential
                Me.ProxyUsernameTextBox.Text = connectionSetting.ProxyUserName
                Me.ProxyPasswordTextBox.Text = connectionSetting.ProxyPassword
            Case ProxyType.NoProxy
                Me.NoProxyRadio.Checked = True
            ' Any value other than Specify or NoProxy, Default included, selects the default-proxy
            ' radio.
            Case Else
                Me.DefaultProxyRadio.Checked = True
        End Select

        'timeout
        Me.ConnectionTimeoutComboBox.Text = (connectionSetting.ConnectTimeout / 1000.0).ToString()
        ' Division is floating point, so 30000 ms shows as "30". MakeSetting accepts only whole
        ' seconds between 0 and Integer.MaxValue \ 1000.
        Me.StreamTimeoutComboBox.Text = (connectionSetting.ReadWriteTimeout / 1000.0).ToString()

        'Encryption
        Me.EncryptionCheck.Checked = connectionSetting.UseEncryption
        Me.EncryptKeyTextBox.Text = connectionSetting.EncryptionKey

        'Automatic Split/Combine
        Me.AutoSplitCheckBox.Checked = connectionSetting.AutoSplit
        Me.SplitSizeComboBox.Text = connectionSetting.SplitSizeMB.ToString()

        'Escape String
        Me.ComboBoxEscapeString.Text = connectionSetting.EscapeString

        'Hide Unencrypted Files
        Me.HideUnencFileCheckBox.Checked = connectionSetting.HideUnencryptedFile
        Me.HideUnencDirCheckBox.Checked = connectionSetting.HideUnencryptedDirectory

        ' Runs after all controls are filled so the enabled states match the loaded values.
        Me.UpdateEnabled()

    End Sub

    ''' <summary>
    ''' A changed name or URI can change whether OK and Test are usable.
    ''' </summary>
    Private Sub TextBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles URITextBox.TextChanged, SettingNameTextBox.TextChanged
        Me.UpdateEnabled()
    End Sub

    ''' <summary>
    ''' A new client ID or secret clears the user name and password boxes. Load fills the client
    ''' boxes before the credential boxes, so the clearing it triggers there does not wipe the
    ''' loaded credentials, and swapping that order in Load would.
    ''' </summary>
    Private Sub CustomClientIDTextBox_TextChanged(sender As Object, e As EventArgs) Handles CustomClientIDTextBox.TextChanged, CustomClientSecretTextBox.TextChanged
        Me.UserNameTextBox.Text = ""
        Me.PasswordTextBox.Text = ""
        Me.UpdateEnabled()
    End Sub

    ''' <summary>
    ''' One handler for every check and radio control that gates other controls. A radio fires both
    ''' when it becomes checked and when it becomes unchecked, and recomputing twice is harmless.
    ''' </summary>
    Private Sub CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DefaultProxyRadio.CheckedChanged, SpecifyProxyRadio.CheckedChanged, NoProxyRadio.CheckedChanged, EncryptionCheck.CheckedChanged, ProxyUseDefaultCredential.CheckedChanged, DontSaveCheckBox.CheckedChanged, AutoSplitCheckBox.CheckedChanged
        Me.UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Test uses a freshly built setting and leaves Tag untouched, so cancelling the dialog
    ''' afterwards keeps the caller's original setting.
    ''' </summary>
    Private Sub TestButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestButton.Click
        Dim conSet As GoogledriveConnectionSetting = Me.MakeSetting()
        If conSet Is Nothing Then
            Return
        End If

        Using tester As New GoogledriveConnectionTestForm
            tester.Setting = conSet
            tester.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' On a validation failure the form stays open with the offending control focused. On success
    ''' Tag gets a new object, and the original setting is not changed in place.
    ''' </summary>
    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Dim conSet As GoogledriveConnectionSetting = Me.MakeSetting()
        If conSet Is Nothing Then
            Return
        End If

        Me.Tag = conSet
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    ''' <summary>
    ''' Checks run in order (target URI, both timeouts, split size, then the proxy fields), and the
    ''' first failure shows a message, focuses that control and returns Nothing. Values not checked
    ''' here, such as the name and encryption key, are copied as typed.
    ''' </summary>
    Private Function MakeSetting() As GoogledriveConnectionSetting
        'URI
        Dim u As Uri = Nothing
        ' Only an absolute URI is accepted, so text without a scheme fails here.
        If Uri.TryCreate(Me.URITextBox.Text, UriKind.Absolute, u) = False Then
            u = Nothing
            MessageBox.Show("Enter valid URI.")
            Me.URITextBox.Focus()
            Return Nothing
        End If
        'no host, no userinfo, no query, no fragment
        If u.Scheme <> GoogledriveFs.Scheme Then
            MessageBox.Show("Unsupported scheme")
            Me.URITextBox.Focus()
            Return Nothing
        End If
        If u.UserInfo.Length > 0 OrElse u.Host.Length > 0 OrElse u.Query.Length > 0 OrElse u.Fragment.Length > 0 Then
            MessageBox.Show("Enter valid URI." & Environment.NewLine & "host, userinfo, query, or fragment are not supported on this scheme.")
            Me.URITextBox.Focus()
            Return Nothing
        End If

        'Connection Timeout
        Dim dummy As Integer
        ' The upper bound, Integer.MaxValue \ 1000 = 2147483, keeps the later multiply by 1000
        ' within Integer: 2147483 * 1000 = 2147483000. The parsed number serves only for this
        ' check, and the text is parsed again further down.
        If Integer.TryParse(Me.ConnectionTimeoutComboBox.Text, dummy) = False OrElse dummy < 0 OrElse dummy > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            Me.ConnectionTimeoutComboBox.Focus()
            Return Nothing
        End If

        'Stream Timeout
        If Integer.TryParse(Me.StreamTimeoutComboBox.Text, dummy) = False OrElse dummy < 0 OrElse dummy > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            Me.StreamTimeoutComboBox.Focus()
            Return Nothing
        End If
        'auto split
        If Integer.TryParse(Me.SplitSizeComboBox.Text, dummy) = False Then
            ' A split size is required only when auto split is on.
            If Me.AutoSplitCheckBox.Checked Then
                MessageBox.Show("Enter valid number.")
                Me.SplitSizeComboBox.Focus()
                Return Nothing
            Else
                ' With auto split off, unparsable text is replaced by the first item, "1", so the
                ' Integer.Parse below cannot throw and a disabled box cannot block saving.
                Me.SplitSizeComboBox.SelectedIndex = 0
            End If
        End If

        'make GoogledriveConnectionSetting
        Dim conSet As New GoogledriveConnectionSetting

        'name
        conSet.Name = Me.SettingNameTextBox.Text
        conSet.TargetUri = u
        conSet.CustomClientID = Me.CustomClientIDTextBox.Text.Trim()
        conSet.CustomClientSecret = Me.CustomClientSecretTextBox.Text.Trim()

        'Auth Info
        conSet.DontSave = Me.DontSaveCheckBox.Checked
        If conSet.DontSave Then
            ' With DontSave on, an empty pair is stored no matter what the boxes hold.
            conSet.SetUserPass("", "")
        Else
            conSet.SetUserPass(Me.UserNameTextBox.Text, Me.PasswordTextBox.Text)
        End If
        ' Runs after SetUserPass, so it acts on either the empty pair or the box contents chosen
        ' just above.
        conSet.PersistAuthInfo()

        'Filename Normalize
        conSet.DownloadFilenameNormalization = CType([Enum].Parse(GetType(UCSNormalization), Me.DownloadFilenameNormalization2ComboBox.SelectedItem.ToString()), UCSNormalization)
        ' Assumes both normalization combos have a selection, which Load supplies from the stored
        ' values.
        conSet.UploadFilenameNormalization = CType([Enum].Parse(GetType(UCSNormalization), Me.UploadFilenameNormalization2ComboBox.SelectedItem.ToString()), UCSNormalization)

        'Advanced

        conSet.DontUseTrashBox = Me.CheckBoxDontTrash.Checked()
        conSet.UseProperty = Me.CheckBoxUseProp.Checked()
        conSet.DontCheckHash = Me.CheckBoxDontCheckHash.Checked()
        conSet.DontRequestGzip = Not Me.CheckBoxZip.Checked
        conSet.DontRequestDeflate = Not Me.CheckBoxDeflate.Checked
        conSet.DontRequestBrotli = Not Me.CheckBoxBrotli.Checked

        'Proxy
        Dim u2 As Uri = Nothing
        ' Starts empty so the variable is always an array, though only the Specify branch stores
        ' it.
        Dim bypassList() As String = New String() {}
        If Me.SpecifyProxyRadio.Checked Then
            ' The proxy fields are checked only when Specify is chosen, and for the other choices
            ' they are ignored.
            If Uri.TryCreate(Me.ProxyURITextBox.Text, UriKind.Absolute, u2) = False Then
                MessageBox.Show("Enter valid Proxy URI.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End If
            'http or https only
            If u2.Scheme <> Uri.UriSchemeHttp AndAlso u2.Scheme <> Uri.UriSchemeHttps Then
                MessageBox.Show("Enter valid Proxy URI." + Environment.NewLine + "Only http and https are supported.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End If
            'scheme://host:port only
            If u2.UserInfo.Length > 0 OrElse u2.PathAndQuery.Length > 1 OrElse u2.Fragment.Length > 0 Then
                MessageBox.Show("Enter valid URI." + Environment.NewLine + _
                                "userinfo, path, query, or fragment are not supported.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End If
            ' The WebProxy is built only to test the input and is not kept. The inner catches
            ' return first with their own messages, and any other exception from this block counts
            ' as a bad proxy URI.
            Try
                Dim proxy As New WebProxy(u2)
                Try
                    bypassList = Me.ProxyBypassListTextBox.Text.Split(New Char() {" "c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                    ' WebProxy treats bypass entries as regular expressions, so a pattern that
                    ' does not compile throws and is reported here.
                    proxy.BypassList = bypassList
                Catch ex As Exception

                    MessageBox.Show("Enter valid Proxy Bypass list.")
                    Me.ProxyBypassListTextBox.Focus()
                    Return Nothing
                End Try
                If Me.ProxyUseDefaultCredential.Checked = False Then
                    Try
                        Dim pos As Integer = Me.ProxyUsernameTextBox.Text.IndexOf("\")
                        Dim nc As NetworkCredential
                        If pos >= 0 Then
                            nc = New NetworkCredential(Me.ProxyUsernameTextBox.Text.Substring(pos + 1), Me.ProxyPasswordTextBox.Text, Me.ProxyUsernameTextBox.Text.Substring(0, pos))
                        Else
                            nc = New NetworkCredential(Me.ProxyUsernameTextBox.Text, Me.ProxyPasswordTextBox.Text)
                        End If
                        proxy.Credentials = nc
                    Catch ex As Exception
                        MessageBox.Show("Enter valid Proxy username and password.")
                        Me.ProxyUsernameTextBox.Focus()
                        Return Nothing
                    End Try
                End If
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy URI.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End Try
        End If
        ' Exactly one radio is checked. Proxy details go into conSet only for Specify.
        If Me.DefaultProxyRadio.Checked Then
            conSet.Proxy = ProxyType.Default
        ElseIf Me.SpecifyProxyRadio.Checked Then
            conSet.Proxy = ProxyType.Specify
            ' u2 here is the URI that passed every check above, because Specify failures have
            ' already returned.
            conSet.ProxyUri = u2
            conSet.ProxyByPassList = bypassList
            conSet.ProxyByPassLocal = Me.ProxyBypassLocalCheckBox.Checked()
            conSet.ProxyUseDefaultCredential = Me.ProxyUseDefaultCredential.Checked()
            conSet.ProxyUserName = Me.ProxyUsernameTextBox.Text
            conSet.ProxyPassword = Me.ProxyPasswordTextBox.Text
        Else
            conSet.Proxy = ProxyType.NoProxy
        End If

        'Timeout
        conSet.ConnectTimeout = Integer.Parse(Me.ConnectionTimeoutComboBox.Text) * 1000
        ' Whole seconds become milliseconds, so "30" gives 30000. The earlier range check means
        ' neither Parse nor the multiplication can fail.
        conSet.ReadWriteTimeout = Integer.Parse(Me.StreamTimeoutComboBox.Text) * 1000

        'Encryption Tab
        conSet.UseEncryption = Me.EncryptionCheck.Checked
        conSet.EncryptionKey = Me.EncryptKeyTextBox.Text

        'Automatic Split/Combine
        conSet.AutoSplit = Me.AutoSplitCheckBox.Checked
        ' Parses safely because either the check above passed or the box was reset to "1".
        conSet.SplitSizeMB = Integer.Parse(Me.SplitSizeComboBox.Text)


        'Escape String
        conSet.EscapeString = Me.ComboBoxEscapeString.Text

        'Hide Unencrypted File/Directory
        conSet.HideUnencryptedFile = Me.HideUnencFileCheckBox.Checked
        conSet.HideUnencryptedDirectory = Me.HideUnencDirCheckBox.Checked

        ' Any member not assigned above keeps the value a new GoogledriveConnectionSetting starts
        ' with.
        Return conSet
    End Function

    ''' <summary>
    ''' Recomputes only Enabled flags from the current control state and never changes control
    ''' values, so callers can run it any number of times.
    ''' </summary>
    Public Sub UpdateEnabled()
        Me.DontSaveCheckBox.Enabled = True
        If Me.DontSaveCheckBox.Checked() Then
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

        ' The proxy detail controls are live only for Specify, and the user name and password are
        ' further disabled when default credentials are chosen.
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

        'Encryption
        Me.EncryptKeyTextBox.Enabled = Me.EncryptionCheck.Checked
        Me.SplitSizeComboBox.Enabled = Me.AutoSplitCheckBox.Checked
        ' The escape string matters when encryption or auto split is on, so it is enabled if
        ' either one is checked.
        Me.ComboBoxEscapeString.Enabled = (Me.EncryptionCheck.Checked OrElse Me.AutoSplitCheckBox.Checked)
        Me.HideUnencFileCheckBox.Enabled = Me.EncryptionCheck.Checked
        Me.HideUnencDirCheckBox.Enabled = Me.EncryptionCheck.Checked
        'url
        Dim u As Uri = Nothing
        ' OK needs a parsable absolute URI and a non-empty name, while Test needs only the URI.
        ' Scheme and host checks happen later in MakeSetting.
        If Uri.TryCreate(Me.URITextBox.Text, UriKind.Absolute, u) = False Then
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

    Private Sub ButtonAuth_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAuth.Click
        'Get Setting
        Dim conSet As GoogledriveConnectionSetting = Me.MakeSetting()
        If conSet Is Nothing Then
            Return
        End If

        'DO Auth
        Try
            ' Only a True result copies the obtained user name and password into the boxes, and
            ' False leaves them as they were. Any exception is shown with its full text.
            If conSet.DoAuthorization(Me, conSet.TargetUri, False) Then
                Me.UserNameTextBox.Text = conSet.UserName
                Me.PasswordTextBox.Text = conSet.Password
            End If
        Catch ex As Exception
            MessageBox.Show("Authorization Fail" + Environment.NewLine + ex.ToString)
        End Try
        'update
        Me.UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Only empties the boxes. Saved credentials change when OK builds the setting from these
    ''' now-empty boxes.
    ''' </summary>
    Private Sub ButtonClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonClear.Click
        Me.UserNameTextBox.Text = ""
        Me.PasswordTextBox.Text = ""
        Me.UpdateEnabled()
    End Sub

End Class
