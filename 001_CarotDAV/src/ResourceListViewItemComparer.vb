Imports Valrador.Fs

''' <summary>
''' Orders the rows of MainForm's list. The sort string names a column of
''' MainForm.ResourceListViewColumnNames, with a leading "-" for descending order ("Size",
''' "-Last Modified"); an empty or unknown string sorts by name. Folders always come first, and
''' rows that compare equal are ordered by name.
''' </summary>
Public Class ResourceListViewItemComparer
    Implements IComparer

    Private pColumn As Integer
    Private pDescending As Boolean

    Public Sub New(ByVal sortstring As String)
        If sortstring Is Nothing Then sortstring = ""
        pDescending = sortstring.StartsWith("-", StringComparison.Ordinal)
        pColumn = Math.Max(0, Array.IndexOf(MainForm.ResourceListViewColumnNames, sortstring.TrimStart("-"c)))
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim lx As ListViewItem = DirectCast(x, ListViewItem)
        Dim ly As ListViewItem = DirectCast(y, ListViewItem)
        Dim rx As ResourceInfo = TryCast(lx.Tag, ResourceInfo)
        Dim ry As ResourceInfo = TryCast(ly.Tag, ResourceInfo)
        Dim r As Integer = 0
        If rx IsNot Nothing AndAlso ry IsNot Nothing Then
            If rx.IsCollection <> ry.IsCollection Then Return If(rx.IsCollection, -1, 1)
            Select Case pColumn
                Case 1
                    r = String.Compare(rx.Id.Uri.ToString, ry.Id.Uri.ToString, StringComparison.Ordinal)
                Case 3
                    r = rx.Size.CompareTo(ry.Size)
                Case 4
                    r = rx.LastModifiedTime.CompareTo(ry.LastModifiedTime)
                Case 5
                    r = rx.CreationTime.CompareTo(ry.CreationTime)
            End Select
        End If
        If r = 0 AndAlso pColumn > 0 AndAlso pColumn < lx.SubItems.Count AndAlso pColumn < ly.SubItems.Count Then
            r = String.Compare(lx.SubItems(pColumn).Text, ly.SubItems(pColumn).Text, StringComparison.CurrentCultureIgnoreCase)
        End If
        If r = 0 Then r = String.Compare(lx.Text, ly.Text, StringComparison.CurrentCultureIgnoreCase)
        Return If(pDescending, -r, r)
    End Function
End Class
