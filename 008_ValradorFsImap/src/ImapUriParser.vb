''' <summary>
''' Registers URI parsing for the imap scheme on port 143 and the imaps scheme on port 993, using
''' GenericUriParser with no query part, escaped dots and slashes left as they are, and IDN and IRI
''' host handling. Register checks IsKnownScheme before each UriParser.Register call, so calling it
''' more than once does not try to register a scheme twice. A separate parser instance goes to each
''' scheme. The Is helpers compare a Uri's scheme with these names ignoring case, and IsImapOrImaps
''' accepts either one.
''' </summary>
Public Class ImapUriParser
Inherits GenericUriParser

    Public Shared ReadOnly DefaultPort As Integer = 143
    Public Shared ReadOnly DefaultSecurePort As Integer = 993
    Public Shared ReadOnly Scheme As String = "imap"
    Public Shared ReadOnly SecureScheme As String = "imaps"
    Private Shared ReadOnly ParserOptions As _
        GenericUriParserOptions = GenericUriParserOptions.NoQuery Or _
        GenericUriParserOptions.DontUnescapePathDotsAndSlashes Or _
        GenericUriParserOptions.Idn Or _
        GenericUriParserOptions.IriParsing
    Private Shared pRegistered As Boolean = False

    Public Shared Sub Register()
        If Not System.UriParser.IsKnownScheme(ImapUriParser.Scheme) Then
            Dim V As New ImapUriParser
            UriParser.Register(V, ImapUriParser.Scheme, ImapUriParser.DefaultPort)
        End If

        If Not System.UriParser.IsKnownScheme(ImapUriParser.SecureScheme) Then
            Dim V2 As New ImapUriParser
            UriParser.Register(V2, ImapUriParser.SecureScheme, ImapUriParser.DefaultSecurePort)
        End If
    End Sub

    Public Shared Function IsImap(ByVal u As Uri) As Boolean
        Return String.Equals(u.Scheme, ImapUriParser.Scheme, StringComparison.InvariantCultureIgnoreCase)
    End Function
    Public Shared Function IsImaps(ByVal u As Uri) As Boolean
        Return String.Equals(u.Scheme, ImapUriParser.SecureScheme, StringComparison.InvariantCultureIgnoreCase)
    End Function
    Public Shared Function IsImapOrImaps(ByVal u As Uri) As Boolean
        If String.Equals(u.Scheme, ImapUriParser.Scheme, StringComparison.InvariantCultureIgnoreCase) Then
            Return True
        ElseIf String.Equals(u.Scheme, ImapUriParser.SecureScheme, StringComparison.InvariantCultureIgnoreCase) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub New()
        MyBase.New(ImapUriParser.ParserOptions)
    End Sub
End Class
