''' <summary>
''' A button that opens its assigned ContextMenuStrip just below itself when clicked or when the
''' Down arrow key is pressed, and tracks a visual-style push-button state for its look. Focus and
''' mouse enter/leave events move that state among Normal, Default and Hot, but leave it alone while
''' it is Pressed. Opening the menu sets Pressed, and the menu's Closed event, subscribed only for
''' that opening, sets it back to Default or Normal depending on focus.
''' </summary>
Public Class DropDownButton
    Inherits Button

    Private p_ButtonState As VisualStyles.PushButtonState
    Private p_DropDownRectangle As New Rectangle

    Public Sub New()
        MyBase.new()
    End Sub

    ''' <summary>
    ''' Each real change repaints the control; setting the same value again returns early, so
    ''' repeated mouse or focus events cause no redraw.
    ''' </summary>
    Private Property State() As VisualStyles.PushButtonState
        Get
            Return Me.p_ButtonState
        End Get
        Set(ByVal value As VisualStyles.PushButtonState)

            If (Me.p_ButtonState = value) Then
                Return
            End If

            Me.p_ButtonState = value

            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Down counts as an input key so the arrow reaches OnKeyDown and opens the menu instead of
    ''' moving focus; other keys follow the base rule.
    ''' </summary>
    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean

        If ((keyData <> Keys.Down) AndAlso (Not MyBase.IsInputKey(keyData))) Then
            Return False
        End If

        Return True
    End Function

    Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)

        If (State <> VisualStyles.PushButtonState.Pressed) Then
            State = VisualStyles.PushButtonState.Default
        End If

    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)

        If (State <> VisualStyles.PushButtonState.Pressed) Then
            State = VisualStyles.PushButtonState.Normal
        End If

    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)

        If (State <> VisualStyles.PushButtonState.Pressed) Then
            State = VisualStyles.PushButtonState.Hot
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)

        If (State <> VisualStyles.PushButtonState.Pressed) Then
            If (Me.Focused) Then
                State = VisualStyles.PushButtonState.Default
            Else
                State = VisualStyles.PushButtonState.Normal
            End If
        End If

    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        Me.ShowContextMenuStrip()
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal mevent As MouseEventArgs)

        ' Bounds is in the parent's coordinates, so the screen cursor is converted to the parent's
        ' client space before testing whether the release happened over the button.
        If (Bounds.Contains(Parent.PointToClient(Cursor.Position))) Then
            State = VisualStyles.PushButtonState.Hot
        ElseIf Me.Focused Then
            State = VisualStyles.PushButtonState.Default
        Else
            State = VisualStyles.PushButtonState.Normal
        End If
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal kevent As KeyEventArgs)

        If (kevent.KeyCode.Equals(Keys.Down)) Then
            Me.ShowContextMenuStrip()
        End If
    End Sub

    ''' <summary>
    ''' Pressed is set before the null check, so with no menu assigned the button stays Pressed and
    ''' hover and focus events no longer change it.
    ''' </summary>
    Private Sub ShowContextMenuStrip()
        State = VisualStyles.PushButtonState.Pressed

        If (Me.ContextMenuStrip Is Nothing) Then
            Return
        End If

        ' The handler is detached again in ContextMenuStrip_Closed, so repeated openings do not
        ' stack subscriptions.
        AddHandler Me.ContextMenuStrip.Closed, AddressOf ContextMenuStrip_Closed
        ContextMenuStrip.Show(Me, 0, Me.Height)
    End Sub

    Private Sub ContextMenuStrip_Closed(ByVal sender As Object, ByVal e As ToolStripDropDownClosedEventArgs)

        Dim cms As ContextMenuStrip = TryCast(sender, ContextMenuStrip)
        RemoveHandler cms.Closed, AddressOf ContextMenuStrip_Closed

        If (Me.Focused) Then
            State = VisualStyles.PushButtonState.Default
        Else
            State = VisualStyles.PushButtonState.Normal
        End If

    End Sub

    ''' <summary>
    ''' Example: Left 0, Width 9 gives 4.5, which Convert.ToInt32 rounds to even as 4; adding 9 Mod
    ''' 2 makes X 5, so the arrow spans X 3 to 8 and points down at 5.
    ''' </summary>
    Private Sub PaintArrow(ByVal g As Graphics, ByVal dropDownRect As Rectangle)

        Dim middle As New Point(Convert.ToInt32(dropDownRect.Left + dropDownRect.Width / 2), _
                                Convert.ToInt32(dropDownRect.Top + dropDownRect.Height / 2))

        'if the width is odd favor pushing it over one pixel right.
        middle.X += (dropDownRect.Width Mod 2)

        Dim arrow As Point() = {New Point(middle.X - 2, middle.Y - 1), _
                          New Point(middle.X + 3, middle.Y - 1), _
                          New Point(middle.X, middle.Y + 2)}

        g.FillPolygon(System.Drawing.SystemBrushes.ControlText, arrow)
    End Sub
End Class
