' Shows and edits the metadata of one remote resource in a dialog: name, size, three timestamps,
' four attribute flags and a list of named properties. The resource comes either as a ResourceInfo
' given directly or as a ResourceId that is fetched through MainForm. Edits to the named
' properties go to a clone, so the untouched original stays available for comparison. OK and Apply
' first write the edited properties, then write the timestamps and attributes only if they differ
' from the original. Apply then reloads from the returned result, while OK raises PropertyUpdated
' and closes.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports Valrador.Fs

Public Class PropertyForm

    ''' <summary>
    ''' Snapshot as loaded. Save code compares against it, and RefreshProperty reads the displayed
    ''' fields from it.
    ''' </summary>
    Private pOriginalInfo As ResourceInfo
    ''' <summary>
    ''' Working clone of pOriginalInfo. Only its Properties collection is edited, and UpdatePropList
    ''' displays it.
    ''' </summary>
    Private pCurrentInfo As ResourceInfo
    ''' <summary>
    ''' Enables the Apply button. Checkbox changes, validated time fields and property add or delete
    ''' set it.
    ''' </summary>
    Private pDirty As Boolean
    Private pTargetId As ResourceId
    Private pMainForm As MainForm
    ''' <summary>
    ''' Its Ability flags decide which fields are editable and which values are written back on
    ''' save.
    ''' </summary>
    Private pFs As FsBase
    ''' <summary>
    ''' Raised after a successful OK, or after an Apply that produced a result, so the owner can
    ''' refresh its view.
    ''' </summary>
    Public Event PropertyUpdated As EventHandler

#Region "Properties"
    Public Property MainForm() As MainForm
        Get
            Return pMainForm
        End Get
        Set(ByVal value As MainForm)
            pMainForm = value
        End Set
    End Property
    ''' <summary>
    ''' Before the window handle exists, the setter only stores the id, and the Load handler
    ''' performs the fetch later.
    ''' </summary>
    Public Property Target() As ResourceId
        Get
            Return pTargetId
        End Get
        Set(ByVal value As ResourceId)
            pTargetId = value
            If IsHandleCreated Then
                ReloadProperty(value)
            End If
        End Set
    End Property

    Public Property ResourceInfo() As ResourceInfo
        Get
            Return pOriginalInfo
        End Get
        Set(ByVal value As ResourceInfo)
            pOriginalInfo = value
            ' Clones the given info so that property edits never touch the original, and clears
            ' the dirty flag.
            pCurrentInfo = CType(pOriginalInfo.Clone(), ResourceInfo)
            pDirty = False
            If Created Then
                RefreshProperty()
            End If
        End Set
    End Property

    Public Property Fs() As FsBase
        Get
            Return pFs
        End Get
        Set(ByVal value As FsBase)
            pFs = value
        End Set
    End Property
#End Region

    Private Sub PropertyForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Icon = My.Resources.CarotDAV
        ' Fetches by id only when no ResourceInfo was supplied beforehand.
        If pOriginalInfo Is Nothing Then
            ReloadProperty(pTargetId)
        Else
            RefreshProperty()
        End If
    End Sub

    Private Sub PropListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles PropListView.SelectedIndexChanged
        ' With several rows selected, nothing changes. With exactly one row, the editor is filled
        ' from the ResourceProperty stored in the row's Tag.
        If PropListView.SelectedItems.Count = 0 Then
            UpdateWindow()
        ElseIf PropListView.SelectedItems.Count = 1 Then
            Dim prop As ResourceInfo.ResourceProperty = CType(PropListView.SelectedItems(0).Tag, ResourceInfo.ResourceProperty)
            ElementValueTextBox.Text = prop.Value
            ElementNameTextBox.Text = prop.Name
            UpdateWindow()
        End If
    End Sub

    Private Sub ElementNameTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ElementNameTextBox.TextChanged
        UpdateWindow()
    End Sub

    ''' <summary>
    ''' Rejects a name with a leading or trailing colon, which keeps focus in the box. An empty name
    ''' is accepted.
    ''' </summary>
    Private Sub ElementNameTextBox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ElementNameTextBox.Validating
        If ElementNameTextBox.Text.Length = 0 Then
            e.Cancel = False
        ElseIf ElementNameTextBox.Text.EndsWith(":", StringComparison.Ordinal) Then
            e.Cancel = True
        ElseIf ElementNameTextBox.Text.StartsWith(":", StringComparison.Ordinal) Then
            e.Cancel = True
        Else
            e.Cancel = False
        End If
    End Sub

    Private Sub ElementContentTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ElementValueTextBox.TextChanged
        UpdateWindow()
    End Sub

    Private Sub PropAddButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PropAddButton.Click
        Dim name As String = ElementNameTextBox.Text
        Dim val As String = ElementValueTextBox.Text
        ' An existing name is replaced in place and marked "Changed". A new, non-empty name is
        ' appended and marked "Added". An empty name that matches nothing is ignored.
        Dim i As Integer = pCurrentInfo.Properties.IndexOf(name)
        If i >= 0 Then
            pCurrentInfo.Properties(i) = New ResourceInfo.ResourceProperty(name, val, "Changed", False)
            pDirty = True
            UpdatePropList()
        ElseIf ElementNameTextBox.Text.Length > 0 Then
            pCurrentInfo.Properties.Add(name, val, "Added", False)
            pDirty = True
            UpdatePropList()
        End If
    End Sub

    Private Sub PropDelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PropDelButton.Click
        ' Deletion is keyed by the name in the text box, not by the selected row.
        Dim name As String = ElementNameTextBox.Text
        Dim i As Integer = pCurrentInfo.Properties.IndexOf(name)
        If i >= 0 Then
            pCurrentInfo.Properties.Remove(name)
            pDirty = True
            UpdatePropList()
        End If
    End Sub

    Private Sub UpdatePropList()
        PropListView.BeginUpdate()
        ' Rebuilds every row from pCurrentInfo. Each row's Tag keeps its ResourceProperty for the
        ' selection handler.
        PropListView.Items.Clear()
        Dim li As ListViewItem
        Dim rp As ResourceInfo.ResourceProperty
        For Each rp In pCurrentInfo.Properties
            li = New ListViewItem(New String() {rp.Name, rp.Value, rp.StateDescription})
            li.Tag = rp
            PropListView.Items.Add(li)
        Next
        PropListView.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)
        PropListView.EndUpdate()
        UpdateWindow()
    End Sub

    Private Sub OKButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Dim ret As ReturnedInfo = Nothing
        ' Properties are written first. A Nothing result stops here and leaves the dialog open, so
        ' nothing else is written.
        If pCurrentInfo.CanSetInfo Then
            ret = MainForm.Fs_SetResourceInfo(pCurrentInfo, pOriginalInfo)
            If ret Is Nothing Then
                Return
            End If
        End If
        Dim newProp As New ResourceProperties
        ' Times are parsed with the current culture, the same culture RefreshProperty uses to
        ' format them. Only fields whose Ability flag is set are filled.
        If (pFs.Ability And FsAbility.LastModifiedTime) <> 0 Then
            newProp.LastModifiedTime = _
                DateTime.Parse(TextBoxLastModifiedTime.Text, System.Globalization.CultureInfo.CurrentCulture)
        End If
        If (pFs.Ability And FsAbility.CreationTime) <> 0 Then
            newProp.CreationTime = _
                DateTime.Parse(TextBoxCreationTime.Text, System.Globalization.CultureInfo.CurrentCulture)
        End If
        If (pFs.Ability And FsAbility.LastAccessTime) <> 0 Then
            newProp.LastAccessTime = _
                DateTime.Parse(TextBoxLastAccessTime.Text, System.Globalization.CultureInfo.CurrentCulture)
        End If
        If (pFs.Ability And FsAbility.Attribute) <> 0 Then
            ' Starts from the original attributes, clears the four editable flags and then sets
            ' the checked ones, so Directory and any other bits survive. Example: original
            ' ReadOnly|Directory (17) with only Hidden checked gives 16 then 16 Or 2 = 18.
            newProp.Attributes = pOriginalInfo.Attribute
            newProp.Attributes = newProp.Attributes And (Not FileAttributes.ReadOnly) And _
                (Not FileAttributes.Hidden) And (Not FileAttributes.System) And (Not FileAttributes.Archive)
            If CheckBoxReadOnly.Checked Then
                newProp.Attributes = newProp.Attributes Or FileAttributes.ReadOnly
            End If
            If CheckBoxHidden.Checked Then
                newProp.Attributes = newProp.Attributes Or FileAttributes.Hidden
            End If
            If CheckBoxSystem.Checked Then
                newProp.Attributes = newProp.Attributes Or FileAttributes.System
            End If
            If CheckBoxArchive.Checked Then
                newProp.Attributes = newProp.Attributes Or FileAttributes.Archive
            End If
        End If
        ' Calls the file system only when some attribute or time differs from the original.
        If pOriginalInfo.Attribute <> newProp.Attributes OrElse _
            pOriginalInfo.LastModifiedTime <> newProp.LastModifiedTime OrElse _
            pOriginalInfo.CreationTime <> newProp.CreationTime OrElse _
            pOriginalInfo.LastAccessTime <> newProp.LastAccessTime Then
            ret = MainForm.Fs_SetProperties(pOriginalInfo.Id, newProp)
            If ret Is Nothing Then
                Return
            End If
        End If
        ' Reached only if neither call returned Nothing.
        RaiseEvent PropertyUpdated(Me, EventArgs.Empty)
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub m_CancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_CancelButton.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    ''' <summary>
    ''' Same save sequence as OK, but the dialog stays open afterwards.
    ''' </summary>
    Private Sub ApplyButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ApplyButton.Click
        Dim ret As ReturnedInfo = Nothing
        If pCurrentInfo.CanSetInfo Then
            ret = MainForm.Fs_SetResourceInfo(pCurrentInfo, pOriginalInfo)
            If ret Is Nothing Then
                Return
            End If
        End If
        Dim newProp As New ResourceProperties
        If (pFs.Ability And FsAbility.LastModifiedTime) <> 0 Then
            newProp.LastModifiedTime = _
                DateTime.Parse(TextBoxLastModifiedTime.Text, System.Globalization.CultureInfo.CurrentCulture)
        End If
        If (pFs.Ability And FsAbility.CreationTime) <> 0 Then
            newProp.CreationTime = _
                DateTime.Parse(TextBoxCreationTime.Text, System.Globalization.CultureInfo.CurrentCulture)
        End If
        If (pFs.Ability And FsAbility.LastAccessTime) <> 0 Then
            newProp.LastAccessTime = _
                DateTime.Parse(TextBoxLastAccessTime.Text, System.Globalization.CultureInfo.CurrentCulture)
        End If
        If (pFs.Ability And FsAbility.Attribute) <> 0 Then
            newProp.Attributes = pOriginalInfo.Attribute
            newProp.Attributes = newProp.Attributes And (Not FileAttributes.ReadOnly) And _
                (Not FileAttributes.Hidden) And (Not FileAttributes.System) And (Not FileAttributes.Archive)
            If CheckBoxReadOnly.Checked Then
                newProp.Attributes = newProp.Attributes Or FileAttributes.ReadOnly
            End If
            If CheckBoxHidden.Checked Then
                newProp.Attributes = newProp.Attributes Or FileAttributes.Hidden
            End If
            If CheckBoxSystem.Checked Then
                newProp.Attributes = newProp.Attributes Or FileAttributes.System
            End If
            If CheckBoxArchive.Checked Then
                newProp.Attributes = newProp.Attributes Or FileAttributes.Archive
            End If
        End If
        If pOriginalInfo.Attribute <> newProp.Attributes OrElse _
            pOriginalInfo.LastModifiedTime <> newProp.LastModifiedTime OrElse _
            pOriginalInfo.CreationTime <> newProp.CreationTime OrElse _
            pOriginalInfo.LastAccessTime <> newProp.LastAccessTime Then
            ret = MainForm.Fs_SetProperties(pOriginalInfo.Id, newProp)
            If ret Is Nothing Then
                Return
            End If
        End If
        ' ret is still Nothing only when no call was made. In that case the display is simply
        ' redrawn from the original. Otherwise the form reloads from the latest result: a
        ' ResourceInfo is used directly, and a ResourceId is fetched again.
        If ret Is Nothing Then
            RefreshProperty()
        Else
            RaiseEvent PropertyUpdated(Me, EventArgs.Empty)
            ReloadProperty(ret)
        End If
    End Sub

    ''' <summary>
    ''' Recomputes control states from the Ability flags, the working property list and the dirty
    ''' flag. Almost every handler calls it after changing state.
    ''' </summary>
    Private Sub UpdateWindow()
        TextBoxLastModifiedTime.ReadOnly = (pFs.Ability And FsAbility.LastModifiedTime) = 0
        TextBoxCreationTime.ReadOnly = (pFs.Ability And FsAbility.CreationTime) = 0
        TextBoxLastAccessTime.ReadOnly = (pFs.Ability And FsAbility.LastAccessTime) = 0
        Dim f As Boolean = (pFs.Ability And FsAbility.Attribute) <> 0
        CheckBoxReadOnly.Enabled = f
        CheckBoxHidden.Enabled = f
        CheckBoxSystem.Enabled = f
        CheckBoxArchive.Enabled = f
        ' Property editing needs both CanSetInfo on the resource and the Property ability on the
        ' file system.
        If pCurrentInfo.CanSetInfo AndAlso (pFs.Ability And FsAbility.Property) <> 0 Then
            Dim name As String = ElementNameTextBox.Text
            Dim i As Integer = pCurrentInfo.Properties.IndexOf(name)
            ' For a name that already exists, the button reads "Update" and is enabled only when
            ' the value text differs from the stored one, so an unchanged value cannot be
            ' resubmitted.
            If i >= 0 Then
                If pCurrentInfo.Properties(i).Value = ElementValueTextBox.Text Then
                    PropAddButton.Enabled = False
                    PropAddButton.Text = "Update"
                Else
                    PropAddButton.Enabled = True
                    PropAddButton.Text = "Update"
                End If
                PropDelButton.Enabled = True
            ElseIf ElementNameTextBox.Text.Length > 0 Then
                PropAddButton.Enabled = True
                PropAddButton.Text = "Add"
                PropDelButton.Enabled = False
            Else
                PropAddButton.Enabled = False
                PropAddButton.Text = "Update"
                PropDelButton.Enabled = False
            End If
        Else
            ' When property editing is not allowed, the editors become read-only. Nothing here
            ' sets them back to editable.
            ElementNameTextBox.ReadOnly = True
            ElementValueTextBox.ReadOnly = True
            PropAddButton.Enabled = False
            PropDelButton.Enabled = False
        End If
        ' OK stays enabled even when nothing is dirty. Apply needs pending changes.
        If pDirty Then
            ApplyButton.Enabled = True
            OKButton.Enabled = True
        Else
            ApplyButton.Enabled = False
            OKButton.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Accepts either a ResourceInfo, used as is, or a ResourceId, fetched with Fs_GetInfo. It
    ''' resets both the original and the working copy from the result.
    ''' </summary>
    Public Sub ReloadProperty(ByVal re As ReturnedInfo)
        Dim ri As ResourceInfo = TryCast(re, ResourceInfo)
        If ri Is Nothing Then
            Dim ge As ResourceId = CType(re, ResourceId)
            ri = MainForm.Fs_GetInfo(ge, False)
        End If
        pTargetId = ri.Id
        pOriginalInfo = ri
        pCurrentInfo = CType(pOriginalInfo.Clone(), ResourceInfo)
        pDirty = False
        ' RefreshProperty can flip checkboxes, and their CheckedChanged handler sets pDirty.
        ' Clearing the flag again afterwards keeps a fresh load from counting as an edit.
        RefreshProperty()
        pDirty = False
        UpdateWindow()
    End Sub

    ''' <summary>
    ''' Header, text fields and checkboxes come from the original info. The property list comes from
    ''' the working copy through UpdatePropList.
    ''' </summary>
    Public Sub RefreshProperty()
        Text = "Property of " & pOriginalInfo.Id.Uri.ToString()
        UriTextBox.Text = pOriginalInfo.Id.Uri.ToString()
        TextBoxName.Text = UriUtil.GetLastName(pOriginalInfo.Id.Uri)
        ' Size uses the invariant culture. The times use the current culture so the Validating and
        ' save parsers can read them back.
        SizeTextBox.Text = pOriginalInfo.Size.ToString(System.Globalization.CultureInfo.InvariantCulture)
        TextBoxLastModifiedTime.Text = pOriginalInfo.LastModifiedTime.ToString(System.Globalization.CultureInfo.CurrentCulture)
        TextBoxCreationTime.Text = pOriginalInfo.CreationTime.ToString(System.Globalization.CultureInfo.CurrentCulture)
        TextBoxLastAccessTime.Text = pOriginalInfo.LastAccessTime.ToString(System.Globalization.CultureInfo.CurrentCulture)
        CheckBoxReadOnly.Checked = (pOriginalInfo.Attribute And FileAttributes.ReadOnly) <> 0
        CheckBoxHidden.Checked = (pOriginalInfo.Attribute And FileAttributes.Hidden) <> 0
        CheckBoxSystem.Checked = (pOriginalInfo.Attribute And FileAttributes.System) <> 0
        CheckBoxDirectory.Checked = (pOriginalInfo.Attribute And FileAttributes.Directory) <> 0
        CheckBoxArchive.Checked = (pOriginalInfo.Attribute And FileAttributes.Archive) <> 0
        UpdatePropList()
    End Sub

    ''' <summary>
    ''' The Directory box is included here, so toggling it marks the form dirty, but the save code
    ''' never writes it back.
    ''' </summary>
    Private Sub CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxReadOnly.CheckedChanged, CheckBoxHidden.CheckedChanged, CheckBoxDirectory.CheckedChanged, CheckBoxSystem.CheckedChanged, CheckBoxArchive.CheckedChanged
        pDirty = True
        UpdateWindow()
    End Sub

    ''' <summary>
    ''' Runs only after Validating accepted the text. It marks the form dirty even if the text is
    ''' unchanged.
    ''' </summary>
    Private Sub TextBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxLastModifiedTime.Validated, TextBoxCreationTime.Validated, TextBoxLastAccessTime.Validated
        pDirty = True
        UpdateWindow()
    End Sub

    Private Sub TextBoxLastModifiedTime_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles TextBoxLastModifiedTime.Validating
        Dim d As DateTime
        ' TryParse without a culture uses the current culture, matching the parse done on save. An
        ' unparsable value cancels validation and keeps focus in the box.
        e.Cancel = Not DateTime.TryParse(TextBoxLastModifiedTime.Text, d)
    End Sub

    Private Sub TextBoxCreationTime_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles TextBoxCreationTime.Validating
        Dim d As DateTime
        e.Cancel = Not DateTime.TryParse(TextBoxCreationTime.Text, d)
    End Sub

    Private Sub TextBoxLastAccessTime_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles TextBoxLastAccessTime.Validating
        Dim d As DateTime
        e.Cancel = Not DateTime.TryParse(TextBoxLastAccessTime.Text, d)
    End Sub

End Class
