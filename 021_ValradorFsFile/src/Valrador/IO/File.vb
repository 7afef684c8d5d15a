Imports System.IO, System.Text, System.Runtime.InteropServices, System.ComponentModel, Valrador.Fs.File.Valrador.IO.Win32Native
Imports Microsoft.Win32.SafeHandles

Namespace Valrador.IO
''' <summary>
''' Snapshot of one entry's attributes, times and size; FileName and AltFileName are set only when
''' it is built from a directory-search record.
''' </summary>
Public Class FileInfo

    Public FileAttributes As System.IO.FileAttributes
    Public CreationTime As DateTime
    Public LastAccessTime As DateTime
    Public LastWriteTime As DateTime
    Public FileSize As ULong
    Public FileName As String
    Public AltFileName As String

    ''' <summary>
    ''' Built from a GetFileAttributesEx record, which carries no name, so both name fields stay
    ''' Nothing. Each FILETIME's two 32-bit halves are joined into one Int64 of 100-nanosecond
    ''' ticks, which DateTime.FromFileTime turns into local time. The low half is masked to 32 bits
    ''' so a negative low value cannot set high bits: high 1 and low -1 give &amp;H1FFFFFFFF.
    ''' </summary>
    Friend Sub New(ByVal d As WIN32_FILE_ATTRIBUTE_DATA)
        Me.FileAttributes = d.dwFileAttributes
        Me.CreationTime = DateTime.FromFileTime(CLng(d.ftCreationTime.dwHighDateTime) << 32 Or (d.ftCreationTime.dwLowDateTime And &HFFFFFFFFL))
        Me.LastAccessTime = DateTime.FromFileTime(CLng(d.ftLastAccessTime.dwHighDateTime) << 32 Or (d.ftLastAccessTime.dwLowDateTime And &HFFFFFFFFL))
        Me.LastWriteTime = DateTime.FromFileTime(CLng(d.ftLastWriteTime.dwHighDateTime) << 32 Or (d.ftLastWriteTime.dwLowDateTime And &HFFFFFFFFL))
        ' Size is the high word times 2^32 plus the low word, e.g. high 1 and low 5 give
        ' 4294967301.
        Me.FileSize = (CULng(d.nFileSizeHigh) << 32) + d.nFileSizeLow
        Me.FileName = Nothing
        Me.AltFileName = Nothing
    End Sub


    ''' <summary>
    ''' Same conversion as the constructor above, but from a FindFirstFile/FindNextFile record,
    ''' which also carries the long and short names.
    ''' </summary>
    Friend Sub New(ByVal d As WIN32_FIND_DATA)
        Me.FileAttributes = d.dwFileAttributes
        Me.CreationTime = DateTime.FromFileTime(CLng(d.ftCreationTime.dwHighDateTime) << 32 Or (d.ftCreationTime.dwLowDateTime And &HFFFFFFFFL))
        Me.LastAccessTime = DateTime.FromFileTime(CLng(d.ftLastAccessTime.dwHighDateTime) << 32 Or (d.ftLastAccessTime.dwLowDateTime And &HFFFFFFFFL))
        Me.LastWriteTime = DateTime.FromFileTime(CLng(d.ftLastWriteTime.dwHighDateTime) << 32 Or (d.ftLastWriteTime.dwLowDateTime And &HFFFFFFFFL))
        Me.FileSize = (CULng(d.nFileSizeHigh) << 32) + d.nFileSizeLow
        Me.FileName = d.cFileName
        Me.AltFileName = d.cAlternateFileName
    End Sub

    ''' <summary>
    ''' Every attribute bit is set here, so IsDirectory returns True for an instance made this way;
    ''' the other fields keep their defaults.
    ''' </summary>
    Friend Sub New()
        Me.FileAttributes = -1
    End Sub

    Public ReadOnly Property IsDirectory As Boolean
        Get
            ' Tests the Directory bit only, so a reparse point that is a directory also counts.
            Return (FileAttributes And System.IO.FileAttributes.Directory) <> 0
        End Get
    End Property

End Class


''' <summary>
''' Holds only shared helpers; its one piece of state is the 1601 origin, set once by the shared
''' constructor.
''' </summary>
Public NotInheritable Class FileSystem

    ''' <summary>
    ''' Earliest date ToFileTime converts; earlier dates become a zero FILETIME.
    ''' </summary>
    Private Shared win32timeorigin As DateTime

    ''' <summary>
    ''' Joins the parts with exactly one backslash between them: "C:\a" and "b" give "C:\a\b", and
    ''' "C:\a\" with "\b" also gives "C:\a\b". Only backslashes are checked, and neither argument
    ''' may be Nothing because EndsWith and StartsWith are called on it.
    ''' </summary>
    Public Shared Function CombinePath(ByVal path1 As String, ByVal path2 As String) As String
        If (path1.EndsWith("\")) Then
            If (path2.StartsWith("\")) Then
                Return path1 & path2.Substring(1)
            Else
                Return path1 & path2
            End If
        Else
            If (path2.StartsWith("\")) Then
                Return path1 & path2
            Else
                Return path1 & "\" & path2
            End If
        End If
    End Function

    ''' <summary>
    ''' Trailing backslashes are dropped first, so "C:\a\b\" gives "b" rather than an empty string;
    ''' a path with no backslash comes back whole.
    ''' </summary>
    Public Shared Function GetFilename(ByVal path As String) As String
        While path.EndsWith("\")
            path = path.Substring(0, path.Length - 1)
        End While
        Dim i As Integer = path.LastIndexOf("\")
        If i < 0 Then
            Return path
        End If
        Return path.Substring(i + 1)
    End Function

    ''' <summary>
    ''' Mirrors GetFilename: "C:\a\b\" gives "C:\a" and "C:\a" gives "C:". With no backslash the
    ''' whole path is returned, not an empty string.
    ''' </summary>
    Public Shared Function GetDirectoryName(ByVal path As String) As String
        While path.EndsWith("\")
            path = path.Substring(0, path.Length - 1)
        End While
        Dim i As Integer = path.LastIndexOf("\")
        If i < 0 Then
            Return path
        End If
        Return path.Substring(0, i)
    End Function

    ''' <summary>
    ''' Adds the \\?\ prefix to long paths so Win32 accepts them past its usual length limit. Paths
    ''' that are already prefixed, or shorter than 248 characters, come back untouched, forward
    ''' slashes included. In longer ones, slashes become backslashes. Then "\\srv\share\x" becomes
    ''' "\\?\UNC\srv\share\x", a drive path or one starting with a backslash gets "\\?\" in front,
    ''' and a relative path is returned as given.
    ''' </summary>
    Public Shared Function NormalizePath(path As String) As String
        If (path.StartsWith("\\?\")) Then
            Return path
        End If

        Dim n As String = path
        If (n.Length >= 248) Then
            n = n.Replace("/", "\")
            If (n.StartsWith("\\")) Then
                path = "\\?\UNC\" & n.Substring(2)
            ElseIf (path(1) = ":" AndAlso path(2) = "\") Then
                path = "\\?\" & n.Replace("/", "\")
            ElseIf (path(0) = "\") Then
                path = "\\?\" & n.Replace("/", "\")
            End If
        End If
        Return path
    End Function


    ''' <summary>
    ''' Runs before any shared member is used, so ToFileTime always sees the origin set.
    ''' </summary>
    Shared Sub New()
        win32timeorigin = New DateTime(1601, 1, 1, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Dates before 1601 become zero instead of being passed to Date.ToFileTime, which rejects
    ''' them. The Int64 is split by bytes: bytes 4 to 7 form the high half and 0 to 3 the low half,
    ''' so &amp;H100000002 gives high 1 and low 2 on a little-endian machine.
    ''' </summary>
    Public Shared Function ToFileTime(ByVal time As Date) As System.Runtime.InteropServices.ComTypes.FILETIME
        Dim l As Int64
        If DateTime.Compare(time, win32timeorigin) < 0 Then
            l = 0
        Else
            l = time.ToFileTime()
        End If
        Dim b() As Byte = BitConverter.GetBytes(l)
        Dim ft As System.Runtime.InteropServices.ComTypes.FILETIME
        ft.dwHighDateTime = BitConverter.ToInt32(b, 4)
        ft.dwLowDateTime = BitConverter.ToInt32(b, 0)
        Return ft
    End Function


    ''' <summary>
    ''' Reads the thread's last Win32 error, so it must run right after the failing call, before
    ''' anything else can change that code.
    ''' </summary>
    Private Shared Sub RaiseError(ByVal path As String)
        RaiseError(path, Marshal.GetLastWin32Error())
    End Sub


    ''' <summary>
    ''' Always throws. The not-found codes map to FileNotFoundException or
    ''' DirectoryNotFoundException, access denied to UnauthorizedAccessException, and one further
    ''' code to DriveNotFoundException. Anything else becomes an IOException carrying the system's
    ''' message for the code. The path argument is not put into any of these exceptions.
    ''' </summary>
    Private Shared Sub RaiseError(ByVal path As String, ByVal code As Integer)

        Select Case code
            Case ERRORCODE.ERROR_FILE_NOT_FOUND
                Throw New FileNotFoundException()
            Case ERRORCODE.ERROR_PATH_NOT_FOUND
                Throw New DirectoryNotFoundException()
            Case ERRORCODE.ERROR_ACCESS_DENIED
                Throw New UnauthorizedAccessException()
            Case 15
                Throw New DriveNotFoundException()
            Case Else
                Throw New IOException(New Win32Exception(code).Message)
        End Select

    End Sub

    ''' <summary>
    ''' When TryGetFileInfo returns False, RaiseError turns the last Win32 error into an exception;
    ''' other failures have already thrown inside TryGetFileInfo.
    ''' </summary>
    Public Shared Function GetFileInfo(ByVal path As String) As FileInfo
        Dim info As FileInfo = Nothing
        If Not TryGetFileInfo(path, info) Then
            RaiseError(path)
        End If
        Return info
    End Function


    ''' <summary>
    ''' Returns False for the not-found codes and two further codes, leaving info untouched. Any
    ''' other failure throws ArgumentOutOfRangeException whose message holds the path and the code.
    ''' Unlike the Exists methods, it leaves the error mode alone.
    ''' </summary>
    Public Shared Function TryGetFileInfo(ByVal path As String, ByRef info As FileInfo) As Boolean
        Dim w As WIN32_FILE_ATTRIBUTE_DATA
        Dim r = Win32Native.GetFileAttributesEx(NormalizePath(path), Win32Native.GET_FILEEX_INFO_LEVELS.GetFileExInfoStandard, w)
        If Not r Then
            Select Case Marshal.GetLastWin32Error
                Case ERRORCODE.ERROR_FILE_NOT_FOUND, ERRORCODE.ERROR_PATH_NOT_FOUND, 50, 67
                    Return False
                Case Else
                    Throw New ArgumentOutOfRangeException("TryGetFileInfo error path:" & path & " error:" & Marshal.GetLastWin32Error)
            End Select
        Else
            info = New FileInfo(w)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns True when the path exists, and only then sets isdirectory. On a not-found code it
    ''' returns False and leaves isdirectory as passed in; other codes throw
    ''' ArgumentOutOfRangeException with the path and the code.
    ''' </summary>
    Public Shared Function FileOrDirectoryExists(ByVal path As String, ByRef isdirectory As Boolean) As Boolean
        Dim data As WIN32_FILE_ATTRIBUTE_DATA
        Dim OldMode As ErrorModeType
        ' SEM_FAILCRITICALERRORS keeps Windows from showing a dialog, for example for an empty
        ' removable drive; the Finally restores the previous mode even if the call throws.
        OldMode = SetErrorMode(ErrorModeType.SEM_FAILCRITICALERRORS)
        Dim r As Boolean
        Try
            r = GetFileAttributesEx(NormalizePath(path), Win32Native.GET_FILEEX_INFO_LEVELS.GetFileExInfoStandard, data)
        Finally
            SetErrorMode(OldMode)
        End Try
        If Not r Then
            Dim code = Marshal.GetLastWin32Error
            If code <> ERRORCODE.ERROR_FILE_NOT_FOUND AndAlso code <> ERRORCODE.ERROR_PATH_NOT_FOUND Then
                Throw New ArgumentOutOfRangeException(path & " " & code.ToString)
            End If
        Else
            isdirectory = (data.dwFileAttributes And System.IO.FileAttributes.Directory) = System.IO.FileAttributes.Directory
        End If
        Return r
    End Function

    ''' <summary>
    ''' Returns True only for an existing entry without the Directory bit. A not-found code gives
    ''' False, and any other failure throws ArgumentOutOfRangeException carrying just the path.
    ''' </summary>
    Public Shared Function FileExists(ByVal path As String) As Boolean
        Dim data As WIN32_FILE_ATTRIBUTE_DATA
        Dim OldMode As ErrorModeType
        OldMode = SetErrorMode(ErrorModeType.SEM_FAILCRITICALERRORS)
        Dim r As Boolean
        Try
            r = GetFileAttributesEx(NormalizePath(path), Win32Native.GET_FILEEX_INFO_LEVELS.GetFileExInfoStandard, data)
        Finally
            SetErrorMode(OldMode)
        End Try
        If Not r Then
            Select Case Marshal.GetLastWin32Error
                Case ERRORCODE.ERROR_FILE_NOT_FOUND, ERRORCODE.ERROR_PATH_NOT_FOUND
                Case Else
                    Throw New ArgumentOutOfRangeException(path)
            End Select
        End If
        ' AndAlso tests r first because data is filled only on success.
        Return r AndAlso (data.dwFileAttributes And System.IO.FileAttributes.Directory) = 0
    End Function


    ''' <summary>
    ''' Same check as FileExists with the opposite test: True only for an existing entry whose
    ''' Directory bit is set.
    ''' </summary>
    Public Shared Function DirectoryExists(ByVal path As String) As Boolean
        Dim data As WIN32_FILE_ATTRIBUTE_DATA
        Dim OldMode As ErrorModeType
        OldMode = SetErrorMode(ErrorModeType.SEM_FAILCRITICALERRORS)
        Dim r As Boolean
        Try
            r = GetFileAttributesEx(NormalizePath(path), Win32Native.GET_FILEEX_INFO_LEVELS.GetFileExInfoStandard, data)
        Finally
            SetErrorMode(OldMode)
        End Try
        If Not r Then
            Select Case Marshal.GetLastWin32Error
                Case ERRORCODE.ERROR_FILE_NOT_FOUND, ERRORCODE.ERROR_PATH_NOT_FOUND
                Case Else
                    Throw New ArgumentOutOfRangeException(path)
            End Select
        End If
        Return r AndAlso (data.dwFileAttributes And System.IO.FileAttributes.Directory) <> 0
    End Function


    ''' <summary>
    ''' Lists a host's share names through NetShareEnum at level 0, which returns names only.
    ''' UInt32.MaxValue asks for one buffer holding every entry, so a single call is made and
    ''' hResume is not reused.
    ''' </summary>
    Public Shared Function GetNetworkShare(ByVal host As String) As String()
        Dim lst As New List(Of String)
        Dim entriesread As Integer = 0
        Dim total As Integer = 0
        Dim hResume As Integer = 0
        Dim itemsize As Integer = Marshal.SizeOf(GetType(SHARE_INFO_0))
        Dim ptr As IntPtr = IntPtr.Zero
        Dim pHost As New StringBuilder(host)
        Dim lResult As Integer = NetShareEnum(pHost, 0, ptr, UInt32.MaxValue, entriesread, total, hResume)
        If (lResult <> 0) Then
            ' A nonzero status becomes an IOException whose HResult is that status.
            Throw New IOException("unknown error", lResult)
        End If
        Try
            Dim p As IntPtr = ptr
            Dim data As SHARE_INFO_0
            ' Entries lie back to back in the buffer, so the pointer advances by the marshalled
            ' size of SHARE_INFO_0 on each step.
            For i As Integer = 0 To entriesread - 1
                data = DirectCast(Marshal.PtrToStructure(p, GetType(SHARE_INFO_0)), SHARE_INFO_0)
                lst.Add(data.shi0_netname)
                p = New IntPtr(p.ToInt64() + itemsize)
            Next
        Finally
            ' The buffer belongs to the network API and is released with NetApiBufferFree even if
            ' reading an entry throws.
            NetApiBufferFree(ptr)
        End Try
        Return lst.ToArray()
    End Function

    ''' <summary>
    ''' Opens with only the Normal attribute and no extra flags.
    ''' </summary>
    Public Shared Function CreateFile(ByVal path As String, ByVal access As System.IO.FileAccess, ByVal share As System.IO.FileShare, ByVal mode As FileMode) As SafeFileHandle
        Return CreateFile(path, access, share, mode, CUInt(System.IO.FileAttributes.Normal))
    End Function

    ''' <summary>
    ''' Returns an open handle or throws through RaiseError. Append is handled apart because
    ''' FileMode.Append has no matching Win32 creation disposition, so the file is opened or created
    ''' with OPEN_ALWAYS and the pointer is moved to its end. Other modes are passed straight
    ''' through, since FileMode's values for CreateNew through Truncate equal CREATE_NEW through
    ''' TRUNCATE_EXISTING.
    ''' </summary>
    Public Shared Function CreateFile(ByVal path As String, ByVal access As System.IO.FileAccess, ByVal share As System.IO.FileShare, ByVal mode As FileMode, ByVal dwFlagsAndAttributes As UInt32) As SafeFileHandle
        Dim handle As SafeFileHandle
        Dim acc As UInt32
        If mode = FileMode.Append Then
            ' In this branch the FileAccess value itself is passed as the access mask, and an
            ' extra flag is ORed into the caller's flags.
            handle = Win32Native.CreateFile(NormalizePath(path), CUInt(access), CUInt(share), IntPtr.Zero, CreationDisposition.OPEN_ALWAYS, dwFlagsAndAttributes Or &H10000000UI, IntPtr.Zero)
            If Not handle.IsInvalid Then
                SetFilePointer(handle, 0, IntPtr.Zero, MoveMethodType.FILE_END)
            End If
        Else
            ' FileAccess becomes GENERIC_READ, GENERIC_WRITE or both; any other value leaves acc
            ' at zero.
            If access = System.IO.FileAccess.Read Then
                acc = GenericPermissions.GENERIC_READ
            ElseIf access = System.IO.FileAccess.Write Then
                acc = GenericPermissions.GENERIC_WRITE
            ElseIf access = System.IO.FileAccess.ReadWrite Then
                acc = GenericPermissions.GENERIC_READ Or GenericPermissions.GENERIC_WRITE
            End If
            handle = Win32Native.CreateFile(NormalizePath(path), acc, CUInt(share), IntPtr.Zero, CUInt(mode), dwFlagsAndAttributes, IntPtr.Zero)
        End If
        If handle.IsInvalid Then
            RaiseError(path)
        End If
        Return handle
    End Function

    ''' <summary>
    ''' Sets a file's or directory's three timestamps; a Date.MinValue argument leaves that FILETIME
    ''' zeroed. Trailing backslashes are trimmed before the path is opened.
    ''' </summary>
    Public Shared Sub SetFileTime(ByVal path As String, ByVal creationtime As Date, ByVal accesstime As Date, ByVal writetime As Date)
        While path.EndsWith("\")
            path = path.Substring(0, path.Length - 1)
        End While
        ' Share mode 0 asks for exclusive access while this handle is open.
        Using handle As SafeFileHandle = Win32Native.CreateFile(NormalizePath(path), &H100UI, 0UI, IntPtr.Zero, CreationDisposition.OPEN_EXISTING, &H2000000UI, IntPtr.Zero)
            If handle.IsInvalid Then
                RaiseError(path)
            End If
            Dim c As New System.Runtime.InteropServices.ComTypes.FILETIME
            c = Nothing
            Dim a As New System.Runtime.InteropServices.ComTypes.FILETIME
            a = Nothing
            Dim w As New System.Runtime.InteropServices.ComTypes.FILETIME
            w = Nothing
            ' Date.MinValue marks a time that is not converted.
            If DateTime.Compare(creationtime, Date.MinValue) > 0 Then
                c = ToFileTime(creationtime)
            End If
            If DateTime.Compare(accesstime, Date.MinValue) > 0 Then
                a = ToFileTime(accesstime)
            End If
            If DateTime.Compare(writetime, Date.MinValue) > 0 Then
                w = ToFileTime(writetime)
            End If
            If Not Win32Native.SetFileTime(handle, c, a, w) Then
                RaiseError(path)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Lists a directory's entries, leaving out "." and "..". The pattern "\?*" is appended, so
    ''' "C:\a" is searched as "C:\a\?*". The first record comes from FindFirstFile and each later
    ''' one from FindNextFile, and the loop ends when FindNextFile fails. ERROR_NO_MORE_FILES there
    ''' is the normal end, while any other code is raised.
    ''' </summary>
    Public Shared Function ListDirectoryEntries(ByVal path As String) As FileInfo()
        Dim lst As New List(Of FileInfo)
        Dim w As New WIN32_FIND_DATA
        w = Nothing
        path = CombinePath(path, "\?*")
        Using handle As Global.Valrador.Fs.IO.SafeFindHandle = FindFirstFile(NormalizePath(path), w)
            If handle.IsInvalid Then
                RaiseError(path)
            End If
            Try
                Do
                    If w.cFileName <> "." AndAlso w.cFileName <> ".." Then
                        lst.Add(New FileInfo(w))
                    End If
                Loop While FindNextFile(handle, w)
                ' Read straight after the failing FindNextFile so no other call overwrites the
                ' code.
                Dim code = Marshal.GetLastWin32Error
                If code <> ERRORCODE.ERROR_NO_MORE_FILES Then
                    RaiseError(path, code)
                End If
            Finally
                handle.Close()
            End Try
        End Using
        Return lst.ToArray
    End Function

    ''' <summary>
    ''' Creates a single directory with default security; if the parent is missing, RaiseError
    ''' throws.
    ''' </summary>
    Public Shared Sub CreateDirectory(ByVal path As String)
        If Not Win32Native.CreateDirectory(NormalizePath(path), IntPtr.Zero) Then
            RaiseError(path)
        End If
    End Sub


    ''' <summary>
    ''' Deletes a file or a directory; when recursive is False, a directory must already be empty. A
    ''' missing path throws FileNotFoundException.
    ''' </summary>
    Public Shared Sub DeleteFile(ByVal path As String, ByVal recursive As Boolean)
        Dim d As Boolean
        path = NormalizePath(path)
        If FileOrDirectoryExists(path, d) Then
            If Not d Then
                If Not Win32Native.DeleteFile(path) Then
                    RaiseError(path)
                End If
            ElseIf Not recursive Then
                If Not Win32Native.RemoveDirectory(path) Then
                    RaiseError(path)
                End If
            Else
                ' Depth-first removal using a stack of directory paths, where the top is listed
                ' again on every pass. Files and links in it are deleted and real subdirectories
                ' are pushed; once a listing comes back empty, the directory is removed and
                ' popped. For C:\a holding f and sub\g: pass 1 deletes f and pushes sub, pass 2
                ' deletes g, pass 3 removes sub, and pass 4 removes C:\a.
                Dim lst As New List(Of String)
                lst.Add(path)
                Dim files As FileInfo()
                While lst.Count > 0
                    path = lst(lst.Count - 1)
                    files = FileSystem.ListDirectoryEntries(path)
                    If files.Length = 0 Then
                        If Not Win32Native.RemoveDirectory(path) Then
                            RaiseError(path)
                        End If
                        lst.RemoveAt(lst.Count - 1)
                    Else
                        For i As Integer = 0 To files.Length - 1
                            ' Reparse-point directories are never pushed, so the walk does not
                            ' enter junctions or links.
                            If files(i).IsDirectory AndAlso (files(i).FileAttributes And System.IO.FileAttributes.ReparsePoint) = 0 Then
                                lst.Add(NormalizePath(CombinePath(path, files(i).FileName)))
                            ElseIf files(i).IsDirectory Then
                                ' A junction or a link to a directory is removed itself; what it
                                ' points to is left alone.
                                If Not Win32Native.RemoveDirectory(NormalizePath(CombinePath(path, files(i).FileName))) Then
                                    RaiseError(path)
                                End If
                            Else
                                If Not Win32Native.DeleteFile(NormalizePath(CombinePath(path, files(i).FileName))) Then
                                    RaiseError(path)
                                End If
                            End If
                        Next
                    End If
                End While
            End If
        Else
            Throw New FileNotFoundException()
        End If
    End Sub

    ''' <summary>
    ''' MOVEFILE_COPY_ALLOWED lets a move to another volume fall back to copy and delete;
    ''' MOVEFILE_REPLACE_EXISTING is added only when overwrite is True.
    ''' </summary>
    Public Shared Sub MoveFile(ByVal path1 As String, ByVal path2 As String, ByVal overwrite As Boolean)
        Dim r As Boolean
        If overwrite Then
            r = MoveFileEx(NormalizePath(path1), NormalizePath(path2), MoveFileFlagType.MOVEFILE_REPLACE_EXISTING Or MoveFileFlagType.MOVEFILE_COPY_ALLOWED)
        Else
            r = MoveFileEx(NormalizePath(path1), NormalizePath(path2), MoveFileFlagType.MOVEFILE_COPY_ALLOWED)
        End If
        If Not r Then
            ' The code is captured before anything else runs, and failures are reported against
            ' the source path.
            Dim code As Int32 = Marshal.GetLastWin32Error
            RaiseError(path1, code)
        End If
    End Sub


    ''' <summary>
    ''' Copies a file or a whole directory tree. Both paths are normalized once, so subpaths built
    ''' from them keep any \\?\ prefix. Without overwrite, an existing target of either kind raises
    ''' ERROR_ALREADY_EXISTS, which RaiseError turns into an IOException.
    ''' </summary>
    Public Shared Sub CopyFile(ByVal path1 As String, ByVal path2 As String, ByVal overwrite As Boolean)

        Dim path1isdir As Boolean
        Dim path2isdir As Boolean

        path1 = NormalizePath(path1)
        path2 = NormalizePath(path2)

        If Not FileOrDirectoryExists(path1, path1isdir) Then
            Throw New FileNotFoundException
        End If

        If Not overwrite Then
            If FileOrDirectoryExists(path2, path2isdir) Then
                RaiseError(path2, ERRORCODE.ERROR_ALREADY_EXISTS)
            End If
        End If

        If Not path1isdir Then
            ' CopyFile's third argument means fail-if-exists, so it is the inverse of overwrite.
            If Not Win32Native.CopyFile(path1, path2, Not overwrite) Then
                RaiseError(path1)
            End If
        Else

            ' Each entry is {source, target, kind}, where kind is "d" or "f". The first loop walks
            ' the list breadth-first, appending each directory's children while i moves forward,
            ' so every directory is listed before its contents: C:\a holding sub\g gives a, then
            ' sub, then sub\g. The second loop creates directories and copies files in that order,
            ' so each parent exists before anything is put in it.
            Dim lst As New List(Of String())
            lst.Add(New String() {path1, path2, "d"})
            Dim f As String()
            Dim files As FileInfo()
            Dim i As Integer

            i = 0
            While i < lst.Count
                f = lst(i)
                If (f(2) = "d") Then
                    files = ListDirectoryEntries(f(0))
                    For j As Integer = 0 To files.Length - 1
                        If (files(j).IsDirectory) Then
                            lst.Add(New String() {NormalizePath(CombinePath(f(0), files(j).FileName)), NormalizePath(CombinePath(f(1), files(j).FileName)), "d"})
                        Else
                            lst.Add(New String() {NormalizePath(CombinePath(f(0), files(j).FileName)), NormalizePath(CombinePath(f(1), files(j).FileName)), "f"})
                        End If
                    Next
                End If
                i += 1
            End While

            i = 0
            While i < lst.Count
                f = lst(i)
                If (f(2) = "d") Then
                    If Not Win32Native.CreateDirectory(f(1), IntPtr.Zero) Then
                        RaiseError(f(1))
                    End If
                Else
                    If Not Win32Native.CopyFile(f(0), f(1), Not overwrite) Then
                        RaiseError(f(0))
                    End If
                End If
                i += 1
            End While

        End If


    End Sub


End Class


End Namespace
