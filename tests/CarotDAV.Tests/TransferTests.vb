Imports System.IO
Imports System.Threading
Imports CarotDAV
Imports Valrador.Fs
Imports Xunit

''' <summary>
''' The jobs of the main window on a File connection, joined as the program joins them: transfers
''' through AsyncCopy (as UpDownForm drives it), the other commands through CacheManager (as the
''' Fs_* wrappers of MainForm call it), both over the FsBase that FileConnectionSetting gives.
''' </summary>
Public Class TransferTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own uniquely named temporary folder, so tests never see each
    ''' other's files, and Dispose removes the whole tree afterwards.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "carotdav-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly localDir As String = Path.Combine(root, "local")
    ''' <summary>
    ''' The File connection serves this folder. Files built under localDir are compared byte for
    ''' byte with their copies here.
    ''' </summary>
    Private ReadOnly remoteDir As String = Path.Combine(root, "remote")
    Private ReadOnly fs As FsBase
    Private ReadOnly rootId As ResourceId
    ''' <summary>
    ''' One CacheManager is shared by the transfer runs and by the Names and Info helpers. The
    ''' listing tests rely on this: a change made through the cache must show in the next listing
    ''' read through it.
    ''' </summary>
    Private ReadOnly cache As New CacheManager
    ''' <summary>
    ''' Collects every conflict raised by every Run call in the current test, so a test can check
    ''' how many conflicts occurred and of which type.
    ''' </summary>
    Private ReadOnly conflicts As New List(Of AsyncCopy.CopyConflictedEventArgs)

    Public Sub New()
        Directory.CreateDirectory(localDir)
        Directory.CreateDirectory(remoteDir)
        Dim setting As New Valrador.Fs.File.FileConnectionSetting()
        ' The trailing slash makes the URI name the folder itself. rootId is then read back from
        ' the client, so later calls use the client's own id for the root.
        setting.TargetUri = New Uri(remoteDir & "/")
        fs = setting.GetClient()
        rootId = fs.GetInfo(setting.TargetUri).Id
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes the dl folder that the download tests create under
        ' root.
        Directory.Delete(root, True)
    End Sub

    ''' <summary>
    ''' Runs the queued tasks to the end, answering each conflict with answer.
    ''' </summary>
    Private Sub Run(ByVal queue As Action(Of AsyncCopy), Optional ByVal answer As ConflictAction = ConflictAction.Skip)
        ' A fresh AsyncCopy is built and disposed for each Run call. Its client, cache and the two
        ' no-normalization settings are set before any task is queued.
        Using ac As New AsyncCopy()
            ac.SetClient(fs, cache, UCSNormalization.None, UCSNormalization.None)
            ' The handler records the event, then answers it with a result that repeats the
            ' event's conflict type and carries the answer chosen for the whole run.
            AddHandler ac.ConflictionOccurred, Sub(s, e)
                                                   conflicts.Add(e)
                                                   e.Result = New ConflictPromptFormResult With {.Type = e.Type, .Action = answer}
                                               End Sub
            ' Completion arrives through an event, so this ManualResetEvent lets the test thread
            ' block until CopyCompleted has stored its arguments in result.
            Dim done As New ManualResetEvent(False)
            Dim result As System.ComponentModel.AsyncCompletedEventArgs = Nothing
            AddHandler ac.CopyCompleted, Sub(s, e)
                                             result = e
                                             done.Set()
                                         End Sub
            ' Tasks are queued before DavCopyAsync starts processing them. Both handlers are
            ' already attached at that point, so no conflict or completion event can be missed.
            queue(ac)
            ac.DavCopyAsync()
            ' The wait is capped at 60 seconds, so a hung transfer fails the test instead of
            ' blocking it. The completed run must then report no error and no cancellation.
            Assert.True(done.WaitOne(TimeSpan.FromSeconds(60)))
            Assert.Null(result.Error)
            Assert.False(result.Cancelled)
        End Using
    End Sub

    ''' <summary>
    ''' Writes size pseudo-random bytes to a path under localDir and creates any subfolders named in
    ''' the path. Because size also seeds Random, the same size always yields the same content.
    ''' </summary>
    Private Function Local(ByVal name As String, ByVal size As Integer) As String
        Dim p As String = Path.Combine(localDir, name)
        Directory.CreateDirectory(Path.GetDirectoryName(p))
        ' Visual Basic array bounds are inclusive, so an upper bound of size - 1 gives exactly
        ' size bytes, and size 0 gives an empty array.
        Dim data(size - 1) As Byte
        Dim rnd As New Random(size)
        rnd.NextBytes(data)
        System.IO.File.WriteAllBytes(p, data)
        Return p
    End Function

    Private Function Names(ByVal id As ResourceId) As String()
        ' Lists the children of id through the cache and returns their last URI segments sorted,
        ' so the assertions do not depend on the order of the listing.
        Return cache.GetEntries(fs, id, True).Select(Function(ri) UriUtil.GetLastName(ri.Id.Uri)).OrderBy(Function(n) n).ToArray()
    End Function

    Private Function Info(ByVal name As String) As ResourceInfo
        ' Resolves a direct child of the root by name through the shared cache.
        Return cache.GetInfo(fs, rootId, name, False)
    End Function

    <Fact> Public Sub Upload_FilesAndFolderTree()
        Dim a As String = Local("a.bin", 70000)
        Local("tree/sub/t.txt", 10)
        ' A single file and a folder tree go up in one run. The nested file checks that the
        ' folders are recreated at each level on the remote side.
        Run(Sub(ac) ac.Upload(New String() {a, Path.Combine(localDir, "tree")}, rootId, Nothing, System.Windows.Forms.DragDropEffects.None))
        Assert.Equal(System.IO.File.ReadAllBytes(a), System.IO.File.ReadAllBytes(Path.Combine(remoteDir, "a.bin")))
        Assert.Equal(System.IO.File.ReadAllBytes(Path.Combine(localDir, "tree/sub/t.txt")), System.IO.File.ReadAllBytes(Path.Combine(remoteDir, "tree/sub/t.txt")))
        ' Nothing existed on the remote side beforehand, so no conflict may be raised.
        Assert.Empty(conflicts)
    End Sub

    <Fact> Public Sub Upload_SameName_AsksAndOverwrites()
        Dim a As String = Local("a.bin", 100)
        Run(Sub(ac) ac.Upload(New String() {a}, rootId, Nothing, System.Windows.Forms.DragDropEffects.None))
        ' Rewrites the same local path with 200 bytes, so the second upload meets the file left by
        ' the first one and has to ask.
        Local("a.bin", 200)
        Run(Sub(ac) ac.Upload(New String() {a}, rootId, Nothing, System.Windows.Forms.DragDropEffects.None), ConflictAction.Overwrite)
        ' Single throws on zero or on several entries, so exactly one FileToFile conflict must
        ' come from the second run.
        Assert.Equal(ConflictType.FileToFile, conflicts.Single().Type)
        Assert.Equal(System.IO.File.ReadAllBytes(a), System.IO.File.ReadAllBytes(Path.Combine(remoteDir, "a.bin")))
    End Sub

    <Fact> Public Sub Download_ResumesPartialFileAndSetsTimes()
        Dim src As String = Local("d.bin", 5000)
        ' The file is moved rather than copied, so before the download it exists only on the
        ' remote side.
        System.IO.File.Move(src, Path.Combine(remoteDir, "d.bin"))
        Dim stamp As New DateTime(2020, 1, 2, 3, 4, 5, DateTimeKind.Local)
        ' Gives the remote file a fixed modification time, so the test can check that the download
        ' carries it over to the local copy.
        System.IO.File.SetLastWriteTime(Path.Combine(remoteDir, "d.bin"), stamp)
        Dim full As Byte() = System.IO.File.ReadAllBytes(Path.Combine(remoteDir, "d.bin"))
        Dim dl As String = Path.Combine(root, "dl")
        Directory.CreateDirectory(dl)
        ' Leaves the first 2000 of the 5000 bytes locally. The conflict must therefore offer
        ' resume, and answering Resume must complete the file to all 5000 bytes.
        System.IO.File.WriteAllBytes(Path.Combine(dl, "d.bin"), full.Take(2000).ToArray())
        Run(Sub(ac) ac.Download(New ResourceId() {Info("d.bin").Id}, dl), ConflictAction.Resume)
        Assert.True(conflicts.Single().EnableResume)
        Assert.Equal(full, System.IO.File.ReadAllBytes(Path.Combine(dl, "d.bin")))
        Assert.Equal(stamp, System.IO.File.GetLastWriteTime(Path.Combine(dl, "d.bin")))
    End Sub

    <Fact> Public Sub Download_OverwriteReplacesALongerLocalFile()
        System.IO.File.Move(Local("o.bin", 1000), Path.Combine(remoteDir, "o.bin"))
        Dim dl As String = Path.Combine(root, "dl")
        Directory.CreateDirectory(dl)
        ' The local file holds 3000 zero bytes, longer than the 1000-byte remote file. The
        ' contents can only match if the overwrite truncates the file rather than just rewriting
        ' its first 1000 bytes.
        System.IO.File.WriteAllBytes(Path.Combine(dl, "o.bin"), New Byte(2999) {})
        Run(Sub(ac) ac.Download(New ResourceId() {Info("o.bin").Id}, dl), ConflictAction.Overwrite)
        Assert.Equal(System.IO.File.ReadAllBytes(Path.Combine(remoteDir, "o.bin")), System.IO.File.ReadAllBytes(Path.Combine(dl, "o.bin")))
    End Sub

    <Fact> Public Sub ChangeName_NumbersTheNameBeforeTheExtension()
        Dim a As String = Local("n.txt", 10)
        System.IO.File.Copy(a, Path.Combine(remoteDir, "n.txt"))
        ' n.txt already exists remotely, so answering ChangeName must store the upload as "n
        ' (1).txt", with the number placed before the extension, and keep the original.
        Run(Sub(ac) ac.Upload(New String() {a}, rootId, Nothing, System.Windows.Forms.DragDropEffects.None), ConflictAction.ChangeName)
        Assert.Equal(New String() {"n (1).txt", "n.txt"}, Names(rootId))
        ' The same rule applies in the other direction: localDir already holds n.txt, so the
        ' download must land as "n (1).txt".
        Run(Sub(ac) ac.Download(New ResourceId() {Info("n.txt").Id}, localDir), ConflictAction.ChangeName)
        Assert.True(System.IO.File.Exists(Path.Combine(localDir, "n (1).txt")))
    End Sub

    <Fact> Public Sub Rename_UpdatesCachedListing()
        System.IO.File.WriteAllText(Path.Combine(remoteDir, "old.txt"), "x")
        ' Listing first puts the root listing into the cache. The listing after the rename
        ' therefore shows that the cache was updated, not only the disk.
        Assert.Equal(New String() {"old.txt"}, Names(rootId))
        ' Passing Nothing as the destination parent, together with a new name, renames the item in
        ' place.
        cache.Move(fs, Info("old.txt").Id, Nothing, "new.txt", False)
        Assert.Equal(New String() {"new.txt"}, Names(rootId))
        Assert.True(System.IO.File.Exists(Path.Combine(remoteDir, "new.txt")))
    End Sub

    <Fact> Public Sub Delete_RaisesChangeAndDropsFromCache()
        Directory.CreateDirectory(Path.Combine(remoteDir, "dir/sub"))
        ' The root listing is cached before the delete, and "dir" is not empty, so the delete must
        ' remove a whole subtree and also drop it from the cached listing.
        Assert.Equal(New String() {"dir"}, Names(rootId))
        Dim changes As New List(Of ResourceChangedEventArgs.ChangeType)
        AddHandler cache.ResourceChanged, Sub(s, e) changes.Add(e.Type)
        cache.Delete(fs, Info("dir").Id)
        ' Exactly one Delete change is expected for the folder, not one change per nested entry.
        Assert.Equal(New ResourceChangedEventArgs.ChangeType() {ResourceChangedEventArgs.ChangeType.Delete}, changes.ToArray())
        Assert.Empty(Names(rootId))
        Assert.False(Directory.Exists(Path.Combine(remoteDir, "dir")))
    End Sub

    <Fact> Public Sub Move_FileIntoFolder()
        System.IO.File.WriteAllText(Path.Combine(remoteDir, "m.txt"), "x")
        Directory.CreateDirectory(Path.Combine(remoteDir, "to"))
        ' Caches the root listing before the move, so the next two listings test that the cache
        ' was updated.
        Assert.Equal(New String() {"m.txt", "to"}, Names(rootId))
        cache.Move(fs, Info("m.txt").Id, Info("to").Id, Nothing, False)
        Assert.Equal(New String() {"to"}, Names(rootId))
        Assert.Equal(New String() {"m.txt"}, Names(Info("to").Id))
    End Sub

    <Fact> Public Sub Copy_FolderTree()
        Directory.CreateDirectory(Path.Combine(remoteDir, "c/sub"))
        System.IO.File.WriteAllText(Path.Combine(remoteDir, "c/sub/f.txt"), "copied")
        Directory.CreateDirectory(Path.Combine(remoteDir, "to"))
        ' Passing Nothing as the new name keeps "c", so the copy appears as to/c with its whole
        ' subtree, while the source stays in place.
        cache.Copy(fs, Info("c").Id, Info("to").Id, Nothing, False)
        Assert.Equal("copied", System.IO.File.ReadAllText(Path.Combine(remoteDir, "to/c/sub/f.txt")))
        Assert.True(System.IO.File.Exists(Path.Combine(remoteDir, "c/sub/f.txt")))
    End Sub
End Class
