Imports System.Runtime.InteropServices

''' <summary>
''' Both strings marshal as pointers to UTF-16 text, not inline buffers.
''' </summary>
Public Structure DropDesctiption
   Public type As Integer
   <MarshalAs(UnmanagedType.LPWStr)> Public szMessage As String
   <MarshalAs(UnmanagedType.LPWStr)> Public szInsert As String
End Structure
