' Edits an FtpConnectionSetting that the caller puts in the form's Tag, and returns a newly built
' setting through the same Tag. Load fills the combo boxes with encoding names, normalization enum
' names and common numbers, then copies the setting's values into the controls. Every change to a
' checkbox, radio button, name or URI calls UpdateEnabled, which keeps dependent controls enabled
' or disabled to match. MakeSetting checks the controls in a fixed order and builds the result; OK
' stores it and Test hands it to a test dialog. Client certificates are kept as thumbprints in
' certlist and looked up in the current user's personal store for display.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Text
Imports System.Windows.Forms
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports Valrador.Fs

''' <summary>
''' Form for FtpConnectionSetting
''' </summary>
Public Class FtpConnectionSettingForm

    ''' <summary>
    ''' The caller must set Tag to an FtpConnectionSetting before the form loads; after OK, Tag
    ''' holds the replacement built by MakeSetting instead.
    ''' </summary>
    Private ReadOnly Property Setting() As FtpConnectionSetting
        Get
            Return DirectCast(Me.Tag, FtpConnectionSetting)
        End Get
    End Property

    Private Sub ConnectionSettingForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = FtpConnectionSetting.GetDefaultFavicon

        Dim encodingNamesSource As New List(Of String)
        For Each ei As System.Text.EncodingInfo In System.Text.Encoding.GetEncodings
            encodingNamesSource.Add(ei.Name)
        Next
        ' Copied into a plain array so that the same names can be given to all three encoding
        ' combo boxes through AddRange.
        Dim encodingNames(encodingNamesSource.Count() - 1) As String
        encodingNamesSource.CopyTo(encodingNames)

        Me.ControlConEncodingComboBox.Items.AddRange(encodingNames)
        Me.DataConEncodingCombobox.Items.AddRange(encodingNames)
        Me.CredentialEncoding2Combobox.Items.AddRange(encodingNames)

        ' Enum names are listed so that the selected text can be turned back into a value with
        ' Enum.Parse in MakeSetting.
        DownloadFilenameNormalization2ComboBox.Items.AddRange([Enum].GetNames(GetType(UCSNormalization)))
        UploadFilenameNormalization2ComboBox.Items.AddRange([Enum].GetNames(GetType(UCSNormalization)))

        ' Timeout values are in seconds, while the setting stores milliseconds; the conversion
        ' happens here on load and again in MakeSetting.
        Dim commonSeconds As String() = New String() {"1", "2", "5", "10", "20", "30", "60", "120", "300", "600", "1800"}
        Me.ConnectionTimeoutComboBox.Items.AddRange(commonSeconds)
        Me.StreamTimeoutComboBox.Items.AddRange(commonSeconds)

        SplitSizeComboBox.Items.AddRange(New String() {"1", "2", "5", "10", "20", "50", "100", "200", "500"})

        Dim setting As FtpConnectionSetting = Me.Setting

        Me.SettingNameTextBox.Text = setting.Name

        If setting.TargetUri Is Nothing Then
            Me.URITextBox.Text = "ftp://"
        Else
            Me.URITextBox.Text = setting.TargetUri.ToString()
        End If

        Me.DontSaveCheckBox.Checked = setting.DontSave
        ' Stored credentials are shown only when the setting is saved with them.
        If Not Me.DontSaveCheckBox.Checked Then
            UserNameTextBox.Text = setting.PersistUserName
            PasswordTextBox.Text = setting.PersistPassword
        End If


        ' Text is set instead of SelectedItem, so an encoding name that is not in the list is
        ' still displayed.
        Me.ControlConEncodingComboBox.Text = setting.ControlConnectionEncoding
        Me.DataConEncodingCombobox.Text = setting.DataConnectionEncoding
        Me.CredentialEncoding2Combobox.Text = setting.CredentialEncoding
        ' ToString of the enum value gives the same name that was added to the list, so the match
        ' selects the right entry.
        Me.DownloadFilenameNormalization2ComboBox.SelectedItem = setting.DownloadFilenameNormalization.ToString
        Me.UploadFilenameNormalization2ComboBox.SelectedItem = setting.UploadFilenameNormalization.ToString
        Me.SendOptsUtf8OnCheckBox.Checked = setting.SendOptsUtf8On
        Me.DontNegoiateUTF8Checkbox.Checked = setting.DontNegotiateUTF8

        Me.UsePassiveCheckBox.Checked = setting.UsePassive
        Me.UseModeZCheckBox.Checked = setting.UseModeZ

        ' certlist holds thumbprint strings, not certificate objects.
        certlist.AddRange(setting.ClientCertificates.ToArray)
        UpdateClientcertListBox()

        ' Proxy details are loaded only for Specify; NoProxy and every other value select one
        ' radio button and leave the proxy fields empty.
        Select Case setting.Proxy
            Case ProxyType.Specify
                Me.SpecifyProxyRadio.Checked = True
                Me.ProxyURITextBox.Text = setting.ProxyUri.ToString()
                ' Joined with ", " so that the split on spaces and commas in MakeSetting gives
                ' back the same entries.
                ProxyBypassListTextBox.Text = String.Join(", ", setting.ProxyByPassList)
                ProxyBypassLocalCheckBox.Checked = setting.ProxyByPassLocal
                ProxyUseDefaultCredential.Checked = setting.ProxyUseDefaultCredential
                ProxyUsernameTextBox.Text = setting.ProxyUserName
                ProxyPasswordTextBox.Text = setting.ProxyPassword
            Case ProxyType.NoProxy
                Me.NoProxyRadio.Checked = True
            Case Else
                Me.DefaultProxyRadio.Checked = True
        End Select


        ' Milliseconds are shown as seconds, for example 30000 becomes "30".
        ConnectionTimeoutComboBox.Text = (setting.ConnectTimeout / 1000).ToString
        StreamTimeoutComboBox.Text = (setting.ReadWriteTimeout / 1000).ToString

        EncryptionCheck.Checked = setting.UseEncryption
        EncryptKeyTextBox.Text = setting.EncryptionKey

        AutoSplitCheckBox.Checked = setting.AutoSplit
        SplitSizeComboBox.Text = setting.SplitSizeMB.ToString

        ComboBoxEscapeString.Text = setting.EscapeString
        HideUnencFileCheckBox.Checked = setting.HideUnencryptedFile
        HideUnencDirCheckBox.Checked = setting.HideUnencryptedDirectory

        ' Runs after all values are loaded, so the enabled state matches the loaded checkboxes and
        ' radio buttons.
        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' The name and the URI both decide whether OK and Test are enabled.
    ''' </summary>
    Private Sub SettingNameTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SettingNameTextBox.TextChanged, URITextBox.TextChanged
        UpdateEnabled()
    End Sub

    Private Sub CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DontSaveCheckBox.CheckedChanged, ProxyUseDefaultCredential.CheckedChanged, NoProxyRadio.CheckedChanged, DefaultProxyRadio.CheckedChanged, SpecifyProxyRadio.CheckedChanged, EncryptionCheck.CheckedChanged, AutoSplitCheckBox.CheckedChanged
        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' The setting is built with full validation. The typed URI, username and password are passed
    ''' separately because the setting has its user and password blanked when DontSave is checked.
    ''' </summary>
    Private Sub TestButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TestButton.Click
        Dim setting As FtpConnectionSetting = MakeSetting()
        If setting Is Nothing Then
            Return
        End If

        Using formx As New FtpConnectionTestForm()

            formx.TargetUri = URITextBox.Text
            formx.Username = UserNameTextBox.Text
            formx.Password = PasswordTextBox.Text

            formx.Setting = setting

            formx.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' A new object replaces the Tag instead of changing the original, so the caller's setting
    ''' stays as it was if the dialog is cancelled. Setting DialogResult closes the modal form.
    ''' </summary>
    Private Sub OKButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Dim setting As FtpConnectionSetting = MakeSetting()
        If setting Is Nothing Then
            Return
        End If

        Me.Tag = setting
        Me.DialogResult = DialogResult.OK
    End Sub


    ''' <summary>
    ''' Checks each input in order. At the first failure it shows a message, focuses the control at
    ''' fault and returns Nothing, so callers get either a complete setting or nothing.
    ''' </summary>
    Private Function MakeSetting() As FtpConnectionSetting
        Dim uri As Uri = Nothing
        If Not Uri.TryCreate(URITextBox.Text, UriKind.Absolute, uri) Then
            uri = Nothing
            MessageBox.Show("Enter valid URI.")
            URITextBox.Focus()
            Return Nothing
        End If
        ' Only ftp and the scheme registered by FtpsUriParser are accepted.
        If uri.Scheme <> Uri.UriSchemeFtp AndAlso uri.Scheme <> FtpsUriParser.Scheme Then
            MessageBox.Show("Unsupported scheme")
            URITextBox.Focus()
            Return Nothing
        End If
        ' Credentials must come from the text boxes, so user info embedded in the URI is rejected,
        ' along with any query or fragment.
        If uri.UserInfo.Length > 0 OrElse uri.Query.Length > 0 OrElse uri.Fragment.Length > 0 Then
            MessageBox.Show("Enter valid URI." + System.Environment.NewLine + _
            "userinfo, query, or fragment are not supported on this scheme.")
            URITextBox.Focus()
            Return Nothing
        End If

        Dim tmpInt As Integer
        ' The upper limit keeps the later multiplication by 1000 within Integer. For example,
        ' 2147483 * 1000 = 2147483000, which still fits.
        If Not Integer.TryParse(ConnectionTimeoutComboBox.Text, tmpInt) OrElse tmpInt < 0 OrElse tmpInt > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            ConnectionTimeoutComboBox.Focus()
            Return Nothing
        End If
        If Not Integer.TryParse(StreamTimeoutComboBox.Text, tmpInt) OrElse tmpInt < 0 OrElse tmpInt > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            StreamTimeoutComboBox.Focus()
            Return Nothing
        End If

        ' A split size is required only when auto split is on. Otherwise the first item ("1") is
        ' selected, so the Integer.Parse further down cannot fail.
        If Not Integer.TryParse(SplitSizeComboBox.Text, tmpInt) Then
            If AutoSplitCheckBox.Checked Then
                MessageBox.Show("Enter valid number.")
                SplitSizeComboBox.Focus()
                Return Nothing
            Else
                SplitSizeComboBox.SelectedIndex = 0
            End If
        End If

        Dim setting As New FtpConnectionSetting()

        setting.Name = SettingNameTextBox.Text

        setting.TargetUri = uri

        If setting.DontSave Then
        Else
            Try
                ' A name such as "corp\alice" is split at the first backslash into user "alice"
                ' and domain "corp"; NetworkCredential construction that throws is reported as
                ' invalid input.
                tmpInt = UserNameTextBox.Text.IndexOf("\")
                Dim nc As NetworkCredential
                If tmpInt >= 0 Then
                    nc = New NetworkCredential(UserNameTextBox.Text.Substring(tmpInt + 1), PasswordTextBox.Text, UserNameTextBox.Text.Substring(0, tmpInt))
                Else
                    nc = New NetworkCredential(UserNameTextBox.Text, PasswordTextBox.Text)
                End If
            Catch ex As Exception
                MessageBox.Show("Enter valid username and password.")
                UserNameTextBox.Focus()
                Return Nothing
            End Try
        End If

        ' When DontSave is checked, empty strings are stored as the username and password;
        ' PersistAuthInfo runs after either branch.
        setting.DontSave = DontSaveCheckBox.Checked
        If setting.DontSave Then
            setting.SetUserPass("", "")
        Else
            setting.SetUserPass(UserNameTextBox.Text, PasswordTextBox.Text)
        End If
        setting.PersistAuthInfo()

        ' Encoding.GetEncoding throws for a name it does not know, so each of the three trimmed
        ' names is tried before any of them is stored.
        Try
            Dim encing As System.Text.Encoding = System.Text.Encoding.GetEncoding(ControlConEncodingComboBox.Text.Trim())
        Catch ex As Exception
            MessageBox.Show("Enter valid encoding.")
            ControlConEncodingComboBox.Focus()
            Return Nothing
        End Try
        Try
            Dim encing As System.Text.Encoding = System.Text.Encoding.GetEncoding(DataConEncodingCombobox.Text.Trim())
        Catch ex As Exception
            MessageBox.Show("Enter valid encoding.")
            DataConEncodingCombobox.Focus()
            Return Nothing
        End Try
        Try
            Dim encing As System.Text.Encoding = System.Text.Encoding.GetEncoding(CredentialEncoding2Combobox.Text.Trim())
        Catch ex As Exception
            MessageBox.Show("Enter valid encoding.")
            CredentialEncoding2Combobox.Focus()
            Return Nothing
        End Try
        setting.ControlConnectionEncoding = ControlConEncodingComboBox.Text.Trim()
        setting.DataConnectionEncoding = DataConEncodingCombobox.Text.Trim()
        setting.CredentialEncoding = CredentialEncoding2Combobox.Text.Trim()

        ' SelectedItem holds one of the enum names that Load added or selected, which is what
        ' Enum.Parse expects.
        setting.DownloadFilenameNormalization = CType([Enum].Parse(GetType(UCSNormalization), DownloadFilenameNormalization2ComboBox.SelectedItem.ToString), UCSNormalization)
        setting.UploadFilenameNormalization = CType([Enum].Parse(GetType(UCSNormalization), UploadFilenameNormalization2ComboBox.SelectedItem.ToString), UCSNormalization)

        setting.DontNegotiateUTF8 = Me.DontNegoiateUTF8Checkbox.Checked
        setting.SendOptsUtf8On = Me.SendOptsUtf8OnCheckBox.Checked

        setting.UsePassive = UsePassiveCheckBox.Checked
        setting.UseModeZ = UseModeZCheckBox.Checked

        ' The new setting's certificate list is filled with a copy of the thumbprints currently in
        ' certlist.
        setting.ClientCertificates.Clear()
        setting.ClientCertificates.AddRange(Me.certlist.ToArray)

        ' These stay Nothing and empty unless Specify is selected; they are stored on the setting
        ' only in that case.
        Dim proxyUri As Uri = Nothing
        Dim proxyBypassList As String() = New String() {}
        If Me.SpecifyProxyRadio.Checked Then

            If Not Uri.TryCreate(ProxyURITextBox.Text, UriKind.Absolute, proxyUri) Then
                MessageBox.Show("Enter valid Proxy URI.")
                ProxyURITextBox.Focus()
                Return Nothing
            End If
            If proxyUri.Scheme <> Uri.UriSchemeHttp AndAlso proxyUri.Scheme <> Uri.UriSchemeHttps Then
                MessageBox.Show("Enter valid Proxy URI." + System.Environment.NewLine + "Only http and https are supported.")
                ProxyURITextBox.Focus()
                Return Nothing
            End If
            If proxyUri.UserInfo.Length > 0 OrElse proxyUri.PathAndQuery.Length > 1 OrElse proxyUri.Fragment.Length > 0 Then
                MessageBox.Show("Enter valid URI." + System.Environment.NewLine + "userinfo, path, query, or fragment are not supported.")
                ProxyURITextBox.Focus()
                Return Nothing
            End If


            ' A WebProxy is built so that the URI, the bypass list and the credentials are checked
            ' by the framework's own rules. Any exception is reported against the control that
            ' caused it.
            Dim proxy As WebProxy
            Try
                proxy = New WebProxy(proxyUri)

            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy URI.")
                ProxyURITextBox.Focus()
                Return Nothing
            End Try

            Try
                ' Entries are split on spaces and commas, for example "a.com, b.com" gives
                ' {"a.com", "b.com"}. WebProxy treats bypass entries as regular expressions, so an
                ' invalid pattern throws here.
                proxyBypassList = ProxyBypassListTextBox.Text.Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                proxy.BypassList = proxyBypassList
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy Bypass list.")
                ProxyBypassListTextBox.Focus()
                Return Nothing
            End Try

            If Not ProxyUseDefaultCredential.Checked Then
                Try
                    ' The same split at the first backslash as for the FTP username, applied to
                    ' the proxy account.
                    tmpInt = ProxyUsernameTextBox.Text.IndexOf("\")
                    Dim nc As NetworkCredential
                    If tmpInt >= 0 Then
                        nc = New NetworkCredential(ProxyUsernameTextBox.Text.Substring(tmpInt + 1), ProxyPasswordTextBox.Text, ProxyUsernameTextBox.Text.Substring(0, tmpInt))
                    Else
                        nc = New NetworkCredential(ProxyUsernameTextBox.Text, ProxyPasswordTextBox.Text)
                    End If

                    proxy.Credentials = nc
                Catch ex As Exception
                    MessageBox.Show("Enter valid Proxy username and password.")
                    ProxyUsernameTextBox.Focus()
                    Return Nothing
                End Try
            End If
        End If
        ' The radio buttons decide the proxy type. Proxy address, bypass and credential fields are
        ' copied only for Specify.
        If Me.DefaultProxyRadio.Checked Then
            setting.Proxy = ProxyType.Default
        ElseIf Me.SpecifyProxyRadio.Checked Then
            setting.Proxy = ProxyType.Specify
            setting.ProxyUri = proxyUri
            setting.ProxyByPassList = proxyBypassList
            setting.ProxyByPassLocal = Me.ProxyBypassLocalCheckBox.Checked
            setting.ProxyUseDefaultCredential = Me.ProxyUseDefaultCredential.Checked
            setting.ProxyUserName = Me.ProxyUsernameTextBox.Text
            setting.ProxyPassword = Me.ProxyPasswordTextBox.Text
        Else
            setting.Proxy = ProxyType.NoProxy
        End If

        ' Seconds become milliseconds, for example 30 becomes 30000. The parse cannot fail because
        ' the same text passed TryParse and the range check above.
        setting.ConnectTimeout = Integer.Parse(ConnectionTimeoutComboBox.Text) * 1000
        setting.ReadWriteTimeout = Integer.Parse(StreamTimeoutComboBox.Text) * 1000

        setting.UseEncryption = EncryptionCheck.Checked
        setting.EncryptionKey = EncryptKeyTextBox.Text

        setting.AutoSplit = AutoSplitCheckBox.Checked
        setting.SplitSizeMB = Integer.Parse(SplitSizeComboBox.Text)

        setting.EscapeString = ComboBoxEscapeString.Text
        setting.HideUnencryptedFile = HideUnencFileCheckBox.Checked
        setting.HideUnencryptedDirectory = HideUnencDirCheckBox.Checked

        Return setting
    End Function

    ''' <summary>
    ''' Recomputes the enabled state of every dependent control from the current checks and text, so
    ''' it can be called any number of times in any order.
    ''' </summary>
    Public Sub UpdateEnabled()
        DontSaveCheckBox.Enabled = True
        If DontSaveCheckBox.Checked Then
            UserNameTextBox.Enabled = False
            PasswordTextBox.Enabled = False
        Else
            UserNameTextBox.Enabled = True
            PasswordTextBox.Enabled = True
        End If

        ' Proxy fields are enabled only for Specify. The username and password are enabled only
        ' when default credentials are not used.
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

        Dim tmpuri As Uri = Nothing
        ' OK needs a valid absolute URI and a non-empty name, while Test needs only the URI. When
        ' the URI is invalid, the certificate button keeps its previous state.
        If Not Uri.TryCreate(URITextBox.Text, UriKind.Absolute, tmpuri) Then
            OKButton.Enabled = False
            TestButton.Enabled = False
        Else
            If SettingNameTextBox.Text.Length > 0 Then
                OKButton.Enabled = True
            Else
                OKButton.Enabled = False
            End If

            TestButton.Enabled = True

            ' Client certificates can be chosen only when the URI uses the scheme registered by
            ' FtpsUriParser.
            SelectClientCertButton.Enabled = (tmpuri.Scheme.ToLowerInvariant() = FtpsUriParser.Scheme)
        End If

        EncryptKeyTextBox.Enabled = EncryptionCheck.Checked
        SplitSizeComboBox.Enabled = AutoSplitCheckBox.Checked
        ' The escape string matters only when encryption or auto split is on.
        ComboBoxEscapeString.Enabled = EncryptionCheck.Checked OrElse AutoSplitCheckBox.Checked
    End Sub

    ''' <summary>
    ''' Thumbprints of the selected client certificates, in selection order; a new selection
    ''' replaces the whole list.
    ''' </summary>
    Private certlist As New List(Of String)

    ''' <summary>
    ''' Rebuilds the list box by matching each thumbprint against the current user's personal store.
    ''' Thumbprints that are not found are left off the display but stay in certlist, so they are
    ''' still saved. Exceptions are swallowed, so the list may be partial or empty.
    ''' </summary>
    Private Sub UpdateClientcertListBox()
        Me.ClientCertificateListBox.BeginUpdate()
        Try
            Me.ClientCertificateListBox.Items.Clear()

            Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            store.Open(OpenFlags.ReadOnly)
            Try
                For cert_i As Integer = 0 To certlist.Count - 1
                    For store_i As Integer = 0 To store.Certificates.Count - 1
                        If certlist(cert_i) = store.Certificates(store_i).Thumbprint Then
                            Dim cert As X509Certificate2 = store.Certificates(store_i)
                            Me.ClientCertificateListBox.Items.Add(cert.Subject + " | " + cert.NotAfter.ToString + " | " + cert.Thumbprint)
                            ' Stops at the first certificate whose thumbprint matches, so each
                            ' thumbprint is shown at most once.
                            Exit For
                        End If
                    Next
                Next
            Finally
                store.Close()
            End Try
        Catch ex As Exception

        End Try
        ' Runs outside the Try, so updating resumes even when loading the store fails.
        Me.ClientCertificateListBox.EndUpdate()
    End Sub

    ''' <summary>
    ''' Offers only certificates from the current user's personal store that are valid at the
    ''' current time, allowing more than one to be picked. If opening the store throws, Finally
    ''' closes it and certlist is left unchanged.
    ''' </summary>
    Private Sub SelectClientCertButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectClientCertButton.Click
        Dim certlista As New List(Of String)()

        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        Try
            store.Open(OpenFlags.OpenExistingOnly)

            ' With validOnly set to True, Find returns only certificates that are within their
            ' validity period and also pass chain validation.
            Dim f As X509Certificate2Collection = store.Certificates.Find(X509FindType.FindByTimeValid, Date.Now, True)

            Dim result As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(f, Nothing, Nothing, X509SelectionFlag.MultiSelection, Me.Handle)


            For index As Integer = 0 To result.Count - 1
                certlista.Add(result(index).Thumbprint)
            Next

        Finally
            store.Close()
        End Try

        ' The selection replaces the previous thumbprints entirely; an empty result leaves no
        ' client certificates.
        Me.certlist.Clear()
        Me.certlist = certlista

        UpdateClientcertListBox()
    End Sub
End Class
