' Holds a name, size, last-write time and collection flag for a resource, filled directly, copied
' from a ResourceInfo, or read from a local file or directory path.
Namespace Valrador.Fs

Public Class SimpleResourceInfo
    Public Sub New()

    End Sub
    Sub New(ByVal name As String, ByVal size As Long, ByVal lastmodified As DateTime, ByVal iscollection As Boolean)
        Me.Name = name
        Me.Size = size
        LastModifiedTime = lastmodified
        Me.IsCollection = iscollection
    End Sub
    Sub New(ByVal ri As ResourceInfo)
        ' A missing Id leaves Name as Nothing instead of failing on ToString.
        Name = If(ri.Id Is Nothing, Nothing, ri.Id.ToString)
        Size = ri.Size
        LastModifiedTime = ri.LastModifiedTime
        IsCollection = ri.IsCollection
    End Sub
    Public Shared Function CreateLocal(ByVal path As String) As SimpleResourceInfo
        ' A path that is neither an existing file nor an existing directory yields Nothing, so
        ' callers must check the result.
        If System.IO.File.Exists(path) Then
            Dim fi As New System.IO.FileInfo(path)
            Dim sri As New SimpleResourceInfo
            With sri
                .Name = path
                .Size = fi.Length
                .LastModifiedTime = fi.LastWriteTime
                .IsCollection = False
            End With
            Return sri
        ElseIf System.IO.Directory.Exists(path) Then
            Dim di As New System.IO.DirectoryInfo(path)
            Dim sri As New SimpleResourceInfo
            With sri
                ' Name keeps the path exactly as passed, and directories always report size zero.
                .Name = path
                .Size = 0
                .LastModifiedTime = di.LastWriteTime
                .IsCollection = True
            End With
            Return sri
        Else
            Return Nothing
        End If
    End Function

    Public Name As String = Nothing
    Public Size As Long
    Public LastModifiedTime As DateTime
    Public IsCollection As Boolean
End Class
End Namespace
