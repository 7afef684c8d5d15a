' Shared helpers for absolute Uri values that work on path segments: they add a trailing slash,
' step up to the parent directory, read or append the last segment, build an unescaped path for
' display, and re-encode percent-escapes from one character encoding to another. Most methods read
' the path through GetComponents with UriFormat.UriEscaped and split it on "/", so an escaped
' slash stays inside its segment. Re-encoding runs through UriEncodeConvert, which splits the URI
' into authority, path segments, query and fragment. It passes each piece to
' UriEncodeConvertHelper with one of the two allowed-character sets declared at the top. Those
' constant sets are the only state shared between methods.
Imports System.Text

Public Class UriUtil

    ' RFC3975曰く、ユーザーがエンコードされてきた文字が
    ' 理解できないのであればそのまま返すべきであるとのことであり、
    ' 2F "/" も勝手にエスケープしてはいけない。
    ' そうであるとするとエンコードが行われる文字はなんだろうか？
    ' 予約文字はそのまま残しておき、
    ' alphasmall / alphalarge / num / unreserved
    ' 以外がエンコードされる文字。
    ' unreservedもいくつか解釈可能だが（-._~ ）異なるエンコードをした場合に
    ' 解釈が変わる危険性があるため除外しておく
    Private Const unescapestringforsegment As String = "!$&'()*+,-.0123456789:;=@ABCDEFGHIJKLMNOPQRSTUVWXYZ_abcdefghijklmnopqrstuvwxyz~"

    ''' <summary>
    ''' Query and fragment text also keeps "/" and "?" literal, which RFC 3986 permits there;
    ''' "&amp;", "=" and "+" are in this set too but get special handling in the helper.
    ''' </summary>
    Private Const unescapestringforquery As String = "!$&'()*+,-.0123456789:;=@ABCDEFGHIJKLMNOPQRSTUVWXYZ_abcdefghijklmnopqrstuvwxyz~/?"

    Public Shared Function AddLastSlash(ByVal target As Uri) As Uri
        Dim builder As New UriBuilder(target)
        If builder.Path.EndsWith("/") Then Return target
        ' Mono's UriBuilder drops the "//" of a host-less URI (dropbox:///a).
        If target.Host = "" Then Return New Uri(target.GetLeftPart(UriPartial.Path) & "/" & target.Query & target.Fragment)
        builder.Path = builder.Path & "/"
        Return builder.Uri
    End Function

    ''' <summary>
    ''' パスエレメントを１つ取り除く。末尾の1つ分のスラッシュは無視して処理し、必要な場合のみ保持する
    ''' 例: http://host/dir1/dir2/ =&gt; http://host/dir1/
    ''' </summary>
    ''' <param name="target"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetParent(ByVal target As Uri) As Uri
        If Not target.IsAbsoluteUri Then Throw New NotSupportedException
        Dim authority As String = target.GetComponents(UriComponents.Scheme Or UriComponents.UserInfo Or UriComponents.Host Or UriComponents.Port, UriFormat.UriEscaped)
        Dim ap As String = target.GetComponents(UriComponents.Path, UriFormat.UriEscaped)
        ' Mono keeps the leading slash of a path with no host (swift:/container/obj).
        If ap.StartsWith("/") Then ap = ap.Substring(1)
        Dim parentstr As String
        Dim p() As String = ap.Split("/"c)
        If p(p.Length - 1) = "" Then
            If p.Length = 1 Then
                ' An empty path splits to a single empty element and has no parent, so the input
                ' is returned unchanged.
                Return target
            End If
            p(p.Length - 2) = ""
            parentstr = authority & "/" & String.Join("/", p, 0, p.Length - 1)
        Else
            ' Without a trailing slash the last element is the file name: "dir1/file" becomes
            ' ["dir1",""], joined to "dir1/", so the parent built here ends with a slash.
            p(p.Length - 1) = ""
            parentstr = authority & "/" & String.Join("/", p, 0, p.Length)
        End If

        Return New Uri(parentstr)
    End Function

    ''' <summary>
    ''' 含まれているリクエストリソースの末尾の要素を取得する
    ''' </summary>
    ''' <param name="target"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetLastname(ByVal target As Uri) As String
        If Not target.IsAbsoluteUri Then Throw New NotSupportedException
        Dim ap As String = target.GetComponents(UriComponents.Path, UriFormat.UriEscaped)
        Dim p() As String = ap.Split("/"c)
        ' A trailing slash makes the element before it the name: "dir/sub/" gives "sub",
        ' "dir/a%20b" gives "a b", and an empty path gives an empty string. Only the chosen
        ' element is unescaped, so a "%2F" inside a name does not split it.
        If p(p.Length - 1) = "" Then
            If p.Length = 1 Then
                Return String.Empty
            End If
            Return Uri.UnescapeDataString(p(p.Length - 2))
        Else
            Return Uri.UnescapeDataString(p(p.Length - 1))
        End If

    End Function

    Public Shared Function GetAuthority(ByVal target As Uri) As String
        Return target.GetLeftPart(UriPartial.Authority)
    End Function

    Public Shared Function GetReadableAbsolutePath(ByVal target As Uri) As String
        If Not target.IsAbsoluteUri Then Throw New NotSupportedException
        Dim ap As String = target.GetComponents(UriComponents.Path, UriFormat.UriEscaped)
        Dim p() As String = ap.Split("/"c)
        Dim resultstr As String = String.Empty
        ' Each element is unescaped and prefixed with "/", so "a/b%20c/" yields "/a/b c/" and an
        ' empty path yields "/". The text is not re-escaped, so a "/" decoded from %2F looks the
        ' same as a separator.
        For i As Integer = 0 To p.Length - 1
            resultstr = resultstr & "/" & Uri.UnescapeDataString(p(i))
        Next
        Return resultstr
    End Function

    ''' <summary>
    ''' Uriへのセグメントの結合を行う
    ''' </summary>
    ''' <param name="baseuri"></param>
    ''' <param name="segment"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <filterpriority>1</filterpriority>
    Public Shared Function CombineSegment(ByVal baseuri As Uri, ByVal segment As String) As Uri
        If baseuri.Segments(baseuri.Segments.Length - 1).EndsWith("/") Then Return New Uri(baseuri.GetLeftPart(UriPartial.Authority) & String.Join("", baseuri.Segments) & Uri.EscapeDataString(segment))
        Return New Uri(baseuri.GetLeftPart(UriPartial.Authority) & String.Join("", baseuri.Segments) & "/" & Uri.EscapeDataString(segment))
    End Function

    Private Shared Function UriEncodeConvertHelper(ByVal str As String, ByVal sourceencoding As Encoding, ByVal destinationencoding As Encoding, ByVal queryorfragment As Boolean) As String
        ' A "%u" escape cannot be turned into a byte by the decoding loop below, so it is rejected
        ' up front.
        If str.Contains("%u") OrElse str.Contains("%U") Then Throw New ArgumentException("cannot use %u encoding uri")
        ' Literal "&", "=" and "+" in a query or fragment are kept as they are, and each
        ' part between them is converted on its own.
        If queryorfragment Then
            ' The delimiters are tried in the order "&", "=", "+". The first one found splits the
            ' string and each part is converted recursively, so "a=1&b=2" splits on "&" and then
            ' each half on "="; the delimiters themselves are never decoded.
            For Each delimiter As Char In "&=+"
                If str.Contains(CStr(delimiter)) Then
                    Dim parts() As String = str.Split(delimiter)
                    For i As Integer = 0 To parts.Length - 1
                        parts(i) = UriEncodeConvertHelper(parts(i), sourceencoding, destinationencoding, True)
                    Next
                    Return String.Join(CStr(delimiter), parts)
                End If
            Next
        End If
        Dim buffer(), currentbytes() As Byte
        Dim index As Integer
        Dim bytelist As New List(Of Byte)
        ' Each literal character becomes one byte and each "%XX" becomes the byte with that hex
        ' value. A character above U+00FF makes Convert.ToByte throw OverflowException, and a "%"
        ' without two hex digits after it also throws.
        Do While index < str.Length
            If str.Chars(index) <> "%"c Then
                bytelist.Add(Convert.ToByte(str.Chars(index)))
                index = index + 1
            Else
                bytelist.Add(Convert.ToByte(str.Substring(index + 1, 2), 16))
                index = index + 3
            End If
        Loop
        ReDim buffer(bytelist.Count - 1)
        bytelist.CopyTo(buffer)
        ' The collected bytes are decoded with sourceencoding to recover the real text, e.g.
        ' "%E3%81%82" read as UTF-8 becomes "あ".
        str = sourceencoding.GetString(buffer)
        Dim sb As New StringBuilder(str.Length * 3)
        Dim currentbyte As Byte
        Dim currentchar As Char
        Dim target As String
        If queryorfragment Then
            target = unescapestringforquery
        Else
            target = unescapestringforsegment
        End If
        ' Allowed characters pass through unchanged. Any other character is encoded with
        ' destinationencoding and its bytes are written as uppercase "%XX", e.g. "あ" in UTF-8
        ' gives "%E3%81%82".
        For index = 0 To str.Length - 1
            ' Uriに含まれる文字セットに含まれているかを調べる
            ' Here "&", "=" and "+" can only come from escapes, so they are escaped again.
            If target.Contains(CStr(str.Chars(index))) AndAlso Not (queryorfragment AndAlso "&=+".Contains(CStr(str.Chars(index)))) Then
                sb.Append(str.Chars(index))
            Else
                currentbytes = destinationencoding.GetBytes(CStr(str.Chars(index)))
                ' A byte that equals an allowed ASCII character is written as that character
                ' rather than escaped, which affects encodings whose multi-byte sequences contain
                ' such bytes.
                For Each currentbyte In currentbytes
                    currentchar = Convert.ToChar(currentbyte)
                    If target.Contains(CStr(currentchar)) Then
                        sb.Append(currentchar)
                    Else
                        sb.Append("%")
                        sb.Append(currentbyte.ToString("X2"))
                    End If
                Next
            End If
        Next
        str = sb.ToString()
        Return str
    End Function

    ''' <summary>
    ''' 文字セットエンコーディングを変換する
    ''' </summary>
    ''' <param name="target">対象のUriオブジェクト</param>
    ''' <param name="sourceencoding">現在のエンコーディング</param>
    ''' <param name="destinationencoding">新しいエンコーディング</param>
    ''' <returns>Uriオブジェクト</returns>
    ''' <remarks>
    ''' 文字セットは「http://host/file.html%20?query=1%261#ferment」のURIの「%20?query=1%261#ferment」の部分である
    ''' </remarks>
    ''' <filterpriority>1</filterpriority>
    Public Shared Function UriEncodeConvert(ByVal target As Uri, ByVal sourceencoding As Encoding, ByVal destinationencoding As Encoding) As Uri
        ' A Nothing encoding defaults to UTF-8. The early return compares references, so only
        ' passing the same Encoding instance twice skips the conversion.
        If sourceencoding Is Nothing Then sourceencoding = Encoding.UTF8
        If destinationencoding Is Nothing Then destinationencoding = Encoding.UTF8
        If sourceencoding Is destinationencoding Then Return target
        Dim authority As String = target.GetComponents(UriComponents.Scheme Or UriComponents.UserInfo Or UriComponents.Host Or UriComponents.Port, UriFormat.UriEscaped)
        Dim segmentstr As String = target.GetComponents(UriComponents.Path, UriFormat.UriEscaped)
        Dim fragmentstr As String
        Dim querystr As String
        ' Each path element is converted separately, so the "/" separators stay literal, and a
        ' "%2F" inside an element is decoded and escaped again within that element.
        Dim p() As String = segmentstr.Split("/"c)
        For i As Integer = 0 To p.Length - 1
            p(i) = UriEncodeConvertHelper(p(i), sourceencoding, destinationencoding, False)
        Next
        querystr = target.GetComponents(UriComponents.Query, UriFormat.UriEscaped)
        ' クエリ文字列、フラグメントもUriEncodeの後に除外すべき文字がある
        If querystr.Length > 0 Then querystr = UriEncodeConvertHelper(querystr, sourceencoding, destinationencoding, True)
        fragmentstr = target.GetComponents(UriComponents.Fragment, UriFormat.UriEscaped)
        ' クエリ文字列、フラグメントもUriEncodeの後に除外すべき文字がある
        If fragmentstr.Length > 0 Then fragmentstr = UriEncodeConvertHelper(fragmentstr, sourceencoding, destinationencoding, True)
        Dim resultstr As String = authority & "/" & String.Join("/", p)
        If querystr.Length > 0 Then resultstr = resultstr & "?" & querystr
        If fragmentstr.Length > 0 Then resultstr = resultstr & "#" & fragmentstr
        Return New Uri(resultstr)
    End Function


End Class
