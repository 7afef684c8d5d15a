Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports CarotDAV
Imports Xunit

''' <summary>
''' The program's WebDAV server on a free loopback port, serving one File connection ("Local files")
''' over a folder of its own.
''' </summary>
Public Class DAVServerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own server, folder and
    ''' port.
    ''' </summary>
    Private ReadOnly pServer As New DAVServer()
    Private ReadOnly pFolder As String = Path.Combine(Path.GetTempPath(), "davserver-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly pRoot As String
    ''' <summary>
    ''' Holds the response text of the latest Send; each call replaces it.
    ''' </summary>
    Private pBody As String

    Public Sub New()
        Directory.CreateDirectory(pFolder)
        ' The 5-byte "hello" is what the PROPFIND test expects as getcontentlength and what the
        ' MOVE test reads back.
        File.WriteAllText(Path.Combine(pFolder, "a.txt"), "hello")
        Dim cs As New Valrador.Fs.File.FileConnectionSetting()
        cs.Name = "Local files"
        ' The trailing separator makes the folder itself the connection's target.
        cs.TargetUri = New Uri(pFolder & Path.DirectorySeparatorChar)
        pServer.Setting = New WebDAVClientSetting()
        pServer.Setting.ConnectionSettings.Add(cs)
        ' Binding to port 0 lets the system choose a free loopback port; the listener is stopped
        ' again so the server can bind the same number.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        pServer.ServerPort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        pServer.IpAddress = "127.0.0.1"
        pServer.ServerName = "test"
        pServer.Start()
        ' Built from the port the server started on; every Send target and Destination is relative
        ' to it.
        pRoot = "http://127.0.0.1:" & pServer.ServerPort & "/"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        pServer.Stop()
        pServer.Dispose()
        ' Recursive delete also removes everything the test created in the folder.
        Directory.Delete(pFolder, True)
    End Sub

    ''' <summary>Sends one request and returns its status; the response text goes to pBody.</summary>
    Private Function Send(ByVal method As String, ByVal target As String, Optional ByVal body As String = Nothing, Optional ByVal destination As String = Nothing) As Integer
        Dim req = CType(WebRequest.Create(pRoot & target), HttpWebRequest)
        req.Method = method
        ' Depth 1 asks for the collection and its immediate members, which is what the listing
        ' checks match on.
        If method = "PROPFIND" Then req.Headers.Add("Depth", "1")
        ' Destination must be an absolute URL, so pRoot is put in front of the relative path.
        If destination IsNot Nothing Then req.Headers.Add("Destination", pRoot & destination)
        If body IsNot Nothing Then
            Dim data = Encoding.UTF8.GetBytes(body)
            ' The length is set before the request stream is opened, as HttpWebRequest needs for a
            ' body of known size.
            req.ContentLength = data.Length
            Using st = req.GetRequestStream()
                st.Write(data, 0, data.Length)
            End Using
        End If
        Dim res As HttpWebResponse
        Try
            res = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            res = CType(ex.Response, HttpWebResponse)
        End Try
        Using sr As New StreamReader(res.GetResponseStream())
            pBody = sr.ReadToEnd()
        End Using
        res.Close()
        Return CInt(res.StatusCode)
    End Function

    <Fact> Public Sub PropfindListsConnectionsAndFolder()
        Assert.Equal(207, Send("PROPFIND", ""))
        ' The root lists each connection by name as a collection, with its space escaped.
        Assert.Contains("<D:href>" & pRoot & "Local%20files/</D:href>", pBody)
        Assert.Equal(207, Send("PROPFIND", "Local%20files/"))
        ' The href has to be followed directly by getcontentlength 5, the byte count of "hello".
        Assert.Contains("<D:href>" & pRoot & "Local%20files/a.txt</D:href><D:propstat><D:prop><D:getcontentlength>5<", pBody)
    End Sub

    <Fact> Public Sub PutThenGetFileWithEscapedNameAndPutOverIt()
        ' PUT to a name that does not exist yet answers 204 here; the second PUT below replaces
        ' the content.
        Assert.Equal(204, Send("PUT", "Local%20files/b%20c.txt", "uploaded"))
        Assert.Equal("uploaded", File.ReadAllText(Path.Combine(pFolder, "b c.txt")))
        Assert.Equal(200, Send("GET", "Local%20files/b%20c.txt"))
        Assert.Equal("uploaded", pBody)
        Send("PUT", "Local%20files/b%20c.txt", "replaced")
        Assert.Equal("replaced", File.ReadAllText(Path.Combine(pFolder, "b c.txt")))
    End Sub

    <Fact> Public Sub MkcolMoveWithoutOverwriteHeaderAndDelete()
        Assert.Equal(201, Send("MKCOL", "Local%20files/sub"))
        Assert.True(Directory.Exists(Path.Combine(pFolder, "sub")))
        ' No Overwrite header is sent; moving onto a free name in the new folder answers 201.
        Assert.Equal(201, Send("MOVE", "Local%20files/a.txt", destination:="Local%20files/sub/b.txt"))
        Assert.Equal("hello", File.ReadAllText(Path.Combine(pFolder, "sub", "b.txt")))
        ' DELETE on a collection, with trailing slash, removes the folder along with its contents.
        Assert.Equal(204, Send("DELETE", "Local%20files/sub/"))
        Assert.False(Directory.Exists(Path.Combine(pFolder, "sub")))
    End Sub

    <Fact> Public Sub ProppatchSetsModifiedTime()
        ' Win32LastModifiedTime in the urn:schemas-microsoft-com: namespace sets the file's last
        ' write time, which is compared in UTC below.
        Assert.Equal(207, Send("PROPPATCH", "Local%20files/a.txt", "<?xml version=""1.0""?><D:propertyupdate xmlns:D=""DAV:"" xmlns:Z=""urn:schemas-microsoft-com:""><D:set><D:prop><Z:Win32LastModifiedTime>Wed, 01 Jan 2020 00:00:00 GMT</Z:Win32LastModifiedTime></D:prop></D:set></D:propertyupdate>"))
        Assert.Equal(New DateTime(2020, 1, 1, 0, 0, 0, DateTimeKind.Utc), File.GetLastWriteTimeUtc(Path.Combine(pFolder, "a.txt")))
    End Sub

    <Fact> Public Sub MissingPathIsNotFound()
        Assert.Equal(404, Send("GET", "Local%20files/missing.txt"))
        ' A first segment that names no connection is not found either.
        Assert.Equal(404, Send("PROPFIND", "Nothing/"))
    End Sub
End Class
