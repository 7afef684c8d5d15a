' Exposes an online document store under a "skydrive:" URI scheme by translating each path to a
' WebDAV URL and handing the operation to an inner WebdavFs. The top level of the tree is the list
' of libraries, fetched by SoapRequest from a SOAP web service and cached in pRootEntries.
' RootEntries loads that list on first use, and root listings and library-level copies and moves
' refresh it. ConvertMyUriToDavUri finds the library named by the first path segment and appends
' the rest of the path with a caret-based escaping, and ConvertDavUriToMyUri reverses this for
' URIs coming back. Credentials, proxy, timeouts and cookies live on the inner WebdavFs and are
' reused for the SOAP call.
Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Xml
Imports Valrador.Fs.Webdav

Public Class SkDriveFs
    Inherits FsBase

    Private Shared pDefClientName As String
    Private Shared pWevServiceUri As Uri
    ''' <summary>
    ''' Relative folder name, resolved against the parent of an item being deleted; the trailing
    ''' slash makes New Uri(trashbox, name) place the item inside this folder rather than beside it.
    ''' </summary>
    Private Shared TrashBoxName As String = "^_TrashBox/"
    Shared Sub New()
        Dim app As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim productname As String = DirectCast(app.GetCustomAttributes(GetType(Reflection.AssemblyProductAttribute), False)(0), Reflection.AssemblyProductAttribute).Product
        Dim vnum As String = app.GetName().Version.ToString(3)
        pWevServiceUri = New Uri("http://docs.live.net/SkyDocsService.svc")
        pDefClientName = productname & vnum
    End Sub

    ''' <summary>
    ''' One collection entry per library, holding the service's properties such as DavUrl and
    ''' DisplayName; stays Nothing until SoapRequest succeeds or Context is restored.
    ''' </summary>
    Private pRootEntries As List(Of ResourceInfo)
    Private basefs As New WebdavFs
    ''' <summary>
    ''' When True, Delete retries an HTTP 500 failure by moving the item into a temporary folder and
    ''' deleting that folder instead.
    ''' </summary>
    Public UseFolderDelete As Boolean = True

    ''' <summary>
    ''' Each instance starts with the assembly-derived client name and Passport authentication on
    ''' the inner WebdavFs, and forwards its log messages through OnMessage to this object's own
    ''' log.
    ''' </summary>
    Public Sub New()
        basefs.ClientName = pDefClientName
        basefs.AuthModules = New String() {"Passport"}
        basefs.UseFullUriInDestinationHeader = True
        basefs.DontUpdateProperty = True
        AddHandler basefs.LogMessage, AddressOf OnMessage
    End Sub
    Private Sub OnMessage(ByVal sender As Object, ByVal e As LogMessageEventArgs)
        OnLogMessage(e.Message)
    End Sub

#Region "Prop"
    Public Shared ReadOnly Property WebServiceUri() As Uri
        Get
            Return pWevServiceUri
        End Get
    End Property
    Public Overrides Property UserName() As String
        Get
            Return basefs.UserName
        End Get
        Set(ByVal value As String)
            basefs.UserName = value
        End Set
    End Property
    Public Overrides Property Password() As String
        Get
            Return basefs.Password
        End Get
        Set(ByVal value As String)
            basefs.Password = value
        End Set
    End Property
    Public Overrides Property GroupName() As String
        Get
            Return basefs.GroupName
        End Get
        Set(ByVal value As String)
            basefs.GroupName = value
        End Set
    End Property
    Public Overrides Property ClientName() As String
        Get
            Return basefs.ClientName
        End Get
        Set(ByVal value As String)
            basefs.ClientName = value
        End Set
    End Property
    Public Property Proxy() As IWebProxy
        Get
            Return basefs.Proxy
        End Get
        Set(ByVal value As IWebProxy)
            basefs.Proxy = value
        End Set
    End Property
    Public Property ReadWriteTimeout() As Integer
        Get
            Return basefs.ReadWriteTimeout
        End Get
        Set(ByVal value As Integer)
            basefs.ReadWriteTimeout = value
        End Set
    End Property
    Public Property ConnectTimeout() As Integer
        Get
            Return basefs.ConnectTimeout
        End Get
        Set(ByVal value As Integer)
            basefs.ConnectTimeout = value
        End Set
    End Property
    Public Property CookieContainer() As CookieContainer
        Get
            Return basefs.CookieContainer
        End Get
        Set(ByVal value As CookieContainer)
            basefs.CookieContainer = value
        End Set
    End Property

    ''' <summary>
    ''' The context is a two-element array of the inner WebdavFs context and the cached library
    ''' list. Restoring it fills pRootEntries, so RootEntries need not call SoapRequest. The setter
    ''' silently ignores values that are not an array of at least two items or whose second item is
    ''' not a List(Of ResourceInfo).
    ''' </summary>
    Public Overrides Property Context() As Object
        Get
            Return New Object() {basefs.Context, pRootEntries}
        End Get
        Set(ByVal value As Object)
            Dim ar() As Object = TryCast(value, Object())
            If ar Is Nothing OrElse ar.Length < 2 Then
                Return
            End If
            Dim lst As List(Of ResourceInfo) = TryCast(ar(1), List(Of ResourceInfo))
            If lst Is Nothing Then
                Return
            End If
            pRootEntries = lst
            basefs.Context = ar(0)
        End Set
    End Property

    Public ReadOnly Property PassportAuth() As PassportAuthHelper
        Get
            Return basefs.PassportAuth
        End Get
    End Property

    Public Overrides ReadOnly Property ProtocolType() As String
        Get
            Return "skydrive"
        End Get
    End Property

    Public Overrides ReadOnly Property LastSecureType() As SecureType
        Get
            Return basefs.LastSecureType
        End Get
    End Property

    Public Overrides ReadOnly Property CanSetTimes() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Lazy accessor: the first read triggers SoapRequest. If that request throws, the exception
    ''' propagates and the cache stays Nothing.
    ''' </summary>
    Friend ReadOnly Property RootEntries() As List(Of ResourceInfo)
        Get
            If pRootEntries Is Nothing = False Then
                Return pRootEntries
            End If

            SoapRequest()
            Return pRootEntries
        End Get
    End Property
#End Region


#Region "FsBase"
    ''' <summary>
    ''' Posts a GetWebAccountInfo SOAP request and rebuilds pRootEntries from the Library elements
    ''' in the reply. The body is encoded once before the loop so that it can be resent on every
    ''' retry.
    ''' </summary>
    Friend Sub SoapRequest()
        Dim sb As New StringBuilder(550)
        Dim sw As New StringWriter(sb)
        sw.Write("<?xml version=""1.0"" encoding=""utf-8"" ?>")
        sw.Write("<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"">")
        sw.Write("<s:Body>")
        sw.Write("<GetWebAccountInfoRequest xmlns=""http://schemas.microsoft.com/clouddocuments"">")
        sw.Write("<BaseRequest xmlns:i=""http://www.w3.org/2001/XMLSchema-instance"">")
        sw.Write("<ClientAppId>" & Me.ClientName & "</ClientAppId>")
        sw.Write("<Market>x-none</Market>")
        sw.Write("<SkyDocsServiceVersion>v1.0</SkyDocsServiceVersion>")
        sw.Write("</BaseRequest>")
        sw.Write("<GetReadWriteLibrariesOnly>false</GetReadWriteLibrariesOnly>")
        sw.Write("</GetWebAccountInfoRequest>")
        sw.Write("</s:Body></s:Envelope>")
        sw.Close()
        Dim reqbody() As Byte = System.Text.Encoding.UTF8.GetBytes(sb.ToString())
        Dim redirectcount As Integer = 0
        Dim passauth As String = Nothing
        Dim requri As Uri = pWevServiceUri
        ' Each pass sends one request. A Passport challenge or a 3xx reply loops with a new header
        ' or URI, and any other reply is parsed and ends the loop.
        While True
            Dim rq As HttpWebRequest = DirectCast(HttpWebRequest.Create(requri), HttpWebRequest)
            rq.UserAgent = Me.ClientName
            rq.Proxy = Me.Proxy
            rq.ReadWriteTimeout = Me.ReadWriteTimeout
            rq.Timeout = Me.ConnectTimeout
            rq.CookieContainer = Me.CookieContainer
            rq.ConnectionGroupName = Me.GroupName
            rq.KeepAlive = False
            rq.PreAuthenticate = False
            rq.AllowAutoRedirect = False
            rq.AllowWriteStreamBuffering = True
            rq.Method = "POST"
            rq.Headers.Add("Translate", "f")
            rq.Headers.Add("SOAPAction", "GetWebAccountInfo")
            rq.ContentType = "text/xml; charset=""utf-8"""
            rq.ContentLength = reqbody.Length
            ' Set only after a Passport challenge has been answered, so the first attempt is
            ' always sent without an Authorization header.
            If passauth Is Nothing = False Then
                rq.Headers.Add(HttpRequestHeader.Authorization, passauth)
            End If
            Dim ar As IAsyncResult
            ar = rq.BeginGetRequestStream(Nothing, Nothing)
            ' The request stream is opened asynchronously so the connect phase can be bounded by
            ' ConnectTimeout; if the wait expires, a timeout WebException is raised.
            If ar.AsyncWaitHandle.WaitOne(Me.ConnectTimeout, False) = False Then
                Throw New WebException("Timeout error", WebExceptionStatus.Timeout)
            End If
            Using st As Stream = rq.EndGetRequestStream(ar)
                st.Write(reqbody, 0, reqbody.Length)
            End Using

            Using rs As HttpWebResponse = DirectCast(rq.GetResponse(), HttpWebResponse)
                ' Check if the response is passport authentication challenge.
                If PassportAuthHelper.CheckPassportAuth(rs) Then
                    ' If true, reproduce authentication header.
                    passauth = basefs.PassportAuth.GetPassportToken(rs, Me.UserName, Me.Password)
                    ' Retries the same URI, this time carrying the token just obtained from the
                    ' challenge response.
                    Continue While
                End If
                ' Normal response - possibly redirection
                If rs.StatusCode >= 300 AndAlso rs.StatusCode < 400 Then
                    ' Redirection support
                    redirectcount += 1
                    ' Two redirects are followed; the third 3xx reply in a single call throws.
                    If redirectcount > 2 Then
                        Throw New WebException("Too many redirection", Nothing, WebExceptionStatus.ProtocolError, rs)
                    End If
                    ' Redirects are followed by hand because AllowAutoRedirect is off, which keeps
                    ' the POST body and the Passport handling in this loop.
                    requri = New Uri(rs.Headers(HttpResponseHeader.Location))
                    Continue While
                End If

                Dim strResponse As String
                Using sr As New StreamReader(rs.GetResponseStream())
                    strResponse = sr.ReadToEnd()
                End Using

                Dim lst As New List(Of ResourceInfo)
                Dim doc As New XmlDocument()
                ' With no resolver, external DTDs or entities in the reply are not fetched.
                doc.XmlResolver = Nothing
                doc.LoadXml(strResponse)
                Dim libs As XmlNodeList = doc.GetElementsByTagName("Library")
                For i As Integer = 0 To libs.Count - 1
                    Dim ri As New ResourceInfo
                    For n As Integer = 0 To libs(i).ChildNodes.Count - 1
                        ' Every child element of a Library becomes a property keyed by its element
                        ' name, with its text as the value.
                        ri.Properties.Add(libs(i).ChildNodes(n).Name, libs(i).ChildNodes(n).InnerText, "", False)
                    Next
                    ' Only libraries that expose a DavUrl are kept, because all path translation
                    ' depends on it. DisplayName becomes the top-level name, e.g. "Docs" gives
                    ' skydrive:/Docs/.
                    If ri.Properties.Contains("DavUrl") Then
                        ri.Name = ri.Properties("DisplayName").Value
                        ri.Uri = New Uri("skydrive:/" & ri.Name & "/")
                        ri.IsCollection = True
                        ri.CanCopy = False
                        ri.CanDelete = False
                        ri.CanMove = False
                        ri.CanRename = False
                        ri.CanSetInfo = False
                        lst.Add(ri)
                    End If
                Next
                ' The cache is replaced only after the whole reply has parsed, so a failure
                ' anywhere above leaves the previous list in place.
                pRootEntries = lst
            End Using
            Exit While
        End While
    End Sub

    ''' <summary>
    ''' At the root, the library list is refreshed and each library's live info is fetched from
    ''' WebDAV. Below the root, the path is translated and the listing delegated. In both cases URIs
    ''' are mapped back to skydrive form, and target is rewritten to its canonical form.
    ''' </summary>
    Public Overrides Function GetEntries(ByRef target As System.Uri) As ResourceInfo()
        CheckUri(target)
        If target.AbsolutePath = "/" Then
            SoapRequest()

            Dim lst As New List(Of ResourceInfo)
            For i As Integer = 0 To RootEntries.Count - 1
                Dim u As New Uri(RootEntries(i).Properties("DavUrl").Value)
                If RootEntries(i).IsCollection Then
                    ' Every root entry has IsCollection set, so its DavUrl always gets a trailing
                    ' slash before the WebDAV lookup.
                    u = UriUtil.AddLastSlash(u)
                End If
                Dim ri As ResourceInfo = basefs.GetInfo(u)

                ri.Uri = ConvertDavUriToMyUri(ri.Uri)
                ConvertResourceInfo(ri)
                lst.Add(ri)
            Next

            Return lst.ToArray()
        Else
            Dim davuri As Uri = ConvertMyUriToDavUri(target)
            If davuri Is Nothing Then
                Throw New RemoteResourceNotFoundException(target)
            End If

            Dim ris As ResourceInfo() = basefs.GetEntries(davuri)
            For i As Integer = 0 To ris.Length - 1
                ris(i).Uri = ConvertDavUriToMyUri(ris(i).Uri)
                ConvertResourceInfo(ris(i))
            Next
            ' target is ByRef. The caller receives the round-tripped skydrive URI, e.g. with the
            ' library's trailing slash as the server returns it.
            target = ConvertDavUriToMyUri(davuri)

            Return ris
        End If
    End Function

    ''' <summary>
    ''' The root is synthesized locally with every capability off, so no network call is made. Other
    ''' paths are translated, looked up through WebDAV and mapped back, as in GetEntries.
    ''' </summary>
    Public Overrides Function GetInfo(ByRef target As System.Uri) As ResourceInfo
        CheckUri(target)
        If target.AbsolutePath = "/" Then
            Dim ri As New ResourceInfo()
            ri.Name = "/"
            ri.Uri = New Uri("skydrive:/")
            ri.IsCollection = True
            ri.CanCopy = False
            ri.CanDelete = False
            ri.CanMove = False
            ri.CanRename = False
            ri.CanSetInfo = False
            Return ri
        Else
            Dim davuri As Uri = ConvertMyUriToDavUri(target)
            If davuri Is Nothing Then
                Throw New RemoteResourceNotFoundException(target)
            End If

            Dim ri As ResourceInfo = basefs.GetInfo(davuri)
            ri.Uri = ConvertDavUriToMyUri(ri.Uri)
            ConvertResourceInfo(ri)
            target = ConvertDavUriToMyUri(davuri)
            Return ri
        End If
    End Function

    Public Overrides Function GetLock(ByVal target As System.Uri, ByVal owner As String, ByVal timeoutseconds As Integer, ByVal scope As FsBase.DavLockScope) As String
        Throw New NotImplementedException
    End Function

    Public Overrides Sub ReleaseLock(ByVal target As System.Uri, ByVal locktoken As String)
        Throw New NotImplementedException
    End Sub

    Public Overrides Sub SetResourceInfo(ByVal info As ResourceInfo, ByVal original As ResourceInfo)
        Throw New NotImplementedException
    End Sub

    Public Overrides Sub SetResourceTimes(ByVal target As System.Uri, ByVal creationtime As System.DateTime, ByVal lastaccesstime As System.DateTime, ByVal lastmodifiedtime As System.DateTime)
        Throw New NotImplementedException
    End Sub

    ''' <summary>
    ''' Creating at the root would mean creating a library, which is refused; inside a library the
    ''' path is translated and passed on.
    ''' </summary>
    Public Overrides Sub CreateCollection(ByVal target As System.Uri)
        CheckUri(target)
        If target.AbsolutePath = "/" Then
            Throw New NotSupportedException
        End If
        Dim davuri As Uri = ConvertMyUriToDavUri(target)
        If davuri Is Nothing Then
            Throw New RemoteResourceNotFoundException(target)
        End If

        basefs.CreateCollection(davuri)
    End Sub
    ''' <summary>
    ''' Deletes through WebDAV. Only a SimpleWebException with status 500, when UseFolderDelete is
    ''' on, triggers the move-to-folder fallback; every other failure is rethrown.
    ''' </summary>
    Public Overrides Sub Delete(ByVal target As System.Uri)
        CheckUri(target)
        If target.AbsolutePath = "/" Then
            Throw New NotSupportedException
        End If

        Dim davuri As Uri = ConvertMyUriToDavUri(target)
        If davuri Is Nothing Then
            Throw New RemoteResourceNotFoundException(target)
        End If

        Try
            basefs.Delete(davuri)
        Catch swex As SimpleWebException
            Dim throwEx As Boolean = True
            If swex.StatusCode = 500 Then
                If UseFolderDelete Then
                    Try
                        ' For a/b/item, the temporary folder is a/b/^_TrashBox/ next to the item.
                        Dim trashbox As New Uri(UriUtil.GetParent(davuri), TrashBoxName)
                        Try
                            ' A failure here is ignored, so the move below is still attempted.
                            basefs.CreateCollection(trashbox)
                        Catch ex2 As Exception

                        End Try
                        ' The item keeps its last name inside the folder, and overwrite is True so
                        ' a leftover with the same name is replaced.
                        basefs.Move(davuri, New Uri(trashbox, UriUtil.GetLastname(davuri)), True)
                        ' Deleting the folder removes the moved item with it. Any exception in
                        ' this block leaves throwEx True, so the original 500 error is rethrown.
                        basefs.Delete(trashbox)
                        throwEx = False
                    Catch ex As Exception

                    End Try
                End If
            End If
            If throwEx Then
                Throw
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Both ends are translated to WebDAV URLs. A destination that names a not-yet-existing library
    ''' is allowed only when both ends are at library level, which turns the operation into renaming
    ''' a library folder on the server.
    ''' </summary>
    Public Overrides Sub Copy(ByVal source As System.Uri, ByVal destination As System.Uri, ByVal overwrite As Boolean, ByVal depth As FsBase.DepthType)
        CheckUri(source)
        If source.AbsolutePath = "/" Then
            Throw New NotSupportedException
        End If
        Dim s As Uri = ConvertMyUriToDavUri(source)
        If s Is Nothing Then
            Throw New RemoteResourceNotFoundException(source)
        End If
        CheckUri(destination)
        If destination.AbsolutePath = "/" Then
            Throw New NotSupportedException
        End If
        Dim d As Uri = ConvertMyUriToDavUri(destination)
        If d Is Nothing Then
            If source.Segments.Length = 2 AndAlso destination.Segments.Length = 2 Then
                Dim bd As New UriBuilder(s)
                bd.Path = String.Join("", s.Segments, 0, s.Segments.Length - 1) & destination.Segments(1)
                d = bd.Uri
            Else
                Throw New BadOperationException(destination, Nothing)
            End If
        End If

        ' After the copy, the library list is re-read unless both ends lie inside libraries (more
        ' than two segments), since only then is the list unaffected. A refresh failure is
        ' swallowed so the completed copy is not reported as failed.
        basefs.Copy(s, d, overwrite, depth)

        ' Update the server cache.
        If source.Segments.Length > 2 AndAlso destination.Segments.Length > 2 Then
            Return
        End If
        Try
            SoapRequest()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Same translation and library-rename rule as Copy, followed by the same conditional refresh
    ''' of the library list.
    ''' </summary>
    Public Overrides Sub Move(ByVal source As System.Uri, ByVal destination As System.Uri, ByVal overwrite As Boolean)
        CheckUri(source)
        If source.AbsolutePath = "/" Then
            Throw New NotSupportedException
        End If
        Dim s As Uri = ConvertMyUriToDavUri(source)
        If s Is Nothing Then
            Throw New RemoteResourceNotFoundException(source)
        End If
        CheckUri(destination)
        If destination.AbsolutePath = "/" Then
            Throw New NotSupportedException
        End If
        Dim d As Uri = ConvertMyUriToDavUri(destination)
        If d Is Nothing Then
            If source.Segments.Length = 2 AndAlso destination.Segments.Length = 2 Then
                Dim bd As New UriBuilder(s)
                bd.Path = String.Join("", s.Segments, 0, s.Segments.Length - 1) & destination.Segments(1)
                d = bd.Uri
            Else
                Throw New BadOperationException(destination, Nothing)
            End If
        End If

        basefs.Move(s, d, overwrite)

        ' Update the server cache.
        If source.Segments.Length > 2 AndAlso destination.Segments.Length > 2 Then
            Return
        End If
        Try
            SoapRequest()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reading the root or an unknown library fails before any network call; otherwise the range
    ''' read is delegated as is.
    ''' </summary>
    Public Overrides Function OpenRead(ByVal target As System.Uri, ByVal start As Long, ByVal length As Long) As System.IO.Stream
        CheckUri(target)
        If target.AbsolutePath = "/" Then
            Throw New NotSupportedException
        End If
        Dim davuri As Uri = ConvertMyUriToDavUri(target)
        If davuri Is Nothing Then
            Throw New RemoteResourceNotFoundException(target)
        End If
        Return basefs.OpenRead(davuri, start, length)
    End Function

    ''' <summary>
    ''' Same checks as OpenRead, then the upload stream comes from the inner WebdavFs.
    ''' </summary>
    Public Overrides Function OpenWrite(ByVal target As System.Uri, ByVal length As Long) As System.IO.Stream
        CheckUri(target)
        If target.AbsolutePath = "/" Then
            Throw New NotSupportedException
        End If
        Dim davuri As Uri = ConvertMyUriToDavUri(target)
        If davuri Is Nothing Then
            Throw New RemoteResourceNotFoundException(target)
        End If
        Return basefs.OpenWrite(davuri, length)
    End Function

    Public Overrides Sub ResetConnection()
        basefs.ResetConnection()
    End Sub

#End Region

#Region "Private"
    ''' <summary>
    ''' Accepts only bare skydrive: URIs with no host, fragment or user info, because paths are
    ''' resolved purely from their segments.
    ''' </summary>
    Private Sub CheckUri(ByVal target As Uri)
        If target.Scheme <> "skydrive" Then
            Throw New NotSupportedException("Schema of target Uri is not supported.")
        ElseIf target.Authority.Length > 0 Then
            Throw New NotSupportedException("This scheme does not support authority.")
        ElseIf target.Fragment.Length > 0 Then
            Throw New NotSupportedException("Target URI cannot contain fragment.")
        ElseIf target.UserInfo.Length > 0 Then
            Throw New NotSupportedException("Target URI cannot contain userinfo.")
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the first segment matches no library, which callers turn into not-found
    ''' or the library-rename case. A URI with no segment after "/" is rejected by throwing.
    ''' </summary>
    Private Function ConvertMyUriToDavUri(ByVal target As Uri) As Uri
        If target.Segments.Length <= 1 Then
            Throw New Exception
        End If

        Dim re As New UriBuilder(target)
        ' The first segment keeps its trailing slash only when more follows. So skydrive:/Docs (no
        ' slash) builds skydrive:/Docs, which does not equal the stored skydrive:/Docs/, and the
        ' method returns Nothing.
        re.Path = "/" & target.Segments(1)

        For i As Integer = 0 To RootEntries.Count - 1
            If RootEntries(i).Uri = re.Uri Then
                Dim u As New UriBuilder(RootEntries(i).Properties("DavUrl").Value)
                ' Everything after the library segment, still percent-encoded, e.g. "a/b.txt" for
                ' skydrive:/Docs/a/b.txt.
                Dim al As String = String.Join("", target.Segments, 2, target.Segments.Length - 2)
                ' Adds the separator only when DavUrl lacks a trailing slash, so exactly one slash
                ' joins them.
                If u.Path.EndsWith("/") = False Then
                    al = "/" & al
                End If
                ' Existing carets are escaped first, as %5EL, so the %5E codes produced below
                ' cannot be confused with carets already in the name. The order of the
                ' replacements matters.
                al = al.Replace("%5E", "%5EL")
                al = al.Replace("%26", "%5E0") '&
                al = al.Replace("%25", "%5E1") '%
                ' Applied to the whole joined path, so ".." is replaced wherever it appears,
                ' including inside longer names.
                al = al.Replace("..", "%5E2")
                al = al.Replace("%23", "%5E3") '#
                al = al.Replace("'", "%5E4")
                al = al.Replace("(", "%5E5")
                al = al.Replace(")", "%5E6")
                al = al.Replace("%EF%BC%9A", "%5E7") '：
                al = al.Replace("%EF%BC%BC", "%5E8") '＼
                al = al.Replace("%EF%BC%8E%EF%BC%8E", "%5E9") '．．
                al = al.Replace("%EF%BC%85", "%5EA") '％
                al = al.Replace("%EF%BC%86", "%5EB") '＆
                al = al.Replace("%EF%BC%8A", "%5EC") '＊
                al = al.Replace("%EF%BC%9C", "%5ED") '＜
                al = al.Replace("%EF%BC%9E", "%5EE") '＞
                al = al.Replace("~", "%5EF")
                al = al.Replace("%2C", "%5EJ")
                ' Example: "a_b" becomes "a%5E_b", and "x%26y" becomes "x%5E0y".
                al = al.Replace("_", "%5E_")
                u.Path &= al
                Return u.Uri
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the library whose DavUrl (with trailing slash) shares scheme, host, port and leading
    ''' path segments with target. The remaining segments are unescaped and appended to that
    ''' library's skydrive URI. Returns Nothing if no library matches.
    ''' </summary>
    Private Function ConvertDavUriToMyUri(ByVal target As Uri) As Uri
        For i As Integer = 0 To Me.RootEntries.Count - 1
            Dim u As Uri = UriUtil.AddLastSlash(New Uri(RootEntries(i).Properties("DavUrl").Value))
            If u.Scheme <> target.Scheme Then
                Continue For
            End If
            If u.Host <> target.Host Then
                Continue For
            End If
            If u.Port <> target.Port Then
                Continue For
            End If

            Dim matched As Boolean = True
            ' Segments are compared as strings, so a different case or percent-encoding in the
            ' server's URI counts as no match.
            For n As Integer = 0 To u.Segments.Length - 1
                If n >= target.Segments.Length OrElse u.Segments(n) <> target.Segments(n) Then
                    matched = False
                    Exit For
                End If
            Next
            If Not matched Then
                Continue For
            End If

            Dim v As New UriBuilder(RootEntries(i).Uri)
            Dim al As String = String.Join("", target.Segments, u.Segments.Length, target.Segments.Length - u.Segments.Length)

            ' Reverse of the escaping in ConvertMyUriToDavUri. %5EL is undone last, so an escaped
            ' caret such as "%5EL0" is not matched by "%5E0" and ends up as "%5E0".
            al = al.Replace("%5E0", "%26") '&
            al = al.Replace("%5E1", "%25") '%
            al = al.Replace("%5E2", "..")
            al = al.Replace("%5E3", "%23") '#
            al = al.Replace("%5E4", "'")
            al = al.Replace("%5E5", "(")
            al = al.Replace("%5E6", ")")
            al = al.Replace("%5E7", "%EF%BC%9A") '：
            al = al.Replace("%5E8", "%EF%BC%BC") '＼
            al = al.Replace("%5E9", "%EF%BC%8E%EF%BC%8E") '．．
            al = al.Replace("%5EA", "%EF%BC%85") '％
            al = al.Replace("%5EB", "%EF%BC%86") '＆
            al = al.Replace("%5EC", "%EF%BC%8A") '＊
            al = al.Replace("%5ED", "%EF%BC%9C") '＜
            al = al.Replace("%5EE", "%EF%BC%9E") '＞
            al = al.Replace("%5EF", "~")
            al = al.Replace("%5EJ", "%2C")
            al = al.Replace("%5E_", "_")
            al = al.Replace("%5EL", "%5E")
            v.Path &= al
            Return v.Uri
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' My%20Documents is kept from being renamed, deleted or moved. Library-level entries (two or
    ''' fewer segments) cannot be copied, and no entry allows setting info, since SetResourceInfo is
    ''' not supported here.
    ''' </summary>
    Private Sub ConvertResourceInfo(ByVal ri As ResourceInfo)
        If ri.Uri.AbsolutePath = "/My%20Documents/" Then
            ri.CanRename = False
            ri.CanDelete = False
            ri.CanMove = False
        End If
        If ri.Uri.Segments.Length <= 2 Then
            ri.CanCopy = False
        End If
        ri.CanSetInfo = False
    End Sub
#End Region

End Class
