' Exposes the modified UTF-7 encoder and decoder as a complete Encoding. Each conversion call
' passes flush True to one shared encoder or decoder instance, so no call leaves a pending run
' behind for the next. GetEncoder and GetDecoder hand out fresh instances for callers that stream
' across buffers.
Imports System.Text

''' <summary>
''' Provides an encoding for the modified UTF-7 format representing Unicode characters as ASCII bytes,
''' as used in IMAP Protocol.
''' </summary>
''' <remarks>
''' According to http://en.wikipedia.org/wiki/UTF-7
''' </remarks>
Public Class ImapUtf7Encoding
Inherits Encoding

    Private _encoder As New ImapUtf7Encoder
    Private _decoder As New ImapUtf7Decoder

    Public Overrides Function GetByteCount(ByVal chars() As Char, ByVal index As Integer, ByVal count As Integer) As Integer
        Return Me._encoder.GetByteCount(chars, index, count, True)
    End Function
    Public Overrides Function GetBytes(ByVal chars() As Char, ByVal charIndex As Integer, ByVal charCount As Integer, ByVal bytes() As Byte, ByVal byteIndex As Integer) As Integer
        Return Me._encoder.GetBytes(chars, charIndex, charCount, bytes, byteIndex, True)
    End Function

    Public Overrides Function GetCharCount(ByVal bytes() As Byte, ByVal index As Integer, ByVal count As Integer) As Integer
        Return Me._decoder.GetCharCount(bytes, index, count, True)
    End Function
    Public Overrides Function GetChars(ByVal bytes() As Byte, ByVal byteIndex As Integer, ByVal byteCount As Integer, ByVal chars() As Char, ByVal charIndex As Integer) As Integer
        Return Me._decoder.GetChars(bytes, byteIndex, byteCount, chars, charIndex, True)
    End Function

    Public Overrides Function GetMaxByteCount(ByVal charCount As Integer) As Integer
        If charCount = 0 Then Return 0

        ' Two bytes per char times 4/3, rounded to whole four-char groups, plus two for '&' and
        ' '-'. CInt rounds to nearest: for 3 chars, 3*2*4/3 = 8, (8+3)/4 = 2.75, which rounds to
        ' 3, times 4 is 12, plus 2 gives 14.
        Return CInt((charCount * 2 * 4 / 3 + 3) / 4) * 4 + 2
    End Function
    Public Overrides Function GetMaxCharCount(ByVal byteCount As Integer) As Integer
        If byteCount = 0 Then Return 0

        ' Allows one char per input byte. A shifted run takes more bytes than chars: "&AOk-" is
        ' five bytes for one char.
        Return byteCount
    End Function

    Public Overrides Function GetDecoder() As System.Text.Decoder
        Return New ImapUtf7Decoder
    End Function
    Public Overrides Function GetEncoder() As System.Text.Encoder
        Return New ImapUtf7Encoder
    End Function


#Region "Helpers"
    Public Function DecodeFromString(ByVal str As String) As String
        ' Treats the UTF-8 bytes of str as modified UTF-7 and decodes them, so "&AOk-" becomes
        ' "é". Any non-ASCII char in str produces bytes at or above 0x80, which go through the
        ' decoder's fallback.
        Dim bytes() As Byte = Encoding.UTF8.GetBytes(str)
        Return Me.GetString(bytes)
    End Function
#End Region
End Class
