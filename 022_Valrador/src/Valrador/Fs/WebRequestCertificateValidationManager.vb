Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Namespace Valrador.Fs
    ''' <summary>
    ''' Checks server certificates per request through ServicePointManager. A registered request
    ''' records the errors in its setting's LastCertError and is accepted when every error is one
    ''' of the setting's CertErrorIgnores. Requests not registered get the default check.
    ''' </summary>
    Public NotInheritable Class WebRequestCertificateValidationManager

        ''' <summary>
        ''' Holds a setting for each registered request, keyed by the request object itself; an
        ''' entry stays until UnRegister removes it, so each Register needs a matching UnRegister.
        ''' </summary>
        Private Shared ReadOnly pSettings As New Dictionary(Of WebRequest, ConnectionSettingBase)
        Private Shared pInstalled As Boolean = False

        Private Sub New()
        End Sub

        Public Shared Sub Register(ByVal request As WebRequest, ByVal setting As ConnectionSettingBase)
            If request Is Nothing Then Throw New ArgumentNullException("request")
            If setting Is Nothing Then Throw New ArgumentNullException("setting")
            SyncLock pSettings
                ' Registering the same request again replaces its setting.
                pSettings(request) = setting
                ' The callback is installed only on the first registration and replaces the
                ' process-wide callback ServicePointManager held before; it stays installed after
                ' every request has been unregistered.
                If Not pInstalled Then
                    ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
                    pInstalled = True
                End If
            End SyncLock
        End Sub

        Public Shared Sub UnRegister(ByVal request As WebRequest)
            If request Is Nothing Then Return
            SyncLock pSettings
                pSettings.Remove(request)
            End SyncLock
        End Sub

        Private Shared Function ValidateServerCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal errors As SslPolicyErrors) As Boolean
            Dim setting As ConnectionSettingBase = Nothing
            Dim request As WebRequest = TryCast(sender, WebRequest)
            Dim host As String = TryCast(sender, String)
            SyncLock pSettings
                If request IsNot Nothing Then
                    pSettings.TryGetValue(request, setting)
                ElseIf host IsNot Nothing Then
                    ' Mono passes the target host, not the request, for FtpWebRequest.
                    For Each kv As KeyValuePair(Of WebRequest, ConnectionSettingBase) In pSettings
                        ' Takes the first registered request whose host matches, ignoring case;
                        ' when several requests share a host, dictionary order decides which
                        ' setting is used.
                        If String.Equals(kv.Key.RequestUri.Host, host, StringComparison.OrdinalIgnoreCase) Then
                            setting = kv.Value
                            Exit For
                        End If
                    Next
                End If
            End SyncLock
            ' Unregistered requests keep the default rule: a certificate is accepted only with no
            ' errors at all.
            If setting Is Nothing Then Return errors = SslPolicyErrors.None
            ' Recorded before the decision, so the errors are kept even when the certificate is
            ' accepted.
            setting.LastCertError = errors
            ' Accepted only when every error bit is among the ignored ones: name mismatch plus
            ' chain errors, with only name mismatch ignored, leaves chain errors, so the
            ' certificate is refused.
            Return (errors And Not setting.CertErrorIgnores) = SslPolicyErrors.None
        End Function
    End Class
End Namespace
