Imports System.Collections.Specialized

Public Class MyHttpServerResponse

#Region "Properties"
    Public Property StatusCode As Integer = 200
    Public Property StatusDescription As String = "OK"
    Public ReadOnly Property Headers As New NameValueCollection
    ''' <summary>
    ''' Sent as Content-Length unless SendChunked is set.
    ''' </summary>
    Public Property ContentLength As Long = 0
    Public Property SendChunked As Boolean = False
#End Region

End Class
