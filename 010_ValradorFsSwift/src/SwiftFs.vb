Imports System.Collections.Specialized
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Security
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Threading
Imports System.Security.Cryptography

''' <summary>
''' Presents an OpenStack Swift object store as a file system: containers appear as top-level
''' folders, and slash-separated object names and application/directory marker objects appear as
''' nested folders. Every storage call goes through CreateRequest, which lazily refreshes the token
''' and endpoint held by the connection setting, and then through GetResponse or GetRequestStream,
''' which log traffic with secrets masked and turn failures into SimpleWebException. Callers retry
''' keep-alive failures, refresh the credential once on 401 and map status codes to the library's
''' exceptions. Large uploads are split into numbered segment objects by CombinedWriteStream and
''' joined by an SLO or DLO manifest.
''' </summary>
Public Class SwiftFs
  Inherits FsBase

  ''' <summary>
  ''' URI scheme of resource ids for this file system; UriScheme returns it unless a subclass
  ''' overrides it, and CheckUri rejects any other scheme.
  ''' </summary>
  Public Shared ReadOnly Scheme As String = "swift"

#Region "Uid"

  ''' <summary>
  ''' Default User-Agent for every request, built once in the shared constructor as
  ''' product/major.minor.build of the executing assembly.
  ''' </summary>
  Private Shared pDefClientName As String

  ''' <summary>
  ''' Chooses the login flow in GetAccessTokenEndpoint: TempAuth, Keystone v2.0 or Keystone v3. Any
  ''' other value makes that method throw InvalidOperationException.
  ''' </summary>
  Public AuthType As AuthType
  ''' <summary>
  ''' None uploads every object in one PUT; DLO or SLO lets OpenWrite split uploads that are larger
  ''' than SegmentSize or of unknown length.
  ''' </summary>
  Public LargeObjectType As LargeObjectType
  Public SegmentSize As Long
  ''' <summary>
  ''' When True, Delete removes an SLO's segment objects along with its manifest.
  ''' </summary>
  Public DeleteSegmentsInSlo As Boolean
  ''' <summary>
  ''' Turns off the MD5 comparison between uploaded bytes and the ETag the server returns.
  ''' </summary>
  Public DontCheckHash As Boolean
  ''' <summary>
  ''' Each of the three Dont-Request flags drops one coding from the Accept-Encoding header that
  ''' CreateRequest builds.
  ''' </summary>
  Public DontRequestGzip As Boolean
  Public DontRequestDeflate As Boolean
  Public DontRequestBrotli As Boolean
  Public Proxy As IWebProxy
  ''' <summary>
  ''' Milliseconds allowed for reads and writes on an open connection.
  ''' </summary>
  Public ReadWriteTimeout As Integer
  ''' <summary>
  ''' Milliseconds; used both as the request timeout and as the wait limit for the response and the
  ''' request stream in GetResponse and GetRequestStream.
  ''' </summary>
  Public ConnectTimeout As Integer
  ''' <summary>
  ''' Skips checking the returned Content-Range against the requested range in OpenRead.
  ''' </summary>
  Public DontVerifyContentRange As Boolean
  ''' <summary>
  ''' Service points touched by CreateRequest and CreateRequest_Auth; ResetConnection closes this
  ''' instance's connection group on each one and then empties the list.
  ''' </summary>
  Private pServicePointList As List(Of ServicePoint)

  ''' <summary>
  ''' Reads the product name and version once for the default client name, and caches the private
  ''' m_InnerCollection field of WebHeaderCollection so that OpenRead can insert a Range header
  ''' without the collection's check for restricted headers.
  ''' </summary>
  Shared Sub New()
    Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
    Dim product As String = DirectCast(asm.GetCustomAttributes(GetType(System.Reflection.AssemblyProductAttribute), False)(0), System.Reflection.AssemblyProductAttribute).Product
    Dim version As String = asm.GetName().Version.ToString(3)
    pDefClientName = product + "/" + version
    WebHeader_InnerCollectionInfo = GetType(WebHeaderCollection).GetField("m_InnerCollection", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)

  End Sub

  ''' <summary>
  ''' Defaults are no proxy, 1000 ms for both timeouts, SLO uploads with 104857600-byte (100 MiB)
  ''' segments, deletion of SLO segments, and MD5 checking of uploads. pServicePointList must exist
  ''' before any request is created.
  ''' </summary>
  Public Sub New(setting As ConnectionSettingBase)
    MyBase.New(setting)
    MyBase.ClientName = pDefClientName
    Proxy = Nothing
    ReadWriteTimeout = 1000
    ConnectTimeout = 1000
    DontVerifyContentRange = False
    Me.LargeObjectType = LargeObjectType.SLO
    SegmentSize = 104857600
    DeleteSegmentsInSlo = True
    DontCheckHash = False
    pServicePointList = New List(Of ServicePoint)
  End Sub

  Public Overrides ReadOnly Property Ability As FsAbility
    Get
      ' Advertised capabilities; setting info and locking are not among them, matching the methods
      ' below that throw.
      Return FsAbility.Move Or FsAbility.Rename _
           Or FsAbility.CreateCollection _
           Or FsAbility.Delete _
           Or FsAbility.Listing _
           Or FsAbility.Read _
           Or FsAbility.PartialRead _
           Or FsAbility.Write _
           Or FsAbility.PartialWrite
    End Get
  End Property

  ' The scheme of the resource URIs and the storage token and endpoint: a subclass may supply them.
  Protected Overridable ReadOnly Property UriScheme As String
    Get
      Return SwiftFs.Scheme
    End Get
  End Property

  ''' <summary>
  ''' Token and storage endpoint cached in the SwiftConnectionSetting; CreateRequest treats Nothing
  ''' as not yet logged in.
  ''' </summary>
  Protected Overridable ReadOnly Property FileApiCredential As SwiftTokenEndpoint
    Get
      Return DirectCast(Me.ConnectionSetting, SwiftConnectionSetting).pCredentials
    End Get
  End Property

  ''' <summary>
  ''' Called by CreateRequest when no credential is cached and by the 401 handlers, which allow one
  ''' refresh per operation before giving up.
  ''' </summary>
  Protected Overridable Sub RefreshFileApiCredential()
    DirectCast(Me.ConnectionSetting, SwiftConnectionSetting).RefreshFileApiCredential()
  End Sub

  ''' <summary>
  ''' Closes this instance's connection group on every service point it has used, so later requests
  ''' open fresh connections; CreateCollection and Copy call it before retrying after a 500.
  ''' Exceptions from closing are ignored so that every point is still visited and the list is still
  ''' cleared.
  ''' </summary>
  Public Overrides Sub ResetConnection()
    Dim result As Boolean = True
    For Each sp As System.Net.ServicePoint In pServicePointList
      Try
        result = result And sp.CloseConnectionGroup(Me.GroupName)
      Catch ex As Exception
      End Try
    Next
    Me.pServicePointList.Clear()
    MyBase.ResetConnection()
  End Sub

#End Region

#Region "Authorization"

  ''' <summary>
  ''' Login URL base: BaseUri with any scheme other than https switched to http, so a swift: base is
  ''' contacted over http with the same host and path.
  ''' </summary>
  Public ReadOnly Property AuthEndpoint As Uri
    Get
      Dim ub As New UriBuilder(Me.BaseUri)
      If Not String.Equals(ub.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) Then ub.Scheme = "http"
      Return ub.Uri
    End Get
  End Property

  ''' <summary>
  ''' Logs in with the configured AuthType and returns the storage token, storage endpoint and
  ''' expiry. The request loop repeats only on keep-alive failure; 401 becomes UnauthorizedException
  ''' and anything else propagates. The Keystone JSON is parsed after the loop, and
  ''' OverrideSwiftAddress may then redirect the endpoint to another host while originalendpoint
  ''' keeps the catalog value.
  ''' </summary>
  Public Function GetAccessTokenEndpoint() As SwiftTokenEndpoint
    Dim rslt As New SwiftTokenEndpoint
    Dim result As Boolean = True
    Dim jsonstring As String
    While True
      Dim body As String = ""
      Dim req As HttpWebRequest
      ' TempAuth sends the credentials as headers on a GET with no body.
      If Me.AuthType = AuthType.TempAuth Then
        req = CreateRequest_Auth(New Uri(Me.AuthEndpoint, "/auth/v1.0"))
        req.Method = "GET"
        req.Headers.Add("X-Auth-User", UserName)
        req.Headers.Add("X-Auth-Key", Password)
        body = ""
        req.Accept = "*/*"
      ElseIf Me.AuthType = AuthType.KeyStoneV20 Then
        req = CreateRequest_Auth(New Uri(Me.AuthEndpoint, "/v2.0/tokens"))
        req.Method = "POST"
        Dim ten As String = ""
        Dim usr As String = ""
        ' UserName is split at the first colon into tenant and user: "t:u" gives tenant t and user
        ' u, "t:" gives an empty user, and a name with no colon is all tenant with an empty user.
        Dim cpos As Integer = Me.UserName.IndexOf(":")
        If cpos >= 0 Then
          ten = Me.UserName.Substring(0, cpos)
          If Me.UserName.Length >= cpos + 1 Then
            usr = Me.UserName.Substring(cpos + 1, Me.UserName.Length - cpos - 1)
          End If
        Else
          ten = Me.UserName
          usr = ""
        End If
        ' Each value goes through JsonObject.EscapeString, so quotes or backslashes in the
        ' credentials cannot break the JSON body.
        body = "{ ""auth"": { ""tenantName"": " + JsonObject.EscapeString(ten) + ", ""passwordCredentials"": { ""username"": " + JsonObject.EscapeString(usr) + ", ""password"": " + JsonObject.EscapeString(Me.Password) + " } } }"
        req.Accept = "application/json"
      ElseIf Me.AuthType = AuthType.KeyStoneV3 Then
        req = CreateRequest_Auth(New Uri(Me.AuthEndpoint, "/v3/auth/tokens"))
        req.Method = "POST"
        Dim project As String = ""
        Dim user As String = ""
        ' For v3 the part before the first colon is the project name and the rest is the user
        ' name; both are looked up in the domain with id default, and the token is scoped to that
        ' project.
        Dim cpos As Integer = Me.UserName.IndexOf(":")
        If cpos >= 0 Then
          project = Me.UserName.Substring(0, cpos)
          If Me.UserName.Length >= cpos + 1 Then
            user = Me.UserName.Substring(cpos + 1, Me.UserName.Length - cpos - 1)
          End If
        Else
          project = Me.UserName
          user = ""
        End If
        body = "{ ""auth"": { ""identity"": { ""methods"": [ ""password"" ], ""password"": { ""user"": { ""domain"": { ""id"": ""default"" },""name"": " + JsonObject.EscapeString(user) + ", ""password"": " + JsonObject.EscapeString(Me.Password) + " } } }, ""scope"": { ""project"": { ""domain"": { ""id"": ""default"" }, ""name"": " + JsonObject.EscapeString(project) + "} } } }"
        req.Accept = "application/json"
      Else
        'Not Supported
        Throw New InvalidOperationException
      End If
      ' ContentLength is set even when it is zero. The stream is opened only for a non-empty body,
      ' and GetResponse logs the request itself only when GetRequestStream has not already done
      ' so.
      Dim bodybin As Byte() = Encoding.UTF8.GetBytes(body)
      req.ContentLength = bodybin.Length
      Try
        Dim bodywritten As Boolean = False
        If bodybin.Length > 0 Then
          Using sw As Stream = Me.GetRequestStream(req)
            sw.Write(bodybin, 0, bodybin.Length)
          End Using
          bodywritten = True
        End If
        ' Exit While inside the Using still disposes the response. jsonstring is read for every
        ' auth type so that the Keystone branches after the loop can parse it.
        Using res As HttpWebResponse = Me.GetResponse(req, Not bodywritten)
          jsonstring = Me.GetResponseBody(res)
          If Me.AuthType = AuthType.TempAuth Then
            rslt.endpoint = res.Headers.Item("X-Storage-Url")
            rslt.token = res.Headers.Item("X-Auth-Token")
            ' TempAuth returns no lifetime here, so the token is treated as valid for one hour
            ' from now.
            rslt.expires = Date.Now.AddHours(1)
            Exit While
          ElseIf Me.AuthType = AuthType.KeyStoneV20 Then
            'Nop
          ElseIf Me.AuthType = AuthType.KeyStoneV3 Then
            ' The v3 token comes in the X-Subject-Token response header, not in the body; its
            ' endpoint and expiry are read from the JSON after the loop.
            rslt.token = res.Headers.Item("X-Subject-Token")
          End If
          Exit While
        End Using
      Catch ex As SimpleWebException
        ' A keep-alive failure loops to rebuild and resend the request; 401 means the credentials
        ' were rejected and is not retried.
        If ex.Status = WebExceptionStatus.KeepAliveFailure Then
          'Retry
        ElseIf ex.StatusCode = 401 Then
          Throw New UnauthorizedException(ex, True)
        ElseIf ex.StatusCode = 404 Then
          Throw
        Else
          Throw
        End If
      End Try
    End While
    If Me.AuthType = AuthType.TempAuth Then
    ElseIf Me.AuthType = AuthType.KeyStoneV20 Then
      Try
        ' Takes publicURL from each endpoint of every catalog service named swift; if several
        ' qualify, the last one wins. A missing key or malformed JSON is reported as an invalid
        ' server response that carries the raw body.
        Dim jo As JsonObject = JsonObject.ReadJson(jsonstring)
        Dim svc As JsonObject = jo("access")("serviceCatalog")
        For i As Integer = 0 To svc.Array.Count - 1
          Dim name As String = svc(i)("name").String
          If name = "swift" Then
            Dim eps As JsonObject = svc(i)("endpoints")
            For j As Integer = 0 To eps.Array.Count - 1
              If eps(j).Hash.ContainsKey("publicURL") Then
                rslt.endpoint = eps(j)("publicURL").String
              End If
            Next
          End If
        Next
        rslt.expires = jo("access")("token")("expires").GetAsDateTime
        rslt.token = jo("access")("token")("id").String
      Catch ex As Exception
        Throw New InvalidServerResponseException("invalid json string" + vbCrLf + jsonstring)
      End Try
    ElseIf Me.AuthType = AuthType.KeyStoneV3 Then
      Try
        ' Same catalog walk for v3: the url of the last endpoint whose interface is public, under
        ' services named swift.
        Dim jo As JsonObject = JsonObject.ReadJson(jsonstring)
        Dim cat As JsonObject = jo("token")("catalog")
        For i As Integer = 0 To cat.Array.Count - 1
          Dim name As String = cat(i)("name").String
          If name = "swift" Then
            Dim eps As JsonObject = cat(i)("endpoints")
            For j As Integer = 0 To eps.Array.Count - 1
              If eps(j)("interface").String = "public" Then
                rslt.endpoint = eps(j)("url").String
              End If
            Next
          End If
        Next
        rslt.expires = jo("token")("expires_at").GetAsDateTime
      Catch ex As Exception
        Throw New InvalidServerResponseException("invalid json string" + vbCrLf + jsonstring)
      End Try
    End If
    Dim setting As SwiftConnectionSetting = DirectCast(Me.ConnectionSetting, SwiftConnectionSetting)
    If String.IsNullOrEmpty(setting.OverrideSwiftAddress) Then
      rslt.originalendpoint = rslt.endpoint
    Else
      If setting.OverrideSwiftAddress.Contains(":") Then
        rslt.originalendpoint = rslt.endpoint
        Dim orguri As New Uri(rslt.endpoint)
        rslt.endpoint = orguri.Scheme + "://" + setting.OverrideSwiftAddress + orguri.AbsolutePath
      Else
        rslt.originalendpoint = rslt.endpoint
        Dim orguri As New Uri(rslt.endpoint)
        If orguri.IsDefaultPort Then
          rslt.endpoint = orguri.Scheme + "://" + setting.OverrideSwiftAddress + orguri.AbsolutePath
        Else
          rslt.endpoint = orguri.Scheme + "://" + setting.OverrideSwiftAddress + ":" & orguri.Port & orguri.AbsolutePath
        End If
      End If
    End If
    Return rslt
  End Function

#End Region

#Region "Basic"

  ''' <summary>
  ''' Returns metadata for a URI. The root is built without a request; anything else is read with
  ''' HEAD and parsed by InnerParseResponse.
  ''' </summary>
  Public Overrides Function GetInfo(targeturi As System.Uri) As ResourceInfo
    CheckUri(targeturi)

    ' The root stands for the account's list of containers and cannot be copied, deleted, moved or
    ' renamed.
    If targeturi.LocalPath = "/" Then
      Dim fi As New ResourceInfo
      fi.IsCollection = True
      fi.Id = New ResourceId(New Uri(Me.UriScheme + ":/"), Me)
      fi.CanCopy = False
      fi.CanDelete = False
      fi.CanMove = False
      fi.CanRename = False
      fi.CanSetInfo = False
      Return fi
    End If

    ' One credential refresh is allowed per call; a second 401 is reported as unauthorized.
    Dim canRefresh As Boolean = True
    While True
      ' A new request is built on every pass because an HttpWebRequest cannot be sent twice.
      Dim req As HttpWebRequest = Me.CreateRequest(EscapeLocalPath(targeturi))
      req.Method = "HEAD"
      Try
        Using res As HttpWebResponse = Me.GetResponse(req, True)
          Return Me.InnerParseResponse(res, targeturi, False)
        End Using
      Catch ex As SimpleWebException
        If ex.Status = WebExceptionStatus.KeepAliveFailure Then
          'Retry
        ElseIf ex.Status = WebExceptionStatus.TrustFailure Then
          ' A trust failure with a recorded certificate error is reported together with that
          ' error, so the caller can see why validation failed.
          If Me.ConnectionSetting.LastCertError <> SslPolicyErrors.None Then
            Throw New RemoteCertificateErrorException(ex, Me.ConnectionSetting.LastCertError)
          Else
            Throw
          End If
        ElseIf ex.StatusCode = 401 Then
          If canRefresh Then
            canRefresh = False
            Me.RefreshFileApiCredential()
          Else
            Throw New UnauthorizedException(ex, True)
          End If
        ElseIf ex.StatusCode = 404 Then
          ' A path inside a container may be a folder that exists only as a name prefix, so HEAD
          ' finds nothing. The parent listing is searched for an entry with the same URI, ignoring
          ' the trailing slash; for example swift:/box/dir/ is found as the placeholder listed for
          ' swift:/box/. Containers and the root never take this path.
          If targeturi.Segments.Length >= 3 Then
            Dim list As ResourceInfo() = Me.InnerGetEntries(UriUtil.GetParent(targeturi))
            For i As Integer = 0 To list.Length - 1
              If UriUtil.UriEquals(UriUtil.RemoveLastSlash(list(i).Id.Uri), UriUtil.RemoveLastSlash(targeturi), False) Then
                Return list(i)
              End If
            Next
          End If
          Throw New RemoteResourceNotFoundException(targeturi, ex)
        Else
          Throw
        End If
      End Try
    End While
    Throw New InvalidOperationException
  End Function

  Public Overrides Function GetEntries(id As ResourceId) As ResourceInfo()
    Return InnerGetEntries(id.Uri)
  End Function

  ''' <summary>
  ''' Joins the parent URI and the name, then delegates to the URI overload.
  ''' </summary>
  Public Overrides Function GetInfo(parentid As ResourceId, name As String) As ResourceInfo
    Return GetInfo(UriUtil.CombineName(parentid.Uri, name))
  End Function

  ''' <summary>
  ''' Lists the direct children of the root, a container, or a folder inside a container with one
  ''' JSON GET. delimiter=/ folds deeper names into subdir entries.
  ''' </summary>
  Private Function InnerGetEntries(targeturi As Uri) As ResourceInfo()

    CheckUri(targeturi)

    Dim bucket As String = Nothing
    Dim path As String

    ' The segment count picks the listing. swift:/ has one segment and lists the account's
    ' containers; swift:/box/ has two and lists box from the top; deeper URIs list by prefix.
    ' bucket stays Nothing for the root, which InnerParseJson reads as a container listing.
    If targeturi.Segments.Length = 1 Then
      path = ""
    ElseIf targeturi.Segments.Length = 2 Then
      bucket = targeturi.Segments(1)
      While bucket.EndsWith("/")
        bucket = bucket.Substring(0, bucket.Length - 1)
      End While
      path = "/" + bucket + "?prefix=&delimiter=/"
    Else
      bucket = targeturi.Segments(1)
      While bucket.EndsWith("/")
        bucket = bucket.Substring(0, bucket.Length - 1)
      End While
      path = ""
      ' For swift:/box/a/b/ the local path splits into box, a and b; the parts after the container
      ' are escaped again and joined as a/b, giving /box?prefix=a/b/&delimiter=/.
      Dim spath As String() = targeturi.LocalPath.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
      For i As Integer = 1 To spath.Length - 1
        path = path & "/" & EscapeDataString(spath(i))
      Next
      While path.StartsWith("/")
        path = path.Substring(1)
      End While
      While path.EndsWith("/")
        path = path.Substring(0, path.Length - 1)
      End While
      path = "/" + bucket + "?prefix=" + path + "/&delimiter=/"
    End If

    Dim canRefresh As Boolean = True
    Dim body As String
    While True
      Dim req As HttpWebRequest = Me.CreateRequest(path)
      req.Method = "GET"
      req.Accept = "application/json"
      Try
        Using res As HttpWebResponse = Me.GetResponse(req, True)
          body = Me.GetResponseBody(res)
        End Using
        Exit While
      Catch ex As SimpleWebException
        If ex.Status = WebExceptionStatus.KeepAliveFailure Then
          'Retry
        ElseIf ex.Status = WebExceptionStatus.TrustFailure Then
          If Me.ConnectionSetting.LastCertError <> SslPolicyErrors.None Then
            Throw New RemoteCertificateErrorException(ex, Me.ConnectionSetting.LastCertError)
          Else
            Throw
          End If
        ElseIf ex.StatusCode = 401 Then
          If canRefresh Then
            canRefresh = False
            Me.RefreshFileApiCredential()
          Else
            Throw New UnauthorizedException(ex, True)
          End If
        ElseIf ex.StatusCode = 404 Then
          Throw New RemoteResourceNotFoundException(targeturi, ex)
        Else
          Throw
        End If
      End Try
    End While
    Dim jo As JsonObject
    Try
      ' A body that is not valid JSON is reported as an invalid server response.
      jo = JsonObject.ReadJson(body)
    Catch ex As Exception
      Throw New InvalidServerResponseException("cannot parse json object")
    End Try
    ' First pass covers real objects. Files are replaced by GetInfo's result for their id;
    ' directory markers are kept as parsed and their last names are saved in plcs.
    Dim rs As New List(Of ResourceInfo)
    Dim plcs As New List(Of String)
    For i As Integer = 0 To jo.Array.Count - 1
      If jo(i).Hash.ContainsKey("subdir") Then
        'nop
      Else
        Dim ent As ResourceInfo = Me.InnerParseJson(jo.Array(i), bucket)
        If Not ent.IsCollection Then
          rs.Add(GetInfo(ent.Id))
        Else
          rs.Add(ent)
          plcs.Add(UriUtil.GetLastName(ent.Id.Uri))
        End If
      End If
    Next
    ' Second pass: each subdir prefix becomes a placeholder folder unless a marker object with the
    ' same last name was already added, so a folder backed by both appears once. For example,
    ' subdir a/b/c/ trims to a/b/c, and its last name c is checked against plcs.
    For i As Integer = 0 To jo.Array.Count - 1
      If jo(i).Hash.ContainsKey("subdir") Then
        Dim path1 As String = jo(i)("subdir").String.TrimEnd("/"c)
        Dim path2 As String = path1
        Dim xisep As Integer = path2.LastIndexOf("/"c)
        If xisep >= 0 Then
          path2 = path2.Substring(xisep).TrimStart("/"c)
        End If
        If Not plcs.Contains(path2) Then
          rs.Add(InnerCreatePlaceholder(bucket, path1))
        End If
      End If
    Next
    Return rs.ToArray
  End Function

  ''' <summary>
  ''' Turns one listing entry into a ResourceInfo. With container Nothing the entry is a container
  ''' from the account listing; otherwise it is an object of that container with the URI
  ''' scheme:/container/escaped-name.
  ''' </summary>
  Private Function InnerParseJson(json As JsonObject, container As String) As ResourceInfo
    Dim isroot As Boolean = container Is Nothing

    Dim fi As New ResourceInfo

    If json.Hash.ContainsKey("subdir") Then
      Return InnerCreatePlaceholder(container, json.Hash("subdir").String)
    End If

    Dim name As String = json.Hash("name").String
    fi.Size = json.Hash("bytes").Integer
    ' Container entries carry object count and bytes used; they may be deleted but never moved,
    ' renamed or copied.
    If isroot Then
      Dim cnt As Long = json.Hash("count").Integer
      fi.Properties.Add("count", cnt.ToString, "", False)
      Dim ct As String = "application/directory"
      fi.Properties.Add("content_type", ct, "", False)
      fi.IsCollection = True
      fi.Id = New ResourceId(New Uri(Me.UriScheme + ":/" + EscapeDataString(name) + "/"), Me)
      fi.CanMove = False
      fi.CanRename = False
      fi.CanSetInfo = False
      fi.CanCopy = False
      fi.CanDelete = True
    Else
      Dim hash As String = json.Hash("hash").StringWithDefault("")
      fi.Properties.Add("Etag", hash, "", False)

      ' last_modified is rounded to the nearest whole second: adding 500 ms and then formatting to
      ' seconds turns .600 into the next second and .400 into the same one. The reparsed value has
      ' unspecified kind, and ToLocalTime treats that as UTC.
      Dim mod_date As Date = json.Hash("last_modified").GetAsDateTime
      mod_date = Date.Parse(mod_date.AddMilliseconds(500).ToString("yyyy/MM/dd HH:mm:ss"))
      fi.LastModifiedTime = mod_date.ToLocalTime

      Dim content_type As String = json.Hash("content_type").String
      fi.Properties.Add("content_type", content_type, "", False)
      ' Zero-byte objects of type application/directory are folder markers and get a trailing
      ' slash in their id.
      If content_type = "application/directory" Then
        fi.IsCollection = True
        fi.Id = New ResourceId(New Uri(Me.UriScheme + ":/" + container + EscapeLocalName(name) + "/"), "", hash, Me)
        fi.CanMove = False
        fi.CanRename = False
        fi.CanSetInfo = False
        fi.CanCopy = False
        fi.CanDelete = True
      Else
        Dim tag As String = ""
        ' Only the exact string true sets the SLO tag; the flag is kept as a property either way.
        If json.Hash.ContainsKey("is_slo") Then
          Dim isslo As String = json.Hash("is_slo").String
          fi.Properties.Add("is_slo", isslo, "", False)
          If isslo = "true" Then
            fi.IsSplitted = True
            tag = "SLO"
          End If
        End If
        fi.IsCollection = False
        ' The tag (SLO or empty) and the hash travel with the id; Delete reads the tag to decide
        ' whether to remove segments too.
        fi.Id = New ResourceId(New Uri(Me.UriScheme + ":/" + container + EscapeLocalName(name)), tag, hash, Me)
        fi.CanMove = True
        fi.CanRename = True
        fi.CanSetInfo = False
        fi.CanCopy = True
        fi.CanDelete = True
      End If
    End If
    Return fi
  End Function

  ''' <summary>
  ''' Builds a ResourceInfo from the headers of a HEAD or PUT response for targeturi. forceslo lets
  ''' InnerCreateSLOManifest mark the result as SLO even without the X-Static-Large-Object header.
  ''' </summary>
  Private Function InnerParseResponse(res As HttpWebResponse, targeturi As Uri, forceslo As Boolean) As ResourceInfo
    ' Two segments, as in swift:/box, mean that targeturi names a container.
    Dim iscontainer As Boolean = targeturi.Segments.Length = 2

    Dim fi As New ResourceInfo
    Dim hash As String = Nothing

    If iscontainer Then

      ' Long.Parse throws if either container header is absent or not numeric.
      Dim cnt As Long = Long.Parse(res.Headers.Item("X-Container-Object-Count"))
      fi.Properties.Add("count", cnt.ToString, "", False)

      Dim size As Long = Long.Parse(res.Headers.Item("X-Container-Bytes-Used"))
      fi.Size = size
      fi.CanMove = False
      fi.CanRename = False
      fi.CanSetInfo = False
      fi.IsCollection = True
      fi.Id = New ResourceId(UriUtil.AddLastSlash(New Uri(Me.UriScheme + ":" + EscapeLocalPath(targeturi))), Me)
      fi.CanCopy = False
      fi.CanDelete = True

    Else

      Dim content_type As String = res.ContentType
      fi.Properties.Add("content_type", content_type, "", False)

      ' The ETag becomes the id's hash, which WriteStream_Closed and InnerCreateSLOManifest
      ' compare with a locally computed MD5.
      Dim etag As String = res.Headers(HttpResponseHeader.ETag)
      If etag IsNot Nothing Then
        fi.Properties.Add("Etag", etag, "", False)
        hash = etag
      End If

      Dim lmod As String = res.Headers(HttpResponseHeader.LastModified)
      Dim mod_date As Date
      ' An absent or unparsable Last-Modified leaves LastModifiedTime at its default.
      If lmod IsNot Nothing AndAlso Date.TryParse(lmod, mod_date) Then
        fi.LastModifiedTime = mod_date.ToLocalTime
      End If

      fi.CanMove = False
      fi.CanRename = False
      fi.CanSetInfo = False

      If content_type = "application/directory" Then

        ' A marker object has no meaningful content size, so -1 is used.
        fi.Size = -1
        fi.IsCollection = True
        fi.Id = New ResourceId(UriUtil.AddLastSlash(New Uri(Me.UriScheme + ":" + EscapeLocalPath(targeturi))), "", hash, Me)
        fi.CanCopy = False
        fi.CanDelete = True

      Else

        Dim tag As String = ""

        ' A DLO manifest carries X-Object-Manifest and gets the tag DLO; an SLO tag set afterwards
        ' replaces it.
        Dim xmanifest As String = res.Headers.Item("X-Object-Manifest")
        If xmanifest IsNot Nothing Then
          fi.Properties.Add("X-Object-Manifest", xmanifest, "", False)
          fi.IsSplitted = True
          tag = "DLO"
        End If

        Dim xslo As String = res.Headers.Item("X-Static-Large-Object")
        If xslo IsNot Nothing Then
          fi.Properties.Add("is_slo", xslo, "", False)
          If xslo = "True" Then
            forceslo = True
          End If
        End If

        If forceslo Then
          fi.IsSplitted = True
          tag = "SLO"
        End If

        ' For HEAD this is the object size; after a PUT the callers overwrite Size themselves.
        fi.Size = res.ContentLength
        fi.IsCollection = False
        ' File ids never end in a slash and folder ids always do, so URIs compare consistently
        ' with listing results.
        fi.Id = New ResourceId(UriUtil.RemoveLastSlash(New Uri(Me.UriScheme + ":" + EscapeLocalPath(targeturi))), tag, hash, Me)
        fi.CanCopy = True
        fi.CanMove = True
        fi.CanRename = True
        fi.CanDelete = True
      End If
    End If

    Return fi
  End Function

  ''' <summary>
  ''' Placeholder ids carry the tag placeholder and end in a slash, like other folders.
  ''' </summary>
  Private Function InnerCreatePlaceholder(container As String, name As String) As ResourceInfo
    Return InnerCreatePlaceholder(New ResourceId(UriUtil.AddLastSlash(New Uri(Me.UriScheme + ":/" + container + EscapeLocalName(name))), "placeholder", Me))
  End Function

  ''' <summary>
  ''' Placeholder folders are read-only and flagged IsMinor; a size of -1 means unknown.
  ''' </summary>
  Private Shared Function InnerCreatePlaceholder(id As ResourceId) As ResourceInfo
    Dim fi As New ResourceInfo
    fi.Size = -1
    fi.Properties.Add("content_type", "application/directory", "", False)
    fi.IsCollection = True
    fi.Id = id
    fi.CanMove = False
    fi.CanRename = False
    fi.CanSetInfo = False
    fi.CanCopy = False
    fi.CanDelete = False
    fi.IsMinor = True
    Return fi
  End Function

  ''' <summary>
  ''' Creates a folder. Directly under the root the joined URI has two segments and the PUT creates
  ''' a container; deeper down it stores a zero-length application/directory marker object. Returns
  ''' the id with a trailing slash.
  ''' </summary>
  Public Overrides Function CreateCollection(parentid As ResourceId, name As String) As ReturnedInfo
    Dim canRefresh As Boolean = True
    Dim retrycount As Integer = 0
    While True
      Dim req As HttpWebRequest = Me.CreateRequest(EscapeLocalPath(UriUtil.CombineName(parentid.Uri, name)))
      req.Method = "PUT"
      req.ContentType = "application/directory"
      req.ContentLength = 0
      Try
        Using res As HttpWebResponse = Me.GetResponse(req, True)
        End Using
        Exit While
      Catch ex As SimpleWebException
        If ex.Status = WebExceptionStatus.KeepAliveFailure Then
          'Retry
        ElseIf ex.Status = WebExceptionStatus.TrustFailure Then
          If Me.ConnectionSetting.LastCertError <> SslPolicyErrors.None Then
            Throw New RemoteCertificateErrorException(ex, Me.ConnectionSetting.LastCertError)
          Else
            Throw
          End If
        ElseIf ex.StatusCode = 500 Then
          retrycount += 1
          If retrycount <= 5 Then
            Me.ResetConnection()
            Thread.Sleep(CInt(500 * 2 ^ retrycount))
            Continue While
          End If
          Throw
        ElseIf ex.StatusCode = 401 Then
          If canRefresh Then
            canRefresh = False
            Me.RefreshFileApiCredential()
          Else
            Throw New UnauthorizedException(ex, True)
          End If
        ElseIf ex.StatusCode = 404 Then
          Throw New RemoteResourceNotFoundException(UriUtil.CombineName(parentid.Uri, name), ex)
        Else
          Throw
        End If
      End Try
    End While
    ' The returned id is built from the escaped path, so it matches the ids that listings produce.
    Return New ResourceId(UriUtil.AddLastSlash(New Uri(Me.UriScheme + ":" + EscapeLocalPath(UriUtil.AddLastSlash(UriUtil.CombineName(parentid.Uri, name))))), Me)
  End Function

  ''' <summary>
  ''' Folders below container level are emptied first by deleting each listed child recursively,
  ''' because the objects under a prefix are separate from the marker. A container (two segments) is
  ''' deleted with a single request.
  ''' </summary>
  Public Overrides Sub Delete(id As ResourceId)
    If id.IsCollection AndAlso id.Uri.Segments.Length > 2 Then
      For Each child As ResourceInfo In Me.GetEntries(id)
        Me.Delete(child.Id)
      Next
    End If
    Dim canRefresh As Boolean = True
    While True
      Dim req As HttpWebRequest
      ' With DeleteSegmentsInSlo, an SLO-tagged id is deleted with multipart-manifest=delete so
      ' the segment objects go with the manifest; otherwise only the named object is removed.
      If DeleteSegmentsInSlo AndAlso id.Tag = "SLO" Then
        req = Me.CreateRequest(EscapeLocalPath(id.Uri) + "?multipart-manifest=delete")
      Else
        req = Me.CreateRequest(EscapeLocalPath(id.Uri))
      End If

      req.Method = "DELETE"
      req.ContentLength = 0
      Try
        Using res As HttpWebResponse = Me.GetResponse(req, True)
        End Using
        Exit While
      Catch ex As SimpleWebException
        If ex.Status = WebExceptionStatus.KeepAliveFailure Then
          'Retry
        ElseIf ex.Status = WebExceptionStatus.TrustFailure Then
          If Me.ConnectionSetting.LastCertError <> SslPolicyErrors.None Then
            Throw New RemoteCertificateErrorException(ex, Me.ConnectionSetting.LastCertError)
          Else
            Throw
          End If
        ElseIf ex.StatusCode = 401 Then
          If canRefresh Then
            canRefresh = False
            Me.RefreshFileApiCredential()
          Else
            Throw New UnauthorizedException(ex, True)
          End If
        ElseIf ex.StatusCode = 404 Then
          Throw New RemoteResourceNotFoundException(id.Uri, ex)
        Else
          Throw
        End If
      End Try
    End While
  End Sub

  ''' <summary>
  ''' Server-side copy using the COPY method and a Destination header of container/object without a
  ''' leading slash. A Nothing newname keeps the source name, and a Nothing newparentid copies
  ''' within the source's parent. Retries work as in CreateCollection.
  ''' </summary>
  Public Overrides Function Copy(id As ResourceId, newparentid As ResourceId, newname As String, overwrite As Boolean) As ReturnedInfo

    Dim canRefresh As Boolean = True
    Dim retrycount As Integer = 0

    If newname Is Nothing Then newname = UriUtil.GetLastName(id.Uri)
    Dim newparenturi As Uri
    If newparentid Is Nothing Then
      newparenturi = UriUtil.GetParent(id.Uri)
    Else
      newparenturi = newparentid.Uri
    End If

    Dim targeturi As Uri = UriUtil.CombineName(newparenturi, newname)

    While True
      Dim req As HttpWebRequest = Me.CreateRequest(EscapeLocalPath(id.Uri))

      req.Accept = "application/json"
      req.Headers.Add("Destination", EscapeLocalPath(targeturi).TrimStart("/"c))
      req.Method = "COPY"
      req.ContentLength = 0
      Try
        Using res As HttpWebResponse = Me.GetResponse(req, True)
          ' The new id has no trailing slash, since only objects are copied.
          Return New ResourceId(UriUtil.RemoveLastSlash(targeturi), Me)
        End Using
      Catch ex As SimpleWebException
        If ex.Status = WebExceptionStatus.KeepAliveFailure Then
          'Retry
        ElseIf ex.Status = WebExceptionStatus.TrustFailure Then
          If Me.ConnectionSetting.LastCertError <> SslPolicyErrors.None Then
            Throw New RemoteCertificateErrorException(ex, Me.ConnectionSetting.LastCertError)
          Else
            Throw
          End If
        ElseIf ex.StatusCode = 500 Then
          retrycount += 1
          If retrycount <= 5 Then
            Me.ResetConnection()
            Thread.Sleep(CInt(500 * 2 ^ retrycount))
            Continue While
          End If
          Throw
        ElseIf ex.StatusCode = 401 Then
          If canRefresh Then
            canRefresh = False
            Me.RefreshFileApiCredential()
          Else
            Throw New UnauthorizedException(ex, True)
          End If
        ElseIf ex.StatusCode = 404 Then
          Throw New RemoteResourceNotFoundException(id.Uri, ex)
        Else
          Throw
        End If
      End Try
    End While
    Throw New InvalidOperationException
  End Function

  ''' <summary>
  ''' Moves by copying and then deleting the source; if the delete throws, the copy stays in place
  ''' and the exception propagates.
  ''' </summary>
  Public Overrides Function Move(id As ResourceId, newparentid As ResourceId, newname As String, overwrite As Boolean) As ReturnedInfo
    Dim ret As ReturnedInfo = Me.Copy(id, newparentid, newname, overwrite)
    Me.Delete(id)
    Return ret
  End Function

#End Region

#Region "Set Info"

  Public Overrides Function SetResourceInfo(info As ResourceInfo, original As ResourceInfo) As ReturnedInfo
    Throw New NotSupportedException
  End Function

  Public Overrides Function SetProperties(id As ResourceId, prop As ResourceProperties) As ReturnedInfo
    Throw New NotSupportedException
  End Function

#End Region

#Region "Read"

  ''' <summary>
  ''' Opens a ranged GET. start and length go in and come out: start &lt; 0 asks for the last length
  ''' bytes, and length &lt; 0 reads to the end. On return they describe what the server actually
  ''' sent, with 0 and the full length when it ignored the range. Both negative, or a length of 0,
  ''' is rejected.
  ''' </summary>
  Public Overrides Function OpenRead(id As ResourceId, ByRef start As Long, ByRef length As Long) As System.IO.Stream
    If start < 0 AndAlso length < 0 Then Throw New ArgumentOutOfRangeException("start")
    If length = 0 Then Throw New ArgumentOutOfRangeException("length")
    Dim rangeheaders As ExtWebHeaderCollection
    Dim res As HttpWebResponse = Nothing
    While True
      Dim req As HttpWebRequest = Me.CreateRequest(EscapeLocalPath(id.Uri))

      req.Method = "GET"
      req.Accept = "*/*"

      rangeheaders = New ExtWebHeaderCollection

      ' start 0 and length 100 give bytes=0-99; start -1 and length 100 give bytes=-100; start 10
      ' and length -1 give bytes=10-; start 10 and length 5 give bytes=10-14. start 0 with length
      ' < 0 sends no Range at all.
      If start = 0 Then
        If length >= 0 Then rangeheaders.Add("Range", "bytes=0-" + (start + length - 1).ToString)
      ElseIf start < 0 Then
        rangeheaders.Add("Range", "bytes=-" + length.ToString)
      ElseIf length < 0 Then
        rangeheaders.Add("Range", "bytes=" + start.ToString + "-")
      Else
        rangeheaders.Add("Range", "bytes=" + start.ToString + "-" + (start + length - 1).ToString)
      End If

      ' Range is a restricted header for HttpWebRequest.Headers, so it is added directly to the
      ' reflected inner collection. Accept-Encoding is removed so the range applies to the stored
      ' bytes rather than to a compressed form.
      If rangeheaders.Count > 0 Then
        Dim wh As NameValueCollection = DirectCast(WebHeader_InnerCollectionInfo.GetValue(req.Headers), NameValueCollection)
        For Each key As String In rangeheaders
          wh.Add(key, rangeheaders.Item(key))
        Next
        req.Headers.Remove(HttpRequestHeader.AcceptEncoding)
      End If
      Try
        res = Me.GetResponse(req, True)
      Catch ex As SimpleWebException
        If res IsNot Nothing Then res.Close()
        ' Unlike the other calls, a 401 here is not refreshed and retried.
        If ex.Status = WebExceptionStatus.KeepAliveFailure Then
          'Retry
          Continue While
        ElseIf ex.Status = WebExceptionStatus.TrustFailure Then
          If Me.ConnectionSetting.LastCertError <> SslPolicyErrors.None Then
            Throw New RemoteCertificateErrorException(ex, Me.ConnectionSetting.LastCertError)
          Else
            Throw
          End If
        ElseIf ex.StatusCode = 401 Then
          Throw New UnauthorizedException(ex, True)
        ElseIf ex.StatusCode = 404 Then
          Throw New RemoteResourceNotFoundException(id.Uri, ex)
        ElseIf ex.StatusCode = 416 Then
          Throw New InvalidRangeException(ex)
        Else
          Throw
        End If
      End Try
      Exit While
    End While

    ' A success outside 2xx, such as a 3xx that was not followed, is closed and reported as a
    ' protocol error.
    If CInt(res.StatusCode) < 200 OrElse CInt(res.StatusCode) >= 300 Then
      Dim ex As New SimpleWebException("Unassumed " + res.Method + " response" + vbCrLf + "Status: " & CInt(res.StatusCode), Nothing, WebExceptionStatus.ProtocolError, res)
      res.Close()
      Throw ex
    End If

    Try
      ' With DontVerifyContentRange a 206 is taken at face value and start and length stay as
      ' requested; any other success is treated as the whole object.
      If DontVerifyContentRange Then
        If res.StatusCode = HttpStatusCode.PartialContent Then
          'OK
        Else
          start = 0
          length = res.ContentLength
        End If
      Else
        ' Without Content-Range the body must be the whole object. A 206 is then a protocol
        ' violation, and a start past the end of a whole body, or any start > 0 on an empty one,
        ' is an invalid range. For example, start 500 on a 400-byte object fails, while start 0
        ' with length 100 on it returns start 0 and length 400.
        If res.Headers.Item(HttpResponseHeader.ContentRange) Is Nothing Then
          If res.StatusCode = HttpStatusCode.PartialContent Then
            Throw New InvalidServerResponseException("""206 Partial Content"" MUST contain Content-Range Header.")
          ElseIf res.ContentLength = 0 AndAlso start > 0 Then
            Throw New InvalidRangeException
          ElseIf res.ContentLength > 0 AndAlso start >= res.ContentLength Then
            Throw New InvalidRangeException
          Else
            'OK
            start = 0
            length = res.ContentLength
          End If
        Else
          ' A Content-Range answer to a request that sent no Range is rejected; otherwise
          ' ParseContentRange overwrites start and length from the header.
          If rangeheaders.Count = 0 Then
            Throw New InvalidServerResponseException("Unexpected Content-Range Header")
          End If
          FsBase.ParseContentRange(res.Headers.Item(HttpResponseHeader.ContentRange), start, length, True)
        End If
      End If
    Catch ex As InvalidServerResponseException
      res.Close()
      Throw New InvalidRangeException(ex)
    Catch
      res.Close()
      Throw
    End Try

    Dim Str As Stream = Nothing
    Try
      Str = res.GetResponseStream
      ' A compressed body is decompressed, and length becomes -1 because Content-Length counted
      ' compressed bytes. Ranged requests drop Accept-Encoding, so this mostly affects
      ' whole-object reads.
      If res.Headers.Item(HttpResponseHeader.ContentEncoding) IsNot Nothing Then
        Dim cenc As String = res.Headers.Item(HttpResponseHeader.ContentEncoding).ToLowerInvariant
        If cenc = "gzip" OrElse cenc = "x-gzip" Then
          Str = New GZipStream(Str, CompressionMode.Decompress)
        ElseIf cenc = "deflate" Then
          Str = New ZlibStream(Str, CompressionMode.Decompress, False, True)
        ElseIf cenc = "br" Then
          Str = New BrotliStream(Str, CompressionMode.Decompress)
        Else
          Throw New InvalidServerResponseException("invalid content encoding")
        End If
        length = -1
      End If
      Return New PartialStream(Str, length)
    Catch
      If Str IsNot Nothing Then Str.Close()
      Throw
    End Try

    Throw New InvalidOperationException
  End Function

#End Region

#Region "Write"

  ''' <summary>
  ''' A single PUT is used when segmenting is off or the known length fits in one segment.
  ''' Otherwise, including an unknown length (-1) with DLO or SLO, CombinedWriteStream uploads
  ''' segments. With 100 MiB segments, 100 MiB goes in one PUT, and 250 MiB becomes segments of 100,
  ''' 100 and 50 MiB plus a manifest.
  ''' </summary>
  Public Overrides Function OpenWrite(parentid As ResourceId, name As String, length As Long, prop As ResourceProperties) As System.IO.Stream
    If Me.LargeObjectType = LargeObjectType.None OrElse (length >= 0 AndAlso length <= Me.SegmentSize) Then
      Return InnerOpenWrite(UriUtil.CombineName(parentid.Uri, name), Nothing, length)
    ElseIf Me.LargeObjectType = LargeObjectType.DLO OrElse Me.LargeObjectType = LargeObjectType.SLO Then
      Return New CombinedWriteStream(Me, parentid.Uri, name, length, Me.SegmentSize)
    Else
      Throw New NotSupportedException("Invalid Large Object Type")
    End If
  End Function

  ''' <summary>
  ''' Makes the same choice as OpenWrite for replacing an existing object; segments are named after
  ''' the object's last name inside its parent.
  ''' </summary>
  Public Overrides Function OpenWriteOver(id As ResourceId, length As Long) As System.IO.Stream
    If Me.LargeObjectType = LargeObjectType.None OrElse (length >= 0 AndAlso length <= Me.SegmentSize) Then
      Return InnerOpenWrite(id.Uri, Nothing, length)
    ElseIf Me.LargeObjectType = LargeObjectType.DLO OrElse Me.LargeObjectType = LargeObjectType.SLO Then
      Return New CombinedWriteStream(Me, UriUtil.GetParent(id.Uri), UriUtil.GetLastName(id.Uri), length, Me.SegmentSize)
    Else
      Throw New NotSupportedException("Invalid Large Object Type")
    End If
  End Function

  ''' <summary>
  ''' Resuming is not done in place: the object is rewritten from byte 0. start 100 with length 50
  ''' becomes a fresh upload of length 150, and start is set to 0 so the caller knows to send
  ''' everything again.
  ''' </summary>
  Public Overrides Function OpenWriteResume(id As ResourceId, ByRef start As Long, ByRef length As Long) As System.IO.Stream
    If length >= 0 Then length += start
    start = 0
    Return OpenWriteOver(id, length)
  End Function

  ''' <summary>
  ''' Starts a PUT and returns a stream over its body. Known lengths are sent with Content-Length
  ''' and unknown ones chunked; buffering is off so bytes go out as they are written. The response
  ''' is read in WriteStream_Closed when the stream is closed.
  ''' </summary>
  Private Function InnerOpenWrite(target As Uri, contentrange As String, length As Long) As Stream
    CheckUri(target)
    Dim req As HttpWebRequest = Nothing
    Dim reqstr As Stream = Nothing
    CheckUri(target)
    While True
      Try
        req = Me.CreateRequest(EscapeLocalPath(target))
        req.Method = "PUT"
        req.AllowWriteStreamBuffering = False
        If length >= 0 Then
          req.SendChunked = False
          req.ContentLength = length
        Else
          req.SendChunked = True
        End If
        req.ContentType = "application/octet-stream"
        If contentrange IsNot Nothing Then
          req.Headers.Add(HttpRequestHeader.ContentRange, contentrange)
        End If
        reqstr = Me.GetRequestStream(req)
        Exit While
      Catch ex As SimpleWebException
        If ex.Status = WebExceptionStatus.KeepAliveFailure Then
          'Retry
        ElseIf ex.Status = WebExceptionStatus.TrustFailure Then
          If Me.ConnectionSetting.LastCertError <> SslPolicyErrors.None Then
            Throw New RemoteCertificateErrorException(ex, Me.ConnectionSetting.LastCertError)
          Else
            Throw
          End If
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
    End While
    Dim nstr As CloseNotifyStream = Nothing
    Try
      ' Unless DontCheckHash is set, an MD5 is computed over the written bytes for comparison with
      ' the response ETag.
      If Me.DontCheckHash Then
        nstr = New CloseNotifyStream(New PartialStream(reqstr, length))
      Else
        nstr = New CloseNotifyStream(New HashWriteStream(New MD5CryptoServiceProvider, New PartialStream(reqstr, length)))
      End If
      AddHandler nstr.CloseEvent, AddressOf WriteStream_Closed
    Catch
      If reqstr IsNot Nothing Then reqstr.Close()
      Throw
    End Try
    ' Tag layout read by WriteStream_Closed and CloseWrite: the request, the target URI, the
    ' result (a ResourceId until the close succeeds, then the parsed ResourceInfo), Nothing at
    ' index 3, and the declared length.
    nstr.Tag = New Object() {req, target, New ResourceId(target, Me), Nothing, length}
    Return nstr
  End Function

  ''' <summary>
  ''' Uploads an SLO manifest that lists the segments in order as JSON objects with path
  ''' (container/object, no leading slash), etag and size_bytes, then checks the returned ETag. The
  ''' expected value is the MD5 of all segment etags joined in order, as uppercase hex in double
  ''' quotes; etags e1 and e2 hash the string e1e2.
  ''' </summary>
  Private Function InnerCreateSLOManifest(target As Uri, sinfos As SegmentInfo()) As ReturnedInfo
    CheckUri(target)
    Dim req As HttpWebRequest = Nothing

    CheckUri(target)

    Dim totalsize As Long = 0
    Dim listjson As String = "["
    Dim listetag As String = ""
    For i As Integer = 0 To sinfos.Length - 1
      If i > 0 Then listjson &= ","
      listjson &= "{""path"": " & JsonObject.EscapeString(sinfos(i).path.LocalPath.TrimStart("/"c)) & ""
      listjson &= ",""etag"":" & JsonObject.EscapeString(sinfos(i).etag) & ""
      listjson &= ",""size_bytes"":" & sinfos(i).size.ToString & "}"
      totalsize += sinfos(i).size
      listetag &= sinfos(i).etag
    Next
    listjson &= "]"
    Dim listbyte As Byte() = System.Text.Encoding.UTF8.GetBytes(listjson)
    While True
      Try
        req = Me.CreateRequest(EscapeLocalPath(target) + "?multipart-manifest=put")
        req.Method = "PUT"
        req.AllowWriteStreamBuffering = False
        req.ContentLength = listbyte.Length
        req.ContentType = "application/json; charset=""utf-8"""
        Using str As Stream = Me.GetRequestStream(req)
          str.Write(listbyte, 0, listbyte.Length)
        End Using
        Using res As HttpWebResponse = Me.GetResponse(req, True)
          Dim fi As ResourceInfo = Me.InnerParseResponse(res, target, True)
          ' The PUT response describes the manifest, not the content, so the size is replaced with
          ' the sum of the segment sizes.
          fi.Size = totalsize
          Dim prg As New MD5CryptoServiceProvider
          prg.ComputeHash(System.Text.Encoding.UTF8.GetBytes(listetag))
          Dim myhash As String = """"
          For j As Integer = 0 To prg.Hash.Length - 1
            myhash &= prg.Hash(j).ToString("X2")
          Next
          myhash &= """"
          If fi.Id.Hash.ToUpperInvariant <> myhash Then
            Throw New HashMismatchException
          End If
          Return fi
        End Using
      Catch ex As SimpleWebException
        If ex.Status = WebExceptionStatus.KeepAliveFailure Then
          'Retry
        ElseIf ex.Status = WebExceptionStatus.TrustFailure Then
          If Me.ConnectionSetting.LastCertError <> SslPolicyErrors.None Then
            Throw New RemoteCertificateErrorException(ex, Me.ConnectionSetting.LastCertError)
          Else
            Throw
          End If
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
    End While
    Throw New InvalidOperationException
  End Function

  ''' <summary>
  ''' Stores a zero-length object whose X-Object-Manifest names the segment prefix
  ''' (container/name_segments), so reads of it join the objects under that prefix. size is the
  ''' total of the segments, because the manifest itself has no content.
  ''' </summary>
  Private Function InnerCreateDLOManifest(target As Uri, size As Long, containerprefix As Uri) As ReturnedInfo
    CheckUri(target)
    Dim req As HttpWebRequest = Nothing

    CheckUri(target)

    While True
      Try
        req = Me.CreateRequest(EscapeLocalPath(target))
        req.Method = "PUT"
        req.AllowWriteStreamBuffering = False
        req.ContentLength = 0
        req.Headers.Add("X-Object-Manifest", EscapeLocalPath(containerprefix).TrimStart("/"c))
        ' Opening and disposing the request stream with nothing written sends the empty body
        ' before the response is read.
        Using str As Stream = Me.GetRequestStream(req)
        End Using
        Using res As HttpWebResponse = Me.GetResponse(req, True)
          Dim rs As ResourceInfo = Me.InnerParseResponse(res, target, False)
          rs.IsSplitted = True
          rs.Size = size
          Return rs
        End Using
      Catch ex As SimpleWebException
        If ex.Status = WebExceptionStatus.KeepAliveFailure Then
          'Retry
        ElseIf ex.Status = WebExceptionStatus.TrustFailure Then
          If Me.ConnectionSetting.LastCertError <> SslPolicyErrors.None Then
            Throw New RemoteCertificateErrorException(ex, Me.ConnectionSetting.LastCertError)
          Else
            Throw
          End If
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
    End While
    Throw New InvalidOperationException
  End Function

  ''' <summary>
  ''' Closing a CombinedWriteStream builds its manifest and exposes the result. Closing a plain
  ''' upload stream raises the handler that fills tag slot 2 with the ResourceInfo; if that handler
  ''' failed, slot 2 still holds the bare ResourceId.
  ''' </summary>
  Public Overrides Function CloseWrite(st As System.IO.Stream) As ReturnedInfo
    st.Close()
    Dim cw As CombinedWriteStream = TryCast(st, CombinedWriteStream)
    If cw IsNot Nothing Then
      Return cw.ReturenedInfo
    Else
      Dim cn As CloseNotifyStream = TryCast(st, CloseNotifyStream)
      Return DirectCast(DirectCast(cn.Tag, Object())(2), ReturnedInfo)
    End If
  End Function

  ''' <summary>
  ''' Finishes a single PUT when its stream closes. It reads the response, requires a 2xx status,
  ''' and parses the headers into a ResourceInfo whose size is the declared length, stored in tag
  ''' slot 2. It then compares the server ETag with the local MD5 as uppercase hex. Errors are
  ''' raised from the close, so callers of Close see upload failures.
  ''' </summary>
  Protected Sub WriteStream_Closed(sender As Object, e As EventArgs)
    Dim cn As CloseNotifyStream = DirectCast(sender, CloseNotifyStream)
    Dim tag As Object() = DirectCast(cn.Tag, Object())
    Dim req As HttpWebRequest = DirectCast(tag(0), HttpWebRequest)
    Dim body As String
    Dim info As ResourceInfo
    Dim targeturi As Uri = DirectCast(tag(1), Uri)
    Try
      ' False because GetRequestStream already logged this request when the upload began.
      Using res As HttpWebResponse = Me.GetResponse(req, False)
        If CInt(res.StatusCode) < 200 OrElse CInt(res.StatusCode) >= 300 Then
          Throw New SimpleWebException("Unassumed " + res.Method + " response" + vbCrLf + "Status: " & CInt(res.StatusCode), Nothing, WebExceptionStatus.ProtocolError, res)
        End If
        body = Me.GetResponseBody(res)
        info = Me.InnerParseResponse(res, targeturi, False)
        info.Size = DirectCast(tag(4), Long)
        tag(2) = info
      End Using
    Catch ex As SimpleWebException
      If ex.Status = WebExceptionStatus.TrustFailure Then
        If Me.ConnectionSetting.LastCertError <> SslPolicyErrors.None Then
          Throw New RemoteCertificateErrorException(ex, Me.ConnectionSetting.LastCertError)
        Else
          Throw
        End If
      ElseIf ex.StatusCode = 401 Then
        Throw New UnauthorizedException(ex, True)
      ElseIf ex.StatusCode = 404 Then
        Throw New RemoteResourceNotFoundException(targeturi, ex)
      Else
        Throw
      End If
    End Try
    If Me.DontCheckHash = False Then
      Dim hw As HashWriteStream = CType(cn.BaseStream, HashWriteStream)
      Dim hash As String = ""
      For i As Integer = 0 To hw.Hash.Length - 1
        hash &= hw.Hash(i).ToString("X2")
      Next
      ' A response without an ETag skips the comparison.
      If info.Id.Hash IsNot Nothing AndAlso info.Id.Hash.ToUpperInvariant <> hash Then
        Throw New HashMismatchException
      End If
    End If
  End Sub

#End Region

#Region "Lock"

  Public Overrides Function GetLock(id As ResourceId, owner As String, timeoutseconds As Integer, scope As LockScope) As String
    Throw New NotImplementedException()
  End Function

  Public Overrides Sub ReleaseLock(id As ResourceId, locktoken As String)
    Throw New NotImplementedException()
  End Sub

#End Region

#Region "Logging"

  ''' <summary>
  ''' Builds an authenticated request for a path relative to the storage endpoint, for example
  ''' /box/a%20b; an empty path addresses the account itself. Logs in first if no credential is
  ''' cached.
  ''' </summary>
  Private Function CreateRequest(targetpath As String) As HttpWebRequest
    If Me.FileApiCredential Is Nothing Then
      Me.RefreshFileApiCredential()
    End If
    Dim target As New Uri(Me.FileApiCredential.endpoint + targetpath)
    ' Each new service point is limited to one connection with Expect: 100-continue and is
    ' remembered so ResetConnection can close it.
    Dim sp As ServicePoint = ServicePointManager.FindServicePoint(target, Me.Proxy)
    If Not Me.pServicePointList.Contains(sp) Then
      Me.pServicePointList.Add(sp)
      sp.ConnectionLimit = 1
      sp.Expect100Continue = True
    End If

    Dim req As HttpWebRequest
    req = DirectCast(HttpWebRequest.Create(target), HttpWebRequest)
    req.ConnectionGroupName = Me.GroupName
    req.UserAgent = Me.ClientName
    req.KeepAlive = True
    req.Proxy = Me.Proxy
    req.ReadWriteTimeout = Me.ReadWriteTimeout
    req.Timeout = Me.ConnectTimeout
    req.AllowAutoRedirect = True
    req.AllowWriteStreamBuffering = False
    req.SendChunked = False
    req.Headers.Add("X-Auth-Token", Me.FileApiCredential.token)

    ' Accept-Encoding lists the allowed codings in the order deflate, gzip, br, giving "deflate,
    ' gzip, br" when none is disabled; when all three are disabled the header is left out.
    Dim lst As New List(Of String)
    If Me.DontRequestDeflate = False Then
      lst.Add("deflate")
    End If
    If Me.DontRequestGzip = False Then
      lst.Add("gzip")
    End If
    If Me.DontRequestBrotli = False Then
      lst.Add("br")
    End If
    If lst.Count > 0 Then req.Headers.Add(HttpRequestHeader.AcceptEncoding, String.Join(", ", lst.ToArray))

    Return req
  End Function

  ''' <summary>
  ''' Like CreateRequest but for the login endpoint: an absolute URI, no token header, no
  ''' Accept-Encoding, and keep-alive off.
  ''' </summary>
  Protected Function CreateRequest_Auth(target As Uri) As HttpWebRequest
    Dim sp As ServicePoint = ServicePointManager.FindServicePoint(target, Me.Proxy)
    If Not Me.pServicePointList.Contains(sp) Then
      Me.pServicePointList.Add(sp)
      sp.ConnectionLimit = 1
      sp.Expect100Continue = True
    End If

    Dim req As HttpWebRequest
    req = DirectCast(HttpWebRequest.Create(target), HttpWebRequest)
    req.ConnectionGroupName = Me.GroupName
    req.UserAgent = Me.ClientName
    req.KeepAlive = False
    req.Proxy = Me.Proxy
    req.ReadWriteTimeout = Me.ReadWriteTimeout
    req.Timeout = Me.ConnectTimeout
    req.AllowAutoRedirect = True
    req.AllowWriteStreamBuffering = False
    req.SendChunked = False

    Return req
  End Function

  ''' <summary>
  ''' Replaces the values of token and key headers with asterisks in log output; header names match
  ''' regardless of case.
  ''' </summary>
  Private Shared Function MaskSecretHeader(key As String, value As String) As String
    If String.Equals(key, "X-Auth-Token", StringComparison.OrdinalIgnoreCase) OrElse
       String.Equals(key, "X-Auth-Key", StringComparison.OrdinalIgnoreCase) OrElse
       String.Equals(key, "X-Storage-Token", StringComparison.OrdinalIgnoreCase) OrElse
       String.Equals(key, "X-Subject-Token", StringComparison.OrdinalIgnoreCase) Then
      Return "********"
    End If
    Return value
  End Function

  ''' <summary>
  ''' Waits up to ConnectTimeout ms for the response and logs the request, when notreqstream is
  ''' True, and the response headers. A timeout aborts the request and raises a Timeout WebException
  ''' inside the Try, so, like any other WebException, it is logged, has its body read and decoded,
  ''' and leaves as a SimpleWebException. The failed response is always closed.
  ''' </summary>
  Protected Function GetResponse(request As HttpWebRequest, notreqstream As Boolean) As HttpWebResponse
    Dim str As String
    If notreqstream Then
      str = "Request To " + request.RequestUri.Authority
      str &= vbCrLf + "> " + request.Method + " " + request.RequestUri.PathAndQuery + " HTTP/" + request.ProtocolVersion.ToString()
      For Each key As String In request.Headers.Keys
        str &= vbCrLf + "> " + key + ": " + MaskSecretHeader(key, request.Headers.Item(key))
      Next
      OnLogMessage(str)
    End If
    Dim ar As IAsyncResult
    Dim result As HttpWebResponse = Nothing
    Try
      ar = HttpHelper.BeginWithoutContext(Function() request.BeginGetResponse(Nothing, Nothing))
      If ar.AsyncWaitHandle.WaitOne(Me.ConnectTimeout, False) = False Then
        Try
          request.Abort()
          result = DirectCast(request.EndGetResponse(ar), HttpWebResponse)
        Catch ex As WebException
          Throw New WebException("Timeout1", Nothing, WebExceptionStatus.Timeout, ex.Response)
        End Try
        'Retry
        Throw New WebException("Timeout2", Nothing, WebExceptionStatus.Timeout, result)
      End If
      result = DirectCast(request.EndGetResponse(ar), HttpWebResponse)
    Catch ex As WebException
      Dim res As WebResponse = ex.Response
      Try
        str = ex.ToString + vbCrLf
        If TypeOf res Is HttpWebResponse AndAlso DirectCast(res, HttpWebResponse) IsNot Nothing Then
          str &= "<" & "HTTP/" + DirectCast(res, HttpWebResponse).ProtocolVersion.ToString + " " + (CInt(DirectCast(res, HttpWebResponse).StatusCode)).ToString + " " + DirectCast(res, HttpWebResponse).StatusDescription
          For Each key As String In res.Headers.Keys
            str &= vbCrLf + "< " + key + ": " + MaskSecretHeader(key, res.Headers.Item(key))
          Next
        End If
        OnLogMessage(str)

        Dim rbody As String = Nothing
        If res IsNot Nothing Then
          Try
            Using rstr = res.GetResponseStream
              Dim rstr2 As Stream = rstr
              If res.Headers.Item(HttpResponseHeader.ContentEncoding) IsNot Nothing Then
                Dim cenc As String = res.Headers.Item(HttpResponseHeader.ContentEncoding).ToLowerInvariant
                If cenc = "gzip" OrElse cenc = "x-gzip" Then
                  rstr2 = New GZipStream(rstr, CompressionMode.Decompress)
                ElseIf cenc = "deflate" Then
                  rstr2 = New ZlibStream(rstr, CompressionMode.Decompress, False, True)
                ElseIf cenc = "br" Then
                  rstr2 = New BrotliStream(rstr, CompressionMode.Decompress)
                Else
                  Throw New InvalidServerResponseException("invalid content encoding")
                End If
              End If
              Using srdr As New System.IO.StreamReader(rstr2)
                rbody = srdr.ReadToEnd
              End Using
            End Using
          Catch
          End Try
        End If
        Throw New SimpleWebException(ex, rbody)
      Finally
        If res IsNot Nothing Then res.Close()
      End Try
    End Try
    ' On success only the status line and headers are logged; the body is left for the caller to
    ' read.
    str = "<" & "HTTP/" + result.ProtocolVersion.ToString + " " + (CInt(result.StatusCode)).ToString + " " + result.StatusDescription
    For Each key As String In result.Headers.Keys
      str &= vbCrLf + "< " + key + ": " + MaskSecretHeader(key, result.Headers.Item(key))
    Next
    OnLogMessage(str)

    Return result
  End Function

  ''' <summary>
  ''' Bodies are decoded as UTF-8.
  ''' </summary>
  Protected Function GetResponseBody(res As HttpWebResponse) As String
    Return Me.GetResponseBody(res, System.Text.Encoding.UTF8)
  End Function

  ''' <summary>
  ''' Removes a UTF-8 byte order mark (EF BB BF) when the encoding is UTF-8 (code page 65001) and
  ''' the body is longer than three bytes, then logs only the decoded length, not the content.
  ''' </summary>
  Private Function GetResponseBody(res As HttpWebResponse, encoding As Encoding) As String
    Dim resstr As String
    Dim rslt As Byte() = GetResponseBodyInBytes(res)
    resstr = encoding.GetString(rslt)
    If encoding.CodePage = 65001 AndAlso rslt.Length > 3 AndAlso rslt(0) = &HEF AndAlso rslt(1) = &HBB AndAlso rslt(2) = &HBF Then
      resstr = encoding.GetString(rslt, 3, rslt.Length - 3)
    Else
      resstr = encoding.GetString(rslt)
    End If
    OnLogMessage("<  [MESSAGEBODY LENGTH:" + resstr.Length.ToString + "]")
    Return resstr
  End Function

  ''' <summary>
  ''' Reads the whole body in 1024-byte chunks, decompressing gzip, deflate or br; any other coding
  ''' is read as it is. Both the stream and the response are closed, so the response cannot be read
  ''' again.
  ''' </summary>
  Private Shared Function GetResponseBodyInBytes(res As HttpWebResponse) As Byte()
    Dim lis As List(Of Byte()) = New List(Of Byte())
    Dim buflen As Integer = 0
    Dim rstr As System.IO.Stream = res.GetResponseStream
    Try

      If res.Headers.Item(HttpResponseHeader.ContentEncoding) IsNot Nothing Then
        Dim cenc As String = res.Headers.Item(HttpResponseHeader.ContentEncoding).ToLowerInvariant
        If cenc = "gzip" OrElse cenc = "x-gzip" Then
          rstr = New GZipStream(rstr, CompressionMode.Decompress)
        ElseIf cenc = "deflate" Then
          rstr = New ZlibStream(rstr, CompressionMode.Decompress, False, True)
        ElseIf cenc = "br" Then
          rstr = New BrotliStream(rstr, CompressionMode.Decompress)
        End If
      End If
      Do
        Dim buf As Byte() = New Byte(&H3FF) {}
        Dim len As Integer = rstr.Read(buf, 0, buf.Length)
        If len = 0 Then Exit Do
        ReDim Preserve buf(len - 1)
        lis.Add(buf)
        buflen += len
      Loop
    Finally
      rstr.Close()
      res.Close()
    End Try
    ' The chunks are copied into one array whose size is the total byte count; an empty body gives
    ' an empty array.
    Dim rslt As Byte() = New Byte(buflen - 1) {}
    buflen = 0
    For Each ba As Byte() In lis
      ba.CopyTo(rslt, buflen)
      buflen += ba.Length
    Next
    Return rslt
  End Function

  ''' <summary>
  ''' Logs the request, then waits up to ConnectTimeout ms for the body stream. A timeout, or any
  ''' other WebException, is logged with the response headers and body and raised as
  ''' SimpleWebException.
  ''' </summary>
  Protected Function GetRequestStream(request As HttpWebRequest) As Stream
    Dim str As String = "Request To " + request.RequestUri.Authority
    str &= vbCrLf + "> " + request.Method + " " + request.RequestUri.PathAndQuery + " HTTP/" + request.ProtocolVersion.ToString()
    For Each key As String In request.Headers.Keys
      str &= vbCrLf + "> " + key + ": " + MaskSecretHeader(key, request.Headers.Item(key))
    Next
    OnLogMessage(str)

    Dim ar As IAsyncResult
    Dim result As Stream
    Try
      ar = HttpHelper.BeginWithoutContext(Function() request.BeginGetRequestStream(Nothing, Nothing))
      If ar.AsyncWaitHandle.WaitOne(Me.ConnectTimeout, False) = False Then
        Try
          request.Abort()
          request.EndGetRequestStream(ar)
        Catch ex As WebException
          Throw New WebException("Timeout 3", Nothing, WebExceptionStatus.Timeout, ex.Response)
        End Try
        'Retry
        Throw New WebException("Timeout 4", Nothing, WebExceptionStatus.Timeout, Nothing)
      End If
      result = request.EndGetRequestStream(ar)
    Catch ex As WebException
      Dim res As WebResponse = ex.Response
      Try
        If TypeOf res Is HttpWebResponse AndAlso DirectCast(res, HttpWebResponse) IsNot Nothing Then
          str &= "<" & "HTTP/" + DirectCast(res, HttpWebResponse).ProtocolVersion.ToString + " " + (CInt(DirectCast(res, HttpWebResponse).StatusCode)).ToString + " " + DirectCast(res, HttpWebResponse).StatusDescription
          For Each key As String In res.Headers.Keys
            str &= vbCrLf + "< " + key + ": " + MaskSecretHeader(key, res.Headers.Item(key))
          Next
        End If
        OnLogMessage(str)

        Dim rbody As String = Nothing
        If res IsNot Nothing Then
          Try
            Using rstr = res.GetResponseStream
              Dim rstr2 As Stream = rstr
              If res.Headers.Item(HttpResponseHeader.ContentEncoding) IsNot Nothing Then
                Dim cenc As String = res.Headers.Item(HttpResponseHeader.ContentEncoding).ToLowerInvariant
                If cenc = "gzip" OrElse cenc = "x-gzip" Then
                  rstr2 = New GZipStream(rstr, CompressionMode.Decompress)
                ElseIf cenc = "deflate" Then
                  rstr2 = New ZlibStream(rstr, CompressionMode.Decompress, False, True)
                ElseIf cenc = "br" Then
                  rstr2 = New BrotliStream(rstr, CompressionMode.Decompress)
                Else
                  Throw New InvalidServerResponseException("invalid content encoding")
                End If
              End If
              Using srdr As New System.IO.StreamReader(rstr2)
                rbody = srdr.ReadToEnd
              End Using
            End Using
          Catch
          End Try
        End If
        Throw New SimpleWebException(ex, rbody)
      Finally
        If res IsNot Nothing Then res.Close()
      End Try
    End Try
    Return result
  End Function

  ''' <summary>
  ''' Only URIs of this file system's scheme without fragment or user info are accepted.
  ''' </summary>
  Private Sub CheckUri(target As Uri)
    If target.Scheme <> Me.UriScheme Then Throw New NotSupportedException("Scheme of target Uri is not supported.")
    If target.Fragment.Length > 0 Then Throw New NotSupportedException("Target URI cannot contain fragment.")
    If target.UserInfo.Length > 0 Then Throw New NotSupportedException("Target URI cannot contain userinfo.")
  End Sub

  ''' <summary>
  ''' Escapes each slash-separated part and joins them with leading slashes, dropping empty parts:
  ''' "a//b/" gives "/a/b", and an empty name gives an empty string.
  ''' </summary>
  Private Shared Function EscapeLocalName(name As String) As String
    Dim rs As String = ""
    For Each s As String In name.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
      rs += "/" + EscapeDataString(s)
    Next
    Return rs
  End Function

  ''' <summary>
  ''' Same as EscapeLocalName for a URI's local path: swift:/box/a b/ gives /box/a%20b.
  ''' </summary>
  Private Shared Function EscapeLocalPath(target As Uri) As String
    Dim rs As String = ""
    For Each s As String In target.LocalPath.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
      rs += "/" + EscapeDataString(s)
    Next
    Return rs
  End Function

  ''' <summary>
  ''' Parentheses are escaped as well, so "a (1)" becomes a%20%281%29.
  ''' </summary>
  Private Shared Function EscapeDataString(target As String) As String
    Return Uri.EscapeDataString(target).Replace("(", "%28").Replace(")", "%29")
  End Function

#End Region

  ''' <summary>
  ''' Login result: the token sent as X-Auth-Token, the endpoint that request paths are appended to
  ''' (after any address override), the expiry, and the endpoint as the catalog gave it.
  ''' </summary>
  <Serializable()>
  Public Class SwiftTokenEndpoint
    Public token As String
    Public endpoint As String
    Public expires As DateTime
    Public originalendpoint As String
  End Class

  ''' <summary>
  ''' One uploaded segment as listed in an SLO manifest: its URI, server ETag and byte count.
  ''' </summary>
  Private Class SegmentInfo
    Public path As Uri
    Public etag As String
    Public size As Long
  End Class

  ''' <summary>
  ''' Write-only stream that splits an upload into segment objects named name_segments/00000001,
  ''' 00000002 and so on beside the target, each sent through InnerOpenWrite. On dispose it writes
  ''' an SLO or DLO manifest at the target. Each segment is capped at SegmentSize bytes, and with a
  ''' known total the last one takes the remainder.
  ''' </summary>
  Private Class CombinedWriteStream
    Inherits Stream

    Private pFs As SwiftFs
    Private pName As String
    Private pPrefixUri As Uri
    Private pTargetUri As Uri
    Private pParentUri As Uri
    Private pSplitIndex As Integer
    Private pSplitSize As Long
    Private pLength As Long
    Private pPosition As Long
    Private pCurrentLength As Long
    Private pCurrentPosition As Long
    Private pCurrentStream As Stream
    Private pSegmentInfoList As New List(Of SegmentInfo)
    Private pReturnInfo As ReturnedInfo

    ''' <summary>
    ''' The first segment is opened at once, so construction already starts a PUT. Its length is the
    ''' whole total when that fits in one segment, one segment size otherwise, or -1 (chunked) when
    ''' the total is unknown.
    ''' </summary>
    Public Sub New(fs As SwiftFs, parenturi As Uri, name As String, length As Long, splitsize As Long)
      pFs = fs
      pParentUri = parenturi
      pName = name
      pSplitSize = splitsize
      pSplitIndex = 0
      pTargetUri = UriUtil.CombineName(pParentUri, pName)
      pPrefixUri = UriUtil.CombineName(pParentUri, pName & "_segments")

      pPosition = 0
      pLength = length
      If pLength < 0 Then
        pCurrentLength = -1
      ElseIf pLength - pPosition <= pSplitSize Then
        pCurrentLength = pLength - pPosition
      Else
        pCurrentLength = pSplitSize
      End If
      pCurrentStream = pFs.InnerOpenWrite(UriUtil.CombineName(pPrefixUri, (pSplitIndex + 1).ToString("00000000")), Nothing, pCurrentLength)
      pCurrentPosition = 0
    End Sub

    Public Overrides ReadOnly Property CanRead As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property CanSeek As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property CanWrite As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property Length As Long
      Get
        Return pLength
      End Get
    End Property

    Public Overrides Property Position As Long
      Get
        Return pPosition
      End Get
      Set(value As Long)
        Throw New NotSupportedException
      End Set
    End Property

    Public Overrides Sub SetLength(value As Long)
      Throw New NotSupportedException
    End Sub

    Public Overrides Function Seek(offset As Long, origin As System.IO.SeekOrigin) As Long
      Throw New NotSupportedException
    End Function

    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
      Throw New NotSupportedException
    End Function

    Public Overrides Sub Flush()
      If pCurrentStream IsNot Nothing Then pCurrentStream.Flush()
    End Sub

    ''' <summary>
    ''' Writes across segment boundaries: when the current segment is full, the next write closes
    ''' it, records its ETag, size and URI, and opens the next. With segment size 100, a 30-byte
    ''' write at position 90 puts 10 bytes in segment one and 20 in segment two. Writing past a
    ''' known total throws before anything is written.
    ''' </summary>
    Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
      If pCurrentStream Is Nothing Then Throw New ObjectDisposedException(Me.GetType.FullName)
      If count < 0 Then Throw New ArgumentOutOfRangeException("count")
      If offset < 0 Then Throw New ArgumentOutOfRangeException("offset")
      If pLength >= 0 Then
        If pPosition + count > pLength Then Throw New ArgumentException("stream overflow", "count")
      End If
      While count <> 0
        ' A known-length segment is full at pCurrentLength, a chunked one at pSplitSize. The check
        ' runs before writing, so a segment that fills exactly stays open until more data arrives
        ' or the stream is disposed.
        If pCurrentPosition = pCurrentLength OrElse (pCurrentLength < 0 AndAlso pCurrentPosition = pSplitSize) Then
          Dim si As SegmentInfo
          Dim cn As CloseNotifyStream = DirectCast(pCurrentStream, CloseNotifyStream)
          ' pCurrentStream is cleared before closing, so if closing fails the stream is marked
          ' disposed instead of writing into a closed segment.
          pCurrentStream = Nothing
          cn.Close()
          Dim ret As ResourceInfo = DirectCast(pFs.CloseWrite(cn), ResourceInfo)
          si = New SegmentInfo
          si.etag = ret.Id.Hash
          si.size = pCurrentPosition
          si.path = ret.Id.Uri
          pSegmentInfoList.Add(si)
          pSplitIndex += 1
          If pLength < 0 Then
            pCurrentLength = -1
          ElseIf pLength - pPosition <= pSplitSize Then
            pCurrentLength = pLength - pPosition
          Else
            pCurrentLength = pSplitSize
          End If
          pCurrentStream = pFs.InnerOpenWrite(UriUtil.CombineName(pPrefixUri, (pSplitIndex + 1).ToString("00000000")), Nothing, pCurrentLength)
          pCurrentPosition = 0
        End If
        Dim wlen As Integer = count
        If pCurrentLength < 0 Then
          If wlen > pSplitSize - pCurrentPosition Then wlen = CInt(pSplitSize - pCurrentPosition)
        Else
          If wlen > pCurrentLength - pCurrentPosition Then wlen = CInt(pCurrentLength - pCurrentPosition)
        End If
        pCurrentStream.Write(buffer, offset, wlen)
        count -= wlen
        offset += wlen
        pCurrentPosition += wlen
        pPosition += wlen
      End While
    End Sub

    ''' <summary>
    ''' Closes the last open segment and writes the manifest: SLO lists every segment with its ETag,
    ''' while DLO points at the prefix with the summed size. pCurrentStream is cleared first, so a
    ''' second dispose finds it Nothing and writes no second manifest.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
      Try
        If disposing Then
          If pCurrentStream IsNot Nothing Then
            Dim cn As CloseNotifyStream = DirectCast(pCurrentStream, CloseNotifyStream)
            pCurrentStream = Nothing
            cn.Close()
            Dim ret As ResourceInfo = DirectCast(pFs.CloseWrite(cn), ResourceInfo)
            Dim si As SegmentInfo
            si = New SegmentInfo
            si.etag = ret.Id.Hash
            si.size = pCurrentPosition
            si.path = ret.Id.Uri
            pSegmentInfoList.Add(si)
            If pFs.LargeObjectType = LargeObjectType.SLO Then
              pReturnInfo = pFs.InnerCreateSLOManifest(pTargetUri, pSegmentInfoList.ToArray)
            Else
              Dim totalsize As Long = 0
              For i As Integer = 0 To pSegmentInfoList.Count - 1
                totalsize += pSegmentInfoList(i).size
              Next
              pReturnInfo = pFs.InnerCreateDLOManifest(pTargetUri, totalsize, pPrefixUri)
            End If
          End If
        End If
      Finally
        MyBase.Dispose(disposing)
      End Try
    End Sub

    ''' <summary>
    ''' Manifest result; Nothing until the stream has been disposed.
    ''' </summary>
    Public ReadOnly Property ReturenedInfo As ReturnedInfo
      Get
        Return pReturnInfo
      End Get
    End Property

  End Class

  ''' <summary>
  ''' Header collection that skips name and value validation, used to hold the Range header before
  ''' it is copied into the request's inner collection.
  ''' </summary>
  Private Class ExtWebHeaderCollection : Inherits WebHeaderCollection

    Public Overrides Sub Add(ByVal name As String, ByVal value As String)
      MyBase.AddWithoutValidate(name, value)
    End Sub

    ''' <summary>
    ''' Serializes Count, then the keys under "0" to "Count-1" and the values under "Count" to
    ''' "2·Count-1"; with one header, "0" holds its name and "1" its value.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal serializationInfo As SerializationInfo, ByVal streamingContext As StreamingContext)
      serializationInfo.AddValue("Count", MyBase.Count)
      Dim i As Integer
      For i = 0 To MyBase.Count - 1
        serializationInfo.AddValue(i.ToString(NumberFormatInfo.InvariantInfo), MyBase.GetKey(i))
        serializationInfo.AddValue((i + MyBase.Count).ToString(NumberFormatInfo.InvariantInfo), MyBase.Get(i))
      Next
    End Sub

  End Class

  ''' <summary>
  ''' Reflected private field of WebHeaderCollection, set in the shared constructor and read by
  ''' OpenRead.
  ''' </summary>
  Private Shared WebHeader_InnerCollectionInfo As System.Reflection.FieldInfo

End Class
