''' <summary>
''' A dialog that edits a WebDAVClientSetting object passed in through Tag: Load copies its values
''' into the controls, and OKButton_Click writes them back into the same object and closes with OK,
''' so the caller must set Tag before showing the form. UpdateEnabled enables OK only for a
''' parseable server IP and a port from 1 to 65535, and reruns when the drive checkbox changes or
''' the IP or port box is validated. The jump list, favicon, max file size and WebClient buttons act
''' at once through other classes rather than waiting for OK, and the master password button only
''' updates its text box.
''' </summary>
Public Class WebDAVClientSettingForm

    Private Sub WebDAVClientSettingForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Icon = My.Resources.CarotDAV

        Me.AutoMoundDriveLetterComboBox.BeginUpdate()
        Me.AutoMoundDriveLetterComboBox.Items.Clear()
        Me.AutoMoundDriveLetterComboBox.Items.Add("Auto")
        Dim driveArray() As String = System.Environment.GetLogicalDrives
        ' Chr(i + 65) runs from "D" to "Z", so A, B and C are never offered. A letter is left out
        ' when GetLogicalDrives already returns it as "X:\"; for example, with an existing D:\ the
        ' list starts "Auto", "E".
        For i As Integer = 3 To 25
            Dim drive As String = Chr(i + 65)
            For j As Integer = 0 To driveArray.Length - 1
                If driveArray(j).ToUpperInvariant = drive.ToUpperInvariant + ":\" Then
                    GoTo NEXT_LOOP
                End If
            Next j
            Me.AutoMoundDriveLetterComboBox.Items.Add(drive.ToUpperInvariant)
' The GoTo lands here so that a letter already in use skips the Add.
NEXT_LOOP:
        Next i

        Dim setting As WebDAVClientSetting = CType(Me.Tag, WebDAVClientSetting)
        Me.BackgroundImagepathTextBox.Text = setting.BackgroundImagePath
        Me.MasterPasswordTextBox.Text = setting.MasterPassword
        Me.ServerAutoEnableCheckBox.Checked = setting.AutoEnableDAVServer
        Me.ServerIPTextBox.Text = setting.ServerIP
        Me.ServerPortTextBox.Text = setting.ServerPort.ToString(System.Globalization.CultureInfo.InvariantCulture)
        ' Unchecked and "Auto" are the defaults when no item matches the stored letter, as with an
        ' empty string or a letter now taken by a drive; a stored "Auto" matches index 0 and
        ' checks the box.
        Me.AutoMoundDriveCheckBox.Checked = False
        Me.AutoMoundDriveLetterComboBox.SelectedIndex = 0
        For i As Integer = 0 To Me.AutoMoundDriveLetterComboBox.Items.Count - 1
            If Me.AutoMoundDriveLetterComboBox.Items(i).ToString.ToUpperInvariant = setting.AutoMoundDriveLetter.ToUpperInvariant Then
                Me.AutoMoundDriveCheckBox.Checked = True
                Me.AutoMoundDriveLetterComboBox.SelectedIndex = i
            End If
        Next i
        Me.AutoMoundDriveLetterComboBox.EndUpdate()
        Me.AutoMoundFolderCheckBox.Checked = setting.AutoMoundWebFolder

        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            Me.MaxSizeUpDown.Value = CType(NetDriveManager.ReadMaxFileSize(), Decimal)
        Else
            ' WebClient's registry value and service exist only on Windows.
            Me.MaxSizeChangeButton.Enabled = False
            Me.RebootWebClientButton.Enabled = False
        End If

        ' SetShieldIcon returns without effect on non-NT platforms or below version 6.
        WebDAVClientSettingForm.SetShieldIcon(Me.MaxSizeChangeButton, True)
        WebDAVClientSettingForm.SetShieldIcon(Me.RebootWebClientButton, True)

        ' This sets the initial enabled state from the values just loaded.
        UpdateEnabled()
    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click

        Dim setting As WebDAVClientSetting = CType(Me.Tag, WebDAVClientSetting)
        setting.BackgroundImagePath = Me.BackgroundImagepathTextBox.Text.Trim()
        setting.MasterPassword = MasterPasswordTextBox.Text
        setting.ServerIP = ServerIPTextBox.Text.Trim()
        setting.ServerPort = Integer.Parse(Me.ServerPortTextBox.Text.Trim, System.Globalization.CultureInfo.InvariantCulture)
        setting.AutoEnableDAVServer = Me.ServerAutoEnableCheckBox.Checked
        If Me.AutoMoundDriveCheckBox.Checked Then
            ' SelectedItem is never Nothing here, because Load selects an index and the combo box
            ' holds only its fixed items.
            setting.AutoMoundDriveLetter = Me.AutoMoundDriveLetterComboBox.SelectedItem.ToString
        Else
            ' The empty string matches no combo box item, so the next Load shows the option
            ' unchecked.
            setting.AutoMoundDriveLetter = ""
        End If
        setting.AutoMoundWebFolder = Me.AutoMoundFolderCheckBox.Checked

        ' Setting DialogResult closes the modal form.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Public Sub UpdateEnabled()
        Dim result As Boolean = True

        Me.AutoMoundDriveLetterComboBox.Enabled = Me.AutoMoundDriveCheckBox.Checked
        ' The button is disabled in portable mode and where jump lists are unsupported.
        Me.ClearJumpListButton.Enabled = (Not XmlSettingManager.IsPortable AndAlso TaskbarManager.IsSupportJumpList)

        Dim port As Integer = 0
        Dim ip As System.Net.IPAddress = Nothing
        ' The checks chain with AndAlso, so the first failure decides. "localhost" fails because
        ' TryParse accepts only address literals, and ports "0" and "65536" fail the range test
        ' while "8080" passes.
        result = result AndAlso System.Net.IPAddress.TryParse(Me.ServerIPTextBox.Text.Trim, ip)
        result = result AndAlso Integer.TryParse(Me.ServerPortTextBox.Text.Trim, port)
        result = result AndAlso port > 0 AndAlso port < 65536
        Me.OKButton.Enabled = result
    End Sub

    Private Sub CheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AutoMoundDriveCheckBox.CheckedChanged
        UpdateEnabled()
    End Sub

    Private Sub TextBox_Validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ServerPortTextBox.Validated, ServerIPTextBox.Validated
        UpdateEnabled()
    End Sub

    Private Sub BackgroundImageButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BackgroundImageButton.Click

        Me.OpenFileDialog1.Title = "Select Background Image"
        Me.OpenFileDialog1.CheckFileExists = True
        Me.OpenFileDialog1.CheckPathExists = True
        Me.OpenFileDialog1.Filter = "Image File(*.bmp,*.jpg,*.png)|*.bmp;*.jpg;*.png"
        Me.OpenFileDialog1.Multiselect = False

        ' The trailing backslash makes the prefix test below match only paths inside the settings
        ' folder.
        Dim setting As String = XmlSettingManager.SettingFolder & "\"

        If String.IsNullOrEmpty(BackgroundImagepathTextBox.Text) Then
            Me.OpenFileDialog1.FileName = setting & "background.png"
        Else
            Me.OpenFileDialog1.FileName = BackgroundImagepathTextBox.Text
        End If

        If OpenFileDialog1.ShowDialog(Me) <> System.Windows.Forms.DialogResult.OK Then Return

        If OpenFileDialog1.FileName.StartsWith(setting, StringComparison.OrdinalIgnoreCase) Then
            ' A file in the settings folder is stored relative to it, for example
            ' SettingFolder\background.png becomes "background.png"; any other file keeps its full
            ' path.
            BackgroundImagepathTextBox.Text = OpenFileDialog1.FileName.Substring(setting.Length)
        Else
            BackgroundImagepathTextBox.Text = OpenFileDialog1.FileName
        End If

    End Sub

    Private Sub SetMasterPasswordButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetMasterPasswordButton.Click
        ' Using disposes the child form. The text box changes only on OK, and the setting itself
        ' is updated only when this dialog's OK is clicked.
        Using form As New MasterPasswordChangeForm
            form.MasterPassword = Me.MasterPasswordTextBox.Text
            Dim ret As System.Windows.Forms.DialogResult = form.ShowDialog()
            If ret = Windows.Forms.DialogResult.OK Then
                Me.MasterPasswordTextBox.Text = form.NewMasterPassword
            End If
        End Using
    End Sub

    Private Sub ClearJumpListButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearJumpListButton.Click
        If MessageBox.Show(Me, "Are you sure to clear all Jump List?", "Confirm Jump List Clear", MessageBoxButtons.YesNo) <> Windows.Forms.DialogResult.Yes Then Return
        ' This clears the list at once, whether or not the dialog is later cancelled.
        TaskbarManager.ClearJumpList(MainForm.AppUserModelId)
    End Sub

    Private Sub ClearFaviconButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearFaviconButton.Click
        If MessageBox.Show(Me, "Are you sure to clear all Favicon Cache?", "Confirm Favicon Cache Clear", MessageBoxButtons.YesNo) <> Windows.Forms.DialogResult.Yes Then Return
        Dim faviconFolder As String = XmlSettingManager.FaviconFolder
        Try
            ' The recursive delete removes the whole cache folder. A missing folder counts as
            ' already cleared, and any other error is shown as the full exception text.
            System.IO.Directory.Delete(faviconFolder, True)
        Catch ex As System.IO.DirectoryNotFoundException
            ' Ignore directory not found exceptions.
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' These are Win32 P/Invoke declarations, and the private constructor keeps the class from
    ''' being instantiated.
    ''' </summary>
    Private NotInheritable Class NativeMethods

        Private Sub New()
            MyBase.New()
        End Sub

        Public Const BCM_FIRST As Integer = &H1600
        ''' <summary>
        ''' This is the button-control message that shows or hides the elevation shield, where
        ''' lParam 1 shows it and 0 hides it.
        ''' </summary>
        Public Const BCM_SETSHIELD As Integer = BCM_FIRST + 12

        <System.Runtime.InteropServices.DllImport("user32.dll")> _
        Public Shared Function SendMessage(ByVal hWnd As System.Runtime.InteropServices.HandleRef, _
                                       ByVal Msg As UInt32, _
                                       ByVal wParam As IntPtr, _
                                       ByVal lParam As IntPtr) As IntPtr
        End Function

        <System.Runtime.InteropServices.DllImport("shlwapi.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)> _
        Public Shared Function PathRelativePathTo(ByVal path As System.Text.StringBuilder, ByVal from As String, ByVal attrFrom As Integer, ByVal [to] As String, ByVal attrTo As Integer) As Boolean
        End Function

    End Class

    Public Shared Sub SetShieldIcon(ByVal targetButton As System.Windows.Forms.Button, ByVal showShield As Boolean)
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return
        If Environment.OSVersion.Version.Major < 6 Then Return

        ' The shield is drawn by the native button, so the control must use the system flat style
        ' for BCM_SETSHIELD to take effect.
        targetButton.FlatStyle = System.Windows.Forms.FlatStyle.System

        ' HandleRef keeps the managed button alive for the native call, and reading Handle creates
        ' the window handle if it does not exist yet.
        Dim hWndButton As New System.Runtime.InteropServices.HandleRef(targetButton, targetButton.Handle)
        Dim ret As IntPtr = NativeMethods.SendMessage(hWndButton, _
            NativeMethods.BCM_SETSHIELD, _
            IntPtr.Zero, _
            If(showShield, New IntPtr(1), IntPtr.Zero))
    End Sub

    Private Sub MaxSizeChangeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MaxSizeChangeButton.Click
        ' The value is written immediately, independent of OK, and this form's handle goes along
        ' with it.
        NetDriveManager.WriteMaxFileSize(Convert.ToInt64(Me.MaxSizeUpDown.Value), Me.Handle)
    End Sub

    Private Sub RebootWebClientButton_Click(sender As Object, e As EventArgs) Handles RebootWebClientButton.Click
        ' Like the size change, this runs at once and passes this form's handle.
        NetDriveManager.RebootWebClient(Me.Handle)
    End Sub
End Class
