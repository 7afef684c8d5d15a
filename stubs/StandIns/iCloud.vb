' STAND-IN: iCloud (the Apple ID sign-in, the iCloud account login and iCloud Drive) for the iCloud
' plug-in (005). One account, "standin@example.com", password STANDIN_ICLOUD_PASSWORD (default
' "icloudpass"); its second factor is STANDIN_ICLOUD_AUTHTYPE: "hsa" (default: one trusted device,
' the 4-digit code sent to it is printed to this program's console), "hsa2" (a 6-digit code printed
' at sign-in) or "sa" (none). The HTTP API, all JSON:
'  /icloud/appleauth/auth/ (calls after signin carry its X-Apple-ID-Session-Id and scnt headers)
'    POST signin {accountName,password,trustTokens:[..]} -> 200 {authType} signed in, 409 {authType}
'         second factor needed, 401 refused; headers X-Apple-ID-Session-Id, scnt, X-Apple-Session-Token
'    GET  verify/devices -> {devices:[{id,name}]}; PUT verify/device/{id}/securitycode sends the code (hsa)
'    POST verify/device/{id}/securitycode {code} (hsa), verify/trusteddevice/securitycode
'         {securityCode:{code}} (hsa2) -> 204, or 400 for a wrong code
'    GET  2sv/trust -> 204 with X-Apple-TwoSV-Trust-Token; a signin sending it needs no second factor
'  POST /icloud/setup/ws/1/accountLogin {dsWebAuthToken} (of a verified sign-in) -> {dsInfo:{dsid,
'       fullName,primaryEmail},webservices:{drivews:{url},docws:{url}}} and the X-APPLE-WEBAUTH-TOKEN
'       cookie that the two services ask for (else 401)
'  POST /icloud/drivews/: retrieveItemDetailsInFolders [{drivewsid}] -> [{..folder..,items:[item]}];
'       createFolders {destinationDrivewsId,folders:[{name}]} -> {folders:[item]}; deleteItems
'       {items:[{drivewsid}]}; renameItems {items:[{drivewsid,name}]} and moveItems
'       {destinationDrivewsId,items:[{drivewsid}]} -> {items:[item]}. 404 unknown id, 409 name taken.
'       item = {drivewsid "FOLDER|FILE::com.apple.CloudDocs::<docwsid>",docwsid,name,type,size,dateModified}
'  /icloud/docws/: GET download/by_id?document_id= -> the bytes; POST upload/web?parent=&filename=
'       (or ?document_id= to replace a file) with the bytes -> item
' Files are kept under the service folder's "drive", the docwsid being the path there; trust tokens
' in its "trusttokens".
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq

Public Class iCloud
    Implements IStandIn

    Private Const Account As String = "standin@example.com"
    Private Const Zone As String = "com.apple.CloudDocs"

    Private Class Session
        Public Id, Scnt, Token, Code As String
        Public Verified As Boolean
    End Class
    Private ReadOnly sessions As New ConcurrentDictionary(Of String, Session)  ' X-Apple-ID-Session-Id -> sign-in
    Private ReadOnly webauth As New ConcurrentDictionary(Of String, Boolean)   ' X-APPLE-WEBAUTH-TOKEN values
    Private ReadOnly rnd As New Random

    Public ReadOnly Property Name As String Implements IStandIn.Name
        Get
            Return "icloud"
        End Get
    End Property

    Private ReadOnly Property Root As String
        Get
            Dim p As String = Path.GetFullPath(Path.Combine(ServiceFolder(Name), "drive"))
            Directory.CreateDirectory(p)
            Return p
        End Get
    End Property

    Private Shared Function Env(name As String, def As String) As String
        Return If(Environment.GetEnvironmentVariable(name), def)
    End Function

    Public Sub Handle(ctx As HttpListenerContext, p As String) Implements IStandIn.Handle
        If p.StartsWith("/appleauth/auth/") Then
            Auth(ctx, p.Substring(16), Arg(Encoding.UTF8.GetString(ReadBody(ctx))))
        ElseIf p = "/setup/ws/1/accountLogin" Then
            AccountLogin(ctx, Arg(Encoding.UTF8.GetString(ReadBody(ctx))))
        ElseIf ctx.Request.Cookies("X-APPLE-WEBAUTH-TOKEN") Is Nothing OrElse Not webauth.ContainsKey(ctx.Request.Cookies("X-APPLE-WEBAUTH-TOKEN").Value) Then
            Reply(ctx, 401, "application/json", "{""error"":""not logged in""}")
        ElseIf p.StartsWith("/drivews/") Then
            DriveWs(ctx, p.Substring(9), Arg(Encoding.UTF8.GetString(ReadBody(ctx))))
        ElseIf p = "/docws/download/by_id" Then
            Dim local As String = ToLocal("FILE::" & Zone & "::" & ctx.Request.QueryString("document_id"))
            If local Is Nothing Then Reply(ctx, 404, "text/plain", "no such document") : Return
            Reply(ctx, 200, "application/octet-stream", File.ReadAllBytes(local))
        ElseIf p = "/docws/upload/web" Then
            Upload(ctx)
        Else
            Reply(ctx, 404, "text/plain", "not found")
        End If
    End Sub

#Region "Sign-in"
    Private Sub Auth(ctx As HttpListenerContext, route As String, a As XElement)
        Dim authtype As String = Env("STANDIN_ICLOUD_AUTHTYPE", "hsa")
        Dim se As Session = Nothing
        If route = "signin" Then
            If S(a, "accountName") <> Account OrElse S(a, "password") <> Env("STANDIN_ICLOUD_PASSWORD", "icloudpass") Then
                Reply(ctx, 401, "application/json", "{""serviceErrors"":[{""code"":""-20101"",""message"":""Your Apple ID or password was incorrect.""}]}")
                Return
            End If
            Dim trust As String() = If(File.Exists(TrustFile), File.ReadAllLines(TrustFile), New String() {})
            se = New Session With {.Id = OAuth2SignIn.NewToken, .Scnt = OAuth2SignIn.NewToken, .Token = OAuth2SignIn.NewToken,
                .Verified = authtype = "sa" OrElse (a.Element("trustTokens") IsNot Nothing AndAlso a.Element("trustTokens").Elements.Any(Function(t) trust.Contains(t.Value)))}
            sessions(se.Id) = se
            ctx.Response.AddHeader("X-Apple-ID-Session-Id", se.Id)
            ctx.Response.AddHeader("scnt", se.Scnt)
            ctx.Response.AddHeader("X-Apple-Session-Token", se.Token)
            If Not se.Verified AndAlso authtype = "hsa2" Then SendCode(se, "the trusted devices", 6)
            Reply(ctx, If(se.Verified, 200, 409), "application/json", "{""authType"":" & JsonString(authtype, True) & "}")
            Return
        End If
        If Not sessions.TryGetValue(If(ctx.Request.Headers("X-Apple-ID-Session-Id"), ""), se) OrElse se.Scnt <> ctx.Request.Headers("scnt") Then
            Reply(ctx, 401, "application/json", "{""error"":""no such session""}")
        ElseIf route = "verify/devices" AndAlso authtype = "hsa" Then
            Reply(ctx, 200, "application/json", "{""devices"":[{""id"":""1"",""name"":""Stand-in iPhone"",""type"":""SMS""}]}")
        ElseIf route = "verify/device/1/securitycode" AndAlso authtype = "hsa" AndAlso ctx.Request.HttpMethod = "PUT" Then
            SendCode(se, "device 1", 4)
            Reply(ctx, 202, "application/json", "{}")
        ElseIf route = "verify/device/1/securitycode" OrElse route = "verify/trusteddevice/securitycode" Then
            Dim code As String = If(S(a, "code"), S(a.Element("securityCode"), "code"))
            If se.Code Is Nothing OrElse code <> se.Code Then
                Reply(ctx, 400, "application/json", "{""service_errors"":[{""code"":""-21669"",""message"":""Incorrect verification code.""}]}")
                Return
            End If
            se.Verified = True
            se.Code = Nothing
            Reply(ctx, 204, Nothing, "")
        ElseIf route = "2sv/trust" AndAlso se.Verified Then
            Dim t As String = OAuth2SignIn.NewToken
            SyncLock sessions
                File.AppendAllText(TrustFile, t & vbLf)
            End SyncLock
            ctx.Response.AddHeader("X-Apple-TwoSV-Trust-Token", t)
            Reply(ctx, 204, Nothing, "")
        Else
            Reply(ctx, 404, "text/plain", "not found")
        End If
    End Sub

    Private ReadOnly Property TrustFile As String
        Get
            Return Path.Combine(ServiceFolder(Name), "trusttokens")
        End Get
    End Property

    ''' <summary>"Sends" a code by printing it to the console (the stand-ins' log).</summary>
    Private Sub SendCode(se As Session, target As String, digits As Integer)
        SyncLock rnd
            se.Code = rnd.Next(CInt(10 ^ digits)).ToString(New String("0"c, digits))
        End SyncLock
        Console.WriteLine("icloud: verification code " & se.Code & " for session " & se.Id & " sent to " & target)
    End Sub

    Private Sub AccountLogin(ctx As HttpListenerContext, a As XElement)
        Dim token As String = S(a, "dsWebAuthToken")
        Dim se As Session = sessions.Values.FirstOrDefault(Function(x) x.Token = token)
        If se Is Nothing OrElse Not se.Verified Then
            Reply(ctx, 401, "application/json", "{""error"":""sign-in not verified""}")
            Return
        End If
        Dim w As String = OAuth2SignIn.NewToken
        webauth(w) = True
        ctx.Response.AppendHeader("Set-Cookie", "X-APPLE-WEBAUTH-TOKEN=" & w & "; Path=/icloud/; HttpOnly")
        ' The dsInfo answer is the same fixed identity for every verified sign-in, while the real
        ' accountLogin returns the details of the account that signed in.
        Reply(ctx, 200, "application/json", "{""dsInfo"":{""dsid"":""10000001"",""fullName"":""Stand-in User"",""primaryEmail"":" & JsonString(Account, True) &
              "},""webservices"":{""drivews"":{""url"":" & JsonString(BaseAddress & "icloud/drivews/", True) & ",""status"":""active""},""docws"":{""url"":" &
              JsonString(BaseAddress & "icloud/docws/", True) & ",""status"":""active""}}}")
    End Sub
#End Region

#Region "Drive"
    Private Sub DriveWs(ctx As HttpListenerContext, route As String, a As XElement)
        Dim answer As New List(Of String)
        Select Case route
            Case "retrieveItemDetailsInFolders"
                For Each f As XElement In a.Elements
                    Dim local As String = ToLocal(S(f, "drivewsid"))
                    If local Is Nothing OrElse Not Directory.Exists(local) Then Reply(ctx, 404, "text/plain", "no such folder") : Return
                    answer.Add(Item(local, ",""items"":[" & String.Join(",", Directory.GetFileSystemEntries(local).OrderBy(Function(x) x, StringComparer.Ordinal).Select(Function(x) Item(x))) & "]"))
                Next
                Reply(ctx, 200, "application/json", "[" & String.Join(",", answer) & "]")
                Return
            Case "createFolders"
                Dim parent As String = ToLocal(S(a, "destinationDrivewsId"))
                If parent Is Nothing OrElse Not Directory.Exists(parent) Then Reply(ctx, 404, "text/plain", "no such folder") : Return
                For Each f As XElement In a.Element("folders").Elements
                    Dim local As String = Child(ctx, parent, S(f, "name"))
                    If local Is Nothing Then Return
                    Directory.CreateDirectory(local)
                    answer.Add(Item(local))
                Next
                route = "folders"
            Case "deleteItems", "renameItems", "moveItems"
                Dim dest As String = If(route = "moveItems", ToLocal(S(a, "destinationDrivewsId")), Nothing)
                If route = "moveItems" AndAlso (dest Is Nothing OrElse Not Directory.Exists(dest)) Then Reply(ctx, 404, "text/plain", "no such folder") : Return
                For Each i As XElement In a.Element("items").Elements
                    Dim local As String = ToLocal(S(i, "drivewsid"))
                    If local Is Nothing OrElse local = Root Then Reply(ctx, 404, "text/plain", "no such item") : Return
                    If route = "deleteItems" Then
                        If Directory.Exists(local) Then Directory.Delete(local, True) Else File.Delete(local)
                        answer.Add("{""drivewsid"":" & JsonString(S(i, "drivewsid"), True) & ",""status"":""OK""}")
                        Continue For
                    End If
                    Dim target As String = Child(ctx, If(dest, Path.GetDirectoryName(local)), If(S(i, "name"), Path.GetFileName(local)))
                    If target Is Nothing Then Return
                    If Directory.Exists(local) Then Directory.Move(local, target) Else File.Move(local, target)
                    answer.Add(Item(target))
                Next
                route = "items"
            Case Else
                Reply(ctx, 404, "text/plain", "Unknown function: " & route)
                Return
        End Select
        Reply(ctx, 200, "application/json", "{""" & route & """:[" & String.Join(",", answer) & "]}")
    End Sub

    Private Sub Upload(ctx As HttpListenerContext)
        Dim q As Specialized.NameValueCollection = ctx.Request.QueryString
        Dim local As String
        If q("document_id") IsNot Nothing Then
            local = ToLocal("FILE::" & Zone & "::" & q("document_id"))
            If local Is Nothing Then Reply(ctx, 404, "text/plain", "no such document") : Return
        Else
            Dim parent As String = ToLocal(If(q("parent"), ""))
            If parent Is Nothing OrElse Not Directory.Exists(parent) Then Reply(ctx, 404, "text/plain", "no such folder") : Return
            local = Child(ctx, parent, q("filename"))
            If local Is Nothing Then Return
        End If
        Using f As FileStream = File.Create(local)
            ctx.Request.InputStream.CopyTo(f)
        End Using
        Reply(ctx, 200, "application/json", Item(local))
    End Sub

    ''' <summary>The new entry name in folder parent; Nothing (and the answer sent) when bad or taken.</summary>
    Private Function Child(ctx As HttpListenerContext, parent As String, name As String) As String
        If String.IsNullOrEmpty(name) OrElse name = "." OrElse name = ".." OrElse name.IndexOfAny({"/"c, "\"c}) >= 0 Then
            Reply(ctx, 400, "text/plain", "bad name")
            Return Nothing
        End If
        Dim local As String = Path.Combine(parent, name)
        If File.Exists(local) OrElse Directory.Exists(local) Then
            Reply(ctx, 409, "application/json", "{""errorCode"":""NAME_EXISTS""}")
            Return Nothing
        End If
        Return local
    End Function

    ''' <summary>The file or folder a drivewsid names, Nothing when none (or of the other type).</summary>
    Private Function ToLocal(drivewsid As String) As String
        Dim parts As String() = If(drivewsid, "").Split({"::"}, 3, StringSplitOptions.None)
        If parts.Length <> 3 OrElse parts(1) <> Zone Then Return Nothing
        Dim local As String = Path.GetFullPath(Path.Combine(Root, If(parts(2) = "root", "", parts(2))))
        If local <> Root AndAlso Not local.StartsWith(Root & Path.DirectorySeparatorChar) Then Return Nothing
        If parts(0) = "FOLDER" AndAlso Directory.Exists(local) OrElse parts(0) = "FILE" AndAlso File.Exists(local) Then Return local
        Return Nothing
    End Function

    Private Function Item(local As String, Optional extra As String = "") As String
        Dim folder As Boolean = Directory.Exists(local)
        Dim docid As String = If(local = Root, "root", local.Substring(Root.Length + 1).Replace(Path.DirectorySeparatorChar, "/"c))
        Dim sb As New StringBuilder("{""drivewsid"":" & JsonString(If(folder, "FOLDER", "FILE") & "::" & Zone & "::" & docid, True))
        sb.Append(",""docwsid"":" & JsonString(docid, True) & ",""name"":" & JsonString(If(local = Root, "", Path.GetFileName(local)), True) & ",""type"":" & JsonString(If(folder, "FOLDER", "FILE"), True))
        sb.Append(",""dateModified"":" & JsonString(If(folder, Directory.GetLastWriteTimeUtc(local), File.GetLastWriteTimeUtc(local)).ToString("yyyy-MM-dd'T'HH:mm:ss'Z'"), True))
        If Not folder Then sb.Append(",""size"":" & New FileInfo(local).Length.ToString)
        Return sb.Append(extra).Append("}").ToString
    End Function
#End Region

    ''' <summary>Parses JSON into XML (JsonReaderWriterFactory's mapping); an empty body gives an empty element.</summary>
    Private Shared Function Arg(s As String) As XElement
        If String.IsNullOrWhiteSpace(s) Then Return New XElement("root")
        Using r As XmlDictionaryReader = JsonReaderWriterFactory.CreateJsonReader(Encoding.UTF8.GetBytes(s), XmlDictionaryReaderQuotas.Max)
            Return XElement.Load(r)
        End Using
    End Function

    Private Shared Function S(x As XElement, name As String) As String
        Dim e As XElement = If(x Is Nothing, Nothing, x.Element(name))
        Return If(e Is Nothing, Nothing, e.Value)
    End Function
End Class
