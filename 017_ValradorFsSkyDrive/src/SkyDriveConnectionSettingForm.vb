' Provides a modal dialog that edits one SkyDrive connection setting. The caller puts a
' SkyDriveConnectionSetting in Tag, and Load copies it into the controls. While the user edits,
' the change handlers call UpdateEnabled to switch dependent controls on and off. The OK, Test and
' Auth buttons all call MakeSetting, which validates the inputs in a fixed order and builds a new
' setting object. Only OK writes that object back to Tag and closes the dialog with
' DialogResult.OK.
Imports System.Windows.Forms

Public Class SkyDriveConnectionSettingForm
    ''' <summary>
    ''' Tag must already hold a setting before the form loads, because currentSetting is used
    ''' without a null check. The combo item lists are filled before any Text or SelectedItem is
    ''' assigned, so those assignments can match an existing item.
    ''' </summary>
    Private Sub ConnectionSettingForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = SkyDriveConnectionSetting.GetDefaultFavicon

        ' The enum member names become the combo items, and the enum-value ToString calls below
        ' select an item by that same name.
        Dim filenamecharset2 = System.Enum.GetNames(GetType(UCSNormalization))
        Me.DownloadFilenameNormalization2ComboBox.Items.AddRange(filenamecharset2)

        Me.UploadFilenameNormalization2ComboBox.Items.AddRange(filenamecharset2)

        ' Timeouts are entered in seconds but stored in milliseconds, so Load divides by 1000 and
        ' MakeSetting multiplies by 1000.
        Dim timeoutlist = New String() {"1", "2", "5", "10", "20", "30", "60", "120", "300", "600", "1800"}
        Me.ConnectionTimeoutComboBox.Items.AddRange(timeoutlist)
        Me.StreamTimeoutComboBox.Items.AddRange(timeoutlist)

        ' Split sizes are offered in megabytes and map directly to SplitSizeMB.
        Me.SplitSizeComboBox.Items.AddRange(New String() {"1", "2", "5", "10", "20", "50", "100", "200", "500"})

        Dim currentSetting = Me.Setting

        Me.SettingNameTextBox.Text = currentSetting.Name

        ' With no stored target, the URI box is pre-filled with the bare scheme plus ":/" so the
        ' user only has to add a path.
        If currentSetting.TargetUri Is Nothing Then
            Me.URITextBox.Text = SkyDriveFs.Scheme + ":/"
        Else
            Me.URITextBox.Text = currentSetting.TargetUri.ToString()
        End If

        Me.DontSaveCheckBox.Checked = currentSetting.DontSave
        ' Stored credentials are shown only when saving is allowed; with DontSave on, the user and
        ' password boxes stay empty.
        If Me.DontSaveCheckBox.Checked = False Then
            Me.UserNameTextBox.Text = currentSetting.PersistUserName
            Me.PasswordTextBox.Text = currentSetting.PersistPassword
        End If

        ' The / operator is floating-point division, so 30000 shows as "30" but 1500 shows as
        ' "1.5". MakeSetting's integer parse rejects "1.5", so such a value must be edited before
        ' the dialog will accept it.
        Me.ConnectionTimeoutComboBox.Text = (currentSetting.ConnectTimeout / 1000).ToString
        Me.StreamTimeoutComboBox.Text = (currentSetting.ReadWriteTimeout / 1000).ToString

        Me.DownloadFilenameNormalization2ComboBox.SelectedItem = currentSetting.DownloadFilenameNormalization.ToString()
        Me.UploadFilenameNormalization2ComboBox.SelectedItem = currentSetting.UploadFilenameNormalization.ToString()

        Me.CheckBoxAddDummyExt.Checked = currentSetting.AddDummyExtension
        Me.CheckBoxLongFileNameResumeUploadWorkaround.Checked = currentSetting.LongFileNameResumeUploadWorkaround
        Me.CheckBoxDontCheckHash.Checked = currentSetting.DontCheckHash
        ' The compression checkboxes show the inverse of the stored Dont* flags, and MakeSetting
        ' inverts them again when saving.
        Me.CheckBoxDeflate.Checked = Not currentSetting.DontRequestDeflate
        Me.CheckBoxZip.Checked = Not currentSetting.DontRequestGzip
        Me.CheckBoxBrotli.Checked = Not currentSetting.DontRequestBrotli

        Select Case currentSetting.Proxy
            Case ProxyType.Specify
                Me.SpecifyProxyRadio.Checked = True
                ' In the Specify case ProxyUri is read without a null check, so a Specify setting
                ' is expected to carry a proxy URI.
                Me.ProxyURITextBox.Text = currentSetting.ProxyUri.ToString

                ' The bypass entries are joined with "; ", which MakeSetting's split on space,
                ' comma and semicolon turns back into the same entries. For example, "a; b" yields
                ' "a" and "b" once the empty pieces are dropped.
                Me.ProxyBypassListTextBox.Text = String.Join("; ", currentSetting.ProxyByPassList)
                Me.ProxyBypassLocalCheckBox.Checked = currentSetting.ProxyByPassLocal

                Me.ProxyUseDefaultCredential.Checked = currentSetting.ProxyUseDefaultCredential
                Me.ProxyUsernameTextBox.Text = currentSetting.ProxyUserName
                Me.ProxyPasswordTextBox.Text = currentSetting.ProxyPassword

            Case ProxyType.NoProxy
                Me.NoProxyRadio.Checked = True

            ' Any proxy value other than Specify or NoProxy selects the default-proxy radio.
            Case Else
                Me.DefaultProxyRadio.Checked = True

        End Select


        Me.EncryptionCheck.Checked = currentSetting.UseEncryption
        Me.EncryptKeyTextBox.Text = currentSetting.EncryptionKey

        Me.AutoSplitCheckBox.Checked = currentSetting.AutoSplit
        Me.SplitSizeComboBox.Text = currentSetting.SplitSizeMB.ToString

        Me.ComboBoxEscapeString.Text = currentSetting.EscapeString
        Me.HideUnencFileCheckBox.Checked = currentSetting.HideUnencryptedFile
        Me.HideUnencDirCheckBox.Checked = currentSetting.HideUnencryptedDirectory

        ' The Text assignments above have already raised TextChanged, but this final call makes
        ' sure the enabled states match the fully loaded values.
        Me.UpdateEnabled()
    End Sub
    Private Sub TextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
                                                                                       UserNameTextBox.TextChanged, PasswordTextBox.TextChanged, SettingNameTextBox.TextChanged
        Me.UpdateEnabled()
    End Sub
    ''' <summary>
    ''' This field is shared by URITextBox_TextChanged and MakeSetting. MakeSetting parses the text
    ''' again itself, so it never relies on the value left here by the handler.
    ''' </summary>
    Dim targeturi As Uri
    Private Sub URITextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles URITextBox.TextChanged
        If Not Uri.TryCreate(Me.URITextBox.Text, UriKind.Absolute, targeturi) Then
            targeturi = Nothing
        End If

        Me.UpdateEnabled()
    End Sub

    Private Sub CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DontSaveCheckBox.CheckedChanged, _
                                                                                        EncryptionCheck.CheckedChanged, NoProxyRadio.CheckedChanged, SpecifyProxyRadio.CheckedChanged, DefaultProxyRadio.CheckedChanged, _
                                                                                        AutoSplitCheckBox.CheckedChanged, ProxyUseDefaultCredential.CheckedChanged

        Me.UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Test builds a setting from the current inputs without touching Tag, so testing never commits
    ''' changes. A validation failure has already shown its message, so the handler just returns.
    ''' </summary>
    Private Sub TestButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestButton.Click
        Dim newSetting = Me.MakeSetting()
        If newSetting Is Nothing Then
            Exit Sub
        End If

        Using testform As New SkyDriveConnectionTestForm
            testform.Setting = newSetting
            testform.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' When validation fails, DialogResult stays unset and the dialog remains open for correction.
    ''' On success, the new setting replaces the one in Tag, and setting DialogResult closes the
    ''' modal form.
    ''' </summary>
    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click

        Dim newSetting = Me.MakeSetting()
        If newSetting Is Nothing Then
            Exit Sub
        End If

        Me.Tag = newSetting
        Me.DialogResult = Windows.Forms.DialogResult.OK

    End Sub
    ''' <summary>
    ''' Tag carries both the setting passed in and the result passed out of the dialog.
    ''' </summary>
    Private ReadOnly Property Setting() As SkyDriveConnectionSetting
        Get
            Return CType(Me.Tag, SkyDriveConnectionSetting)
        End Get
    End Property
    ''' <summary>
    ''' Checks run in order, and the first failure shows a message, focuses the offending control
    ''' and returns Nothing. A setting object is created only after the target URI, both timeouts
    ''' and the split size pass; the proxy fields are validated after it exists but before it is
    ''' returned.
    ''' </summary>
    Private Function MakeSetting() As SkyDriveConnectionSetting
        If Not Uri.TryCreate(Me.URITextBox.Text, UriKind.Absolute, targeturi) Then
            targeturi = Nothing
            MessageBox.Show("Enter valid URI.")
            Me.URITextBox.Focus()
            Return Nothing
        End If

        ' The scheme must equal either SkyDriveFs.Scheme or SkyDriveFs.SchemeSkyDrive.
        If targeturi.Scheme <> SkyDriveFs.Scheme AndAlso targeturi.Scheme <> SkyDriveFs.SchemeSkyDrive Then
            MessageBox.Show("Unsupported scheme")
            Me.URITextBox.Focus()
            Return Nothing
        End If

        ' Only a path may follow the scheme. Any host, user info, query or fragment is rejected,
        ' so a URI with a host part fails here even if its scheme matches.
        If targeturi.UserInfo.Length > 0 OrElse targeturi.Host.Length > 0 OrElse targeturi.Query.Length > 0 OrElse targeturi.Fragment.Length > 0 Then
            MessageBox.Show("Enter valid URI." & vbCrLf & "host, userinfo, query, or fragment are not supported on this scheme.")
            Me.URITextBox.Focus()
            Return Nothing
        End If

        Dim value As Integer
        ' The upper limit is Integer.MaxValue \ 1000 = 2147483, so the later multiply gives at
        ' most 2147483000 and cannot overflow an Integer.
        If Not Integer.TryParse(Me.ConnectionTimeoutComboBox.Text, value) OrElse value < 0 OrElse value > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            Me.ConnectionTimeoutComboBox.Focus()
            Return Nothing
        End If

        If Not Integer.TryParse(Me.StreamTimeoutComboBox.Text, value) OrElse value < 0 OrElse value > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            Me.StreamTimeoutComboBox.Focus()
            Return Nothing
        End If

        ' When auto split is off, unparsable text is replaced by the first item, "1", so the
        ' Integer.Parse for SplitSizeMB further down cannot throw. When auto split is on, the text
        ' must parse.
        If Not Integer.TryParse(Me.SplitSizeComboBox.Text, value) Then
            If Me.AutoSplitCheckBox.Checked Then
                MessageBox.Show("Enter valid number.")
                Me.SplitSizeComboBox.Focus()
                Return Nothing
            Else
                Me.SplitSizeComboBox.SelectedIndex = 0
            End If
        End If

        '' entries are validated
        Dim newSetting = New SkyDriveConnectionSetting

        newSetting.Name = Me.SettingNameTextBox.Text

        newSetting.TargetUri = targeturi

        ' Auth
        newSetting.DontSave = Me.DontSaveCheckBox.Checked
        ' With DontSave checked, empty credentials are set before PersistAuthInfo, so no user name
        ' or password is persisted.
        If newSetting.DontSave Then
            newSetting.SetUserPass("", "")
        Else
            newSetting.SetUserPass(Me.UserNameTextBox.Text, Me.PasswordTextBox.Text)
        End If
        newSetting.PersistAuthInfo()


        ' Encoding
        newSetting.DownloadFilenameNormalization = CType([Enum].Parse(GetType(UCSNormalization), Me.DownloadFilenameNormalization2ComboBox.SelectedItem.ToString()), UCSNormalization)
        newSetting.UploadFilenameNormalization = CType([Enum].Parse(GetType(UCSNormalization), Me.UploadFilenameNormalization2ComboBox.SelectedItem.ToString()), UCSNormalization)

        ' Advanced
        newSetting.AddDummyExtension = Me.CheckBoxAddDummyExt.Checked
        newSetting.LongFileNameResumeUploadWorkaround = Me.CheckBoxLongFileNameResumeUploadWorkaround.Checked
        newSetting.DontCheckHash = Me.CheckBoxDontCheckHash.Checked
        newSetting.DontRequestGzip = Not Me.CheckBoxZip.Checked
        newSetting.DontRequestDeflate = Not Me.CheckBoxDeflate.Checked
        newSetting.DontRequestBrotli = Not Me.CheckBoxBrotli.Checked

        ' Proxy
        Dim proxyuri As Uri = Nothing
        Dim proxybypasslist = New String() {}

        If Me.SpecifyProxyRadio.Checked Then
            '' validate proxy uri
            If Not Uri.TryCreate(Me.ProxyURITextBox.Text, UriKind.Absolute, proxyuri) Then
                MessageBox.Show("Enter valid Proxy URI.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End If

            If proxyuri.Scheme <> Uri.UriSchemeHttp AndAlso proxyuri.Scheme <> Uri.UriSchemeHttps Then
                MessageBox.Show("Enter valid Proxy URI." & vbCrLf & "Only http and https are supported.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End If

            If proxyuri.UserInfo.Length > 0 OrElse proxyuri.PathAndQuery.Length > 1 OrElse proxyuri.Fragment.Length > 0 Then
                MessageBox.Show("Enter valid URI." & vbCrLf & "userinfo, path, query, or fragment are not supported.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End If


            ' This WebProxy, together with the bypass list and credential assigned to it below,
            ' only tests that the values are accepted. It is not stored; the setting keeps the
            ' separate Proxy* fields instead.
            Dim proxy As System.Net.WebProxy
            Try
                proxy = New System.Net.WebProxy(proxyuri)
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy URI.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End Try

            Try
                ' Entries are separated by spaces, commas or semicolons. BypassList treats each entry as a
                ' regular expression and throws on an invalid one, which the Catch reports.
                proxybypasslist = Me.ProxyBypassListTextBox.Text.Split(New Char() {" "c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                proxy.BypassList = proxybypasslist
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy Bypass list.")
                Me.ProxyBypassListTextBox.Focus()
                Return Nothing
            End Try

            If Not Me.ProxyUseDefaultCredential.Checked Then
                Try
                    ' A backslash splits the entry into a domain and a user at its first
                    ' occurrence. For example, "corp\alice" gives domain "corp" and user "alice",
                    ' while a name without a backslash is used whole with no domain.
                    Dim index = Me.ProxyUsernameTextBox.Text.IndexOf("\")
                    Dim cred As System.Net.NetworkCredential
                    If index >= 0 Then
                        cred = New System.Net.NetworkCredential(Me.ProxyUsernameTextBox.Text.Substring(index + 1), Me.ProxyPasswordTextBox.Text, Me.ProxyUsernameTextBox.Text.Substring(0, index))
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

        ' The radios are checked in priority order; when neither Default nor Specify is checked,
        ' NoProxy is stored.
        If Me.DefaultProxyRadio.Checked Then
            newSetting.Proxy = ProxyType.Default

        ElseIf Me.SpecifyProxyRadio.Checked Then
            newSetting.Proxy = ProxyType.Specify
            newSetting.ProxyUri = proxyuri
            newSetting.ProxyByPassList = proxybypasslist
            newSetting.ProxyByPassLocal = Me.ProxyBypassLocalCheckBox.Checked
            newSetting.ProxyUseDefaultCredential = Me.ProxyUseDefaultCredential.Checked
            newSetting.ProxyUserName = Me.ProxyUsernameTextBox.Text
            newSetting.ProxyPassword = Me.ProxyPasswordTextBox.Text

        Else
            newSetting.Proxy = ProxyType.NoProxy
        End If

        ' Timeout
        newSetting.ConnectTimeout = Integer.Parse(Me.ConnectionTimeoutComboBox.Text) * 1000
        newSetting.ReadWriteTimeout = Integer.Parse(Me.StreamTimeoutComboBox.Text) * 1000

        ' Special
        newSetting.UseEncryption = Me.EncryptionCheck.Checked
        newSetting.EncryptionKey = Me.EncryptKeyTextBox.Text
        newSetting.AutoSplit = Me.AutoSplitCheckBox.Checked
        ' This value is safe to parse because of the earlier check or reset of SplitSizeComboBox.
        newSetting.SplitSizeMB = Integer.Parse(Me.SplitSizeComboBox.Text)
        newSetting.EscapeString = Me.ComboBoxEscapeString.Text
        newSetting.HideUnencryptedFile = Me.HideUnencFileCheckBox.Checked
        newSetting.HideUnencryptedDirectory = Me.HideUnencDirCheckBox.Checked

        Return newSetting
    End Function

    ''' <summary>
    ''' Recomputes every dependent control's Enabled state from the current inputs, so it can be
    ''' called after any change without relying on earlier state.
    ''' </summary>
    Public Sub UpdateEnabled()
        Me.DontSaveCheckBox.Enabled = True
        If Me.DontSaveCheckBox.Checked Then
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

            ' The proxy user and password are editable only for a specified proxy that does not
            ' use default credentials.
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

        ' The escape string applies to both encryption and auto split, so its box is enabled if
        ' either option is on. The hide options apply to encryption only.
        Me.ComboBoxEscapeString.Enabled = (Me.EncryptionCheck.Checked OrElse Me.AutoSplitCheckBox.Checked)
        Me.HideUnencFileCheckBox.Enabled = Me.EncryptionCheck.Checked
        Me.HideUnencDirCheckBox.Enabled = Me.EncryptionCheck.Checked

        ' This is a lighter check than MakeSetting's. OK needs a parsable absolute URI and a
        ' non-empty name, while Test needs only the URI; scheme and URI parts are checked when
        ' either button is clicked.
        Dim parsedUri As Uri = Nothing
        If Not Uri.TryCreate(Me.URITextBox.Text, UriKind.Absolute, parsedUri) Then
            Me.OKButton.Enabled = False
            Me.TestButton.Enabled = False
        Else
            If Me.SettingNameTextBox.Text.Length > 0 Then
                Me.OKButton.Enabled = True
            Else
                Me.OKButton.Enabled = False
            End If

            Me.TestButton.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Authorization runs on a setting built from the current inputs, with this form passed as the
    ''' owner. On success, the user name and password it obtained are copied back into the text
    ''' boxes, and any exception is shown instead of being allowed to propagate.
    ''' </summary>
    Private Sub ButtonAuth_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAuth.Click

        Dim newSetting = Me.MakeSetting()
        If newSetting Is Nothing Then
            Exit Sub
        End If

        Try
            If newSetting.DoAuthorization(Me, newSetting.TargetUri, False) Then
                Me.UserNameTextBox.Text = newSetting.UserName
                Me.PasswordTextBox.Text = newSetting.Password
            End If
        Catch ex As Exception
            MessageBox.Show("Authorization Fail" + vbCrLf + ex.ToString)
        End Try

        Me.UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Clearing the boxes does not change any stored setting; the empty values take effect only
    ''' when a new setting is built from the form.
    ''' </summary>
    Private Sub ButtonClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonClear.Click
        Me.UserNameTextBox.Text = ""
        Me.PasswordTextBox.Text = ""

        Me.UpdateEnabled()
    End Sub

End Class
