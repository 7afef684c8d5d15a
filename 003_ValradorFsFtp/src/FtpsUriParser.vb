''' <summary>
''' Parser for ftps URIs: explicit FTPS, that is FTP on port 21 upgraded with AUTH TLS.
''' </summary>
Public Class FtpsUriParser : Inherits FtpStyleUriParser

  Public Shared ReadOnly DefaultPort As Int32 = 21
  Public Shared ReadOnly Scheme As String = "ftps"

  Private Shared ReadOnly pSyncObject As New Object

  ''' <summary>Settings are made on several threads; the check and the registration go together.</summary>
  Public Shared Sub Register()
    SyncLock pSyncObject
      If Not UriParser.IsKnownScheme(Scheme) Then
        UriParser.Register(New FtpsUriParser(), Scheme, DefaultPort)
      End If
    End SyncLock
  End Sub

End Class
