' Defines the abstract base that every remote file-system client derives from, plus a few shared
' HTTP helpers and a safe handle type for Win32 find searches. Subclasses supply the transport by
' implementing the MustOverride listing, read/write, copy/move and lock members. The base class
' builds the listing conveniences (lookup by name, info plus children) on top of GetInfo and
' GetEntries. Before any instance exists, the shared constructor fixes the default client name.
' Every instance constructor then applies the cached TLS set to the process-wide
' ServicePointManager, under the same lock that SetSecurityProtocol uses.
Imports Valrador.Fs.IO
Imports System.Security.Authentication
Namespace Valrador.Fs
<Serializable>
Public MustInherit Class FsBase
    ''' <summary>
    ''' Combines the ReadOnly, Hidden, System and Archive attribute flags; the Directory and other
    ''' flags are left out of the mask.
    ''' </summary>
    Public Const ValidAttributeMask As System.IO.FileAttributes = System.IO.FileAttributes.ReadOnly Or System.IO.FileAttributes.Hidden Or System.IO.FileAttributes.System Or System.IO.FileAttributes.Archive
    Private Shared p_DefClientName As String
    ''' <summary>
    ''' Runs once, before the first shared or instance member is used. It needs an
    ''' AssemblyProductAttribute on the executing assembly, because index 0 of the attribute array
    ''' is read directly. For product "X" at version 1.2.3 the name becomes "X1.2.3 (windows; U;
    ''' .NetFramework)", with no separator between the product and the version.
    ''' </summary>
    Shared Sub New()
        UriParserFixer.Register()
        Dim asm As Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        Dim asmName As String = DirectCast(asm.GetCustomAttributes(GetType(System.Reflection.AssemblyProductAttribute), False)(0), System.Reflection.AssemblyProductAttribute).Product
        Dim asmVersion As String = asm.GetName.Version.ToString(3)
        p_DefClientName = asmName & asmVersion & " (windows; U; .NetFramework)"
    End Sub
#Region "Shared"
    ''' <summary>
    ''' Seeds from Environment.TickCount, so two calls within the same tick return the same
    ''' boundary.
    ''' </summary>
    Public Shared Function CreateBoundary() As String
        Return CreateBoundary(Environment.TickCount)
    End Function
    ''' <summary>
    ''' Produces "----" followed by 66 characters drawn from boundarystring, 70 characters in all.
    ''' The same seed always yields the same string, because Random is deterministic per seed.
    ''' </summary>
    Public Shared Function CreateBoundary(seed As Integer) As String
        Dim rnd As New Random(seed)
        Dim sb As New System.Text.StringBuilder(70)
        sb.Length = 0
        sb.Append("----")
        Do While sb.Length < 70
            sb.Append(boundarystring(rnd.Next(boundarystring.Length)))
        Loop
        Return sb.ToString
    End Function
    Private Const boundarystring As String = "0123456789abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ"
    ''' <summary>パースに失敗するとInvalidServerResponseExceptionをthrow</summary>
    Public Shared Function ParseContentRange( _
                            range As String, _
                            ByRef start As Long, _
                            ByRef length As Long, _
                            Optional throwonsmall As Boolean = True) As Long
        Dim total As Long = 0
        Dim r As String = range.Trim.ToLowerInvariant
        Dim resunit As String = ""
        'Content-Range = byte-content-range-spec
        'byte-content-range-spec = bytes-unit SP
        '                          byte-range-resp-spec "/"
        '                          ( instance-length | "*" )
        'Dim bytes = byte-ranges-specifier / other-range-unit
        '   byte-ranges-specifier = bytes-unit "=" byte-range-set
        '   byte-range-set = 1#( byte-range-spec / suffix-byte-range-spec )
        '   byte-range-spec = first-byte-pos "-" [ last-byte-pos ]
        '   first-byte-pos = 1*DIGIT
        '   last-byte-pos = 1*DIGIT
        '   byte-content-range-spec = bytes-unit SP byte-range-resp-spec "/" ( instance-length | "*" )
        '   byte-range-resp-spec = (first-byte-pos "-" last-byte-pos) | "*"
        '   instance-length = 1 * DIGIT

        Dim i As Integer = r.IndexOf(" ")
        ' With no space in the value, resunit stays empty and the whole string is parsed as range
        ' "/" total.
        If i >= 0 Then
            resunit = r.Substring(0, i)
            If i >= r.Length Then
                '"bytes "の後ろが無い
                Throw New InvalidServerResponseException("Invalid Content-Range header(0).")
            Else
                r = r.Substring(i + 1).Trim
            End If
        End If
        If resunit <> "" AndAlso resunit <> "bytes" AndAlso resunit <> "byte" Then
            Throw New InvalidServerResponseException("Invalid Content-Range header(1).")
        End If
        i = r.IndexOf("/")
        If i < 0 OrElse i >= r.Length Then
            Throw New InvalidServerResponseException("Invalid Content-Range header(2).")
        End If

        Dim contentrange As String = r.Substring(0, i).Trim
        Dim totalstr As String = r.Substring(i + 1).Trim
        If totalstr = "*" Then
            total = -1 'length unknown
        Else
            If Not Long.TryParse(totalstr, total) OrElse total < 0 Then
                'invalid instance-length
                Throw New InvalidServerResponseException("Invalid Content-Range header. Invalid instance-length.")
            End If
        End If
        ' "*" as the range is valid syntax, but it is rejected here because a partial response
        ' must state its range.
        If contentrange = "*" Then
            Throw New InvalidServerResponseException("Invalid Content-Range header. ""206 Partial Content"" must specify content range.")
        End If
        i = contentrange.IndexOf("-")
        If i < 0 OrElse i >= contentrange.Length Then
            Throw New InvalidServerResponseException("Invalid Content-Range header. Invalid byte-range-resp-spec.")
        End If
        Dim firstpos As Long = 0
        Dim lastpos As Long = -1
        ' Both positions must be non-negative integers. "5-" fails here, because the text after
        ' the dash is empty.
        If Not Long.TryParse(contentrange.Substring(0, i), firstpos) OrElse firstpos < 0 Then
            'invalid firstpos
            Throw New InvalidServerResponseException("Invalid Content-Range header. Invalid first-byte-pos.")
        End If
        If Not Long.TryParse(contentrange.Substring(i + 1), lastpos) OrElse lastpos < 0 Then
            'invalid lastpos
            Throw New InvalidServerResponseException("Invalid Content-Range header. Invalid last-byte-pos.")
        End If
        If lastpos < firstpos Then
            Throw New InvalidServerResponseException("Invalid Content-Range header. Inconsistent range.")
        End If
        If total >= 0 AndAlso lastpos > total Then
            Throw New InvalidServerResponseException("Invalid Content-Range header. Inconsistent range.")
        End If
        ' The server may begin earlier than requested but never later. If it begins earlier, start
        ' is moved back to firstpos below.
        If firstpos > start Then
            Throw New InvalidServerResponseException("Invalid Content-Range header. Content-Range header unmatch to Request.")
        End If
        ' A negative length means the request ran to the end. Then, when the total is known, the
        ' range must end at total-1, e.g. "500-999/1000". Otherwise, requesting start 0 and length
        ' 200 but receiving "0-99" gives 199 > 99 and throws InvalidRangeException. With
        ' throwonsmall False, the call instead returns the shorter length of 100.
        If length < 0 Then
            If total >= 0 AndAlso lastpos <> total - 1 Then
                Throw New InvalidServerResponseException("Invalid Content-Range header. Inconsistent range.")
            End If
        ElseIf throwonsmall AndAlso start + length - 1 > lastpos Then
            Throw New InvalidRangeException("not enough length")
        End If
        start = firstpos
        length = lastpos - firstpos + 1
        Return total
    End Function
    ''' <summary>
    ''' Computes the result once and caches it in pAvailableTlss. The value None serves as the "not
    ''' yet computed" sentinel, so a result of None would be recomputed on every call.
    ''' </summary>
    Public Shared Function AvailableTlss() As SslProtocols
        If pAvailableTlss = SslProtocols.None Then
            Dim sp As SslProtocols = SslProtocols.None
            ' ORs together every value the runtime's SslProtocols enum defines. The mask below
            ' then keeps only Tls11, Tls12 and Default.
            Dim ks As Array = [Enum].GetValues(GetType(System.Security.Authentication.SslProtocols))
            For i As Integer = 0 To ks.Length - 1
                sp = sp Or CInt(ks.GetValue(i))
            Next
            pAvailableTlss = sp And (SslProtocols.Tls11 Or SslProtocols.Tls12 Or SslProtocols.Default)
            'ServicePointManager.SecurityProtocolが例外発生することは無いと思うが念のため
            SyncLock pSyncObject
                Dim Old As System.Net.SecurityProtocolType = System.Net.ServicePointManager.SecurityProtocol
                Try
                    System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls11
                    pAvailableTlss = pAvailableTlss Or SslProtocols.Tls11
                Catch ex As Exception
                End Try
                Try
                    System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                    pAvailableTlss = pAvailableTlss Or SslProtocols.Tls12
                Catch ex As Exception
                End Try
                System.Net.ServicePointManager.SecurityProtocol = Old
            End SyncLock
        End If
        Return pAvailableTlss
    End Function
    Private Shared pAvailableTlss As SslProtocols = SslProtocols.None
    Private Shared pSyncObject As New Object
    ''' <summary>
    ''' Converts by numeric value, since SslProtocols and SecurityProtocolType share flag values.
    ''' The setting is process-wide, so it affects every connection in the process, not only this
    ''' instance.
    ''' </summary>
    Public Shared Sub SetSecurityProtocol(p As SslProtocols)
        SyncLock pSyncObject
            System.Net.ServicePointManager.SecurityProtocol = CType(p, System.Net.SecurityProtocolType)
        End SyncLock
    End Sub

#End Region
#Region "instance"
    ''' <summary>
    ''' Every construction reapplies the available TLS set process-wide. The base URI is captured
    ''' once, so later changes to connectionsetting.TargetUri do not reach BaseUri.
    ''' </summary>
    Protected Sub New(connectionsetting As ConnectionSettingBase)
        SetSecurityProtocol(AvailableTlss)
        p_ConnectionSetting = connectionsetting
        p_GroupName = ""
        p_ClientName = p_DefClientName
        p_BaseUri = connectionsetting.TargetUri
    End Sub
    Protected ReadOnly Property BaseUri As Uri
        Get
            Return p_BaseUri
        End Get
    End Property
    Private p_ClientName, p_GroupName As String
    Private p_ConnectionSetting As ConnectionSettingBase
    Private p_BaseUri As Uri
    Public Overridable ReadOnly Property UserName As String
        Get
            Return p_ConnectionSetting.UserName
        End Get
    End Property
    Public Overridable ReadOnly Property Password As String
        Get
            Return p_ConnectionSetting.Password
        End Get
    End Property
    Public Overridable Property ClientName As String
        Set(value As String)
            p_ClientName = value
        End Set
        Get
            Return p_ClientName
        End Get
    End Property
    Public Overridable Property GroupName As String
        Set(value As String)
            p_GroupName = value
        End Set
        Get
            Return p_GroupName
        End Get
    End Property
    ''' <summary>
    ''' Always None in the base class; subclasses override it to report the security used on their
    ''' last connection.
    ''' </summary>
    Public Overridable ReadOnly Property LastSecureType As SecureType
        Get
            Return SecureType.None
        End Get
    End Property
    Public ReadOnly Property ConnectionSetting As ConnectionSettingBase
        Get
            Return p_ConnectionSetting
        End Get
    End Property
    Public Event LogMessage As EventHandler(Of LogMessageEventArgs)
    Public Sub OnLogMessage(ByVal message As String)
        RaiseEvent LogMessage(Me, New LogMessageEventArgs(message))
    End Sub

#End Region
#Region "GetInfo/GetEntries"

    Public Enum LockScope
        ''' <summary>他のプロセスからどんな方法でもアクセスできない</summary>
        Exclusive = 0
        ''' <summary>他のプロセスからGet/Put/Deleteにより更新や削除ができないが他のプロセスからGetは可能</summary>
        [Shared] = 1
    End Enum

    ''' <summary>
    ''' True unless the subclass's Ability contains the IgnoreCase flag.
    ''' </summary>
    Public ReadOnly Property IsCaseSensitiveFs As Boolean
        Get
            Return (Ability And FsAbility.IgnoreCase) = 0
        End Get
    End Property
    Public MustOverride ReadOnly Property Ability As FsAbility
    ''' <summary>既存の接続を全てリセットする</summary>
    Public Overridable Sub ResetConnection()
    End Sub

    Public MustOverride Function GetInfo(ByVal targeturi As Uri) As ResourceInfo
    Public Overridable Function GetInfo(ByVal id As ResourceId) As ResourceInfo
        Return GetInfo(id.Uri)
    End Function
    ''' <summary>
    ''' Lists the parent and returns the first entry whose last URI segment equals name, compared
    ''' with the = operator. It costs a full listing per lookup and throws
    ''' RemoteResourceNotFoundException when nothing matches.
    ''' </summary>
    Public Overridable Function GetInfo(ByVal parentid As ResourceId, ByVal name As String) As ResourceInfo
        Dim r As ResourceInfo() = GetEntries(parentid)
        For i As Integer = 0 To r.Length - 1
            If UriUtil.GetLastName(r(i).Id.Uri) = name Then
                Return r(i)
            End If
        Next
        Throw New RemoteResourceNotFoundException(UriUtil.CombineName(parentid.Uri, name))
    End Function
    ''' <summary>
    ''' The parent is derived from the URI text alone, not from any stored parent reference.
    ''' </summary>
    Public Overridable Function GetParentInfo(ByVal id As ResourceId) As ResourceInfo
        Return GetInfo(UriUtil.GetParent(id.Uri))
    End Function
    Public MustOverride Function GetEntries(ByVal id As ResourceId) As ResourceInfo()
    ''' <summary>
    ''' Element 0 is always the target itself. Its children follow only when it is a collection, so
    ''' a plain file yields a one-element array.
    ''' </summary>
    Public Overridable Function GetInfoAndEntries(ByVal targeturi As Uri) As ResourceInfo()
        Dim r As New List(Of ResourceInfo)
        Dim i As ResourceInfo = GetInfo(targeturi)
        r.Add(i)
        If i.IsCollection Then
            Dim ils As ResourceInfo() = GetEntries(i.Id)
            r.AddRange(ils)
        End If
        Return r.ToArray
    End Function
    Public Overridable Function GetInfoAndEntries(ByVal id As ResourceId) As ResourceInfo()
        Dim r As New List(Of ResourceInfo)
        Dim i As ResourceInfo = GetInfo(id)
        r.Add(i)
        If i.IsCollection Then
            Dim ils As ResourceInfo() = GetEntries(i.Id)
            r.AddRange(ils)
        End If
        Return r.ToArray
    End Function
    Public Overridable Function GetParentInfoAndEntries(ByVal childid As ResourceId) As ResourceInfo()
        Dim r As New List(Of ResourceInfo)
        Dim i As ResourceInfo = GetParentInfo(childid)
        r.Add(i)
        If i.IsCollection Then
            Dim ils As ResourceInfo() = GetEntries(i.Id)
            r.AddRange(ils)
        End If
        Return r.ToArray
    End Function
    ''' <summary>
    ''' Throws NotImplementedException unless a subclass overrides it.
    ''' </summary>
    Public Overridable Function GetResumeInfo(updatetracetag As String) As ResourceInfo
        Throw New NotImplementedException
    End Function
#End Region
#Region "Operations"
    Public MustOverride Function CreateCollection(ByVal parentid As ResourceId, ByVal name As String) As ReturnedInfo
    Public MustOverride Sub Delete(ByVal id As ResourceId)
    Public MustOverride Function Move(ByVal id As ResourceId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As ReturnedInfo
    Public MustOverride Function Copy(ByVal id As ResourceId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As ReturnedInfo
    Public MustOverride Function SetResourceInfo(ByVal info As ResourceInfo, original As ResourceInfo) As ReturnedInfo
    Public MustOverride Function SetProperties(ByVal id As ResourceId, prop As ResourceProperties) As ReturnedInfo
#Region "GetSet"
    Public MustOverride Function OpenRead(ByVal id As ResourceId, ByRef start As Long, ByRef length As Long) As System.IO.Stream
    ''' <summary>本文読み込み</summary>
    Public Overridable Function OpenRead(targeturi As Uri) As System.IO.Stream
        Dim info As ResourceInfo = GetInfo(targeturi)
        Return OpenRead(info.Id, 0, -1)
    End Function
    Public MustOverride Function OpenWrite(ByVal parentid As ResourceId, ByVal name As String, ByVal length As Long, prop As ResourceProperties) As System.IO.Stream
    Public MustOverride Function OpenWriteOver(ByVal id As ResourceId, ByVal length As Long) As System.IO.Stream
    ''' <summary>
    ''' The base overload discards prop and forwards to the two-argument form; subclasses override
    ''' it to honour prop.
    ''' </summary>
    Public Overridable Function OpenWriteOver(ByVal id As ResourceId, ByVal length As Long, prop As ResourceProperties) As System.IO.Stream
        Return OpenWriteOver(id, length)
    End Function
    Public MustOverride Function OpenWriteResume(ByVal id As ResourceId, ByRef start As Long, ByRef length As Long) As System.IO.Stream
    ''' <summary>
    ''' Likewise discards prop. start and length are passed ByRef, so the implementation's
    ''' adjustments reach the caller.
    ''' </summary>
    Public Overridable Function OpenWriteResume(ByVal id As ResourceId, ByRef start As Long, ByRef length As Long, prop As ResourceProperties) As System.IO.Stream
        Return OpenWriteResume(id, start, length)
    End Function
    Public MustOverride Function CloseWrite(ByVal st As System.IO.Stream) As ReturnedInfo
#End Region
#End Region
#Region "Lock"
    'Durability
    'http://www.webdav.org/specs/rfc4918.html#status.codes
    'Depth
    'http://www.webdav.org/specs/rfc4918.html#main.body.of.a.request
    'Expires, Durability, If
    'http://www.webdav.org/specs/rfc4918.html#rfc.section.8.10
    'Supported Method
    'http://www.webdav.org/specs/rfc4918.html#rfc.section.8.10.2

    ''' <summary>ロックを開始する。すでにロックがある場合には重ねて行う。</summary>
    ''' <param name="id">ロックするターゲット</param>
    ''' <param name="owner">ownerで指定する内容</param>
    ''' <param name="timeoutseconds">トークンの有効秒</param>
    ''' <param name="scope">ロックの範囲</param>
    ''' <returns>locktoken(Lock-Tokenヘッダの内容)</returns>
    Public MustOverride Function GetLock(ByVal id As ResourceId, ByVal owner As String, ByVal timeoutseconds As Integer, ByVal scope As LockScope) As String
    ' Infinite Timeout "infinite" [HTTP/1.1]
    ' Timeout (ユーザ側で設定したwebリクエストのタイムアウト時間を上限にする必要あり)
    ' Timeout (ほとんど実装されていない)

    ''' <summary>ロックを解除する。ネストしているロックが有る場合は外側の物から解除</summary>
    ''' <param name="id">ロックを解除するターゲット</param>
    ''' <param name="locktoken">解除したいロックのlocktoken</param>
    Public MustOverride Sub ReleaseLock(ByVal id As ResourceId, ByVal locktoken As String)

    'http://www.webdav.org/specs/rfc4918.html#rfc.section.5.1
    'Support SHOULD advertise their support for locks, by including the "1" token in the DAV response header from an OPTIONS request.
#End Region
End Class
End Namespace
Namespace Valrador.Fs.IO
''' <summary>
''' Wraps a Win32 find handle so that FindClose runs when the handle is disposed or finalized. The
''' MinusOneIsInvalid base treats -1 as "no handle", so a failed search is never closed.
''' </summary>
Public Class SafeFindHandle
    Inherits Microsoft.Win32.SafeHandles.SafeHandleMinusOneIsInvalid
#Region "Constructor"
    ''' <summary>
    ''' Is private and parameterless so that the P/Invoke marshaler can create it when a native call
    ''' returns the handle. Passing True makes this object own the handle and release it.
    ''' </summary>
    Private Sub New()
        MyBase.New(True)
    End Sub
#End Region
#Region "Win32"
    ''' <summary>
    ''' findハンドル変数をリリースする
    ''' </summary>
    Protected Overrides Function ReleaseHandle() As Boolean
        Return Win32Native.FindClose(MyBase.handle)
    End Function
#End Region
End Class
End Namespace
