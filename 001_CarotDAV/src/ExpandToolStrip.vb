''' <summary>
''' A ToolStrip whose ExpandItem takes all the width the other items leave free.
''' </summary>
Public Class ExpandToolStrip
    Inherits ToolStrip

    Private pExpandItem As ToolStripItem

    Public Sub New()
        MyBase.New()
    End Sub

    Public Property ExpandItem() As ToolStripItem
        Get
            Return pExpandItem
        End Get
        Set(ByVal value As ToolStripItem)
            pExpandItem = value
            ' Lays the strip out again at once, so the new item gets its width.
            PerformLayout()
        End Set
    End Property

    Protected Overrides Sub OnLayout(ByVal e As System.Windows.Forms.LayoutEventArgs)
        ' A hidden item, or one not in Items, is left to the base layout.
        If pExpandItem IsNot Nothing AndAlso pExpandItem.Visible AndAlso Items.Contains(pExpandItem) Then
            ' Example: for a 400-wide DisplayRectangle with padding 2 on each side, one other item
            ' 100 wide with margin 2, and an expand margin of 2, the result is 400 - 4 - 1 - 2 -
            ' 100 - 2 = 291.
            Dim extendedWidth As Integer = DisplayRectangle.Width - Padding.Horizontal - 1
            For index As Integer = 0 To Items.Count - 1
                If Not Items(index).Available Then Continue For
                extendedWidth -= Items(index).Margin.Horizontal
                If Items(index) IsNot pExpandItem Then
                    extendedWidth -= Items(index).GetPreferredSize(Size.Empty).Width
                End If
            Next
            If OverflowButton.Visible Then
                extendedWidth -= OverflowButton.Margin.Horizontal + OverflowButton.Width
            End If
            ' When the other items already fill the strip, the expand item keeps its last size.
            If extendedWidth > 0 Then
                pExpandItem.AutoSize = False
                pExpandItem.Width = extendedWidth
                ' Mono lays a hosted control out at its preferred size, 0 wide for a TextBox.
                If TypeOf pExpandItem Is ToolStripControlHost Then DirectCast(pExpandItem, ToolStripControlHost).Control.MinimumSize = New Size(extendedWidth, 0)
            End If
        End If
        ' The base layout runs last, so it places the items using the width set above.
        MyBase.OnLayout(e)
    End Sub
End Class
