' Edits a FileConnectionSetting held in Tag. Load copies its fields into the controls, and the
' handlers for the name, path and two check boxes call UpdateEnabled so OK and the dependent
' inputs follow what is typed. OK asks MakeSetting for a checked copy and puts it in Tag only if
' MakeSetting returns one. Browse fills the path box from a folder picker. Tag must hold a
' FileConnectionSetting before the form loads.
Imports System.Xml.Serialization

''' <summary>
''' Form for FileConnectionSetting. The caller puts the setting in Tag; after OK, Tag holds an
''' edited copy of it.
''' </summary>
Public Class FileConnectionSettingForm

    ''' <summary>
    ''' Reads Tag each time, so after OK it returns the new copy. A Tag of another type makes
    ''' DirectCast throw.
    ''' </summary>
    Private ReadOnly Property Setting() As FileConnectionSetting
        Get
            Return DirectCast(Me.Tag, FileConnectionSetting)
        End Get
    End Property

    Private Sub FileConnectionSettingForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = FileConnectionSetting.GetDefaultFavicon
        Dim setting As FileConnectionSetting = Me.Setting
        SettingNameTextBox.Text = setting.Name
        ' A new setting may have no TargetUri; the path box then keeps its designer text.
        If setting.TargetUri IsNot Nothing Then URITextBox.Text = setting.TargetUri.ToString()
        EncryptionCheck.Checked = setting.UseEncryption
        EncryptKeyTextBox.Text = setting.EncryptionKey
        AutoSplitCheckBox.Checked = setting.AutoSplit
        SplitSizeComboBox.Text = setting.SplitSizeMB.ToString
        ComboBoxEscapeString.Text = setting.EscapeString
        HideUnencFileCheckBox.Checked = setting.HideUnencryptedFile
        HideUnencDirCheckBox.Checked = setting.HideUnencryptedDirectory
        ' Setting the text and check values above may raise no change events when the values are
        ' unchanged, so the enabled states are set here once.
        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Only these four controls feed UpdateEnabled, so they alone are wired to it.
    ''' </summary>
    Private Sub Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles SettingNameTextBox.TextChanged, URITextBox.TextChanged, EncryptionCheck.CheckedChanged, AutoSplitCheckBox.CheckedChanged
        UpdateEnabled()
    End Sub

    Private Sub BrowseButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BrowseButton.Click
        Using dlg As New FolderBrowserDialog()
            ' SelectedPath is a plain path such as C:\data; MakeSetting accepts it because
            ' Uri.TryCreate turns an absolute local path into a file URI.
            If dlg.ShowDialog(Me) = DialogResult.OK Then URITextBox.Text = dlg.SelectedPath
        End Using
    End Sub

    Private Sub OKButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Dim setting As FileConnectionSetting = MakeSetting()
        If setting Is Nothing Then
            Return
        End If
        ' Tag is replaced only after validation, so a failed OK leaves the caller's setting in
        ' place.
        Me.Tag = setting
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' A local path or a file URI is taken; the folder is stored as a file URI ending with "/".
    ''' Returns Nothing after showing a message when a field is wrong. The setting in Tag is copied
    ''' through XML, so the fields this form does not show are kept.
    ''' </summary>
    Private Function MakeSetting() As FileConnectionSetting
        Dim target As Uri = Nothing
        If Not Uri.TryCreate(URITextBox.Text, UriKind.Absolute, target) OrElse target.Scheme <> Uri.UriSchemeFile Then
            MessageBox.Show("Enter valid folder.")
            URITextBox.Focus()
            Return Nothing
        End If
        Dim splitsize As Integer
        ' A bad number is rejected only when auto split is on. With it off, "abc" leaves splitsize
        ' 0 and the stored SplitSizeMB is kept.
        If Not Integer.TryParse(SplitSizeComboBox.Text, splitsize) AndAlso AutoSplitCheckBox.Checked Then
            MessageBox.Show("Enter valid number.")
            SplitSizeComboBox.Focus()
            Return Nothing
        End If

        ' The edits below go to the deserialized copy, so the object the caller passed in is never
        ' changed.
        Dim xs As New XmlSerializer(GetType(FileConnectionSetting))
        Dim sw As New System.IO.StringWriter()
        xs.Serialize(sw, Me.Setting)
        Dim setting As FileConnectionSetting = DirectCast(xs.Deserialize(New System.IO.StringReader(sw.ToString())), FileConnectionSetting)

        setting.Name = SettingNameTextBox.Text
        setting.TargetUri = UriUtil.AddLastSlash(target)
        setting.UseEncryption = EncryptionCheck.Checked
        setting.EncryptionKey = EncryptKeyTextBox.Text
        setting.AutoSplit = AutoSplitCheckBox.Checked
        ' Zero or negative values keep the old size; for example "0" with auto split on passes the
        ' check above but changes nothing here.
        If splitsize > 0 Then setting.SplitSizeMB = splitsize
        setting.EscapeString = ComboBoxEscapeString.Text
        setting.HideUnencryptedFile = HideUnencFileCheckBox.Checked
        setting.HideUnencryptedDirectory = HideUnencDirCheckBox.Checked
        Return setting
    End Function

    Private Sub UpdateEnabled()
        Dim target As Uri = Nothing
        ' OK is enabled for any absolute URI; the file-scheme check happens only in MakeSetting.
        OKButton.Enabled = SettingNameTextBox.Text.Length > 0 AndAlso Uri.TryCreate(URITextBox.Text, UriKind.Absolute, target)
        EncryptKeyTextBox.Enabled = EncryptionCheck.Checked
        SplitSizeComboBox.Enabled = AutoSplitCheckBox.Checked
        ' The escape string box is enabled when either encryption or auto split is on.
        ComboBoxEscapeString.Enabled = EncryptionCheck.Checked OrElse AutoSplitCheckBox.Checked
    End Sub
End Class
