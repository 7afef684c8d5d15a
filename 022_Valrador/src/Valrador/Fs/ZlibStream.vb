Imports System.IO
Imports System.IO.Compression

Namespace Valrador.Fs
    ''' <summary>
    ''' zlib format (RFC 1950) over DeflateStream. Decompress reads the two-byte header, inflates,
    ''' and checks the Adler-32 trailer at the end of the data. Compress writes the header, the
    ''' deflate data and, on close, the Adler-32 trailer. With allowrawdeflate, decompression also
    ''' takes headerless deflate data (sent by some servers for Content-Encoding: deflate).
    ''' </summary>
    Public Class ZlibStream
        Inherits Stream

        Private pBaseStream As Stream
        Private pMode As CompressionMode
        Private pLeaveOpen As Boolean
        Private pAllowRawDeflate As Boolean
        ''' <summary>
        ''' For Compress the constructor creates it; for Decompress StartDecompress creates it on
        ''' the first Read that asks for bytes, so a stream that is never read never reads the base
        ''' stream.
        ''' </summary>
        Private pDeflate As DeflateStream = Nothing
        ''' <summary>
        ''' Set only when decompressing; its HoldCount of 4 or 0 tells Read whether there is a
        ''' trailer to check.
        ''' </summary>
        Private pSource As TrailerHoldStream = Nothing
        ''' <summary>
        ''' Adler-32 running sums of the uncompressed bytes, starting at 1 and 0 and kept below
        ''' 65521 between calls. For the single byte a (97), A becomes 98 and B becomes 98, which
        ''' gives the checksum 0x00620062.
        ''' </summary>
        Private pAdlerA As UInteger = 1
        Private pAdlerB As UInteger = 0
        ''' <summary>
        ''' Set when the inflater reports the end and the trailer has been checked; every later Read
        ''' returns 0.
        ''' </summary>
        Private pEnded As Boolean = False
        Private pClosed As Boolean = False

        Public Sub New(ByVal basestream As Stream, ByVal mode As CompressionMode)
            Me.New(basestream, mode, False, False)
        End Sub

        Public Sub New(ByVal basestream As Stream, ByVal mode As CompressionMode, ByVal leaveopen As Boolean, ByVal allowrawdeflate As Boolean)
            If basestream Is Nothing Then Throw New ArgumentNullException("basestream")
            pBaseStream = basestream
            pMode = mode
            pLeaveOpen = leaveopen
            pAllowRawDeflate = allowrawdeflate
            ' The header goes out at once, so creating a compressor already writes two bytes to
            ' the base stream: CMF 78 means deflate with a 32 KB window, and FLG 9C sets the check
            ' bits that make 0x789C a multiple of 31.
            If mode = CompressionMode.Compress Then
                pBaseStream.Write(New Byte() {&H78, &H9C}, 0, 2)
                ' leaveOpen is True, so disposing the deflater in Dispose does not close the base
                ' stream, which still has to receive the trailer.
                pDeflate = New DeflateStream(pBaseStream, CompressionMode.Compress, True)
            End If
        End Sub

        Public ReadOnly Property BaseStream() As Stream
            Get
                Return pBaseStream
            End Get
        End Property

        Public Overrides ReadOnly Property CanRead() As Boolean
            Get
                Return Not pClosed AndAlso pMode = CompressionMode.Decompress
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite() As Boolean
            Get
                Return Not pClosed AndAlso pMode = CompressionMode.Compress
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
            ' Does nothing when decompressing before the first Read, because the inflater does not
            ' exist yet.
            If pDeflate IsNot Nothing Then pDeflate.Flush()
        End Sub

        Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            If pClosed Then Throw New ObjectDisposedException(Me.GetType.FullName)
            If pMode <> CompressionMode.Decompress Then Throw New NotSupportedException
            ' A zero count returns before the header is read, so it does not start decompression.
            If pEnded OrElse count = 0 Then Return 0
            If pDeflate Is Nothing Then StartDecompress()
            Dim n As Integer = pDeflate.Read(buffer, offset, count)
            ' Raw deflate data has no trailer, so its output is passed on without any checksum.
            If pSource.HoldCount = 0 Then Return n
            If n > 0 Then
                UpdateAdler(buffer, offset, n)
            Else
                ' The inflater's 0 marks the end of the deflate data; the checksum of everything
                ' returned so far is then compared with the trailer's four bytes, read most
                ' significant byte first.
                pEnded = True
                Dim t As Byte() = pSource.ReadTrailer()
                Dim expected As UInteger = (CUInt(t(0)) << 24) Or (CUInt(t(1)) << 16) Or (CUInt(t(2)) << 8) Or t(3)
                ' The mismatch is found only after all the data has been handed out, so a caller
                ' learns of corrupt data at the final Read.
                If expected <> ((pAdlerB << 16) Or pAdlerA) Then Throw New InvalidDataException("zlib Adler-32 checksum mismatch")
            End If
            Return n
        End Function

        Private Sub StartDecompress()
            Dim header(1) As Byte
            Dim got As Integer = 0
            ' Loops because a stream may return fewer bytes than asked for; a 0 means the base
            ' stream ended early, which leaves got below 2.
            While got < 2
                Dim r As Integer = pBaseStream.Read(header, got, 2 - got)
                If r = 0 Then Exit While
                got += r
            End While
            ' A zlib header has compression method 8 in the low nibble of the first byte and a
            ' window value of at most 7 in its high nibble, and both bytes read as one big-endian
            ' number must divide by 31: 78 9C is 30876 = 31 × 996.
            If got = 2 AndAlso (header(0) And &HF) = 8 AndAlso (header(0) >> 4) <= 7 AndAlso ((CInt(header(0)) << 8) Or header(1)) Mod 31 = 0 Then
                ' Bit 0x20 of the second byte announces a preset dictionary, which DeflateStream
                ' cannot be given.
                If (header(1) And &H20) <> 0 Then Throw New InvalidDataException("zlib preset dictionary is not supported")
                ' A prefix count of 0 drops the header bytes, and the last 4 bytes of the base
                ' stream are held back as the Adler-32 trailer.
                pSource = New TrailerHoldStream(pBaseStream, header, 0, 4)
            ElseIf pAllowRawDeflate Then
                ' Here the bytes already read are deflate data themselves, so all got of them (0
                ' to 2) go to the inflater first, and nothing is held back.
                pSource = New TrailerHoldStream(pBaseStream, header, got, 0)
            Else
                Throw New InvalidDataException("invalid zlib header")
            End If
            ' leaveOpen is True, so the inflater never closes pSource; closing the base stream is
            ' left to Dispose and pLeaveOpen.
            pDeflate = New DeflateStream(pSource, CompressionMode.Decompress, True)
        End Sub

        Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            If pClosed Then Throw New ObjectDisposedException(Me.GetType.FullName)
            If pMode <> CompressionMode.Compress Then Throw New NotSupportedException
            ' The checksum covers the uncompressed input, in the order it was written.
            pDeflate.Write(buffer, offset, count)
            UpdateAdler(buffer, offset, count)
        End Sub

        Private Sub UpdateAdler(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            Dim a As UInteger = pAdlerA
            Dim b As UInteger = pAdlerB
            Dim i As Integer = offset
            Dim last As Integer = offset + count
            While i < last
                ' 5552 bytes is the most that can be summed before b may pass 2^32.
                Dim blockend As Integer = Math.Min(last, i + 5552)
                While i < blockend
                    a += buffer(i)
                    b += a
                    i += 1
                End While
                ' Reducing after each block keeps both sums small enough for the next block to be
                ' summed without overflow.
                a = a Mod 65521UI
                b = b Mod 65521UI
            End While
            pAdlerA = a
            pAdlerB = b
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
                    pClosed = True
                    Try
                        ' Disposing the deflater writes its final compressed block, and the
                        ' trailer has to come after it, so these steps must stay in this order.
                        If pDeflate IsNot Nothing Then pDeflate.Dispose()
                        If pMode = CompressionMode.Compress Then
                            Dim adler As UInteger = (pAdlerB << 16) Or pAdlerA
                            ' The Adler-32 value goes out most significant byte first, as zlib
                            ' requires; if nothing was written it is 1, which gives 00 00 00 01.
                            pBaseStream.Write(New Byte() {CByte(adler >> 24), CByte((adler >> 16) And &HFF), CByte((adler >> 8) And &HFF), CByte(adler And &HFF)}, 0, 4)
                            pBaseStream.Flush()
                        End If
                    Finally
                        ' Inside Finally, so the base stream is closed even when writing the
                        ' trailer throws.
                        If Not pLeaveOpen Then pBaseStream.Close()
                    End Try
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub

        ''' <summary>
        ''' Source of the inflater: gives out the prefix bytes, then the base stream, always keeping
        ''' back the last HoldCount bytes, which ReadTrailer returns at the end.
        ''' </summary>
        Private Class TrailerHoldStream
            Inherits Stream

            Private pBase As Stream
            Private pHold As Integer
            ''' <summary>
            ''' 8196 bytes, of which the first pCount are valid, with the prefix bytes first.
            ''' </summary>
            Private pBuf(8195) As Byte
            Private pCount As Integer
            Private pEof As Boolean = False

            Public Sub New(ByVal basestream As Stream, ByVal prefix As Byte(), ByVal prefixcount As Integer, ByVal hold As Integer)
                pBase = basestream
                pHold = hold
                Array.Copy(prefix, pBuf, prefixcount)
                pCount = prefixcount
            End Sub

            Public ReadOnly Property HoldCount() As Integer
                Get
                    Return pHold
                End Get
            End Property

            Private Sub Fill()
                ' Appends to the valid bytes; a read of 0 marks the base stream as ended.
                Dim r As Integer = pBase.Read(pBuf, pCount, pBuf.Length - pCount)
                If r = 0 Then pEof = True Else pCount += r
            End Sub

            Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
                ' Keeps reading until there are bytes beyond the held-back ones or the base stream
                ' has ended.
                While pCount <= pHold AndAlso Not pEof
                    Fill()
                End While
                ' Only bytes beyond the last pHold may go out: with pCount 10 and pHold 4, at most
                ' 6 are given.
                Dim n As Integer = Math.Min(count, pCount - pHold)
                If n <= 0 Then Return 0
                Array.Copy(pBuf, 0, buffer, offset, n)
                pCount -= n
                ' Shifts the remaining bytes to the front, so the buffer always starts with the
                ' next unread byte.
                Array.Copy(pBuf, n, pBuf, 0, pCount)
                Return n
            End Function

            Public Function ReadTrailer() As Byte()
                While Not pEof
                    If pCount > pHold Then
                        ' Keeps only the last pHold bytes before each refill, so after the loop
                        ' the buffer holds the final bytes of the base stream; anything between
                        ' the end of the deflate data and those bytes is skipped.
                        Array.Copy(pBuf, pCount - pHold, pBuf, 0, pHold)
                        pCount = pHold
                    End If
                    Fill()
                End While
                ' A base stream that ended with fewer than pHold bytes left cannot contain a
                ' trailer.
                If pCount < pHold Then Throw New InvalidDataException("zlib trailer is missing")
                Dim t(pHold - 1) As Byte
                Array.Copy(pBuf, pCount - pHold, t, 0, pHold)
                Return t
            End Function

            Public Overrides ReadOnly Property CanRead() As Boolean
                Get
                    Return True
                End Get
            End Property

            Public Overrides ReadOnly Property CanSeek() As Boolean
                Get
                    Return False
                End Get
            End Property

            Public Overrides ReadOnly Property CanWrite() As Boolean
                Get
                    Return False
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
            End Sub

            Public Overrides Function Seek(ByVal offset As Long, ByVal origin As SeekOrigin) As Long
                Throw New NotSupportedException
            End Function

            Public Overrides Sub SetLength(ByVal value As Long)
                Throw New NotSupportedException
            End Sub

            Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
                Throw New NotSupportedException
            End Sub
        End Class
    End Class
End Namespace
