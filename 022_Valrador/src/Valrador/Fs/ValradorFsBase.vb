' Provides small helpers for file system settings: a check that two objects have exactly the same
' runtime type, and a set of times and attributes to apply to a resource. In that set,
' Date.MinValue and an attribute value of -1 mean "not set", and NeedUpdate reports whether any
' value was set.
Namespace Valrador.Fs

    Public Class SettingSupport

        Public Shared Function IsSameType(ByVal Object1 As Object, ByVal Object2 As Object) As Boolean
            ' Two Nothing values count as the same type; one Nothing and one object do not.
            If Object1 Is Nothing Then Return Object2 Is Nothing
            If Object2 Is Nothing Then Return False
            Return Object1.GetType Is Object2.GetType
        End Function

    End Class

    Public Class ResourceProperties

        Public LastModifiedTime As Date
        Public CreationTime As Date
        Public LastAccessTime As Date
        Public Attributes As System.IO.FileAttributes

        Public Sub New()
            ' Casting -1 to FileAttributes marks the attributes as not set.
            Me.New(Date.MinValue, Date.MinValue, Date.MinValue, CType(-1, System.IO.FileAttributes))
        End Sub

        Public Sub New(ByVal attr As System.IO.FileAttributes)
            Me.New(Date.MinValue, Date.MinValue, Date.MinValue, attr)
        End Sub

        Public Sub New(ByVal lmt As Date, ByVal crt As Date, ByVal lat As Date, ByVal attr As System.IO.FileAttributes)
            LastModifiedTime = lmt
            CreationTime = crt
            LastAccessTime = lat
            Attributes = attr
        End Sub

        Public ReadOnly Property NeedUpdate() As Boolean
            Get
                ' Example: New(FileAttributes.ReadOnly) has an attribute value of 1, so this
                ' returns True; the parameterless constructor leaves -1 and MinValue times, so the
                ' result is False.
                If CInt(Attributes) >= 0 Then Return True
                If LastModifiedTime > Date.MinValue OrElse _
                    CreationTime > Date.MinValue OrElse _
                    LastAccessTime > Date.MinValue Then Return True
                Return False
            End Get
        End Property

    End Class

End Namespace
