' Wraps one HTTP response for a resource: its URI, protocol version, Allow and DAV header values,
' and the negotiated secure protocol name when it can be read. The constructor copies all it
' needs, so later queries never touch the response again. MethodAllowed parses the Allow header,
' and each Can* property asks it about one method. DAVSupported parses the DAV header, but only
' for HTTP/1.1 or later.
Imports System.Net

Public Class DavResourceOptions
    ''' <summary>
    ''' A missing header yields Nothing, which the members below treat as no permission or no DAV
    ''' support. SSLVersionString starts empty, so it stays empty for plain HTTP or whenever the
    ''' reflection walk stops early.
    ''' </summary>
    Friend Sub New(ByVal responseuri As Uri, ByVal response As HttpWebResponse)
        pResUri = responseuri
        pVersion = response.ProtocolVersion
        pAllowHeader = response.Headers("Allow")
        pDAVHeader = response.Headers("DAV")
        pSSLVersionString = ""

        ' The negotiated secure protocol is read through private members of HttpWebResponse:
        ' connect stream, connection, network stream, worker, then SslProtocol. Any member not
        ' found, or holding nothing, ends the constructor early.
        Dim fldConStream As Reflection.FieldInfo = GetType(HttpWebResponse).GetField( _
            "m_ConnectStream", _
            Reflection.BindingFlags.Instance Or _
            Reflection.BindingFlags.NonPublic)
        If (fldConStream Is Nothing) Then Return
        Dim stream As Object = fldConStream.GetValue(response)
        If (stream Is Nothing) Then Return
        Dim fldConn As Reflection.FieldInfo = stream.GetType.GetField( _
            "m_Connection", _
            Reflection.BindingFlags.Instance Or _
            Reflection.BindingFlags.NonPublic)
        If (fldConn Is Nothing) Then Return
        Dim conn As Object = fldConn.GetValue(stream)
        If (conn Is Nothing) Then Return
        Dim fldNs As Reflection.FieldInfo = conn.GetType.BaseType.GetField( _
            "m_NetworkStream", _
            Reflection.BindingFlags.Instance Or _
            Reflection.BindingFlags.NonPublic)
        If (fldNs Is Nothing) Then Return
        Dim ns As Object = fldNs.GetValue(conn)
        If (ns Is Nothing) Then Return
        Dim fldWrk As Reflection.FieldInfo = ns.GetType.GetField( _
            "m_Worker", _
            Reflection.BindingFlags.Instance Or _
            Reflection.BindingFlags.NonPublic)
        If (fldWrk Is Nothing) Then Return
        Dim wrk As Object = fldWrk.GetValue(ns)
        If (wrk Is Nothing) Then Return
        Dim prpSx As Reflection.PropertyInfo = wrk.GetType.GetProperty( _
            "SslProtocol", _
            Reflection.BindingFlags.Instance Or _
            Reflection.BindingFlags.NonPublic)
        If (prpSx Is Nothing) Then Return
        Dim sx As Object = prpSx.GetValue(wrk, Nothing)
        ' Upper-casing uses the invariant culture, so the stored text does not vary with the
        ' current culture.
        pSSLVersionString = sx.ToString.ToUpperInvariant
    End Sub

    Private pResponse2 As HttpWebResponse

    Private pResUri As Uri
    Private pVersion As Version
    Private pAllowHeader As String
    Private pDAVHeader As String
    Private pSSLVersionString As String

    Public ReadOnly Property ResponseUri() As Uri
        Get
            Return pResUri
        End Get
    End Property

    Public ReadOnly Property ProtocolVersion() As Version
        Get
            Return pVersion
        End Get
    End Property

    ''' <summary>
    ''' Matching ignores case and the spaces around each comma-separated entry. With Allow 'GET,
    ''' PUT,propfind', asking for 'put' becomes PUT, the entry ' PUT' trims to PUT, and the result
    ''' is True. With no Allow header, no method is allowed.
    ''' </summary>
    Public Function MethodAllowed(ByVal method As String) As Boolean
        If (pAllowHeader Is Nothing) Then Return False
        Dim spl() As String = pAllowHeader.ToUpper.Split(New Char() {","c})
        method = method.ToUpper
        For Each s As String In spl
            If (s.Trim = method) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns an empty string rather than Nothing when the response had no Allow header.
    ''' </summary>
    Public ReadOnly Property AllowedMethods() As String
        Get
            If (pAllowHeader Is Nothing) Then Return ""
            Return pAllowHeader
        End Get
    End Property

    ''' <summary>
    ''' Responses older than HTTP/1.1 never count as supporting a DAV class. Otherwise empty entries
    ''' are dropped and each trimmed entry is compared with the trimmed, upper-cased version. For
    ''' example, DAV '1, 2' with version ' 2 ' gives True, and with '3' gives False.
    ''' </summary>
    Public Function DAVSupported(ByVal version As String) As Boolean
        If Me.ProtocolVersion.CompareTo(HttpVersion.Version11) < 0 Then Return False
        If (pDAVHeader Is Nothing) Then Return False
        Dim spl() As String = pDAVHeader.ToUpper.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        version = version.Trim.ToUpper
        For Each s As String In spl
            If (s.Trim = version) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Each Can* property is MethodAllowed for one fixed method, so all read False when the Allow
    ''' header was missing.
    ''' </summary>
    Public ReadOnly Property CanRead() As Boolean
        Get
            Return Me.MethodAllowed("GET")
        End Get
    End Property

    Public ReadOnly Property CanWrite() As Boolean
        Get
            Return Me.MethodAllowed("PUT")
        End Get
    End Property

    Public ReadOnly Property CanDelete() As Boolean
        Get
            Return Me.MethodAllowed("DELETE")
        End Get
    End Property

    Public ReadOnly Property CanCreateCollection() As Boolean
        Get
            Return Me.MethodAllowed("MKCOL")
        End Get
    End Property

    Public ReadOnly Property CanGetProperty() As Boolean
        Get
            Return Me.MethodAllowed("PROPFIND")
        End Get
    End Property

    Public ReadOnly Property CanSetProperty() As Boolean
        Get
            Return Me.MethodAllowed("PROPPATCH")
        End Get
    End Property

    Public ReadOnly Property CanMove() As Boolean
        Get
            Return Me.MethodAllowed("MOVE")
        End Get
    End Property

    Public ReadOnly Property CanCopy() As Boolean
        Get
            Return Me.MethodAllowed("COPY")
        End Get
    End Property

    ''' <summary>
    ''' Empty unless the constructor's reflection walk reached the protocol value.
    ''' </summary>
    Public ReadOnly Property SSLVersionString() As String
        Get
            Return pSSLVersionString
        End Get
    End Property
End Class
