Imports System.IO

Namespace Valrador.Fs
    ''' <summary>
    ''' Write-only stream that passes writes to the base stream and, when closed, writes the
    ''' footer bytes before closing the base stream.
    ''' </summary>
    Public Class FooteredWriteStream
        Inherits Stream

        Private pBaseStream As Stream
        Private pFooter As Byte()
        ''' <summary>
        ''' Set by the first disposing Dispose, so the footer is written only once and later writes
        ''' are refused.
        ''' </summary>
        Private pClosed As Boolean = False
        ''' <summary>
        ''' Counts only the bytes passed through Write; the footer is not included.
        ''' </summary>
        Private pPosition As Long = 0

        Public Sub New(ByVal basestream As Stream, ByVal footer As Byte())
            If basestream Is Nothing Then Throw New ArgumentNullException("basestream")
            pBaseStream = basestream
            ' A Nothing footer becomes an empty array, so Dispose can always write it without a
            ' check.
            pFooter = If(footer, New Byte() {})
        End Sub

        Public ReadOnly Property BaseStream() As Stream
            Get
                Return pBaseStream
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
                ' Becomes False once closed, even if the base stream could still write.
                Return Not pClosed AndAlso pBaseStream.CanWrite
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
            ' Writes after close fail instead of landing after the footer.
            If pClosed Then Throw New ObjectDisposedException(Me.GetType.FullName)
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
                ' Only an explicit dispose, through Close or Dispose, writes the footer; the
                ' finalizer path writes nothing. The base stream is closed even when writing the
                ' footer throws, and the base class Dispose runs in every case.
                If disposing AndAlso Not pClosed Then
                    pClosed = True
                    Try
                        pBaseStream.Write(pFooter, 0, pFooter.Length)
                    Finally
                        pBaseStream.Close()
                    End Try
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub
    End Class
End Namespace
