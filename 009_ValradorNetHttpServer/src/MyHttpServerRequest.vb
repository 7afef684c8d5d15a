Imports System.Collections.Specialized

Public Class MyHttpServerRequest
    Implements IDisposable

    Friend Sub New(ByVal requestline As String, ByVal method As String, ByVal requesturi As Uri, ByVal headers As NameValueCollection, ByVal inputstream As IO.Stream, ByVal contentlength As Long)
        Me.RequestLine = requestline
        Me.Method = method
        Me.RequestUri = requesturi
        Me.Headers = headers
        Me.InputStream = inputstream
        Me.ContentLength = contentlength
    End Sub

#Region "Properties"
    Public ReadOnly Property RequestLine As String
    Public ReadOnly Property Method As String
    ''' <summary>
    ''' Absolute uri built from the Host header; Nothing when it cannot be built.
    ''' </summary>
    Public Property RequestUri As Uri
    Public ReadOnly Property Headers As NameValueCollection
    ''' <summary>
    ''' Request body; reads 0 at its end. Disposing it skips the unread rest.
    ''' </summary>
    Public ReadOnly Property InputStream As IO.Stream
    ''' <summary>
    ''' Content-Length header, or -1 when there is none (e.g. chunked).
    ''' </summary>
    Public ReadOnly Property ContentLength As Long

    Public ReadOnly Property UserAgent As String
        Get
            Return Headers("User-Agent")
        End Get
    End Property
#End Region

#Region "IDisposable Support"
    Public Sub Dispose() Implements IDisposable.Dispose
        InputStream.Dispose()
    End Sub
#End Region

End Class
