Option Strict On

''' <summary>
''' Carries a Valrador.Fs.ReturnedInfo together with a ChangeType saying what happened to a
''' resource; both values are fixed at construction and exposed only through read-only properties.
''' </summary>
Public Class ResourceChangedEventArgs
    Inherits System.EventArgs

    ''' <summary>
    ''' Without an explicit type, the change is reported as PropertyUpdate.
    ''' </summary>
    Public Sub New(ByVal re As Valrador.Fs.ReturnedInfo)
        _re = re
    End Sub

    Public Sub New(ByVal re As Valrador.Fs.ReturnedInfo, ByVal type As ChangeType)
        _re = re
        ' The field initializer runs before this body, so this assignment replaces the
        ' PropertyUpdate default.
        _type = type
    End Sub

    Private _type As ChangeType = ChangeType.PropertyUpdate
    Private _re As Valrador.Fs.ReturnedInfo

    Public ReadOnly Property ReturnedInfo() As Valrador.Fs.ReturnedInfo
        Get
            Return _re
        End Get
    End Property

    Public ReadOnly Property Type() As ChangeType
        Get
            Return _type
        End Get
    End Property

    Public Enum ChangeType
        Create
        Delete
        PropertyChange
        PropertyUpdate
    End Enum
End Class
