Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' The Dropbox HTTP API v2 as an FsBase addressed by "dropbox:" URIs. UserName holds the OAuth2
''' access token that every call sends; the service addresses come from My.Settings.
''' </summary>
Public Class DropBoxFs
    Inherits FsBase

    Public Shared ReadOnly Scheme As String = "dropbox"
    Public Const ClientId As String = "YOUR_APP_KEY"
    Public Const ClientSecret As String = "YOUR_APP_SECRET"

    ''' <summary>
    ''' When True, InnerOpenWrite leaves out the HashWriteStream, so WriteStream_Closed finds none
    ''' and skips the content hash comparison.
    ''' </summary>
    Public DontCheckHash As Boolean
    ''' <summary>
    ''' CreateRequest reads this flag and DontRequestDeflate to build AutomaticDecompression; with
    ''' both set the request asks for no compression. OpenRead always turns decompression off,
    ''' whatever these flags say.
    ''' </summary>
    Public DontRequestGzip As Boolean
    Public DontRequestDeflate As Boolean
    Public DontRequestBrotli As Boolean
    ''' <summary>
    ''' The same proxy goes to FindServicePoint and to each request, so the service points recorded
    ''' for ResetConnection are the ones the requests actually use.
    ''' </summary>
    Public Proxy As IWebProxy = Nothing
    ''' <summary>
    ''' HttpWebRequest timeouts are in milliseconds, so the default of 1000 allows one second per
    ''' read or write.
    ''' </summary>
    Public ReadWriteTimeout As Integer = 1000
    Public ConnectTimeout As Integer = 1000
    ''' <summary>Larger files go up through an upload session in chunks of this many bytes.</summary>
    Public UploadChunkSize As Long = 150 * 1024 * 1024
    ''' <summary>
    ''' CreateRequest adds each service point it touches, without duplicates, so that
    ''' ResetConnection can close this instance's connection group on every host used.
    ''' </summary>
    Private pServicePointList As New List(Of ServicePoint)

    Public Sub New(setting As DropBoxConnectionSetting)
        MyBase.New(setting)
    End Sub

    ''' <summary>
    ''' The flags match the operations that are overridden to work; SetResourceInfo, SetProperties
    ''' and OpenWriteResume throw NotSupportedException, and the lock methods throw
    ''' NotImplementedException.
    ''' </summary>
    Public Overrides ReadOnly Property Ability As FsAbility
        Get
            Return FsAbility.Listing Or FsAbility.Read Or FsAbility.PartialRead Or FsAbility.Write Or FsAbility.OverWriteFile _
                Or FsAbility.Delete Or FsAbility.CreateCollection Or FsAbility.Copy Or FsAbility.Move Or FsAbility.Rename Or FsAbility.IgnoreCase
        End Get
    End Property

    Public Overrides Sub ResetConnection()
        For Each sp As ServicePoint In pServicePointList
            ' Errors are swallowed so that one failing service point does not keep the rest from
            ' being closed; the list is then cleared so later requests register again.
            Try
                sp.CloseConnectionGroup(GroupName)
            Catch ex As Exception
            End Try
        Next
        pServicePointList.Clear()
        MyBase.ResetConnection()
    End Sub

#Region "Sign-in and account"
    Public Shared Function CreateAuthUri() As String
        ' response_type=code asks for an authorization code, which GetAccessToken then trades for
        ' tokens.
        Return My.Settings.AuthorizeUri & "?response_type=code&client_id=" & Uri.EscapeDataString(ClientId)
    End Function

    ''' <summary>Trades an authorization code for {access token, refresh token ("" when none)}.</summary>
    Public Function GetAccessToken(code As String) As String()
        ' The client credentials travel in the form body, so the request needs no Authorization
        ' header.
        Dim body As String = "grant_type=authorization_code&code=" & UriUtil.FormUrlEncode(code) &
            "&client_id=" & UriUtil.FormUrlEncode(ClientId) & "&client_secret=" & UriUtil.FormUrlEncode(ClientSecret)
        Dim target As New Uri(My.Settings.TokenUri)
        Dim answer As JsonObject
        Do
            Dim request As HttpWebRequest = CreateRequest(target, Nothing)
            ' CreateRequest always adds the bearer header built from UserName; it is removed here
            ' because the token endpoint is sent the credentials in the body instead.
            request.Headers.Remove(HttpRequestHeader.Authorization)
            request.ContentType = "application/x-www-form-urlencoded"
            Try
                answer = ParseJson(Send(request, Encoding.ASCII.GetBytes(body)))
                Exit Do
            Catch ex As SimpleWebException
                ' A KeepAliveFailure means a reused connection was dropped, so the loop builds a
                ' fresh request and sends again; an HttpWebRequest cannot be sent twice. Any other
                ' failure is mapped and thrown.
                If ex.Status <> WebExceptionStatus.KeepAliveFailure Then Throw MapError(ex, target, target)
            End Try
        Loop
        ' A missing refresh_token becomes "", while a missing access_token is not defaulted.
        Return {answer("access_token").String, answer("refresh_token").StringWithDefault("")}
    End Function

    ''' <summary>
    ''' The fields are filled from users/get_current_account; orgstring holds the raw JSON text of
    ''' that answer.
    ''' </summary>
    Public Class AccountInfo
        Public account_id As String
        Public display_name As String
        Public email As String
        Public country As String
        Public locale As String
        Public referral_link As String
        Public orgstring As String
    End Class

    Public Function GetAccountInfo() As AccountInfo
        ' The endpoint takes no argument, so the body is the JSON literal null; BaseUri only names
        ' the resource in mapped errors.
        Dim answer As JsonObject = Rpc("users/get_current_account", "null", BaseUri)
        Dim result As New AccountInfo
        result.account_id = answer("account_id").String
        result.display_name = answer("name")("display_name").String
        result.email = answer("email").String
        result.country = answer("country").String
        result.locale = answer("locale").String
        result.referral_link = answer("referral_link").String
        ' Rpc left the text it just parsed in pLastBody, so it must be read here before any other
        ' request replaces it.
        result.orgstring = pLastBody
        Return result
    End Function
#End Region

#Region "Shared links and save_url"
    ''' <summary>settings is the JSON text of the link settings, or Nothing for the defaults.</summary>
    Public Function CreateSharedLink(id As ResourceId, settings As String) As Uri
        ' settings is inserted verbatim, so it must already be valid JSON, e.g.
        ' {"path":"/a/b.txt","settings":{...}}.
        Dim body As String = "{""path"":" & Q(ToPath(id.Uri)) & If(settings Is Nothing, "", ",""settings"":" & settings) & "}"
        Return New Uri(Rpc("sharing/create_shared_link_with_settings", body, id.Uri)("url").String)
    End Function

    Public Function GetSharedLink(id As ResourceId) As Uri
        ' direct_only is sent as true, and only the first link in the answer is used.
        Dim links As List(Of JsonObject) = Rpc("sharing/list_shared_links", "{""path"":" & Q(ToPath(id.Uri)) & ",""direct_only"":true}", id.Uri)("links").Array
        ' A missing or empty links array is reported as the path not being found.
        If links Is Nothing OrElse links.Count = 0 Then Throw New RemoteResourceNotFoundException(id.Uri)
        Return New Uri(links(0)("url").String)
    End Function

    Public Sub DeleteSharedLink(link As Uri)
        ' The link itself stands in as the target when errors are mapped.
        Rpc("sharing/revoke_shared_link", "{""url"":" & Q(link.AbsoluteUri) & "}", link)
    End Sub

    ''' <summary>Has the service fetch source into the file target, waiting for the job to end.</summary>
    Public Sub SaveUrl(target As Uri, source As Uri)
        Dim answer As JsonObject = Rpc("files/save_url", "{""path"":" & Q(ToPath(target)) & ",""url"":" & Q(source.AbsoluteUri) & "}", target)
        ' Only the first answer carries async_job_id; later status answers are checked with this
        ' saved id.
        Dim job As String = answer("async_job_id").StringWithDefault(Nothing)
        Do While answer(".tag").String = "async_job_id" OrElse answer(".tag").String = "in_progress"
            ' Right after the first answer the status is checked without waiting; only an
            ' in_progress answer waits one second before the next poll.
            If answer(".tag").String = "in_progress" Then Threading.Thread.Sleep(1000)
            answer = Rpc("files/save_url/check_job_status", "{""async_job_id"":" & Q(job) & "}", target)
        Loop
        ' Any tag other than complete (for example failed) ends the wait and throws with the raw
        ' body of the last answer.
        If answer(".tag").String <> "complete" Then Throw New CannotProcessRequest(target, pLastBody)
    End Sub
#End Region

#Region "GetInfo/GetEntries"
    Public Overrides Function GetInfo(targeturi As Uri) As ResourceInfo
        ' The root maps to the empty path and is answered locally, without a request, as a
        ' collection of size -1 with Date.MinValue as its time.
        If ToPath(targeturi) = "" Then
            Return New ResourceInfo(New ResourceId(New Uri(ConnectionSetting.TargetUri, "/"), Me), True, -1, Date.MinValue)
        End If
        Return ParseMetadata(Rpc("files/get_metadata", "{""path"":" & Q(ToPath(targeturi)) & "}", targeturi))
    End Function

    ''' <summary>Lists a folder, following the cursor while the answer says has_more.</summary>
    Public Overrides Function GetEntries(id As ResourceId) As ResourceInfo()
        Dim result As New List(Of ResourceInfo)
        ' Only the direct children of the folder are asked for.
        Dim answer As JsonObject = Rpc("files/list_folder", "{""path"":" & Q(ToPath(id.Uri)) & ",""recursive"":false}", id.Uri)
        Do
            For Each m As JsonObject In answer("entries").Array
                ' Entries tagged deleted are skipped, so only files and folders are returned.
                If m(".tag").String <> "deleted" Then result.Add(ParseMetadata(m))
            Next
            If Not answer("has_more").Boolean Then Exit Do
            ' Each continuation call is sent the cursor of the previous answer, and the pages are
            ' appended in order.
            answer = Rpc("files/list_folder/continue", "{""cursor"":" & Q(answer("cursor").String) & "}", id.Uri)
        Loop
        Return result.ToArray
    End Function

    ''' <summary>One metadata object (".tag" file or folder); folders get a trailing slash and size -1.</summary>
    Friend Function ParseMetadata(m As JsonObject) As ResourceInfo
        Dim info As New ResourceInfo
        ' Only the tag folder makes a collection; any other tag is read as a file with size and
        ' client_modified.
        info.IsCollection = m(".tag").String = "folder"
        If info.IsCollection Then
            info.Size = -1
        Else
            info.Size = m("size").Integer
            info.LastModifiedTime = m("client_modified").GetAsDateTime
        End If
        Dim p As String = ""
        ' Each segment of path_display is escaped again, so "/A/b c" becomes "/A/b%20c", and
        ' "/A/b%20c/" for a folder; the result is the inverse of ToPath, and an empty path becomes
        ' "/".
        For Each s As String In m("path_display").String.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
            p &= "/" & Uri.EscapeDataString(s)
        Next
        If info.IsCollection Then p &= "/"
        ' Folders have no content_hash, so their Hash is Nothing; WriteStream_Closed compares
        ' against this hash after an upload.
        info.Id = New ResourceId(New Uri(ConnectionSetting.TargetUri, If(p = "", "/", p)), m("id").StringWithDefault(""), m("content_hash").StringWithDefault(Nothing), Me)
        info.CanCopy = True
        info.CanDelete = True
        info.CanMove = True
        info.CanRename = True
        ' False agrees with SetResourceInfo always throwing NotSupportedException.
        info.CanSetInfo = False
        Return info
    End Function
#End Region

#Region "Operations"
    Public Overrides Function CreateCollection(parentid As ResourceId, name As String) As ReturnedInfo
        Dim target As Uri = UriUtil.CombineName(parentid.Uri, name)
        ' With autorename false, an existing name yields a 409 conflict, which MapError turns into
        ' DestinationAlreadyExistsException; the _v2 answer wraps the entry in "metadata".
        Return ParseMetadata(Rpc("files/create_folder_v2", "{""path"":" & Q(ToPath(target)) & ",""autorename"":false}", target)("metadata"))
    End Function

    Public Overrides Sub Delete(id As ResourceId)
        Rpc("files/delete_v2", "{""path"":" & Q(ToPath(id.Uri)) & "}", id.Uri)
    End Sub

    Public Overrides Function Move(id As ResourceId, newparentid As ResourceId, newname As String, overwrite As Boolean) As ReturnedInfo
        Return Relocate("files/move_v2", id, newparentid, newname, overwrite)
    End Function

    Public Overrides Function Copy(id As ResourceId, newparentid As ResourceId, newname As String, overwrite As Boolean) As ReturnedInfo
        Return Relocate("files/copy_v2", id, newparentid, newname, overwrite)
    End Function

    ''' <summary>
    ''' Without a new parent the entry stays in its folder; without a new name it keeps its own.
    ''' The API cannot replace an existing destination.
    ''' </summary>
    Private Function Relocate(endpoint As String, id As ResourceId, newparentid As ResourceId, newname As String, overwrite As Boolean) As ReturnedInfo
        ' This check comes before any request, so a call asking to overwrite never reaches the
        ' service.
        If overwrite Then Throw New NotSupportedException("cannot overwrite")
        Dim parent As Uri = If(newparentid Is Nothing, UriUtil.GetParent(id.Uri), newparentid.Uri)
        ' For example, moving dropbox:/a/x.txt with no new parent and newname "y.txt" sends
        ' from_path "/a/x.txt" and a to_path that is the same folder combined with "y.txt".
        Dim dest As Uri = UriUtil.CombineName(parent, If(newname, UriUtil.GetLastName(id.Uri)))
        Dim body As String = "{""from_path"":" & Q(ToPath(id.Uri)) & ",""to_path"":" & Q(ToPath(dest)) & ",""autorename"":false}"
        ' dest is passed on so that a conflict names the destination, while a not-found error
        ' still names the source.
        Return ParseMetadata(Rpc(endpoint, body, id.Uri, dest)("metadata"))
    End Function

    Public Overrides Function SetResourceInfo(info As ResourceInfo, original As ResourceInfo) As ReturnedInfo
        Throw New NotSupportedException
    End Function

    Public Overrides Function SetProperties(id As ResourceId, prop As ResourceProperties) As ReturnedInfo
        Throw New NotSupportedException
    End Function

    ''' <summary>Downloads the file; start and length come back as the range actually sent.</summary>
    Public Overrides Function OpenRead(id As ResourceId, ByRef start As Long, ByRef length As Long) As Stream
        Dim response As HttpWebResponse
        ' Start 0 with length -1 asks for the whole file without a Range header; any other pair
        ' sends a range.
        Dim ranged As Boolean = start > 0 OrElse length >= 0
        Do
            ' The download endpoint takes its argument in the Dropbox-API-Arg header, so the POST
            ' body is empty.
            Dim request As HttpWebRequest = CreateRequest(New Uri(My.Settings.ContentUri & "files/download"), "{""path"":" & Q(ToPath(id.Uri)) & "}")
            ' With decompression off, the range offsets and Content-Length count stored bytes,
            ' which keeps PartialStream's length correct.
            request.AutomaticDecompression = DecompressionMethods.None
            request.ContentLength = 0
            If ranged Then
                ' A negative length gives an open-ended range from start; start 100 with length 50
                ' asks for bytes 100 to 149.
                If length < 0 Then request.AddRange(start) Else request.AddRange(start, start + length - 1)
            End If
            Try
                LogRequest(request)
                response = GetResponse(request)
                Exit Do
            Catch ex As SimpleWebException
                If ex.Status <> WebExceptionStatus.KeepAliveFailure Then Throw MapError(ex, id.Uri, id.Uri)
            End Try
        Loop
        Try
            Dim range As String = response.Headers(HttpResponseHeader.ContentRange)
            ' A Content-Range on a ranged request updates start and length to the range the server
            ' sent.
            If range IsNot Nothing AndAlso ranged Then
                ParseContentRange(range, start, length, True)
            ElseIf range Is Nothing AndAlso response.StatusCode <> HttpStatusCode.PartialContent Then
                start = 0
                length = response.ContentLength
            Else
                ' Reached when a Content-Range comes back for an unranged request, or when a 206
                ' comes without one.
                Throw New InvalidRangeException("unexpected Content-Range")
            End If
        Catch
            ' The response is closed on any failure here so the connection is not left held, and
            ' the exception is rethrown unchanged.
            response.Close()
            Throw
        End Try
        ' The returned stream is limited to length bytes of the response.
        Return New PartialStream(response.GetResponseStream, length)
    End Function

    Public Overrides Function OpenWrite(parentid As ResourceId, name As String, length As Long, prop As ResourceProperties) As Stream
        ' Mode add, sent with autorename false, makes an existing file a conflict error rather
        ' than a replacement.
        Return InnerOpenWrite(UriUtil.CombineName(parentid.Uri, name), "add", length)
    End Function

    Public Overrides Function OpenWriteOver(id As ResourceId, length As Long) As Stream
        Return InnerOpenWrite(id.Uri, "overwrite", length)
    End Function

    Public Overrides Function OpenWriteResume(id As ResourceId, ByRef start As Long, ByRef length As Long) As Stream
        Throw New NotSupportedException
    End Function

    Public Overrides Function CloseWrite(st As Stream) As ReturnedInfo
        ' Closing raises CloseEvent, handled by WriteStream_Closed, which finishes the upload and
        ' sets Result; that is why Result is read only after Close.
        st.Close()
        Return DirectCast(DirectCast(st, CloseNotifyStream).Tag, UploadState).Result
    End Function

    ''' <summary>
    ''' One instance is shared by every request of a single upload; Request is always the request
    ''' whose body is being written now.
    ''' </summary>
    Private Class UploadState
        Public Request As HttpWebRequest
        Public Target As Uri
        Public Commit As String
        Public SessionId As String
        Public Length As Long
        Public Result As ResourceInfo
    End Class

    ''' <summary>
    ''' Up to UploadChunkSize bytes go in one files/upload; more go through upload_session
    ''' start, append_v2 for each further full chunk, and finish with the last one.
    ''' </summary>
    Private Function InnerOpenWrite(target As Uri, mode As String, length As Long) As Stream
        ' The length must be known in advance because every request sets ContentLength and streams
        ' without buffering.
        If length < 0 Then Throw New ArgumentOutOfRangeException("length")
        ' Commit is the Dropbox-API-Arg of a single files/upload, or the commit part of
        ' upload_session/finish.
        Dim state As New UploadState With {.Target = target, .Length = length,
            .Commit = "{""path"":" & Q(ToPath(target)) & ",""mode"":""" & mode & """,""autorename"":false,""mute"":false}"}
        Dim inner As Stream
        ' With the 150 MiB default, 100 MiB goes in one files/upload, while 400 MiB goes as start
        ' with 150 MiB, append_v2 with 150 MiB, then finish with the last 100 MiB.
        If length <= UploadChunkSize Then
            inner = OpenUploadRequest(state, "files/upload", state.Commit, length)
        Else
            Dim chunked As New ChunkedStream(OpenUploadRequest(state, "files/upload_session/start", "{""close"":false}", UploadChunkSize), UploadChunkSize, length)
            chunked.Tag = state
            AddHandler chunked.ChunkFinishedEvent, AddressOf Chunk_Finished
            inner = chunked
        End If
        ' The hash wraps the chunking stream, so it sees every byte in write order across all
        ' requests.
        If Not DontCheckHash Then inner = New HashWriteStream(New DropBoxContentHash, inner)
        ' The close-notifying stream is outermost, so closing what the caller holds ends the whole
        ' chain and triggers the final answer check.
        Dim cns As New CloseNotifyStream(inner)
        cns.Tag = state
        AddHandler cns.CloseEvent, AddressOf WriteStream_Closed
        Return cns
    End Function

    Private Function OpenUploadRequest(state As UploadState, endpoint As String, arg As String, count As Long) As Stream
        Do
            Dim request As HttpWebRequest = CreateRequest(New Uri(My.Settings.ContentUri & endpoint), arg)
            request.ContentType = "application/octet-stream"
            request.ContentLength = count
            ' Without write buffering the body goes straight to the network, so exactly count
            ' bytes must be written.
            request.AllowWriteStreamBuffering = False
            request.KeepAlive = False
            Try
                ' The request is stored before its stream is opened so that FinishUploadRequest
                ' later reads the answer of this same request.
                state.Request = request
                Return GetRequestStream(request)
            Catch ex As SimpleWebException
                ' Retrying is only possible here, while the request stream is being opened and
                ' before any data is written.
                If ex.Status <> WebExceptionStatus.KeepAliveFailure Then Throw MapError(ex, state.Target, state.Target)
            End Try
        Loop
    End Function

    Private Function FinishUploadRequest(state As UploadState) As String
        Try
            Using response As HttpWebResponse = GetResponse(state.Request)
                ' The body also ends up in pLastBody through GetResponseBody.
                Return GetResponseBody(response)
            End Using
        Catch ex As SimpleWebException
            Throw MapError(ex, state.Target, state.Target)
        End Try
    End Function

    Private Sub Chunk_Finished(sender As Object, e As EventArgs)
        Dim chunked As ChunkedStream = DirectCast(sender, ChunkedStream)
        Dim state As UploadState = DirectCast(chunked.Tag, UploadState)
        ' The answer to the chunk just written must be read before the next request is opened on
        ' the shared state.
        Dim answer As String = FinishUploadRequest(state)
        ' Only the first answer, from upload_session/start, carries session_id; append_v2 answers
        ' are not parsed.
        If state.SessionId Is Nothing Then state.SessionId = ParseJson(answer)("session_id").String
        ' The offset is the number of bytes sent so far, e.g. 157286400 after the first 150 MiB
        ' chunk.
        Dim cursor As String = "{""session_id"":" & Q(state.SessionId) & ",""offset"":" & chunked.Position.ToString & "}"
        Dim rest As Long = state.Length - chunked.Position
        ' For 300 MiB in 150 MiB chunks, 150 MiB remain after the first chunk, which is not more
        ' than ChunkSize, so the second request is finish.
        If rest > chunked.ChunkSize Then
            chunked.SetStream(OpenUploadRequest(state, "files/upload_session/append_v2", "{""cursor"":" & cursor & ",""close"":false}", chunked.ChunkSize))
        Else
            chunked.SetStream(OpenUploadRequest(state, "files/upload_session/finish", "{""cursor"":" & cursor & ",""commit"":" & state.Commit & "}", rest))
        End If
    End Sub

    ''' <summary>Reads the answer of files/upload or upload_session/finish and checks the content hash.</summary>
    Private Sub WriteStream_Closed(sender As Object, e As EventArgs)
        Dim cns As CloseNotifyStream = DirectCast(sender, CloseNotifyStream)
        Dim state As UploadState = DirectCast(cns.Tag, UploadState)
        ' Both files/upload and upload_session/finish answer with the file's metadata object
        ' itself, so it is parsed directly.
        state.Result = ParseMetadata(ParseJson(FinishUploadRequest(state)))
        ' BaseStream is a HashWriteStream only when DontCheckHash was False when the stream was
        ' opened.
        Dim hw As HashWriteStream = TryCast(cns.BaseStream, HashWriteStream)
        If hw IsNot Nothing AndAlso state.Result.Id.Hash IsNot Nothing Then
            Dim hash As String = ""
            For Each b As Byte In hw.Hash
                ' Each byte becomes two lowercase hex digits, and the server's hash is lowercased
                ' before the two are compared.
                hash &= b.ToString("x2")
            Next
            ' Result is already set when this throws, but CloseWrite then does not return it.
            If hash <> state.Result.Id.Hash.ToLowerInvariant Then Throw New HashMismatchException
        End If
    End Sub

    Public Overrides Function GetLock(id As ResourceId, owner As String, timeoutseconds As Integer, scope As LockScope) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub ReleaseLock(id As ResourceId, locktoken As String)
        Throw New NotImplementedException()
    End Sub
#End Region

#Region "HTTP"
    ''' <summary>
    ''' Holds the body of the last response read by GetResponseBody; each new response replaces it.
    ''' </summary>
    Private pLastBody As String

    ''' <summary>e.g. dropbox:/a/b%20c/ gives "/a/b c"; the root gives "".</summary>
    Private Shared Function ToPath(target As Uri) As String
        ' Segments are unescaped into plain text, and Q escapes them again for JSON.
        Dim p As String = ""
        For Each s As String In target.AbsolutePath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
            p &= "/" & Uri.UnescapeDataString(s)
        Next
        Return p
    End Function

    Private Shared Function Q(s As String) As String
        ' The result is placed into JSON bodies without added quotes, so it supplies the
        ' surrounding quotes itself.
        Return JsonObject.EscapeStringAscii(s)
    End Function

    Private Function ParseJson(s As String) As JsonObject
        Try
            Return JsonObject.ReadJson(s)
        Catch ex As Exception
            ' Any parse failure becomes one exception type that carries the raw text.
            Throw New InvalidServerResponseException("cannot parse json object", s)
        End Try
    End Function

    ''' <summary>POSTs a JSON body to an RPC endpoint on the API host and parses the answer.</summary>
    Private Function Rpc(endpoint As String, body As String, target As Uri, Optional dest As Uri = Nothing) As JsonObject
        ' The body is encoded once and the same bytes are sent again on each retry.
        Dim data As Byte() = Encoding.UTF8.GetBytes(body)
        Do
            ' The endpoint is appended as text, so ApiUri must end with a slash.
            Dim request As HttpWebRequest = CreateRequest(New Uri(My.Settings.ApiUri & endpoint), Nothing)
            request.ContentType = "application/json"
            Try
                Return ParseJson(Send(request, data))
            Catch ex As SimpleWebException
                ' Without dest, conflicts are reported against target.
                If ex.Status <> WebExceptionStatus.KeepAliveFailure Then Throw MapError(ex, target, If(dest, target))
            End Try
        Loop
    End Function

    ''' <summary>
    ''' 401 asks for a new sign-in; a 409 names the fault in error_summary ("path/not_found/...",
    ''' "to/conflict/...", "shared_link_already_exists/...").
    ''' </summary>
    Private Function MapError(ex As SimpleWebException, target As Uri, dest As Uri) As Exception
        Dim summary As String = If(ex.ResponseBody, "")
        ' A trust failure is reported as a certificate error only if the connection setting
        ' recorded a policy error.
        If ex.Status = WebExceptionStatus.TrustFailure AndAlso ConnectionSetting.LastCertError <> SslPolicyErrors.None Then
            Return New RemoteCertificateErrorException(ex, ConnectionSetting.LastCertError)
        ElseIf ex.StatusCode = 401 Then
            Return New UnauthorizedException(ex, True)
        ElseIf ex.StatusCode = 404 OrElse (ex.StatusCode = 409 AndAlso summary.Contains("not_found")) Then
            Return New RemoteResourceNotFoundException(target, ex)
        ElseIf ex.StatusCode = 409 AndAlso (summary.Contains("conflict") OrElse summary.Contains("already_exists")) Then
            Return New DestinationAlreadyExistsException(dest, ex.ResponseBody, ex)
        ElseIf ex.StatusCode = 416 Then
            Return New InvalidRangeException(ex)
        End If
        ' Other failures are returned unchanged, for the caller to throw.
        Return ex
    End Function

    ''' <summary>A POST to target with the bearer token; arg goes in the Dropbox-API-Arg header.</summary>
    Private Function CreateRequest(target As Uri, arg As String) As HttpWebRequest
        ' Looking up the service point with the request's proxy makes it the one that carries this
        ' connection group.
        Dim sp As ServicePoint = ServicePointManager.FindServicePoint(target, Proxy)
        If Not pServicePointList.Contains(sp) Then pServicePointList.Add(sp)
        Dim request As HttpWebRequest = DirectCast(WebRequest.Create(target), HttpWebRequest)
        request.Method = "POST"
        request.UserAgent = ClientName
        request.Proxy = Proxy
        request.KeepAlive = True
        request.Timeout = ConnectTimeout
        request.ReadWriteTimeout = ReadWriteTimeout
        request.ConnectionGroupName = GroupName
        request.Accept = "application/json, */*"
        ' With neither flag set the request accepts both GZip and Deflate.
        request.AutomaticDecompression = If(DontRequestGzip, DecompressionMethods.None, DecompressionMethods.GZip) Or If(DontRequestDeflate, DecompressionMethods.None, DecompressionMethods.Deflate)
        ' UserName holds the access token, not an account name.
        request.Headers.Add(HttpRequestHeader.Authorization, "Bearer " & UserName)
        If arg IsNot Nothing Then request.Headers.Add("Dropbox-API-Arg", arg)
        Return request
    End Function

    Private Function Send(request As HttpWebRequest, data As Byte()) As String
        ' ContentLength must be set before GetRequestStream opens the body.
        request.ContentLength = data.Length
        Using st As Stream = GetRequestStream(request)
            st.Write(data, 0, data.Length)
        End Using
        Using response As HttpWebResponse = GetResponse(request)
            Return GetResponseBody(response)
        End Using
    End Function

    Private Function GetResponseBody(response As HttpWebResponse) As String
        ' The answer is always decoded as UTF-8, whatever charset the response declares.
        Using sr As New StreamReader(response.GetResponseStream, Encoding.UTF8)
            pLastBody = sr.ReadToEnd
        End Using
        ' Only the body length is logged, not its content.
        OnLogMessage("<  [MESSAGEBODY LENGTH:" & pLastBody.Length.ToString & "]")
        Return pLastBody
    End Function

    Private Sub LogRequest(request As HttpWebRequest)
        Dim lmsg As String = "Request To " & request.RequestUri.Authority & vbCrLf & "> " & request.Method & " " & request.RequestUri.PathAndQuery
        For Each key As String In request.Headers.Keys
            ' The Authorization value is masked in the log so the token is not written out.
            lmsg &= vbCrLf & "> " & key & ": " & If(key.ToLowerInvariant = "authorization", "Bearer *****", request.Headers(key))
        Next
        OnLogMessage(lmsg)
    End Sub

    Private Function GetRequestStream(request As HttpWebRequest) As Stream
        LogRequest(request)
        Try
            Return request.GetRequestStream
        Catch ex As WebException
            ' Every WebException from here and from GetResponse becomes a SimpleWebException,
            ' which the retry loops and MapError look at.
            Throw ToSimple(ex)
        End Try
    End Function

    Private Function GetResponse(request As HttpWebRequest) As HttpWebResponse
        Try
            Dim response As HttpWebResponse = DirectCast(request.GetResponse, HttpWebResponse)
            ' The status line is logged only for successful responses; failures are logged in
            ' ToSimple.
            OnLogMessage("<HTTP/" & response.ProtocolVersion.ToString & " " & CInt(response.StatusCode).ToString & " " & response.StatusDescription)
            Return response
        Catch ex As WebException
            Throw ToSimple(ex)
        End Try
    End Function

    Private Function ToSimple(ex As WebException) As SimpleWebException
        Dim body As String = Nothing
        If ex.Response IsNot Nothing Then
            Try
                ' The error body is kept for MapError's error_summary checks; if it cannot be
                ' read, body stays Nothing.
                Using sr As New StreamReader(ex.Response.GetResponseStream)
                    body = sr.ReadToEnd
                End Using
            Catch ex2 As Exception
            End Try
        End If
        OnLogMessage(ex.ToString & vbCrLf & "< " & body)
        Dim result As New SimpleWebException(ex, body)
        ' The failed response is closed after its body is read so its connection is released.
        If ex.Response IsNot Nothing Then ex.Response.Close()
        Return result
    End Function
#End Region

End Class

''' <summary>Dropbox's content_hash: SHA-256 over the SHA-256 digests of each 4 MiB block.</summary>
Friend Class DropBoxContentHash
    Inherits HashAlgorithm

    ''' <summary>
    ''' 4 MiB, i.e. 4194304 bytes per block.
    ''' </summary>
    Private Const BlockSize As Integer = 4 * 1024 * 1024
    Private pBlock As SHA256 = SHA256.Create
    Private pTotal As SHA256 = SHA256.Create
    ''' <summary>
    ''' Number of bytes already fed into the current block; EndBlock resets it to 0.
    ''' </summary>
    Private pInBlock As Integer

    ''' <summary>
    ''' Both digests and the block count are reset so the instance can hash a new stream.
    ''' </summary>
    Public Overrides Sub Initialize()
        pBlock.Initialize()
        pTotal.Initialize()
        pInBlock = 0
    End Sub

    Protected Overrides Sub HashCore(array() As Byte, ibStart As Integer, cbSize As Integer)
        Do While cbSize > 0
            ' A write never crosses a block boundary: with 4194000 bytes in the block and 1000 new
            ' ones, 304 bytes close the block and 696 start the next.
            Dim n As Integer = Math.Min(cbSize, BlockSize - pInBlock)
            pBlock.TransformBlock(array, ibStart, n, Nothing, 0)
            pInBlock += n
            ibStart += n
            cbSize -= n
            If pInBlock = BlockSize Then EndBlock()
        Loop
    End Sub

    Private Sub EndBlock()
        ' The finished block's 32-byte SHA-256 digest is fed into the total, and a fresh block
        ' starts.
        pBlock.TransformFinalBlock(New Byte() {}, 0, 0)
        pTotal.TransformBlock(pBlock.Hash, 0, pBlock.Hash.Length, Nothing, 0)
        pBlock.Initialize()
        pInBlock = 0
    End Sub

    Protected Overrides Function HashFinal() As Byte()
        ' A partial last block still counts; empty input adds no block, so the result is the
        ' SHA-256 of nothing.
        If pInBlock > 0 Then EndBlock()
        pTotal.TransformFinalBlock(New Byte() {}, 0, 0)
        Return pTotal.Hash
    End Function
End Class
