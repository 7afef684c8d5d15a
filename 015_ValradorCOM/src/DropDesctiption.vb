Imports System.Runtime.InteropServices

''' <summary>
''' Both strings marshal as inline UTF-16 buffers of MAX_PATH characters.
''' </summary>
<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
Public Structure DropDesctiption
   Public type As Integer
   <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szMessage As String
   <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szInsert As String
End Structure
