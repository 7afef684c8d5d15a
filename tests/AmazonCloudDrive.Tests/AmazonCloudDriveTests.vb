Imports System.IO
Imports System.Net
Imports System.Text
Imports Valrador.Fs
Imports Valrador.Fs.AmazonCloudDrive
Imports Xunit

Public Module StandIn
    ''' <summary>The stand-ins' base address: STANDINS_URL, else http://127.0.0.1:8790/.</summary>
    Public Function Base() As String
        ' Every endpoint in Connect is Base() with a path appended, so a value taken from
        ' STANDINS_URL has to end in a slash for those addresses to be well formed.
        Return If(Environment.GetEnvironmentVariable("STANDINS_URL"), "http://127.0.0.1:8790/")
    End Function

    ''' <summary>Points the plug-in at the stand-in and signs in with a code from its authorize page.</summary>
    Public Function Connect() As AmazonCloudDriveFs
        ' The plug-in reads its endpoints from its shared Default settings object, so overwriting
        ' these four entries redirects every client created afterwards in this process to the
        ' server at Base().
        Dim s As Valrador.Fs.AmazonCloudDrive.My.MySettings = Valrador.Fs.AmazonCloudDrive.My.MySettings.Default
        s("AuthorizeUri") = Base() & "amazon/ap/oa"
        s("TokenUri") = Base() & "amazon/auth/o2/token"
        s("RedirectUri") = Base() & "amazon/oauth.html"
        s("ApiUri") = Base() & "amazon/"
        ' Only the root URI is set here; the connection has no credentials until SetUserPass
        ' further down.
        Dim setting As New AmazonCloudDriveConnectionSetting With {.TargetUri = New Uri("amazon:/"), .Proxy = ProxyType.NoProxy}
        Dim page As String
        Using wc As New WebClient
            ' Fetching the authorize address directly takes the place of a browser sign-in; the
            ' page that comes back is expected to carry the authorization code in the element the
            ' pattern below matches.
            page = wc.DownloadString(AmazonCloudDriveFs.CreateAuthUri())
        End Using
        ' Group 1 captures the text after id="code"> up to the next '<', which is the code handed
        ' to the token exchange.
        Dim code As String = RegularExpressions.Regex.Match(page, "id=""code"">([^<]+)<").Groups(1).Value
        ' The first client is built with no credentials and is used only to trade the code for the
        ' two token parts.
        Dim token As String() = DirectCast(setting.GetClient, AmazonCloudDriveFs).GetAccessToken(code)
        setting.SetUserPass(token(0), token(1))
        ' GetClient is called again after SetUserPass, so this client is built from the setting
        ' that now holds token(0) as user name and token(1) as password.
        Return DirectCast(setting.GetClient, AmazonCloudDriveFs)
    End Function

    Public Function NewFolder(fs As AmazonCloudDriveFs) As ResourceId
        ' Each test works inside a new folder under the root, named "t" plus a 32-digit GUID, so
        ' entries from other runs never show up in its listings.
        Return DirectCast(fs.CreateCollection(fs.GetInfo(New Uri("amazon:/")).Id, "t" & Guid.NewGuid.ToString("N")), ResourceInfo).Id
    End Function

    Public Function Upload(fs As AmazonCloudDriveFs, parent As ResourceId, name As String, data As Byte()) As ResourceInfo
        ' The declared length must match the bytes written, and CloseWrite is the call that
        ' finishes the upload and yields the stored item's info.
        Dim st As Stream = fs.OpenWrite(parent, name, data.Length, Nothing)
        st.Write(data, 0, data.Length)
        Return DirectCast(fs.CloseWrite(st), ResourceInfo)
    End Function

    Public Function Download(fs As AmazonCloudDriveFs, id As ResourceId, start As Long, length As Long) As Byte()
        ' The tests pass -1 as length to read from start to the end, or a positive length to read
        ' only that range.
        Using st As Stream = fs.OpenRead(id, start, length), ms As New MemoryStream
            st.CopyTo(ms)
            Return ms.ToArray
        End Using
    End Function
End Module

Public Class AmazonCloudDriveFsTests
    <Fact> Public Sub FolderOperations()
        Dim fs As AmazonCloudDriveFs = Connect()
        Dim root As ResourceId = NewFolder(fs)
        Dim other As ResourceId = NewFolder(fs)
        For i As Integer = 1 To 8
            fs.CreateCollection(root, "d" & i)
        Next
        ' A Nothing parent means a rename in place: d2 becomes "e 2", while d1 leaves for the
        ' other folder as "moved".
        fs.Move(fs.GetInfo(New Uri(root.Uri, "d1")).Id, other, "moved", False)
        fs.Move(fs.GetInfo(New Uri(root.Uri, "d2")).Id, Nothing, "e 2", False)
        fs.Delete(fs.GetInfo(New Uri(root.Uri, "d3")).Id)
        Assert.Throws(Of RemoteResourceNotFoundException)(Function() fs.GetInfo(New Uri(root.Uri, "d3")))
        ' Stripping the root's path leaves each entry's relative name; folders keep their trailing
        ' '/' and the space stays escaped as %20, because AbsolutePath is escaped.
        Dim names As String() = fs.GetEntries(root).Select(Function(x) x.Id.Uri.AbsolutePath.Substring(root.Uri.AbsolutePath.Length)).ToArray
        ' After d1 and d2 leave and d3 is deleted, the remaining names are expected in this exact
        ' order.
        Assert.Equal({"d4/", "d5/", "d6/", "d7/", "d8/", "e%202/"}, names)
        Assert.Equal("moved", UriUtil.GetLastName(fs.GetEntries(other).Single.Id.Uri).TrimEnd("/"c))
    End Sub

    <Fact> Public Sub UploadOverwriteAndRangedDownload()
        Dim fs As AmazonCloudDriveFs = Connect()
        Dim root As ResourceId = NewFolder(fs)
        ' data(999) declares 1000 bytes; the fixed seed 1 makes the contents the same on every
        ' run.
        Dim data(999) As Byte
        Call New Random(1).NextBytes(data)
        Dim file As ResourceInfo = Upload(fs, root, "a.bin", data)
        ' Resolving the id again through GetInfo on the file's URI checks that lookup by address
        ' reaches the same file.
        Assert.Equal(data, Download(fs, fs.GetInfo(file.Id.Uri).Id, 0, -1))
        Dim start As Long = 100, length As Long = 50
        ' start 100 with length 50 must return exactly bytes 100 to 149.
        Assert.Equal(data.Skip(100).Take(50).ToArray, Download(fs, file.Id, start, length))
        ' Overwriting with a declared length of 3 replaces the whole content, so none of the old
        ' 1000 bytes may remain afterwards.
        Dim st As Stream = fs.OpenWriteOver(file.Id, 3)
        st.Write({1, 2, 3}, 0, 3)
        fs.CloseWrite(st)
        Assert.Equal(New Byte() {1, 2, 3}, Download(fs, file.Id, 0, -1))
    End Sub

    ''' <summary>A byte that reaches the server past the hash makes the MD5 it reports differ from the one sent.</summary>
    <Fact> Public Sub UploadWithOtherServerMd5IsRefused()
        Dim fs As AmazonCloudDriveFs = Connect()
        Dim st As CloseNotifyStream = DirectCast(fs.OpenWrite(NewFolder(fs), "a.txt", 2, Nothing), CloseNotifyStream)
        st.Write({65}, 0, 1)
        ' 'A' goes through the hashing layer and 'B' straight to the inner upload stream, so the
        ' declared 2 bytes are sent but only one is hashed, and only the hash can differ.
        DirectCast(st.BaseStream, HashWriteStream).BaseStream.Write({66}, 0, 1)
        Assert.Throws(Of HashMismatchException)(Function() fs.CloseWrite(st))
    End Sub
End Class
