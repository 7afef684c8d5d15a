Imports System.IO
Imports Valrador.Fs
Imports Xunit
Imports FileConnectionSetting = Valrador.Fs.File.FileConnectionSetting

''' <summary>EncryptFs and AutoSplitFs over FileFs, joined by ConnectionSettingBase.GetClient.</summary>
Public Class WrapperTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own empty folder here, and
    ''' Dispose removes it.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "fswrappers-" & Guid.NewGuid.ToString("N"))
    Private Const MB As Integer = 1048576

    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' The two flags decide which wrappers GetClient puts over the file client; a 1 MB split size
    ''' lets a few megabytes of data cross part boundaries.
    ''' </summary>
    Private Function Client(encrypt As Boolean, split As Boolean, Optional key As String = "secret", Optional hidefile As Boolean = False) As FsBase
        Dim s As New FileConnectionSetting()
        s.TargetUri = New Uri(dir & "/")
        s.UseEncryption = encrypt
        s.EncryptionKey = key
        s.HideUnencryptedFile = hidefile
        s.AutoSplit = split
        s.SplitSizeMB = 1
        Return s.GetClient()
    End Function

    Private Shared Function Root(fs As FsBase) As ResourceId
        Return fs.GetInfo(fs.ConnectionSetting.TargetUri).Id
    End Function

    Private Shared Function Data(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        ' Seeding Random with n makes the bytes the same every time for a given length.
        Call New Random(n).NextBytes(b)
        Return b
    End Function

    Private Shared Sub Upload(fs As FsBase, name As String, b() As Byte)
        Dim st As Stream = fs.OpenWrite(Root(fs), name, b.Length, New ResourceProperties)
        ' Writes go in 100000-byte pieces, so the write covering 1000000 to 1100000 crosses the
        ' 1048576-byte part boundary partway through.
        For i As Integer = 0 To b.Length - 1 Step 100000
            st.Write(b, i, Math.Min(100000, b.Length - i))
        Next
        st.Close()
        fs.CloseWrite(st)
    End Sub

    ''' <summary>Reads length bytes from start, or to the end when length is -1.</summary>
    Private Shared Function Download(fs As FsBase, id As ResourceId, start As Long, length As Long) As Byte()
        Dim want As Long = length
        Using st As Stream = fs.OpenRead(id, start, length), m As New MemoryStream
            Dim buf(65535) As Byte
            ' A negative want reads until the stream ends; otherwise each read asks only for the
            ' bytes still missing, so the result never passes want.
            Do While want < 0 OrElse m.Length < want
                Dim n As Integer = st.Read(buf, 0, CInt(If(want < 0, buf.Length, Math.Min(buf.Length, want - m.Length))))
                ' A zero-byte read ends the loop, so a stream that ends early gives fewer bytes
                ' and the comparison fails.
                If n = 0 Then Exit Do
                m.Write(buf, 0, n)
            Loop
            Return m.ToArray
        End Using
    End Function

    Private Function StoredNames() As String()
        Return Directory.GetFileSystemEntries(dir).Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n).ToArray
    End Function

    <Fact> Public Sub EncryptedFileRoundTripsAndIsUnreadableStored()
        Dim fs As FsBase = Client(True, False)
        Dim b() As Byte = Data(100000)
        Upload(fs, "report.txt", b)
        Dim stored As String = Path.Combine(dir, StoredNames.Single)
        ' The stored name starts with ^_ and does not contain the original name.
        Assert.StartsWith("^_", Path.GetFileName(stored))
        Assert.DoesNotContain("report", Path.GetFileName(stored))
        Dim raw() As Byte = System.IO.File.ReadAllBytes(stored)
        ' The stored file is exactly 16 bytes longer than the data, and the bytes after those 16
        ' must differ from the plain data.
        Assert.Equal(b.Length + 16, raw.Length)
        Assert.NotEqual(b.Take(64), raw.Skip(16).Take(64))
        Dim info As ResourceInfo = fs.GetEntries(Root(fs)).Single
        Assert.Equal("report.txt", UriUtil.GetLastName(info.Id.Uri))
        Assert.True(info.IsEncrypted)
        Assert.Equal(CLng(b.Length), info.Size)
        Assert.Equal(b, Download(fs, info.Id, 0, -1))
        ' A range read from the odd offset 40001 for 30000 bytes must match the same slice of the
        ' plain data.
        Assert.Equal(b.Skip(40001).Take(30000), Download(fs, info.Id, 40001, 30000))
    End Sub

    <Fact> Public Sub UnencryptedEntriesAreHiddenAsSet()
        System.IO.File.WriteAllText(Path.Combine(dir, "plain.txt"), "x")
        Directory.CreateDirectory(Path.Combine(dir, "folder"))
        ' A plain file, a plain folder and a file encrypted under another key are placed before
        ' this client writes its own file.
        Upload(Client(True, False, "other"), "secret.txt", Data(10))
        Dim fs As FsBase = Client(True, False, hidefile:=True)
        Upload(fs, "mine.txt", Data(10))
        Dim infos() As ResourceInfo = fs.GetEntries(Root(fs)).OrderBy(Function(i) i.Id.Uri.AbsoluteUri).ToArray
        ' With hidefile set, only the folder and the file under this key are listed; the plain
        ' file and the other key's file are not.
        Assert.Equal({"folder", "mine.txt"}, infos.Select(Function(i) UriUtil.GetLastName(i.Id.Uri)))
        Assert.False(infos(0).IsEncrypted)
        Assert.True(infos(1).IsEncrypted)
    End Sub

    <Fact> Public Sub SplitFileIsStoredInPartsAndReadAcrossThem()
        Dim fs As FsBase = Client(True, True)
        ' 3.5 MB at 1 MB per part gives four stored parts, the last one half full.
        Dim b() As Byte = Data(3 * MB + MB \ 2)
        Upload(fs, "big.bin", b)
        Assert.Equal(4, StoredNames.Length)
        Dim info As ResourceInfo = fs.GetEntries(Root(fs)).Single
        Assert.Equal("big.bin", UriUtil.GetLastName(info.Id.Uri))
        Assert.True(info.IsSplitted)
        Assert.Equal(CLng(b.Length), info.Size)
        ' The split id wraps an encrypt id, so splitting sits above encryption, and the parts hold
        ' encrypted data.
        Assert.True(DirectCast(DirectCast(info.Id, AutoSplitFs.SplitId).BaseId, EncryptFs.EncryptId).Encrypted)
        Assert.Equal(b, Download(fs, info.Id, 0, -1))
        ' The 2000 bytes from 1000 before the 2 MB mark span the end of the second part and the
        ' start of the third.
        Assert.Equal(b.Skip(2 * MB - 1000).Take(2000), Download(fs, info.Id, 2 * MB - 1000, 2000))
    End Sub

    <Fact> Public Sub RenameAndDeleteOfSplitFileTakeAllParts()
        Dim fs As FsBase = Client(True, True)
        ' 2 MB plus 1 byte needs three parts, the last holding one byte.
        Upload(fs, "big.bin", Data(2 * MB + 1))
        Dim before() As String = StoredNames()
        ' The program renames in place: no new parent.
        fs.Move(fs.GetEntries(Root(fs)).Single.Id, Nothing, "renamed.bin", False)
        Assert.Equal(3, StoredNames.Length)
        ' Each part gets a new name, so no name stored before the rename is still there.
        Assert.Empty(StoredNames.Intersect(before))
        Dim info As ResourceInfo = fs.GetEntries(Root(fs)).Single
        Assert.Equal("renamed.bin", UriUtil.GetLastName(info.Id.Uri))
        Assert.Equal(2L * MB + 1, info.Size)
        fs.Delete(info.Id)
        ' Deleting the one listed file removes all three parts.
        Assert.Empty(StoredNames)
    End Sub
End Class
