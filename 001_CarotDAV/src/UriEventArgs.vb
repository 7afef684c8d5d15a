''' <summary>
''' Event data that carries a single URI, fixed at construction and exposed read-only.
''' </summary>
Public Class UriEventArgs
    Inherits System.EventArgs

    Private _target As System.Uri

    Public Sub New(ByVal target As System.Uri)
        _target = target
    End Sub

    Public ReadOnly Property Target As System.Uri
        Get
            Return _target
        End Get
    End Property
End Class
