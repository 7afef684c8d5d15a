Imports Valrador.Fs

''' <summary>
''' One folder shown in a MainForm, kept in its back/forward history.
''' </summary>
Public Class HistoryNode
    Private pId As ResourceId

    Public Sub New(ByVal id As ResourceId)
        pId = id
    End Sub

    Public ReadOnly Property Id() As ResourceId
        Get
            Return pId
        End Get
    End Property
End Class
