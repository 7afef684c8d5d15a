Imports System.Runtime.InteropServices
Imports Valrador.Com

''' <summary>
''' Reads the IStream an IStreamCreator makes as a System.IO.Stream; the IStream is created on the
''' first read. Used as VirtualFileInfo.ManageStream when virtual files are uploaded.
''' </summary>
Public Class OleStreamReader
    Inherits System.IO.Stream

    Private pCreator As IStreamCreator
    Private pStream As ComTypes.IStream
    Private pPosition As Long
    Private pLength As Long

    Public Sub New(ByVal creator As IStreamCreator, ByVal length As Long)
        pCreator = creator
        pLength = length
    End Sub

    Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        If pStream Is Nothing Then pStream = pCreator.Create()
        Dim buf(count - 1) As Byte
        Dim pcb As IntPtr = Marshal.AllocHGlobal(4)
        Try
            Marshal.WriteInt32(pcb, 0)
            pStream.Read(buf, count, pcb)
            Dim n As Integer = Marshal.ReadInt32(pcb)
            Array.Copy(buf, 0, buffer, offset, n)
            pPosition += n
            Return n
        Finally
            Marshal.FreeHGlobal(pcb)
        End Try
    End Function

    ''' <summary>
    ''' Forward moves read and drop the bytes between. A move back to the start makes a new IStream
    ''' on the next read, so an upload can be sent again; other moves back are not possible.
    ''' </summary>
    Public Overrides Function Seek(ByVal offset As Long, ByVal origin As System.IO.SeekOrigin) As Long
        Dim target As Long = If(origin = System.IO.SeekOrigin.Begin, offset, If(origin = System.IO.SeekOrigin.Current, pPosition + offset, pLength + offset))
        If target = 0 AndAlso pPosition > 0 Then
            Dispose(True)
            pPosition = 0
        End If
        If target < pPosition Then Throw New NotSupportedException()
        Dim buf(65535) As Byte
        While pPosition < target
            If Read(buf, 0, CInt(Math.Min(buf.Length, target - pPosition))) = 0 Then Exit While
        End While
        Return pPosition
    End Function

    Public Overrides ReadOnly Property CanRead As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanSeek As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Length As Long
        Get
            Return pLength
        End Get
    End Property

    Public Overrides Property Position As Long
        Get
            Return pPosition
        End Get
        Set(ByVal value As Long)
            Seek(value, System.IO.SeekOrigin.Begin)
        End Set
    End Property

    Public Overrides Sub Flush()
    End Sub

    Public Overrides Sub SetLength(ByVal value As Long)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
        Throw New NotSupportedException()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Dim d As IDisposable = TryCast(pStream, IDisposable)
            If d IsNot Nothing Then d.Dispose()
            pStream = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
