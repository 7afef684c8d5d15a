Imports System.IO
Imports System.Text

Namespace Valrador.Fs
    ''' <summary>
    ''' Line-oriented wrapper for command protocols. ReadLine and Read share one receive buffer, so
    ''' raw bytes that follow a line (literals) are read in order. WriteLine sends the text and CRLF
    ''' at once. Closing closes the base stream unless leaveopen was given.
    ''' </summary>
    Public Class LineCommandStream
        Inherits Stream

        Private pBaseStream As Stream
        Private pEncoding As Encoding
        Private pLeaveOpen As Boolean
        Private pClosed As Boolean = False
        ''' <summary>
        ''' Receive buffer shared by ReadLine and Read; bytes from pBufferStart up to pBufferEnd
        ''' have been received but not yet consumed, with 0 &lt;= pBufferStart &lt;= pBufferEnd
        ''' &lt;= 8192.
        ''' </summary>
        Private pBuffer(8191) As Byte
        Private pBufferStart As Integer = 0
        Private pBufferEnd As Integer = 0

        Public Sub New(ByVal basestream As Stream, ByVal encoding As Encoding, ByVal leaveopen As Boolean)
            If basestream Is Nothing Then Throw New ArgumentNullException("basestream")
            pBaseStream = basestream
            ' Not checked here; ReadLine and WriteLine fail if it is Nothing.
            pEncoding = encoding
            pLeaveOpen = leaveopen
        End Sub

        Public ReadOnly Property BaseStream() As Stream
            Get
                Return pBaseStream
            End Get
        End Property

        ''' <summary>
        ''' Returns the next line without its CR LF, or Nothing when the stream ends before any
        ''' byte of a line.
        ''' </summary>
        Public Function ReadLine() As String
            If pClosed Then Throw New ObjectDisposedException(Me.GetType.FullName)
            Using ms As New MemoryStream
                While True
                    ' Refills only once the buffer is used up; at end of stream a partial line is
                    ' returned as is, and Nothing comes back only if no byte was collected.
                    If pBufferStart = pBufferEnd AndAlso Not FillBuffer() Then
                        If ms.Length = 0 Then Return Nothing
                        Exit While
                    End If
                    ' Searches only the unread range; a line longer than one fill is collected
                    ' piece by piece in ms.
                    Dim lf As Integer = Array.IndexOf(pBuffer, CByte(10), pBufferStart, pBufferEnd - pBufferStart)
                    If lf < 0 Then
                        ms.Write(pBuffer, pBufferStart, pBufferEnd - pBufferStart)
                        pBufferStart = pBufferEnd
                    Else
                        ms.Write(pBuffer, pBufferStart, lf - pBufferStart)
                        ' Consumes the LF, and bytes after it stay buffered for the next ReadLine
                        ' or Read.
                        pBufferStart = lf + 1
                        Exit While
                    End If
                End While
                Dim bytes As Byte() = ms.ToArray
                Dim len As Integer = bytes.Length
                ' Drops one trailing CR, so both CRLF and a bare LF end a line: "OK" CR LF
                ' collects "OK" CR and returns "OK".
                If len > 0 AndAlso bytes(len - 1) = 13 Then len -= 1
                ' Decoding after the whole line is joined keeps a multibyte character that was
                ' split across two fills intact.
                Return pEncoding.GetString(bytes, 0, len)
            End Using
        End Function

        Public Sub WriteLine(ByVal line As String)
            If pClosed Then Throw New ObjectDisposedException(Me.GetType.FullName)
            ' Text and CRLF go out in one write followed by a flush, so the command is sent at
            ' once.
            Dim bytes As Byte() = pEncoding.GetBytes(line & vbCrLf)
            pBaseStream.Write(bytes, 0, bytes.Length)
            pBaseStream.Flush()
        End Sub

        Private Function FillBuffer() As Boolean
            ' Resets the start, so it must only be called once the buffer is empty; it returns
            ' False when the base Read returns 0 at end of stream.
            pBufferStart = 0
            pBufferEnd = pBaseStream.Read(pBuffer, 0, pBuffer.Length)
            Return pBufferEnd > 0
        End Function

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
                Throw New NotSupportedException
            End Get
        End Property

        Public Overrides Property Position() As Long
            Get
                Throw New NotSupportedException
            End Get
            Set(ByVal value As Long)
                Throw New NotSupportedException
            End Set
        End Property

        Public Overrides Sub Flush()
            pBaseStream.Flush()
        End Sub

        Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            If pClosed Then Throw New ObjectDisposedException(Me.GetType.FullName)
            If count <= 0 Then Return 0
            ' Buffered bytes are handed out first, and only an empty buffer reads straight from
            ' the base stream.
            If pBufferStart = pBufferEnd Then Return pBaseStream.Read(buffer, offset, count)
            ' Returns no more than what is buffered, even when more is asked for: with 10 bytes
            ' buffered and count 100, it returns 10.
            Dim n As Integer = Math.Min(count, pBufferEnd - pBufferStart)
            Array.Copy(pBuffer, pBufferStart, buffer, offset, n)
            pBufferStart += n
            Return n
        End Function

        Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            If pClosed Then Throw New ObjectDisposedException(Me.GetType.FullName)
            ' Writes straight through with no flush, unlike WriteLine, so the caller must call
            ' Flush.
            pBaseStream.Write(buffer, offset, count)
        End Sub

        Public Overrides Function Seek(ByVal offset As Long, ByVal origin As SeekOrigin) As Long
            Throw New NotSupportedException
        End Function

        Public Overrides Sub SetLength(ByVal value As Long)
            Throw New NotSupportedException
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If disposing AndAlso Not pClosed Then
                    ' Set before closing the base stream, so a repeated Dispose does nothing.
                    pClosed = True
                    If Not pLeaveOpen Then pBaseStream.Close()
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub
    End Class
End Namespace
