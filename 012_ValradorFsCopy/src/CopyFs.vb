' Adapts a remote storage REST API to the FsBase file-system model, mapping "copy:" URIs onto
' paths under the API's files and meta endpoints. CreateRequest builds every request: it signs it
' with OAuth 1.0 HMAC-SHA1 and puts all parameters in the query string. GetResponse or
' GetRequestStream then sends it, adding a connect timeout and header logging and turning any
' WebException into a SimpleWebException that carries the error body. Each operation retries on
' keep-alive failure and maps 401, 404 and certificate failures to domain exceptions. InnerParse
' turns a listing response into ResourceInfo objects with the target first; uploads are multipart
' POSTs whose response is read when the returned stream closes and is then collected by
' CloseWrite.
Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Security
Imports System.Text
Imports System.Reflection
Imports System.Globalization
Imports System.Net.Sockets
Imports System.Runtime.Serialization

''' <summary>
''' Proxy, the timeouts, the registered service points and the reflected header field are shared by
''' every request this instance makes. UserName and Password from the base class are passed to
''' CreateRequest as the OAuth access token and token secret.
''' </summary>
Public Class CopyFs
    Inherits FsBase

    ''' <summary>
    ''' CheckUri accepts only URIs with this scheme, and PathToUri builds every returned id with it,
    ''' for example copy:/docs/a.txt.
    ''' </summary>
    Public Shared ReadOnly Scheme As String = "copy"

    ''' <summary>
    ''' ClientName becomes the "Product/major.minor.build" string computed once by the shared
    ''' constructor, and it is sent as the User-Agent of every request.
    ''' </summary>
    Public Sub New(setting As CopyConnectionSetting)
        MyBase.New(setting)
        ClientName = pDefClientName
    End Sub

    ''' <summary>
    ''' Copy is removed with And Not, so it stays off even if AdvancedFs contains that flag; the
    ''' Copy method below throws in any case.
    ''' </summary>
    Public Overrides ReadOnly Property Ability As FsAbility
        Get
            ' What the REST API serves: no copy, no time or property setting, no partial write, no locks.
            Return (FsAbility.AdvancedFs Or FsAbility.PartialRead) And Not FsAbility.Copy
        End Get
    End Property

    ''' <summary>
    ''' Closes this instance's connection group on each service point that CreateRequest registered,
    ''' then on the API and authorize endpoints. Errors from any single service point are swallowed
    ''' so that the base reset still runs.
    ''' </summary>
    Public Overrides Sub ResetConnection()
        Dim allsuccess As Boolean = True
        For Each sp As ServicePoint In pServicePointList
            Try
                allsuccess = allsuccess And sp.CloseConnectionGroup(GroupName)
            Catch ex As Exception
            End Try
        Next
        ' Once the list is empty, the next CreateRequest treats each endpoint as new again and
        ' reapplies the connection limit of 1 and the Expect100Continue choice.
        pServicePointList.Clear()
        Try
            allsuccess = ServicePointManager.FindServicePoint(ApiUriBase, Proxy).CloseConnectionGroup(GroupName)
            allsuccess = allsuccess And ServicePointManager.FindServicePoint(OAuthAuthEndPoint, Proxy).CloseConnectionGroup(GroupName)
        Catch ex2 As Exception
        End Try
        MyBase.ResetConnection()
    End Sub

    ''' <summary>
    ''' ConsumerKey is sent as oauth_consumer_key on every request; ConsumerSecret, OAuth-encoded,
    ''' is the first half of the HMAC-SHA1 signing key.
    ''' </summary>
    Public Const ConsumerKey As String = "YOUR_CONSUMER_KEY"
    Public Const ConsumerSecret As String = "YOUR_CONSUMER_SECRET"
    ''' <summary>
    ''' These endpoints are read from application settings once, when the type is initialised, so a
    ''' changed setting takes effect only after restart.
    ''' </summary>
    Public Shared ReadOnly OAuthEndPoint_Request As String = My.Settings.RequestTokenUri
    Public Shared ReadOnly OAuthEndPoint_Access As String = My.Settings.AccessTokenUri
    Public Shared ReadOnly OAuthAuthEndPoint As String = My.Settings.AuthorizeUri
    Public Shared ReadOnly ApiUriBase As String = My.Settings.ApiUri
    ''' <summary>
    ''' Set once by the shared constructor and copied into ClientName by each instance constructor.
    ''' </summary>
    Private Shared pDefClientName As String
    Shared Sub New()
        Dim asm As Assembly = Assembly.GetExecutingAssembly
        Dim asmprod As String = DirectCast(asm.GetCustomAttributes(GetType(AssemblyProductAttribute), False)(0), AssemblyProductAttribute).Product
        Dim asmver As String = asm.GetName.Version.ToString(3)
        pDefClientName = asmprod & "/" & asmver

        ' Caches the non-public m_InnerCollection field of WebHeaderCollection. InnerOpenRead uses
        ' it to insert a Range header, which HttpWebRequest's Headers.Add rejects as a restricted
        ' header.
        WebHeader_InnerCollectionInfo = GetType(WebHeaderCollection).GetField("m_InnerCollection", BindingFlags.Instance Or BindingFlags.NonPublic)

        ' The boundary is fixed for the life of the process and shared by every upload built in
        ' InnerOpenWrite.
        Boundary = CreateBoundary(1234)
    End Sub

    ''' <summary>
    ''' Performs one step of the OAuth 1.0 handshake and returns {token, secret}. With verifier
    ''' Nothing it posts to the request-token endpoint with a callback, normally with token and
    ''' secret Nothing. With a verifier it posts to the access-token endpoint and signs with the
    ''' request token and secret. Either missing key comes back as an empty string.
    ''' </summary>
    Public Function GetTokenSecret(token As String, secret As String, verifier As String) As String()
        Dim accesstoken As String = ""
        Dim accesstokensecret As String = ""
        Dim orgstring As String
        Dim params As New List(Of String)
        Dim reqauthtarget As Uri
        If verifier Is Nothing Then
            reqauthtarget = New Uri(OAuthEndPoint_Request)
            ' The callback parameter is signed like any other parameter, because CreateRequest
            ' includes caller parameters in the signature base string.
            params.Add("oauth_callback=https://oauth-callback.example/oauth.html")
        Else
            reqauthtarget = New Uri(OAuthEndPoint_Access)
            params.Add("oauth_verifier=" & verifier)
        End If
        Dim reqauthreq As HttpWebRequest
        ' Each pass builds a freshly signed request with a new timestamp and nonce, because an
        ' HttpWebRequest cannot be sent twice. The loop repeats only while the pooled connection
        ' fails with KeepAliveFailure.
        Do
            reqauthreq = CreateRequest("POST", reqauthtarget, params.ToArray, token, secret)
            reqauthreq.UserAgent = ClientName
            reqauthreq.Proxy = Proxy
            reqauthreq.KeepAlive = True
            reqauthreq.ReadWriteTimeout = ReadWriteTimeout
            reqauthreq.Accept = "application/json, */*"
            reqauthreq.ConnectionGroupName = GroupName
            ' Mono sends no Content-Length for a bodiless POST unless it is set (.NET sends 0).
            reqauthreq.ContentLength = 0
            Try
                ' Passing True makes GetResponse log the request line and headers; GetResponseBody
                ' closes the response after reading it.
                Using resauth As HttpWebResponse = GetResponse(reqauthreq, True)
                    orgstring = GetResponseBody(resauth)
                End Using
                Exit Do
            Catch ex As SimpleWebException
                If ex.Status = WebExceptionStatus.KeepAliveFailure Then
                    Continue Do
                ElseIf ex.Status = WebExceptionStatus.TrustFailure Then
                    ' LastCertError holds the SSL policy errors recorded during certificate
                    ' validation; when any are set they are reported in a dedicated exception,
                    ' otherwise the trust failure is rethrown unchanged.
                    If ConnectionSetting.LastCertError <> SslPolicyErrors.None Then
                        Throw New RemoteCertificateErrorException(ex, ConnectionSetting.LastCertError)
                    Else
                        Throw
                    End If
                ElseIf ex.StatusCode = 401 Then
                    ' The flag tells UnauthorizedException whether a token was supplied, which
                    ' separates a rejected consumer key from a rejected user token.
                    Throw New UnauthorizedException(ex, token IsNot Nothing)
                ElseIf ex.StatusCode = 404 Then
                    Throw New RemoteResourceNotFoundException(reqauthtarget, ex)
                Else
                    Throw
                End If
            End Try
        Loop
        ' The body is form-encoded, for example
        ' "oauth_token=ab&oauth_token_secret=cd&oauth_callback_confirmed=true" yields {"ab",
        ' "cd"}. "oauth_token=" cannot match inside "oauth_token_secret=" because an underscore
        ' follows "oauth_token" there. Values are taken as they are, without URL-decoding.
        Dim paramarr() As String = orgstring.Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim index As Integer
        For i As Integer = 0 To paramarr.Length - 1
            index = paramarr(i).IndexOf("oauth_token=")
            If index >= 0 Then
                accesstoken = paramarr(i).Substring(index + "oauth_token=".Length)
            End If
            index = paramarr(i).IndexOf("oauth_token_secret=")
            If index >= 0 Then
                accesstokensecret = paramarr(i).Substring(index + "oauth_token_secret=".Length)
            End If
        Next
        Return {accesstoken, accesstokensecret}
    End Function


    ''' <summary>
    ''' Holds the fields read from the user endpoint's JSON; orgstring keeps the raw body for
    ''' callers that need other members.
    ''' </summary>
    Public Class AccountInfo
        Public id As String
        Public first_name As String
        Public last_name As String
        Public email As String
        Public storage_used As Long
        Public storage_quota As Long
        Public storage_saved As Long
        Public orgstring As String
    End Class

    ''' <summary>
    ''' Sends a signed GET to the user endpoint with the stored access token, using the same retry
    ''' loop and error mapping as the listing calls. It then copies the identity fields and the
    ''' three storage counters out of the JSON.
    ''' </summary>
    Public Function GetAccountInfo() As AccountInfo
        Dim serializer As JsonObject
        Dim reqauthtarget As New Uri(ApiUriBase & "user")
        Dim reqauthreq As HttpWebRequest
        Dim orgstring As String
        Do
            reqauthreq = CreateRequest("GET", reqauthtarget, {}, UserName, Password)
            Try
                Using resauth As HttpWebResponse = GetResponse(reqauthreq, True)
                    orgstring = GetResponseBody(resauth)
                End Using
                Exit Do
            Catch ex As SimpleWebException
                If ex.Status = WebExceptionStatus.KeepAliveFailure Then
                    Continue Do
                ElseIf ex.Status = WebExceptionStatus.TrustFailure Then
                    If ConnectionSetting.LastCertError <> SslPolicyErrors.None Then
                        Throw New RemoteCertificateErrorException(ex, ConnectionSetting.LastCertError)
                    Else
                        Throw
                    End If
                ElseIf ex.StatusCode = 401 Then
                    Throw New UnauthorizedException(ex, True)
                ElseIf ex.StatusCode = 404 Then
                    Throw New RemoteResourceNotFoundException(reqauthtarget, ex)
                Else
                    Throw
                End If
            End Try
        Loop
        Dim result As New AccountInfo
        result.orgstring = orgstring
        Try
            ' Any parse failure is reported as an invalid server response, and the parser's own
            ' exception is not passed on.
            serializer = JsonObject.ReadJson(orgstring)
        Catch ex As Exception
            Throw New InvalidServerResponseException("cannot parse json object")
        End Try
        result.id = serializer("id").String
        result.first_name = serializer("first_name").String
        result.last_name = serializer("last_name").String
        result.email = serializer("email").String
        ' The storage counters sit in a nested "storage" object; each is read as an integer and
        ' widened into the Long fields.
        result.storage_used = serializer("storage")("used").Integer
        result.storage_quota = serializer("storage")("quota").Integer
        result.storage_saved = serializer("storage")("saved").Integer
        Return result
    End Function

    ''' <summary>
    ''' Fails before any network call when no token secret is held, then validates the URI. Element
    ''' 0 of InnerGetEntries is always the target itself, because InnerParse adds it first and an
    ''' empty result throws.
    ''' </summary>
    Public Overrides Function GetInfo(targeturi As System.Uri) As ResourceInfo
        ' In Visual Basic string comparison Nothing equals "", so this check also catches a secret
        ' that was never set.
        If Password = "" Then
            Throw New UnauthorizedException(Nothing, True)
        End If
        CheckUri(targeturi)
        Return InnerGetEntries(targeturi, False)(0)
    End Function

    ''' <summary>
    ''' Unlike the Uri overload, this one does not run CheckUri on the id's URI.
    ''' </summary>
    Public Overrides Function GetInfo(id As ResourceId) As ResourceInfo
        If Password = "" Then
            Throw New UnauthorizedException(Nothing, True)
        End If
        Return InnerGetEntries(id.Uri, False)(0)
    End Function

    ''' <summary>
    ''' The child URI comes from CombineName, so a single meta request fetches the child directly
    ''' without listing the parent.
    ''' </summary>
    Public Overrides Function GetInfo(parentid As ResourceId, name As String) As ResourceInfo
        If Password = "" Then
            Throw New UnauthorizedException(Nothing, True)
        End If
        Return InnerGetEntries(UriUtil.CombineName(parentid.Uri, name), False)(0)
    End Function

    ''' <summary>
    ''' Fetches the parent folder's metadata by stripping the last segment from the id's URI.
    ''' </summary>
    Public Overrides Function GetParentInfo(id As ResourceId) As ResourceInfo
        If Password = "" Then
            Throw New UnauthorizedException(Nothing, True)
        End If
        Return InnerGetEntries(UriUtil.GetParent(id.Uri), False)(0)
    End Function

    ''' <summary>
    ''' Drops element 0, which is the folder itself, and returns only the children. For example 4
    ''' results give 3 entries copied from indices 1 to 3. A lone result gives Dim entries(-1),
    ''' which is an empty array.
    ''' </summary>
    Public Overrides Function GetEntries(id As ResourceId) As ResourceInfo()
        If Password = "" Then
            Throw New UnauthorizedException(Nothing, True)
        End If
        Dim result() As ResourceInfo
        result = InnerGetEntries(id.Uri, True)
        Dim entries(result.Length - 2) As ResourceInfo
        Array.Copy(result, 1, entries, 0, result.Length - 1)
        Return entries
    End Function

    ''' <summary>
    ''' Returns the target at index 0 followed by its children, all from one request.
    ''' </summary>
    Public Overrides Function GetInfoAndEntries(targeturi As System.Uri) As ResourceInfo()
        If Password = "" Then
            Throw New UnauthorizedException(Nothing, True)
        End If
        CheckUri(targeturi)
        Return InnerGetEntries(targeturi, True)
    End Function

    Public Overrides Function GetInfoAndEntries(id As ResourceId) As ResourceInfo()
        If Password = "" Then
            Throw New UnauthorizedException(Nothing, True)
        End If
        Return InnerGetEntries(id.Uri, True)
    End Function

    ''' <summary>
    ''' Lists the parent of the given child, with the parent at index 0.
    ''' </summary>
    Public Overrides Function GetParentInfoAndEntries(childid As ResourceId) As ResourceInfo()
        If Password = "" Then
            Throw New UnauthorizedException(Nothing, True)
        End If
        Return InnerGetEntries(UriUtil.GetParent(childid.Uri), True)
    End Function

    ''' <summary>
    ''' Fetches metadata from "meta/copy" plus the escaped local path. For example
    ''' copy:/My%20Docs/a%28b%29 becomes .../meta/copy/My%20Docs/a%28b%29, and the root copy:/
    ''' becomes .../meta/copy because EscapeLocalPath returns "". A 404 or an empty parse result is
    ''' reported as a missing resource at the target URI.
    ''' </summary>
    Private Function InnerGetEntries(target As Uri, listing As Boolean) As ResourceInfo()
        Dim reqlsturi As New Uri(ApiUriBase & "meta/copy" & EscapeLocalPath(target))
        Dim request As HttpWebRequest
        Dim reqlst As String
        Do
            request = CreateRequest("GET", reqlsturi, {}, UserName, Password)
            Try
                Using response As HttpWebResponse = GetResponse(request, True)
                    reqlst = GetResponseBody(response)
                End Using
                Exit Do
            Catch ex As SimpleWebException
                If ex.Status = WebExceptionStatus.KeepAliveFailure Then
                    Continue Do
                ElseIf ex.Status = WebExceptionStatus.TrustFailure Then
                    If ConnectionSetting.LastCertError <> SslPolicyErrors.None Then
                        Throw New RemoteCertificateErrorException(ex, ConnectionSetting.LastCertError)
                    Else
                        Throw
                    End If
                ElseIf ex.StatusCode = 401 Then
                    Throw New UnauthorizedException(ex, True)
                ElseIf ex.StatusCode = 404 Then
                    Throw New RemoteResourceNotFoundException(target, ex)
                Else
                    Throw
                End If
            End Try
        Loop
        Dim result As List(Of ResourceInfo) = InnerParse(reqlst)
        If result.Count = 0 Then
            Throw New RemoteResourceNotFoundException(target)
        End If
        Return result.ToArray
    End Function

    ''' <summary>
    ''' Builds the target ResourceInfo from the top-level object, or from its "object" member when
    ''' the top level has no id. If the target is a collection, one ResourceInfo per "children"
    ''' entry follows, in server order. Types "copy" and "dir" count as collections, and type "copy"
    ''' items are locked against copy, delete, move and rename.
    ''' </summary>
    Private Function InnerParse(resst As String) As List(Of ResourceInfo)
        Dim serializer As JsonObject
        Dim children As List(Of JsonObject)
        Dim result As New List(Of ResourceInfo)
        Dim item As ResourceInfo
        Dim entrypath As Uri
        Try
            serializer = JsonObject.ReadJson(resst)
        Catch ex As Exception
            Throw New InvalidServerResponseException("cannot parse json object")
        End Try
        If serializer.Type <> JsonObject.JsonType.Hash Then
            Throw New InvalidServerResponseException("Server response is invalid.", resst)
        End If
        item = New ResourceInfo

        ' When the top level has no id, the item fields are read from its "object" member instead.
        If serializer("id").IsNothing Then
            serializer = serializer("object")
        End If
        ' A missing size becomes -1; collections keep -1, while files are clamped to 0 so that
        ' callers never see a negative file size.
        item.Size = serializer("size").IntegerWithDefault(-1)
        If serializer("type").String = "copy" OrElse serializer("type").String = "dir" Then
            item.IsCollection = True
        Else
            item.IsCollection = False
            If item.Size < 0 Then item.Size = 0
        End If
        ' date_last_synced is in seconds since the Unix epoch and is converted to local time by
        ' DateTimeFromUnixTimeStamp.
        item.LastModifiedTime = DateTimeFromUnixTimeStamp(serializer("date_last_synced").Integer)
        ' PathToUri escapes each segment, for example "/a b/c" becomes copy:/a%20b/c; collections
        ' then get a trailing slash, giving copy:/a%20b/c/.
        entrypath = PathToUri(serializer("path").String)
        If item.IsCollection Then
            entrypath = UriUtil.AddLastSlash(entrypath)
        End If
        item.Properties.Add("name", serializer("name").String, "", False)
        ' Items of type "copy" cannot be copied, deleted, moved or renamed, while other types
        ' allow all four. CanSetInfo is False for every type, in line with SetProperties and
        ' SetResourceInfo.
        If serializer("type").String = "copy" Then
            item.CanCopy = False
            item.CanDelete = False
            item.CanMove = False
            item.CanRename = False
            item.CanSetInfo = False
        Else
            item.CanCopy = True
            item.CanDelete = True
            item.CanMove = True
            item.CanRename = True
            item.CanSetInfo = False
        End If

        item.Id = New ResourceId(entrypath, Me)
        result.Add(item)

        ' Children are read even for files but are used only when the target is a collection.
        children = serializer("children").Array
        If item.IsCollection AndAlso children IsNot Nothing Then
            For i As Integer = 0 To children.Count - 1
                item = New ResourceInfo
                item.Size = children(i)("size").IntegerWithDefault(-1)
                If children(i)("type").String = "copy" OrElse children(i)("type").String = "dir" Then
                    item.IsCollection = True
                Else
                    item.IsCollection = False
                    If item.Size < 0 Then item.Size = 0
                End If
                item.LastModifiedTime = DateTimeFromUnixTimeStamp(children(i)("date_last_synced").Integer)
                entrypath = PathToUri(children(i)("path").String)
                If item.IsCollection Then
                    entrypath = UriUtil.AddLastSlash(entrypath)
                End If
                item.Properties.Add("name", children(i)("name").String, "", False)
                If children(i)("type").String = "copy" Then
                    item.CanCopy = False
                    item.CanDelete = False
                    item.CanMove = False
                    item.CanRename = False
                    item.CanSetInfo = False
                Else
                    item.CanCopy = True
                    item.CanDelete = True
                    item.CanMove = True
                    item.CanRename = True
                    item.CanSetInfo = False
                End If

                item.Id = New ResourceId(entrypath, Me)
                result.Add(item)
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Parses a response whose top level holds an "objects" array, as WriteStream_Closed receives
    ''' after an upload. It returns one ResourceInfo per object in order, with no separate target
    ''' entry, and applies the same field mapping as InnerParse.
    ''' </summary>
    Private Function InnerParse2(resst As String) As List(Of ResourceInfo)
        Dim serializer As JsonObject
        Dim objects As List(Of JsonObject)
        Dim result As New List(Of ResourceInfo)
        Dim item As ResourceInfo
        Dim entrypath As Uri
        Try
            serializer = JsonObject.ReadJson(resst)
        Catch ex As Exception
            Throw New InvalidServerResponseException("cannot parse json object")
        End Try
        If serializer.Type <> JsonObject.JsonType.Hash Then
            Throw New InvalidServerResponseException("Server response is invalid.", resst)
        End If

        objects = serializer("objects").Array

        For i As Integer = 0 To objects.Count - 1
            item = New ResourceInfo
            item.Size = objects(i)("size").IntegerWithDefault(-1)
            If objects(i)("type").String = "copy" OrElse objects(i)("type").String = "dir" Then
                item.IsCollection = True
            Else
                item.IsCollection = False
                If item.Size < 0 Then item.Size = 0
            End If
            item.LastModifiedTime = DateTimeFromUnixTimeStamp(objects(i)("date_last_synced").Integer)
            entrypath = PathToUri(objects(i)("path").String)
            If item.IsCollection Then
                entrypath = UriUtil.AddLastSlash(entrypath)
            End If
            item.Properties.Add("name", objects(i)("name").String, "", False)
            If objects(i)("type").String = "copy" Then
                item.CanCopy = False
                item.CanDelete = False
                item.CanMove = False
                item.CanRename = False
                item.CanSetInfo = False
            Else
                item.CanCopy = True
                item.CanDelete = True
                item.CanMove = True
                item.CanRename = True
                item.CanSetInfo = False
            End If

            item.Id = New ResourceId(entrypath, Me)
            result.Add(item)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Creates a folder with a POST to files plus the escaped path, sending an empty body, and
    ''' returns the first parsed item. The trailing slash added to target only shapes the id used in
    ''' errors; EscapeLocalPath drops empty segments, so the slash never reaches the URL.
    ''' </summary>
    Public Overrides Function CreateCollection(parentid As ResourceId, name As String) As ReturnedInfo
        If Password = "" Then
            Throw New UnauthorizedException(Nothing, True)
        End If
        Dim target As Uri = UriUtil.AddLastSlash(UriUtil.CombineName(parentid.Uri, name))

        Dim request As HttpWebRequest
        Dim response1 As String
        Do
            request = CreateRequest("POST", New Uri(ApiUriBase & "files" & EscapeLocalPath(target)), {}, UserName, Password)
            request.ContentLength = 0
            Try
                ' Opening and closing the request stream commits the zero-length body before the
                ' response is requested.
                Using stream As Stream = request.GetRequestStream()
                End Using
                Using webresponse As HttpWebResponse = GetResponse(request, True)
                    response1 = GetResponseBody(webresponse)
                End Using
                Exit Do
            Catch ex As SimpleWebException
                If ex.Status = WebExceptionStatus.KeepAliveFailure Then
                    Continue Do
                ElseIf ex.Status = WebExceptionStatus.TrustFailure Then
                    If ConnectionSetting.LastCertError <> SslPolicyErrors.None Then
                        Throw New RemoteCertificateErrorException(ex, ConnectionSetting.LastCertError)
                    Else
                        Throw
                    End If
                ElseIf ex.StatusCode = 401 Then
                    Throw New UnauthorizedException(ex, True)
                ElseIf ex.StatusCode = 404 Then
                    Throw New RemoteResourceNotFoundException(target, ex)
                Else
                    Throw
                End If
            End Try
        Loop

        Dim result As List(Of ResourceInfo) = InnerParse(response1)
        If result.Count = 0 Then
            Throw New RemoteResourceNotFoundException(target)
        End If
        Return result(0)
    End Function

    ''' <summary>
    ''' Deletes the resource with a DELETE on its files path. The root is refused with
    ''' NotSupportedException before any request is made.
    ''' </summary>
    Public Overrides Sub Delete(id As ResourceId)
        If Password = "" Then
            Throw New UnauthorizedException(Nothing, True)
        End If
        Dim target As Uri = id.Uri

        If target.AbsolutePath = "/" Then
            Throw New NotSupportedException
        End If

        Dim request As HttpWebRequest
        Dim response1 As String
        Do
            request = CreateRequest("DELETE", New Uri(ApiUriBase & "files" & EscapeLocalPath(target)), {}, UserName, Password)
            Try
                ' The body is read only so that GetResponseBody closes the response and releases
                ' the single connection allowed per service point.
                Using webresponse As HttpWebResponse = GetResponse(request, True)
                    response1 = GetResponseBody(webresponse)
                End Using
                Exit Do
            Catch ex As SimpleWebException
                If ex.Status = WebExceptionStatus.KeepAliveFailure Then
                    Continue Do
                ElseIf ex.Status = WebExceptionStatus.TrustFailure Then
                    If ConnectionSetting.LastCertError <> SslPolicyErrors.None Then
                        Throw New RemoteCertificateErrorException(ex, ConnectionSetting.LastCertError)
                    Else
                        Throw
                    End If
                ElseIf ex.StatusCode = 401 Then
                    Throw New UnauthorizedException(ex, True)
                ElseIf ex.StatusCode = 404 Then
                    Throw New RemoteResourceNotFoundException(target, ex)
                Else
                    Throw
                End If
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Moves or renames with a PUT on the source's files path, passing the destination as a signed
    ''' "path" query parameter; overwrite is refused before anything else. With newparentid Nothing
    ''' the item is renamed in place, and with newname Nothing it keeps its name. For example id
    ''' copy:/a/b/, newparentid copy:/c/ and newname Nothing give path=/c/b/.
    ''' </summary>
    Public Overrides Function Move(id As ResourceId, newparentid As ResourceId, newname As String, overwrite As Boolean) As ReturnedInfo
        If overwrite Then
            Throw New NotImplementedException("cannot move with overwrite")
        End If
        If Password = "" Then
            Throw New UnauthorizedException(Nothing, True)
        End If
        Dim targeturi As Uri = id.Uri
        Dim desturi As Uri
        If newparentid Is Nothing Then
            desturi = UriUtil.CombineName(UriUtil.GetParent(id.Uri), newname)
        Else
            If newname Is Nothing Then
                desturi = UriUtil.CombineName(newparentid.Uri, UriUtil.GetLastName(id.Uri))
            Else
                desturi = UriUtil.CombineName(newparentid.Uri, newname)
            End If
        End If
        ' A source ending in a slash is a collection, so the destination gets the trailing slash
        ' too and stays recognisable as a folder.
        If UriUtil.EndWithSlash(id.Uri) Then
            desturi = UriUtil.AddLastSlash(desturi)
        End If
        Dim request As HttpWebRequest
        Dim response1 As String, serializer As JsonObject
        Do
            ' LocalPath is the unescaped path. CreateRequest OAuth-encodes it for the signature
            ' and form-encodes it for the query, so the value is not escaped here.
            request = CreateRequest("PUT", New Uri(ApiUriBase & "files" & EscapeLocalPath(targeturi)), {"path=" & desturi.LocalPath}, UserName, Password)
            Try
                ' Opening and closing the request stream commits an empty body for the PUT before
                ' the response is read.
                Using dummy As Stream = request.GetRequestStream()
                End Using
                Using webresponse As HttpWebResponse = GetResponse(request, True)
                    response1 = GetResponseBody(webresponse)
                End Using
                Exit Do
            Catch ex As SimpleWebException
                If ex.Status = WebExceptionStatus.KeepAliveFailure Then
                    Continue Do
                ElseIf ex.Status = WebExceptionStatus.TrustFailure Then
                    If ConnectionSetting.LastCertError <> SslPolicyErrors.None Then
                        Throw New RemoteCertificateErrorException(ex, ConnectionSetting.LastCertError)
                    Else
                        Throw
                    End If
                ElseIf ex.StatusCode = 401 Then
                    Throw New UnauthorizedException(ex, True)
                ElseIf ex.StatusCode = 404 Then
                    Throw New RemoteResourceNotFoundException(id.Uri, ex)
                Else
                    ' For 400 and 403 the error body is parsed as JSON, and error code 1023 is
                    ' reported as an existing destination. If the body cannot be parsed, or
                    ' carries another code, the original exception is rethrown.
                    If ex.StatusCode = 403 OrElse ex.StatusCode = 400 Then
                        serializer = Nothing
                        Try
                            serializer = JsonObject.ReadJson(ex.ResponseBody)
                        Catch ex2 As Exception
                        End Try
                        If serializer IsNot Nothing Then
                            If serializer("error").Integer = 1023 Then
                                Throw New DestinationAlreadyExistsException(desturi, ex.ResponseBody, Nothing)
                            End If
                        End If
                    End If
                    Throw
                End If
            End Try
        Loop
        Dim result As List(Of ResourceInfo) = InnerParse(response1)
        If result.Count = 0 Then
            Throw New RemoteResourceNotFoundException(id.Uri)
        End If
        Return result(0)
    End Function

    ''' <summary>
    ''' The secret is checked first, so an unauthenticated call reports UnauthorizedException rather
    ''' than NotImplementedException.
    ''' </summary>
    Public Overrides Function Copy(id As ResourceId, newparentid As ResourceId, newname As String, overwrite As Boolean) As ReturnedInfo
        If Password = "" Then
            Throw New UnauthorizedException(Nothing, True)
        End If
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Always throws, even without credentials, matching CanSetInfo being False on every parsed
    ''' item.
    ''' </summary>
    Public Overrides Function SetProperties(id As ResourceId, prop As ResourceProperties) As ReturnedInfo
        Throw New NotSupportedException()
    End Function

    Public Overrides Function SetResourceInfo(info As ResourceInfo, original As ResourceInfo) As ReturnedInfo
        If Password = "" Then
            Throw New UnauthorizedException(Nothing, True)
        End If
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Reads the whole file: start 0 with length -1 sends no Range header and allows compressed
    ''' transfer.
    ''' </summary>
    Public Overrides Function OpenRead(targeturi As Uri) As Stream
        If Password = "" Then
            Throw New UnauthorizedException(Nothing, True)
        End If

        CheckUri(targeturi)

        Return InnerOpenRead(targeturi, 0, -1)
    End Function

    ''' <summary>
    ''' start and length are ByRef, so the range the server actually returns is written back to the
    ''' caller through InnerOpenRead.
    ''' </summary>
    Public Overrides Function OpenRead(id As ResourceId, ByRef start As Long, ByRef length As Long) As System.IO.Stream
        If Password = "" Then
            Throw New UnauthorizedException(Nothing, True)
        End If

        Return InnerOpenRead(id.Uri, start, length)
    End Function

    ''' <summary>
    ''' Opens a download stream for a byte range. start 0 with length &gt;= 0 asks for the first
    ''' length bytes, and start &lt; 0 asks for the last length bytes. start &gt; 0 with length &lt;
    ''' 0 reads from start to the end, and otherwise start to start+length-1 is read. After the
    ''' response arrives, start and length are updated from Content-Range, or set to the full body
    ''' when the server ignores the range.
    ''' </summary>
    Private Function InnerOpenRead(target As Uri, ByRef start As Long, ByRef length As Long) As Stream
        If Password = "" Then
            Throw New UnauthorizedException(Nothing, True)
        End If
        Dim request As HttpWebRequest
        Dim response As HttpWebResponse = Nothing
        Dim innerstream As Stream
        Dim returnstream As Stream
        Dim whd As ExtWebHeaderCollection
        ' Both values negative, or an empty range, cannot be expressed as a Range header, so both
        ' are rejected before any request.
        If start < 0 AndAlso length < 0 Then
            Throw New ArgumentOutOfRangeException("start")
        End If
        If length = 0 Then
            Throw New ArgumentOutOfRangeException("length")
        End If

        Dim orguri As New Uri(ApiUriBase & "files" & EscapeLocalPath(target))

        Do
            request = CreateRequest("GET", orguri, {}, UserName, Password)
            request.Accept = "*/*"
            whd = New ExtWebHeaderCollection
            ' For example start 100 and length 50 give "bytes=100-149"; start -1 and length 200
            ' give "bytes=-200"; start 0 and length 10 give "bytes=0-9".
            If start = 0 Then
                If length >= 0 Then
                    whd.Add("Range", "bytes=0-" & (start + length - 1).ToString)
                End If
            ElseIf start < 0 Then
                whd.Add("Range", "bytes=-" & length.ToString)
            Else
                If length < 0 Then
                    whd.Add("Range", "bytes=" & start.ToString & "-")
                Else
                    whd.Add("Range", "bytes=" & start.ToString & "-" & (start + length - 1).ToString)
                End If
            End If
            ' The staged Range pair is copied straight into the request's inner header collection,
            ' skipping WebHeaderCollection's restricted-header check. Compression is requested
            ' only when no range is sent, so a ranged read always receives uncompressed bytes.
            If whd.Count > 0 Then
                Dim innercollection As System.Collections.Specialized.NameValueCollection = WebHeader_InnerCollectionInfo.GetValue(request.Headers)
                For Each hd As String In whd
                    innercollection.Add(hd, whd(hd))
                Next
            Else
                request.Headers.Add(HttpRequestHeader.AcceptEncoding, "deflate, gzip")
            End If

            Try
                response = GetResponse(request, True)
                Exit Do
            Catch ex As SimpleWebException
                If response IsNot Nothing Then
                    response.Close()
                End If
                If ex.Status = WebExceptionStatus.KeepAliveFailure Then
                    Continue Do
                ElseIf ex.StatusCode = 401 Then
                    Throw New UnauthorizedException(ex, True)
                ElseIf ex.StatusCode = 404 Then
                    Throw New RemoteResourceNotFoundException(target, ex)
                ElseIf ex.StatusCode = 416 Then
                    Throw New InvalidRangeException(ex)
                Else
                    Throw
                End If
            End Try
        Loop

        ' With DontVerifyContentRange only the status is checked. Otherwise a 206 without
        ' Content-Range is invalid, a 200 without it means the full body (start 0, length
        ' ContentLength, which may be -1), and a Content-Range when no range was asked for is
        ' invalid. Range problems become InvalidRangeException, and the response is closed on any
        ' failure here.
        Try
            If DontVerifyContentRange Then
                If response.StatusCode <> HttpStatusCode.PartialContent Then
                    start = 0
                    length = response.ContentLength
                End If
            ElseIf response.Headers(HttpResponseHeader.ContentRange) Is Nothing Then
                If response.StatusCode = HttpStatusCode.PartialContent Then
                    Throw New InvalidServerResponseException("""206 Partial Content"" MUST contain Content-Range Header.")
                Else
                    start = 0
                    length = response.ContentLength
                End If
            Else
                If whd.Count = 0 Then
                    Throw New InvalidServerResponseException("Unexpected Content-Range Header")
                Else
                    ParseContentRange(response.Headers(HttpResponseHeader.ContentRange), start, length, True)
                End If
            End If
        Catch ex As InvalidServerResponseException
            response.Close()
            Throw New InvalidRangeException(ex)
        Catch
            response.Close()
            Throw
        End Try

        ' Compressed bodies are decompressed and length becomes -1, because ContentLength counts
        ' compressed bytes rather than the bytes the caller will read.
        innerstream = Nothing
        Try
            innerstream = response.GetResponseStream
            If response.Headers(HttpResponseHeader.ContentEncoding) IsNot Nothing Then
                Select Case response.Headers(HttpResponseHeader.ContentEncoding).ToLower
                    Case "gzip", "x-gzip"
                        innerstream = New System.IO.Compression.GZipStream(innerstream, System.IO.Compression.CompressionMode.Decompress)
                        length = -1
                    Case "deflate"
                        innerstream = New ZlibStream(innerstream, System.IO.Compression.CompressionMode.Decompress, False, True)
                        length = -1
                    Case Else
                        ' An unknown encoding is rejected, and the catch below closes the response
                        ' stream.
                        Throw New InvalidServerResponseException("invalid content encoding")
                End Select
            End If
            returnstream = New PartialStream(innerstream, length)
        Catch ex As Exception
            If innerstream IsNot Nothing Then
                innerstream.Close()
            End If
            Throw
        End Try

        Return returnstream
    End Function

    ''' <summary>
    ''' Written once by the shared constructor and used as the multipart delimiter for every upload.
    ''' </summary>
    Public Shared Boundary As String

    ''' <summary>
    ''' Only the name and length reach the upload; prop is not sent.
    ''' </summary>
    Public Overrides Function OpenWrite(parentid As ResourceId, name As String, length As Long, prop As ResourceProperties) As Stream
        Return InnerOpenWrite(parentid.Uri, name, length)
    End Function

    ''' <summary>
    ''' Overwriting is the same upload to the parent under the existing name; no separate overwrite
    ''' request is made.
    ''' </summary>
    Public Overrides Function OpenWriteOver(id As ResourceId, length As Long) As System.IO.Stream
        Return InnerOpenWrite(UriUtil.GetParent(id.Uri), UriUtil.GetLastName(id.Uri), length)
    End Function

    ''' <summary>
    ''' Starts a multipart/form-data POST to the parent folder with a single "file" part and returns
    ''' a stream for the caller's bytes. SendChunked is False, so ContentLength must be exact:
    ''' prefix bytes, plus length, plus footer bytes. The response is read in WriteStream_Closed
    ''' when the stream is closed.
    ''' </summary>
    Private Function InnerOpenWrite(parenturi As Uri, name As String, length As Long) As Stream
        If Password = "" Then
            Throw New UnauthorizedException(Nothing, True)
        End If
        If length < 0 Then
            Throw New ArgumentOutOfRangeException("length")
        End If
        ' The part header is UTF-8 encoded, so a non-ASCII name adds more bytes than characters to
        ' ContentLength. Backslashes and quotes in the name are escaped so the filename parameter
        ' stays quoted.
        Dim beforebinary As Byte() = Encoding.UTF8.GetBytes("--" & Boundary & _
                "" & vbCrLf & "Content-Disposition: form-data; name=""file""; filename=""" & _
                name.Replace("\", "\\").Replace("""", "\""") & _
                """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
        ' The footer ends the file part with CRLF and then the closing delimiter, which is the
        ' boundary with two trailing dashes.
        Dim afterbinary As Byte() = Encoding.UTF8.GetBytes(vbCrLf & "--" & Boundary & "--" & vbCrLf)
        Dim request As HttpWebRequest
        Dim innerstream As Stream
        Do
            request = CreateRequest("POST", New Uri(ApiUriBase & "files" & EscapeLocalPath(parenturi)), {}, UserName, Password)
            request.ContentType = "multipart/form-data; boundary=" & Boundary & ""
            ' For example with a 60-byte prefix, length 10 and a 40-byte footer, ContentLength is
            ' 110.
            request.ContentLength = beforebinary.Length + length + afterbinary.Length
            request.KeepAlive = False
            Try
                ' GetRequestStream applies ConnectTimeout and logs the request headers;
                ' GetResponse later skips that logging for this request.
                innerstream = GetRequestStream(request)
            Catch ex As SimpleWebException
                If ex.Status = WebExceptionStatus.KeepAliveFailure Then
                    Continue Do
                ElseIf ex.StatusCode = 401 Then
                    Throw New UnauthorizedException(ex, True)
                ElseIf ex.StatusCode = 404 Then
                    Throw New RemoteResourceNotFoundException(UriUtil.CombineName(parenturi, name), ex)
                Else
                    Throw
                End If
            End Try
            Exit Do
        Loop
        ' The prefix is written here so the caller writes only file bytes to the returned stream.
        innerstream.Write(beforebinary, 0, beforebinary.Length)
        Dim returnstream As CloseNotifyStream = Nothing
        Try
            ' PartialStream admits the caller's length plus the footer, FooteredWriteStream
            ' carries the footer bytes, and CloseNotifyStream raises CloseEvent so
            ' WriteStream_Closed can read the response.
            returnstream = New CloseNotifyStream(New FooteredWriteStream(New PartialStream(innerstream, length + afterbinary.Length), afterbinary))
            AddHandler returnstream.CloseEvent, AddressOf WriteStream_Closed
        Catch ex As Exception
            If innerstream IsNot Nothing Then
                innerstream.Close()
            End If
            Throw
        End Try
        ' Slot 0 is the request, slot 1 the parent and slot 2 the name. WriteStream_Closed
        ' replaces slot 2 with the parsed ResourceInfo, which CloseWrite returns.
        returnstream.Tag = {request, parenturi, name, Nothing}
        Return returnstream
    End Function


    ''' <summary>
    ''' Resuming an upload is not offered, in line with the missing partial-write ability.
    ''' </summary>
    Public Overrides Function OpenWriteResume(id As ResourceId, ByRef start As Long, ByRef length As Long) As System.IO.Stream
        Throw New NotSupportedException
    End Function

    ''' <summary>
    ''' Handles CloseEvent once the body is sent. It fetches the upload response without logging the
    ''' request again, treats any status outside 200–299 as an error, and stores the first parsed
    ''' object in Tag slot 2. There is no keep-alive retry because the request body has already been
    ''' consumed.
    ''' </summary>
    Protected Sub WriteStream_Closed(sender As Object, e As EventArgs)
        Dim cns As CloseNotifyStream = sender
        Dim tmp() As Object = cns.Tag
        Dim request As HttpWebRequest = tmp(0)
        Dim targetparenturi As Uri = tmp(1)
        Dim response1 As String
        Dim result1 As List(Of ResourceInfo)
        Try
            Using response As HttpWebResponse = GetResponse(request, False)
                If response.StatusCode < 200 OrElse response.StatusCode >= 300 Then
                    Throw New SimpleWebException("unassumed status code", WebExceptionStatus.UnknownError)
                End If
                response1 = GetResponseBody(response)
            End Using
        Catch ex As SimpleWebException
            If ex.StatusCode = 401 Then
                Throw New UnauthorizedException(ex, True)
            ElseIf ex.StatusCode = 404 Then
                Throw New RemoteResourceNotFoundException(targetparenturi, ex)
            Else
                Throw
            End If
        End Try
        ' The upload response lists the created objects under "objects", so InnerParse2 is used
        ' rather than InnerParse.
        result1 = InnerParse2(response1)
        If result1.Count = 0 Then
            Throw New RemoteResourceNotFoundException(targetparenturi)
        End If
        tmp(2) = result1(0)
    End Sub

    ''' <summary>
    ''' Closing must come first, because closing raises the event that fills Tag slot 2. st must be
    ''' a stream returned by OpenWrite or OpenWriteOver, or the cast to CloseNotifyStream fails.
    ''' </summary>
    Public Overrides Function CloseWrite(st As System.IO.Stream) As ReturnedInfo
        st.Close()
        Dim cns As CloseNotifyStream = st
        Dim tmp() As Object = cns.Tag
        Dim targetparenturi As Uri = tmp(1)
        Return tmp(2)
    End Function

    Public Overrides Function GetLock(id As ResourceId, owner As String, timeoutseconds As Integer, scope As FsBase.LockScope) As String
        Throw New NotImplementedException
    End Function

    Public Overrides Sub ReleaseLock(id As ResourceId, locktoken As String)
        Throw New NotImplementedException
    End Sub

    ''' <summary>
    ''' Per-instance generator used only by GetNonce.
    ''' </summary>
    Private rnd As New Random
    ''' <summary>
    ''' Signs a request with OAuth 1.0 HMAC-SHA1 and puts every parameter in the query string; no
    ''' Authorization header is used. Each key and value is OAuth-encoded, the pairs are sorted and
    ''' joined, and METHOD&amp;url&amp;params is hashed. The key is the encoded consumer secret and
    ''' encoded token secret joined by "&amp;". The first request to each service point limits it to
    ''' one connection and fixes its Expect100Continue from that request's method.
    ''' </summary>
    Private Function CreateRequest(method As String, target As Uri, parameters() As String, token As String, secret As String) As HttpWebRequest
        method = method.ToUpperInvariant

        Dim jst As DateTime = DateTime.Now
        Dim sigbase As String
        Dim params As New List(Of String)
        Dim parambase As New List(Of String)

        Dim utcnow As DateTime = DateTime.UtcNow
        Dim unixepoch As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        ' The timestamp is whole seconds since the Unix epoch in UTC.
        Dim timestamp As String = (CInt((utcnow - unixepoch).TotalSeconds)).ToString
        ' For example consumer secret "cs" and token secret "ts" give the key bytes of "cs&ts".
        Dim hmacsha1 As New System.Security.Cryptography.HMACSHA1(Encoding.ASCII.GetBytes(UriUtil.OAuthEncode(ConsumerSecret) & "&" & UriUtil.OAuthEncode(secret)))

        params.AddRange(parameters)
        parambase = New List(Of String)
        params.Add("oauth_consumer_key=" & ConsumerKey)
        ' oauth_token is left out when token is Nothing, as in the first handshake step of
        ' GetTokenSecret.
        If token IsNot Nothing Then
            params.Add("oauth_token=" & token)
        End If
        params.Add("oauth_signature_method=HMAC-SHA1")
        params.Add("oauth_timestamp=" & timestamp)
        ' The nonce is wrapped in literal quote characters, which become part of the value both in
        ' the signature and in the query.
        params.Add("oauth_nonce=""" & GetNonce() & """")

        Dim pos As Integer, val As String
        ' Each parameter is split at its first "=", so values may contain "=", for example
        ' "path=/a=b" gives key "path" and value "/a=b". Every parameter must contain "=", or
        ' Substring(0, -1) throws.
        For pi As Integer = 0 To params.Count - 1
            pos = params(pi).IndexOf("=")
            val = params(pi).Substring(pos + 1)
            val = UriUtil.OAuthEncode(val)
            parambase.Add(UriUtil.OAuthEncode(params(pi).Substring(0, pos)) & "=" & val)
        Next
        ' Whole "key=value" strings are sorted after encoding, which orders by key first.
        parambase.Sort()
        ' target must carry no query, because its AbsoluteUri is signed as the base URL and the
        ' query is appended with "?" below.
        sigbase = method & "&" & UriUtil.OAuthEncode(target.AbsoluteUri) & "&" & UriUtil.OAuthEncode(String.Join("&", parambase.ToArray))
        Dim signature As String = Convert.ToBase64String(hmacsha1.ComputeHash(Encoding.ASCII.GetBytes(sigbase)))

        ' The signature is added only after hashing, so it is never part of its own base string.
        params.Add("oauth_signature=" & signature)

        Dim paramstring As String = ""
        For pi As Integer = 0 To params.Count - 1
            If pi > 0 Then
                paramstring &= "&"
            End If
            pos = params(pi).IndexOf("=")
            ' The query uses form encoding while the signature used OAuth encoding; both have to
            ' decode to the same values on the server.
            paramstring &= UriUtil.FormUrlEncode(params(pi).Substring(0, pos)) & "=" & UriUtil.FormUrlEncode(params(pi).Substring(pos + 1))
        Next
        Dim sturi As String = target.AbsoluteUri & "?" & paramstring
        Dim requesturi As New Uri(sturi)
        ' These keep the last signature base, parameter list and URI.
        lastsig = sigbase
        lastparam = params.ToArray
        lasturi = requesturi

        Dim sp As ServicePoint = ServicePointManager.FindServicePoint(requesturi, Proxy)
        ' Settings are applied only on first registration, so later requests to the same service
        ' point keep the connection limit and Expect100Continue chosen then.
        If Not pServicePointList.Contains(sp) Then
            pServicePointList.Add(sp)
            sp.ConnectionLimit = 1
            Select Case method
                Case "PUT", "POST"
                    sp.Expect100Continue = True
                Case Else
                    sp.Expect100Continue = False
            End Select
        End If

        Dim request As HttpWebRequest = WebRequest.Create(requesturi)
        request.UserAgent = ClientName
        request.Method = method
        request.Proxy = Proxy
        request.KeepAlive = True
        request.SendChunked = False
        request.ReadWriteTimeout = ReadWriteTimeout
        request.Accept = "application/json, */*"
        ' Every request, the handshake included, carries this API version header.
        request.Headers.Add("X-Api-Version", "1")
        request.ConnectionGroupName = GroupName
        Return request
    End Function

    ''' <summary>
    ''' Sends the request with ConnectTimeout as the wait limit. With notreqstream True it logs the
    ''' request line and headers; callers that opened a request stream pass False, since
    ''' GetRequestStream already logged them. A WebException is logged, its body read, and it is
    ''' rethrown as SimpleWebException; success logs the status line and headers.
    ''' </summary>
    Private Function GetResponse(request As HttpWebRequest, notreqstream As Boolean) As HttpWebResponse
        Dim lmsg As String
        If notreqstream Then
            lmsg = "Request To " & request.RequestUri.Authority
            lmsg &= vbCrLf & "> " & request.Method & " " & request.RequestUri.PathAndQuery & " HTTP/" & request.ProtocolVersion.ToString
            For Each value As String In request.Headers.Keys
                lmsg &= vbCrLf & "> " & value & ": " & request.Headers(value)
            Next
            OnLogMessage(lmsg)
        End If
        Dim response1 As HttpWebResponse = Nothing
        Try
            ' The begin call runs through HttpHelper.BeginWithoutContext, and the wait handle
            ' gives a timeout for the whole time until response headers arrive.
            Dim asyncr As IAsyncResult = HttpHelper.BeginWithoutContext(Function() request.BeginGetResponse(Nothing, Nothing))
            If Not asyncr.AsyncWaitHandle.WaitOne(ConnectTimeout, False) Then
                Try
                    ' After Abort, EndGetResponse completes the async call; it normally throws,
                    ' and any response it carries is attached to the Timeout exception.
                    request.Abort()
                    response1 = request.EndGetResponse(asyncr)
                Catch ex3 As WebException
                    Throw New WebException("Timeout", Nothing, WebExceptionStatus.Timeout, ex3.Response)
                End Try
                Throw New WebException("Timeout", Nothing, WebExceptionStatus.Timeout, response1)
            Else
                response1 = request.EndGetResponse(asyncr)
            End If
        Catch ex As WebException
            ' Using also disposes the error response; when ex.Response is Nothing, Using skips
            ' Dispose.
            Using hr As WebResponse = ex.Response
                lmsg = ex.ToString & vbCrLf
                Dim hr2 As HttpWebResponse = TryCast(hr, HttpWebResponse)
                If hr2 IsNot Nothing Then
                    lmsg &= "<HTTP/" & hr2.ProtocolVersion.ToString & " " & CInt(hr2.StatusCode).ToString & " " & hr2.StatusDescription
                    For Each value As String In hr.Headers.Keys
                        lmsg &= vbCrLf & "< " & value & ": " & hr.Headers(value)
                    Next
                End If
                OnLogMessage(lmsg)
                Dim resst1 As String = Nothing
                If hr IsNot Nothing Then
                    Try
                        ' A body that cannot be read leaves resst1 as Nothing, and the
                        ' SimpleWebException is still thrown with the original status.
                        Using sr As New StreamReader(hr.GetResponseStream)
                            resst1 = sr.ReadToEnd
                        End Using
                    Catch ex2 As Exception
                    End Try
                End If
                Throw New SimpleWebException(ex, resst1)
            End Using
        End Try
        lmsg = "<HTTP/" & response1.ProtocolVersion.ToString & " " & CInt(response1.StatusCode).ToString & " " & response1.StatusDescription
        For Each value As String In response1.Headers.Keys
            lmsg &= vbCrLf & "< " & value & ": " & response1.Headers(value)
        Next
        OnLogMessage(lmsg)
        Return response1
    End Function

    ''' <summary>
    ''' Decodes the body as UTF-8.
    ''' </summary>
    Private Function GetResponseBody(res As HttpWebResponse) As String
        Return GetResponseBody(res, Encoding.UTF8)
    End Function

    ''' <summary>
    ''' Reads all bytes, closing the response, and decodes them. A body starting with the UTF-8 byte
    ''' order mark under code page 65001 is decoded from offset 3. The logged length counts
    ''' characters, not bytes.
    ''' </summary>
    Private Function GetResponseBody(res As HttpWebResponse, encoding As Encoding) As String
        Dim binarydata As Byte() = GetResponseBodyInBytes(res)
        Dim str As String
        str = encoding.GetString(binarydata)
        If encoding.CodePage = 65001 AndAlso binarydata.Length > 3 AndAlso binarydata(0) = &HEF AndAlso binarydata(1) = &HBB AndAlso binarydata(2) = &HBF Then
            str = encoding.GetString(binarydata, 3, binarydata.Length - 3)
        Else
            str = encoding.GetString(binarydata)
        End If
        OnLogMessage("<  [MESSAGEBODY LENGTH:" & str.Length.ToString & "]")
        Return str
    End Function

    ''' <summary>
    ''' Reads the whole body in chunks of up to 1024 bytes, decompressing gzip or deflate, and joins
    ''' the chunks. For example 2500 bytes read as 1024, 1024 and 452 give one 2500-byte array. The
    ''' response is always closed, so it cannot be read again.
    ''' </summary>
    Private Function GetResponseBodyInBytes(res As HttpWebResponse) As Byte()
        Dim innerstream As Stream = res.GetResponseStream
        Dim list As New List(Of Byte())
        Dim bufftotal As Integer
        Try
            If res.Headers(HttpResponseHeader.ContentEncoding) IsNot Nothing Then
                Select Case res.Headers(HttpResponseHeader.ContentEncoding).ToLower
                    ' Unlike InnerOpenRead, an unknown encoding is not rejected here; the raw
                    ' bytes are returned.
                    Case "gzip", "x-gzip"
                        innerstream = New System.IO.Compression.GZipStream(innerstream, System.IO.Compression.CompressionMode.Decompress)
                    Case "deflate"
                        innerstream = New ZlibStream(innerstream, System.IO.Compression.CompressionMode.Decompress, False, True)
                End Select
            End If
            Do
                Dim buff() As Byte = New Byte(1023) {}
                Dim cnt As Integer = innerstream.Read(buff, 0, buff.Length)
                If cnt = 0 Then
                    Exit Do
                End If
                ReDim Preserve buff(cnt - 1)
                list.Add(buff)
                bufftotal += cnt
            Loop
        Finally
            innerstream.Close()
            res.Close()
        End Try
        ' When nothing was read, bufftotal is 0 and Dim returnbyte(-1) creates an empty array.
        Dim returnbyte(bufftotal - 1) As Byte
        bufftotal = 0
        For Each b() As Byte In list
            b.CopyTo(returnbyte, bufftotal)
            bufftotal += b.Length
        Next
        Return returnbyte
    End Function

    ''' <summary>
    ''' Splits the URI's unescaped LocalPath on "/", drops empty segments and escapes each one
    ''' again. For example copy:/a%20b/(x)/ becomes "/a%20b/%28x%29", and the root becomes "", so
    ''' trailing slashes never reach the API.
    ''' </summary>
    Private Function EscapeLocalPath(target As Uri) As String
        Dim result As String = ""
        Dim parts() As String = target.LocalPath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
        For Each s As String In parts
            result &= "/" & ((EscapeDataString(s)))
        Next
        Return result
    End Function

    Private Function EscapeDataString(target As String) As String
        ' Parentheses are escaped explicitly, so paths are escaped the same way whichever
        ' characters Uri.EscapeDataString leaves unescaped.
        Return Uri.EscapeDataString(target).Replace("(", "%28").Replace(")", "%29")
    End Function

    ''' <summary>
    ''' Turns an API path into a copy: URI, escaping each segment. An empty path or "/" becomes
    ''' copy:/, and "/a b" becomes copy:/a%20b.
    ''' </summary>
    Private Function PathToUri(path As String) As Uri
        Dim parts() As String = path.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim targetpath As String = ""
        If parts.Length = 0 Then
            targetpath = "/"
        Else
            For sc As Integer = 0 To parts.Length - 1
                targetpath &= "/" & Uri.EscapeDataString(parts(sc))
            Next
        End If
        Return New Uri(Scheme & ":" & targetpath)
    End Function

    ''' <summary>
    ''' Opens the request body stream under the same timeout pattern as GetResponse. It logs the
    ''' request headers first and replaces a Basic Authorization value with asterisks. A failure is
    ''' logged and rethrown as SimpleWebException carrying any error body.
    ''' </summary>
    Private Function GetRequestStream(request As HttpWebRequest) As System.IO.Stream
        Dim lmsg As String
        lmsg = "Request To " & request.RequestUri.Authority
        lmsg &= vbCrLf & "> " & request.Method & " " & request.RequestUri.PathAndQuery & " HTTP/" & request.ProtocolVersion.ToString
        For Each key As String In request.Headers.Keys
            If key.ToLower = "authorization" AndAlso request.Headers(key).ToLower.StartsWith("basic") Then
                lmsg &= vbCrLf & "> " & key & ": Basic *****"
            Else
                lmsg &= vbCrLf & "> " & key & ": " & request.Headers(key)
            End If
        Next
        OnLogMessage(lmsg)
        Try
            Dim asyncr As IAsyncResult = HttpHelper.BeginWithoutContext(Function() request.BeginGetRequestStream(Nothing, Nothing))
            If Not asyncr.AsyncWaitHandle.WaitOne(ConnectTimeout, False) Then
                Try
                    request.Abort()
                    request.EndGetRequestStream(asyncr)
                Catch ex3 As WebException
                    Throw New WebException("Timeout", Nothing, WebExceptionStatus.Timeout, ex3.Response)
                End Try
                ' When Abort completes without an exception, a Timeout is thrown with no response
                ' attached.
                Throw New WebException("Timeout", Nothing, WebExceptionStatus.Timeout, Nothing)
            Else
                Return request.EndGetRequestStream(asyncr)
            End If
        Catch ex As WebException
            Using hr As WebResponse = ex.Response
                Dim hr2 As HttpWebResponse = TryCast(hr, HttpWebResponse)
                If hr2 IsNot Nothing Then
                    lmsg &= "<HTTP/" & hr2.ProtocolVersion.ToString & " " & CInt(hr2.StatusCode).ToString & " " & hr2.StatusDescription
                    For Each value As String In hr.Headers.Keys
                        lmsg &= vbCrLf & "< " & value & ": " & hr.Headers(value)
                    Next
                End If
                OnLogMessage(lmsg)
                Dim resst1 As String = Nothing
                If hr IsNot Nothing Then
                    Try
                        Using sr As New StreamReader(hr.GetResponseStream)
                            resst1 = sr.ReadToEnd
                        End Using
                    Catch ex2 As Exception
                    End Try
                End If
                Throw New SimpleWebException(ex, resst1)
            End Using
        End Try
    End Function

    ''' <summary>
    ''' Accepts only copy: URIs without authority, fragment or userinfo, so that a URI's LocalPath
    ''' alone identifies the resource.
    ''' </summary>
    Private Sub CheckUri(target As Uri)
        If target.Scheme <> Scheme Then
            Throw New NotSupportedException("Scheme of target Uri is not supported.")
        End If
        If target.Authority.Length > 0 Then
            Throw New NotSupportedException("This scheme does not support authority.")
        End If
        If target.Fragment.Length > 0 Then
            Throw New NotSupportedException("Target URI cannot contain fragment.")
        End If
        If target.UserInfo.Length > 0 Then
            Throw New NotSupportedException("Target URI cannot contain userinfo.")
        End If
    End Sub

    ''' <summary>
    ''' Formats 16 random bytes as lowercase hex without padding, so the nonce is 16 to 32
    ''' characters long; for example byte 10 gives "a" and byte 255 gives "ff".
    ''' </summary>
    Private Function GetNonce() As String
        Dim buff(15) As Byte
        Dim str As String = ""
        rnd.NextBytes(buff)
        For i As Integer = 0 To buff.Length - 1
            str &= Convert.ToString(buff(i), 16)
        Next
        Return str
    End Function

    ''' <summary>
    ''' For example 86400 gives 1970-01-02 00:00 UTC, then converted to local time.
    ''' </summary>
    Private Shared Function DateTimeFromUnixTimeStamp(unixtimestamp As Long) As DateTime
        Dim unixepoch As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        Return unixepoch.AddSeconds(unixtimestamp).ToLocalTime
    End Function

    ''' <summary>
    ''' Assigned to each request and used for service-point lookups; Nothing on a request means it
    ''' is sent without a proxy.
    ''' </summary>
    Public Proxy As IWebProxy = Nothing
    ''' <summary>
    ''' Both values are in milliseconds. ReadWriteTimeout limits stream reads and writes, and
    ''' ConnectTimeout limits the wait in GetResponse and GetRequestStream.
    ''' </summary>
    Public ReadWriteTimeout As Integer = 1000
    Public ConnectTimeout As Integer = 1000
    ''' <summary>
    ''' When True, InnerOpenRead only checks whether the status is 206 and does not parse
    ''' Content-Range, so a partial response leaves start and length as requested.
    ''' </summary>
    Public DontVerifyContentRange As Boolean = False 'これはいわゆる動作確認ようで、サーバ未対応時(たとえばカスタム言語)にも動作を通すためだけのもの。絶対に本運用にしてはならない。
    ''' <summary>
    ''' Service points configured by CreateRequest; ResetConnection closes their connection groups
    ''' and clears the list.
    ''' </summary>
    Private pServicePointList As New List(Of ServicePoint)
    Private lastsig As String
    Private lastparam() As String
    Private lasturi As Uri

    ''' <summary>
    ''' Set by the shared constructor and read by InnerOpenRead to reach a request's inner header
    ''' collection.
    ''' </summary>
    Private Shared WebHeader_InnerCollectionInfo As FieldInfo
    ''' <summary>
    ''' Staging collection for Range: Add skips validation, so restricted headers can be gathered
    ''' before being copied into the request. GetObjectData writes Count, then the keys under "0" to
    ''' Count-1 and the values under Count to 2*Count-1. For example one header gives "Count"=1,
    ''' "0"=name and "1"=value.
    ''' </summary>
    Private Class ExtWebHeaderCollection
        Inherits WebHeaderCollection

        Public Overrides Sub Add(name As String, value As String)
            AddWithoutValidate(name, value)
        End Sub

        Public Overrides Sub GetObjectData(serializationInfo As SerializationInfo, streamingContext As StreamingContext)
            serializationInfo.AddValue("Count", Count)
            For i As Integer = 0 To Count - 1
                serializationInfo.AddValue(i.ToString(NumberFormatInfo.InvariantInfo), GetKey(i))
                serializationInfo.AddValue((i + Count).ToString(NumberFormatInfo.InvariantInfo), [Get](i))
            Next
        End Sub

    End Class


End Class
