''' <summary>
''' A ToolStrip that acts on the click which activates its window, instead of swallowing it.
''' </summary>
Public Class NoEatToolStrip
    Inherits ToolStrip

    Friend Const WM_MOUSEACTIVATE As Integer = &H21
    Friend Const MA_ACTIVATE As Integer = 1
    Friend Const MA_ACTIVATEANDEAT As Integer = 2

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        MyBase.WndProc(m)
        If m.Msg = WM_MOUSEACTIVATE AndAlso m.Result = New IntPtr(MA_ACTIVATEANDEAT) Then
            m.Result = New IntPtr(MA_ACTIVATE)
        End If
    End Sub
End Class
