Imports System.IO
Imports Microsoft.Win32.SafeHandles
Imports LocalFileSystem = Valrador.Fs.File.Valrador.IO.FileSystem
Imports LocalFileInfo = Valrador.Fs.File.Valrador.IO.FileInfo

''' <summary>
''' FsBase over the local file system (file:// URIs). On Windows the part's Valrador.IO helpers
''' do the work; elsewhere System.IO does.
''' </summary>
<Serializable()> _
Public Class FileFs
    Inherits FsBase

    ''' <summary>
    ''' Both are public instance fields defaulting to 10000, and they travel with the instance when
    ''' it is serialized.
    ''' </summary>
    Public ReadWriteTimeout As Integer = 10000
    Public ConnectTimeout As Integer = 10000

    ''' <summary>
    ''' Worked out once for the type. Only Win32NT counts as Windows, so every other platform value
    ''' takes the System.IO branches in the methods below.
    ''' </summary>
    Private Shared ReadOnly IsWindows As Boolean = (Environment.OSVersion.Platform = PlatformID.Win32NT)

#Region "FileFs"
    ''' <summary>
    ''' The setting goes straight to FsBase. Nothing else is set up here, so each method reaches the
    ''' disk on every call.
    ''' </summary>
    Public Sub New(ByVal setting As FileConnectionSetting)
        MyBase.New(setting)
    End Sub

    ''' <summary>
    ''' No locks, as with FtpFs. Outside Windows the creation time cannot be set.
    ''' </summary>
    Public Overrides ReadOnly Property Ability() As FsAbility
        Get
            ' Starts from every ability and clears Lock and Property. GetLock and ReleaseLock
            ' throw, and this class has no property store, so that matches them.
            Dim a As FsAbility = FsAbility.All And Not (FsAbility.Lock Or FsAbility.[Property])
            ' Windows paths compare without case, which SamePath follows as well.
            If IsWindows Then Return a Or FsAbility.IgnoreCase
            ' Off Windows, SetProperties sets only the write and access times, so CreationTime is
            ' taken away to match.
            Return a And Not FsAbility.CreationTime
        End Get
    End Property
#End Region

#Region "Local paths"
    ''' <summary>
    ''' The local path of a file URI, without trailing separators unless it is a root.
    ''' </summary>
    Private Shared Function ToPath(ByVal target As Uri) As String
        ' LocalPath unescapes the URI into an operating-system path. For a UNC URI it gives the
        ' \\host\share form.
        Dim p As String = target.LocalPath
        Dim root As String = Path.GetPathRoot(p)
        ' Only separators past the root are trimmed. For example, "C:\dir\" becomes "C:\dir",
        ' while "C:\" (root length 3) and "/" stay whole.
        If p.Length > root.Length Then p = p.TrimEnd("\"c, "/"c)
        Return p
    End Function

    ''' <summary>
    ''' isdir means something only when this returns True. Off Windows it comes back False for both
    ''' a plain file and a missing path.
    ''' </summary>
    Private Shared Function Exists(ByVal path As String, ByRef isdir As Boolean) As Boolean
        If IsWindows Then Return LocalFileSystem.FileOrDirectoryExists(path, isdir)
        isdir = Directory.Exists(path)
        Return isdir OrElse System.IO.File.Exists(path)
    End Function

    Private Shared Function SamePath(ByVal path1 As String, ByVal path2 As String) As Boolean
        ' PrepareDestination uses this so that a rename of "a.txt" to "A.txt" in the same folder
        ' on Windows is seen as the source itself and not as an existing destination.
        Return String.Equals(path1, path2, If(IsWindows, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' A file URI with a host and no path (\\host) names no file; it lists the host's shares.
    ''' </summary>
    Private Shared Function IsShareHost(ByVal target As Uri) As Boolean
        ' This is True only on Windows and only for UNC URIs that UriUtil.IsRoot accepts. GetInfo
        ' and GetEntries send those to the share list and not to the disk.
        Return IsWindows AndAlso target.IsUnc AndAlso UriUtil.IsRoot(target)
    End Function

    Private Shared Function IsNotFound(ByVal ex As Exception) As Boolean
        ' Both types derive from IOException. The Catch filters in OpenRead and OpenWriteStream
        ' use this test, so only not-found errors become RemoteResourceNotFoundException and other
        ' I/O errors pass through unchanged.
        Return TypeOf ex Is FileNotFoundException OrElse TypeOf ex Is DirectoryNotFoundException
    End Function
#End Region

#Region "GetInfo/GetEntries"
    Private Function MakeInfo(ByVal target As Uri, ByVal isdir As Boolean, ByVal size As Long, ByVal lmt As Date, ByVal crt As Date, ByVal lat As Date, ByVal attr As FileAttributes) As ResourceInfo
        ' Folder ids end with "/", file ids do not.
        target = If(isdir, UriUtil.AddLastSlash(target), UriUtil.RemoveLastSlash(target))
        ' A folder's size is forced to 0, whatever size the caller passed. Every entry is marked
        ' as copyable, deletable, movable and renamable.
        Dim ri As New ResourceInfo(New ResourceId(target, Me), isdir, If(isdir, 0L, size), lmt, crt, lat)
        ri.Attribute = attr
        ri.CanCopy = True
        ri.CanDelete = True
        ri.CanMove = True
        ri.CanRename = True
        Return ri
    End Function

    Private Function MakeInfo(ByVal target As Uri, ByVal fi As LocalFileInfo) As ResourceInfo
        Return MakeInfo(target, fi.IsDirectory, CLng(fi.FileSize), fi.LastWriteTime, fi.CreationTime, fi.LastAccessTime, fi.FileAttributes)
    End Function

    Private Function MakeInfo(ByVal target As Uri, ByVal fi As FileSystemInfo) As ResourceInfo
        ' Anything that is not a System.IO.FileInfo, in practice a DirectoryInfo, is taken as a
        ' folder with size 0.
        Dim f As System.IO.FileInfo = TryCast(fi, System.IO.FileInfo)
        Return MakeInfo(target, f Is Nothing, If(f Is Nothing, 0L, f.Length), fi.LastWriteTime, fi.CreationTime, fi.LastAccessTime, fi.Attributes)
    End Function

    Public Overrides Function GetInfo(ByVal targeturi As Uri) As ResourceInfo
        If IsShareHost(targeturi) Then
            ' A share host gets a made-up folder entry with Date.MinValue times, and the disk is
            ' not touched.
            Return MakeInfo(targeturi, True, 0, Date.MinValue, Date.MinValue, Date.MinValue, FileAttributes.Directory)
        End If
        Dim path As String = ToPath(targeturi)
        If IsWindows Then
            Dim fi As LocalFileInfo = Nothing
            ' On Windows one TryGetFileInfo call both checks that the path exists and reads its
            ' data, so there is no separate Exists call.
            If Not LocalFileSystem.TryGetFileInfo(path, fi) Then Throw New RemoteResourceNotFoundException(targeturi)
            Return MakeInfo(targeturi, fi)
        End If
        Dim isdir As Boolean
        If Not Exists(path, isdir) Then Throw New RemoteResourceNotFoundException(targeturi)
        ' The DirectoryInfo or FileInfo is chosen here because the FileSystemInfo overload of
        ' MakeInfo tells folders from files by type.
        Return MakeInfo(targeturi, If(isdir, DirectCast(New DirectoryInfo(path), FileSystemInfo), New System.IO.FileInfo(path)))
    End Function

    Public Overrides Function GetEntries(ByVal id As ResourceId) As ResourceInfo()
        ' The slash is added before child names are combined onto the URI, so each child URI sits
        ' under this folder.
        Dim parent As Uri = UriUtil.AddLastSlash(id.Uri)
        Dim path As String = ToPath(id.Uri)
        Dim r As New List(Of ResourceInfo)
        Dim isdir As Boolean
        If IsShareHost(id.Uri) Then
            ' Each share is listed as a folder named after the share, under the host URI.
            For Each share As String In LocalFileSystem.GetNetworkShare(id.Uri.Host)
                r.Add(MakeInfo(UriUtil.CombineName(parent, share), True, 0, Date.MinValue, Date.MinValue, Date.MinValue, FileAttributes.Directory))
            Next
        ElseIf Not Exists(path, isdir) OrElse Not isdir Then
            ' A missing path and a plain file both fail the same way, because only a folder has
            ' entries.
            Throw New RemoteResourceNotFoundException(id.Uri)
        ElseIf IsWindows Then
            For Each fi As LocalFileInfo In LocalFileSystem.ListDirectoryEntries(path)
                r.Add(MakeInfo(UriUtil.CombineName(parent, fi.FileName), fi))
            Next
        Else
            ' This lists files and folders together, one level deep only.
            For Each fi As FileSystemInfo In New DirectoryInfo(path).GetFileSystemInfos()
                r.Add(MakeInfo(UriUtil.CombineName(parent, fi.Name), fi))
            Next
        End If
        Return r.ToArray
    End Function
#End Region

#Region "Operations"
    Public Overrides Function CreateCollection(ByVal parentid As ResourceId, ByVal name As String) As ReturnedInfo
        ' The slash marks the new URI as a folder, as the ids from MakeInfo do.
        Dim target As Uri = UriUtil.AddLastSlash(UriUtil.CombineName(parentid.Uri, name))
        Dim isdir As Boolean
        ' The parent must be an existing folder, and its URI, not the new one, is reported when it
        ' is not.
        If Not Exists(ToPath(parentid.Uri), isdir) OrElse Not isdir Then Throw New RemoteResourceNotFoundException(parentid.Uri)
        ' Any existing entry with that name blocks the call, whether it is a file or a folder.
        If Exists(ToPath(target), isdir) Then Throw New DestinationAlreadyExistsException(target)
        If IsWindows Then
            LocalFileSystem.CreateDirectory(ToPath(target))
        Else
            Directory.CreateDirectory(ToPath(target))
        End If
        ' The result is read back from disk, so it shows what was actually created.
        Return GetInfo(target)
    End Function

    Public Overrides Sub Delete(ByVal id As ResourceId)
        Dim path As String = ToPath(id.Uri)
        Dim isdir As Boolean
        ' Checking first turns a missing path into RemoteResourceNotFoundException before any
        ' platform call is made.
        If Not Exists(path, isdir) Then Throw New RemoteResourceNotFoundException(id.Uri)
        If IsWindows Then
            ' On Windows one call handles both files and folders, so isdir is not consulted on
            ' this branch.
            LocalFileSystem.DeleteFile(path, True)
        ElseIf isdir Then
            ' With True, the folder and everything under it is removed.
            Directory.Delete(path, True)
        Else
            System.IO.File.Delete(path)
        End If
    End Sub

    ''' <summary>
    ''' Nothing as the new parent or name keeps the source's, as in FtpFs. An existing destination
    ''' is refused, or deleted first when overwrite is set.
    ''' </summary>
    Private Function PrepareDestination(ByVal id As ResourceId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal overwrite As Boolean, ByRef isdir As Boolean) As Uri
        ' When the new parent is left as Nothing, the source stays in its own folder.
        If newparentid Is Nothing Then newparentid = New ResourceId(UriUtil.GetParent(id.Uri), Me)
        ' When the new name is left as Nothing, the source keeps its own name.
        If newname Is Nothing Then newname = UriUtil.GetLastName(id.Uri)
        ' isdir returns to Move or Copy, where it picks the Directory or File call off Windows.
        If Not Exists(ToPath(id.Uri), isdir) Then Throw New RemoteResourceNotFoundException(id.Uri)
        Dim destisdir As Boolean
        ' The destination parent must exist and be a folder.
        If Not Exists(ToPath(newparentid.Uri), destisdir) OrElse Not destisdir Then Throw New RemoteResourceNotFoundException(newparentid.Uri)
        Dim dest As Uri = UriUtil.CombineName(newparentid.Uri, newname)
        ' When source and destination resolve to the same path, for example C:\a\x.txt and
        ' C:\a\X.txt on Windows, the existence test is skipped so the source itself is never
        ' deleted.
        If Not SamePath(ToPath(id.Uri), ToPath(dest)) AndAlso Exists(ToPath(dest), destisdir) Then
            If Not overwrite Then Throw New DestinationAlreadyExistsException(dest)
            ' This goes through this class's own Delete, which removes folders recursively. The
            ' destination is therefore gone before the move or copy begins.
            Delete(New ResourceId(dest, Me))
        End If
        Return dest
    End Function

    Public Overrides Function Move(ByVal id As ResourceId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As ReturnedInfo
        Dim isdir As Boolean
        Dim dest As Uri = PrepareDestination(id, newparentid, newname, overwrite, isdir)
        If IsWindows Then
            ' On Windows one helper call covers files and folders alike.
            LocalFileSystem.MoveFile(ToPath(id.Uri), ToPath(dest), False)
        ElseIf isdir Then
            Directory.Move(ToPath(id.Uri), ToPath(dest))
        Else
            System.IO.File.Move(ToPath(id.Uri), ToPath(dest))
        End If
        ' The result is read again from the new location.
        Return GetInfo(dest)
    End Function

    Public Overrides Function Copy(ByVal id As ResourceId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As ReturnedInfo
        Dim isdir As Boolean
        Dim dest As Uri = PrepareDestination(id, newparentid, newname, overwrite, isdir)
        If IsWindows Then
            ' Here too, one Windows helper covers files and folders.
            LocalFileSystem.CopyFile(ToPath(id.Uri), ToPath(dest), False)
        ElseIf isdir Then
            ' Off Windows, System.IO has no folder copy, so the recursive helper below does it.
            CopyDirectory(ToPath(id.Uri), ToPath(dest))
        Else
            System.IO.File.Copy(ToPath(id.Uri), ToPath(dest))
        End If
        Return GetInfo(dest)
    End Function

    ''' <summary>
    ''' The source is listed before the destination is made, so a copy into itself ends.
    ''' </summary>
    Private Shared Sub CopyDirectory(ByVal source As String, ByVal dest As String)
        ' File.Copy below is called without overwrite, so a name that already exists under dest
        ' raises an IOException.
        Dim files As String() = Directory.GetFiles(source)
        Dim dirs As String() = Directory.GetDirectories(source)
        ' CreateDirectory does nothing when dest already exists.
        Directory.CreateDirectory(dest)
        For Each f As String In files
            System.IO.File.Copy(f, Path.Combine(dest, Path.GetFileName(f)))
        Next
        For Each d As String In dirs
            ' Each level of subfolders adds one level of recursion.
            CopyDirectory(d, Path.Combine(dest, Path.GetFileName(d)))
        Next
    End Sub

    ''' <summary>
    ''' Applies the times and attributes in which info differs from original.
    ''' </summary>
    Public Overrides Function SetResourceInfo(ByVal info As ResourceInfo, ByVal original As ResourceInfo) As ReturnedInfo
        Dim prop As New ResourceProperties()
        ' Each field is copied only when it differs from original. An unchanged time or attribute
        ' stays as a new ResourceProperties holds it.
        If info.LastModifiedTime <> original.LastModifiedTime Then prop.LastModifiedTime = info.LastModifiedTime
        If info.CreationTime <> original.CreationTime Then prop.CreationTime = info.CreationTime
        If info.LastAccessTime <> original.LastAccessTime Then prop.LastAccessTime = info.LastAccessTime
        If info.Attribute <> original.Attribute Then prop.Attributes = info.Attribute
        ' The id comes from info, so the edited entry is the one changed.
        Return SetProperties(info.Id, prop)
    End Function

    ''' <summary>
    ''' Times left at Date.MinValue and attributes below zero stay as they are. Only the bits in
    ''' ValidAttributeMask are changed.
    ''' </summary>
    Public Overrides Function SetProperties(ByVal id As ResourceId, ByVal prop As ResourceProperties) As ReturnedInfo
        Dim path As String = ToPath(id.Uri)
        Dim isdir As Boolean
        If Not Exists(path, isdir) Then Throw New RemoteResourceNotFoundException(id.Uri)
        If IsWindows Then
            ' On Windows all three times go to the helper, unset ones included. How Date.MinValue
            ' is treated there is up to LocalFileSystem.SetFileTime.
            LocalFileSystem.SetFileTime(path, prop.CreationTime, prop.LastAccessTime, prop.LastModifiedTime)
        Else
            ' Off Windows the creation time is never applied, which matches Ability dropping
            ' CreationTime.
            If prop.LastModifiedTime > Date.MinValue Then System.IO.File.SetLastWriteTime(path, prop.LastModifiedTime)
            If prop.LastAccessTime > Date.MinValue Then System.IO.File.SetLastAccessTime(path, prop.LastAccessTime)
        End If
        ' A negative value means the attributes are left alone. Otherwise, bits outside
        ' ValidAttributeMask come from the current GetAttributes, and bits inside it come from
        ' prop.Attributes.
        If CInt(prop.Attributes) >= 0 Then
            System.IO.File.SetAttributes(path, (System.IO.File.GetAttributes(path) And Not ValidAttributeMask) Or (prop.Attributes And ValidAttributeMask))
        End If
        Return GetInfo(id.Uri)
    End Function
#End Region

#Region "Read/Write"
    ''' <summary>
    ''' The stream starts at start and runs to the end of the file, so length comes back as -1.
    ''' </summary>
    Public Overrides Function OpenRead(ByVal id As ResourceId, ByRef start As Long, ByRef length As Long) As Stream
        ' A start below zero is refused. A length of 0 is refused too, but any other length,
        ' negative ones included, is accepted and then replaced with -1.
        If start < 0 Then Throw New ArgumentOutOfRangeException("start")
        If length = 0 Then Throw New ArgumentOutOfRangeException("length")
        Dim st As FileStream
        Try
            If IsWindows Then
                ' The native handle is wrapped in a FileStream. FileShare.Read lets others read
                ' the file while this stream is open.
                st = New FileStream(LocalFileSystem.CreateFile(ToPath(id.Uri), FileAccess.Read, FileShare.Read, FileMode.Open), FileAccess.Read)
            Else
                st = New FileStream(ToPath(id.Uri), FileMode.Open, FileAccess.Read, FileShare.Read)
            End If
        Catch ex As IOException When IsNotFound(ex)
            ' Only not-found errors are translated, and the original exception is kept as the
            ' inner one.
            Throw New RemoteResourceNotFoundException(id.Uri, ex)
        End Try
        ' FileStream allows a seek past the end, and reads from there return no bytes.
        st.Seek(start, SeekOrigin.Begin)
        length = -1
        Return st
    End Function

    Public Overrides Function OpenWrite(ByVal parentid As ResourceId, ByVal name As String, ByVal length As Long, ByVal prop As ResourceProperties) As Stream
        ' The new file's URI is built from the parent and name.
        Dim target As Uri = UriUtil.CombineName(parentid.Uri, name)
        Dim isdir As Boolean
        ' The parent must be an existing folder.
        If Not Exists(ToPath(parentid.Uri), isdir) OrElse Not isdir Then Throw New RemoteResourceNotFoundException(parentid.Uri)
        ' An existing entry blocks the call. FileMode.CreateNew below also fails if the file
        ' appears between this check and the open.
        If Exists(ToPath(target), isdir) Then Throw New DestinationAlreadyExistsException(target)
        Return OpenWriteStream(target, FileMode.CreateNew, length)
    End Function

    Public Overrides Function OpenWriteOver(ByVal id As ResourceId, ByVal length As Long) As Stream
        ' FileMode.Create creates the file or truncates it. A missing parent surfaces as the
        ' not-found translation in OpenWriteStream.
        Return OpenWriteStream(id.Uri, FileMode.Create, length)
    End Function

    ''' <summary>
    ''' The file is cut at start and written on from there. A start beyond its end is moved back to
    ''' the end, and length grows by the same amount.
    ''' </summary>
    Public Overrides Function OpenWriteResume(ByVal id As ResourceId, ByRef start As Long, ByRef length As Long) As Stream
        If start < 0 Then Throw New ArgumentOutOfRangeException("start")
        ' The file is opened without an expected end. EndPosition is set further down, once start
        ' and length are known.
        Dim st As WriteStream = OpenWriteStream(id.Uri, FileMode.Open, -1)
        ' Worked example: a file of 100 bytes with start 150 and length 50 becomes start 100 and
        ' length 100, so the data still ends at position 200.
        If start > st.Length Then
            If length >= 0 Then length += start - st.Length
            start = st.Length
        End If
        ' The file is cut at start, so the resumed data replaces the old tail. A file of 100 bytes
        ' with start 40 is cut to 40 bytes.
        st.SetLength(start)
        st.Seek(start, SeekOrigin.Begin)
        ' EndPosition is absolute, so start 40 with length 60 expects 100. A length of -1 leaves
        ' the end open, and CloseWrite then skips its check.
        st.EndPosition = If(length < 0, -1L, start + length)
        Return st
    End Function

    ''' <summary>
    ''' OpenWrite, OpenWriteOver and OpenWriteResume all open their streams through here.
    ''' </summary>
    Private Function OpenWriteStream(ByVal target As Uri, ByVal mode As FileMode, ByVal length As Long) As WriteStream
        Dim st As WriteStream
        Try
            If IsWindows Then
                ' The write stream shares read access, so readers can open the file during an
                ' upload.
                st = New WriteStream(LocalFileSystem.CreateFile(ToPath(target), FileAccess.Write, FileShare.Read, mode), target)
            Else
                st = New WriteStream(ToPath(target), mode, target)
            End If
        Catch ex As IOException When IsNotFound(ex)
            Throw New RemoteResourceNotFoundException(target, ex)
        End Try
        ' With writing starting at position 0, the expected end position equals the announced
        ' length.
        st.EndPosition = length
        Return st
    End Function

    ''' <summary>
    ''' Fewer or more bytes than announced raise InvalidRangeException; the file keeps what was
    ''' written, so the upload can be resumed.
    ''' </summary>
    Public Overrides Function CloseWrite(ByVal st As Stream) As ReturnedInfo
        Dim w As WriteStream = DirectCast(st, WriteStream)
        ' Close runs Dispose, which records FinalPosition. That is why Close comes before the
        ' check below.
        w.Close()
        ' For example, OpenWrite with length 1000 where only 800 bytes are written gives
        ' FinalPosition 800, and this throws after the 800 bytes have been saved.
        If w.EndPosition >= 0 AndAlso w.FinalPosition <> w.EndPosition Then
            Throw New InvalidRangeException("Written " & w.FinalPosition.ToString & " bytes, expected " & w.EndPosition.ToString & ".")
        End If
        ' The stream kept the target URI, so the finished file can be looked up without an id.
        Return GetInfo(w.Target)
    End Function

    ''' <summary>
    ''' The stream OpenWrite* hands out. It keeps its target and, once closed, where it ended.
    ''' </summary>
    Private Class WriteStream
        Inherits FileStream
        ''' <summary>
        ''' The target is kept on the stream itself, because a Stream has no slot for a resource id.
        ''' </summary>
        Public ReadOnly Target As Uri
        ''' <summary>
        ''' This is the expected final position, or -1 when no check should be made.
        ''' </summary>
        Public EndPosition As Long
        ''' <summary>
        ''' This is set in Dispose. It stays 0 when the stream cannot seek or is finalized without
        ''' being disposed.
        ''' </summary>
        Public FinalPosition As Long

        Public Sub New(ByVal handle As SafeFileHandle, ByVal target As Uri)
            ' The native handle is passed to the FileStream for writing.
            MyBase.New(handle, FileAccess.Write)
            Me.Target = target
        End Sub

        Public Sub New(ByVal path As String, ByVal mode As FileMode, ByVal target As Uri)
            ' This is the same sharing as the Windows branch: writing here, reading allowed for
            ' others.
            MyBase.New(path, mode, FileAccess.Write, FileShare.Read)
            Me.Target = target
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Position is read before the base Dispose, because afterwards the stream would be
            ' closed. CanSeek guards the Position call.
            If disposing AndAlso CanSeek Then FinalPosition = Position
            MyBase.Dispose(disposing)
        End Sub
    End Class
#End Region

#Region "Lock"
    Public Overrides Function GetLock(ByVal id As ResourceId, ByVal owner As String, ByVal timeoutseconds As Integer, ByVal scope As LockScope) As String
        ' Ability leaves out Lock, which is how this Fs reports that locking is not supported.
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub ReleaseLock(ByVal id As ResourceId, ByVal locktoken As String)
        ' Releasing a lock is unsupported for the same reason as GetLock.
        Throw New NotImplementedException()
    End Sub
#End Region

End Class
