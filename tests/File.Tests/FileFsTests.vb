Imports System.IO
Imports Valrador.Fs
Imports Valrador.Fs.File
Imports Xunit

''' <summary>
''' FileFs as the program reaches it: FileConnectionSetting.GetClient on a fresh temporary folder.
''' </summary>
Public Class FileFsTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance works in its own uniquely named temporary folder, which Dispose deletes
    ''' recursively.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "filefs-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly fs As FsBase
    Private ReadOnly rootId As ResourceId

    Public Sub New()
        Directory.CreateDirectory(root)
        Dim setting As New FileConnectionSetting()
        ' The trailing slash makes the URI name the folder itself, and rootId is read back from
        ' the client.
        setting.TargetUri = New Uri(root & "/")
        fs = setting.GetClient()
        rootId = fs.GetInfo(setting.TargetUri).Id
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(root, True)
    End Sub

    Private Function Upload(ByVal parent As ResourceId, ByVal name As String, ByVal data As Byte()) As ResourceInfo
        Dim st As Stream = fs.OpenWrite(parent, name, data.Length, New ResourceProperties())
        st.Write(data, 0, data.Length)
        Return DirectCast(fs.CloseWrite(st), ResourceInfo)
    End Function

    ''' <summary>
    ''' Using disposes the stream passed in, so callers hand it over and must not use it afterwards.
    ''' </summary>
    Private Shared Function ReadAll(ByVal st As Stream) As Byte()
        Using st
            Dim ms As New MemoryStream()
            st.CopyTo(ms)
            Return ms.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub Upload_ThenReadFromOffset()
        ' The space and the "#" in the name check that the name maps through the URI back to the
        ' same file on disk.
        Dim info As ResourceInfo = Upload(rootId, "a b#.bin", New Byte() {0, 1, 2, 3, 4, 5, 6, 7})
        Assert.Equal(8L, info.Size)
        Assert.Equal(New Byte() {0, 1, 2, 3, 4, 5, 6, 7}, System.IO.File.ReadAllBytes(Path.Combine(root, "a b#.bin")))
        ' Asking for start 5 and length 2 on 8 bytes returns bytes 5, 6 and 7, and hands back a
        ' length of -1. This client reads to the end and reports an open range, while start stays
        ' at 5.
        Dim start As Long = 5, length As Long = 2
        Dim data As Byte() = ReadAll(fs.OpenRead(info.Id, start, length))
        Assert.Equal(5L, start)
        Assert.Equal(-1L, length)
        Assert.Equal(New Byte() {5, 6, 7}, data)
    End Sub

    <Fact>
    Public Sub WriteResume_CutsAtStartAndAppends()
        Dim info As ResourceInfo = Upload(rootId, "r.bin", New Byte() {1, 2, 3, 4, 5})
        ' Resuming at 3 cuts the 5-byte file to {1, 2, 3} and appends the three written bytes,
        ' giving 6 bytes.
        Dim start As Long = 3, length As Long = 3
        Dim st As Stream = fs.OpenWriteResume(info.Id, start, length)
        st.Write(New Byte() {9, 9, 9}, 0, 3)
        info = DirectCast(fs.CloseWrite(st), ResourceInfo)
        Assert.Equal(New Byte() {1, 2, 3, 9, 9, 9}, System.IO.File.ReadAllBytes(Path.Combine(root, "r.bin")))
        Assert.Equal(6L, info.Size)
    End Sub

    <Fact>
    Public Sub CloseWrite_ShortOfAnnouncedLength_ThrowsInvalidRange()
        ' Announces 4 bytes for a new file but writes only 2, so CloseWrite must throw
        ' InvalidRangeException.
        Dim st As Stream = fs.OpenWriteOver(New ResourceId(UriUtil.CombineName(rootId.Uri, "s.bin"), fs), 4)
        st.Write(New Byte() {1, 2}, 0, 2)
        Assert.Throws(Of InvalidRangeException)(Function() fs.CloseWrite(st))
    End Sub

    <Fact>
    Public Sub GetEntries_FoldersEndWithSlash()
        fs.CreateCollection(rootId, "d")
        Upload(rootId, "f.txt", New Byte() {1, 2, 3})
        Dim entries As ResourceInfo() = fs.GetEntries(rootId)
        Dim d As ResourceInfo = entries.Single(Function(e) e.IsCollection)
        Dim f As ResourceInfo = entries.Single(Function(e) Not e.IsCollection)
        ' Folder ids end with "/" and file ids do not.
        Assert.Equal(UriUtil.CombineName(rootId.Uri, "d").ToString & "/", d.Id.Uri.ToString)
        Assert.Equal(UriUtil.CombineName(rootId.Uri, "f.txt"), f.Id.Uri)
        Assert.Equal(3L, f.Size)
    End Sub

    <Fact>
    Public Sub Rename_KeepsParent()
        Dim info As ResourceInfo = Upload(rootId, "old.txt", New Byte() {7})
        fs.Move(info.Id, Nothing, "new.txt", False)
        Assert.False(System.IO.File.Exists(Path.Combine(root, "old.txt")))
        Assert.Equal(New Byte() {7}, System.IO.File.ReadAllBytes(Path.Combine(root, "new.txt")))
    End Sub

    <Fact>
    Public Sub Move_FolderIntoFolder()
        Dim src As ResourceId = DirectCast(fs.CreateCollection(rootId, "src"), ResourceInfo).Id
        Upload(src, "x.txt", New Byte() {1})
        Dim dest As ResourceId = DirectCast(fs.CreateCollection(rootId, "dest"), ResourceInfo).Id
        ' Passing Nothing as the new name keeps "src". The moved folder lands at dest/src with its
        ' content, and its id is a collection.
        Dim moved As ResourceInfo = DirectCast(fs.Move(src, dest, Nothing, False), ResourceInfo)
        Assert.True(moved.Id.IsCollection)
        Assert.False(Directory.Exists(Path.Combine(root, "src")))
        Assert.True(System.IO.File.Exists(Path.Combine(root, "dest", "src", "x.txt")))
    End Sub

    <Fact>
    Public Sub Copy_FolderTree()
        Dim src As ResourceId = DirectCast(fs.CreateCollection(rootId, "t"), ResourceInfo).Id
        Dim inner As ResourceId = DirectCast(fs.CreateCollection(src, "u"), ResourceInfo).Id
        Upload(inner, "y.bin", New Byte() {4, 2})
        ' The whole tree is copied under the new name "t2", and the original stays in place.
        fs.Copy(src, rootId, "t2", False)
        Assert.Equal(New Byte() {4, 2}, System.IO.File.ReadAllBytes(Path.Combine(root, "t", "u", "y.bin")))
        Assert.Equal(New Byte() {4, 2}, System.IO.File.ReadAllBytes(Path.Combine(root, "t2", "u", "y.bin")))
    End Sub

    <Fact>
    Public Sub Copy_Overwrite_ReplacesDestination()
        Dim a As ResourceInfo = Upload(rootId, "a.txt", New Byte() {1})
        Upload(rootId, "b.txt", New Byte() {2, 2})
        ' Passing Nothing as the parent keeps the copy in the same folder. With overwrite True,
        ' b.txt's {2, 2} is replaced by {1}.
        fs.Copy(a.Id, Nothing, "b.txt", True)
        Assert.Equal(New Byte() {1}, System.IO.File.ReadAllBytes(Path.Combine(root, "b.txt")))
    End Sub

    <Fact>
    Public Sub Delete_FolderWithContent()
        Dim d As ResourceId = DirectCast(fs.CreateCollection(rootId, "gone"), ResourceInfo).Id
        Upload(d, "z.txt", New Byte() {1})
        fs.Delete(d)
        Assert.False(Directory.Exists(Path.Combine(root, "gone")))
    End Sub

    <Fact>
    Public Sub SetProperties_TimesAndReadOnly()
        Dim info As ResourceInfo = Upload(rootId, "p.txt", New Byte() {1})
        Dim t As New Date(2001, 2, 3, 4, 5, 6)
        ' The modified time is set, Date.MinValue fills the two other date positions, and ReadOnly
        ' is set. Only the time and the attribute are checked.
        info = DirectCast(fs.SetProperties(info.Id, New ResourceProperties(t, Date.MinValue, Date.MinValue, FileAttributes.ReadOnly)), ResourceInfo)
        Assert.Equal(t, info.LastModifiedTime)
        Assert.True((info.Attribute And FileAttributes.ReadOnly) <> 0)
        ' Clears ReadOnly so that Dispose's recursive delete can remove the file.
        System.IO.File.SetAttributes(Path.Combine(root, "p.txt"), FileAttributes.Normal)
    End Sub

    <Fact>
    Public Sub MissingTarget_ThrowsRemoteResourceNotFound()
        Dim missing As New ResourceId(UriUtil.CombineName(rootId.Uri, "none.txt"), fs)
        Assert.Throws(Of RemoteResourceNotFoundException)(Function() fs.GetInfo(missing.Uri))
        Assert.Throws(Of RemoteResourceNotFoundException)(Function() fs.OpenRead(missing, 0, -1))
    End Sub

    <Fact>
    Public Sub ExistingDestination_ThrowsDestinationAlreadyExists()
        Dim a As ResourceInfo = Upload(rootId, "a.txt", New Byte() {1})
        Upload(rootId, "b.txt", New Byte() {2})
        Assert.Throws(Of DestinationAlreadyExistsException)(Function() fs.Move(a.Id, Nothing, "b.txt", False))
        ' Without overwrite, opening a write onto an existing name must be refused, and b.txt
        ' keeps its single byte 2.
        Assert.Throws(Of DestinationAlreadyExistsException)(Function() fs.OpenWrite(rootId, "b.txt", 1, New ResourceProperties()))
        Assert.Equal(New Byte() {2}, System.IO.File.ReadAllBytes(Path.Combine(root, "b.txt")))
    End Sub
End Class
