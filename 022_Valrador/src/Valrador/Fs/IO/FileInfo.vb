' Holds a snapshot of one file's metadata for PathInfo. The snapshot is built either from a
' directory-enumeration record (WIN32_FIND_DATA) or from an attribute query
' (WIN32_FILE_ATTRIBUTE_DATA). Both constructors join split 32-bit halves into 64-bit times and
' sizes. All values are copied at construction and exposed read-only, so the object does not track
' later changes to the file.
Imports Valrador.Fs.IO
Imports System.IO
Namespace Valrador.Fs.IO
''' <summary>
''' PathInfo用ファイル情報
''' </summary>
Public Class FileInfo

    'ファイル情報
    Private pFileAttributes As FileAttributes
    Private pCreationTime As DateTime
    Private pLastAccessTime As DateTime
    Private pLastWriteTime As DateTime
    Private pFileSize As ULong
    Private pFileName As String
    Private pFullPath As String
    Private pAltFileName As String

    Friend Sub New(ByVal path As String, ByVal d As Win32Native.WIN32_FIND_DATA)
        Me.pFileAttributes = d.dwFileAttributes
        ' Each FILETIME is rebuilt as high << 32 Or low. The low half is masked to its low 32 bits
        ' so that a negative Integer low word cannot sign-extend over the high bits.
        ' DateTime.FromFileTime then converts the result to local time.
        Me.pCreationTime = DateTime.FromFileTime(CLng(d.ftCreationTime.dwHighDateTime) << 32 Or d.ftCreationTime.dwLowDateTime And 4294967295L)
        Me.pLastAccessTime = DateTime.FromFileTime(CLng(d.ftLastAccessTime.dwHighDateTime) << 32 Or d.ftLastAccessTime.dwLowDateTime And 4294967295L)
        Me.pLastWriteTime = DateTime.FromFileTime(CLng(d.ftLastWriteTime.dwHighDateTime) << 32 Or d.ftLastWriteTime.dwLowDateTime And 4294967295L)
        ' Example: a high word of 1 and a low word of 0 give a FileSize of 4294967296.
        Me.pFileSize = (CULng(d.nFileSizeHigh) << 32) + d.nFileSizeLow
        Me.pFileName = d.cFileName
        Me.pAltFileName = d.cAlternateFileName
        Me.pFullPath = path
    End Sub

    Friend Sub New(ByVal path As String, ByVal d As Win32Native.WIN32_FILE_ATTRIBUTE_DATA)
        Me.pFileAttributes = d.dwFileAttributes
        Me.pCreationTime = DateTime.FromFileTime(CLng(d.ftCreationTime.dwHighDateTime) << 32 Or d.ftCreationTime.dwLowDateTime And 4294967295L)
        Me.pLastAccessTime = DateTime.FromFileTime(CLng(d.ftLastAccessTime.dwHighDateTime) << 32 Or d.ftLastAccessTime.dwLowDateTime And 4294967295L)
        Me.pLastWriteTime = DateTime.FromFileTime(CLng(d.ftLastWriteTime.dwHighDateTime) << 32 Or d.ftLastWriteTime.dwLowDateTime And 4294967295L)
        Me.pFileSize = (CULng(d.nFileSizeHigh) << 32) + d.nFileSizeLow
        ' The attribute query carries no name, so the name is taken from the path through
        ' FileSystem.GetFilename. No short name is available, so pAltFileName stays Nothing.
        Me.pFileName = FileSystem.GetFilename(path)
        Me.pAltFileName = Nothing
        Me.pFullPath = path
    End Sub

    Public ReadOnly Property IsDirectory() As Boolean
        Get
            ' True when the Directory bit is set in the stored attributes.
            Return CBool(Me.FileAttributes And System.IO.FileAttributes.Directory)
        End Get
    End Property

    Public ReadOnly Property FileAttributes() As FileAttributes
        Get
            Return Me.pFileAttributes
        End Get
    End Property

    Public ReadOnly Property CreationTime() As DateTime
        Get
            Return Me.pCreationTime
        End Get
    End Property

    Public ReadOnly Property LastAccessTime() As DateTime
        Get
            Return Me.pLastAccessTime
        End Get
    End Property

    Public ReadOnly Property LastWriteTime() As DateTime
        Get
            Return Me.pLastWriteTime
        End Get
    End Property

    Public ReadOnly Property FileSize() As ULong
        Get
            Return Me.pFileSize
        End Get
    End Property

    Public ReadOnly Property FileName() As String
        Get
            Return Me.pFileName
        End Get
    End Property

    Public ReadOnly Property FullPath() As String
        Get
            Return Me.pFullPath
        End Get
    End Property

End Class
End Namespace
