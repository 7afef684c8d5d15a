' Adds a WSSE UsernameToken header to outgoing web requests as a pluggable authentication module.
' Authenticate acts only when the server challenge names WSSE outside quoted text, while
' PreAuthenticate always tries. Both go through InnerAuthenticate, which looks up a credential,
' consults the global credential policy, and writes an X-WSSE header built by GetAuthString. That
' header carries a SHA-1 digest over a random nonce, a UTC timestamp and the password.
Imports System.Net
Imports System.Text
Imports System.Security.Cryptography
Imports System.Globalization

Public Class WsseClient
	Implements IAuthenticationModule

	Friend Const AuthType As String = "WSSE"

	Friend Const Signature As String = "WSSE"

	Friend Const NonceLength As Integer = 16

	Private Shared AsciiHex() As Byte
	''' <summary>
	''' Shared cryptographic generator that CreateNonce fills nonce bytes from.
	''' </summary>
	Private Shared Rnd As New RNGCryptoServiceProvider

#Region " IAuthenticationModule "
	Public Sub New()

	End Sub

	Public Function Authenticate(ByVal challenge As String, ByVal request As System.Net.WebRequest, ByVal credentials As System.Net.ICredentials) As System.Net.Authorization Implements IAuthenticationModule.Authenticate
		If Not ContainsSignatureInChallenge(challenge, Signature) Then Return Nothing

		Return InnerAuthenticate(request, credentials)
	End Function

	Public ReadOnly Property AuthenticationType() As String Implements IAuthenticationModule.AuthenticationType
		Get
			Return AuthType
		End Get
	End Property

	Public ReadOnly Property CanPreAuthenticate() As Boolean Implements IAuthenticationModule.CanPreAuthenticate
		Get
			Return True
		End Get
	End Property

	Public Function PreAuthenticate(ByVal request As System.Net.WebRequest, ByVal credentials As System.Net.ICredentials) As System.Net.Authorization Implements IAuthenticationModule.PreAuthenticate
		Return InnerAuthenticate(request, credentials)
	End Function
#End Region

	Private Function InnerAuthenticate( _
			ByVal request As System.Net.WebRequest, ByVal credentials As System.Net.ICredentials) As Authorization
		' Any exception yields Nothing, so a failure means no authorization rather than an error
		' for the caller.
		Try
			If credentials Is Nothing Then Return Nothing

			Dim credential As NetworkCredential = credentials.GetCredential(request.RequestUri, AuthType)

			If credential Is Nothing Then Return Nothing

			Dim policy As ICredentialPolicy = AuthenticationManager.CredentialPolicy

			If Not policy Is Nothing AndAlso Not policy.ShouldSendCredential( _
					request.RequestUri, request, credential, Me) Then Return Nothing

			' The token travels in this header; the returned Authorization only carries the scheme
			' text and is marked complete.
			request.Headers.Add("X-WSSE", GetAuthString(credential, Encoding.UTF8))

			Return New System.Net.Authorization("WSSE profile=""UsernameToken""", True)
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	Public Shared Function GetAuthString(ByVal credential As NetworkCredential, ByVal [encoding] As Encoding) As String
		Dim nonce() As Byte = CreateNonce()
		Dim passwordDigest As String
		Dim created As String


		Dim sha1 As SHA1
		Dim digestInput() As Byte

		' The sortable pattern gives seconds precision with no fraction, so the timestamp is
		' always 20 characters once Z is appended.
		created = DateTime.Now.ToUniversalTime.ToString( _
			DateTimeFormatInfo.InvariantInfo.SortableDateTimePattern) & "Z"
		' Digest input is the nonce followed by the encoded timestamp and password; for example 16
		' nonce bytes, 20 timestamp bytes and an 8-character ASCII password give 44 bytes.
		digestInput = New Byte(nonce.Length + [encoding].GetByteCount(created & credential.Password) - 1) {}
		nonce.CopyTo(digestInput, 0)
		[encoding].GetBytes(created & credential.Password).CopyTo(digestInput, nonce.Length)
		sha1 = SHA1.Create()
		passwordDigest = Convert.ToBase64String(sha1.ComputeHash(digestInput))
		Return String.Join("", New String() { _
			"UsernameToken ", _
			"Username=""", credential.UserName, """, ", _
			"PasswordDigest=""", passwordDigest, """, ", _
			"Nonce=""", Convert.ToBase64String(nonce), """, ", _
			"Created=""", created, """"})
	End Function

	Private Shared Function CreateNonce() As Byte()
		Dim result(NonceLength - 1) As Byte
		Rnd.GetBytes(result)
		Return result
	End Function

	''' <summary>
	''' Searches only the text outside double quotes, so for Basic realm="WSSE" the lone unquoted
	''' segment "Basic realm=" is checked and the result is False.
	''' </summary>
	Private Shared Function ContainsSignatureInChallenge( _
	   ByVal challenge As String, ByVal signature As String) As Boolean

		Dim offset As Integer = 0, index As Integer
		Do Until offset >= challenge.Length
			index = challenge.IndexOf("""", offset)
			If index < 0 Then index = challenge.Length
			If challenge.Substring(offset, index - offset).Contains(signature) Then Return True
			' A quote in the final position leaves nothing further to scan.
			If index + 1 >= challenge.Length Then Return False
			offset = challenge.IndexOf("""", index + 1)
			' An opening quote with no closing quote ends the search with False.
			If offset < 0 Then Return False
			offset += 1
		Loop
		Return False
	End Function
End Class
