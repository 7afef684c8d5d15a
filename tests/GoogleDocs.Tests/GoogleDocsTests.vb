Imports System.IO
Imports System.Text
Imports Valrador.Fs
Imports Valrador.Fs.GoogleDocs
Imports Xunit

''' <summary>
''' Each Connect writes into the plug-in's shared settings object, so every client built afterwards
''' talks to the local test server.
''' </summary>
Public Module StandIn
    ''' <summary>The stand-ins' base address: STANDINS_URL, else http://127.0.0.1:8790/.</summary>
    Public Function Base() As String
        ' An unset STANDINS_URL gives Nothing, which If replaces with the local default; an empty
        ' value is kept as it is.
        Return If(Environment.GetEnvironmentVariable("STANDINS_URL"), "http://127.0.0.1:8790/")
    End Function

    ''' <summary>Points the plug-in at the stand-in; the stand-in's user with its password unless one is given.</summary>
    Public Function Connect(Optional password As String = Nothing) As GoogleDocsFs
        ' Default is a shared instance, so these writes reach every client the process builds
        ' later.
        Dim s As Valrador.Fs.GoogleDocs.My.MySettings = Valrador.Fs.GoogleDocs.My.MySettings.Default
        s("ClientLoginUri") = Base() & "googledocs/accounts/ClientLogin"
        s("FeedUri") = Base() & "googledocs/feeds/default/private/full/"
        Dim setting As New GoogleDocsConnectionSetting With {.TargetUri = New Uri("gdocs:/")}
        ' The user and password come from environment variables when they are set, else from fixed
        ' test values; a given password replaces only the password.
        setting.SetUserPass(If(Environment.GetEnvironmentVariable("STANDIN_GOOGLEDOCS_USER"), "docsuser@example.com"),
                            If(password, If(Environment.GetEnvironmentVariable("STANDIN_GOOGLEDOCS_PASSWORD"), "docspass")))
        Return DirectCast(setting.GetClient, GoogleDocsFs)
    End Function

    Public Function NewFolder(fs As GoogleDocsFs) As ResourceId
        ' The random name keeps runs apart, and the new folder is looked up again by URI so the
        ' returned id is the one GetInfo gives.
        Dim id As ResourceId = DirectCast(fs.CreateCollection(fs.GetInfo(New Uri("gdocs:/")).Id, "t " & Guid.NewGuid.ToString("N")), ResourceId)
        Return fs.GetInfo(id.Uri).Id
    End Function

    Public Function Upload(fs As GoogleDocsFs, parent As ResourceId, name As String, data As Byte()) As ResourceId
        Dim st As Stream = fs.OpenWrite(parent, name, data.Length, Nothing)
        st.Write(data, 0, data.Length)
        Return DirectCast(fs.CloseWrite(st), ResourceId)
    End Function

    Public Function Download(fs As GoogleDocsFs, id As ResourceId) As Byte()
        Using st As Stream = fs.OpenRead(id, 0, -1), ms As New MemoryStream
            st.CopyTo(ms)
            Return ms.ToArray
        End Using
    End Function
End Module

Public Class GoogleDocsFsTests
    <Fact> Public Sub FileOperations()
        Dim fs As GoogleDocsFs = Connect()
        Dim root As ResourceId = NewFolder(fs)
        Dim data As Byte() = Enumerable.Range(0, 5000).Select(Function(i) CByte(i Mod 251)).ToArray
        Dim a As ResourceId = Upload(fs, root, "a b.bin", data)
        ' The # in c#d has to be written as %23 when the file is addressed by URI, as the lookup
        ' below does.
        Upload(fs, root, "c#d", Encoding.UTF8.GetBytes("second"))
        Dim sub1 As ResourceId = fs.GetInfo(DirectCast(fs.CreateCollection(root, "sub"), ResourceId).Uri).Id
        Upload(fs, sub1, "e", {1, 2})
        Assert.Equal(data, Download(fs, fs.GetInfo(a.Uri).Id))
        Assert.Equal("second", Encoding.UTF8.GetString(Download(fs, fs.GetInfo(New Uri(root.Uri, "c%23d")).Id)))
        fs.Delete(a)
        Assert.Throws(Of RemoteResourceNotFoundException)(Function() fs.GetInfo(a.Uri))
        ' The deleted file is gone from the listing, and the folder comes before the remaining
        ' file.
        Assert.Equal({"sub", "c#d"}, fs.GetEntries(root).Select(Function(x) UriUtil.GetLastName(x.Id.Uri)).ToArray)
        Assert.Equal({2L}, fs.GetEntries(sub1).Select(Function(x) x.Size).ToArray)
        fs.Delete(root)
        ' Deleting the folder also removes its subfolder.
        Assert.Throws(Of RemoteResourceNotFoundException)(Function() fs.GetInfo(sub1.Uri))
    End Sub

    <Fact> Public Sub FeedEntriesAcrossNextLinks()
        Dim fs As GoogleDocsFs = Connect()
        Dim root As ResourceId = NewFolder(fs)
        fs.CreateCollection(root, "f")
        For Each n As String In {"1", "2", "3", "4"}
            Upload(fs, root, n, Encoding.ASCII.GetBytes(New String("x"c, CInt(n))))
        Next
        Dim entries As ResourceInfo() = fs.GetEntries(root)
        ' The entries are compared in order: the folder comes first with a trailing slash, then
        ' the files by name, all gathered across the feed's next links.
        Assert.Equal({"f/", "1", "2", "3", "4"}, entries.Select(Function(x) x.Id.Uri.AbsolutePath.Substring(root.Uri.AbsolutePath.Length)).ToArray)
        Assert.Equal({True, False, False, False, False}, entries.Select(Function(x) x.IsCollection).ToArray)
        ' Each file's size equals its name, and the folder reports 0.
        Assert.Equal({0L, 1L, 2L, 3L, 4L}, entries.Select(Function(x) x.Size).ToArray)
        ' Modified times are only checked to be within five minutes of now.
        Assert.All(entries, Sub(x) Assert.True(Math.Abs((x.LastModifiedTime - Date.Now).TotalMinutes) < 5))
        ' A file's resourceId property starts with file:.
        Assert.Equal("file:", entries(1).Properties("resourceId").Value.Substring(0, 5))
        fs.Delete(root)
    End Sub

    <Fact> Public Sub WrongPasswordIsRefused()
        Dim fs As GoogleDocsFs = Connect("wrong")
        Dim ex As UnauthorizedException = Assert.Throws(Of UnauthorizedException)(Function() fs.GetEntries(fs.GetInfo(New Uri("gdocs:/")).Id))
        ' The server's error text BadAuthentication becomes the exception message.
        Assert.Equal("BadAuthentication", ex.Message)
        Assert.True(ex.CanRetry)
    End Sub
End Class
