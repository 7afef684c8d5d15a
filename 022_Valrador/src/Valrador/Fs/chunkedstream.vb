' Provides a write-only, non-seekable stream that splits one sequence of writes across successive
' underlying streams, each holding at most ChunkSize bytes. When a write overflows the current
' chunk, Write fills it, closes the base stream, raises ChunkFinishedEvent and writes the
' remainder to whichever stream is current afterwards. SetStream swaps in a new stream and resets
' the per-chunk count. Position counts bytes across all chunks. Length only reports the total
' given to the constructor.
Imports System.IO

Namespace Valrador.Fs
Public Class ChunkedStream
    Inherits Stream

    Private pBaseStream As Stream
    ''' <summary>
    ''' Opaque value carried for the caller; never read here.
    ''' </summary>
    Public Tag As Object
    Public Event ChunkFinishedEvent As EventHandler

    Public Sub New(ByVal basestream As Stream, ByVal chunksize As Long, ByVal totallength As Long)
        pBaseStream = basestream
        pChunkSize = chunksize
        pCurrentPosition = 0
        pChunkPosition = 0
        pTotalLength = totallength
    End Sub

    Public Sub SetStream(ByVal basestream As Stream)
        pBaseStream = basestream
        pChunkPosition = 0
    End Sub

    Public ReadOnly Property BaseStream() As Stream
        Get
            Return pBaseStream
        End Get
    End Property

    Private pChunkSize As Long
    Public ReadOnly Property ChunkSize() As Long
        Get
            Return pChunkSize
        End Get
    End Property

    Public Overrides ReadOnly Property CanRead() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanSeek() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite() As Boolean
        Get
            Return BaseStream.CanWrite
        End Get
    End Property

    Private pTotalLength As Long
    Public Overrides ReadOnly Property Length() As Long
        Get
            Return pTotalLength
        End Get
    End Property

    ''' <summary>
    ''' Bytes written across all chunks; SetStream does not reset it.
    ''' </summary>
    Private pCurrentPosition As Long
    Public Overrides Property Position() As Long
        Get
            Return pCurrentPosition
        End Get
        Set(ByVal value As Long)
            Throw New NotSupportedException
        End Set
    End Property

    Public Overrides Sub SetLength(ByVal value As Long)
        Throw New NotSupportedException
    End Sub

    Public Overrides Function Seek(ByVal offset As Long, ByVal origin As System.IO.SeekOrigin) As Long
        Throw New NotSupportedException
    End Function

    Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        Throw New NotSupportedException
    End Function


    Public Overrides Sub Flush()
        ' Flushes only the current chunk's stream.
        If pBaseStream IsNot Nothing Then
            pBaseStream.Flush()
        End If
    End Sub

    ''' <summary>
    ''' Bytes written into the current base stream; reset to zero by SetStream.
    ''' </summary>
    Private pChunkPosition As Long

    Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
        If pBaseStream Is Nothing Then
            Throw New ObjectDisposedException(Me.GetType.FullName)
        End If
        If count < 0 Then
            Throw New ArgumentOutOfRangeException("count")
        End If
        If offset < 0 Then
            Throw New ArgumentOutOfRangeException("offset")
        End If
        Dim rest As Integer = count
        ' Clamp to the room left in the chunk; with ChunkSize 100, chunk position 90 and count 25,
        ' rest becomes 10.
        If rest + pChunkPosition > pChunkSize Then
            rest = CInt(pChunkSize - pChunkPosition)
        End If
        ' Rest is zero when the chunk was already full on entry, so nothing is written before the
        ' close below.
        If rest > 0 Then
            pBaseStream.Write(buffer, offset, rest)
            count -= rest
            offset += rest
            pChunkPosition += rest
            pCurrentPosition += rest
        End If
        ' A write that exactly fills the chunk leaves count at zero, so that stream stays open
        ' until the next write arrives.
        If count > 0 Then
            pBaseStream.Close()
            RaiseEvent ChunkFinishedEvent(Me, EventArgs.Empty)
            ' The remainder goes to pBaseStream as it stands after the event. The chunk count
            ' restarts only if a handler called SetStream; otherwise rest clamps to zero again.
            Me.Write(buffer, offset, count)
        End If

    End Sub

    Private pDisposed As Boolean = False

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso Not pDisposed Then
                pDisposed = True

                ' Closes only the current chunk's stream, and pDisposed keeps a repeated Dispose
                ' from closing it twice.
                pBaseStream.Close()
            End If
        Finally
            MyBase.Dispose(disposing)

        End Try
    End Sub

End Class
End Namespace
