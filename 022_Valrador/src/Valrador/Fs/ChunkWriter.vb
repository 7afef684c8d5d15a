Namespace Valrador.Fs
''' <summary>
''' Carries the figures for a chunk about to be opened; its values are fixed at construction, and
''' NextStream is the one member a handler can write back to the code that raised the event.
''' </summary>
Public Class ChunkOpenEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Starts as Nothing, so a handler that never assigns NextStream leaves Nothing for the raiser
    ''' to read.
    ''' </summary>
    Private pStream As System.IO.Stream = Nothing
    Private pPosition As Long
    Private pChunkSize As Long
    Private pTotalLength As Long

    ''' <summary>
    ''' Friend keeps construction inside the assembly; arguments go in as position, chunk size,
    ''' total length.
    ''' </summary>
    Friend Sub New(ByVal pos As Long, ByVal chunksize As Long, ByVal totallength As Long)
        MyBase.New()
        Me.pPosition = pos
        Me.pChunkSize = chunksize
        Me.pTotalLength = totallength
    End Sub

    ''' <summary>
    ''' Settable, unlike the other properties.
    ''' </summary>
    Public Property NextStream() As System.IO.Stream
        Get
            Return pStream
        End Get
        Set(ByVal value As System.IO.Stream)
            pStream = value
        End Set
    End Property

    Public ReadOnly Property Position() As Long
        Get
            Return pPosition
        End Get
    End Property

    Public ReadOnly Property NextChunkSize() As Long
        Get
            Return pChunkSize
        End Get
    End Property

    Public ReadOnly Property TotalLength() As Long
        Get
            Return pTotalLength
        End Get
    End Property
End Class

''' <summary>
''' Read-only figures describing a chunk at the point it closes.
''' </summary>
Public Class ChunkCloseEventArgs
    Inherits EventArgs

    Private pTotalLength As Long
    Private pPosition As Long
    Private pChunkSize As Long
    Private pChunkPosition As Long

    ''' <summary>
    ''' Argument order differs from ChunkOpenEventArgs: total length comes first, then position,
    ''' chunk size and chunk position.
    ''' </summary>
    Friend Sub New(ByVal length As Long, ByVal position As Long, ByVal chunksize As Long, ByVal chunkposition As Long)
        MyBase.New()
        pTotalLength = length
        pPosition = position
        pChunkSize = chunksize
        pChunkPosition = chunkposition
    End Sub

    Public ReadOnly Property TotalLength() As Long
        Get
            Return pTotalLength
        End Get
    End Property

    Public ReadOnly Property Position() As Long
        Get
            Return pPosition
        End Get
    End Property

    Public ReadOnly Property ChunkSize() As Long
        Get
            Return pChunkSize
        End Get
    End Property

    Public ReadOnly Property ChunkPosition() As Long
        Get
            Return pChunkPosition
        End Get
    End Property
End Class
End Namespace
