Imports System.Text

Namespace Valrador.Fs

    ''' <summary>
    ''' Valrador.Net.UriUtil with the members the file systems add.
    ''' </summary>
    Public Class UriUtil
        Inherits Valrador.Net.UriUtil

        ''' <summary>
        ''' The RFC 3986 unreserved characters; OAuthEncode copies these bytes unchanged and
        ''' percent-encodes every other byte.
        ''' </summary>
        Private Const unreserved As String = "-.0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ_abcdefghijklmnopqrstuvwxyz~"

        ''' <summary>パスの末尾の要素に名前を加える 例: http://host/dir/ + a b =&gt; http://host/dir/a%20b</summary>
        Public Shared Function CombineName(ByVal parent As Uri, ByVal name As String) As Uri
            ' GetLeftPart(Path) drops the query and fragment, so neither ends up in the combined
            ' address.
            Dim s As String = parent.GetLeftPart(UriPartial.Path)
            If Not s.EndsWith("/") Then s &= "/"
            ' EscapeDataString escapes a slash in name, so name stays a single path segment: a/b
            ' becomes a%2Fb.
            Return New Uri(s & Uri.EscapeDataString(name))
        End Function

        Public Shared Function EndWithSlash(ByVal target As Uri) As Boolean
            Return target.GetLeftPart(UriPartial.Path).EndsWith("/")
        End Function

        Public Shared Function RemoveLastSlash(ByVal target As Uri) As Uri
            Dim s As String = target.GetLeftPart(UriPartial.Path)
            If IsRoot(target) OrElse Not s.EndsWith("/") Then Return target
            Return New Uri(s.Substring(0, s.Length - 1))
        End Function

        Public Shared Function IsRoot(ByVal target As Uri) As Boolean
            ' True when the path is empty or made only of slashes, such as / or //.
            Return target.GetComponents(UriComponents.Path, UriFormat.UriEscaped).TrimStart("/"c) = ""
        End Function

        Public Shared Function GetRoot(ByVal target As Uri) As Uri
            Return New Uri(target.GetLeftPart(UriPartial.Authority) & "/")
        End Function

        ''' <summary>childがparentの直下にあるかどうか</summary>
        Public Shared Function IsChild(ByVal parent As Uri, ByVal child As Uri) As Boolean
            If IsRoot(child) Then Return False
            ' The comparison is case-sensitive, so a parent that differs only in letter case does
            ' not match.
            Return UriEquals(GetParent(child), AddLastSlash(parent), True)
        End Function

        Public Shared Function UriEquals(ByVal uri1 As Uri, ByVal uri2 As Uri, ByVal casesensitive As Boolean) As Boolean
            ' Compares the whole absolute URI, query and fragment included, in SafeUnescaped form,
            ' where escapes of characters with no special meaning are decoded before comparing.
            Return Uri.Compare(uri1, uri2, UriComponents.AbsoluteUri, UriFormat.SafeUnescaped, _
                               If(casesensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)) = 0
        End Function

        ''' <summary>末尾の要素をエスケープされたまま返す</summary>
        Public Shared Function GetLastSegment(ByVal target As Uri) As String
            Dim p() As String = target.GetComponents(UriComponents.Path, UriFormat.UriEscaped).Split("/"c)
            ' A trailing slash leaves an empty last piece, so the one before it is taken:
            ' /dir/sub/ gives sub, /dir/file gives file, and a root path gives the empty string.
            If p(p.Length - 1) = "" AndAlso p.Length > 1 Then Return p(p.Length - 2)
            Return p(p.Length - 1)
        End Function

        ''' <summary>RFC 3986 (OAuth 1.0) percent encoding of UTF-8</summary>
        Public Shared Function OAuthEncode(ByVal str As String) As String
            Dim sb As New StringBuilder
            ' Works on the UTF-8 bytes, so a non-ASCII character becomes several escapes: é is C3
            ' A9 and comes out as %C3%A9. Bytes above 127 map to characters outside unreserved, so
            ' they are always escaped.
            For Each b As Byte In Encoding.UTF8.GetBytes(str)
                If unreserved.IndexOf(ChrW(b)) >= 0 Then
                    sb.Append(ChrW(b))
                Else
                    sb.Append("%"c).Append(b.ToString("X2"))
                End If
            Next
            Return sb.ToString
        End Function

        ''' <summary>application/x-www-form-urlencoded</summary>
        Public Shared Function FormUrlEncode(ByVal str As String) As String
            ' A literal plus sign has already become %2B, so every plus sign left here stands for
            ' a space: a b+c gives a+b%2Bc.
            Return OAuthEncode(str).Replace("%20", "+")
        End Function

        ''' <summary>例: a.txt =&gt; a (2).txt, a (2).txt =&gt; a (3).txt</summary>
        Public Shared Function CreateNextCopyName(ByVal name As String) As String
            Dim ext As String = ""
            Dim i As Integer = name.LastIndexOf("."c)
            ' i > 0 keeps a leading dot as part of the name, so .profile becomes .profile (2);
            ' only the last dot counts, so a.tar.gz becomes a.tar (2).gz.
            If i > 0 Then
                ext = name.Substring(i)
                name = name.Substring(0, i)
            End If
            Dim n As Integer = 1
            ' An existing copy number is taken over and raised by one; a name without one starts
            ' at 1 and so gets (2). Digits beyond the Integer range make CInt throw
            ' OverflowException.
            Dim m As RegularExpressions.Match = RegularExpressions.Regex.Match(name, "^(.*) \((\d+)\)$")
            If m.Success Then
                name = m.Groups(1).Value
                n = CInt(m.Groups(2).Value)
            End If
            Return name & " (" & (n + 1).ToString & ")" & ext
        End Function

        ''' <summary>Opens address in the browser. Off Windows, where Process.Start cannot open an address, xdg-open is started with it.</summary>
        Public Shared Sub OpenInBrowser(ByVal address As String)
            Try
                Process.Start(address)
            Catch ex As System.ComponentModel.Win32Exception When Environment.OSVersion.Platform <> PlatformID.Win32NT
                Process.Start("xdg-open", address)
            End Try
        End Sub

    End Class

End Namespace
