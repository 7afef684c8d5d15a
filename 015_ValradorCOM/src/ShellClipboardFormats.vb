' Describes shell file transfers for data-object code. FileDescriptor lays out one file's metadata
' in sequential Unicode form with an inline name buffer, and ShellClipboardFormats holds the
' shell's clipboard format names as shared strings. The size is stored as two 32-bit halves, which
' FileSize splits and joins so callers work with a single UInt64.
Option Explicit
Option Strict

Imports System.IO
Imports System.Runtime.InteropServices

<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
Public Structure FileDescriptor
   Public dwFlags As FDFlags
   Public clsid As Guid
   Public sizel As SIZEL
   Public pointl As POINTL
   Public dwFileAttributes As FileAttributes
   ''' <summary>
   ''' File times are kept as raw 64-bit values with no conversion applied.
   ''' </summary>
   Public ftCreationTime As Long
   Public ftLastAccessTime As Long
   Public ftLastWriteTime As Long
   Public nFileSizeHigh As UInt32
   Public nFileSizeLow As UInt32
   ''' <summary>
   ''' Marshals as an inline 260-character UTF-16 buffer; longer names are cut when copied out.
   ''' </summary>
   <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public cFileName As String
   Public Property FileSize() As UInt64
      Set(ByVal value As UInt64)
         ' Example: 5000000000 splits into high 1 and low 705032704.
         Me.nFileSizeHigh = CUInt(value >> 32)
         Me.nFileSizeLow = CUInt(value And &HFFFFFFFFUL)
      End Set
      Get
         ' Rejoins the halves, so 4294967296 * 1 + 705032704 gives 5000000000; unsigned 64-bit
         ' math holds even the largest halves without overflow.
         Return 4294967296UL * Me.nFileSizeHigh + Me.nFileSizeLow
      End Get
   End Property
End Structure


Public Class ShellClipboardFormats
   ''' <summary>
   ''' Each value is the literal format name, spaces included, so any lookup by name depends on its
   ''' exact spelling.
   ''' </summary>
   Public Shared ReadOnly ShellIDListArray As String = "Shell IDList Array"
   Public Shared ReadOnly ShellObjectsOffsets As String = "Shell Objects Offsets"
   Public Shared ReadOnly NetResource As String = "Net Resource"
   Public Shared ReadOnly FileGroupDescriptor As String = "FileGroupDescriptor"
   Public Shared ReadOnly FileGroupDescriptorW As String = "FileGroupDescriptorW"
   Public Shared ReadOnly FileContents As String = "FileContents"
   Public Shared ReadOnly FileName As String = "FileName"
   Public Shared ReadOnly FileNameW As String = "FileNameW"
   Public Shared ReadOnly PrinterFri As String = "PrinterFri"
   Public Shared ReadOnly FileNameMap As String = "FileNameMap"
   Public Shared ReadOnly FileNameMapW As String = "FileNameMapW"
   Public Shared ReadOnly UniformResourceLocator As String = "UniformResourceLocator"
   Public Shared ReadOnly UniformResourceLocatorW As String = "UniformResourceLocatorW"
   Public Shared ReadOnly PreferredDropEffect As String = "Preferred DropEffect"
   Public Shared ReadOnly PerformedDropEffect As String = "Performed DropEffect"
   Public Shared ReadOnly PasteSucceeded As String = "Paste Succeeded"
   Public Shared ReadOnly InShellDragLoop As String = "InShellDragLoop"
   Public Shared ReadOnly DragContext As String = "DragContext"
   Public Shared ReadOnly MountedVolume As String = "MountedVolume"
   Public Shared ReadOnly PersistedDataObject As String = "PersistedDataObject"
   Public Shared ReadOnly TargetCLSID As String = "TargetCLSID"
   Public Shared ReadOnly LogicalPerformedDropEffect As String = "Logical Performed DropEffect"
   Public Shared ReadOnly AutoplayEnumeratedIDListArray As String = "Autoplay Enumerated IDList Array"
   Public Shared ReadOnly DropDescription As String = "DropDescription"
   Public Shared ReadOnly UntrustedDragDrop As String = "UntrustedDragDrop"
End Class
