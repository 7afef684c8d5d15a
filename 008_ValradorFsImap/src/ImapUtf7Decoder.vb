' Turns IMAP modified UTF-7 bytes back into UTF-16 chars as a stateful Decoder. Printable ASCII
' other than '&' maps to itself. '&' opens a shifted run whose characters are collected until '-',
' then padded with '=' to a multiple of four, with ',' mapped back to '/', base64-decoded and read
' as big-endian UTF-16. "&-" stands for a literal '&'. GetChars keeps the mode and the pending
' base64 text in fields across calls, so a run can span buffers, while GetCharCount works on
' copies and leaves them untouched.
Imports System.Text

''' <summary>
''' Decodes imap modified utf7 string to utf-16 string.
''' </summary>
''' <remarks>
''' According to http://www.ietf.org/rfc/rfc2152.txt
''' </remarks>
Public Class ImapUtf7Decoder
Inherits Decoder
    ''' <summary>
    ''' _mode is 0 outside a shifted run, 1 right after '&amp;', and 2 once at least one base64 char
    ''' has been taken. _base64string holds the base64 text of the open run.
    ''' </summary>
    Private _mode As Integer = 0
    'THIS IS STRICT IMAP-UTF7 DECODER
    'Mode: 0 ascii
    'Mode: 1 base64
    Private _base64string As New StringBuilder

    Public Overrides Function GetCharCount(ByVal bytes() As Byte, ByVal index As Integer, ByVal count As Integer) As Integer
        Return GetCharCount(bytes, index, count, False)
    End Function
    ''' <summary>
    ''' Repeats the GetChars walk on local copies of the mode and pending text, so calling it first
    ''' to size the output does not change what GetChars will produce. A shifted run adds its chars
    ''' only when its '-' arrives, and an unclosed run adds nothing.
    ''' </summary>
    Public Overrides Function GetCharCount(ByVal bytes() As Byte, ByVal index As Integer, ByVal count As Integer, ByVal flush As Boolean) As Integer
        Dim b As Byte
        Dim charcount As Integer = 0

        Dim lmode As Integer = Me._mode
        Dim lbase64string As New StringBuilder
        lbase64string.Append(Me._base64string.ToString)

        For i As Integer = 0 To count - 1
            b = bytes(i + index)

            If lmode = 0 Then
                'OK NO base64
                If (b <> AscW("&")) AndAlso (b >= AscW(" ")) AndAlso (b <= AscW("~")) Then
                    charcount += 1
                ElseIf b = AscW("&") Then
                    lmode = 1
                Else
                    'ERROR
                    Dim fb As DecoderFallbackBuffer = Me.FallbackBuffer
                    ' Bytes outside printable ASCII go to the fallback buffer, and however many
                    ' replacement chars it supplies are counted. Reset clears it for the next bad
                    ' byte.
                    If fb.Fallback(New Byte() {b}, 0) Then
                        While fb.Remaining > 0
                            fb.GetNextChar()
                            charcount += 1
                        End While
                    End If
                    fb.Reset()
                End If
            ElseIf lmode = 1 Then
                'OK BASE64
                If b = AscW("-") Then
                    'OK NO BASE64
                    charcount += 1
                    lmode = 0
                Else
                    ' This is the first base64 char of a run; mode 2 gathers the rest.
                    lbase64string.Append(System.Convert.ToChar(b))
                    lmode = 2
                End If
            Else
                If b = AscW("-") Then
                    ' Restores the '=' padding that the encoder trims. "AOk" becomes "AOk=", which
                    ' decodes to bytes 00 E9 and so to the single char U+00E9.
                    If (lbase64string.Length Mod 4) <> 0 Then
                        lbase64string.Append("="c, 4 - (lbase64string.Length Mod 4))
                    End If
                    Dim base64 As String = lbase64string.Replace(",", "/").ToString
                    lbase64string = New StringBuilder

                    Dim base64tobytes() As Byte = System.Convert.FromBase64String(base64)
                    charcount += Encoding.BigEndianUnicode.GetCharCount(base64tobytes, 0, base64tobytes.Length)
                    lmode = 0
                Else
                    lbase64string.Append(System.Convert.ToChar(b))
                End If
            End If
        Next

        Return charcount
    End Function

    Public Overrides Function GetChars(ByVal bytes() As Byte, ByVal byteIndex As Integer, ByVal byteCount As Integer, ByVal chars() As Char, ByVal charIndex As Integer) As Integer
        Return GetChars(bytes, byteIndex, byteCount, chars, charIndex, False)
    End Function
    Public Overrides Function GetChars(ByVal bytes() As Byte, ByVal byteIndex As Integer, ByVal byteCount As Integer, ByVal chars() As Char, ByVal charIndex As Integer, ByVal flush As Boolean) As Integer
        Dim b As Byte
        Dim charcount As Integer = 0

        For i As Integer = 0 To byteCount - 1
            b = bytes(i + byteIndex)

            If Me._mode = 0 Then
                'OK NO base64
                If (b <> AscW("&")) AndAlso (b >= AscW(" ")) AndAlso (b <= AscW("~")) Then
                    chars(charIndex + charcount) = System.Convert.ToChar(b)
                    charcount += 1
                ElseIf b = AscW("&") Then
                    'OK MODE BASE64
                    Me._mode = 1
                Else
                    'ERROR
                    Dim fb As DecoderFallbackBuffer = Me.FallbackBuffer
                    If fb.Fallback(New Byte() {b}, 0) Then
                        While fb.Remaining > 0
                            chars(charIndex + charcount) = fb.GetNextChar
                            charcount += 1
                        End While
                    End If
                    fb.Reset()
                End If
            ElseIf Me._mode = 1 Then
                'OK BASE64
                If b = AscW("-") Then
                    'OK NO BASE64
                    chars(charIndex + charcount) = "&"c
                    charcount += 1
                    Me._mode = 0
                Else
                    Me._base64string.Append(System.Convert.ToChar(b))
                    Me._mode = 2
                End If
            Else
                If b = AscW("-") Then
                    If ((Me._base64string.Length Mod 4) <> 0) Then
                        Me._base64string.Append("="c, 4 - (Me._base64string.Length Mod 4))
                    End If

                    Dim s As String = Me._base64string.Replace(",", "/").ToString
                    Me._base64string = New StringBuilder

                    ' Text that is not valid base64 makes FromBase64String throw a
                    ' FormatException, which reaches the caller.
                    Dim t() As Byte = System.Convert.FromBase64String(s)
                    charcount += Encoding.BigEndianUnicode.GetChars(t, 0, t.Length, chars, charIndex + charcount)
                    Me._mode = 0
                Else
                    Me._base64string.Append(System.Convert.ToChar(b))
                End If
            End If
        Next

        'Last
        If flush Then
            Me._mode = 0
            Me._base64string = New StringBuilder
        End If
        Return charcount
    End Function
End Class
