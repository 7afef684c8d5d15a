''' <summary>
''' The peer closed the connection before sending a request.
''' </summary>
Public Class MyHttpServerConnectionClosedException
    Inherits Exception

    Public Sub New()
        MyBase.New("Connection closed by peer.")
    End Sub
End Class
