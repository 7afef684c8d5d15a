' Wraps Win32 file APIs in .NET-style helpers. Paths are joined and split on backslashes, and
' NormalizePath adds the extended-length prefix before each native call. Native calls signal
' failure with a False return or an invalid handle, and RaiseError turns the thread's last Win32
' error into a matching .NET exception, so it has to run straight after the failing call. The
' existence checks share one GetFileAttributesEx pattern, and recursive delete and copy walk trees
' one level at a time through ListDirectoryEntries and FindFiles.
Imports Valrador.Fs
Imports System.Collections.Generic
Imports System.Text
Imports System.ComponentModel
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Diagnostics


Namespace Valrador.Fs.IO
''' <summary>
''' Provides file access method
''' </summary>
Public Module FileSystem
    ''' <summary>
    ''' Epoch of Win32 FILETIME values, in UTC. ToFileTime compares against it so earlier dates
    ''' become zero instead of making DateTime.ToFileTime throw.
    ''' </summary>
    Private win32timeorigin As DateTime = New DateTime(1601, 1, 1, 0, 0, 0, DateTimeKind.Utc)

    ''' <summary>
    ''' Combine two paths
    ''' </summary>
    ''' <param name="path1"></param>
    ''' <param name="path2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CombinePath(ByVal path1 As String, ByVal path2 As String) As String
        ' Joins exactly one backslash between the parts. For example, "C:\a\" + "\b" gives
        ' "C:\a\b" and "C:\a" + "b" gives "C:\a\b". Forward slashes are not treated as separators
        ' here.
        If path1.EndsWith("\") Then
            If path2.StartsWith("\") Then
                Return path1 & path2.Substring(1)
            Else
                Return path1 & path2
            End If
        Else
            If path2.StartsWith("\") Then
                Return path1 & path2
            Else
                Return path1 & "\" & path2
            End If
        End If
    End Function

    ''' <summary>
    ''' Retail file name
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFilename(ByVal path As String) As String
        ' Trailing backslashes are stripped first, so "C:\a\b\\" yields "b" instead of an empty
        ' name.
        While path.EndsWith("\")
            path = path.Substring(0, path.Length - 1)
        End While

        Dim i As Integer = path.LastIndexOf("\")
        ' With no backslash at all the whole input is the name, and an empty path gives an empty
        ' result.
        If i < 0 Then
            Return path
        End If
        Return path.Substring(i + 1)
    End Function

    ''' <summary>
    ''' Retail directory name
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDirectoryName(ByVal path As String) As String
        ' Strips trailing backslashes so "C:\a\b\" is handled like "C:\a\b" and gives "C:\a".
        While path.EndsWith("\")
            path = path.Substring(0, path.Length - 1)
        End While

        Dim i As Integer = path.LastIndexOf("\")
        ' With no separator the input comes back unchanged, so "file.txt" returns "file.txt", not
        ' an empty string. "C:\" is first trimmed to "C:" and then returned as is.
        If i < 0 Then
            Return path
        End If
        Return path.Substring(0, i)
    End Function

    ''' <summary>
    ''' normalizes path
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function NormalizePath(ByVal path As String) As String
        ' Paths that already carry the extended-length prefix pass through untouched, so
        ' normalizing twice is harmless. Callers such as DeleteFile rely on this when they pass an
        ' already normalized path.
        If path.StartsWith("\\?\") Then
            Return path
        End If

        Dim p As String = path
        If p.Length < 248 Then
        End If

        p = p.Replace("/", "\")
        ' UNC form: "\\server\share" becomes "\\?\UNC\server\share".
        If p.StartsWith("\\") Then
            path = "\\?\UNC\" & p.Substring(2)
        ElseIf path.Length > 3 AndAlso path.Chars(1) = ":"c AndAlso path.Chars(2) = "\"c Then
            path = "\\?\" & p.Replace("/", "\")
        ElseIf path.Chars(0) = "\"c Then
            path = "\\?\" & Global.System.IO.Path.GetPathRoot(Environment.CurrentDirectory).TrimEnd("\"c) & p.Replace("/", "\")
        End If

        ' Relative paths such as "sub\file" are returned without a prefix.
        Return path
    End Function

#Region "file time and error process"
    ''' <summary>
    ''' Convert DateTime to FILETIME
    ''' </summary>
    ''' <param name="time"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToFileTime(ByVal time As DateTime) As System.Runtime.InteropServices.ComTypes.FILETIME
        Dim result As System.Runtime.InteropServices.ComTypes.FILETIME
        Dim ticks As Long

        ' Dates before 1601 become zero ticks.
        If time < win32timeorigin Then
            ticks = 0
        Else
            ' DateTime.ToFileTime converts the value to UTC ticks since 1601, unless its Kind is
            ' already Utc.
            ticks = time.ToFileTime()
        End If

        ' Splits the 64-bit tick count into two 32-bit halves through its byte image. On a
        ' little-endian machine, ticks &H100000002 give high 1 and low 2.
        Dim bytes() As Byte = BitConverter.GetBytes(ticks)
        result.dwHighDateTime = BitConverter.ToInt32(bytes, 4)
        result.dwLowDateTime = BitConverter.ToInt32(bytes, 0)

        Return result
    End Function

    Private Sub RaiseError(ByVal path As String)
        ' Reads the last Win32 error, so this overload is only correct when called immediately
        ' after the failing native call.
        RaiseError(path, Marshal.GetLastWin32Error())
    End Sub

    Private Sub RaiseError(ByVal path As String, ByVal code As Integer)
        ' The path argument is not used in any thrown message. Codes with no case of their own
        ' become an IOException carrying the system message text for that code.
        Select Case code
            Case Win32Native.ERROR_FILE_NOT_FOUND
                Throw New FileNotFoundException()
            Case Win32Native.ERROR_PATH_NOT_FOUND
                Throw New DirectoryNotFoundException()
            Case &H5
                Throw New UnauthorizedAccessException()
            Case &HF
                Throw New DriveNotFoundException()
            Case Else
                Throw New IOException(New Win32Exception(code).Message)
        End Select
    End Sub
#End Region

#Region "file attribute operations"
    ''' <summary>
    ''' Get information for file
    ''' </summary>
    ''' <param name="path">path to file</param>
    ''' <returns>if file is exists return FileInfo, else return Nothing</returns>
    ''' <remarks></remarks>
    Public Function GetFileInfo(ByVal path As String) As FileInfo
        Dim info As FileInfo = Nothing
        ' TryGetFileInfo returns False only for its not-found group of codes and throws for the
        ' rest. On False the last error is rethrown as an exception here, so a missing file raises
        ' instead of returning Nothing.
        If Not TryGetFileInfo(path, info) Then
            RaiseError(path)
        End If

        Return info
    End Function

    Public Function TryGetFileInfo(ByVal path As String, ByRef info As FileInfo) As Boolean
        Dim fad As Win32Native.WIN32_FILE_ATTRIBUTE_DATA
        Dim p As String
        Dim r As Boolean

        p = NormalizePath(path)
        ' The stored FileInfo keeps the normalized path p, not the caller's string.
        r = Win32Native.GetFileAttributesEx(NormalizePath(path), Win32Native.GET_FILEEX_INFO_LEVELS.GetFileExInfoStandard, fad)

        If Not r Then
            Dim code As Integer = Marshal.GetLastWin32Error()
            ' These codes, plus 67, count as "does not exist" and give False. Any other failure
            ' throws with the path and code in the message.
            If code <> Win32Native.ERROR_FILE_NOT_FOUND AndAlso code <> Win32Native.ERROR_PATH_NOT_FOUND AndAlso _
            code <> Win32Native.ERROR_NOT_SUPPORTED AndAlso code <> 67 Then
                Throw New ArgumentOutOfRangeException("TryGetFileInfo error path:" & path & " error:" _
                    & Marshal.GetLastWin32Error())
            End If

            Return False
        End If

        info = New FileInfo(p, fad)
        Return True
    End Function

    Public Function FileOrDirectoryExists(ByVal path As String, ByRef isdirectory As Boolean) As Boolean
        Dim fad As Win32Native.WIN32_FILE_ATTRIBUTE_DATA
        Dim ret As Boolean
        Dim mode As Win32Native.ErrorModeType

        ' SEM_FAILCRITICALERRORS stops Windows from showing an error dialog, for example for a
        ' drive with no media. The previous mode is restored in Finally even if the call throws.
        mode = Win32Native.SetErrorMode(Win32Native.ErrorModeType.SEM_FAILCRITICALERRORS)
        Try
            ret = Win32Native.GetFileAttributesEx(NormalizePath(path), Win32Native.GET_FILEEX_INFO_LEVELS.GetFileExInfoStandard, fad)
        Finally
            Win32Native.SetErrorMode(mode)
        End Try

        If Not ret Then
            Dim code As Integer = Marshal.GetLastWin32Error()
            ' Only file-not-found and path-not-found mean "absent". Other failures, such as access
            ' denied, throw ArgumentOutOfRangeException with the path and code.
            If (code <> Win32Native.ERROR_FILE_NOT_FOUND) AndAlso (code <> Win32Native.ERROR_PATH_NOT_FOUND) Then
                Throw New ArgumentOutOfRangeException(path & " " & code.ToString())
            End If
        Else
            ' isdirectory is written only when the entry exists. On False it keeps the caller's
            ' value.
            isdirectory = (fad.dwFileAttributes And System.IO.FileAttributes.Directory) <> CInt(0)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Check is file exists
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FileExists(ByVal path As String) As Boolean
        Dim fad As Win32Native.WIN32_FILE_ATTRIBUTE_DATA
        Dim ret As Boolean
        Dim mode As Win32Native.ErrorModeType

        mode = Win32Native.SetErrorMode(Win32Native.ErrorModeType.SEM_FAILCRITICALERRORS)
        Try
            ret = Win32Native.GetFileAttributesEx(NormalizePath(path), Win32Native.GET_FILEEX_INFO_LEVELS.GetFileExInfoStandard, fad)
        Finally
            Win32Native.SetErrorMode(mode)
        End Try

        If Not ret Then
            Dim code As Integer = Marshal.GetLastWin32Error()
            If code <> Win32Native.ERROR_FILE_NOT_FOUND AndAlso code <> Win32Native.ERROR_PATH_NOT_FOUND Then
                Throw New ArgumentOutOfRangeException(path)
            End If
        End If

        ' True only for an existing entry without the Directory attribute, so a directory at the
        ' path gives False.
        If ((Not ret) OrElse (CInt(fad.dwFileAttributes) And System.IO.FileAttributes.Directory) <> CInt(0)) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Check is directory exists
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DirectoryExists(ByVal path As String) As Boolean
        Dim fad As Win32Native.WIN32_FILE_ATTRIBUTE_DATA
        Dim ret As Boolean
        Dim mode As Win32Native.ErrorModeType

        mode = Win32Native.SetErrorMode(Win32Native.ErrorModeType.SEM_FAILCRITICALERRORS)
        Try
            ret = Win32Native.GetFileAttributesEx(NormalizePath(path), Win32Native.GET_FILEEX_INFO_LEVELS.GetFileExInfoStandard, fad)
        Finally
            Win32Native.SetErrorMode(mode)
        End Try

        If Not ret Then
            Dim code As Integer = Marshal.GetLastWin32Error()
            If code <> Win32Native.ERROR_FILE_NOT_FOUND AndAlso code <> Win32Native.ERROR_PATH_NOT_FOUND Then
                Throw New ArgumentOutOfRangeException(path)
            End If
        End If

        ' The mirror of FileExists: True only when the entry exists and has the Directory
        ' attribute.
        If ((Not ret) OrElse (CInt(fad.dwFileAttributes) And System.IO.FileAttributes.Directory) = CInt(0)) Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function GetNetworkShare(ByVal host As String) As String()
        Dim res As List(Of String)
        Dim count As Integer
        Dim left As Integer
        Dim resumeHandle As Integer
        Dim ret As Integer
        Dim size As Integer
        Dim info As Win32Native.SHARE_INFO_0
        Dim p As IntPtr
        Dim target As IntPtr
        Dim s As StringBuilder

        res = New List(Of String)
        count = 0
        left = 0
        resumeHandle = 0
        ' Stride between consecutive SHARE_INFO_0 records in the buffer that NetShareEnum returns.
        size = Marshal.SizeOf(GetType(Win32Native.SHARE_INFO_0))
        p = IntPtr.Zero
        s = New StringBuilder(host)

        ' Level 0 returns only share names. UInteger.MaxValue as the preferred length asks for all
        ' entries in one buffer, so no resume loop follows. A nonzero result is passed to
        ' IOException as its HResult.
        ret = Win32Native.NetShareEnum(s, 0, p, UInteger.MaxValue, count, left, resumeHandle)
        If ret <> 0 Then
            Throw New IOException("unknown error", ret)
        End If

        Try
            target = p
            For i As Integer = 0 To count - 1
                info = CType(Marshal.PtrToStructure(target, GetType(Win32Native.SHARE_INFO_0)), Win32Native.SHARE_INFO_0)
                res.Add(info.shi0_netname)

                ' Advances by the managed size of the structure to reach the next record.
                target = New IntPtr(target.ToInt64() + size)
            Next
        Finally
            ' The buffer is allocated by NetShareEnum and must be freed with NetApiBufferFree. The
            ' names were already copied into managed strings, so freeing here is safe for the
            ' result.
            Win32Native.NetApiBufferFree(p)
        End Try

        Return res.ToArray()
    End Function
#End Region

#Region "Filesystem operations"
    ''' <summary>
    ''' Create a file handle
    ''' </summary>
    ''' <param name="path"></param>
    ''' <param name="access"></param>
    ''' <param name="share"></param>
    ''' <param name="mode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateFile(ByVal path As String, ByVal access As System.IO.FileAccess, ByVal share As System.IO.FileShare, ByVal mode As System.IO.FileMode) As Microsoft.Win32.SafeHandles.SafeFileHandle
        Return CreateFile(path, access, share, mode, Win32Native.FILE_ATTRIBUTE_NORMAL)
    End Function

    Public Function CreateFile(ByVal path As String, ByVal access As System.IO.FileAccess, ByVal share As System.IO.FileShare, ByVal mode As System.IO.FileMode, ByVal dwFlagsAndAttributes As UInt32) As Microsoft.Win32.SafeHandles.SafeFileHandle
        Dim h As SafeFileHandle
        Dim a As UInt32

        ' FileMode.Append has no matching CreateFile creation disposition. It is opened with a
        ' fixed disposition and then seeked to the end, and access and share are passed as raw
        ' numbers.
        If mode = System.IO.FileMode.Append Then
            h = Win32Native.CreateFile(NormalizePath(path), CUInt(access), CUInt(share), IntPtr.Zero, 4UI, dwFlagsAndAttributes Or &H10000000UI, IntPtr.Zero)
            If Not h.IsInvalid Then
                Win32Native.SetFilePointer(h, 0, IntPtr.Zero, Win32Native.MoveMethodType.FILE_END)
            End If
        Else
            ' Maps FileAccess to GENERIC_READ and GENERIC_WRITE rights. The other FileMode values
            ' are passed numerically, because FileMode.CreateNew through Truncate equal the
            ' CreateFile dispositions 1 to 5.
            If access = FileAccess.Read Then
                a = Win32Native.GENERIC_READ
            ElseIf access = FileAccess.Write Then
                a = Win32Native.GENERIC_WRITE
            ElseIf access = FileAccess.ReadWrite Then
                a = Win32Native.GENERIC_READ Or Win32Native.GENERIC_WRITE
            End If
            h = Win32Native.CreateFile(NormalizePath(path), a, CUInt(share), IntPtr.Zero, CUInt(mode), dwFlagsAndAttributes, IntPtr.Zero)
        End If

        ' RaiseError always throws, so a returned handle is never invalid. The caller owns it and
        ' must dispose it.
        If h.IsInvalid Then
            RaiseError(path)
        End If

        Return h
    End Function

    ''' <summary>
    ''' Open file for read
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OpenRead(ByVal path As String) As System.IO.Stream
        ' The FileStream takes ownership of the handle and closes it when disposed. Other
        ' processes may read but not write while it is open.
        Return New FileStream(CreateFile(path, FileAccess.Read, FileShare.Read, FileMode.Open), FileAccess.Read)
    End Function

    ''' <summary>
    ''' Set file time
    ''' </summary>
    ''' <param name="path"></param>
    ''' <param name="creationtime"></param>
    ''' <param name="accesstime"></param>
    ''' <param name="writetime"></param>
    ''' <remarks></remarks>
    Public Sub SetFileTime(ByVal path As String, _
                           ByVal creationtime As DateTime, _
                           ByVal accesstime As DateTime, _
                           ByVal writetime As DateTime)
        ' DateTime.MinValue means "leave this time alone". If all three are MinValue, nothing is
        ' opened.
        If creationtime = DateTime.MinValue AndAlso accesstime = DateTime.MinValue AndAlso writetime = DateTime.MinValue Then
            Return
        End If

        ' Trailing backslashes are removed before the path is opened.
        While path.EndsWith("\")
            path = path.Substring(0, path.Length - 1)
        End While

        ' Off Windows there is no kernel32: the framework sets the times of files and folders.
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then
            ' Directory.Exists picks which framework setter to use. A missing path is treated as a
            ' file, so the File setter reports the error.
            Dim isdirectory As Boolean = System.IO.Directory.Exists(path)
            If creationtime <> DateTime.MinValue Then
                If isdirectory Then System.IO.Directory.SetCreationTime(path, creationtime) Else System.IO.File.SetCreationTime(path, creationtime)
            End If
            If accesstime <> DateTime.MinValue Then
                If isdirectory Then System.IO.Directory.SetLastAccessTime(path, accesstime) Else System.IO.File.SetLastAccessTime(path, accesstime)
            End If
            If writetime <> DateTime.MinValue Then
                If isdirectory Then System.IO.Directory.SetLastWriteTime(path, writetime) Else System.IO.File.SetLastWriteTime(path, writetime)
            End If
            Return
        End If

        ' FILE_FLAG_BACKUP_SEMANTICS lets CreateFile open directories as well as files. Share mode
        ' 0 opens the entry exclusively while the times are written, and Using closes the handle
        ' even when RaiseError throws.
        Using handle As SafeFileHandle = Win32Native.CreateFile(NormalizePath(path), _
                                                                Win32Native.FILE_WRITE_ATTRIBUTES, 0, _
                                                                IntPtr.Zero, _
                                                                Win32Native.OPEN_EXISTING, _
                                                                Win32Native.FILE_FLAG_BACKUP_SEMANTICS, _
                                                                IntPtr.Zero)
            If handle.IsInvalid Then
                RaiseError(path)
            End If

            Dim ctime As New System.Runtime.InteropServices.ComTypes.FILETIME()
            Dim atime As New System.Runtime.InteropServices.ComTypes.FILETIME()
            Dim wtime As New System.Runtime.InteropServices.ComTypes.FILETIME()

            ' Any time left at MinValue is passed as a zero FILETIME in its slot.
            If creationtime > DateTime.MinValue Then
                ctime = ToFileTime(creationtime)
            End If
            If accesstime > DateTime.MinValue Then
                atime = ToFileTime(accesstime)
            End If
            If writetime > DateTime.MinValue Then
                wtime = ToFileTime(writetime)
            End If

            If Not Win32Native.SetFileTime(handle, ctime, atime, wtime) Then
                RaiseError(path)
            End If
        End Using
    End Sub

    Public Sub SetFileAttribute(ByVal path As String, ByVal attribute As System.IO.FileAttributes)
        While path.EndsWith("\")
            path = path.Substring(0, path.Length - 1)
        End While
        ' Only the attribute bits given are applied.
        If Not Win32Native.SetFileAttributes(NormalizePath(path), attribute) Then
            RaiseError(path)
        End If
    End Sub

    ''' <summary>
    ''' List directory entries
    ''' </summary>
    ''' <param name="directorypath">directory path</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ListDirectoryEntries(ByVal directorypath As String) As FileInfo()
        If String.IsNullOrEmpty(directorypath) Then
            Throw New ArgumentNullException()
        End If

        ' Builds a wildcard search for the folder's direct children: "C:\dir\" becomes "C:\dir\*"
        ' and "C:\dir" becomes "C:\dir\*".
        If directorypath.EndsWith("\") OrElse directorypath.EndsWith("/") Then
            directorypath = CombinePath(directorypath, "*")
        Else
            directorypath = CombinePath(directorypath, "\*")
        End If

        Return FindFiles(directorypath)
    End Function

    Public Function FindFiles(ByVal path As String) As FileInfo()
        Dim res As List(Of FileInfo)
        Dim folder As String
        Dim fd As Win32Native.WIN32_FIND_DATA
        Dim code As Integer
        Dim index1 As Integer
        Dim index2 As Integer

        res = New List(Of FileInfo)
        fd = New Win32Native.WIN32_FIND_DATA()

        ' Uses whichever separator comes last, either kind, to split off the folder. Each result's
        ' path is built from that folder, as the caller wrote it, plus the found name.
        index1 = path.LastIndexOf("\")
        index2 = path.LastIndexOf("/")
        If index2 > index1 Then
            index1 = index2
        End If
        If index1 < 0 Then
            folder = Environment.CurrentDirectory
        Else
            folder = path.Substring(0, index1)
        End If

        ' Using closes the find handle on every exit, including when RaiseError throws inside the
        ' block.
        Using handle As SafeFindHandle = Win32Native.FindFirstFile(NormalizePath(path), fd)
            If handle.IsInvalid Then
                RaiseError(path)
            End If

            ' The do-loop processes the entry that FindFirstFile already filled before calling
            ' FindNextFile. The "." and ".." entries are skipped so callers never recurse into
            ' themselves.
            Do
                If fd.cFileName <> "." AndAlso fd.cFileName <> ".." Then
                    res.Add(New FileInfo(CombinePath(folder, fd.cFileName), fd))
                End If
            Loop While Win32Native.FindNextFile(handle, fd)

            ' FindNextFile returns False both at the end and on error. Only ERROR_NO_MORE_FILES
            ' counts as normal completion.
            code = Marshal.GetLastWin32Error
            If code <> Win32Native.ERROR_NO_MORE_FILES Then
                RaiseError(path, code)
            End If
        End Using

        Return res.ToArray()
    End Function

    Public Sub CreateDirectory(ByVal path As String)
        ' Creates a single level only. A missing parent or an existing target makes the call fail
        ' and raise.
        If Not Win32Native.CreateDirectory(NormalizePath(path), IntPtr.Zero) Then
            RaiseError(path)
        End If
    End Sub

    Public Sub DeleteFile(ByVal path As String, ByVal recursive As Boolean)
        Dim isdirectory As Boolean
        Dim p As String

        p = NormalizePath(path)
        ' FileOrDirectoryExists is given the already normalized path, which NormalizePath passes
        ' through unchanged.
        If Not FileOrDirectoryExists(p, isdirectory) Then
            Throw New FileNotFoundException()
        End If

        'if path is file
        If Not isdirectory Then
            If Not Win32Native.DeleteFile(p) Then
                RaiseError(p)
            End If
            Return
        End If

        'non-recursive delete empty directory
        If Not recursive Then
            ' RemoveDirectory succeeds only on an empty directory, so without recursive a
            ' non-empty folder raises.
            If Not Win32Native.RemoveDirectory(p) Then
                RaiseError(p)
            End If
            Return
        End If

        'recursive delete all files for directory or whole directory tree
        Dim directories As New List(Of String)
        Dim files As FileInfo()

        directories.Add(p)
        ' Depth-first with an explicit stack. The top directory is listed again after its
        ' children, and it is removed only once the listing is empty. For R holding file f and
        ' folder S with file g, the passes are: delete f and push S; delete g; remove S; remove R.
        While directories.Count > 0
            p = directories(directories.Count - 1)
            files = ListDirectoryEntries(p)

            If files.Length = 0 Then
                If Not Win32Native.RemoveDirectory(p) Then
                    RaiseError(p)
                End If
                directories.RemoveAt(directories.Count - 1)
            Else
                For i As Integer = 0 To files.Length - 1
                    If files(i).IsDirectory Then
                        directories.Add(NormalizePath(CombinePath(p, files(i).FileName)))
                    Else
                        If Not Win32Native.DeleteFile(NormalizePath(CombinePath(p, files(i).FileName))) Then
                            ' A failed file delete is reported with the directory path, not the
                            ' file path.
                            RaiseError(p)
                        End If
                    End If
                Next
            End If
        End While
    End Sub

    Public Sub MoveFile(ByVal path1 As String, ByVal path2 As String, ByVal overwrite As Boolean)
        Dim ret As Boolean

        If overwrite Then
            ' MOVEFILE_COPY_ALLOWED lets the move cross volumes by copying and then deleting.
            ' MOVEFILE_REPLACE_EXISTING is added only when overwrite is set.
            ret = Win32Native.MoveFileEx(NormalizePath(path1), NormalizePath(path2), Win32Native.MoveFileFlagType.MOVEFILE_REPLACE_EXISTING Or Win32Native.MoveFileFlagType.MOVEFILE_COPY_ALLOWED)
        Else
            ret = Win32Native.MoveFileEx(NormalizePath(path1), NormalizePath(path2), Win32Native.MoveFileFlagType.MOVEFILE_COPY_ALLOWED)
        End If

        If Not ret Then
            Dim errorCode As Integer = Marshal.GetLastWin32Error()
            ' Errors are reported against the source path.
            RaiseError(path1, errorCode)
        End If
    End Sub

    Public Sub CopyFile(ByVal path1 As String, ByVal path2 As String, ByVal overwrite As Boolean)
        Dim p1 As String
        Dim p2 As String

        p1 = NormalizePath(path1)
        p2 = NormalizePath(path2)

        Dim ret As Boolean
        Dim isdirectory1 As Boolean
        Dim isdirectory2 As Boolean

        If Not FileOrDirectoryExists(p1, isdirectory1) Then
            Throw New FileNotFoundException()
        End If

        ' Without overwrite, an existing destination (file or directory) fails before any copying
        ' starts.
        If Not overwrite AndAlso FileOrDirectoryExists(p2, isdirectory2) Then
            RaiseError(p2, Win32Native.ERROR_ALREADY_EXISTS)
        End If

        If Not isdirectory1 Then
            ' The third argument is fail-if-exists, so it is the inverse of overwrite.
            If Not Win32Native.CopyFile(p1, p2, Not overwrite) Then
                RaiseError(p1)
            End If
        Else
            ' Each item holds a source, a target and a kind ("d" or "f").
            Dim args As New List(Of String())     'path1, path2, type
            Dim entries As FileInfo()
            Dim item As String()
            Dim index As Integer

            args.Add(New String() {p1, p2, "d"})
            index = 0
            ' Breadth-first scan: the list grows while the index walks it, so newly added folders
            ' are listed in later rounds. A folder's entry always comes before those of its
            ' children.
            While index < args.Count
                item = args(index)
                If item(2) = "d" Then
                    entries = ListDirectoryEntries(item(0))

                    For i As Integer = 0 To entries.Length - 1
                        If entries(i).IsDirectory Then
                            args.Add(New String() {NormalizePath(CombinePath(item(0), entries(i).FileName)), NormalizePath(CombinePath(item(1), entries(i).FileName)), "d"})
                        Else
                            args.Add(New String() {NormalizePath(CombinePath(item(0), entries(i).FileName)), NormalizePath(CombinePath(item(1), entries(i).FileName)), "f"})
                        End If
                    Next
                End If
                index += 1
            End While

            index = 0
            ' Second pass in list order, so each parent directory is created before anything
            ' inside it is copied or created.
            While index < args.Count
                item = args(index)

                If item(2) = "d" Then
                    If Not Win32Native.CreateDirectory(item(1), IntPtr.Zero) Then
                        Dim code As Integer = Marshal.GetLastWin32Error()
                        ' With overwrite, an already existing target directory is accepted and its
                        ' contents are copied over it. Any other failure raises.
                        If Not (overwrite AndAlso code = Win32Native.ERROR_ALREADY_EXISTS) Then
                            RaiseError(item(1), code)
                        End If
                    End If
                Else
                    If Not Win32Native.CopyFile(item(0), item(1), Not overwrite) Then
                        RaiseError(item(0))
                    End If
                End If
                index += 1
            End While

        End If
    End Sub
#End Region

End Module
End Namespace
