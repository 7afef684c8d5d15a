Imports System.IO
Imports System.Security.Cryptography

Namespace Valrador.Fs
    ''' <summary>
    ''' Write-only stream that hashes every byte on its way to the base stream. Hash holds the
    ''' result once the stream is closed.
    ''' </summary>
    Public Class HashWriteStream
        Inherits Stream

        Private pBaseStream As Stream
        Private pAlgorithm As HashAlgorithm
        ''' <summary>
        ''' Stays Nothing until Dispose has finished the hash, so reading Hash while the stream is
        ''' still open returns Nothing.
        ''' </summary>
        Private pHash As Byte() = Nothing
        ''' <summary>
        ''' Counts the bytes passed to Write, so the Position getter works even though setting it
        ''' throws.
        ''' </summary>
        Private pPosition As Long = 0

        Public Sub New(ByVal algorithm As HashAlgorithm, ByVal basestream As Stream)
            If algorithm Is Nothing Then Throw New ArgumentNullException("algorithm")
            If basestream Is Nothing Then Throw New ArgumentNullException("basestream")
            pAlgorithm = algorithm
            pBaseStream = basestream
        End Sub

        Public ReadOnly Property BaseStream() As Stream
            Get
                Return pBaseStream
            End Get
        End Property

        Public ReadOnly Property Hash() As Byte()
            Get
                Return pHash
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
                ' Turns False after Dispose, because Dispose clears pAlgorithm.
                Return pAlgorithm IsNot Nothing AndAlso pBaseStream.CanWrite
            End Get
        End Property

        Public Overrides ReadOnly Property Length() As Long
            Get
                Throw New NotSupportedException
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
            Throw New NotSupportedException
        End Function

        Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            ' A cleared pAlgorithm marks the disposed state.
            If pAlgorithm Is Nothing Then Throw New ObjectDisposedException(Me.GetType.FullName)
            ' The base write comes before the hash update, so if the base stream throws, those
            ' bytes are never hashed and the hash covers only bytes the base stream accepted.
            pBaseStream.Write(buffer, offset, count)
            ' With no output buffer, TransformBlock only advances the hash state over
            ' buffer(offset) to buffer(offset + count - 1).
            pAlgorithm.TransformBlock(buffer, offset, count, Nothing, 0)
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
                If disposing AndAlso pAlgorithm IsNot Nothing Then
                    Dim alg As HashAlgorithm = pAlgorithm
                    ' Cleared before anything can throw, so a second Dispose does nothing and
                    ' later Write calls raise ObjectDisposedException.
                    pAlgorithm = Nothing
                    Try
                        pBaseStream.Close()
                    Finally
                        ' Runs in Finally so the hash is completed even when closing the base
                        ' stream throws; the empty final block ends the hash over every byte
                        ' already given to TransformBlock.
                        alg.TransformFinalBlock(New Byte() {}, 0, 0)
                        pHash = alg.Hash
                        ' Hash is read into pHash before Clear releases the algorithm's resources.
                        alg.Clear()
                    End Try
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub
    End Class
End Namespace
