Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Threading
Imports BrotliSharpLib

Namespace Valrador.Fs
    ''' <summary>
    ''' The request and response plumbing an HTTP file system shares: logging through the file
    ''' system's LogMessage (secret header values masked), error responses turned into
    ''' SimpleWebException with their body, and bodies decoded by their Content-Encoding.
    ''' </summary>
    Public Class HttpHelper
        Private ReadOnly pFs As FsBase
        Private ReadOnly pSecretHeaders As String()

        ''' <param name="secretheaders">lower-case header names whose values are not logged</param>
        Public Sub New(ByVal fs As FsBase, ByVal ParamArray secretheaders As String())
            pFs = fs
            pSecretHeaders = secretheaders
        End Sub

        ''' <summary>
        ''' Starts an asynchronous request call with no SynchronizationContext: Mono completes it on
        ''' the caller's context, which a WaitOne on the UI thread would block.
        ''' </summary>
        Public Shared Function BeginWithoutContext(ByVal start As Func(Of IAsyncResult)) As IAsyncResult
            Dim ctx As SynchronizationContext = SynchronizationContext.Current
            SynchronizationContext.SetSynchronizationContext(Nothing)
            Try
                Return start()
            Finally
                SynchronizationContext.SetSynchronizationContext(ctx)
            End Try
        End Function

        ''' <summary>The response body, decoded by its Content-Encoding.</summary>
        Public Shared Function OpenBody(ByVal res As HttpWebResponse) As Stream
            Dim st As Stream = res.GetResponseStream
            Select Case If(res.Headers(HttpResponseHeader.ContentEncoding), "").ToLowerInvariant
                Case ""
                    Return st
                Case "gzip", "x-gzip"
                    Return New GZipStream(st, CompressionMode.Decompress)
                Case "deflate"
                    Return New ZlibStream(st, CompressionMode.Decompress, False, True)
                Case "br"
                    Return New BrotliStream(st, CompressionMode.Decompress)
            End Select
            st.Close()
            Throw New InvalidServerResponseException("invalid content encoding")
        End Function

        ''' <summary>The file system's exception for an HTTP error; target is what it names.</summary>
        Public Shared Function MapException(ByVal ex As SimpleWebException, ByVal target As Uri) As Exception
            Select Case ex.StatusCode
                Case 401
                    Return New UnauthorizedException(ex, True)
                Case 404
                    Return New RemoteResourceNotFoundException(target, ex)
                Case 409
                    Return New DestinationAlreadyExistsException(target, ex.ResponseBody, ex)
                Case 416
                    Return New InvalidRangeException(ex)
            End Select
            Return ex
        End Function

        ''' <summary>A secret value is masked; its first word stays when it has one ("Bearer *****").</summary>
        Private Function HeaderText(ByVal headers As WebHeaderCollection, ByVal key As String) As String
            Dim value As String = headers(key)
            If Array.IndexOf(pSecretHeaders, key.ToLowerInvariant) < 0 Then Return value
            Dim i As Integer = value.IndexOf(" "c)
            Return If(i < 0, "*****", value.Substring(0, i) & " *****")
        End Function

        Private Sub LogRequest(ByVal req As HttpWebRequest)
            Dim lmsg As String = "Request To " & req.RequestUri.Authority & vbCrLf & "> " & req.Method & " " & req.RequestUri.PathAndQuery
            For Each key As String In req.Headers.Keys
                lmsg &= vbCrLf & "> " & key & ": " & HeaderText(req.Headers, key)
            Next
            pFs.OnLogMessage(lmsg)
        End Sub

        Private Sub LogResponse(ByVal res As HttpWebResponse)
            Dim lmsg As String = "<HTTP/" & res.ProtocolVersion.ToString & " " & CInt(res.StatusCode).ToString & " " & res.StatusDescription
            For Each key As String In res.Headers.Keys
                lmsg &= vbCrLf & "< " & key & ": " & HeaderText(res.Headers, key)
            Next
            pFs.OnLogMessage(lmsg)
        End Sub

        Public Function GetRequestStream(ByVal req As HttpWebRequest) As Stream
            LogRequest(req)
            Try
                Return req.GetRequestStream
            Catch ex As WebException
                Throw ToSimpleWebException(ex)
            End Try
        End Function

        Public Function GetResponse(ByVal req As HttpWebRequest) As HttpWebResponse
            If req.ContentLength < 0 AndAlso Not req.SendChunked Then LogRequest(req)
            Try
                Dim res As HttpWebResponse = DirectCast(req.GetResponse, HttpWebResponse)
                LogResponse(res)
                Return res
            Catch ex As WebException
                Throw ToSimpleWebException(ex)
            End Try
        End Function

        ''' <summary>Keeps the status and the error body, and closes the response.</summary>
        Private Function ToSimpleWebException(ByVal ex As WebException) As SimpleWebException
            Dim hr As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)
            If hr Is Nothing Then
                pFs.OnLogMessage(ex.ToString)
                Return New SimpleWebException(ex)
            End If
            LogResponse(hr)
            Dim body As String = Nothing
            Try
                Using sr As New StreamReader(hr.GetResponseStream)
                    body = sr.ReadToEnd
                End Using
            Catch ex2 As Exception
            End Try
            Dim result As New SimpleWebException(ex, body)
            hr.Close()
            Return result
        End Function
    End Class
End Namespace
