Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.Win32.SafeHandles

Namespace Valrador.IO
''' <summary>
''' kernel32 / netapi32 declarations used by FileSystem and FileInfo (Windows only).
''' </summary>
Friend NotInheritable Class Win32Native

    ''' <summary>
    ''' These codes are read from Marshal.GetLastWin32Error after calls declared with
    ''' SetLastError:=True. NetShareEnum instead returns its status directly.
    ''' </summary>
    Public Enum ERRORCODE As Integer
        ERROR_FILE_NOT_FOUND = 2
        ERROR_PATH_NOT_FOUND = 3
        ERROR_ACCESS_DENIED = 5
        ERROR_NO_MORE_FILES = 18
        ERROR_ALREADY_EXISTS = 183
    End Enum
    ''' <summary>
    ''' These access bits go into CreateFile's dwDesiredAccess, which is declared as UInteger, so
    ''' callers convert them.
    ''' </summary>
    Public Enum GenericPermissions As UInteger
        GENERIC_READ = &H80000000UI
        GENERIC_WRITE = &H40000000UI
        GENERIC_ALL = &H10000000UI
    End Enum
    ''' <summary>
    ''' These values go into CreateFile's dwCreationDisposition. CREATE_NEW fails on an existing
    ''' file, OPEN_EXISTING fails on a missing one, and TRUNCATE_EXISTING empties an existing file.
    ''' </summary>
    Public Enum CreationDisposition As UInteger
        CREATE_NEW = 1
        CREATE_ALWAYS = 2
        OPEN_EXISTING = 3
        OPEN_ALWAYS = 4
        TRUNCATE_EXISTING = 5
    End Enum
    ''' <summary>
    ''' Only GetFileExInfoStandard fills the WIN32_FILE_ATTRIBUTE_DATA layout below.
    ''' </summary>
    Public Enum GET_FILEEX_INFO_LEVELS
        GetFileExInfoStandard = 0
        GetFileExMaxInfoLevel = 1
    End Enum
    ''' <summary>
    ''' These are flags, so they are combined with Or. SetErrorMode returns the previous mode, which
    ''' lets a caller put it back afterwards.
    ''' </summary>
    <Flags()> Public Enum ErrorModeType As UInteger
        SEM_FAILCRITICALERRORS = &H1UI
        SEM_NOGPFAULTERRORBOX = &H2UI
        SEM_NOALIGNMENTFAULTEXCEPT = &H4UI
        SEM_NOOPENFILEERRORBOX = &H8000UI
    End Enum
    ''' <summary>
    ''' These are flags for MoveFileEx, combined with Or.
    ''' </summary>
    <Flags()> Public Enum MoveFileFlagType As UInteger
        MOVEFILE_REPLACE_EXISTING = &H1UI
        MOVEFILE_COPY_ALLOWED = &H2UI
        MOVEFILE_WRITE_THROUGH = &H8UI
    End Enum
    ''' <summary>
    ''' These are the starting points for a SetFilePointer move.
    ''' </summary>
    Public Enum MoveMethodType As UInteger
        FILE_BEGIN = 0
        FILE_CURRENT = 1
        FILE_END = 2
    End Enum

    ''' <summary>
    ''' The field order and fixed string sizes follow the native layout, and the Unicode charset
    ''' pairs with the wide versions of FindFirstFile and FindNextFile.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Public Structure WIN32_FIND_DATA
        Public dwFileAttributes As System.IO.FileAttributes
        Public ftCreationTime As ComTypes.FILETIME
        Public ftLastAccessTime As ComTypes.FILETIME
        Public ftLastWriteTime As ComTypes.FILETIME
        ''' <summary>
        ''' The size comes in two 32-bit halves. For example, a high part of 1 and a low part of 5
        ''' mean 4294967301 bytes.
        ''' </summary>
        Public nFileSizeHigh As UInteger
        Public nFileSizeLow As UInteger
        Public dwReserved0 As UInteger
        Public dwReserved1 As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public cFileName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)> Public cAlternateFileName As String
    End Structure
    ''' <summary>
    ''' No charset is given because this structure holds no strings.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure WIN32_FILE_ATTRIBUTE_DATA
        Public dwFileAttributes As System.IO.FileAttributes
        Public ftCreationTime As ComTypes.FILETIME
        Public ftLastAccessTime As ComTypes.FILETIME
        Public ftLastWriteTime As ComTypes.FILETIME
        Public nFileSizeHigh As UInteger
        Public nFileSizeLow As UInteger
    End Structure
    ''' <summary>
    ''' This is the level 0 share entry of NetShareEnum: a single pointer to the share name.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Public Structure SHARE_INFO_0
        Public shi0_netname As String
    End Structure

    ''' <summary>
    ''' This returns False on failure, with the reason left for GetLastWin32Error.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function GetFileAttributesEx(ByVal lpFileName As String, ByVal fInfoLevelId As GET_FILEEX_INFO_LEVELS, ByRef lpFileInformation As WIN32_FILE_ATTRIBUTE_DATA) As Boolean
    End Function
    <DllImport("kernel32.dll")> _
    Public Shared Function SetErrorMode(ByVal uMode As ErrorModeType) As ErrorModeType
    End Function
    ''' <summary>
    ''' A listing begins here, and FindNextFile returns False with ERROR_NO_MORE_FILES once the
    ''' entries run out.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function FindFirstFile(ByVal lpFileName As String, ByRef lpFindFileData As WIN32_FIND_DATA) As Global.Valrador.Fs.IO.SafeFindHandle
    End Function
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function FindNextFile(ByVal hFindFile As Global.Valrador.Fs.IO.SafeFindHandle, ByRef lpFindFileData As WIN32_FIND_DATA) As Boolean
    End Function
    ''' <summary>
    ''' An invalid handle, one whose IsInvalid is True, signals failure. The reason is then found
    ''' through GetLastWin32Error.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As UInteger, ByVal dwShareMode As UInteger, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As UInteger, ByVal dwFlagsAndAttributes As UInteger, ByVal hTemplateFile As IntPtr) As SafeFileHandle
    End Function
    ''' <summary>
    ''' With IntPtr.Zero as the high part, a move is limited to a signed 32-bit distance. The return
    ''' value is the low 32 bits of the new position.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)> _
    Public Shared Function SetFilePointer(ByVal hFile As SafeFileHandle, ByVal lDistanceToMove As Integer, ByVal lpDistanceToMoveHigh As IntPtr, ByVal dwMoveMethod As MoveMethodType) As UInteger
    End Function
    ''' <summary>
    ''' The times are passed by reference, and the call acts on an open handle, not on a path.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)> _
    Public Shared Function SetFileTime(ByVal hFile As SafeFileHandle, ByRef lpCreationTime As ComTypes.FILETIME, ByRef lpLastAccessTime As ComTypes.FILETIME, ByRef lpLastWriteTime As ComTypes.FILETIME) As Boolean
    End Function
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function CreateDirectory(ByVal lpPathName As String, ByVal lpSecurityAttributes As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' DeleteFile removes files only.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function DeleteFile(ByVal lpFileName As String) As Boolean
    End Function
    ''' <summary>
    ''' RemoveDirectory fails on a folder that still has entries.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function RemoveDirectory(ByVal lpPathName As String) As Boolean
    End Function
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function MoveFileEx(ByVal lpExistingFileName As String, ByVal lpNewFileName As String, ByVal dwFlags As MoveFileFlagType) As Boolean
    End Function
    ''' <summary>
    ''' When bFailIfExists is True, the copy fails if the destination already exists.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function CopyFile(ByVal lpExistingFileName As String, ByVal lpNewFileName As String, ByVal bFailIfExists As Boolean) As Boolean
    End Function
    ''' <summary>
    ''' The status comes back as the return value, so SetLastError is not used. The buffer written
    ''' to bufptr is allocated by the system and is freed with NetApiBufferFree below.
    ''' </summary>
    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)> _
    Public Shared Function NetShareEnum(ByVal servername As StringBuilder, ByVal level As Integer, ByRef bufptr As IntPtr, ByVal prefmaxlen As UInteger, ByRef entriesread As Integer, ByRef totalentries As Integer, ByRef resume_handle As Integer) As Integer
    End Function
    <DllImport("netapi32.dll")> _
    Public Shared Function NetApiBufferFree(ByVal Buffer As IntPtr) As Integer
    End Function
End Class
End Namespace
