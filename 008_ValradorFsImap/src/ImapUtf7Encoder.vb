' Turns UTF-16 chars into IMAP modified UTF-7 bytes as a stateful Encoder. Printable ASCII other
' than '&' is written as is, and '&' is written as "&-". Any other char opens a run: the run
' starts with '&' and gathers chars until the next printable one. It is then written as big-endian
' UTF-16 in base64, with the '=' padding trimmed, '/' changed to ',' and a closing '-'. GetBytes
' keeps the mode and the pending run in fields, so a run can span calls and is written only when
' it ends or flush is set. GetByteCount does the same walk on copies to size the output.
Imports System.Text

''' <summary>
''' Encodes utf-16 string to imap modified utf7 string.
''' </summary>
''' <remarks>
''' According to http://www.ietf.org/rfc/rfc2152.txt
''' </remarks>
Public Class ImapUtf7Encoder
Inherits Encoder

    ''' <summary>
    ''' _mode is 1 while a run is open. _base64string holds that run's raw chars, which are not yet
    ''' encoded.
    ''' </summary>
    Private _mode As Integer = 0
    'THIS IS STRICT IMAP-UTF7 ENCODER
    'Mode: 0 ascii
    'Mode: 1 utf-16
    Private _base64string As New StringBuilder

    ''' <summary>
    ''' Counts what GetBytes would write for the same input and state without changing the fields.
    ''' The '&amp;' that opens a run counts at once, but the run's base64 length counts only when
    ''' the run closes, here or at flush. An open run that is not flushed is therefore not yet
    ''' counted.
    ''' </summary>
    Public Overrides Function GetByteCount(ByVal chars() As Char, ByVal index As Integer, ByVal count As Integer, ByVal flush As Boolean) As Integer
        Dim UniChars As Char
        Dim CharInt32 As Int32
        Dim bytecount As Integer = 0

        Dim lmode As Integer = Me._mode
        Dim lbase64string As New StringBuilder
        lbase64string.Append(Me._base64string.ToString)

        For i As Integer = 0 To count - 1
            UniChars = chars(i + index)
            CharInt32 = System.Convert.ToInt32(UniChars)

            If lmode = 0 Then
                'OK NO base64
                If (CharInt32 <> AscW("&")) AndAlso (CharInt32 >= AscW(" ")) AndAlso (CharInt32 <= AscW("~")) Then
                    bytecount += 1
                ElseIf CharInt32 = AscW("&") Then
                    ' '&' is written as the two bytes "&-".
                    bytecount += 1
                    bytecount += 1
                Else
                    'OK BASE64
                    bytecount += 1
                    lbase64string.Append(UniChars)
                    lmode = 1
                End If
            ElseIf lmode = 1 Then
                'OK BASE64
                If (CharInt32 <> AscW("&")) AndAlso (CharInt32 >= AscW(" ")) AndAlso (CharInt32 <= AscW("~")) Then
                    ' Closing a run at a printable char costs the base64 length plus the '-' and
                    ' the char itself.
                    Dim base64tobytes() As Byte = Encoding.BigEndianUnicode.GetBytes(lbase64string.ToString)
                    lbase64string = New StringBuilder
                    Dim strbase64 As String = System.Convert.ToBase64String(base64tobytes)
                    Dim tempstrbase64 As String = strbase64.TrimEnd("="c)
                    Dim ts As String = tempstrbase64.Replace("/", ",")
                    base64tobytes = Encoding.ASCII.GetBytes(ts)
                    bytecount += base64tobytes.Length

                    bytecount += 1
                    bytecount += 1

                    lmode = 0
                ElseIf CharInt32 = AscW("&") Then
                    'OK NO BASE64
                    Dim base64tobytes() As Byte = Encoding.BigEndianUnicode.GetBytes(lbase64string.ToString)
                    lbase64string = New StringBuilder
                    Dim strbase64 As String = System.Convert.ToBase64String(base64tobytes)
                    Dim tempstrbase64 As String = strbase64.TrimEnd("="c)
                    Dim ts As String = tempstrbase64.Replace("/", ",")
                    base64tobytes = Encoding.ASCII.GetBytes(ts)
                    bytecount += base64tobytes.Length

                    bytecount += 1
                    bytecount += 1
                    bytecount += 1

                    lmode = 0
                Else
                    lbase64string.Append(UniChars)
                End If
            End If
        Next

        'Last
        If lmode = 1 Then
            If flush Then
                ' Flushing an open run costs its base64 length plus the closing '-'.
                Dim base64tobytes() As Byte = Encoding.BigEndianUnicode.GetBytes(lbase64string.ToString)
                lbase64string = New StringBuilder
                Dim strbase64 As String = System.Convert.ToBase64String(base64tobytes)
                Dim tempstrbase64 As String = strbase64.TrimEnd("="c)
                Dim ts As String = tempstrbase64.Replace("/", ",")
                base64tobytes = Encoding.ASCII.GetBytes(ts)
                bytecount += base64tobytes.Length

                bytecount += 1

                lmode = 0
            End If
        End If

        Return bytecount
    End Function

    Public Overrides Function GetBytes(ByVal chars() As Char, ByVal charIndex As Integer, ByVal charCount As Integer, ByVal bytes() As Byte, ByVal byteIndex As Integer, ByVal flush As Boolean) As Integer
        Dim UniChars As Char
        Dim CharInt32 As Int32
        Dim bytecount As Integer = 0

        For i As Integer = 0 To charCount - 1
            UniChars = chars(i + charIndex)
            CharInt32 = System.Convert.ToInt32(UniChars)

            If Me._mode = 0 Then
                'OK NO base64
                If (CharInt32 <> AscW("&")) AndAlso (CharInt32 >= AscW(" ")) AndAlso (CharInt32 <= AscW("~")) Then
                    bytes(byteIndex + bytecount) = System.Convert.ToByte(UniChars)
                    bytecount += 1
                ElseIf CharInt32 = AscW("&") Then
                    bytes(byteIndex + bytecount) = AscW("&")
                    bytecount += 1
                    bytes(byteIndex + bytecount) = AscW("-")
                    bytecount += 1
                Else
                    'OK BASE64
                    bytes(byteIndex + bytecount) = AscW("&")
                    bytecount += 1
                    Me._base64string.Append(UniChars)
                    Me._mode = 1
                End If
            ElseIf Me._mode = 1 Then
                'OK BASE64
                If (CharInt32 <> AscW("&")) AndAlso (CharInt32 >= AscW(" ")) AndAlso (CharInt32 <= AscW("~")) Then
                    ' "é" gives the bytes 00 E9, then "AOk=", then "AOk" once trimmed, so the run
                    ' is written as "&AOk-". The printable char that ended the run follows the
                    ' '-'.
                    Dim base64tobytes() As Byte = Encoding.BigEndianUnicode.GetBytes(Me._base64string.ToString)
                    Me._base64string = New StringBuilder
                    Dim strbase64 As String = System.Convert.ToBase64String(base64tobytes)
                    Dim tempstrbase64 As String = strbase64.TrimEnd("="c)
                    Dim ts As String = tempstrbase64.Replace("/", ",")
                    base64tobytes = Encoding.ASCII.GetBytes(ts)
                    Array.Copy(base64tobytes, 0, bytes, byteIndex + bytecount, base64tobytes.Length)
                    bytecount += base64tobytes.Length

                    bytes(byteIndex + bytecount) = AscW("-")
                    bytecount += 1
                    bytes(byteIndex + bytecount) = System.Convert.ToByte(UniChars)
                    bytecount += 1

                    Me._mode = 0
                ElseIf CharInt32 = AscW("&") Then
                    'OK NO BASE64
                    Dim base64tobytes() As Byte = Encoding.BigEndianUnicode.GetBytes(Me._base64string.ToString)
                    Me._base64string = New StringBuilder
                    Dim strbase64 As String = System.Convert.ToBase64String(base64tobytes)
                    Dim tempstrbase64 As String = strbase64.TrimEnd("="c)
                    Dim ts As String = tempstrbase64.Replace("/", ",")
                    base64tobytes = Encoding.ASCII.GetBytes(ts)
                    Array.Copy(base64tobytes, 0, bytes, byteIndex + bytecount, base64tobytes.Length)
                    bytecount += base64tobytes.Length

                    bytes(byteIndex + bytecount) = AscW("-")
                    bytecount += 1
                    bytes(byteIndex + bytecount) = AscW("&")
                    bytecount += 1
                    bytes(byteIndex + bytecount) = AscW("-")
                    bytecount += 1

                    Me._mode = 0
                Else
                    Me._base64string.Append(UniChars)
                End If
            End If
        Next

        'Last
        If Me._mode = 1 Then
            ' Without flush, an open run stays pending in the fields for the next call. With
            ' flush, it is written out and closed here.
            If flush Then
                Dim base64tobytes() As Byte = Encoding.BigEndianUnicode.GetBytes(Me._base64string.ToString)
                Me._base64string = New StringBuilder
                Dim strbase64 As String = System.Convert.ToBase64String(base64tobytes)
                Dim tempstrbase64 As String = strbase64.TrimEnd("="c)
                Dim ts As String = tempstrbase64.Replace("/", ",")
                base64tobytes = Encoding.ASCII.GetBytes(ts)
                Array.Copy(base64tobytes, 0, bytes, byteIndex + bytecount, base64tobytes.Length)
                bytecount += base64tobytes.Length

                bytes(byteIndex + bytecount) = AscW("-")
                bytecount += 1

                Me._mode = 0
            End If
        End If

        Return bytecount
    End Function
End Class
