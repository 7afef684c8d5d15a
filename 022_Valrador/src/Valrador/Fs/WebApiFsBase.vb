Imports System.IO
Imports System.Net
Imports System.Text

Namespace Valrador.Fs
    ''' <summary>
    ''' An FsBase over a service's HTTP API (Box, OneDrive, SugarSync): the request settings its
    ''' connection setting fills in, requests made and tracked per ServicePoint (ResetConnection
    ''' closes their connections), a JSON call that renews the access token once on a 401, and
    ''' HTTP errors turned into the file system's exceptions (HttpHelper.MapException).
    ''' </summary>
    Public MustInherit Class WebApiFsBase
        Inherits FsBase

        Protected ReadOnly Http As HttpHelper
        Private ReadOnly pAccept As String

        Public DontRequestGzip As Boolean
        Public DontRequestDeflate As Boolean
        Public DontRequestBrotli As Boolean
        Public Proxy As IWebProxy
        ''' <summary>Milliseconds.</summary>
        Public ReadWriteTimeout As Integer = 30000
        Public ConnectTimeout As Integer = 30000
        Private ReadOnly pServicePointList As New List(Of ServicePoint)

        ''' <param name="accept">the Accept header of every request</param>
        ''' <param name="secretheaders">lower-case header names whose values are not logged</param>
        Protected Sub New(ByVal setting As ConnectionSettingBase, ByVal accept As String, ByVal ParamArray secretheaders As String())
            MyBase.New(setting)
            pAccept = accept
            Http = New HttpHelper(Me, secretheaders)
        End Sub

        ''' <summary>The Authorization header of a request sent with auth.</summary>
        Protected MustOverride ReadOnly Property Authorization As String

        ''' <summary>Gets a new access token (through the connection setting, which keeps it).</summary>
        Protected MustOverride Sub RenewAccessToken()

        Public Overrides Sub ResetConnection()
            SyncLock pServicePointList
                For Each sp As ServicePoint In pServicePointList
                    Try
                        sp.CloseConnectionGroup(GroupName)
                    Catch ex As Exception
                    End Try
                Next
                pServicePointList.Clear()
            End SyncLock
            MyBase.ResetConnection()
        End Sub

        Protected Function CallJson(ByVal method As String, ByVal uri As Uri, ByVal body As Byte(), ByVal contenttype As String, ByVal auth As Boolean, ByVal target As Uri) As JsonObject
            Using res As HttpWebResponse = Send(method, uri, body, contenttype, auth, target)
                Return ReadJson(res)
            End Using
        End Function

        ''' <summary>The decoded response body; its length is logged.</summary>
        Protected Function ReadBody(ByVal res As HttpWebResponse) As String
            Dim text As String
            Using sr As New StreamReader(HttpHelper.OpenBody(res), Encoding.UTF8)
                text = sr.ReadToEnd
            End Using
            OnLogMessage("<  [MESSAGEBODY LENGTH:" & text.Length.ToString & "]")
            Return text
        End Function

        Protected Function ReadJson(ByVal res As HttpWebResponse) As JsonObject
            Dim text As String = ReadBody(res)
            If text.Trim = "" Then Return New JsonObject
            Return JsonObject.ReadJson(text)
        End Function

        ''' <summary>
        ''' Sends one request (with the access token when auth is set). A 401 renews the token once
        ''' and sends again; a failed renewal gives UnauthorizedException. Errors name target.
        ''' </summary>
        Protected Function Send(ByVal method As String, ByVal uri As Uri, ByVal body As Byte(), ByVal contenttype As String, ByVal auth As Boolean, ByVal target As Uri,
                                Optional ByVal prepare As Action(Of HttpWebRequest) = Nothing) As HttpWebResponse
            Dim refreshed As Boolean = False
            Do
                Dim req As HttpWebRequest = CreateRequest(method, uri, auth)
                If prepare IsNot Nothing Then prepare(req)
                Try
                    If body IsNot Nothing Then
                        req.ContentType = contenttype
                        req.ContentLength = body.Length
                        Using st As Stream = Http.GetRequestStream(req)
                            st.Write(body, 0, body.Length)
                        End Using
                    End If
                    Return Http.GetResponse(req)
                Catch ex As SimpleWebException
                    If ex.Status = WebExceptionStatus.KeepAliveFailure Then Continue Do
                    If ex.StatusCode = 401 AndAlso auth AndAlso Not refreshed Then
                        refreshed = True
                        Try
                            RenewAccessToken()
                        Catch ex2 As Exception
                            Throw New UnauthorizedException(ex, True)
                        End Try
                        Continue Do
                    End If
                    Throw HttpHelper.MapException(ex, target)
                End Try
            Loop
        End Function

        Protected Function CreateRequest(ByVal method As String, ByVal uri As Uri, ByVal auth As Boolean) As HttpWebRequest
            Dim req As HttpWebRequest = DirectCast(WebRequest.Create(uri), HttpWebRequest)
            req.Method = method
            req.UserAgent = ClientName
            req.Proxy = Proxy
            req.KeepAlive = True
            req.Timeout = ConnectTimeout
            req.ReadWriteTimeout = ReadWriteTimeout
            req.ConnectionGroupName = GroupName
            req.Accept = pAccept
            If auth Then req.Headers(HttpRequestHeader.Authorization) = Authorization
            Dim enc As New List(Of String)
            If Not DontRequestGzip Then enc.Add("gzip")
            If Not DontRequestDeflate Then enc.Add("deflate")
            If Not DontRequestBrotli Then enc.Add("br")
            If enc.Count > 0 Then req.Headers(HttpRequestHeader.AcceptEncoding) = String.Join(", ", enc)
            SyncLock pServicePointList
                If Not pServicePointList.Contains(req.ServicePoint) Then pServicePointList.Add(req.ServicePoint)
            End SyncLock
            Return req
        End Function
    End Class
End Namespace
