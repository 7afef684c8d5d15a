''' <summary>
''' Keeps an ignore-all choice across prompts. RegisterAction acts only on results with ToAll set:
''' Ignore turns it on and Retry turns it off. IgnoreAll reports the current choice.
''' </summary>
Public Class ErrorPromptManager
    Private pIgnoreAll As Boolean


    Public Function IgnoreAll() As Boolean
        Return pIgnoreAll
    End Function

    Public Sub RegisterAction(ByVal r As ErrorPromptFormResult)
        If r.ToAll = False Then
            Exit Sub
        End If

        If r.Action = ErrorAction.Ignore Then
            pIgnoreAll = True
        ElseIf r.Action = ErrorAction.Retry Then
            pIgnoreAll = False
        End If
    End Sub
End Class
