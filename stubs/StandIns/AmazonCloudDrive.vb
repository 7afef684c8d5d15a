' STAND-IN: Amazon Cloud Drive (the v1 API) for the 002 plug-in: the plain OAuth 2.0 sign-in
' (/amazon/ap/oa, /amazon/auth/o2/token, the redirect page /amazon/oauth.html showing the code),
' the account endpoint discovery (/amazon/drive/v1/account/endpoint) and the node calls of the
' metadata (/amazon/metadata/) and content (/amazon/content/) endpoints it names. Nodes are kept
' in index.txt in the service folder (id, kind, parent, status, md5, dates, name), file bodies in
' files named by node id. Children are listed in pages of 5, so clients must follow nextToken.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

Public Class AmazonCloudDrive
    Implements IStandIn

    Private Shared ReadOnly signin As New OAuth2SignIn
    Private Const PageSize As Integer = 5
    Private ReadOnly sync As New Object
    Private nodes As Dictionary(Of String, Node)

    Private Class Node
        Public Id, Kind, Parent, Status, Md5, Name As String
        Public Created, Modified As Date
    End Class

    Public ReadOnly Property Name As String Implements IStandIn.Name
        Get
            Return "amazon"
        End Get
    End Property

    Public Sub Handle(ctx As HttpListenerContext, path As String) Implements IStandIn.Handle
        Select Case path
            Case "/ap/oa"
                signin.Authorize(ctx)
                Return
            Case "/auth/o2/token"
                signin.Token(ctx)
                Return
            Case "/oauth.html"
                Reply(ctx, 200, "text/html; charset=utf-8", "<html><body><p>Authorization code:</p><p id=""code"">" & WebUtility.HtmlEncode(ctx.Request.QueryString("code")) & "</p></body></html>")
                Return
        End Select
        If Not signin.Check(ctx) Then Return
        If path = "/drive/v1/account/endpoint" Then
            Reply(ctx, 200, "application/json", "{""customerExists"":true,""contentUrl"":" & JsonString(BaseAddress & "amazon/content/") & ",""metadataUrl"":" & JsonString(BaseAddress & "amazon/metadata/") & "}")
            Return
        End If
        Dim body As Byte() = ReadBody(ctx)
        Dim status As Integer = 200, mime As String = "application/json", answer As Byte()
        SyncLock sync
            answer = Route(ctx, path, body, status, mime)
        End SyncLock
        Reply(ctx, status, mime, answer)
    End Sub

    Private Function Route(ctx As HttpListenerContext, path As String, body As Byte(), ByRef status As Integer, ByRef mime As String) As Byte()
        Load()
        Dim seg As String() = path.Trim("/"c).Split("/"c)
        Dim n As Node = Nothing
        If seg.Length >= 3 Then
            If Not nodes.TryGetValue(seg(2), n) OrElse n.Status <> "AVAILABLE" Then Return Fail(status, 404, "NOT_FOUND", "Node does not exist")
            seg(2) = "*"
        End If
        Dim j As Dictionary(Of String, String)
        Select Case ctx.Request.HttpMethod & " " & String.Join("/", seg)
            Case "GET metadata/nodes"
                ' Only the filter isRoot:true is served here; any other filters value, or none at
                ' all, answers 400. The real service also accepts other filter expressions on this
                ' listing.
                If ctx.Request.QueryString("filters") <> "isRoot:true" Then Return Fail(status, 400, "INVALID_INPUT", "unsupported filter")
                Return Json("{""count"":1,""data"":[" & ToJson(nodes.Values.First(Function(x) x.Parent = "")) & "]}")
            Case "GET metadata/nodes/*"
                Return Json(ToJson(n))
            Case "GET metadata/nodes/*/children"
                Dim filter As String = If(ctx.Request.QueryString("filters"), "")
                ' Only a name: filter narrows the children here, with its backslash escapes
                ' removed. Any other filters value is ignored and every available child is listed,
                ' whereas the real service applies it.
                Dim l As List(Of Node) = Children(n.Id).Where(Function(x) Not filter.StartsWith("name:") OrElse x.Name = Regex.Replace(filter.Substring(5), "\\(.)", "$1")).ToList
                Dim start As Integer = 0
                Integer.TryParse(ctx.Request.QueryString("startToken"), start)
                Dim page As List(Of Node) = l.Skip(start).Take(PageSize).ToList
                Return Json("{""count"":" & page.Count & If(start + PageSize < l.Count, ",""nextToken"":""" & (start + PageSize).ToString & """", "") &
                            ",""data"":[" & String.Join(",", page.Select(AddressOf ToJson)) & "]}")
            Case "POST metadata/nodes"
                j = ReadJson(body)
                Return Create(j("name"), "FOLDER", j("parents"), Nothing, status)
            Case "PATCH metadata/nodes/*"
                j = ReadJson(body)
                If Children(n.Parent).Any(Function(x) x.Name = j("name") AndAlso x IsNot n) Then Return Fail(status, 409, "NAME_ALREADY_EXISTS", "Node with the name already exists")
                n.Name = j("name")
            Case "POST metadata/nodes/*/children"
                j = ReadJson(body)
                Dim child As Node = Nothing
                If Not nodes.TryGetValue(If(j("childId"), ""), child) OrElse child.Parent <> j("fromParent") OrElse n.Kind <> "FOLDER" Then Return Fail(status, 400, "INVALID_INPUT", "bad move")
                Dim p As Node = n
                Do While p.Parent <> ""
                    If p Is child Then Return Fail(status, 400, "INVALID_INPUT", "cannot move a node into itself")
                    p = nodes(p.Parent)
                Loop
                If Children(n.Id).Any(Function(x) x.Name = child.Name) Then Return Fail(status, 409, "NAME_ALREADY_EXISTS", "Node with the name already exists")
                child.Parent = n.Id
                n = child
            Case "PUT metadata/trash/*"
                n.Status = "TRASH"
            Case "POST content/nodes"
                Dim parts As Dictionary(Of String, Byte()) = Multipart(ctx, body)
                j = ReadJson(parts("metadata"))
                Return Create(j("name"), "FILE", j("parents"), parts("content"), status)
            Case "PUT content/nodes/*/content"
                If n.Kind <> "FILE" Then Return Fail(status, 400, "INVALID_INPUT", "not a file")
                Store(n, Multipart(ctx, body)("content"))
            Case "GET content/nodes/*/content"
                If n.Kind <> "FILE" Then Return Fail(status, 400, "INVALID_INPUT", "not a file")
                Return Download(ctx, n, status, mime)
            Case Else
                Return Fail(status, 400, "INVALID_INPUT", "unsupported call")
        End Select
        n.Modified = Date.UtcNow
        Save()
        Return Json(ToJson(n))
    End Function

    Private Function Create(name As String, kind As String, parent As String, content As Byte(), ByRef status As Integer) As Byte()
        Dim p As Node = Nothing
        If String.IsNullOrEmpty(name) OrElse parent Is Nothing OrElse Not nodes.TryGetValue(parent, p) OrElse p.Kind <> "FOLDER" OrElse p.Status <> "AVAILABLE" Then Return Fail(status, 400, "INVALID_INPUT", "bad name or parent")
        If Children(parent).Any(Function(x) x.Name = name) Then Return Fail(status, 409, "NAME_ALREADY_EXISTS", "Node with the name already exists")
        Dim n As New Node With {.Id = OAuth2SignIn.NewToken, .Kind = kind, .Parent = parent, .Status = "AVAILABLE", .Md5 = "", .Name = name, .Created = Date.UtcNow, .Modified = Date.UtcNow}
        nodes.Add(n.Id, n)
        If content IsNot Nothing Then Store(n, content)
        Save()
        status = 201
        Return Json(ToJson(n))
    End Function

    Private Sub Store(n As Node, content As Byte())
        File.WriteAllBytes(FilePath(n.Id), content)
        Using md5 As MD5 = MD5.Create
            n.Md5 = BitConverter.ToString(md5.ComputeHash(content)).Replace("-", "").ToLowerInvariant
        End Using
    End Sub

    ''' <summary>The body, or the part a "Range: bytes=a-[b]" header asks for.</summary>
    Private Function Download(ctx As HttpListenerContext, n As Node, ByRef status As Integer, ByRef mime As String) As Byte()
        Dim data As Byte() = File.ReadAllBytes(FilePath(n.Id))
        mime = "application/octet-stream"
        Dim range As String = ctx.Request.Headers("Range")
        If range Is Nothing Then Return data
        Dim m As Match = Regex.Match(range, "^bytes=(\d+)-(\d*)$")
        Dim first As Long = If(m.Success, CLng(m.Groups(1).Value), data.Length)
        Dim last As Long = If(m.Success AndAlso m.Groups(2).Value <> "", Math.Min(CLng(m.Groups(2).Value), data.Length - 1), data.Length - 1)
        If first >= data.Length OrElse last < first Then
            ctx.Response.AddHeader("Content-Range", "bytes */" & data.Length)
            mime = "application/json"
            Return Fail(status, 416, "RANGE_NOT_SATISFIABLE", "bad range")
        End If
        ctx.Response.AddHeader("Content-Range", "bytes " & first & "-" & last & "/" & data.Length)
        status = 206
        Dim part(CInt(last - first)) As Byte
        Array.Copy(data, first, part, 0, part.Length)
        Return part
    End Function

    Private Function Children(parent As String) As IEnumerable(Of Node)
        Return nodes.Values.Where(Function(x) x.Parent = parent AndAlso x.Status = "AVAILABLE").OrderBy(Function(x) x.Name, StringComparer.Ordinal)
    End Function

    Private Function ToJson(n As Node) As String
        Dim s As String = "{""id"":" & JsonString(n.Id) & ",""name"":" & JsonString(n.Name) & ",""kind"":" & JsonString(n.Kind) & ",""status"":" & JsonString(n.Status) &
            ",""isRoot"":" & If(n.Parent = "", "true", "false") & ",""parents"":[" & If(n.Parent = "", "", JsonString(n.Parent)) & "]" &
            ",""createdDate"":" & JsonString(n.Created.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", CultureInfo.InvariantCulture)) &
            ",""modifiedDate"":" & JsonString(n.Modified.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", CultureInfo.InvariantCulture))
        If n.Kind = "FILE" Then s &= ",""contentProperties"":{""size"":" & New FileInfo(FilePath(n.Id)).Length & ",""md5"":" & JsonString(n.Md5) & "}"
        Return s & "}"
    End Function

    Private Shared Function Json(s As String) As Byte()
        Return Encoding.UTF8.GetBytes(s)
    End Function

    Private Shared Function Fail(ByRef status As Integer, code As Integer, name As String, message As String) As Byte()
        status = code
        Return Json("{""code"":" & JsonString(name) & ",""message"":" & JsonString(message) & "}")
    End Function

    ''' <summary>The string members of a JSON object; an array gives its first element.</summary>
    Private Shared Function ReadJson(b As Byte()) As Dictionary(Of String, String)
        Using r As System.Xml.XmlDictionaryReader = System.Runtime.Serialization.Json.JsonReaderWriterFactory.CreateJsonReader(b, System.Xml.XmlDictionaryReaderQuotas.Max)
            Return XElement.Load(r).Elements.ToDictionary(Function(e) e.Name.LocalName, Function(e) If(e.HasElements, e.Elements.First.Value, e.Value))
        End Using
    End Function

    ''' <summary>The parts of a multipart/form-data body by their names.</summary>
    Private Shared Function Multipart(ctx As HttpListenerContext, body As Byte()) As Dictionary(Of String, Byte())
        Dim delim As Byte() = Encoding.ASCII.GetBytes(vbCrLf & "--" & Regex.Match(ctx.Request.ContentType, "boundary=""?([^"";]+)").Groups(1).Value)
        Dim data As Byte() = Encoding.ASCII.GetBytes(vbCrLf).Concat(body).ToArray
        Dim result As New Dictionary(Of String, Byte())
        Dim pos As Integer = Find(data, delim, 0)
        Do While pos >= 0 AndAlso pos + delim.Length + 1 < data.Length AndAlso data(pos + delim.Length) <> AscW("-"c)
            Dim headend As Integer = Find(data, Encoding.ASCII.GetBytes(vbCrLf & vbCrLf), pos + delim.Length)
            Dim nxt As Integer = Find(data, delim, headend + 4)
            If headend < 0 OrElse nxt < 0 Then Exit Do
            Dim partname As String = Regex.Match(Encoding.UTF8.GetString(data, pos, headend - pos), "name=""([^""]*)""").Groups(1).Value
            result(partname) = data.Skip(headend + 4).Take(nxt - headend - 4).ToArray
            pos = nxt
        Loop
        Return result
    End Function

    Private Shared Function Find(data As Byte(), pattern As Byte(), start As Integer) As Integer
        For i As Integer = Math.Max(start, 0) To data.Length - pattern.Length
            Dim k As Integer = 0
            Do While k < pattern.Length AndAlso data(i + k) = pattern(k)
                k += 1
            Loop
            If k = pattern.Length Then Return i
        Next
        Return -1
    End Function

    Private Function FilePath(id As String) As String
        Return Path.Combine(ServiceFolder(Name), id)
    End Function

    Private Sub Load()
        If nodes IsNot Nothing Then Return
        nodes = New Dictionary(Of String, Node)
        Dim index As String = Path.Combine(ServiceFolder(Name), "index.txt")
        If File.Exists(index) Then
            For Each line As String In File.ReadAllLines(index)
                Dim f As String() = line.Split(ControlChars.Tab)
                nodes.Add(f(0), New Node With {.Id = f(0), .Kind = f(1), .Parent = f(2), .Status = f(3), .Md5 = f(4),
                          .Created = New Date(CLng(f(5)), DateTimeKind.Utc), .Modified = New Date(CLng(f(6)), DateTimeKind.Utc), .Name = Uri.UnescapeDataString(f(7))})
            Next
        Else
            Dim root As New Node With {.Id = OAuth2SignIn.NewToken, .Kind = "FOLDER", .Parent = "", .Status = "AVAILABLE", .Md5 = "", .Name = "", .Created = Date.UtcNow, .Modified = Date.UtcNow}
            nodes.Add(root.Id, root)
            Save()
        End If
    End Sub

    Private Sub Save()
        File.WriteAllLines(Path.Combine(ServiceFolder(Name), "index.txt"), nodes.Values.Select(Function(n) String.Join(ControlChars.Tab, n.Id, n.Kind, n.Parent, n.Status, n.Md5,
            n.Created.Ticks.ToString, n.Modified.Ticks.ToString, Uri.EscapeDataString(n.Name))))
    End Sub
End Class
