''' <summary>
''' Parser for ftps URIs: explicit FTPS, that is FTP on port 21 upgraded with AUTH TLS.
''' </summary>
Public Class FtpsUriParser : Inherits FtpStyleUriParser

  Public Shared ReadOnly DefaultPort As Int32 = 21
  Public Shared ReadOnly Scheme As String = "ftps"

  Public Shared Sub Register()
    If Not UriParser.IsKnownScheme(Scheme) Then
      UriParser.Register(New FtpsUriParser(), Scheme, DefaultPort)
    End If
  End Sub

End Class
