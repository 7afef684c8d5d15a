''' <summary>
''' Widens toolbar items so they fill the bar's spare width, then lets the base layout place them.
''' Items anchored both left and right, and every text box, share the width that remains after
''' visible fixed-size items, margins, the overflow button and padding are taken off.
''' </summary>
Public Class RightAlignToolStrip
    Inherits ToolStrip

    Public Sub New()
        MyBase.New()

    End Sub

    Public Sub New(ByVal ParamArray items() As System.Windows.Forms.ToolStripItem)
        MyBase.New(items)

    End Sub

    ''' <summary>
    ''' アイテムの並びや大きさを再計算する
    ''' </summary>
    Protected Overrides Sub OnLayout(ByVal e As System.Windows.Forms.LayoutEventArgs)
        Dim extendedWidth As Integer = DisplayRectangle.Width
        Dim rightAlignedItemCount As Integer = 0

        ' With a zero or negative display width nothing is measured, so the count stays zero and
        ' the stretch pass is skipped.
        If extendedWidth > 0 Then

            For index As Integer = 0 To Items.Count - 1

                If Not Items(index).Visible Then
                    Continue For
                End If

                '左右の外側の余白は差し引く
                extendedWidth -= Items(index).Margin.Horizontal

                ' Both anchor bits must be set; an item anchored on one side only counts as fixed
                ' size unless it is a text box.
                If (Items(index).Anchor And (AnchorStyles.Left Or AnchorStyles.Right)) = (AnchorStyles.Left Or AnchorStyles.Right) Then
                    '両端に伸縮するItemは後で面倒みる
                    rightAlignedItemCount += 1
                ElseIf TypeOf Items(index) Is ToolStripTextBox Then
                    '両端に伸縮するItemは後で面倒みる
                    rightAlignedItemCount += 1
                Else
                    '固定サイズのItemの幅を差し引いておく
                    extendedWidth -= Items(index).Width
                End If

            Next

            '拡張ボタンがあるとき
            If OverflowButton.Visible Then
                '拡張ボタンの左右の余白+幅を差し引く
                extendedWidth -= OverflowButton.Margin.Horizontal
                extendedWidth -= OverflowButton.Width
            End If

            '内余白を差し引く
            extendedWidth -= Padding.Horizontal
            ' One pixel more than the inner padding is held back.
            extendedWidth -= 1

        End If

        If extendedWidth > 0 AndAlso rightAlignedItemCount > 0 Then

            ' Every visible item loses AutoSize here, stretchable or not, so the base layout keeps
            ' the current widths.
            For index As Integer = 0 To Items.Count - 1
                '非表示なら対象外
                If Not Items(index).Visible Then
                    Continue For
                End If

                '再構築時のレイアウトの伸縮を禁止
                Items(index).AutoSize = False
                '両端に伸縮するItem
                If (Items(index).Anchor And (AnchorStyles.Left Or AnchorStyles.Right)) = (AnchorStyles.Left Or AnchorStyles.Right) Then
                    ' Each share comes from the remaining width and count: 100 pixels over 3 items
                    ' gives 33, 33, then 34, so the last item takes the remainder.
                    Items(index).Width = extendedWidth \ rightAlignedItemCount
                    Items(index).Invalidate()

                    extendedWidth -= Items(index).Width
                    rightAlignedItemCount -= 1
                ElseIf TypeOf Items(index) Is ToolStripTextBox Then
                    Items(index).Width = extendedWidth \ rightAlignedItemCount
                    Items(index).Invalidate()

                    extendedWidth -= Items(index).Width
                    rightAlignedItemCount -= 1

                End If

            Next
        End If

        MyBase.OnLayout(e)
    End Sub

End Class
