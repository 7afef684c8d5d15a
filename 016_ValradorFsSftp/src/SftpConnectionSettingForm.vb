''' <summary>
''' Edits one SftpConnectionSetting passed in through the form's Tag. Load copies its fields into
''' the controls. MakeSetting reads them back, validates them and builds a new setting; OK stores it
''' in Tag, and Test hands it to a test dialog. Each of the four algorithm lists (key exchange, host
''' key, cipher, MAC) keeps enabled names above a sentinel line and disabled names below it, and the
''' Up and Down buttons reorder items, including the sentinel. UpdateEnabled sets every enabled flag
''' from the current control state; the change handlers, Auth and Clear all call it. Auth fetches
''' the server's host key with a temporary setting and, once the user accepts it, writes it into the
''' host key boxes, where the next MakeSetting picks it up.
''' </summary>
Public Class SftpConnectionSettingForm
    ''' <summary>
    ''' Sentinel item put in each algorithm list box. Names above it are saved as enabled, in their
    ''' order, and names below it are left out by MakeSetting. It must differ from every algorithm
    ''' name, because MakeSetting stops at the first item equal to it.
    ''' </summary>
    Const disableline As String = "---disable line---"

    ''' <summary>
    ''' The setting being edited, which the caller stores in Tag before the form loads. If Tag is
    ''' empty, DirectCast returns Nothing and Load fails on cn.Name. After OK, Tag holds the new
    ''' setting, so this property returns the edited one.
    ''' </summary>
    Private ReadOnly Property Setting() As SftpConnectionSetting
        Get
            Return DirectCast(Me.Tag, SftpConnectionSetting)
        End Get
    End Property
    Private Sub ConnectionSettingForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = ConnectionSettingBase.GetDefaultFavicon()

        ' The combo items are the enum member names, so the selection below can match the stored
        ' value's ToString and MakeSetting can turn it back with Enum.Parse.
        Me.DownloadFilenameNormalization2ComboBox.Items.AddRange([Enum].GetNames(GetType(UCSNormalization)))
        Me.UploadFilenameNormalization2ComboBox.Items.AddRange([Enum].GetNames(GetType(UCSNormalization)))

        ' Preset timeouts in seconds. MakeSetting parses the box's Text rather than its selected
        ' item and multiplies it by 1000 to get milliseconds.
        Dim timeouts As String() = New String() {"1", "2", "5", "10", "20", "30", "60", "120", "300", "600", "1800"}
        Me.ConnectionTimeoutComboBox.Items.AddRange(timeouts)
        Me.StreamTimeoutComboBox.Items.AddRange(timeouts)

        ' Split sizes in MB. Index 0, "1", is what MakeSetting selects when the text is not a
        ' number and splitting is off.
        Me.SplitSizeComboBox.Items.AddRange(New String() {"1", "2", "5", "10", "20", "50", "100", "200", "500"})

        Dim cn As SftpConnectionSetting = Me.Setting

        Me.SettingNameTextBox.Text = cn.Name

        If cn.TargetUri Is Nothing Then
            ' A setting with no URI yet gets only the scheme prefix as a starting point.
            Me.URITextBox.Text = SftpFs.Scheme & "://"
        Else
            Me.URITextBox.Text = cn.TargetUri.ToString()
        End If

        Me.DontSaveCheckBox.Checked = cn.DontSave
        ' Saved credentials are shown only when they are kept. With DontSave the boxes stay empty,
        ' and UpdateEnabled disables them.
        If Me.DontSaveCheckBox.Checked = False Then
            Me.UserNameTextBox.Text = cn.PersistUserName
            Me.PasswordTextBox.Text = cn.PersistPassword
        End If

        Me.TextBoxHostKey.Text = cn.HostKey

        ' The fingerprint comes from the stored key, and ButtonAuth recomputes it whenever it
        ' replaces the key text.
        Me.TextBoxFingerPrint.Text = Valrador.Net.Ssh.SshUtil.GetFingerprint(cn.HostKey)

        Me.DownloadFilenameNormalization2ComboBox.SelectedItem = cn.DownloadFilenameNormalization.ToString
        Me.UploadFilenameNormalization2ComboBox.SelectedItem = cn.UploadFilenameNormalization.ToString

        ' All four lists below are built the same way. Saved names the SSH library still supports
        ' come first, in saved order, then the sentinel, then the remaining supported names, which
        ' start disabled. Saved names the library does not offer are dropped. A name saved twice
        ' appears once, because its first copy is removed from the working list. Example: saved
        ' {B, X} with supported {A, B, C} gives B, sentinel, A, C.
        Dim suppotedItems As New List(Of String)

        'map kex
        suppotedItems.AddRange(Valrador.Net.Ssh.SshUtil.GetSupportedKeyExchangeMethods())
        For Each itemName As String In cn.KexMethods
            If suppotedItems.Contains(itemName) = False Then
                Continue For
            End If

            Me.ListBoxKex.Items.Add(itemName)
            suppotedItems.Remove(itemName)
        Next
        ' The sentinel is added even when every supported name was saved, so MakeSetting always
        ' finds a boundary.
        Me.ListBoxKex.Items.Add(SftpConnectionSettingForm.disableline)
        For Each itemName As String In suppotedItems
            Me.ListBoxKex.Items.Add(itemName)
        Next
        ' Emptied so that the next list starts from its own supported set.
        suppotedItems.Clear()

        'map hky
        suppotedItems.AddRange(Valrador.Net.Ssh.SshUtil.GetSupportedHostKeyAlgorithms())
        For Each itemName As String In cn.HostKeyAlgorithms
            If suppotedItems.Contains(itemName) = False Then
                Continue For
            End If

            Me.ListBoxHKy.Items.Add(itemName)
            suppotedItems.Remove(itemName)
        Next
        Me.ListBoxHKy.Items.Add(SftpConnectionSettingForm.disableline)
        For Each itemName As String In suppotedItems
            Me.ListBoxHKy.Items.Add(itemName)
        Next
        suppotedItems.Clear()

        'map cipher
        suppotedItems.AddRange(Valrador.Net.Ssh.SshUtil.GetSupportedCiphers())
        For Each itemName As String In cn.Ciphers
            If suppotedItems.Contains(itemName) = False Then
                Continue For
            End If

            Me.ListBoxCipher.Items.Add(itemName)
            suppotedItems.Remove(itemName)
        Next
        Me.ListBoxCipher.Items.Add(SftpConnectionSettingForm.disableline)
        For Each itemName As String In suppotedItems
            Me.ListBoxCipher.Items.Add(itemName)
        Next
        suppotedItems.Clear()

        'map mac
        suppotedItems.AddRange(Valrador.Net.Ssh.SshUtil.GetSupportedMacs())
        For Each itemName As String In cn.Macs
            If suppotedItems.Contains(itemName) = False Then
                Continue For
            End If

            Me.ListBoxMac.Items.Add(itemName)
            suppotedItems.Remove(itemName)
        Next
        Me.ListBoxMac.Items.Add(SftpConnectionSettingForm.disableline)
        For Each itemName As String In suppotedItems
            Me.ListBoxMac.Items.Add(itemName)
        Next
        suppotedItems.Clear()

        ' Any Proxy value other than Specify or NoProxy is shown as the default-proxy choice.
        Select Case cn.Proxy
            Case ProxyType.Specify
                Me.SpecifyProxyRadio.Checked = True
                Me.ProxyURITextBox.Text = cn.ProxyUri.ToString()
                ' Joined with ", " so that MakeSetting, which splits on spaces and commas, reads
                ' back the same entries.
                Me.ProxyBypassListTextBox.Text = String.Join(", ", cn.ProxyByPassList)
                Me.ProxyBypassLocalCheckBox.Checked = cn.ProxyByPassLocal
                Me.ProxyUseDefaultCredential.Checked = cn.ProxyUseDefaultCredential
                Me.ProxyUsernameTextBox.Text = cn.ProxyUserName
                Me.ProxyPasswordTextBox.Text = cn.ProxyPassword

            Case ProxyType.NoProxy
                Me.NoProxyRadio.Checked = True

            Case Else '.Default
                Me.DefaultProxyRadio.Checked = True
        End Select
        ' Stored values are milliseconds and are shown in seconds; for example, 30000 is shown as
        ' "30".
        Me.ConnectionTimeoutComboBox.Text = (cn.ConnectTimeout / 1000.0).ToString()
        Me.StreamTimeoutComboBox.Text = (cn.ReadWriteTimeout / 1000.0).ToString()

        Me.EncryptionCheck.Checked = cn.UseEncryption
        Me.EncryptKeyTextBox.Text = cn.EncryptionKey
        Me.AutoSplitCheckBox.Checked = cn.AutoSplit
        Me.SplitSizeComboBox.Text = cn.SplitSizeMB.ToString()

        Me.ComboBoxEscapeString.Text = cn.EscapeString
        Me.HideUnencFileCheckBox.Checked = cn.HideUnencryptedFile
        Me.HideUnencDirCheckBox.Checked = cn.HideUnencryptedDirectory

        ' Called last so the enabled state matches the loaded values. The CheckedChanged and
        ' TextChanged handlers also fire while the controls above are being set.
        Me.UpdateEnabled()
    End Sub

    ''' <summary>
    ''' The name and the URI decide whether OK and Test are enabled.
    ''' </summary>
    Private Sub TextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SettingNameTextBox.TextChanged, URITextBox.TextChanged
        Me.UpdateEnabled()
    End Sub
    ''' <summary>
    ''' Each of these controls decides which other controls are enabled.
    ''' </summary>
    Private Sub CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DontSaveCheckBox.CheckedChanged,
                                                                                        AutoSplitCheckBox.CheckedChanged, EncryptionCheck.CheckedChanged, NoProxyRadio.CheckedChanged, DefaultProxyRadio.CheckedChanged, SpecifyProxyRadio.CheckedChanged, ProxyUseDefaultCredential.CheckedChanged
        Me.UpdateEnabled()
    End Sub

    ''' <summary>
    ''' MakeSetting has already shown a message and moved focus for any bad field, so a Nothing
    ''' result just ends here. The setting is not put in Tag, so a test leaves the edited setting
    ''' unchanged.
    ''' </summary>
    Private Sub TestButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestButton.Click
        Dim cn As SftpConnectionSetting
        cn = Me.MakeSetting()
        If cn Is Nothing Then
            Return
        End If
        Using frm As New SftpConnectionTestForm
            frm.TargetUri = Me.URITextBox.Text
            frm.Username = Me.UserNameTextBox.Text
            frm.Password = Me.PasswordTextBox.Text
            frm.Setting = cn
            frm.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Setting DialogResult closes a modal form. On a validation failure neither Tag nor
    ''' DialogResult changes, so the form stays open.
    ''' </summary>
    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Dim cn As SftpConnectionSetting
        cn = Me.MakeSetting()
        If cn Is Nothing Then
            Return
        End If
        Me.Tag = cn
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    ''' <summary>
    ''' Checks fields in order and stops at the first bad one, showing a message, focusing that
    ''' field and returning Nothing. Otherwise it returns a new setting and leaves Tag untouched.
    ''' The Integer.Parse calls near the end depend on the checks made here first.
    ''' </summary>
    Private Function MakeSetting() As SftpConnectionSetting
        Dim cn As SftpConnectionSetting
        Dim strArr As String()
        Dim targeturi As Uri = Nothing

        If Not System.Uri.TryCreate(Me.URITextBox.Text, UriKind.Absolute, targeturi) Then
            targeturi = Nothing
            MessageBox.Show("Enter valid URI.")
            Me.URITextBox.Focus()
            Return Nothing
        End If
        ' Only the file system's own scheme is accepted.
        If targeturi.Scheme <> SftpFs.Scheme Then
            MessageBox.Show("Unsupported scheme")
            Me.URITextBox.Focus()
            Return Nothing
        End If
        ' User name and password come from their own boxes, so a URI that carries userinfo, a
        ' query or a fragment is refused.
        If targeturi.UserInfo.Length > 0 OrElse targeturi.Query.Length > 0 OrElse targeturi.Fragment.Length > 0 Then
            MessageBox.Show("Enter valid URI." & vbCrLf & "userinfo, query, or fragment are not supported on this scheme.")
            Me.URITextBox.Focus()
            Return Nothing
        End If

        Dim num As Integer
        ' The upper bound is Integer.MaxValue \ 1000 = 2147483 seconds, so the later
        ' multiplication by 1000 (2147483000) stays within Integer. Negative values are refused.
        If Not Integer.TryParse(Me.ConnectionTimeoutComboBox.Text, num) OrElse num < 0 OrElse num > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            Me.ConnectionTimeoutComboBox.Focus()
            Return Nothing
        End If
        If Not Integer.TryParse(Me.StreamTimeoutComboBox.Text, num) OrElse num < 0 OrElse num > Integer.MaxValue \ 1000 Then
            MessageBox.Show("Enter valid number.")
            Me.StreamTimeoutComboBox.Focus()
            Return Nothing
        End If
        ' A bad split size matters only when splitting is on. Otherwise index 0 is selected, which
        ' puts "1" in Text so that the Integer.Parse below succeeds.
        If Not Integer.TryParse(Me.SplitSizeComboBox.Text, num) Then
            If Me.AutoSplitCheckBox.Checked Then
                MessageBox.Show("Enter valid number.")
                Me.SplitSizeComboBox.Focus()
                Return Nothing
            Else
                Me.SplitSizeComboBox.SelectedIndex = 0
            End If
        End If

        ' A new object, so any field this form does not set keeps what the constructor gives it,
        ' not the value from the setting in Tag.
        cn = New SftpConnectionSetting()
        cn.Name = Me.SettingNameTextBox.Text
        cn.TargetUri = targeturi

        cn.DontSave = Me.DontSaveCheckBox.Checked
        ' With DontSave, the typed credentials are discarded and empty ones are stored instead.
        If cn.DontSave = True Then
            cn.SetUserPass("", "")
        Else
            cn.SetUserPass(Me.UserNameTextBox.Text, Me.PasswordTextBox.Text)
        End If
        cn.PersistAuthInfo()

        cn.HostKey = Me.TextBoxHostKey.Text

        ' Enum.Parse reverses the name list that Load put in the combo.
        cn.DownloadFilenameNormalization = CType([Enum].Parse(GetType(UCSNormalization), Me.DownloadFilenameNormalization2ComboBox.SelectedItem.ToString()), UCSNormalization)
        cn.UploadFilenameNormalization = CType([Enum].Parse(GetType(UCSNormalization), Me.UploadFilenameNormalization2ComboBox.SelectedItem.ToString()), UCSNormalization)

        ' Each list is read from the top until the sentinel, so the user's order becomes the
        ' preference order and anything below the line is left out. A list whose first item is the
        ' sentinel gives an empty array.
        Dim nameList As New List(Of String)
        'map kex
        For Each item2 As Object In Me.ListBoxKex.Items
            Dim item1 As String = DirectCast(item2, String)
            If item1 = SftpConnectionSettingForm.disableline Then
                Exit For
            End If
            nameList.Add(item1)
        Next
        cn.KexMethods = nameList.ToArray()
        ' nameList is reused for all four lists; ToArray copies it before Clear.
        nameList.Clear()
        'map hky
        For Each item2 As Object In Me.ListBoxHKy.Items
            Dim item1 As String = DirectCast(item2, String)
            If item1 = SftpConnectionSettingForm.disableline Then
                Exit For
            End If
            nameList.Add(item1)
        Next
        cn.HostKeyAlgorithms = nameList.ToArray()
        nameList.Clear()
        'map cipher
        For Each item2 As Object In Me.ListBoxCipher.Items
            Dim item1 As String = DirectCast(item2, String)
            If item1 = SftpConnectionSettingForm.disableline Then
                Exit For
            End If
            nameList.Add(item1)
        Next
        cn.Ciphers = nameList.ToArray()
        nameList.Clear()
        'map mac
        For Each item2 As Object In Me.ListBoxMac.Items
            Dim item1 As String = DirectCast(item2, String)
            If item1 = SftpConnectionSettingForm.disableline Then
                Exit For
            End If
            nameList.Add(item1)
        Next
        cn.Macs = nameList.ToArray()
        nameList.Clear()

        Dim proxyuri As Uri = Nothing
        ' Starts as an empty array and holds the bypass entries only when a proxy is specified.
        strArr = New String(-1) {}
        ' This branch only validates. The WebProxy and credential built here are thrown away, and
        ' the raw texts are stored further down.
        If Me.SpecifyProxyRadio.Checked Then
            If Not System.Uri.TryCreate(Me.ProxyURITextBox.Text, UriKind.Absolute, proxyuri) Then
                MessageBox.Show("Enter valid Proxy URI.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End If
            If proxyuri.Scheme <> System.Uri.UriSchemeHttp AndAlso proxyuri.Scheme <> System.Uri.UriSchemeHttps Then
                MessageBox.Show("Enter valid Proxy URI." & vbCrLf & "Only http and https are supported.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End If
            If proxyuri.UserInfo.Length > 0 OrElse proxyuri.PathAndQuery.Length > 1 OrElse proxyuri.Fragment.Length > 0 Then
                MessageBox.Show("Enter valid URI." & vbCrLf & "userinfo, path, query, or fragment are not supported.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End If

            Dim proxy As System.Net.WebProxy
            Try
                proxy = New System.Net.WebProxy(proxyuri)
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy URI.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End Try

            Try
                ' Entries are split on spaces and commas with empty ones removed, so "a, b" gives
                ' {a, b}. Any exception WebProxy raises when taking the list is shown as a
                ' bypass-list error.
                strArr = Me.ProxyBypassListTextBox.Text.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                proxy.BypassList = strArr
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy Bypass list.")
                Me.ProxyBypassListTextBox.Focus()
                Return Nothing
            End Try

            If Not Me.ProxyUseDefaultCredential.Checked Then
                Dim Credential As System.Net.NetworkCredential
                Try
                    num = Me.ProxyUsernameTextBox.Text.IndexOf("\")
                    If num >= 0 Then
                        Credential = New System.Net.NetworkCredential(Me.ProxyUsernameTextBox.Text.Substring(num + 1), Me.ProxyPasswordTextBox.Text, Me.ProxyUsernameTextBox.Text.Substring(0, num))
                    Else
                        Credential = New System.Net.NetworkCredential(Me.ProxyUsernameTextBox.Text, Me.ProxyPasswordTextBox.Text)
                    End If
                    proxy.Credentials = Credential
                Catch ex As Exception
                    MessageBox.Show("Enter valid Proxy username and password.")
                    Me.ProxyUsernameTextBox.Focus()
                    Return Nothing
                End Try
            End If
        End If

        ' Proxy details are stored only for Specify; with Default or NoProxy they keep the new
        ' setting's initial values.
        If Me.DefaultProxyRadio.Checked Then
            cn.Proxy = ProxyType.Default

        ElseIf Me.SpecifyProxyRadio.Checked Then
            cn.Proxy = ProxyType.Specify
            cn.ProxyUri = proxyuri
            cn.ProxyByPassList = strArr
            cn.ProxyByPassLocal = Me.ProxyBypassLocalCheckBox.Checked
            cn.ProxyUseDefaultCredential = Me.ProxyUseDefaultCredential.Checked
            cn.ProxyUserName = Me.ProxyUsernameTextBox.Text
            cn.ProxyPassword = Me.ProxyPasswordTextBox.Text
        Else
            cn.Proxy = ProxyType.NoProxy
        End If
        ' Earlier checks limited this text to an integer from 0 to 2147483, so the milliseconds
        ' fit in Integer.
        cn.ConnectTimeout = Integer.Parse(Me.ConnectionTimeoutComboBox.Text) * 1000
        cn.ReadWriteTimeout = Integer.Parse(Me.StreamTimeoutComboBox.Text) * 1000

        cn.UseEncryption = Me.EncryptionCheck.Checked
        cn.EncryptionKey = Me.EncryptKeyTextBox.Text
        cn.AutoSplit = Me.AutoSplitCheckBox.Checked
        ' Either the text parsed earlier or index 0 was selected, so this parse gets a number.
        cn.SplitSizeMB = Integer.Parse(Me.SplitSizeComboBox.Text)
        cn.EscapeString = Me.ComboBoxEscapeString.Text
        cn.HideUnencryptedFile = Me.HideUnencFileCheckBox.Checked
        cn.HideUnencryptedDirectory = Me.HideUnencDirCheckBox.Checked

        Return cn
    End Function

    ''' <summary>
    ''' Works out every enabled flag and the Auth label from the controls alone, so it can run at
    ''' any time and any number of times.
    ''' </summary>
    Public Sub UpdateEnabled()
        Me.DontSaveCheckBox.Enabled = True
        If Me.DontSaveCheckBox.Checked = False Then
            Me.UserNameTextBox.Enabled = True
            Me.PasswordTextBox.Enabled = True
            Me.ButtonAuth.Enabled = True
            Me.ButtonClear.Enabled = True
        Else
            Me.UserNameTextBox.Enabled = False
            Me.PasswordTextBox.Enabled = False
            Me.ButtonAuth.Enabled = False
            Me.ButtonClear.Enabled = False
        End If

        ' The three proxy radios are treated as exclusive; the last branch covers no proxy.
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
            ' With default credentials, the user name and password are not used, so they are
            ' disabled.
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

        ' The host key box has no TextChanged handler, so Auth and Clear call this method
        ' themselves to keep the label in step.
        If String.IsNullOrEmpty(Me.TextBoxHostKey.Text) Then
            Me.ButtonAuth.Text = "Request"
        Else
            Me.ButtonAuth.Text = "Verify"
        End If

        Me.EncryptKeyTextBox.Enabled = Me.EncryptionCheck.Checked
        Me.SplitSizeComboBox.Enabled = Me.AutoSplitCheckBox.Checked
        ' The escape string applies when either encryption or splitting is on.
        Me.ComboBoxEscapeString.Enabled = (Me.EncryptionCheck.Checked OrElse Me.AutoSplitCheckBox.Checked)
        Me.HideUnencFileCheckBox.Enabled = Me.EncryptionCheck.Checked
        Me.HideUnencDirCheckBox.Enabled = Me.EncryptionCheck.Checked

        Dim uri As Uri = Nothing
        ' OK and Test need an absolute URI, and OK also needs a name. Scheme and other checks are
        ' left to MakeSetting.
        If Not System.Uri.TryCreate(Me.URITextBox.Text, UriKind.Absolute, uri) Then
            Me.OKButton.Enabled = False
            Me.TestButton.Enabled = False
            Return
        End If
        If Me.SettingNameTextBox.Text.Length > 0 Then
            Me.OKButton.Enabled = True
        Else
            Me.OKButton.Enabled = False
        End If
        Me.TestButton.Enabled = True
    End Sub

    ''' <summary>
    ''' The check uses a setting built from the current unsaved controls, so an edited URI or proxy
    ''' takes effect here.
    ''' </summary>
    Private Sub ButtonAuth_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAuth.Click
        Dim cn As SftpConnectionSetting
        cn = Me.MakeSetting()
        If cn Is Nothing Then
            Return
        End If

        Dim result As SftpFs.ConnectionCheckResult
        ' Repeats until the server's host key is confirmed or the user picks Cancel. An exception
        ' from the client is shown with its own message and the same Retry and Cancel choice.
        Do While True
            ' Reset on each pass so that a result from an earlier try can never pass the check
            ' below.
            result = Nothing
            Try
                Dim client As SftpFs = cn.InnerGetClient()
                result = client.CheckConnection(cn.TargetUri)
            Catch ex As Exception
                If MessageBox.Show(ex.Message, "Connection Error", MessageBoxButtons.RetryCancel, MessageBoxIcon.Error) <> System.Windows.Forms.DialogResult.Retry Then
                    Return
                End If
                Continue Do
            End Try
            ' This is the only way out of the loop other than returning, so below it result is
            ' non-null and its key was confirmed.
            If result IsNot Nothing AndAlso result.HostKeyConfirmed = True Then
                Exit Do
            End If
            If MessageBox.Show("Server Hostkey Confirmation Fail. Received Hostkey is invalid.",
                               "Invalid HostKey", MessageBoxButtons.RetryCancel, MessageBoxIcon.Error) <> System.Windows.Forms.DialogResult.Retry Then
                Return
            End If
        Loop

        Dim dialog As New HostKeyConfirmDialog()
        dialog.Target = cn.TargetUri.Authority
        dialog.HostKey = result.HostKey
        dialog.HostKeyFingerPrint = Valrador.Net.Ssh.SshUtil.GetFingerprint(result.HostKey)
        ' Tells the dialog whether the received key equals the key currently in the host key box.
        dialog.IsSame = (cn.HostKey = result.HostKey)
        If dialog.ShowDialog(Me) <> System.Windows.Forms.DialogResult.OK Then
            Return
        End If

        ' Only the text boxes change here; the key becomes part of a setting when OK runs
        ' MakeSetting.
        Me.TextBoxHostKey.Text = result.HostKey
        Me.TextBoxFingerPrint.Text = Valrador.Net.Ssh.SshUtil.GetFingerprint(result.HostKey)
        Me.UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Clearing the key also switches Auth back to Request through UpdateEnabled.
    ''' </summary>
    Private Sub ButtonClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonClear.Click
        Me.TextBoxHostKey.Text = ""
        Me.TextBoxFingerPrint.Text = ""
        Me.UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Every Up and Down handler follows this pattern. With exactly one item selected, the item is
    ''' removed, inserted one place over and selected again, so repeated clicks keep moving it. The
    ''' sentinel can be moved like any name, which shifts the line between enabled and disabled.
    ''' </summary>
    Private Sub ButtonKexUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonKexUp.Click
        If Me.ListBoxKex.SelectedItems.Count <> 1 Then
            Return
        End If
        Dim idx As Integer = Me.ListBoxKex.SelectedIndex
        ' The first item cannot move up.
        If idx = 0 Then
            Return
        End If
        Dim s As Object = Me.ListBoxKex.SelectedItem
        Me.ListBoxKex.Items.RemoveAt(idx)
        Me.ListBoxKex.Items.Insert(idx - 1, s)
        Me.ListBoxKex.SelectedIndex = idx - 1
    End Sub
    Private Sub ButtonKexDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonKexDown.Click
        If Me.ListBoxKex.SelectedItems.Count <> 1 Then
            Return
        End If
        Dim idx As Integer = Me.ListBoxKex.SelectedIndex
        ' The last item cannot move down; for the sentinel in last place, this means every name
        ' stays enabled.
        If idx = Me.ListBoxKex.Items.Count - 1 Then
            Return
        End If
        Dim s As Object = Me.ListBoxKex.SelectedItem
        Me.ListBoxKex.Items.RemoveAt(idx)
        Me.ListBoxKex.Items.Insert(idx + 1, s)
        Me.ListBoxKex.SelectedIndex = idx + 1
    End Sub

    ''' <summary>
    ''' The same move for the host key algorithm list.
    ''' </summary>
    Private Sub ButtonHKyUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonHKyUp.Click
        If Me.ListBoxHKy.SelectedItems.Count <> 1 Then
            Return
        End If
        Dim idx As Integer = Me.ListBoxHKy.SelectedIndex
        If idx = 0 Then
            Return
        End If
        Dim s As Object = Me.ListBoxHKy.SelectedItem
        Me.ListBoxHKy.Items.RemoveAt(idx)
        Me.ListBoxHKy.Items.Insert(idx - 1, s)
        Me.ListBoxHKy.SelectedIndex = idx - 1
    End Sub
    Private Sub ButtonHKyDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonHKyDown.Click
        If Me.ListBoxHKy.SelectedItems.Count <> 1 Then
            Return
        End If
        Dim idx As Integer = Me.ListBoxHKy.SelectedIndex
        If idx = Me.ListBoxHKy.Items.Count - 1 Then
            Return
        End If
        Dim s As Object = Me.ListBoxHKy.SelectedItem
        Me.ListBoxHKy.Items.RemoveAt(idx)
        Me.ListBoxHKy.Items.Insert(idx + 1, s)
        Me.ListBoxHKy.SelectedIndex = idx + 1
    End Sub

    ''' <summary>
    ''' The same move for the cipher list.
    ''' </summary>
    Private Sub ButtonCipherUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCipherUp.Click
        If Me.ListBoxCipher.SelectedItems.Count <> 1 Then
            Return
        End If
        Dim idx As Integer = Me.ListBoxCipher.SelectedIndex
        If idx = 0 Then
            Return
        End If
        Dim s As Object = Me.ListBoxCipher.SelectedItem
        Me.ListBoxCipher.Items.RemoveAt(idx)
        Me.ListBoxCipher.Items.Insert(idx - 1, s)
        Me.ListBoxCipher.SelectedIndex = idx - 1
    End Sub
    Private Sub ButtonCipherDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCipherDown.Click
        If Me.ListBoxCipher.SelectedItems.Count <> 1 Then
            Return
        End If
        Dim idx As Integer = Me.ListBoxCipher.SelectedIndex
        If idx = Me.ListBoxCipher.Items.Count - 1 Then
            Return
        End If
        Dim s As Object = Me.ListBoxCipher.SelectedItem
        Me.ListBoxCipher.Items.RemoveAt(idx)
        Me.ListBoxCipher.Items.Insert(idx + 1, s)
        Me.ListBoxCipher.SelectedIndex = idx + 1
    End Sub

    ''' <summary>
    ''' The same move for the MAC list. A name moved below the sentinel is left out by the next
    ''' MakeSetting.
    ''' </summary>
    Private Sub ButtonMacUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonMacUp.Click
        If Me.ListBoxMac.SelectedItems.Count <> 1 Then
            Return
        End If
        Dim idx As Integer = Me.ListBoxMac.SelectedIndex
        If idx = 0 Then
            Return
        End If
        Dim s As Object = Me.ListBoxMac.SelectedItem
        Me.ListBoxMac.Items.RemoveAt(idx)
        Me.ListBoxMac.Items.Insert(idx - 1, s)
        Me.ListBoxMac.SelectedIndex = idx - 1
    End Sub
    Private Sub ButtonMacDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonMacDown.Click
        If Me.ListBoxMac.SelectedItems.Count <> 1 Then
            Return
        End If
        Dim idx As Integer = Me.ListBoxMac.SelectedIndex
        If idx = Me.ListBoxMac.Items.Count - 1 Then
            Return
        End If
        Dim s As Object = Me.ListBoxMac.SelectedItem
        Me.ListBoxMac.Items.RemoveAt(idx)
        Me.ListBoxMac.Items.Insert(idx + 1, s)
        Me.ListBoxMac.SelectedIndex = idx + 1
    End Sub
End Class
