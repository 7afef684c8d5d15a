Imports System.Drawing
Imports System.Windows.Forms

Namespace Valrador.Fs
    ''' <summary>
    ''' Lists shared links: each row of Data is "path" TAB "status" TAB "link". The selected links
    ''' can be copied to the clipboard.
    ''' </summary>
    Public Class LinkListForm
        Inherits Form

        Private ReadOnly List As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}

        Public Sub New()
            Me.ClientSize = New Size(560, 240)
            Me.StartPosition = FormStartPosition.CenterParent
            List.Columns.Add("Path", 200)
            List.Columns.Add("Status", 80)
            List.Columns.Add("Link", 260)
            Dim copy As New Button With {.Text = "Copy Links", .Dock = DockStyle.Bottom}
            AddHandler copy.Click, AddressOf CopyButton_Click
            Me.Controls.Add(List)
            Me.Controls.Add(copy)
        End Sub

        Public WriteOnly Property Data() As String()
            Set(ByVal value As String())
                List.Items.Clear()
                For Each row As String In value
                    ' The two extra tabs make sure there are at least three parts: "p" splits into
                    ' "p", "", "", and any columns after the third are dropped.
                    Dim cols As String() = (row & vbTab & vbTab).Split(vbTab.Chars(0))
                    List.Items.Add(New ListViewItem(New String() {cols(0), cols(1), cols(2)}))
                Next
            End Set
        End Property

        Private Sub CopyButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            Dim links As New List(Of String)
            ' Copies the selected rows, or every row when none is selected.
            For Each item As ListViewItem In If(List.SelectedItems.Count > 0, CType(List.SelectedItems, IEnumerable), List.Items)
                ' Rows with an empty link cell are skipped.
                If item.SubItems(2).Text <> "" Then links.Add(item.SubItems(2).Text)
            Next
            ' Links are joined one per line, and the clipboard is left unchanged when no row has a
            ' link.
            If links.Count > 0 Then Clipboard.SetText(String.Join(vbCrLf, links.ToArray))
        End Sub
    End Class
End Namespace
