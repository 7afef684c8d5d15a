' Parses server JSON text into a tree of JsonObject values and builds quoted JSON string literals
' for output. ReadJson passes the whole string to InnerReadJson, a recursive reader that skips
' whitespace, branches on the next character and returns the index just past the value it read, so
' objects and arrays pass that index from one member to the next. Quoted keys and values go
' through InnreReadJSON_String. A failure at any depth, including running past the end of the
' text, is raised as InvalidServerResponseException with the position and the text around it.
' JsonObject is a tagged value whose Type decides which backing field holds data, and its indexers
' return an empty Nothing value when a key or index is absent.
Imports System.Text
Imports System.Globalization

Namespace Valrador.Fs

    Public Class JsonObject

        ''' <summary>
        ''' Characters skipped between tokens: space, tab, CR, LF and NUL. Each character is tested
        ''' on its own, so CR and LF are matched separately.
        ''' </summary>
        Private Const JSONIgnoreChars As String = " " & vbTab & vbCrLf & vbNullChar

        Public Enum JsonType
            [String] = 0
            [Integer] = 1
            [Double] = 2
            [Boolean] = 3
            [Nothing] = 4
            Hash = 5
            Array = 6
        End Enum

        ''' <summary>
        ''' Only the field that matches pType is set; the others keep their defaults, so reading
        ''' Integer on a String value gives 0.
        ''' </summary>
        Private pType As JsonType
        Private pString As String
        Private pInteger As Long
        Private pDouble As Double
        Private pBoolean As Boolean
        Private pHash As Dictionary(Of String, JsonObject)
        Private pArray As List(Of JsonObject)

        ''' <summary>
        ''' Returns the root value only; any text after the first complete value is ignored, because
        ''' the end index returned by the reader is discarded.
        ''' </summary>
        Public Shared Function ReadJson(ByVal str As String) As JsonObject
            Dim result As JsonObject = Nothing
            InnerReadJson(0, str, result)
            Return result
        End Function

        ''' <summary>
        ''' Takes a window of up to 60 characters that starts 30 before index, clamped at both ends
        ''' of the string. Example: a 100-character string with index 80 gives start 50 and length
        ''' 50.
        ''' </summary>
        Private Shared Function GetSubStrArround(ByVal str As String, ByVal index As Integer) As String
            If String.IsNullOrEmpty(str) Then Return ""
            index -= 30
            If index < 0 Then index = 0
            Dim len As Integer = 60
            If str.Length < index + len Then len = str.Length - index
            Return str.Substring(index, len)
        End Function

        ''' <summary>
        ''' Reads one value starting at index, stores it in value and returns the index of the first
        ''' character after it. Reaching the end of the string in the middle of a value makes
        ''' str(index) throw, and the Catch below reports that as a parse failure.
        ''' </summary>
        Private Shared Function InnerReadJson(ByVal index As Integer, ByVal str As String, ByRef value As JsonObject) As Integer
            Try
                While JSONIgnoreChars.Contains(str(index))
                    index += 1
                End While
                If str(index) = "{"c Then
                    Dim hash As New Dictionary(Of String, JsonObject)
                    Dim item As JsonObject = Nothing
                    index += 1
                    While JSONIgnoreChars.Contains(str(index))
                        index += 1
                    End While
                    ' An empty object {} returns here, so the member loop below can assume there
                    ' is at least one key.
                    If str(index) = "}"c Then
                        value = New JsonObject(hash)
                        Return index + 1
                    End If
                    Do
                        Dim key As String = Nothing
                        index = InnreReadJSON_String(index, str, key)
                        While JSONIgnoreChars.Contains(str(index))
                            index += 1
                        End While
                        If str(index) <> ":"c Then Throw New Exception
                        index += 1

                        ' The nested call sets item through ByRef, so the same variable serves
                        ' every member. hash.Add throws on a duplicate key, and that is reported
                        ' as a parse failure.
                        index = InnerReadJson(index, str, item)
                        hash.Add(key, item)

                        While JSONIgnoreChars.Contains(str(index))
                            index += 1
                        End While
                        ' Any character other than a comma ends the member loop; that character
                        ' must then be the closing brace, or parsing fails.
                        If str(index) <> ","c Then Exit Do
                        index += 1
                    Loop
                    If str(index) = "}"c Then
                        index += 1
                    Else
                        Throw New Exception
                    End If
                    value = New JsonObject(hash)
                    Return index
                ElseIf str(index) = "["c Then
                    Dim list As New List(Of JsonObject)
                    Dim item As JsonObject = Nothing
                    index += 1
                    While JSONIgnoreChars.Contains(str(index))
                        index += 1
                    End While
                    If str(index) = "]"c Then
                        value = New JsonObject(list)
                        Return index + 1
                    End If
                    ' Elements are separated by commas in the same way as object members. A
                    ' trailing comma before ] fails, because the next call finds no number
                    ' characters and throws.
                    Do
                        index = InnerReadJson(index, str, item)
                        list.Add(item)
                        While JSONIgnoreChars.Contains(str(index))
                            index += 1
                        End While
                        If str(index) <> ","c Then Exit Do
                        index += 1
                    Loop
                    If str(index) = "]"c Then
                        index += 1
                    Else
                        Throw New Exception
                    End If
                    value = New JsonObject(list)
                    Return index
                ElseIf str(index) = """"c Then
                    Dim str2 As String = Nothing
                    index = InnreReadJSON_String(index, str, str2)
                    value = New JsonObject(str2)
                    Return index
                ElseIf str.Length - index >= 4 AndAlso _
                    str.Substring(index, 4).ToLowerInvariant = "true" Then
                    ' Literals are matched without regard to case and without checking the
                    ' character that follows, so TRUE gives True, and trueX gives True with X left
                    ' for the caller to reject.
                    value = New JsonObject(True)
                    Return index + 4
                ElseIf str.Length - index >= 5 AndAlso _
                    str.Substring(index, 5).ToLowerInvariant = "false" Then
                    value = New JsonObject(False)
                    Return index + 5
                ElseIf str.Length - index >= 4 AndAlso _
                    str.Substring(index, 4).ToLowerInvariant = "null" Then
                    ' null becomes a JsonObject of type Nothing, not a null reference.
                    value = New JsonObject
                    Return index + 4
                Else
                    ' Signs and digits are scanned first. If an e, E or dot follows, the scan goes
                    ' on and the span is parsed as a Double with the invariant culture; otherwise
                    ' it is parsed as a Long. Example: -12.5e3 followed by a comma scans -12, sees
                    ' the dot, extends to -12.5e3 and returns Double -12500 with index at the
                    ' comma, while 42} gives Long 42.
                    Dim startindex As Integer = index
                    While index < str.Length AndAlso "+-0123456789".Contains(str(index))
                        index += 1
                    End While
                    If index < str.Length AndAlso (str(index) = "e"c OrElse str(index) = "E"c OrElse str(index) = "."c) Then
                        While index < str.Length AndAlso "+-0123456789.eE".Contains(str(index))
                            index += 1
                        End While
                        Dim num As Double
                        If Double.TryParse(str.Substring(startindex, index - startindex), _
                            NumberStyles.Any, CultureInfo.InvariantCulture, num) Then
                            value = New JsonObject(num)
                            Return index
                        End If
                    Else
                        Dim num As Long
                        ' This parse uses the current culture and the default integer style. An
                        ' empty span, or a value too large for Long, fails and falls through to
                        ' the throw below.
                        If Long.TryParse(str.Substring(startindex, index - startindex), num) Then
                            value = New JsonObject(num)
                            Return index
                        End If
                    End If
                    ' Reached when neither parse succeeds, for example with an unquoted word,
                    ' which leaves an empty span.
                    Throw New Exception
                End If
            Catch ex As Exception When Not TypeOf ex Is InvalidServerResponseException
                Throw New InvalidServerResponseException( _
                    "Cannot parse server response. index:" & index.ToString & " arround: """ & GetSubStrArround(str, index) & """")
            End Try
        End Function

        ''' <summary>
        ''' Reads a quoted string that begins at or after index, decodes backslash escapes, and
        ''' returns the index just past the closing quote. An unterminated string runs off the end
        ''' and is reported through the Catch.
        ''' </summary>
        Private Shared Function InnreReadJSON_String(ByVal index As Integer, ByVal str As String, ByRef value As String) As Integer
            Try
                While JSONIgnoreChars.Contains(str(index))
                    index += 1
                End While
                If str(index) <> """"c Then Throw New Exception
                index += 1
                Dim buf As New StringBuilder
                While True
                    If str(index) = "\"c Then
                        index += 1
                        If str(index) = "b"c Then
                            buf.Append(vbBack)
                        ElseIf str(index) = "f"c Then
                            buf.Append(vbFormFeed)
                        ElseIf str(index) = "n"c Then
                            buf.Append(vbLf)
                        ElseIf str(index) = "r"c Then
                            buf.Append(vbCr)
                        ElseIf str(index) = "t"c Then
                            buf.Append(vbTab)
                        ElseIf str(index) = "u"c Then
                            buf.Append(Convert.ToChar(Convert.ToUInt32(str.Substring(index + 1, 4), 16)))
                            index += 4
                        Else
                            buf.Append(str(index))
                        End If
                        index += 1
                    ElseIf str(index) = """"c Then
                        Exit While
                    Else
                        buf.Append(str(index))
                        index += 1
                    End If
                End While
                value = buf.ToString
                Return index + 1
            Catch ex As Exception When Not TypeOf ex Is InvalidServerResponseException
                Throw New InvalidServerResponseException( _
                    "Cannot parse server response. index:" & index.ToString & " arround: """ & GetSubStrArround(str, index) & """")
            End Try
        End Function

        Public Shared Function EscapeString(ByVal str As String) As String
            Dim buf As New StringBuilder(str.Length * 2)
            buf.Append("""")
            For i As Integer = 0 To str.Length - 1
                Dim c As Char = str.Chars(i)
                If c = vbBack Then
                    buf.Append("\b")
                ElseIf c = vbFormFeed Then
                    buf.Append("\f")
                ElseIf c = vbLf Then
                    buf.Append("\n")
                ElseIf c = vbCr Then
                    buf.Append("\r")
                ElseIf c = vbTab Then
                    buf.Append("\t")
                ElseIf AscW(c) < 32 Then
                    buf.Append("\u" + AscW(c).ToString("X4"))
                ElseIf c = """" Then
                    buf.Append("\u0022")
                Else
                    If c = """"c OrElse c = "\"c Then buf.Append("\")
                    buf.Append(c)
                End If
            Next
            buf.Append("""")
            Return buf.ToString
        End Function

        Public Shared Function EscapeStringAscii(ByVal str As String) As String
            Dim buf As New StringBuilder(str.Length * 2)
            buf.Append("""")
            For i As Integer = 0 To str.Length - 1
                Dim c As Char = str.Chars(i)
                If c = vbBack Then
                    buf.Append("\b")
                ElseIf c = vbFormFeed Then
                    buf.Append("\f")
                ElseIf c = vbLf Then
                    buf.Append("\n")
                ElseIf c = vbCr Then
                    buf.Append("\r")
                ElseIf c = vbTab Then
                    buf.Append("\t")
                ElseIf AscW(c) < 32 OrElse AscW(c) >= 127 Then
                    buf.Append("\u" + AscW(c).ToString("X4"))
                ElseIf c = """" Then
                    buf.Append("\u0022")
                Else
                    If c = """"c OrElse c = "\"c Then buf.Append("\")
                    buf.Append(c)
                End If
            Next
            buf.Append("""")
            Return buf.ToString
        End Function

        Public Sub New()
            pType = JsonType.Nothing
        End Sub

        Public Sub New(ByVal str As String)
            pType = JsonType.String
            pString = str
        End Sub

        Public Sub New(ByVal number As Long)
            pType = JsonType.Integer
            pInteger = number
        End Sub

        Public Sub New(ByVal number As Double)
            pType = JsonType.Double
            pDouble = number
        End Sub

        Public Sub New(ByVal [bool] As Boolean)
            pType = JsonType.Boolean
            pBoolean = [bool]
        End Sub

        ''' <summary>
        ''' The dictionary is kept by reference, so later changes made through Hash or the indexer
        ''' also appear in the caller's dictionary.
        ''' </summary>
        Public Sub New(ByVal hash As Dictionary(Of String, JsonObject))
            pType = JsonType.Hash
            pHash = hash
        End Sub

        Public Sub New(ByVal array As List(Of JsonObject))
            pType = JsonType.Array
            pArray = array
        End Sub

        Public ReadOnly Property Type() As JsonType
            Get
                Return pType
            End Get
        End Property

        Public ReadOnly Property [String]() As String
            Get
                Return pString
            End Get
        End Property

        Public ReadOnly Property [Integer]() As Long
            Get
                Return pInteger
            End Get
        End Property

        Public ReadOnly Property [Double]() As Double
            Get
                Return pDouble
            End Get
        End Property

        Public ReadOnly Property [Boolean]() As Boolean
            Get
                Return pBoolean
            End Get
        End Property

        Public ReadOnly Property Hash() As Dictionary(Of String, JsonObject)
            Get
                Return pHash
            End Get
        End Property

        Public ReadOnly Property Array() As List(Of JsonObject)
            Get
                Return pArray
            End Get
        End Property

        Public ReadOnly Property IsNothing() As Boolean
            Get
                Return Type = JsonType.Nothing
            End Get
        End Property

        ''' <summary>
        ''' Reading a missing key, or reading from a value that is not an object, gives a new
        ''' Nothing value, so lookups such as obj("a")("b").StringWithDefault("") can be chained
        ''' without null checks. The setter uses Add, so assigning to an existing key throws.
        ''' </summary>
        Default Public Property Item(ByVal name As String) As JsonObject
            Get
                If Type <> JsonType.Hash Then Return New JsonObject
                If Not Hash.ContainsKey(name) Then Return New JsonObject
                Return Hash(name)
            End Get
            Set(ByVal value As JsonObject)
                If Type <> JsonType.Hash Then Throw New InvalidOperationException
                Hash.Add(name, value)
            End Set
        End Property

        ''' <summary>
        ''' Reading past the end gives a Nothing value, but a negative index throws. Setting at
        ''' index Count appends; any larger index throws.
        ''' </summary>
        Default Public Property Item(ByVal index As Integer) As JsonObject
            Get
                If Type <> JsonType.Array Then Return New JsonObject
                If index < 0 Then Throw New ArgumentOutOfRangeException
                If index >= Array.Count Then Return New JsonObject
                Return Array(index)
            End Get
            Set(ByVal value As JsonObject)
                If Type <> JsonType.Array Then Throw New InvalidOperationException
                If index < 0 Then Throw New ArgumentOutOfRangeException
                If index > Array.Count Then Throw New ArgumentOutOfRangeException
                If index = Array.Count Then
                    Array.Add(value)
                Else
                    Array(index) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' A Nothing value maps to Date.MinValue. Any other type parses the String field, which is
        ''' Nothing for non-string values, so Date.Parse throws for them.
        ''' </summary>
        Public Function GetAsDateTime() As Date
            If Type = JsonType.Nothing Then Return Date.MinValue
            Return Date.Parse([String], CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Only the Integer type returns its own value; a Double such as 3.0 still gives the
        ''' default.
        ''' </summary>
        Public Function IntegerWithDefault(ByVal [default] As Long) As Long
            If Type = JsonType.Integer Then Return [Integer]
            Return [default]
        End Function

        Public Function StringWithDefault(ByVal [default] As String) As String
            If Type = JsonType.String Then Return [String]
            Return [default]
        End Function

    End Class

    Public Class LogMessageEventArgs
        Inherits EventArgs

        Private pMessage As String

        Public Sub New(ByVal message As String)
            pMessage = message
        End Sub
        ''' <summary>
        ''' Joins the parts with single spaces; for example, {"a","b"} gives "a b".
        ''' </summary>
        Public Sub New(ByVal messages As String())
            pMessage = String.Join(" ", messages)
        End Sub

        Public ReadOnly Property Message() As String
            Get
                Return pMessage
            End Get
        End Property

    End Class

End Namespace
