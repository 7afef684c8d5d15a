Imports System.IO

Namespace Valrador.Fs
    ''' <summary>
    ''' Reads or writes at most Length bytes of the base stream (no limit when the length is
    ''' negative). Read returns 0 once the limit is reached; writing past it throws. Closing closes
    ''' the base stream.
    ''' </summary>
    Public Class PartialStream
        Inherits Stream

        ''' <summary>
        ''' The wrapped stream; the constructor refuses a null one, so the other members use it
        ''' without a check.
        ''' </summary>
        Private pBaseStream As Stream
        ''' <summary>
        ''' Byte limit set at construction; any negative value means no limit, and then Length
        ''' throws NotSupportedException.
        ''' </summary>
        Private pLength As Long
        ''' <summary>
        ''' Counts the bytes read or written through this wrapper from zero, whatever the base
        ''' stream's own position was; Position reports it, and Read and Write check it against
        ''' pLength.
        ''' </summary>
        Private pPosition As Long = 0
        ''' <summary>
        ''' Set once by Dispose; it turns CanRead and CanWrite false and keeps the base stream from
        ''' being closed a second time.
        ''' </summary>
        Private pClosed As Boolean = False
        Public Tag As Object

        Public Sub New(ByVal basestream As Stream, ByVal length As Long)
            If basestream Is Nothing Then Throw New ArgumentNullException("basestream")
            pBaseStream = basestream
            pLength = length
        End Sub

        Public ReadOnly Property BaseStream() As Stream
            Get
                Return pBaseStream
            End Get
        End Property

        Public Overrides ReadOnly Property CanRead() As Boolean
            Get
                Return Not pClosed AndAlso pBaseStream.CanRead
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite() As Boolean
            Get
                Return Not pClosed AndAlso pBaseStream.CanWrite
            End Get
        End Property

        Public Overrides ReadOnly Property Length() As Long
            Get
                If pLength < 0 Then Throw New NotSupportedException
                Return pLength
            End Get
        End Property

        Public Overrides Property Position() As Long
            Get
                Return pPosition
            End Get
            Set(ByVal value As Long)
                Throw New NotSupportedException
            End Set
        End Property

        Public Overrides Sub Flush()
            pBaseStream.Flush()
        End Sub

        Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            ' Clamps the request to what is left: with a length of 10, position 8 and count 5,
            ' count becomes 2. At the limit count becomes 0, and the next line returns 0 without
            ' touching the base stream.
            If pLength >= 0 AndAlso count > pLength - pPosition Then count = CInt(pLength - pPosition)
            If count <= 0 Then Return 0
            Dim n As Integer = pBaseStream.Read(buffer, offset, count)
            ' Advances by what the base stream actually delivered, which may be fewer bytes than
            ' count.
            pPosition += n
            Return n
        End Function

        Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            If count < 0 Then Throw New ArgumentOutOfRangeException("count")
            ' Checked before anything is written, so a write that would pass the limit writes none
            ' of its bytes: with length 10 and position 8, a count of 3 throws while 2 is
            ' accepted.
            If pLength >= 0 AndAlso pPosition + count > pLength Then Throw New ArgumentException("stream overflow", "count")
            pBaseStream.Write(buffer, offset, count)
            pPosition += count
        End Sub

        Public Overrides Function Seek(ByVal offset As Long, ByVal origin As SeekOrigin) As Long
            Throw New NotSupportedException
        End Function

        Public Overrides Sub SetLength(ByVal value As Long)
            Throw New NotSupportedException
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                ' The flag makes a second Dispose or Close do nothing, so the base stream is
                ' closed only once.
                If disposing AndAlso Not pClosed Then
                    pClosed = True
                    pBaseStream.Close()
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub
    End Class
End Namespace
