''' <summary>
''' One file of a FileGroupDescriptor. Flags tells which of the other fields are valid.
''' </summary>
Public Class VirtualFileInfo
    Public FileName As String
    Public Flags As FDFlags
    Public FileAttributes As IO.FileAttributes
    Public CreationTime As DateTime
    Public LastAccessTime As DateTime
    Public LastWriteTime As DateTime
    Public FileSize As UInt64
    ''' <summary>Makes the FileContents stream a receiver reads; Nothing gives no contents.</summary>
    Public IStreamCreator As IStreamCreator
    ''' <summary>The file's contents as received from a drop source, read by an upload.</summary>
    Public ManageStream As IO.Stream
End Class
