''' <summary>
''' A client that can be told which server certificate errors to accept.
''' </summary>
Public Interface IWebRequestCertificateValidationable
    Property CertErrorIgnores() As Net.Security.SslPolicyErrors
End Interface
