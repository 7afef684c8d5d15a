' STAND-IN: the maker's version file that the program's version check (MainForm's
' pVersionChecker) fetches from its VersionCheckUri setting. GET /version/<name> answers the file
' <name> kept in ServiceFolder("version"); PUT /version/<name> stores its body there. The file
' holds the newest version on its first line, as "2.1.5".
Imports System.Net

Public Class Version
    Implements IStandIn

    Public ReadOnly Property Name As String Implements IStandIn.Name
        Get
            Return "version"
        End Get
    End Property

    Public Sub Handle(ctx As HttpListenerContext, path As String) Implements IStandIn.Handle
        Dim file As String = IO.Path.Combine(ServiceFolder(Name), IO.Path.GetFileName(path))
        If ctx.Request.HttpMethod = "PUT" Then
            IO.File.WriteAllBytes(file, ReadBody(ctx))
            Reply(ctx, 204, Nothing, New Byte() {})
        ElseIf IO.File.Exists(file) Then
            Reply(ctx, 200, "text/plain", IO.File.ReadAllBytes(file))
        Else
            Reply(ctx, 404, "text/plain", "no version file")
        End If
    End Sub
End Class
