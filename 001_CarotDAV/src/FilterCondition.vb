''' <summary>
''' The text typed in the search box, matched against names in the list.
''' </summary>
Public Class FilterCondition
    Private pOriginalString As String

    Public Sub New(ByVal str As String)
        pOriginalString = str
    End Sub

    Public ReadOnly Property OriginalString() As String
        Get
            Return pOriginalString
        End Get
    End Property
End Class
