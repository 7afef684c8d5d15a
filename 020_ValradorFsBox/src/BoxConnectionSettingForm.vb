' A dialog for editing a BoxConnectionSetting that the caller passes in through the form's Tag.
' Load copies the setting into the controls, and every change handler calls UpdateEnabled to keep
' which controls are enabled in step with the checkboxes and radios. MakeSetting checks the
' controls and builds a new setting. OK writes that new object back into Tag and sets
' DialogResult.OK, so the caller sets Tag before showing the form and reads Tag afterwards. Test
' and Auth also call MakeSetting, but for a throwaway setting, and they leave Tag alone.
Imports System.Windows.Forms

Public Class BoxConnectionSettingForm

	''' <summary>
	''' Tag must hold a BoxConnectionSetting before Load runs, because DirectCast fails on any other
	''' type and the With block reads members straight from it.
	''' </summary>
	Private ReadOnly Property Setting() As BoxConnectionSetting
		Get
			Return DirectCast(Tag, BoxConnectionSetting)
		End Get
	End Property
	Private Sub ConnectionSettingForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Me.Icon = BoxConnectionSetting.GetDefaultFavicon
		' The items are the enum's names, so the ToString assignments during loading select the
		' matching entry, and Enum.Parse in MakeSetting turns the chosen name back into the value.
		DownloadFilenameNormalization2ComboBox.Items.AddRange([Enum].GetNames(GetType(UCSNormalization)))
		UploadFilenameNormalization2ComboBox.Items.AddRange([Enum].GetNames(GetType(UCSNormalization)))

		' These are seconds; the setting stores milliseconds, and the conversion happens on load
		' and again in MakeSetting.
		Dim timeouts = {"1", "2", "5", "10", "20", "30", "60", "120", "300", "600", "1800"}
		Me.ConnectionTimeoutComboBox.Items.AddRange(timeouts)
		Me.StreamTimeoutComboBox.Items.AddRange(timeouts)
		' Sizes are in megabytes and are stored as they are in SplitSizeMB.
		Me.SplitSizeComboBox.Items.AddRange({"1", "2", "5", "10", "20", "50", "100", "200", "500"})

		With Setting
			Me.SettingNameTextBox.Text = .Name
			' With no target, the box is filled with the scheme's root, written as the scheme
			' followed by ":/".
			If .TargetUri Is Nothing Then
				Me.URITextBox.Text = BoxFs.Scheme + ":/"
			Else
				Me.URITextBox.Text = .TargetUri.ToString
			End If

			Me.DontSaveCheckBox.Checked = .DontSave
			' Stored credentials are shown only when saving is allowed, so a don't-save setting
			' opens with empty boxes.
			If Not Me.DontSaveCheckBox.Checked Then
				Me.UserNameTextBox.Text = .PersistUserName
				Me.PasswordTextBox.Text = .PersistPassword
			End If

			Me.DownloadFilenameNormalization2ComboBox.SelectedItem = .DownloadFilenameNormalization.ToString
			Me.UploadFilenameNormalization2ComboBox.SelectedItem = .UploadFilenameNormalization.ToString

			Me.CheckBoxDontCheckHash.Checked = .DontCheckHash
			Me.CheckBoxDeflate.Checked = Not .DontRequestDeflate
			Me.CheckBoxZip.Checked = Not .DontRequestGzip
			Me.CheckBoxBrotli.Checked = Not .DontRequestBrotli

			' Case Else sends Default, and any other value, to the default-proxy radio.
			Select Case .Proxy
				Case ProxyType.Specify
					Me.SpecifyProxyRadio.Checked = True
					Me.ProxyURITextBox.Text = .ProxyUri.ToString
					Me.ProxyBypassListTextBox.Text = String.Join("; ", .ProxyByPassList)
					Me.ProxyBypassLocalCheckBox.Checked = .ProxyByPassLocal
					Me.ProxyUseDefaultCredential.Checked = .ProxyUseDefaultCredential
					Me.ProxyUsernameTextBox.Text = .ProxyUserName
					Me.ProxyPasswordTextBox.Text = .ProxyPassword
				Case ProxyType.NoProxy
					Me.NoProxyRadio.Checked = True
				Case Else
					Me.DefaultProxyRadio.Checked = True
			End Select
			' The "/" division gives a Double, so 30000 shows as "30", but 1500 shows as "1.5".
			' MakeSetting rejects "1.5" as not an integer until it is edited.
			Me.ConnectionTimeoutComboBox.Text = (.ConnectTimeout / 1000).ToString
			Me.StreamTimeoutComboBox.Text = (.ReadWriteTimeout / 1000).ToString
			Me.EncryptionCheck.Checked = .UseEncryption
			Me.EncryptKeyTextBox.Text = .EncryptionKey
			Me.AutoSplitCheckBox.Checked = .AutoSplit
			Me.SplitSizeComboBox.Text = .SplitSizeMB.ToString
			Me.ComboBoxEscapeString.Text = .EscapeString
			Me.HideUnencFileCheckBox.Checked = .HideUnencryptedFile
			Me.HideUnencDirCheckBox.Checked = .HideUnencryptedDirectory
		End With
		' This runs once every value is in place, because handlers that fire while the controls
		' load may see only part of the state.
		UpdateEnabled()
	End Sub

	Private Sub SettingNameTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SettingNameTextBox.TextChanged
		UpdateEnabled()
	End Sub

	Private targeturi As Uri
	Private Sub URITextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles URITextBox.TextChanged
		If Not Uri.TryCreate(URITextBox.Text, UriKind.Absolute, targeturi) Then
			targeturi = Nothing
		End If
		UpdateEnabled()
	End Sub

	''' <summary>
	''' One handler serves every checkbox and radio whose state changes which other controls are
	''' enabled.
	''' </summary>
	Private Sub CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SpecifyProxyRadio.CheckedChanged, DefaultProxyRadio.CheckedChanged, ProxyUseDefaultCredential.CheckedChanged, NoProxyRadio.CheckedChanged, EncryptionCheck.CheckedChanged, HideUnencFileCheckBox.CheckedChanged, HideUnencDirCheckBox.CheckedChanged, DontSaveCheckBox.CheckedChanged, AutoSplitCheckBox.CheckedChanged
		UpdateEnabled()
	End Sub

	''' <summary>
	''' The setting under test is built on its own, so closing the test window leaves Tag and the
	''' dialog unchanged.
	''' </summary>
	Private Sub TestButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TestButton.Click
		Dim setting = MakeSetting()
		If setting Is Nothing Then Exit Sub

		Using form As New BoxConnectionTestForm
			form.Setting = setting
			form.ShowDialog()
		End Using
	End Sub

	Private Sub OKButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OKButton.Click
		Dim setting = MakeSetting()
		If setting Is Nothing Then Exit Sub

		' Tag is replaced by a new object rather than changed in place, so a cancelled dialog
		' leaves the caller's original setting as it was.
		Tag = setting
		DialogResult = System.Windows.Forms.DialogResult.OK
	End Sub

	''' <summary>
	''' Checks the fields in order and stops at the first one that fails: it shows a message, moves
	''' focus to that control and returns Nothing. Every caller treats Nothing as "stay in the
	''' dialog".
	''' </summary>
	Private Function MakeSetting() As BoxConnectionSetting
		Dim targeturi As Uri = Nothing
		If Not Uri.TryCreate(Me.URITextBox.Text, UriKind.Absolute, targeturi) Then
			targeturi = Nothing
			MessageBox.Show(("Enter valid URI."))
			Me.URITextBox.Focus()
			Return Nothing
		ElseIf targeturi.Scheme <> BoxFs.Scheme Then
			MessageBox.Show(("Unsupported scheme"))
			Me.URITextBox.Focus()
			Return Nothing
		ElseIf targeturi.UserInfo.Length > 0 OrElse targeturi.Host.Length > 0 OrElse targeturi.Query.Length > 0 OrElse targeturi.Fragment.Length > 0 Then
			MessageBox.Show("Enter valid URI." & vbCrLf & "host, userinfo, query, or fragment are not supported on this scheme.")
			Me.URITextBox.Focus()
			Return Nothing
		End If
		Dim value As Integer
		' The upper limit Integer.MaxValue \ 1000 = 2147483 means the later multiplication by 1000
		' gives at most 2147483000, which fits in an Integer.
		If Not Integer.TryParse(Me.ConnectionTimeoutComboBox.Text, value) OrElse value < 0 OrElse value > Integer.MaxValue \ 1000 Then
			MessageBox.Show(("Enter valid number."))
			Me.ConnectionTimeoutComboBox.Focus()
			Return Nothing
		End If
		If Not Integer.TryParse(Me.StreamTimeoutComboBox.Text, value) OrElse value < 0 OrElse value > Integer.MaxValue \ 1000 Then
			MessageBox.Show(("Enter valid number."))
			Me.StreamTimeoutComboBox.Focus()
			Return Nothing
		End If
		' Split size is only checked for being an integer; zero and negative values get through.
		If Not Integer.TryParse(Me.SplitSizeComboBox.Text, value) Then
			MessageBox.Show(("Enter valid number."))
			Me.SplitSizeComboBox.Focus()
			Return Nothing
		End If

		Dim setting As New BoxConnectionSetting
		setting.Name = Me.SettingNameTextBox.Text
		setting.TargetUri = targeturi

		setting.DontSave = Me.DontSaveCheckBox.Checked
		' When saving is turned off, the credentials are cleared before PersistAuthInfo, which is
		' called in both branches.
		If setting.DontSave Then
			setting.SetUserPass("", "")
		Else
			setting.SetUserPass(Me.UserNameTextBox.Text, Me.PasswordTextBox.Text)
		End If
		setting.PersistAuthInfo()

		' SelectedItem must not be Nothing here; Load selects an entry in both combos from the
		' incoming setting.
		setting.DownloadFilenameNormalization = CType([Enum].Parse(GetType(UCSNormalization), DownloadFilenameNormalization2ComboBox.SelectedItem.ToString), UCSNormalization)
		setting.UploadFilenameNormalization = CType([Enum].Parse(GetType(UCSNormalization), Me.UploadFilenameNormalization2ComboBox.SelectedItem.ToString), UCSNormalization)
		setting.DontCheckHash = Me.CheckBoxDontCheckHash.Checked
		setting.DontRequestGzip = Not Me.CheckBoxZip.Checked
		setting.DontRequestDeflate = Not Me.CheckBoxDeflate.Checked
		setting.DontRequestBrotli = Not Me.CheckBoxBrotli.Checked

		Dim proxyuri As Uri = Nothing
		' These defaults stay in effect when no proxy is specified, so the setting then gets a
		' Nothing URI and no bypass entries.
		Dim bypasslist As String() = {}
		If Me.SpecifyProxyRadio.Checked Then
			If Not Uri.TryCreate(Me.ProxyURITextBox.Text, UriKind.Absolute, proxyuri) Then
				MessageBox.Show(("Enter valid Proxy URI."))
				Me.ProxyURITextBox.Focus()
				Return Nothing
			ElseIf proxyuri.Scheme <> Uri.UriSchemeHttp AndAlso proxyuri.Scheme <> Uri.UriSchemeHttps Then
				MessageBox.Show("Enter valid Proxy URI." & vbCrLf & "Only http and https are supported.")
				Me.ProxyURITextBox.Focus()
				Return Nothing
			ElseIf proxyuri.UserInfo.Length > 0 OrElse proxyuri.PathAndQuery.Length > 1 OrElse proxyuri.Fragment.Length > 0 Then
				MessageBox.Show("Enter valid URI." & vbCrLf & "userinfo, path, query, or fragment are not supported.")
				Me.ProxyURITextBox.Focus()
				Return Nothing
			End If
			' This WebProxy is built only to check the input; prx is never copied into the
			' setting, which keeps only the raw values.
			Dim prx As System.Net.WebProxy
			Try
				prx = New System.Net.WebProxy(proxyuri)
			Catch ex As Exception
				MessageBox.Show(("Enter valid Proxy URI."))
				Me.ProxyURITextBox.Focus()
				Return Nothing
			End Try
			Try
				' Entries may be separated by spaces, commas or semicolons, so "a; b,c" gives
				' three entries. Load joins them with "; ", so the text survives a round trip.
				' Assigning them to BypassList is what catches entries the proxy cannot accept.
				bypasslist = Me.ProxyBypassListTextBox.Text.Split({" "c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
				prx.BypassList = bypasslist
			Catch ex As Exception
				MessageBox.Show(("Enter valid Proxy Bypass list."))
				Me.ProxyBypassListTextBox.Focus()
				Return Nothing
			End Try
			If Not Me.ProxyUseDefaultCredential.Checked Then
				Try
					Dim backslash As Integer = Me.ProxyUsernameTextBox.Text.IndexOf("\")
					If backslash >= 0 Then
						prx.Credentials = New System.Net.NetworkCredential(Me.ProxyUsernameTextBox.Text.Substring(backslash + 1), Me.ProxyPasswordTextBox.Text, Me.ProxyUsernameTextBox.Text.Substring(0, backslash))
					Else
						prx.Credentials = New System.Net.NetworkCredential(Me.ProxyUsernameTextBox.Text, Me.ProxyPasswordTextBox.Text)
					End If
				Catch ex As Exception
					MessageBox.Show(("Enter valid Proxy username and password."))
					Me.ProxyUsernameTextBox.Focus()
					Return Nothing
				End Try
			End If
		End If
		' Maps the three radios to ProxyType; only Specify carries the proxy fields, and the other
		' two leave them unset.
		If Me.DefaultProxyRadio.Checked Then
			setting.Proxy = ProxyType.Default
		ElseIf Me.SpecifyProxyRadio.Checked Then
			setting.Proxy = ProxyType.Specify
			setting.ProxyUri = proxyuri
			setting.ProxyByPassList = bypasslist
			setting.ProxyByPassLocal = Me.ProxyBypassLocalCheckBox.Checked
			setting.ProxyUseDefaultCredential = Me.ProxyUseDefaultCredential.Checked
			setting.ProxyUserName = Me.ProxyUsernameTextBox.Text
			setting.ProxyPassword = Me.ProxyPasswordTextBox.Text
		Else
			setting.Proxy = ProxyType.NoProxy
		End If
		' Parse cannot fail or overflow here because the same text passed the checks above; for
		' example "30" is stored as 30000.
		setting.ConnectTimeout = Integer.Parse(Me.ConnectionTimeoutComboBox.Text) * 1000
		setting.ReadWriteTimeout = Integer.Parse(Me.StreamTimeoutComboBox.Text) * 1000

		setting.UseEncryption = Me.EncryptionCheck.Checked
		setting.EncryptionKey = Me.EncryptKeyTextBox.Text
		setting.AutoSplit = Me.AutoSplitCheckBox.Checked
		setting.SplitSizeMB = Integer.Parse(Me.SplitSizeComboBox.Text)
		setting.EscapeString = Me.ComboBoxEscapeString.Text
		setting.HideUnencryptedFile = Me.HideUnencFileCheckBox.Checked
		setting.HideUnencryptedDirectory = Me.HideUnencDirCheckBox.Checked

		Return setting
	End Function
	''' <summary>
	''' Works out every enabled state from the current control values alone, so calling it any
	''' number of times gives the same result.
	''' </summary>
	Sub UpdateEnabled()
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
		' The escape string applies when encryption or splitting is on, so it is enabled if either
		' one is checked.
		Me.ComboBoxEscapeString.Enabled = Me.EncryptionCheck.Checked OrElse Me.AutoSplitCheckBox.Checked
		Me.HideUnencFileCheckBox.Enabled = Me.EncryptionCheck.Checked
		Me.HideUnencDirCheckBox.Enabled = Me.EncryptionCheck.Checked

		Dim targeturi As Uri = Nothing
		' This is only a light check: OK needs an absolute URI and a non-empty name, and Test
		' needs only the URI. The scheme and path rules are left to MakeSetting.
		If Not Uri.TryCreate(Me.URITextBox.Text, UriKind.Absolute, targeturi) Then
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
	''' The whole form must pass MakeSetting before authorization runs. When DoAuthorization returns
	''' True, the names it obtained are copied back into the boxes.
	''' </summary>
	Private Sub ButtonAuth_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonAuth.Click
		Dim setting = MakeSetting()
		If setting Is Nothing Then Exit Sub

		Try
			If setting.DoAuthorization(Me, setting.TargetUri, False) Then
				Me.UserNameTextBox.Text = setting.UserName
				Me.PasswordTextBox.Text = setting.Password
			End If
		Catch ex As Exception
			MessageBox.Show("Authorization Fail" & vbCrLf & ex.ToString)
		End Try
		UpdateEnabled()
	End Sub

	''' <summary>
	''' This clears only the text boxes; the stored setting changes only when MakeSetting runs
	''' through OK.
	''' </summary>
	Private Sub ButtonClear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonClear.Click
		Me.UserNameTextBox.Text = ""
		Me.PasswordTextBox.Text = ""
		UpdateEnabled()
	End Sub
End Class
