''' <summary>
''' A MenuStrip that acts on the click which activates its window, instead of swallowing it.
''' </summary>
Public Class NoEatMenuStrip
    Inherits MenuStrip

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        MyBase.WndProc(m)
        If m.Msg = NoEatToolStrip.WM_MOUSEACTIVATE AndAlso m.Result = New IntPtr(NoEatToolStrip.MA_ACTIVATEANDEAT) Then
            m.Result = New IntPtr(NoEatToolStrip.MA_ACTIVATE)
        End If
    End Sub
End Class
