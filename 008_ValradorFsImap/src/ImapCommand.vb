' Parses one IMAP command line sent by a client into its tag, command name and argument text, then
' lets a caller pull typed tokens from the arguments one at a time. All the TryRead methods share
' ReadIndex, a cursor into Arguments, and move it only when they succeed. A caller can therefore
' try one token form and, on False, try another at the same spot. Literal data is not inline: each
' literal is a "{}" marker in Arguments whose bytes sit in Buffers, used in order through
' BufIndex. The address readers build on the simple ones and reset the cursor themselves on
' failure.
Imports System.Text

Public Class ImapCommand
    Friend Shared _CTL As String = ""
    Friend Shared ReadOnly _NIL As String = "NIL"
    Friend Shared ReadOnly _SP As String = " "
    Friend Shared ReadOnly _DIGIT As String = "0123456789"
    Friend Shared ReadOnly _quoted_specials As String = """\"
    Friend Shared ReadOnly _resp_specials As String = "]"
    Friend Shared ReadOnly _list_wildcards As String = "%*"
    ''' <summary>
    ''' Characters that end an atom: parentheses, the literal opener, space, the list wildcards, the
    ''' quoted specials and ']'. TryReadAString lets ']' through.
    ''' </summary>
    Friend Shared ReadOnly _atom_specials As String = ("(){" + _SP + _CTL + _list_wildcards + _quoted_specials + _resp_specials)

    Public Line As String
    Public Tag As String
    Public Code As String
    Public Arguments As String

    ''' <summary>
    ''' Buffers holds the bytes of each literal in the order its "{}" marker appears. BufIndex is
    ''' the next buffer to use and ReadIndex the next unread character of Arguments; both start at
    ''' zero.
    ''' </summary>
    Public Buffers As List(Of Byte())
    Public _
        ReadIndex, _
        BufIndex As Integer

    ''' <summary>
    ''' Splits on the first two spaces only, so the argument text keeps its own spaces: "A1 LOGIN u
    ''' p" gives Tag "A1", Code "LOGIN", Arguments "u p". A line with no space throws a
    ''' protocol-error SimpleWebException, and "A1 NOOP" leaves Arguments empty.
    ''' </summary>
    Public Sub New(ByVal lineText As String, ByVal bufs As List(Of Byte()))
        Me.Line = lineText
        Me.Buffers = bufs

        Dim sp() As String = lineText.Split(New Char() {" "c}, 3)
        If sp.Length < 2 Then
            Throw New SimpleWebException("", System.Net.WebExceptionStatus.ProtocolError)
        End If

        Me.Tag = sp(0)
        Me.Code = sp(1)

        If sp.Length > 2 Then
            Me.Arguments = sp(2)
        Else
            Me.Arguments = ""
        End If
    End Sub
    ''' <summary>
    ''' The single-character readers check that the cursor is in range before indexing and advance
    ''' by one only on a match.
    ''' </summary>
    Friend Function TryReadSP() As Boolean
        If (ReadIndex >= Arguments.Length) Then Return False
        If Not (Arguments(ReadIndex) = " "c) Then Return False

        ReadIndex += 1
        Return True
    End Function
    Friend Function TryReadOpenParenthesis() As Boolean
        If (ReadIndex >= Arguments.Length) Then Return False
        If Not (Arguments(ReadIndex) = "("c) Then Return False

        ReadIndex += 1
        Return True
    End Function
    Friend Function TryReadCloseParenthesis() As Boolean
        If (ReadIndex >= Arguments.Length) Then Return False
        If Not (Arguments(ReadIndex) = ")"c) Then Return False

        ReadIndex += 1
        Return True
    End Function

    ''' <summary>
    ''' Collects characters up to the next atom special or the end of Arguments. If the cursor
    ''' already sits on a special, it still returns True with an empty value and leaves the cursor
    ''' in place; only a cursor past the end gives False. For "abc def" it yields "abc" and stops on
    ''' the space.
    ''' </summary>
    Friend Function TryReadAtom(ByRef value As String) As Boolean
        If (ReadIndex >= Arguments.Length) Then Return False

        Dim str As New StringBuilder
        Dim newignIndex As Integer = ReadIndex
        While True
            If newignIndex >= Arguments.Length Then
                value = str.ToString
                ReadIndex = newignIndex
                Return True
            ElseIf _atom_specials.Contains(Arguments(newignIndex)) Then
                value = str.ToString
                ReadIndex = newignIndex
                Return True
            Else
                str.Append(Arguments(newignIndex))
                newignIndex += 1
            End If
        End While
    End Function
    Friend Function TryReadNil() As Boolean
        ' Needs three characters left, so ReadIndex + 2 must be a valid index. The match is
        ' case-sensitive, so "nil" is not taken.
        If (ReadIndex + 2) >= Arguments.Length Then Return False
        If Not (Arguments.Substring(ReadIndex, 3) = _NIL) Then Return False

        ReadIndex += _NIL.Length
        Return True
    End Function
    ''' <summary>
    ''' Takes everything between "(" and the first ")" after it and splits on single spaces without
    ''' checking the items. "(a b)" gives {"a", "b"}, "()" gives one empty string, and two spaces in
    ''' a row give an empty item.
    ''' </summary>
    Friend Function TryReadAtomList(ByRef values() As String) As Boolean
        If (ReadIndex >= Arguments.Length) Then Return False
        If Not (Arguments(ReadIndex) = "("c) Then Return False

        Dim i As Integer = Arguments.IndexOf(")"c, ReadIndex)
        If (i < 0) Then Return False

        values = Arguments.Substring(ReadIndex + 1, i - ReadIndex - 1).Split(" "c)
        ReadIndex = i + 1 'forward pointer
        Return True
    End Function
    ''' <summary>
    ''' Reads a double-quoted string from its opening quote and drops the quotes. A backslash may
    ''' escape only a quote or a backslash. Any other escaped char, a trailing backslash or a
    ''' missing closing quote gives False with the cursor unmoved. For "a\"b" the value is a"b and
    ''' the cursor lands after the closing quote.
    ''' </summary>
    Friend Function TryReadQuoted(ByRef value As String) As Boolean
        If (ReadIndex >= Arguments.Length) Then Return False
        If Not (Arguments(ReadIndex) = """"c) Then Return False

        Dim str As New StringBuilder
        Dim newignIndex As Integer = ReadIndex + 1
        Do
            If Arguments(newignIndex) = """"c Then
                value = str.ToString
                ReadIndex = newignIndex + 1
                Return True
            ElseIf Arguments(newignIndex) = "\"c Then
                newignIndex += 1
                If newignIndex >= Arguments.Length Then Return False 'error, client is expecting some data
                If Not _quoted_specials.Contains(Arguments(newignIndex)) Then Return False 'it is not an escapable char

                str.Append(Arguments(newignIndex))
            Else
                str.Append(Arguments(newignIndex))
            End If

            newignIndex += 1
        Loop While (newignIndex < Arguments.Length)

        Return False
    End Function
    ''' <summary>
    ''' Accepts only the two-character marker "{}" at the cursor. The literal's content is the next
    ''' buffer in Buffers, decoded as UTF-8. Both cursors move on, so each marker uses exactly one
    ''' buffer, in order.
    ''' </summary>
    Friend Function TryReadLiteral_NormalEncoding(ByRef value As String) As Boolean
        If (ReadIndex + 1) >= Arguments.Length Then Return False 'No data available
        If Not (Arguments(ReadIndex) = "{"c) Then Return False
        If Not (Arguments(ReadIndex + 1) = "}"c) Then Return False '"}" missing

        value = Encoding.UTF8.GetString(Buffers(BufIndex))
        ReadIndex += 2
        BufIndex += 1
        Return True
    End Function
    ''' <summary>
    ''' Gathers a run of decimal digits and parses it. With no digits, or with a value above
    ''' UInt32.MaxValue such as 4294967296, TryParse fails and the cursor stays put. "42)" yields 42
    ''' with the cursor on ")".
    ''' </summary>
    Friend Function TryReadNumber(ByRef value As UInt32) As Boolean
        Dim str As New StringBuilder
        Dim i As Integer = ReadIndex
        While True
            If i >= Arguments.Length OrElse Not _DIGIT.Contains(Arguments(i)) Then
                If Not (UInt32.TryParse(str.ToString, value)) Then Return False

                ReadIndex = i
                Return True
            Else
                str.Append(Arguments(i))
                i += 1
            End If
        End While
    End Function

    ''' <summary>
    ''' An IMAP string is a quoted string if one is at the cursor, otherwise a literal marker.
    ''' </summary>
    Private Function TryReadString(ByRef value As String) As Boolean
        Return TryReadQuoted(value) OrElse TryReadLiteral_NormalEncoding(value)
    End Function
    ''' <summary>
    ''' An IMAP astring is a string if one is at the cursor, otherwise a run of characters ending at
    ''' an atom special other than ']', so "INBOX]x" is read whole. Like TryReadAtom, it returns
    ''' True with an empty value when it starts on such a special or at the end.
    ''' </summary>
    Friend Function TryReadAString(ByRef value As String) As Boolean
        If TryReadString(value) Then Return True

        Dim str As New StringBuilder
        Dim i As Integer = ReadIndex
        While True
            If i >= Arguments.Length Then
                value = str.ToString
                ReadIndex = i
                Return True
            ElseIf (_atom_specials.Contains(Arguments(i)) AndAlso Not _resp_specials.Contains(Arguments(i))) Then
                value = str.ToString
                ReadIndex = i
                Return True
            Else
                str.Append(Arguments(i))
                i += 1
            End If
        End While
    End Function
    ''' <summary>
    ''' NIL maps to Nothing, so callers can tell an absent value from an empty string.
    ''' </summary>
    Friend Function TryReadNString(ByRef value As String) As Boolean
        If TryReadNil() Then
            value = Nothing
            Return True
        Else
            Return TryReadString(value)
        End If
    End Function
    ''' <summary>
    ''' Reads a parenthesised address of four nstrings separated by single spaces and returns them
    ''' as {personal, adl, mailbox, host}, with NIL parts as Nothing. On any failure the cursor goes
    ''' back to where it began, and TryReadAddressList relies on this to stop its loop. ("a" NIL "b"
    ''' "c") gives {"a", Nothing, "b", "c"}.
    ''' </summary>
    Friend Function TryReadAddress(ByRef value() As String) As Boolean 'string[4] name, adl, mbox, host
        Dim ignIndex As Integer = ReadIndex

        Dim personal, adl, mailbox, host As String
        personal = Nothing
        adl = Nothing
        mailbox = Nothing
        host = Nothing

        If Not TryReadOpenParenthesis() Then
            ReadIndex = ignIndex
            Return False
        End If
        If Not TryReadNString(personal) Then
            ReadIndex = ignIndex
            Return False
        End If
        If Not TryReadSP() Then
            ReadIndex = ignIndex
            Return False
        End If
        If Not TryReadNString(adl) Then
            ReadIndex = ignIndex
            Return False
        End If
        If Not TryReadSP() Then
            ReadIndex = ignIndex
            Return False
        End If
        If Not TryReadNString(mailbox) Then
            ReadIndex = ignIndex
            Return False
        End If
        If Not TryReadSP() Then
            ReadIndex = ignIndex
            Return False
        End If
        If Not TryReadNString(host) Then
            ReadIndex = ignIndex
            Return False
        End If
        If Not TryReadCloseParenthesis() Then
            ReadIndex = ignIndex
            Return False
        End If

        value = New String() {personal, adl, mailbox, host}
        Return True
    End Function
    Friend Function TryReadAddressList(ByRef value As String()()) As Boolean
        If TryReadNil() Then
            value = Nothing
            Return True
        End If

        ' Saved so that any failure after this point leaves the cursor where the list began.
        Dim ignIndex As Integer = ReadIndex
        Dim addresses As New List(Of String())
        Dim address() As String = Nothing
        If Not TryReadOpenParenthesis() Then
            ReadIndex = ignIndex
            Return False
        End If

        ' At least one address is required, so "()" is rejected.
        If Not TryReadAddress(address) Then
            ReadIndex = ignIndex
            Return False
        End If
        addresses.Add(address)

        ' Further addresses must follow with no separator. The first one that fails restores the
        ' cursor and ends the loop, and then ")" must come next.
        While TryReadAddress(address)
            addresses.Add(address)
        End While

        If Not TryReadCloseParenthesis() Then
            ReadIndex = ignIndex
            Return False
        End If

        value = addresses.ToArray
        Return True
    End Function
End Class
