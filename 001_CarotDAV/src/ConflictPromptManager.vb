' Remembers, for each conflict type, an action the user chose to apply to all later conflicts, so
' that repeated prompts can be skipped. Callers check IsRegistered before GetAction, and
' RegisterAction stores only results marked ToAll. Retry choices clear the stored entry so the
' next conflict of that type prompts again.
Imports Valrador.Fs.FileSystemProvider.Core

Public Class ConflictPromptManager

    Private pActionDic As New Dictionary(Of ConflictType, ConflictAction)


    ''' <summary>
    ''' A stored NoConfliction action counts as unregistered, so the caller prompts again.
    ''' </summary>
    Public Function IsRegistered(ByVal type As ConflictType) As Boolean
        If type = ConflictType.NoConfliction Then
            Return True
        End If

        If pActionDic.ContainsKey(type) Then
            Dim a As ConflictAction = pActionDic(type)
            Return Not (a = ConflictAction.NoConfliction)
        End If

        Return False
    End Function

    Public Function GetAction(ByVal type As ConflictType) As ConflictAction
        If type = ConflictType.NoConfliction Then Return ConflictAction.NoConfliction
        ' The Dictionary indexer throws KeyNotFoundException for a type never stored, so
        ' IsRegistered must return True first.
        Return pActionDic(type)
    End Function

    Public Sub RegisterAction(ByVal r As ConflictPromptFormResult)
        If Not r.ToAll Then Return

        If r.Action = ConflictAction.Retry OrElse _
           r.Action = ConflictAction.AutoRetry Then
            'Retry時は、このコンフリクトは以前の設定をなかったことにし、再問い合わせさせなければならない
            pActionDic.Remove(r.Type)
        ElseIf pActionDic.ContainsKey(r.Type) Then
            pActionDic(r.Type) = r.Action
        Else
            pActionDic.Add(r.Type, r.Action)
        End If
    End Sub
End Class

Public Class ConflictPromptFormResult
    Public Type As ConflictType
    Public Action As ConflictAction
    Public ToAll As Boolean
End Class
