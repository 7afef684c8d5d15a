''' <summary>
''' The request line or a header line could not be parsed.
''' </summary>
Public Class MyHttpServerBadRequestException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
