Imports System.Net
Imports System.Net.Security

Namespace Valrador.Fs

    ''' <summary>The server answered something that cannot be read.</summary>
    <Serializable()> _
    Public Class InvalidServerResponseException
        Inherits Exception
        ''' <summary>
        ''' Raw body of the unreadable answer; it stays Nothing when either of the first two
        ''' constructors is used.
        ''' </summary>
        Public ReadOnly ResponseBody As String
        Public Sub New()
            MyBase.New("Invalid server response.")
        End Sub
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(ByVal message As String, ByVal responsebody As String)
            MyBase.New(message)
            Me.ResponseBody = responsebody
        End Sub
    End Class

    ''' <summary>The server sent less than the requested range.</summary>
    <Serializable()> _
    Public Class InvalidRangeException
        Inherits Exception
        Public Sub New()
            MyBase.New("Invalid range.")
        End Sub
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        ''' <summary>
        ''' Keeps the default message while wrapping the cause.
        ''' </summary>
        Public Sub New(ByVal innerexception As Exception)
            MyBase.New("Invalid range.", innerexception)
        End Sub
    End Class

    ''' <summary>
    ''' Raised for a target that does not exist. TargetUri holds the target, and the message ends
    ''' with it, or with nothing when it is Nothing. EncryptFs catches this type to fall back to
    ''' names in plain form.
    ''' </summary>
    <Serializable()> _
    Public Class RemoteResourceNotFoundException
        Inherits Exception
        Public ReadOnly TargetUri As Uri
        Public Sub New(ByVal target As Uri)
            Me.New(target, Nothing)
        End Sub
        Public Sub New(ByVal target As Uri, ByVal innerexception As Exception)
            MyBase.New("Remote resource is not found. " & If(target Is Nothing, "", target.ToString), innerexception)
            Me.TargetUri = target
        End Sub
    End Class

    ''' <summary>Authentication failed. CanRetry tells whether asking the user again may help.</summary>
    <Serializable()> _
    Public Class UnauthorizedException
        Inherits Exception
        Public ReadOnly CanRetry As Boolean
        ''' <summary>
        ''' Without an explicit choice, the failure counts as retryable.
        ''' </summary>
        Public Sub New(ByVal innerexception As Exception)
            Me.New(innerexception, True)
        End Sub
        Public Sub New(ByVal innerexception As Exception, ByVal canretry As Boolean)
            Me.New("Unauthorized.", innerexception, canretry)
        End Sub
        Public Sub New(ByVal message As String, ByVal innerexception As Exception, ByVal canretry As Boolean)
            MyBase.New(message, innerexception)
            Me.CanRetry = canretry
        End Sub
    End Class

    ''' <summary>A WebException that keeps the status code and the body, not the response.</summary>
    <Serializable()> _
    Public Class SimpleWebException
        Inherits Exception
        Public ReadOnly Status As WebExceptionStatus
        Public ReadOnly StatusCode As Integer
        Public ReadOnly ResponseBody As String
        ''' <summary>
        ''' Uses the status name as the message, with no inner exception, response or body.
        ''' </summary>
        Public Sub New(ByVal status As WebExceptionStatus)
            Me.New(status.ToString, Nothing, status, Nothing)
        End Sub
        Public Sub New(ByVal message As String, ByVal status As WebExceptionStatus)
            Me.New(message, Nothing, status, Nothing)
        End Sub
        Public Sub New(ByVal ex As WebException)
            Me.New(ex, Nothing)
        End Sub
        ''' <summary>
        ''' Only the message, status and status code are taken from ex. The response itself is not
        ''' stored, so the body must be passed in separately.
        ''' </summary>
        Public Sub New(ByVal ex As WebException, ByVal responsebody As String)
            Me.New(ex.Message, ex, ex.Status, ex.Response)
            Me.ResponseBody = responsebody
        End Sub
        Public Sub New(ByVal message As String, ByVal innerexception As Exception, ByVal status As WebExceptionStatus, ByVal response As WebResponse)
            MyBase.New(message, innerexception)
            Me.Status = status
            ' StatusCode is read only from HTTP or FTP responses. For any other response, or for
            ' Nothing, it stays 0.
            If TypeOf response Is HttpWebResponse Then
                Me.StatusCode = CInt(DirectCast(response, HttpWebResponse).StatusCode)
            ElseIf TypeOf response Is FtpWebResponse Then
                Me.StatusCode = CInt(DirectCast(response, FtpWebResponse).StatusCode)
            End If
        End Sub
    End Class

    ''' <summary>The server certificate failed the checks in Errors.</summary>
    <Serializable()> _
    Public Class RemoteCertificateErrorException
        Inherits Exception
        Public ReadOnly Errors As SslPolicyErrors
        Public Sub New(ByVal innerexception As Exception, ByVal errors As SslPolicyErrors)
            MyBase.New("Remote certificate error: " & errors.ToString, innerexception)
            Me.Errors = errors
        End Sub
    End Class

    ''' <summary>
    ''' The existing destination is kept in Destination and also ends the message. ResponseBody
    ''' holds the server's answer when one was given.
    ''' </summary>
    <Serializable()> _
    Public Class DestinationAlreadyExistsException
        Inherits Exception
        Public ReadOnly Destination As Uri
        Public ReadOnly ResponseBody As String
        Public Sub New(ByVal destination As Uri)
            Me.New(destination, Nothing, Nothing)
        End Sub
        Public Sub New(ByVal destination As Uri, ByVal responsebody As String, ByVal innerexception As Exception)
            MyBase.New("Destination already exists. " & If(destination Is Nothing, "", destination.ToString), innerexception)
            Me.Destination = destination
            Me.ResponseBody = responsebody
        End Sub
    End Class

    ''' <summary>
    ''' Carries only a fixed message, with no target or cause.
    ''' </summary>
    <Serializable()> _
    Public Class NotAuthorizedException
        Inherits Exception
        Public Sub New()
            MyBase.New("Not authorized.")
        End Sub
    End Class

    ''' <summary>The request cannot be made for this target.</summary>
    <Serializable()> _
    Public Class CannotProcessRequest
        Inherits Exception
        Public ReadOnly TargetUri As Uri
        ''' <summary>
        ''' The message is the given text, a space, then the target. With no target, it ends in a
        ''' bare trailing space.
        ''' </summary>
        Public Sub New(ByVal target As Uri, ByVal message As String)
            MyBase.New(message & " " & If(target Is Nothing, "", target.ToString))
            Me.TargetUri = target
        End Sub
    End Class

    ''' <summary>
    ''' Wraps the cause of a failed operation together with its target, which also ends the message
    ''' when it is not Nothing.
    ''' </summary>
    <Serializable()> _
    Public Class BadOperationException
        Inherits Exception
        Public ReadOnly TargetUri As Uri
        Public Sub New(ByVal target As Uri, ByVal innerexception As Exception)
            MyBase.New("Bad operation. " & If(target Is Nothing, "", target.ToString), innerexception)
            Me.TargetUri = target
        End Sub
    End Class

    ''' <summary>
    ''' Carries only a fixed message, with no details of which hashes differed.
    ''' </summary>
    <Serializable()> _
    Public Class HashMismatchException
        Inherits Exception
        Public Sub New()
            MyBase.New("Hash mismatch.")
        End Sub
    End Class

End Namespace
