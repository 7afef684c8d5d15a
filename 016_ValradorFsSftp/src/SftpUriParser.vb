''' <summary>
''' Registers an FTP-style URI parser for the sftp scheme with default port 22, skipping
''' registration when the scheme is already known so repeated calls don't fail, and checks a Uri's
''' scheme case-insensitively.
''' </summary>
Public Class SftpUriParser : Inherits FtpStyleUriParser

  Public Shared ReadOnly DefaultPort As Int32 = 22
  Public Shared ReadOnly Scheme As String = "sftp"

  Public Shared Sub Register()
    If Not UriParser.IsKnownScheme(Scheme) Then
      UriParser.Register(New SftpUriParser(), Scheme, DefaultPort)
    End If
  End Sub

  Public Shared Function IsSftp(ByVal u As Uri) As Boolean
    Return String.Equals(u.Scheme, Scheme, StringComparison.InvariantCultureIgnoreCase)
  End Function

End Class
