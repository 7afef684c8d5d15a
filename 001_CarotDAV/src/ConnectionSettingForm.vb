' Provides a dialog for editing one WebDAV connection setting. On load it copies the `Setting`
' field into the controls. `MakeSetting` validates the controls and builds a new
' `ConnectionSetting` from them. OK and Test both go through `MakeSetting`: OK replaces `Setting`
' with the result and closes with `DialogResult.OK`, while Test hands it to `ConnectionTestForm`.
' Every checkbox and radio change calls `UpdateWindow`, which enables or disables dependent
' controls so the form reflects the chosen credential and proxy modes.
Imports Valrador.WebDAV
Imports System.Net
Imports System.Text

Public Class ConnectionSettingForm
    ''' <summary>
    ''' Holds the setting shown on load, and after a successful OK it holds the newly built setting.
    ''' The loaded instance is swapped out rather than edited, so a caller reading this after Cancel
    ''' still sees the original object.
    ''' </summary>
    Friend Setting As ConnectionSetting

    Private Sub ConnectionSettingForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.SettingNameTextBox.Text = Setting.Name
        If Setting.TargetUri Is Nothing Then
            Me.URITextBox.Text = String.Empty
        Else
            Me.URITextBox.Text = Setting.TargetUri.ToString
        End If

        Me.UseDefaultCredentialCheckBox.Checked = Setting.UseDefaultCredential
        Me.DontSaveCheckBox.Checked = Setting.DontSave
        ' When "don't save" is on, the credential boxes stay blank, so no stored username or
        ' password is shown.
        If Me.DontSaveCheckBox.Checked = False Then
            Me.UserNameTextBox.Text = Setting.UserName
            Me.PasswordTextBox.Text = Setting.Password
        End If

        Me.PreAuthBasicCheckBox.Checked = Setting.UsePreAuthentication_Basic
        Me.PreAuthWSSECheckBox.Checked = Setting.UsePreAuthentication_WSSE
        ' Modules are shown space-separated; `MakeSetting` splits them back on several separators,
        ' so the round trip keeps the same names.
        Me.AuthModuleTextBox.Text = String.Join(" ", Setting.AuthModules)

        ' The encoding names are gathered once into an array and reused by all three combo boxes.
        ' Each box's text is then set to the stored name even if that name is not in the list, and
        ' `MakeSetting` validates it later.
        Dim list As New List(Of String)
        Dim encode As EncodingInfo
        For Each encode In Encoding.GetEncodings
            list.Add(encode.Name)
        Next
        Dim listArray(list.Count - 1) As String
        list.CopyTo(listArray)

        Me.RequestEncodingComboBox.Items.AddRange(listArray)
        Me.RequestEncodingComboBox.Text = Setting.URIRequestEncoding

        Me.ResponseEncodingComboBox.Items.AddRange(listArray)
        Me.ResponseEncodingComboBox.Text = Setting.URIResponseEncoding

        Me.CredentialEncodingComboBox.Items.AddRange(listArray)
        Me.CredentialEncodingComboBox.Text = Setting.CredentialEncoding

        Me.NotReqGzipCheckBox.Checked = Setting.DontRequestGzip
        Me.NotReqDeflateCheckBox.Checked = Setting.DontRequestDeflate
        Me.SendTranslateFCheckBox.Checked = Setting.RequestTranslatef
        Me.NotExpect100CheckBox.Checked = Setting.DontExpect100
        Me.EmptyPUTCheckBox.Checked = Setting.SendEmptyPUT
        Me.DontUpdatePropertyCheckBox.Checked = Setting.DontUpdateProperty
        Me.FullUriDestCheckBox.Checked = Setting.UseFullUriInDestinationHeader

        ' Only the Specify case fills the proxy fields. For the other modes those boxes keep their
        ' designer defaults and stay disabled through `UpdateWindow`.
        Select Case Setting.Proxy

            Case ConnectionSetting.ProxyType.Specify
                Me.SpecifyProxyRadio.Checked = True
                Me.ProxyURITextBox.Text = Setting.ProxyUri.ToString
                ' The bypass entries are joined with spaces here; `MakeSetting` splits on spaces
                ' and commas, which reproduces the same entries.
                Me.ProxyBypassListTextBox.Text = String.Join(" ", Setting.ProxyByPassList)
                Me.ProxyBypassLocalCheckBox.Checked = Setting.ProxyByPassLocal
                Me.ProxyUseDefaultCredential.Checked = Setting.ProxyUseDefaultCredential
                Me.ProxyUsernameTextBox.Text = Setting.ProxyUserName
                Me.ProxyPasswordTextBox.Text = Setting.ProxyPassword

            Case ConnectionSetting.ProxyType.NoProxy
                Me.NoProxyRadio.Checked = True

            Case Else
                Me.DefaultProxyRadio.Checked = True

        End Select

        ' Timeouts are stored in milliseconds but shown in seconds, so a stored 30000 is shown as
        ' "30". The list values are only suggestions, and the combo text can hold any value.
        Dim timeoutItems() As String = New String() {"1", "2", "5", "10", "20", "30", "60"}
        Me.ConnectionTimeoutComboBox.Items.AddRange(timeoutItems)
        Me.ConnectionTimeoutComboBox.Text = (Setting.ConnectTimeout / 1000).ToString
        Me.StreamTimeoutComboBox.Items.AddRange(timeoutItems)
        Me.StreamTimeoutComboBox.Text = (Setting.ReadWriteTimeout / 1000).ToString

        ' Setting `Checked` above fires `CheckedChanged` only when a value actually changes, so
        ' this explicit call makes sure enabled states match the loaded values even when no event
        ' fired.
        Me.UpdateWindow()
    End Sub


    'OK
    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click

        ' A `Nothing` result means validation failed and a message was already shown. Exiting
        ' without setting `DialogResult` keeps the dialog open so the user can correct the field
        ' that has focus.
        Dim res As ConnectionSetting = Me.MakeSetting
        If res Is Nothing Then
            Exit Sub
        End If

        Me.Setting = res
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    '何かのボタン
    Private Sub CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UseDefaultCredentialCheckBox.CheckedChanged, PreAuthBasicCheckBox.CheckedChanged, PreAuthWSSECheckBox.CheckedChanged, DefaultProxyRadio.CheckedChanged, NoProxyRadio.CheckedChanged, SpecifyProxyRadio.CheckedChanged, DontSaveCheckBox.CheckedChanged, ProxyUseDefaultCredential.CheckedChanged

        ' One shared handler covers every checkbox and radio button that changes which controls
        ' are usable, and recomputes all enabled states in one pass.
        Me.UpdateWindow()
    End Sub

    'TEST
    Private Sub TestButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestButton.Click

        ' The same validation as OK runs first, so a test never runs against input that OK would
        ' reject.
        Dim testSetting As ConnectionSetting = Me.MakeSetting
        If testSetting Is Nothing Then
            Exit Sub
        End If

        Using form As New ConnectionTestForm
            ' The URI and credentials come straight from the text boxes rather than from
            ' `testSetting`. This matters because with "don't save" checked, `testSetting` carries
            ' an empty username and password.
            form.TargetUri = Me.URITextBox.Text
            form.Username = Me.UserNameTextBox.Text
            form.Password = Me.PasswordTextBox.Text
            form.Setting = testSetting
            form.ShowDialog()
        End Using
    End Sub


    ''' <summary>
    ''' Validates the controls in a fixed order: target URI, user credentials, the three encodings,
    ''' then the proxy. On the first failure it shows a message, focuses the offending control and
    ''' returns `Nothing`. A `ConnectionSetting` is created only after every check has passed.
    ''' </summary>
    Private Function MakeSetting() As ConnectionSetting

        Dim newSetting As ConnectionSetting
        Dim addr As Uri = Nothing
        Dim proxyAddr As Uri = Nothing
        Dim bypass() As String = New String() {}

        'URI
        If Uri.TryCreate(Me.URITextBox.Text, UriKind.Absolute, addr) = False Then
            MessageBox.Show("Enter valid URI.")
            Me.URITextBox.Focus()
            Return Nothing
        End If
        If addr.Scheme <> Uri.UriSchemeHttp AndAlso addr.Scheme <> Uri.UriSchemeHttps Then
            MessageBox.Show("Enter valid URI." & vbCrLf & "Only http and https are supported.")
            Me.URITextBox.Focus()
            Return Nothing
        End If
        If addr.UserInfo.Length > 0 OrElse addr.Query.Length > 0 OrElse addr.Fragment.Length > 0 Then
            MessageBox.Show("Enter valid URI." & vbCrLf & "userinfo, query, or fragment are not supported.")
            Me.URITextBox.Focus()
            Return Nothing
        End If

        'username password
        Dim nwCert As NetworkCredential
        If Me.UseDefaultCredentialCheckBox.Checked = False Then
            Try
                ' A backslash splits the name into domain and user, so "CORP\alice" yields user
                ' "alice" and domain "CORP". Only the first backslash counts, and any later ones
                ' stay part of the user name.
                Dim divPos As Integer = Me.UserNameTextBox.Text.IndexOf("\")
                If divPos >= 0 Then
                    nwCert = New NetworkCredential( _
                        Me.UserNameTextBox.Text.Substring(divPos + 1), _
                        Me.PasswordTextBox.Text, _
                        Me.UserNameTextBox.Text.Substring(0, divPos))
                Else
                    nwCert = New NetworkCredential( _
                        Me.UserNameTextBox.Text, _
                        Me.PasswordTextBox.Text)
                End If
            Catch ex As Exception
                MessageBox.Show("Enter valid username and password.")
                Me.UserNameTextBox.Focus()
                Return Nothing
            End Try
        End If

        'encoding
        Try
            ' `GetEncoding` throws for an unknown name, which turns typed-in combo text into a
            ' validation error. The returned encoding itself is discarded; only the name is
            ' stored.
            System.Text.Encoding.GetEncoding(Me.RequestEncodingComboBox.Text)
        Catch ex As System.Exception
            MessageBox.Show("Enter valid encoding.")
            Me.RequestEncodingComboBox.Focus()
            Return Nothing
        End Try
        Try
            System.Text.Encoding.GetEncoding(Me.ResponseEncodingComboBox.Text)
        Catch ex As System.Exception
            MessageBox.Show("Enter valid encoding.")
            Me.ResponseEncodingComboBox.Focus()
            Return Nothing
        End Try
        Try
            System.Text.Encoding.GetEncoding(Me.CredentialEncodingComboBox.Text)
        Catch ex As System.Exception
            MessageBox.Show("Enter valid encoding.")
            Me.CredentialEncodingComboBox.Focus()
            Return Nothing
        End Try

        'Proxy
        Dim proxy As WebProxy
        If Me.SpecifyProxyRadio.Checked Then

            If Uri.TryCreate(Me.ProxyURITextBox.Text, UriKind.Absolute, proxyAddr) = False Then
                MessageBox.Show("Enter valid Proxy URI.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End If
            If proxyAddr.Scheme <> Uri.UriSchemeHttp AndAlso proxyAddr.Scheme <> Uri.UriSchemeHttps Then
                MessageBox.Show("Enter valid Proxy URI." & vbCrLf & "Only http and https are supported.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End If
            If proxyAddr.UserInfo.Length > 0 OrElse proxyAddr.PathAndQuery.Length > 1 OrElse proxyAddr.Fragment.Length > 0 Then
                MessageBox.Show("Enter valid URI." & vbCrLf & "userinfo, path, query, or fragment are not supported.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End If

            ' A `WebProxy` is built here so its constructor and `BypassList` setter can check the
            ' input. An invalid bypass entry raises an exception that becomes a validation
            ' message.
            Try
                proxy = New WebProxy(proxyAddr)
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy URI.")
                Me.ProxyURITextBox.Focus()
                Return Nothing
            End Try

            Try
                ' Entries may be separated by spaces or commas, and empty pieces are dropped. So
                ' "a.example, b.example" gives two entries.
                bypass = Me.ProxyBypassListTextBox.Text.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                proxy.BypassList = bypass
            Catch ex As Exception
                MessageBox.Show("Enter valid Proxy Bypass list.")
                Me.ProxyBypassListTextBox.Focus()
                Return Nothing
            End Try

            If Me.ProxyUseDefaultCredential.Checked = False Then
                Dim proxyCert As NetworkCredential
                Try
                    Dim divPos As Integer = Me.ProxyUsernameTextBox.Text.IndexOf("\")
                    If divPos >= 0 Then
                        proxyCert = New NetworkCredential( _
                            Me.ProxyUsernameTextBox.Text.Substring(divPos + 1), _
                            Me.ProxyPasswordTextBox.Text, _
                            Me.ProxyUsernameTextBox.Text.Substring(0, divPos))
                    Else
                        proxyCert = New NetworkCredential( _
                            Me.ProxyUsernameTextBox.Text, _
                            Me.ProxyPasswordTextBox.Text)
                    End If
                    proxy.Credentials = proxyCert
                Catch ex As Exception
                    MessageBox.Show("Enter valid Proxy username and password.")
                    Me.ProxyUsernameTextBox.Focus()
                    Return Nothing
                End Try
            End If

        End If


        newSetting = New ConnectionSetting

        newSetting.Name = Me.SettingNameTextBox.Text
        newSetting.TargetUri = addr

        newSetting.UseDefaultCredential = Me.UseDefaultCredentialCheckBox.Checked
        ' With "don't save" checked, the stored setting gets empty credentials and the `DontSave`
        ' flag. This is why Load leaves the credential boxes empty for such settings.
        If Me.DontSaveCheckBox.Checked Then
            newSetting.UserName = String.Empty
            newSetting.Password = String.Empty
            newSetting.DontSave = True
        Else
            newSetting.UserName = Me.UserNameTextBox.Text
            newSetting.Password = Me.PasswordTextBox.Text
            newSetting.DontSave = False
        End If

        newSetting.UsePreAuthentication_Basic = Me.PreAuthBasicCheckBox.Checked
        newSetting.UsePreAuthentication_WSSE = Me.PreAuthWSSECheckBox.Checked
        ' Module names may be separated by any of these characters. For example, "Basic,Digest
        ' NTLM" becomes {"Basic", "Digest", "NTLM"}, and empty pieces are dropped.
        newSetting.AuthModules = Me.AuthModuleTextBox.Text.Split( _
            New Char() {" "c, ","c, "."c, ":"c, "-"c, "/"c, "&"c}, _
            StringSplitOptions.RemoveEmptyEntries)

        newSetting.URIRequestEncoding = Me.RequestEncodingComboBox.Text
        newSetting.URIResponseEncoding = Me.ResponseEncodingComboBox.Text
        newSetting.CredentialEncoding = Me.CredentialEncodingComboBox.Text

        newSetting.DontRequestGzip = Me.NotReqGzipCheckBox.Checked
        newSetting.DontRequestDeflate = Me.NotReqDeflateCheckBox.Checked
        newSetting.RequestTranslatef = Me.SendTranslateFCheckBox.Checked
        newSetting.DontExpect100 = Me.NotExpect100CheckBox.Checked
        newSetting.SendEmptyPUT = Me.EmptyPUTCheckBox.Checked
        newSetting.DontUpdateProperty = Me.DontUpdatePropertyCheckBox.Checked
        newSetting.UseFullUriInDestinationHeader = Me.FullUriDestCheckBox.Checked

        ' The proxy mode follows the radio buttons. Proxy details are copied only for Specify, so
        ' the other modes leave the setting's proxy fields at their defaults.
        If Me.DefaultProxyRadio.Checked Then
            newSetting.Proxy = ConnectionSetting.ProxyType.Default
        ElseIf Me.SpecifyProxyRadio.Checked Then
            newSetting.Proxy = ConnectionSetting.ProxyType.Specify
            newSetting.ProxyUri = proxyAddr
            newSetting.ProxyByPassList = bypass
            newSetting.ProxyByPassLocal = Me.ProxyBypassLocalCheckBox.Checked
            newSetting.ProxyUseDefaultCredential = Me.ProxyUseDefaultCredential.Checked
            newSetting.ProxyUserName = Me.ProxyUsernameTextBox.Text
            newSetting.ProxyPassword = Me.ProxyPasswordTextBox.Text
        Else
            newSetting.Proxy = ConnectionSetting.ProxyType.NoProxy
        End If

        ' The combo text is read as whole seconds and stored as milliseconds, so "20" becomes
        ' 20000.
        newSetting.ConnectTimeout = Integer.Parse(Me.ConnectionTimeoutComboBox.Text) * 1000
        newSetting.ReadWriteTimeout = Integer.Parse(Me.StreamTimeoutComboBox.Text) * 1000

        Return newSetting

    End Function

    ''' <summary>
    ''' Derives every control's enabled state from the current checkbox and radio values, without
    ''' changing any values. It runs after Load and on every change, so its result depends only on
    ''' current state and never on call order.
    ''' </summary>
    Public Sub UpdateWindow()
        ' Default credentials replace the typed login. The user boxes, "don't save" and both
        ' pre-auth options are disabled, and only the module list stays usable.
        If Me.UseDefaultCredentialCheckBox.Checked Then

            'UseDefaultCredentialがTrue
            Me.DontSaveCheckBox.Enabled = False
            Me.UserNameTextBox.Enabled = False
            Me.PasswordTextBox.Enabled = False
            Me.PreAuthBasicCheckBox.Enabled = False
            Me.PreAuthWSSECheckBox.Enabled = False
            Me.AuthModuleTextBox.Enabled = True

        Else
            Me.DontSaveCheckBox.Enabled = True

            'UseDefaultCredentialがFalseでDontSaveがTrue
            If Me.DontSaveCheckBox.Checked Then
                Me.UserNameTextBox.Enabled = False
                Me.PasswordTextBox.Enabled = False

                'UseDefaultCredentialがFalseでDontSaveがFalse
            Else
                Me.UserNameTextBox.Enabled = True
                Me.PasswordTextBox.Enabled = True
            End If

            'preauth
            Me.PreAuthBasicCheckBox.Enabled = True
            Me.PreAuthWSSECheckBox.Enabled = True
            ' Choosing Basic or WSSE pre-authentication disables the module list, so the module
            ' list is editable only when neither pre-auth option is checked.
            If Me.PreAuthBasicCheckBox.Checked OrElse Me.PreAuthWSSECheckBox.Checked Then
                Me.AuthModuleTextBox.Enabled = False
            Else
                Me.AuthModuleTextBox.Enabled = True
            End If

        End If

        'proxy
        If Me.DefaultProxyRadio.Checked Then

            '明示的指定無し
            Me.ProxyURITextBox.Enabled = False
            Me.ProxyBypassLocalCheckBox.Enabled = False
            Me.ProxyBypassListTextBox.Enabled = False
            Me.ProxyUseDefaultCredential.Enabled = False
            Me.ProxyUsernameTextBox.Enabled = False
            Me.ProxyPasswordTextBox.Enabled = False

        ElseIf Me.SpecifyProxyRadio.Checked Then

            '明示的指定
            Me.ProxyURITextBox.Enabled = True
            Me.ProxyBypassLocalCheckBox.Enabled = True
            Me.ProxyBypassListTextBox.Enabled = True
            Me.ProxyUseDefaultCredential.Enabled = True
            ' Proxy username and password are editable only for an explicitly specified proxy that
            ' does not use default credentials.
            If Me.ProxyUseDefaultCredential.Checked Then
                Me.ProxyUsernameTextBox.Enabled = False
                Me.ProxyPasswordTextBox.Enabled = False
            Else
                Me.ProxyUsernameTextBox.Enabled = True
                Me.ProxyPasswordTextBox.Enabled = True
            End If

        Else
            '使わない
            Me.ProxyURITextBox.Enabled = False
            Me.ProxyBypassLocalCheckBox.Enabled = False
            Me.ProxyBypassListTextBox.Enabled = False
            Me.ProxyUseDefaultCredential.Enabled = False
            Me.ProxyUsernameTextBox.Enabled = False
            Me.ProxyPasswordTextBox.Enabled = False

        End If

    End Sub

End Class
