' Implements an FsBase file system over FTP and FTPS on top of FtpWebRequest, and changes that
' class's private behaviour through reflection. Each network operation builds its request in
' CreateRequest. That request's InjectionCredential, when first asked for credentials, installs
' InjectionFtpEncoding on the connection. The encoding rewrites the outgoing command pipeline
' (UTF-8 option, FEAT, MODE Z, SITE CHMOD), filters replies and records what the server accepted.
' GetResponse copies those results into instance fields, which then decide whether listing,
' download and upload streams pass through zlib. Directory listings are parsed as DOS or Unix LIST
' lines into ResourceInfo entries, which the GetInfo overloads search.
Imports System.Net.Security
Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Net.Cache
Imports System.Threading
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Authentication
Imports System.IO.Compression


''' <summary>
''' Connection options are public fields that CreateRequest copies onto every request. The
''' negotiated FEAT, UTF-8 and MODE Z state is kept in private fields, refreshed after each
''' successful GetResponse.
''' </summary>
<Serializable()> _
Public Class FtpFs
    Inherits FsBase

    ''' <summary>
    ''' Verb put into the command pipeline in place of the framework's UTF-8 option entry. GetBytes
    ''' sends it as OPTS UTF8 ON, and the decoder recognises its reply by this same text.
    ''' </summary>
    Private Const XOPTSUTF8ON As String = "XXX1"


    ''' <summary>
    ''' Verb for the feature query. GetBytes sends it as FEAT, and the decoder keeps its reply lines
    ''' and may switch UTF-8 on from them.
    ''' </summary>
    Private Const XFEAT As String = "XXX2"


    ''' <summary>
    ''' Method name registered with FtpWebRequest by the shared constructor so that Chmod can assign
    ''' it to Method. It has no space, so GetBytes sees it as one verb and expands it to SITE CHMOD
    ''' plus InternalCommand.
    ''' </summary>
    Private Const XSITECHMOD As String = "SITECHMOD"


    ''' <summary>
    ''' Bit values OR-ed into the framework's private per-method flag field by the shared
    ''' constructor. Only TakesParameter and DoesNotTakeParameter are used here.
    ''' </summary>
    <Flags()> _
    Private Enum FtpMethodFlags
        None = 0

        IsDownload = 1




        IsUpload = 2

        TakesParameter = 4

        MayTakeParameter = 8

        DoesNotTakeParameter = 16

        ParameterIsDirectory = 32

        ShouldParseForResponseUri = 64

        HasHttpCommand = 128
    End Enum

#Region "Injections"
    ''' <summary>
    ''' Intermediate result of one parsed LIST line, turned into a ResourceInfo by
    ''' ParseLISTResponse. Permission holds Unix mode bits, or 0 for DOS listings.
    ''' </summary>
    Private Class FileSimpleInfo
        Public Name As String = Nothing
        Public Size As Long
        Public LastModifiedTime As Date
        Public IsCollection As Boolean
        Public Permission As Integer

        Public Sub New()
        End Sub


        Public Sub New(ByVal name As String, ByVal size As Long, ByVal lastmodified As Date, ByVal iscollection As Boolean, ByVal permission As Integer)
            Me.Name = name
            Me.Size = size
            Me.LastModifiedTime = lastmodified
            Me.IsCollection = iscollection
            Me.Permission = permission
        End Sub


        ''' <summary>
        ''' A ResourceInfo without a permission property leaves Permission at 0.
        ''' </summary>
        Public Sub New(ByVal ri As ResourceInfo)
            Me.Name = ri.Id.ToString()
            Me.Size = ri.Size
            Me.LastModifiedTime = ri.LastModifiedTime
            Me.IsCollection = ri.IsCollection
            If ri.Properties.Contains("permission") Then Me.Permission = Integer.Parse(ri.Properties("permission").Value)
        End Sub

        Public ReadOnly Property DebuggerString() As String
            Get
                Return ToString()
            End Get
        End Property

        ''' <summary>
        ''' Produces text such as "readme.txt &lt;FILE&gt; 120" or "Noname &lt;COLL&gt; 0";
        ''' DebuggerString returns the same.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim str As String = ""

            If Me.Name Is Nothing Then
                str += "Noname"
            Else
                str += Me.Name
            End If

            If Me.IsCollection Then
                str += " <COLL> "
            Else
                str += " <FILE> "
            End If

            str += Me.Size.ToString()

            Return str
        End Function
    End Class

    ''' <summary>
    ''' Credential object handed to FtpWebRequest. Besides returning the wrapped NetworkCredential,
    ''' it installs InjectionFtpEncoding on the request's connection. It then carries the
    ''' negotiation results (FEAT lines, UTF-8, MODE Z) back to FtpFs.GetResponse.
    ''' </summary>
    Private Class InjectionCredential
        Implements ICredentials

        Private m_c As NetworkCredential
        Private m_req As FtpWebRequest
        Private m_client As FtpFs
        Private m_injected As Boolean

        ''' <summary>
        ''' Filled by InjectionFtpEncoding, first from its cached per-connection state in
        ''' RequestInvoked and then as FEAT, UTF-8 and MODE replies are decoded.
        ''' </summary>
        Public FeatResponse As String()
        Public ModeZEnabled As Boolean
        Public Utf8Negotiated As Boolean

        Private syncobject As New Object()

        Public ReadOnly Property Injected() As Boolean
            Get
                Return Me.m_injected
            End Get
        End Property

        Public ReadOnly Property Client() As FtpFs
            Get
                Return Me.m_client
            End Get
        End Property

        Public ReadOnly Property Request() As FtpWebRequest
            Get
                Return Me.m_req
            End Get
        End Property

        Public Sub New(ByVal c As NetworkCredential, ByVal req As FtpWebRequest, ByVal client As FtpFs)
            Me.m_c = c
            Me.m_req = req
            Me.m_client = client
            Me.m_injected = False
        End Sub

        Public Function GetCredential(ByVal uri As System.Uri, ByVal authType As String) As NetworkCredential Implements ICredentials.GetCredential
            SyncLock syncobject
                ' Injection runs at most once per credential, and only once the request's private
                ' connection object exists. If that object is still Nothing, nothing is marked and
                ' a later call tries again.
                If Not Me.m_injected Then
                    ' Reflection path: the request's private connection field, then the non-public
                    ' Encoding property declared on that field type's base type.
                    Dim fconnf As FieldInfo = FindField(GetType(System.Net.FtpWebRequest), BindingFlags.Instance Or BindingFlags.NonPublic, "m_Connection", "_connection")
                    Dim fconntype As Type = fconnf.FieldType
                    Dim fconntypebase As Type = fconntype.BaseType
                    Dim fencodingp As PropertyInfo = fconntypebase.GetProperty("Encoding", BindingFlags.Instance Or BindingFlags.NonPublic)
                    Dim fconnv As Object = fconnf.GetValue(Me.m_req)
                    If fconnv IsNot Nothing Then
                        Dim enc As InjectionFtpEncoding = TryCast(fencodingp.GetValue(fconnv, Nothing), InjectionFtpEncoding)
                        ' An encoding already installed on this connection is reused, so UTF-8 and
                        ' MODE Z results from an earlier request on the same connection carry
                        ' over. Otherwise a fresh one is installed.
                        If enc Is Nothing Then
                            enc = New InjectionFtpEncoding(fconnv)
                            fencodingp.SetValue(fconnv, enc, Nothing)
                        End If
                        ' Arms the pipeline rewrite for this request and seeds this credential
                        ' with the connection's cached negotiation state.
                        enc.RequestInvoked(Me)
                        Me.m_injected = True
                    End If
                End If
            End SyncLock
            ' The wrapped credential is returned whether or not injection took place, so login
            ' goes ahead either way.
            Return Me.m_c
        End Function
    End Class

    ''' <summary>
    ''' Encoding installed on the framework's FTP connection so that every command passes through
    ''' GetBytes and every reply through the custom decoder. It holds per-connection state: buffered
    ''' reply bytes, partial multi-line replies, the current reply code, and whether UTF-8 and MODE
    ''' Z are active. Only GetBytes(String) and GetDecoder do work; the array-based Encoding members
    ''' throw.
    ''' </summary>
    Private Class InjectionFtpEncoding
        Inherits Encoding

        ''' <summary>
        ''' The connection object whose private command array and current index are read and
        ''' replaced through the shared reflection fields.
        ''' </summary>
        Private m_st As Object
        ''' <summary>
        ''' Reply bytes received but not yet forming a complete CR LF line.
        ''' </summary>
        Private m_buf As List(Of Byte)
        ''' <summary>
        ''' Lines of a multi-line reply collected so far; they persist across decoder calls until
        ''' the closing line arrives.
        ''' </summary>
        Private m_decodedlines As List(Of String)
        ''' <summary>
        ''' Reply text produced by DecoderGetCharCount and handed out by the next DecoderGetChars.
        ''' </summary>
        Private m_lastdecst As String

        ''' <summary>
        ''' Three-digit code of the reply being assembled, taken from its first line and compared
        ''' against later lines.
        ''' </summary>
        Private m_rescodestr As String

        Private m_modezenabled As Boolean
        Private m_utf8negotiated As Boolean
        Private m_featresponse As String()
        Private m_c As InjectionCredential

        ''' <summary>
        ''' Forwards the framework's Decoder calls to the owning encoding, so reply parsing shares
        ''' its buffer and state.
        ''' </summary>
        Private Class InjectionDecoder
            Inherits Decoder

            Private m_encoding As InjectionFtpEncoding

            Public Sub New(ByVal encoding As InjectionFtpEncoding)
                Me.m_encoding = encoding
            End Sub

            Public Overloads Overrides Function GetCharCount(ByVal bytes() As Byte, ByVal index As Integer, ByVal count As Integer) As Integer
                Return Me.m_encoding.DecoderGetCharCount(bytes, index, count)
            End Function

            Public Overloads Overrides Function GetChars(ByVal bytes() As Byte, ByVal byteIndex As Integer, ByVal byteCount As Integer, ByVal chars() As Char, ByVal charIndex As Integer) As Integer
                Return Me.m_encoding.DecoderGetChars(bytes, byteIndex, byteCount, chars, charIndex)
            End Function
        End Class

        ''' <summary>
        ''' Used to read each pipeline entry's private flags field as an integer; the value is
        ''' written back unchanged when the entry is rebuilt.
        ''' </summary>
        <Flags()> _
        Private Enum PipelineEntryFlags
            UserCommand = 1
            GiveDataStream = 2
            CreateDataConnection = 4
            DontLogParameter = 8
        End Enum

        Private Shared r_IndexInfo As FieldInfo
        Private Shared r_CommandsInfo As FieldInfo
        Private Shared r_EntryType As Type
        Private Shared r_EntryConstInfo As ConstructorInfo
        Private Shared r_CommandInfo As FieldInfo
        Private Shared r_FlagsInfo As FieldInfo

        ''' <summary>
        ''' Resolves, once per application domain, the private members of the connection's base type
        ''' that GetBytes and the decoder use. These are the current-command index, the command
        ''' array, the array's element type, that type's Command and Flags fields, and its (command,
        ''' flags) constructor. A member that is not found comes back as Nothing, and the next step
        ''' that uses it throws, failing the type's initialization.
        ''' </summary>
        Shared Sub New()
            Dim rFTPConnectionInfo As FieldInfo = FindField(GetType(FtpWebRequest), BindingFlags.Instance Or BindingFlags.NonPublic, "m_Connection", "_connection")
            Dim rFTPConnection As Type = rFTPConnectionInfo.FieldType.BaseType
            r_IndexInfo = FindField(rFTPConnection, BindingFlags.Instance Or BindingFlags.NonPublic, "m_Index", "_index")
            r_CommandsInfo = FindField(rFTPConnection, BindingFlags.Instance Or BindingFlags.NonPublic, "m_Commands", "_commands")

            ' Element type of the command array; new entries for the rewritten pipeline are
            ' created from it.
            r_EntryType = r_CommandsInfo.FieldType.GetElementType()
            r_CommandInfo = r_EntryType.GetField("Command", BindingFlags.Instance Or BindingFlags.NonPublic)
            r_FlagsInfo = r_EntryType.GetField("Flags", BindingFlags.Instance Or BindingFlags.NonPublic)

            r_EntryConstInfo = r_EntryType.GetConstructor(BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, _
                New Type() _
                { _
                    r_CommandInfo.FieldType, _
                    r_FlagsInfo.FieldType _
                }, _
                Nothing)
        End Sub


        Public Sub New(ByVal ftpstream As Object)
            Me.m_st = ftpstream
            Me.m_buf = New List(Of Byte)()
            Me.m_decodedlines = New List(Of String)()
            Me.m_lastdecst = ""

            Me.m_modezenabled = False
            Me.m_utf8negotiated = False
            Me.m_featresponse = Nothing
        End Sub

        ''' <summary>
        ''' Called from InjectionCredential.GetCredential for each request that reaches this
        ''' connection. Sets m_isfirst so that the next GetBytes rewrites the pipeline. Copies the
        ''' cached negotiation state into the credential, so GetResponse sees it even when no
        ''' negotiation happens on this request.
        ''' </summary>
        Public Sub RequestInvoked(ByVal c As InjectionCredential)
            Me.m_isfirst = True
            Me.m_c = c
            Me.m_c.ModeZEnabled = Me.m_modezenabled
            Me.m_c.Utf8Negotiated = Me.m_utf8negotiated
            Me.m_c.FeatResponse = Me.m_featresponse
        End Sub

        Private m_isfirst As Boolean
        ''' <summary>
        ''' Encodes one outgoing command line. The framework passes the whole command text,
        ''' including CRLF. The verb is split at the first space and re-encoded by makesendbuf, with
        ''' the verbs of this class translated into real FTP commands.
        ''' </summary>
        Public Overloads Overrides Function GetBytes(ByVal s As String) As Byte()
            SyncLock Me
                Try
                    Dim param As String
                    Dim parav As String

                    ' On the first command encoded after RequestInvoked, the connection's pipeline
                    ' array is rebuilt before anything is sent.
                    If Me.m_isfirst Then
                        Me.m_isfirst = False
                        Dim mindex As Integer = CInt(r_IndexInfo.GetValue(Me.m_st))
                        Dim mcommandsv As Array = DirectCast(r_CommandsInfo.GetValue(Me.m_st), Array)
                        Dim bufcommands As New List(Of Object)()
                        For i As Integer = 0 To mcommandsv.Length - 1
                            Dim centryv As Object = mcommandsv.GetValue(i)
                            Dim commandstr As String = CStr(r_CommandInfo.GetValue(centryv))
                            Dim commandstrup As String = commandstr.ToUpperInvariant()
                            Dim flags As PipelineEntryFlags = CType(r_FlagsInfo.GetValue(centryv), PipelineEntryFlags)

                            ' Each entry beginning with OPTS UTF8 ON is replaced by up to three
                            ' entries with flags 0: the UTF-8 verb when SendOptUtf8On is set, the
                            ' FEAT verb always, and MODE Z when UseModeZ is set. Example: with
                            ' both options False, the entry becomes just the FEAT verb.
                            If commandstrup.StartsWith("OPTS UTF8 ON") Then
                                If Me.m_c.Client.SendOptUtf8On Then
                                    bufcommands.Add(r_EntryConstInfo.Invoke(New Object() _
                                    { _
                                        XOPTSUTF8ON & vbCrLf, _
                                        0 _
                                    }))
                                End If
                                bufcommands.Add(r_EntryConstInfo.Invoke(New Object() _
                                    { _
                                        XFEAT & vbCrLf, _
                                        0 _
                                    }))
                                If Me.m_c.Client.UseModeZ Then
                                    bufcommands.Add(r_EntryConstInfo.Invoke(New Object() _
                                    { _
                                        "MODE Z" & vbCrLf, _
                                        0 _
                                    }))
                                End If
                            Else
                                ' Every other entry is recreated with its original command text
                                ' and flags.
                                bufcommands.Add(r_EntryConstInfo.Invoke(New Object() _
                                                                                           { _
                                                                                               commandstr, _
                                                                                               CInt(flags) _
                                                                                           }))
                            End If
                        Next
                        ' The new array must use the framework's element type, because the private
                        ' field is typed as an array of it.
                        Dim cnewcommandsv As Array = Array.CreateInstance(r_EntryType, bufcommands.Count)
                        Array.Copy(bufcommands.ToArray(), cnewcommandsv, cnewcommandsv.Length)
                        r_CommandsInfo.SetValue(Me.m_st, cnewcommandsv)

                        ' The text to send now is read from the original array at the current
                        ' index and replaces the argument the framework passed in.
                        s = CStr(r_CommandInfo.GetValue(mcommandsv.GetValue(mindex)))
                    End If

                    Dim senddata As New List(Of Byte)()

                    Dim spaceindex As Integer

                    ' A command shorter than three characters or without a trailing CRLF fails
                    ' with a parse error; the CRLF is then stripped.
                    If s.Length < 3 Then Throw New ApplicationException("FTP Command Parse Error 5")
                    If Not s.EndsWith(vbCrLf) Then Throw New ApplicationException("FTP Command Parse Error 6")
                    s = s.Substring(0, s.Length - 2)

                    ' Splits at the first space. "RETR /a b.txt" gives verb RETR and parameter "/a
                    ' b.txt". With no space, the parameter is Nothing and makesendbuf emits no
                    ' space.
                    spaceindex = s.IndexOf(" "c)
                    If spaceindex >= 0 Then
                        param = s.Substring(0, spaceindex)
                        parav = s.Substring(spaceindex + 1)
                    Else
                        param = s
                        parav = Nothing
                    End If

                    Select Case param.ToUpperInvariant()
                        ' Login commands encode their parameter with CredentialEncoding rather
                        ' than the control encoding.
                        Case "USER", "PASS"
                            Me.makesendbuf(senddata, param, parav, True)

                        Case XOPTSUTF8ON
                            param = "OPTS"
                            parav = "UTF8 ON"
                            Me.makesendbuf(senddata, param, parav, False)

                        ' Example: with InternalCommand "755" and parameter "/dir/f.txt", the
                        ' bytes sent are "SITE CHMOD 755 /dir/f.txt" followed by CR LF.
                        Case XSITECHMOD
                            param = "SITE CHMOD " & Me.m_c.Client.InternalCommand
                            Me.makesendbuf(senddata, param, parav, False)

                        ' FEAT takes no parameter, so any parameter is dropped.
                        Case XFEAT
                            param = "FEAT"
                            parav = Nothing
                            Me.makesendbuf(senddata, param, parav, False)

                        Case Else
                            Me.makesendbuf(senddata, param, parav, False)
                    End Select

                    Return senddata.ToArray()
                Catch ex As Exception
                    Throw ex
                End Try
            End SyncLock
        End Function

        Public Overloads Overrides Function GetDecoder() As Decoder
            Return New InjectionDecoder(Me)
        End Function

        ''' <summary>
        ''' Called by the framework with each chunk of received bytes, which are appended to m_buf.
        ''' Once a complete reply is available, it may be rewritten according to the command that
        ''' produced it, stored in m_lastdecst, and its length returned. A return of 0 means no
        ''' complete reply yet; the bytes stay buffered for the next call.
        ''' </summary>
        Public Function DecoderGetCharCount(ByVal bytes As Byte(), ByVal index As Integer, ByVal count As Integer) As Integer
            SyncLock Me
                Try
                    Dim param As String
                    Dim parav As String
                    Dim icommandv As Object
                    Dim cmdflags As PipelineEntryFlags

                    Dim i As Integer
                    For i = 0 To count - 1
                        Me.m_buf.Add(bytes(index + i))
                    Next

                    Dim lines As String() = getresponselines()
                    If lines Is Nothing Then
                        Me.m_lastdecst = ""
                        Return 0
                    End If

                    ' A negative index means no pipeline command is current, so the reply passes
                    ' through unchanged.
                    Dim mindex As Integer = CInt(r_IndexInfo.GetValue(Me.m_st))
                    If mindex < 0 Then
                        Me.m_lastdecst = String.Join("", lines)
                        Return Me.m_lastdecst.Length
                    End If

                    ' Looks up the command this reply answers, so that its verb selects the
                    ' rewrite below.
                    Dim mcommandsv As Array = DirectCast(r_CommandsInfo.GetValue(Me.m_st), Array)
                    icommandv = mcommandsv.GetValue(mindex)
                    param = CStr(r_CommandInfo.GetValue(icommandv))
                    cmdflags = CType(r_FlagsInfo.GetValue(icommandv), PipelineEntryFlags)

                    Dim pline As String = param
                    Dim spaceindex As Integer

                    ' The stored command text ends with CRLF, which is removed before splitting it
                    ' into verb and parameter.
                    pline = pline.Substring(0, pline.Length - 2)
                    spaceindex = pline.IndexOf(" "c)
                    If spaceindex >= 0 Then
                        param = pline.Substring(0, spaceindex)
                        parav = pline.Substring(spaceindex + 1)
                    Else
                        param = pline
                        parav = Nothing
                    End If

                    Select Case param.ToUpperInvariant()
                        ' On a 5xx reply, the framework sees "200 OK" instead and UTF-8 is marked
                        ' negotiated. A 2xx reply also marks it. Any other first digit leaves the
                        ' state unchanged.
                        Case XOPTSUTF8ON
                            If Me.m_rescodestr.Chars(0) = "5"c Then
                                lines = New String() {"200 OK" & vbCrLf}
                                Me.m_utf8negotiated = True
                                Me.m_c.Utf8Negotiated = True
                            ElseIf Me.m_rescodestr.Chars(0) = "2"c Then
                                Me.m_utf8negotiated = True
                                Me.m_c.Utf8Negotiated = True
                            End If

                        ' The raw FEAT lines are kept for LastFeatResponse before any rewrite, and
                        ' a 5xx reply is hidden as "200 OK". On 2xx, unless DontNegotiateUTF8 is
                        ' set, the lines between the first and the last are searched for UTF8.
                        ' Example: for "211-Features:", " UTF8", "211 End", the middle line
                        ' matches and later commands switch to UTF-8.
                        Case XFEAT
                            Me.m_featresponse = lines
                            Me.m_c.FeatResponse = lines
                            If Me.m_rescodestr.Chars(0) = "5"c Then
                                lines = New String() {"200 OK" & vbCrLf}
                            ElseIf Me.m_rescodestr.Chars(0) = "2"c Then
                                If Not Me.m_c.Client.DontNegotiateUTF8 Then
                                    Dim detected As Boolean = False
                                    If lines.Length >= 3 Then
                                        For i = 1 To lines.Length - 2
                                            If lines(i).ToUpperInvariant().IndexOf("UTF8") >= 0 Then
                                                detected = True
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    If detected Then
                                        Me.m_utf8negotiated = True
                                        Me.m_c.Utf8Negotiated = True
                                    End If
                                End If
                            End If

                        ' Every MODE reply reaches the framework as a 200 line, so a server
                        ' rejecting MODE Z does not fail the request. Only a reply beginning "200
                        ' " turns compression on.
                        Case "MODE"
                            If lines(0).StartsWith("200 ") Then
                                Me.m_modezenabled = True
                                Me.m_c.ModeZEnabled = True
                                lines = New String() {"200 DEFLATE ENABLED" & vbCrLf}
                            Else
                                Me.m_modezenabled = False
                                Me.m_c.ModeZEnabled = False
                                lines = New String() {"200 DEFLATE DISABLED" & vbCrLf}
                            End If
                    End Select

                    ' The lines, possibly rewritten, are joined with their own CR LF endings kept,
                    ' ready for DecoderGetChars.
                    Me.m_lastdecst = String.Join("", lines)
                    Return Me.m_lastdecst.Length
                Catch ex As Exception
                    Throw
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Ignores its byte arguments and copies out the text prepared by the preceding
        ''' DecoderGetCharCount, then clears it. It therefore relies on the framework calling the
        ''' two in that order for each chunk. The chars array must have room for the returned count.
        ''' </summary>
        Public Function DecoderGetChars(ByVal bytes As Byte(), ByVal byteIndex As Integer, ByVal byteCount As Integer, ByVal chars As Char(), ByVal charIndex As Integer) As Integer
            SyncLock Me
                Dim copylen As Integer = Me.m_lastdecst.Length
                Me.m_lastdecst.CopyTo(0, chars, charIndex, copylen)
                Me.m_lastdecst = ""
                Return copylen
            End SyncLock
        End Function

        ''' <summary>
        ''' Builds the bytes of one command line: the upper-cased verb, then a space (32) and the
        ''' parameter if there is one, then CR LF (13, 10). The verb and ordinary parameters use
        ''' UTF-8 once negotiated, otherwise ControlConnectionEncoding; credentials always use
        ''' CredentialEncoding.
        ''' </summary>
        Private Sub makesendbuf(ByVal buf As List(Of Byte), ByVal command As String, ByVal param As String, ByVal cledential As Boolean)
            command = command.ToUpperInvariant()
            If Me.m_utf8negotiated Then
                buf.AddRange(Encoding.UTF8.GetBytes(command))
            Else
                buf.AddRange(Me.m_c.Client.ControlConnectionEncoding.GetBytes(command))
            End If
            If param IsNot Nothing Then
                ' A CR inside a parameter is sent as CR NUL, the Telnet escaping that FTP uses, so
                ' it cannot end the command early. getresponselines reverses the same escape in
                ' replies.
                param = param.Replace(vbCr, vbCr & vbNullChar)
                buf.Add(32)
                If cledential Then
                    buf.AddRange(Me.m_c.Client.CredentialEncoding.GetBytes(param))
                Else
                    If Me.m_utf8negotiated Then
                        buf.AddRange(Encoding.UTF8.GetBytes(param))
                    Else
                        buf.AddRange(Me.m_c.Client.ControlConnectionEncoding.GetBytes(param))
                    End If
                End If
            End If
            buf.Add(13)
            buf.Add(10)
        End Sub

        ''' <summary>
        ''' Takes complete lines out of m_buf and returns all lines of one reply once its final line
        ''' has arrived, or Nothing while more bytes are needed. Lines already taken out stay in
        ''' m_decodedlines between calls, so a multi-line reply may arrive spread over several
        ''' chunks.
        ''' </summary>
        Private Function getresponselines() As String()
            Dim i As Integer
            While True
                ' Searches for CR LF; finishing the loop past Count - 2 means no full line is
                ' buffered. With zero or one buffered byte the body never runs, i already exceeds
                ' the limit, and Nothing is returned.
                For i = 0 To Me.m_buf.Count - 2
                    If Me.m_buf(i) = 13 AndAlso Me.m_buf(i + 1) = 10 Then Exit For
                Next
                If i > Me.m_buf.Count - 2 Then Return Nothing
                ' The array holds i + 2 bytes: the line plus its CR LF.
                Dim bufarray As Byte() = New [Byte](i + 1) {}
                Me.m_buf.CopyTo(0, bufarray, 0, i + 2)
                Me.m_buf.RemoveRange(0, i + 2)

                Dim strd As String
                If Me.m_utf8negotiated Then
                    strd = Encoding.UTF8.GetString(bufarray, 0, i + 2)
                Else
                    strd = Me.m_c.Client.ControlConnectionEncoding.GetString(bufarray, 0, i + 2)
                End If
                strd = strd.Replace(vbCr & vbNullChar, vbCr)
                Me.m_decodedlines.Add(strd)

                ' The first line fixes the reply code: it must be at least six characters and
                ' start with three digits. A hyphen after the code means more lines follow, a
                ' space ends a one-line reply, and anything else is an error. Example: "230 Logged
                ' in" completes at once, while "211-Features:" keeps reading.
                If Me.m_decodedlines.Count = 1 Then
                    If strd.Length < 6 OrElse Not Char.IsNumber(strd.Chars(0)) OrElse Not Char.IsNumber(strd.Chars(1)) OrElse Not Char.IsNumber(strd.Chars(2)) Then
                        Throw New ApplicationException("FTP Command Parse Error 1")
                    End If
                    Me.m_rescodestr = strd.Substring(0, 3)
                    If Me.m_decodedlines(0).Chars(3) = "-"c Then Continue While
                    If Me.m_decodedlines(0).Chars(3) = " "c Then
                    Else
                        Throw New ApplicationException("FTP Command Parse Error 2")
                    End If
                Else
                    ' Inside a multi-line reply, only a line starting with the same code followed
                    ' by a space closes it. Other lines are kept and reading continues, including
                    ' short ones and ones beginning with a different code.
                    If strd.Length < 6 OrElse strd.Substring(0, 3) <> Me.m_rescodestr OrElse strd.Chars(3) <> " "c Then Continue While
                End If

                Exit While
            End While

            ' The collected lines are handed back and the list is reset for the next reply.
            Dim result As String() = Me.m_decodedlines.ToArray()
            Me.m_decodedlines.Clear()
            Return result
        End Function

        ''' <summary>
        ''' The array-based Encoding members are not used by the framework calls handled here and
        ''' throw if called.
        ''' </summary>
        Public Overloads Overrides Function GetByteCount(ByVal chars As Char(), ByVal index As Integer, ByVal count As Integer) As Integer
            Throw New NotImplementedException()
        End Function

        Public Overloads Overrides Function GetBytes(ByVal chars As Char(), ByVal charIndex As Integer, ByVal charCount As Integer, ByVal bytes As Byte(), ByVal byteIndex As Integer) As Integer
            Throw New NotImplementedException()
        End Function

        Public Overloads Overrides Function GetCharCount(ByVal bytes As Byte(), ByVal index As Integer, ByVal count As Integer) As Integer
            Throw New NotImplementedException()
        End Function

        Public Overloads Overrides Function GetChars(ByVal bytes As Byte(), ByVal byteIndex As Integer, ByVal byteCount As Integer, ByVal chars As Char(), ByVal charIndex As Integer) As Integer
            Throw New NotImplementedException()
        End Function

        Public Overloads Overrides Function GetMaxByteCount(ByVal charCount As Integer) As Integer
            Throw New NotImplementedException()
        End Function

        Public Overloads Overrides Function GetMaxCharCount(ByVal byteCount As Integer) As Integer
            Throw New NotImplementedException()
        End Function
    End Class

#End Region
    Private Class ConnectionProperty
        Public UtfNegotiated As Boolean = False
        Public ModeZEnabled As Boolean = False
    End Class

    ''' <summary>
    ''' Client name of the form product/major.minor.build, built once in the shared constructor and
    ''' assigned to ClientName by every instance.
    ''' </summary>
    Private Shared pDefClientName As String


    ''' <summary>
    ''' Keeps references to the three most recently created credential objects; adding a fourth
    ''' drops the oldest.
    ''' </summary>
    Private CredentialStock As New Queue(Of ICredentials)()

    Public Proxy As IWebProxy


    ''' <summary>
    ''' Milliseconds, copied to the ReadWriteTimeout of every request.
    ''' </summary>
    Public ReadWriteTimeout As Integer = 10000


    ''' <summary>
    ''' Milliseconds, copied to the Timeout of every request.
    ''' </summary>
    Public ConnectTimeout As Integer = 10000


    ''' <summary>
    ''' Encoding for commands and replies until the server has agreed to UTF-8; after that,
    ''' InjectionFtpEncoding uses UTF-8 instead.
    ''' </summary>
    Public ControlConnectionEncoding As Encoding = Encoding.GetEncoding("utf-8")


    ''' <summary>
    ''' Encoding used to read directory listings from the data connection.
    ''' </summary>
    Public DataConnectionEncoding As Encoding = Encoding.GetEncoding("utf-8")


    ''' <summary>
    ''' Encoding used only for the USER and PASS parameters.
    ''' </summary>
    Public CredentialEncoding As Encoding = Encoding.GetEncoding("utf-8")


    ''' <summary>
    ''' When True, the UTF-8 option command is kept in the login pipeline; when False, only the FEAT
    ''' reply can switch UTF-8 on.
    ''' </summary>
    Public SendOptUtf8On As Boolean = False


    ''' <summary>
    ''' When True, a UTF8 line in the FEAT reply does not switch UTF-8 on.
    ''' </summary>
    Public DontNegotiateUTF8 As Boolean = False


    Public UsePassive As Boolean = True


    ''' <summary>
    ''' When True, MODE Z is requested at login. Streams are wrapped in zlib only if the server then
    ''' answers 200.
    ''' </summary>
    Public UseModeZ As Boolean = True


    ''' <summary>
    ''' Assigned to a request only when it holds at least one certificate.
    ''' </summary>
    Public ClientCertificates As New X509Certificate2Collection()


    ''' <summary>
    ''' Runs once per application domain. It builds pDefClientName and then patches FtpWebRequest's
    ''' private static table of known methods, which every FtpWebRequest in the process consults.
    ''' NLST and LIST gain the DoesNotTakeParameter bit, and a new SITECHMOD entry taking a
    ''' parameter is appended, so that Chmod can use it as Method. The table is rebuilt as a new
    ''' array of the framework's element type and written back.
    ''' </summary>
    Shared Sub New()
        Const WhereAmI As String = "FtpFs.Shared New :: "

        Dim execAssem As Assembly = Assembly.GetExecutingAssembly()
        ' Fails if the assembly lacks an AssemblyProductAttribute. Version.ToString(3) keeps
        ' major.minor.build, e.g. 1.2.3.
        Dim cProduct As String = DirectCast(execAssem.GetCustomAttributes(GetType(AssemblyProductAttribute), False)(0), AssemblyProductAttribute).Product
        Dim cVersion As String = execAssem.GetName().Version.ToString(3)
        pDefClientName = cProduct & "/" & cVersion

        Dim rFTPWebRequestType As Type = GetType(FtpWebRequest)
        Dim rMethodInfoProperty As PropertyInfo = rFTPWebRequestType.GetProperty("MethodInfo", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim rMethodInfoType As Type = rMethodInfoProperty.PropertyType
        Dim rKnownMethodInfoField As FieldInfo = FindField(rMethodInfoType, BindingFlags.Static Or BindingFlags.NonPublic, "KnownMethodInfo", "s_knownMethodInfo")
        Dim rMethodField As FieldInfo = rMethodInfoType.GetField("Method", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim rOperationField As FieldInfo = rMethodInfoType.GetField("Operation", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim rFlagsField As FieldInfo = rMethodInfoType.GetField("Flags", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim rHttpCommandField As FieldInfo = rMethodInfoType.GetField("HttpCommand", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim rMethodInfoNewCon As ConstructorInfo = rMethodInfoType.GetConstructor(BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, New Type() _
        { _
            GetType(String), _
            rOperationField.FieldType, _
            rFlagsField.FieldType, _
            GetType(String) _
        }, _
        Nothing)

        Dim knownMethods As Array = DirectCast(rKnownMethodInfoField.GetValue(Nothing), Array)
        Dim rNewKnownMethods As New List(Of Object)()
        For i As Integer = 0 To knownMethods.Length - 1
            Dim rKnownMethodEntry As Object = knownMethods.GetValue(i)
            Dim rMethodInfoMethod As String = CStr(rMethodField.GetValue(rKnownMethodEntry))
            Dim rMethodInfoFlags As Integer = CInt(rFlagsField.GetValue(rKnownMethodEntry))

            Select Case rMethodInfoMethod
                Case "NLST", "LIST"
                    rMethodInfoFlags = rMethodInfoFlags Or FtpMethodFlags.DoesNotTakeParameter
                    rFlagsField.SetValue(rKnownMethodEntry, rMethodInfoFlags)
            End Select

            rNewKnownMethods.Add(rKnownMethodEntry)
        Next
        ' Constructor arguments: method name, an operation value, the flags, and Nothing for the
        ' HTTP command.
        Dim newSiteCHmod As Object = rMethodInfoNewCon.Invoke(New Object() _
        { _
            XSITECHMOD, _
            2 Or 4, _
            CInt(FtpMethodFlags.TakesParameter), _
            Nothing _
        })
        rNewKnownMethods.Add(newSiteCHmod)

        Dim rNewKnownMethodsArray As Array = Array.CreateInstance(rMethodInfoType, rNewKnownMethods.Count)
        Array.Copy(rNewKnownMethods.ToArray(), rNewKnownMethodsArray, rNewKnownMethodsArray.Length)
        rKnownMethodInfoField.SetValue(Nothing, rNewKnownMethodsArray)
    End Sub

    ''' <summary>
    ''' Returns the first of the named fields that the running framework has: the .NET
    ''' Framework's private name first, then Mono's.
    ''' </summary>
    Private Shared Function FindField(ByVal t As Type, ByVal flags As BindingFlags, ByVal ParamArray names As String()) As FieldInfo
        For Each name As String In names
            Dim f As FieldInfo = t.GetField(name, flags)
            If f IsNot Nothing Then Return f
        Next
        Return Nothing
    End Function

#Region "FtpFs"
    ''' <summary>
    ''' Every instance starts with the shared client name.
    ''' </summary>
    Public Sub New(ByVal setting As FTPConnectionSetting)
        MyBase.New(setting)
        Const WhereAmI As String = "FtpFs.New :: "

        MyBase.ClientName = pDefClientName
    End Sub


    ''' <summary>
    ''' Closes this instance's connection group on each service point CreateRequest has used, then
    ''' forgets them. The next request therefore registers them again and reapplies the connection
    ''' limit.
    ''' </summary>
    Public Overrides Sub ResetConnection()
        Const WhereAmI As String = "FtpFs.ResetConnection :: "

        For Each rServicePoint As ServicePoint In Me.pServicePointList
            rServicePoint.CloseConnectionGroup(Me.GroupName)
        Next
        Me.pServicePointList.Clear()
    End Sub


    ''' <summary>
    ''' Returns a fixed FsAbility value for this file system.
    ''' </summary>
    Public Overrides ReadOnly Property Ability() As FsAbility
        Get
            Const WhereAmI As String = "FtpFs.Ability :: "

            Return CType(1119, FsAbility)
        End Get
    End Property

    ''' <summary>
    ''' Secure only when the last request was ftps. A recorded certificate policy error
    ''' downgrades it to Warning.
    ''' </summary>
    Public Overrides ReadOnly Property LastSecureType() As SecureType
        Get
            Const WhereAmI As String = "FtpFs.LastSecureType :: "

            If Me.pLastUri IsNot Nothing AndAlso Me.pLastUri.Scheme = FtpsUriParser.Scheme Then
                If Me.ConnectionSetting.LastCertError = SslPolicyErrors.None Then
                    Return SecureType.Secure
                Else
                    Return SecureType.Warning
                End If
            End If
            Return SecureType.None
        End Get
    End Property

    ''' <summary>
    ''' FEAT reply lines copied from the last successful request's credential by GetResponse.
    ''' Nothing until a FEAT reply has been decoded on a connection.
    ''' </summary>
    Public ReadOnly Property LastFeatResponse() As String()
        Get
            Return Me.pLastFEAT
        End Get
    End Property

    ''' <summary>
    ''' Like ModeZEnabled, reflects the state copied by the last successful GetResponse.
    ''' </summary>
    Public ReadOnly Property Utf8Negotiated() As Boolean
        Get
            Return Me.pUtf8Negotiated
        End Get
    End Property

    Public ReadOnly Property ModeZEnabled() As Boolean
        Get
            Return Me.pModeZEnabled
        End Get
    End Property
#End Region


    ''' <summary>
    ''' The root is not listed by any parent, so its info is built here: a collection of size 0 with
    ''' no timestamp and every Can flag cleared.
    ''' </summary>
    Private Function GetRootInfo(ByVal u As Uri) As ResourceInfo
        Const WhereAmI As String = "FtpFs.GetRootInfo :: "

        Dim IRoot As ResourceInfo

        IRoot = New ResourceInfo(New ResourceId(u, Me), True, 0, Nothing)
        IRoot.CanCopy = False
        IRoot.CanDelete = False
        IRoot.CanMove = False
        IRoot.CanRename = False
        IRoot.CanSetInfo = False

        Return IRoot
    End Function

    Public Overrides Function GetInfo(ByVal targeturi As Uri) As ResourceInfo
        Const WhereAmI As String = "FtpFs.GetInfo(targeturi) :: "

        CheckUri(targeturi)

        If UriUtil.IsRoot(targeturi) Then
            Return Me.GetRootInfo(targeturi)
        End If

        Dim puri As Uri = UriUtil.GetParent(targeturi)
        Dim entries As ResourceInfo() = Me.InnerGetEntries(puri).ToArray()

        Dim notrailuri As Uri = UriUtil.RemoveLastSlash(targeturi)
        Dim trailedpuri As Uri = UriUtil.AddLastSlash(targeturi)
        For i As Integer = 0 To entries.Length - 1
            If UriUtil.UriEquals(notrailuri, entries(i).Id.Uri, Me.IsCaseSensitiveFs) Then
                Return entries(i)
            End If
            If UriUtil.UriEquals(trailedpuri, entries(i).Id.Uri, Me.IsCaseSensitiveFs) Then
                Return entries(i)
            End If
        Next

        Throw New RemoteResourceNotFoundException(targeturi)
    End Function

    ''' <summary>
    ''' Same search as the Uri overload, without CheckUri here; InnerGetEntries validates the parent
    ''' Uri.
    ''' </summary>
    Public Overrides Function GetInfo(ByVal id As ResourceId) As ResourceInfo
        Const WhereAmI As String = "FtpFs.GetInfo(id) :: "

        If UriUtil.IsRoot(id.Uri) Then
            Return Me.GetRootInfo(id.Uri)
        End If

        Dim puri As Uri = UriUtil.GetParent(id.Uri)
        Dim entries As ResourceInfo() = Me.InnerGetEntries(puri).ToArray()

        Dim notrailuri As Uri = UriUtil.RemoveLastSlash(id.Uri)
        Dim trailedpuri As Uri = UriUtil.AddLastSlash(id.Uri)
        For i As Integer = 0 To entries.Length - 1
            If UriUtil.UriEquals(notrailuri, entries(i).Id.Uri, Me.IsCaseSensitiveFs) Then
                Return entries(i)
            End If
            If UriUtil.UriEquals(trailedpuri, entries(i).Id.Uri, Me.IsCaseSensitiveFs) Then
                Return entries(i)
            End If
        Next

        Throw New RemoteResourceNotFoundException(id.Uri)
    End Function

    ''' <summary>
    ''' Lists parentid through GetEntries and matches the combined name with and without a trailing
    ''' slash.
    ''' </summary>
    Public Overrides Function GetInfo(ByVal parentid As ResourceId, ByVal name As String) As ResourceInfo
        Const WhereAmI As String = "FtpFs.GetInfo(parentid, name) :: "

        Dim entries As ResourceInfo() = Me.GetEntries(parentid)

        Dim combineduri As Uri = UriUtil.CombineName(parentid.Uri, name)
        Dim trailedcurl As Uri = UriUtil.AddLastSlash(combineduri)
        For i As Integer = 0 To entries.Length - 1
            If UriUtil.UriEquals(combineduri, entries(i).Id.Uri, Me.IsCaseSensitiveFs) Then
                Return entries(i)
            End If
            If UriUtil.UriEquals(trailedcurl, entries(i).Id.Uri, Me.IsCaseSensitiveFs) Then
                Return entries(i)
            End If
        Next

        Throw New RemoteResourceNotFoundException(combineduri)
    End Function

    Public Overrides Function GetEntries(ByVal id As ResourceId) As ResourceInfo()
        Const WhereAmI As String = "FtpFs.GetEntries :: "

        Return Me.InnerGetEntries(id.Uri).ToArray()
    End Function

    ''' <summary>
    ''' Sends LIST (ListDirectoryDetails) for target and parses the reply into entries under the
    ''' slash-terminated target. When fortest is True it also reads the TLS protocol name into ret
    ''' for TestConnection.
    ''' </summary>
    Private Function InnerGetEntries(ByVal target As Uri, Optional ByVal fortest As Boolean = False, Optional ByRef ret As String = "") As List(Of ResourceInfo)
        Const WhereAmI As String = "FtpFs.InnerGetEntries :: "

        CheckUri(target)

        Dim targeturi As Uri = target
        Dim refreshcount As Integer = 0

        Dim request As FtpWebRequest
        Dim st As Stream
        Dim result As List(Of ResourceInfo)
        Do
            Try
                request = Me.CreateRequest(targeturi)
                request.Method = WebRequestMethods.Ftp.ListDirectoryDetails

                Using response As FtpWebResponse = Me.GetResponse(request, True)
                    st = response.GetResponseStream()
                    If Not Me.CheckStatus(response) Then Throw New SimpleWebException("Unassumed " & request.Method & " response" & vbCrLf & "Status: " & CStr(CInt((response.StatusCode))), Nothing, WebExceptionStatus.ProtocolError, response)
                    ' From here on, target is the slash-terminated directory Uri used both to
                    ' build entry Uris and in the not-found exception below.
                    target = UriUtil.AddLastSlash(target)

                    ' GetResponse has just refreshed pModeZEnabled for this request, so the
                    ' listing is inflated only when the server accepted MODE Z.
                    If Me.pModeZEnabled Then st = New ZlibStream(st, CompressionMode.Decompress)

                    ' Walks private fields from the request to its connection, then the
                    ' connection's network stream, then that stream's TLS stream, and reads
                    ' SslProtocol upper-cased (e.g. TLS12). A missing field leaves ret empty; a
                    ' missing connection object throws.
                    If fortest Then
                        Dim secureType As String = ""
                        Dim frf As FieldInfo = FindField(GetType(FtpWebRequest), BindingFlags.Instance Or BindingFlags.NonPublic, "m_Connection", "_connection")
                        If frf IsNot Nothing Then
                            Dim frv As Object = frf.GetValue(request)
                            If frv Is Nothing Then Throw New Exception("m_Connection")

                            If frv.GetType() Is Nothing Then Throw New Exception("m_Connection 1")
                            If frv.GetType().BaseType Is Nothing Then Throw New Exception("m_Connection 2")
                            Dim nsf As FieldInfo = FindField(frv.GetType().BaseType.BaseType, BindingFlags.Instance Or BindingFlags.NonPublic, "m_NetworkStream", "_networkStream")
                            If nsf IsNot Nothing Then
                                Dim nsv As Object = nsf.GetValue(frv)
                                Dim wsf As FieldInfo = FindField(nsv.GetType(), BindingFlags.Instance Or BindingFlags.NonPublic, "m_Worker", "_sslStream")
                                If wsf IsNot Nothing Then
                                    Dim wsv As Object = wsf.GetValue(nsv)
                                    Dim spep As PropertyInfo = wsv.GetType().GetProperty("SslProtocol", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
                                    If spep IsNot Nothing Then
                                        Dim spev As Object = spep.GetValue(wsv, Nothing)
                                        secureType = spev.ToString().ToUpperInvariant()
                                    End If
                                End If
                            End If
                        End If
                        ret = secureType
                    End If

                    Dim body As String = Me.GetResponseBody(st)
                    result = Me.ParseLISTResponse(body, target)
                End Using

                Exit Do
            Catch ex As SimpleWebException
                ' Retry policy shared by the request methods of this class: KeepAliveFailure is
                ' retried without limit, NotLoggedIn becomes UnauthorizedException, and
                ' FileUnavailable becomes RemoteResourceNotFoundException. Here, DataAlreadyOpen
                ' also closes the connection group and retries once. The second occurrence
                ' (refreshcount 2) is rethrown.
                If ex.Status = WebExceptionStatus.KeepAliveFailure Then
                    Continue Do
                ElseIf ex.StatusCode = CInt(FtpStatusCode.NotLoggedIn) Then
                    Throw New UnauthorizedException(ex)
                ElseIf ex.StatusCode = CInt(FtpStatusCode.ActionNotTakenFileUnavailable) Then
                    Throw New RemoteResourceNotFoundException(target, ex)
                ElseIf ex.StatusCode = CInt(FtpStatusCode.DataAlreadyOpen) Then
                    ServicePointManager.FindServicePoint(target).CloseConnectionGroup(Me.GroupName)
                    refreshcount += 1
                    If refreshcount < 2 Then Continue Do
                End If
                Throw
            End Try
        Loop

        Return result
    End Function

    ''' <summary>
    ''' Lists target once and returns the TLS protocol name read from the connection, or an empty
    ''' string when it cannot be read.
    ''' </summary>
    Friend Function TestConnection(ByVal target As Uri) As String
        Const WhereAmI As String = "FtpFs.TestConnection :: "

        Dim secureType As String = ""
        Me.InnerGetEntries(target, True, secureType)

        Return secureType
    End Function

    ''' <summary>
    ''' Sends MKD for parent/name and accepts only reply 257 (PathnameCreated). The returned id
    ''' keeps the trailing slash.
    ''' </summary>
    Public Overrides Function CreateCollection(ByVal parentid As ResourceId, ByVal name As String) As ReturnedInfo
        Const WhereAmI As String = "FtpFs.CreateCollection :: "

        Dim targeturi As Uri = UriUtil.AddLastSlash(UriUtil.CombineName(parentid.Uri, name))

        Dim request As FtpWebRequest
        Do
            Try
                request = Me.CreateRequest(targeturi)
                request.Method = WebRequestMethods.Ftp.MakeDirectory

                Using response As FtpWebResponse = Me.GetResponse(request, True)
                    If response.StatusCode <> FtpStatusCode.PathnameCreated Then Throw New SimpleWebException("Unassumed " & request.Method & " response" & vbCrLf & "Status: " & CStr(CInt((response.StatusCode))), Nothing, WebExceptionStatus.ProtocolError, response)
                End Using

                Exit Do
            Catch ex As SimpleWebException
                If ex.Status = WebExceptionStatus.KeepAliveFailure Then
                    Continue Do
                ElseIf ex.StatusCode = CInt(FtpStatusCode.NotLoggedIn) Then
                    Throw New UnauthorizedException(ex)
                ElseIf ex.StatusCode = CInt(FtpStatusCode.ActionNotTakenFileUnavailable) Then
                    Throw New RemoteResourceNotFoundException(targeturi, ex)
                End If
                Throw
            End Try
        Loop

        Return New ResourceId(targeturi, Me)
    End Function

    Public Overrides Sub Delete(ByVal id As ResourceId)
        Const WhereAmI As String = "FtpFs.Delete :: "

        ' Collections are emptied depth-first through GetEntries before RMD. If the first command
        ' reports not found, the other command is tried, which covers an id whose IsCollection
        ' does not match the server. If that also fails, the original not-found exception is
        ' rethrown.
        If id.IsCollection Then
            For Each child As ResourceInfo In Me.GetEntries(id)
                Me.Delete(child.Id)
            Next
            Try
                Me.InnerRMD(id.Uri)
            Catch ex As RemoteResourceNotFoundException
                Try
                    Me.InnerDELE(id.Uri)
                Catch
                    Throw ex
                End Try
            End Try
        Else
            Try
                Me.InnerDELE(id.Uri)
            Catch ex As RemoteResourceNotFoundException
                Try
                    Me.InnerRMD(id.Uri)
                Catch
                    Throw ex
                End Try
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Accepts only reply 250 (FileActionOK).
    ''' </summary>
    Private Sub InnerDELE(ByVal target As Uri)
        Const WhereAmI As String = "FtpFs.InnerDELE :: "

        CheckUri(target)

        Dim targeturi As Uri = target

        Dim request As FtpWebRequest
        Do
            Try
                request = Me.CreateRequest(targeturi)
                request.Method = WebRequestMethods.Ftp.DeleteFile

                Using response As FtpWebResponse = Me.GetResponse(request, True)
                    If response.StatusCode <> FtpStatusCode.FileActionOK Then Throw New SimpleWebException("Unassumed " & request.Method & " response" & vbCrLf & "Status: " & CStr(CInt((response.StatusCode))), Nothing, WebExceptionStatus.ProtocolError, response)
                End Using

                Exit Do
            Catch ex As SimpleWebException
                If ex.Status = WebExceptionStatus.KeepAliveFailure Then
                    Continue Do
                ElseIf ex.StatusCode = CInt(FtpStatusCode.NotLoggedIn) Then
                    Throw New UnauthorizedException(ex)
                ElseIf ex.StatusCode = CInt(FtpStatusCode.ActionNotTakenFileUnavailable) Then
                    Throw New RemoteResourceNotFoundException(target, ex)
                End If
                Throw
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Accepts only reply 250 (FileActionOK), the same as InnerDELE.
    ''' </summary>
    Private Sub InnerRMD(ByVal target As Uri)
        Const WhereAmI As String = "FtpFs.InnerRMD :: "

        CheckUri(target)

        Dim targeturi As Uri = target

        Dim request As FtpWebRequest
        Do
            Try
                request = Me.CreateRequest(targeturi)
                request.Method = WebRequestMethods.Ftp.RemoveDirectory

                Using response As FtpWebResponse = Me.GetResponse(request, True)
                    If response.StatusCode <> FtpStatusCode.FileActionOK Then Throw New SimpleWebException("Unassumed " & request.Method & " response" & vbCrLf & "Status: " & CStr(CInt((response.StatusCode))), Nothing, WebExceptionStatus.ProtocolError, response)
                End Using

                Exit Do
            Catch ex As SimpleWebException
                If ex.Status = WebExceptionStatus.KeepAliveFailure Then
                    Continue Do
                ElseIf ex.StatusCode = CInt(FtpStatusCode.NotLoggedIn) Then
                    Throw New UnauthorizedException(ex)
                ElseIf ex.StatusCode = CInt(FtpStatusCode.ActionNotTakenFileUnavailable) Then
                    Throw New RemoteResourceNotFoundException(target, ex)
                End If
                Throw
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Renames with RNFR/RNTO (WebRequestMethods.Ftp.Rename), so source and destination are on the
    ''' same server.
    ''' </summary>
    Public Overrides Function Move(ByVal id As ResourceId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As ReturnedInfo
        Const WhereAmI As String = "FtpFs.Move :: "

        Dim sourceuri As Uri = id.Uri
        ' Missing parts default to the source's own parent and last name, so passing only a new
        ' name renames in place.
        If newparentid Is Nothing Then newparentid = New ResourceId(UriUtil.GetParent(sourceuri), Me)
        If newname Is Nothing Then newname = UriUtil.GetLastName(sourceuri)
        Dim destinationuri As Uri = UriUtil.CombineName(newparentid.Uri, newname)
        ' A slash-terminated source gives a slash-terminated destination.
        If UriUtil.EndWithSlash(sourceuri) Then destinationuri = UriUtil.AddLastSlash(destinationuri)

redoDowebrequest:
        ' Without overwrite, an existing destination raises DestinationAlreadyExistsException.
        ' Only the not-found outcome is swallowed, so the Throw inside the Try propagates.
        If Not overwrite Then
            Try
                Me.GetInfo(newparentid, newname)
                Throw New DestinationAlreadyExistsException(destinationuri)
            Catch ex As RemoteResourceNotFoundException
            End Try
        End If

        Dim request As FtpWebRequest
        Do
            Try
                request = Me.CreateRequest(UriUtil.RemoveLastSlash(sourceuri))
                request.Method = WebRequestMethods.Ftp.Rename
                request.RenameTo = "/" & UriUtil.RemoveLastSlash(destinationuri).GetComponents(UriComponents.Path, UriFormat.Unescaped)

                Using response As FtpWebResponse = Me.GetResponse(request, True)
                    If Not Me.CheckStatus(response) Then Throw New SimpleWebException("Unassumed " & request.Method & " response" & vbCrLf & "Status: " & CStr(CInt((response.StatusCode))), Nothing, WebExceptionStatus.ProtocolError, response)
                End Using

                Exit Do
            Catch ex As SimpleWebException
                If ex.Status = WebExceptionStatus.KeepAliveFailure Then
                    Continue Do
                ElseIf ex.StatusCode = CInt(FtpStatusCode.NotLoggedIn) Then
                    Throw New UnauthorizedException(ex)
                ElseIf overwrite Then
                    Me.GetInfo(id)
                    Try
                        Dim destinfo As ResourceInfo = Me.GetInfo(newparentid, newname)
                        Me.Delete(destinfo.Id)
                    Catch
                    End Try
                    overwrite = False
                    GoTo redoDowebrequest
                End If
                Throw
            End Try
        Loop

        Return New ResourceId(destinationuri, Me)
    End Function

    Public Overrides Function Copy(ByVal id As ResourceId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As ReturnedInfo
        Const WhereAmI As String = "FtpFs.Copy :: "

        Throw New NotSupportedException()
    End Function

    Public Overrides Function SetResourceInfo(ByVal info As ResourceInfo, ByVal original As ResourceInfo) As ReturnedInfo
        Const WhereAmI As String = "FtpFs.SetResourceInfo :: "

        Throw New NotImplementedException()
    End Function

    Public Overrides Function SetProperties(ByVal id As ResourceId, ByVal prop As ResourceProperties) As ReturnedInfo
        Const WhereAmI As String = "FtpFs.Setproperties :: "

        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Validates the Uri and opens the whole file from offset 0.
    ''' </summary>
    Public Overrides Function OpenRead(ByVal targeturi As Uri) As Stream
        Const WhereAmI As String = "FtpFs.OpenRead(targeturi) :: "

        CheckUri(targeturi)

        Return Me.InnerOpenRead(targeturi, 0, -1)
    End Function

    Public Overrides Function OpenRead(ByVal id As ResourceId, ByRef start As Long, ByRef length As Long) As Stream
        Const WhereAmI As String = "FtpFs.OpenRead(id,start,length) :: "

        Return Me.InnerOpenRead(id.Uri, start, length)
    End Function

    ''' <summary>
    ''' Starts RETR and returns the data stream, leaving the response open for the stream's
    ''' lifetime. start must be zero or more and length non-zero. The request always covers the
    ''' whole file, so start and length are set to 0 and -1, telling the caller that the stream
    ''' begins at offset 0 and runs to the end.
    ''' </summary>
    Private Function InnerOpenRead(ByVal target As Uri, ByRef start As Long, ByRef length As Long) As Stream
        Const WhereAmI As String = "FtpFs.InnerOpenRead :: "

        If start < 0 Then Throw New ArgumentOutOfRangeException("start")
        If length = 0 Then Throw New ArgumentOutOfRangeException("length")

        Dim targeturi As Uri = target

        Dim request As FtpWebRequest
        Dim response As FtpWebResponse
        Dim st As Stream
        Do
            Try
                request = Me.CreateRequest(targeturi)
                request.Method = WebRequestMethods.Ftp.DownloadFile

                response = Me.GetResponse(request, True)
                st = response.GetResponseStream()

                Exit Do
            Catch ex As SimpleWebException
                If ex.Status = WebExceptionStatus.KeepAliveFailure Then
                    Continue Do
                ElseIf ex.StatusCode = CInt(FtpStatusCode.NotLoggedIn) Then
                    Throw New UnauthorizedException(ex)
                ElseIf ex.StatusCode = CInt(FtpStatusCode.ActionNotTakenFileUnavailable) Then
                    Throw New RemoteResourceNotFoundException(target, ex)
                End If
                Throw
            End Try
        Loop

        ' Only 125, 150, 226 or 250 are accepted; otherwise the response is closed before
        ' throwing.
        If Not Me.CheckStatus(response) Then
            response.Close()
            Throw New SimpleWebException("Unassumed " & request.Method & " response" & vbCrLf & "Status: " & CStr(CInt((response.StatusCode))), Nothing, WebExceptionStatus.ProtocolError, response)
        End If

        ' pModeZEnabled was refreshed by this request's GetResponse, so the decompressor matches
        ' what the server agreed to.
        If Me.pModeZEnabled Then st = New ZlibStream(st, CompressionMode.Decompress)

        Dim realstart As Long = 0
        Dim reallength As Long = -1
        Dim rangelength As Long = -1

        start = 0
        length = -1

        Return st
    End Function

    Public Overrides Function OpenWrite(ByVal parentid As ResourceId, ByVal name As String, ByVal length As Long, ByVal prop As ResourceProperties) As Stream
        Const WhereAmI As String = "FtpFs.OpenWrite :: "

        Return Me.InnerOpenWrite(UriUtil.CombineName(parentid.Uri, name), length)
    End Function

    Public Overrides Function OpenWriteOver(ByVal id As ResourceId, ByVal length As Long) As Stream
        Const WhereAmI As String = "FtpFs.OpenWriteOver :: "

        Return Me.InnerOpenWrite(id.Uri, length)
    End Function

    ''' <summary>
    ''' Starts STOR and returns a chain of streams: the request stream, a ZlibStream compressor when
    ''' MODE Z is on, a PartialStream bounded by length, and an outer CloseNotifyStream. The
    ''' server's final reply is read not here but in WriteStream_Closed when the caller closes the
    ''' stream.
    ''' </summary>
    Private Function InnerOpenWrite(ByVal target As Uri, ByVal length As Long) As Stream
        Const WhereAmI As String = "FtpFs.InnerOpenWrite :: "

        Dim targeturi As Uri = target

        Dim request As FtpWebRequest = Nothing
        Dim st As Stream = Nothing
        Do
            Try
                request = Me.CreateRequest(targeturi)
                request.Method = WebRequestMethods.Ftp.UploadFile

                ' GetRequestStream starts the upload and opens the data channel; its failures use
                ' the same mapping as the other operations.
                st = Me.GetRequestStream(request)

                Exit Do
            Catch ex As SimpleWebException
                If ex.Status = WebExceptionStatus.KeepAliveFailure Then
                    Continue Do
                ElseIf ex.StatusCode = CInt(FtpStatusCode.NotLoggedIn) Then
                    Throw New UnauthorizedException(ex)
                ElseIf ex.StatusCode = CInt(FtpStatusCode.ActionNotTakenFileUnavailable) Then
                    Throw New RemoteResourceNotFoundException(target, ex)
                End If
                Throw
            End Try
        Loop

        ' pModeZEnabled here is the value copied by the most recent GetResponse, because
        ' GetRequestStream does not refresh it.
        If Me.pModeZEnabled Then st = New ZlibStream(st, CompressionMode.Compress)

        Dim stt As Stream = Nothing
        ' If wrapping fails, the data stream is closed before rethrowing.
        Try
            stt = New CloseNotifyStream(New PartialStream(st, length))
            AddHandler CType(stt, CloseNotifyStream).CloseEvent, AddressOf Me.WriteStream_Closed
        Catch ex As Exception
            If st IsNot Nothing Then st.Close()
            Throw
        End Try
        ' Tag carries the request and the target Uri. WriteStream_Closed needs the request to read
        ' the final reply, and CloseWrite needs the Uri.
        CType(stt, CloseNotifyStream).Tag = New Object() _
        { _
            request, _
            target _
        }

        Return stt
    End Function

    Public Overrides Function OpenWriteResume(ByVal id As ResourceId, ByRef start As Long, ByRef length As Long) As Stream
        Const WhereAmI As String = "FtpFs.OpenWriteResume :: "

        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Closes the upload stream first, which ends the transfer and triggers WriteStream_Closed. The
    ''' id is then built from the target Uri kept in the Tag. The stream must be one returned by
    ''' OpenWrite or OpenWriteOver.
    ''' </summary>
    Public Overrides Function CloseWrite(ByVal st As Stream) As ReturnedInfo
        Const WhereAmI As String = "FtpFs.CloseWrite :: "

        st.Close()

        Dim inner As PartialStream = TryCast(st, PartialStream)
        Dim targeturi As Uri
        If inner IsNot Nothing Then
            targeturi = CType(CType(inner.Tag, Object())(1), Uri)
        Else
            Dim outter As CloseNotifyStream = CType(st, CloseNotifyStream)
            targeturi = CType(CType(outter.Tag, Object())(1), Uri)
        End If

        Return New ResourceId(targeturi, Me)
    End Function

    Public Overrides Function GetLock(ByVal id As ResourceId, ByVal owner As String, ByVal timeoutseconds As Integer, ByVal scope As LockScope) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub ReleaseLock(ByVal id As ResourceId, ByVal locktoken As String)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Accepts only absolute ftp or ftps Uris without a fragment or user info; credentials come
    ''' from UserName and Password instead.
    ''' </summary>
    Private Shared Sub CheckUri(ByVal target As Uri)
        Const WhereAmI As String = "FtpFs.CheckUri :: "

        If Not target.IsAbsoluteUri Then Throw New CannotProcessRequest(target, "Target URI is not absolute.")
        If target.Fragment.Length > 0 Then Throw New CannotProcessRequest(target, "Target URI cannot contain fragment.")
        If target.UserInfo.Length > 0 Then Throw New CannotProcessRequest(target, "Target URI cannot contain userinfo.")

        If target.Scheme <> Uri.UriSchemeFtp AndAlso target.Scheme <> FtpsUriParser.Scheme Then Throw New CannotProcessRequest(target, "Scheme of target Uri is not supported.")
    End Sub

    Private Shared Sub CheckSameHost(ByVal source As Uri, ByVal destination As Uri)
        Const WhereAmI As String = "FtpFs.CheckSameHost :: "

        If UriUtil.GetAuthority(source) <> UriUtil.GetAuthority(destination) Then Throw New CannotProcessRequest(source, "Hosts of Source URI and Destination URI are not same.")
    End Sub


    ''' <summary>
    ''' Success codes for data transfers: 125 DataAlreadyOpen, 150 OpeningData, 226 ClosingData and
    ''' 250 FileActionOK.
    ''' </summary>
    Private Function CheckStatus(ByVal res As FtpWebResponse) As Boolean
        Const WhereAmI As String = "FtpFs.CheckStatus :: "

        If res.StatusCode = FtpStatusCode.DataAlreadyOpen Then Return True
        If res.StatusCode = FtpStatusCode.OpeningData Then Return True
        If res.StatusCode = FtpStatusCode.ClosingData Then Return True
        If res.StatusCode = FtpStatusCode.FileActionOK Then Return True

        Return False
    End Function


    ''' <summary>
    ''' Service points used by CreateRequest, kept so that ResetConnection can close their
    ''' connection groups.
    ''' </summary>
    Private pServicePointList As New List(Of ServicePoint)()

    ''' <summary>
    ''' The caller's Uri of the most recent request, possibly ftps, read by LastSecureType.
    ''' </summary>
    Private pLastUri As Uri

    ''' <summary>
    ''' Builds a configured FtpWebRequest for target. Each network operation goes through here, so
    ''' the injection credential, timeouts, TLS choice and certificate validation apply uniformly.
    ''' </summary>
    Private Function CreateRequest(ByVal target As Uri) As FtpWebRequest
        Const WhereAmI As String = "FtpFs.CreateRequest :: "
        Dim useSsl As Boolean = False

        ' Each service point is limited to one connection the first time this instance sees it.
        Dim rsp As ServicePoint = ServicePointManager.FindServicePoint(target)
        If Not Me.pServicePointList.Contains(rsp) Then
            Me.pServicePointList.Add(rsp)
            rsp.ConnectionLimit = 1
        End If

        Dim ubuilder As New UriBuilder(target)
        ' The path becomes "/%2F" plus the path without its leading slash, e.g. /dir/f.txt becomes
        ' /%2Fdir/f.txt. The escaped slash makes the server path absolute rather than relative to
        ' the login directory.
        ubuilder.Path = "/%2F" & target.AbsolutePath.Substring(1)
        ' ftps is mapped to the ftp scheme that FtpWebRequest accepts, with EnableSsl set below.
        If ubuilder.Scheme = FtpsUriParser.Scheme Then
            ubuilder.Scheme = Uri.UriSchemeFtp
            useSsl = True
        End If

        Dim request As FtpWebRequest = CType(WebRequest.Create(ubuilder.Uri), FtpWebRequest)

        Dim rusername As String = String.Empty
        Dim rpassword As String = String.Empty
        ' An empty UserName means an anonymous login whose password is product@version from the
        ' assembly attributes.
        If UserName.Length > 0 Then
            rusername = UserName
            rpassword = Password
        Else
            Dim execAssem As Assembly = Assembly.GetExecutingAssembly()
            Dim cProduct As String = DirectCast(execAssem.GetCustomAttributes(GetType(AssemblyProductAttribute), False)(0), AssemblyProductAttribute).Product
            Dim cVersion As String = execAssem.GetName().Version.ToString(3)
            rusername = "anonymous"
            rpassword = cProduct & "@" & cVersion
        End If

        ' Wrapping the credential lets GetCredential install InjectionFtpEncoding on whichever
        ' connection this request uses.
        request.Credentials = New InjectionCredential(New NetworkCredential(rusername, rpassword), request, Me)

        Me.CredentialStock.Enqueue(request.Credentials)
        If Me.CredentialStock.Count > 3 Then
            Me.CredentialStock.Dequeue()
        End If

        request.ConnectionGroupName = Me.GroupName

        request.KeepAlive = False
        If Me.ClientCertificates.Count > 0 Then
            request.ClientCertificates = Me.ClientCertificates
        End If
        request.Proxy = Me.Proxy
        request.ReadWriteTimeout = Me.ReadWriteTimeout
        request.Timeout = Me.ConnectTimeout
        request.UseBinary = True
        request.UsePassive = Me.UsePassive
        request.EnableSsl = useSsl
        ' Resets the recorded certificate error so that LastSecureType and the exception mapping
        ' reflect only this request.
        Me.pLastUri = target
        Me.ConnectionSetting.LastCertError = SslPolicyErrors.None

        ' Registered here and removed by GetResponse, or by GetRequestStream when it fails.
        WebRequestCertificateValidationManager.Register(request, Me.ConnectionSetting)

        Return request
    End Function

    ''' <summary>
    ''' These three fields hold negotiation results copied from the last successful request's
    ''' credential.
    ''' </summary>
    Private pLastFEAT As String()
    Private pUtf8Negotiated As Boolean
    Private pModeZEnabled As Boolean

    ''' <summary>
    ''' Sends the request, waits for its reply and logs the request and the status line;
    ''' notreqstream False skips the request log for uploads already logged by GetRequestStream. A
    ''' WebException is wrapped in SimpleWebException after its response is disposed. An
    ''' AuthenticationException with a recorded certificate error becomes
    ''' RemoteCertificateErrorException. The certificate registration is removed in every case.
    ''' </summary>
    Private Function GetResponse(ByVal request As FtpWebRequest, ByVal notreqstream As Boolean) As FtpWebResponse
        Const WhereAmI As String = "FtpFs.GetResponse :: "

        Dim log As String
        If notreqstream Then
            log = "Request To " + request.RequestUri.Authority
            log += vbCr + vbLf + "> " + request.Method + " " + request.RequestUri.PathAndQuery + " FTP"
            Dim headerKey As String
            For Each headerKey In request.Headers.Keys()
                log += vbCr + vbLf + "> " + headerKey + ": " + request.Headers(headerKey)
            Next
            Me.OnLogMessage(log)
        End If

        Dim response As FtpWebResponse
        Try
            response = CType(request.GetResponse(), FtpWebResponse)
        Catch ex As WebException
            Dim res As WebResponse = ex.Response
            Try
                Dim rftpResException As FtpWebResponse = TryCast(ex.Response, FtpWebResponse)
                log = ""
                If rftpResException IsNot Nothing Then
                    log = "<FTP " + CType(rftpResException.StatusCode, Integer).ToString() + " " + rftpResException.StatusDescription
                End If

                Me.OnLogMessage(log)

                Throw New SimpleWebException(ex)
            Finally
                If res IsNot Nothing Then CType(res, IDisposable).Dispose()
            End Try
        Catch ex As AuthenticationException
            If Me.ConnectionSetting.LastCertError = SslPolicyErrors.None Then Throw
            Throw New RemoteCertificateErrorException(ex, Me.ConnectionSetting.LastCertError)
        Finally
            WebRequestCertificateValidationManager.UnRegister(request)
        End Try

        log = "<FTP " + CType(response.StatusCode, Integer).ToString() + " " + response.StatusDescription
        Me.OnLogMessage(log)

        ' On success only, the FEAT, UTF-8 and MODE Z results are copied, so the stream handling
        ' that follows uses them.
        Dim inj As InjectionCredential = TryCast(request.Credentials, InjectionCredential)
        If inj IsNot Nothing Then
            Me.pLastFEAT = inj.FeatResponse
            Me.pUtf8Negotiated = inj.Utf8Negotiated
            Me.pModeZEnabled = inj.ModeZEnabled
        End If

        Return response
    End Function

    ''' <summary>
    ''' Opens the upload data stream. Unlike GetResponse, it removes the certificate registration
    ''' only on failure, because the upload's final GetResponse in WriteStream_Closed still needs it
    ''' and removes it there.
    ''' </summary>
    Private Function GetRequestStream(ByVal request As FtpWebRequest) As Stream
        Const WhereAmI As String = "FtpFs.GetRequestStream :: "

        Dim log As String = "Request To " + request.RequestUri.Authority
        log += vbCr + vbLf + "> " + request.Method + " " + request.RequestUri.PathAndQuery + " ftp"
        Dim headerKey As String
        For Each headerKey In request.Headers.Keys()
            log += vbCr + vbLf + "> " + headerKey + ": " + request.Headers(headerKey)
        Next
        Me.OnLogMessage(log)

        Dim st As Stream
        Try
            st = request.GetRequestStream()
        Catch ex As WebException
            Dim res As WebResponse = ex.Response
            Try
                Dim rftpResException As FtpWebResponse = TryCast(ex.Response, FtpWebResponse)
                log = ""
                If rftpResException IsNot Nothing Then
                    log = "<FTP " + CType(rftpResException.StatusCode, Integer).ToString() + " " + rftpResException.StatusDescription
                End If

                Me.OnLogMessage(log)

                WebRequestCertificateValidationManager.UnRegister(request)

                Throw New SimpleWebException(ex)
            Finally
                If res IsNot Nothing Then CType(res, IDisposable).Dispose()
            End Try
        Catch ex As AuthenticationException
            WebRequestCertificateValidationManager.UnRegister(request)
            If Me.ConnectionSetting.LastCertError = SslPolicyErrors.None Then Throw
            Throw New RemoteCertificateErrorException(ex, Me.ConnectionSetting.LastCertError)
        Catch ex As Exception
            WebRequestCertificateValidationManager.UnRegister(request)
            Throw ex
        End Try

        Return st
    End Function

    ''' <summary>
    ''' CloseEvent handler for upload streams. It reads the final reply for the request kept in Tag
    ''' and maps failures like the other operations. It also maps TrustFailure to
    ''' RemoteCertificateErrorException when a certificate error was recorded. There is no retry,
    ''' because the data has already been sent.
    ''' </summary>
    Protected Sub WriteStream_Closed(ByVal sender As Object, ByVal e As EventArgs)
        Const WhereAmI As String = "FtpFs.WriteStream_Closed :: "

        Dim outter As CloseNotifyStream = CType(sender, CloseNotifyStream)
        Dim tag As Object() = CType(outter.Tag, Object())
        Dim request As FtpWebRequest = CType(tag(0), FtpWebRequest)
        Dim targeturi As Uri = CType(tag(1), Uri)

        Try
            Using response As FtpWebResponse = Me.GetResponse(request, False)
                If Not Me.CheckStatus(response) Then Throw New SimpleWebException("Unassumed " & request.Method & " response" & vbCrLf & "Status: " & CStr(CInt((response.StatusCode))), Nothing, WebExceptionStatus.ProtocolError, response)
            End Using
        Catch ex As SimpleWebException
            If ex.Status = WebExceptionStatus.TrustFailure Then
                If Me.ConnectionSetting.LastCertError = SslPolicyErrors.None Then Throw
                Throw New RemoteCertificateErrorException(ex, Me.ConnectionSetting.LastCertError)
            ElseIf ex.StatusCode = CInt(FtpStatusCode.NotLoggedIn) Then
                Throw New UnauthorizedException(ex, False)
            ElseIf ex.StatusCode = CInt(FtpStatusCode.ActionNotTakenFileUnavailable) Then
                Throw New RemoteResourceNotFoundException(targeturi, ex)
            End If
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Reads the whole data stream with DataConnectionEncoding; disposing the reader also closes
    ''' st. A WebException raised while reading is wrapped after its response is disposed. Only the
    ''' body's length is logged.
    ''' </summary>
    Private Function GetResponseBody(ByVal st As Stream) As String
        Const WhereAmI As String = "FtpFs.GetResponseBody :: "

        Dim result As String
        Try
            Using sr As New StreamReader(st, Me.DataConnectionEncoding)
                result = sr.ReadToEnd()
            End Using
        Catch ex As WebException
            Using ex.Response
                Throw New SimpleWebException(ex)
            End Using
        End Try

        Me.OnLogMessage("<  [MESSAGEBODY LENGTH:" + result.Length.ToString() + "]")

        Return result
    End Function

    ''' <summary>
    ''' Each line is tried as a DOS listing, then as a Unix listing. Lines matching neither, such as
    ''' "total 12", are skipped, as are the . and .. entries. Directories get a trailing slash in
    ''' their Uri and files none, which the GetInfo searches depend on. Each entry may be copied,
    ''' deleted, moved and renamed but not have its info set.
    ''' </summary>
    Private Function ParseLISTResponse(ByVal message As String, ByVal target As Uri) As List(Of ResourceInfo)
        Const WhereAmI As String = "FtpFs.ParseLISTResponse :: "

        Dim result As New List(Of ResourceInfo)
        Using sr As New StringReader(message)
            Dim line As String
            line = sr.ReadLine()
            While line IsNot Nothing
                Dim Fields As String() = line.Split(New String() {" ", vbTab}, 9, StringSplitOptions.RemoveEmptyEntries)

                Dim fi As FileSimpleInfo = Nothing

                If fi Is Nothing Then TryParseDos(line, fi)

                If fi Is Nothing Then TryParseUnix(line, fi)

                If fi IsNot Nothing Then
                    If fi.Name = ".." Then GoTo nextContinue
                    If fi.Name = "." Then GoTo nextContinue

                    If fi.Name = "." Then fi.Name = UriUtil.GetLastName(target)

                    Dim ciuri As Uri
                    If fi.IsCollection Then
                        ciuri = UriUtil.AddLastSlash(UriUtil.CombineName(target, fi.Name))
                    Else
                        ciuri = UriUtil.RemoveLastSlash(UriUtil.CombineName(target, fi.Name))
                    End If
                    Dim ri As New ResourceInfo(New ResourceId(ciuri, Me), fi.IsCollection, fi.Size, fi.LastModifiedTime)
                    ri.CanCopy = True
                    ri.CanDelete = True
                    ri.CanMove = True
                    ri.CanRename = True
                    ri.CanSetInfo = False
                    ' Permission is stored as an octal string: mode bits 493 become "755", and DOS
                    ' entries store "0".
                    ri.Properties.Add("permission", Convert.ToString(fi.Permission, 8), "", False)
                    result.Add(ri)
                End If
nextContinue:
                line = sr.ReadLine()
            End While
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Parses a DOS-style line: a date as MM-dd-yy, a time, then a size or &lt;DIR&gt;, then the
    ''' name to the end of the line. Any mismatch returns False and leaves ri untouched; exceptions
    ''' from short or malformed lines are also caught as False. Permission is always 0.
    ''' </summary>
    Private Function TryParseDos(ByVal line As String, ByRef ri As FileSimpleInfo) As Boolean
        '00-26-18  02:07PM             16868268 aero_page_flip.cap
        '11-13-18  12:46PM       <DIR>          ASF_Coponent
        Dim cDateFields As String()
        Dim colls As Boolean
        Dim cLastWriteTime As DateTime
        Dim cName As String
        Dim cSize As Long
        Dim cWriteTime As DateTime
        Dim startindex As Integer
        Dim scaningindex As Integer

        Try
            scaningindex = 0
            ' Leading spaces are skipped; an empty line throws on the first character and ends as
            ' False.
            While line.Chars(scaningindex) = " "c
                scaningindex += 1
                If (scaningindex >= line.Length) Then Return False
            End While
            startindex = scaningindex
            scaningindex = line.IndexOf(" "c, startindex)
            If scaningindex < 0 Then Return False
            cDateFields = line.Substring(startindex, scaningindex - startindex).Split("-"c)
            While line.Chars(scaningindex) = " "c
                scaningindex += 1
                If (scaningindex >= line.Length) Then Return False
            End While
            startindex = scaningindex
            scaningindex = line.IndexOf(" "c, startindex)
            If scaningindex < 0 Then Return False
            If Not Date.TryParse(line.Substring(startindex, scaningindex - startindex), cWriteTime) Then Return False
            ' The date fields MM, dd, yy are reordered into yy/MM/dd and joined with the parsed
            ' time in 24-hour form, e.g. 02:07PM becomes 14:07:00. The result is parsed in the
            ' invariant culture.
            If Not Date.TryParseExact(cDateFields(2) & "/" & cDateFields(0) & "/" & cDateFields(1) & " " & cWriteTime.ToString("HH:mm:ss"), "yy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, cLastWriteTime) Then Return False

            'Size or <DIR>
            While True
                scaningindex += 1
                If (scaningindex >= line.Length) Then Return False
                If line.Chars(scaningindex) <> " "c Then Exit While
            End While
            startindex = scaningindex
            scaningindex = line.IndexOf(" "c, startindex)
            If scaningindex < 0 Then Return False
            ' A token containing dir in any case, as in <DIR>, marks a collection with size 0.
            ' Otherwise the token must parse as a Long size.
            If line.Substring(startindex, scaningindex - startindex).ToLowerInvariant().Contains("dir") Then
                colls = True
                cSize = 0
            Else
                colls = False
                If Not Long.TryParse(line.Substring(startindex, scaningindex - startindex), cSize) Then Return False
            End If

            'Name
            While True
                scaningindex += 1
                If (scaningindex >= line.Length) Then Return False
                If line.Chars(scaningindex) <> " "c Then Exit While
            End While
            ' The name is the rest of the line, so names containing spaces survive.
            cName = line.Substring(scaningindex)

            ri = New FileSimpleInfo(cName, cSize, cLastWriteTime, colls, 0)

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parses an ls -l style line: mode string, link count, owner, group, size, month, day, then a
    ''' year or a time, and the name to the end of the line. Link count, owner and group are skipped
    ''' without being stored. Any mismatch or index error yields False.
    ''' </summary>
    Private Function TryParseUnix(ByVal line As String, ByRef ri As FileSimpleInfo) As Boolean
        '[-][d][r][w][x][r][w][x][r][w][x]   3 root root      4096 Sep  1 13:02 clientTest

        Try
            Dim cLastWriteTime As DateTime
            Dim cInfoString As String
            Dim ciscollection As Boolean
            Dim cPermission As Integer
            Dim cSize As Long
            Dim timeEntry0 As String
            Dim timeEntry1 As String
            Dim cName As String

            Dim startindex As Integer
            Dim scaningindex As Integer

            scaningindex = 0
            While line.Chars(scaningindex) = " "c
                scaningindex += 1
                If scaningindex >= line.Length Then Return False
            End While
            startindex = scaningindex
            scaningindex = line.IndexOf(" "c, startindex)
            If scaningindex < 0 Then Return False
            cInfoString = line.Substring(startindex, scaningindex - startindex)

            ' A leading d marks a collection; other entry types, links included, count as files.
            ciscollection = cInfoString.StartsWith("d")

            ' Mode characters map to Unix permission bits. Example: drwxr-xr-x gives
            ' 256+128+64+32+8+4+1 = 493, octal 755. An s in an execute slot adds the setuid or
            ' setgid bit plus execute (&H840 is 04000 + 0100), while S adds the special bit alone.
            ' t and T do the same for the sticky bit &H200.
            cPermission = 0
            If cInfoString.Chars(1) = "r"c Then cPermission += &H100
            If cInfoString.Chars(2) = "w"c Then cPermission += &H80
            If cInfoString.Chars(3) = "x"c Then cPermission += &H40
            If cInfoString.Chars(3) = "S"c Then cPermission += &H800
            If cInfoString.Chars(3) = "s"c Then cPermission += &H840
            If cInfoString.Chars(4) = "r"c Then cPermission += &H20
            If cInfoString.Chars(5) = "w"c Then cPermission += &H10
            If cInfoString.Chars(6) = "x"c Then cPermission += &H8
            If cInfoString.Chars(6) = "S"c Then cPermission += &H400
            If cInfoString.Chars(6) = "s"c Then cPermission += &H408
            If cInfoString.Chars(7) = "r"c Then cPermission += &H4
            If cInfoString.Chars(8) = "w"c Then cPermission += &H2
            If cInfoString.Chars(9) = "x"c Then cPermission += &H1
            If cInfoString.Chars(9) = "T"c Then cPermission += &H200
            If cInfoString.Chars(9) = "t"c Then cPermission += &H201

            'linkstr
            While True
                scaningindex += 1
                If scaningindex >= line.Length Then Return False
                If line.Chars(scaningindex) <> " "c Then Exit While
            End While
            startindex = scaningindex
            scaningindex = line.IndexOf(" "c, startindex)
            If scaningindex < 0 Then Return False

            'ownerstr
            While True
                scaningindex += 1
                If scaningindex >= line.Length Then Return False
                If line.Chars(scaningindex) <> " "c Then Exit While
            End While
            startindex = scaningindex
            scaningindex = line.IndexOf(" "c, startindex)
            If scaningindex < 0 Then Return False

            'groupstr
            While True
                scaningindex += 1
                If scaningindex >= line.Length Then Return False
                If line.Chars(scaningindex) <> " "c Then Exit While
            End While
            startindex = scaningindex
            scaningindex = line.IndexOf(" "c, startindex)
            If scaningindex < 0 Then Return False

            'size
            While True
                scaningindex += 1
                If scaningindex >= line.Length Then Return False
                If line.Chars(scaningindex) <> " "c Then Exit While
            End While
            startindex = scaningindex
            scaningindex = line.IndexOf(" "c, startindex)
            If scaningindex < 0 Then Return False
            ' The fifth token must be numeric, otherwise the line is not treated as a Unix
            ' listing.
            If Not Long.TryParse(line.Substring(startindex, scaningindex - startindex), cSize) Then Return False

            'timeentry0
            While True
                scaningindex += 1
                If scaningindex >= line.Length Then Return False
                If line.Chars(scaningindex) <> " "c Then Exit While
            End While
            startindex = scaningindex
            scaningindex = line.IndexOf(" "c, startindex)
            If scaningindex < 0 Then Return False
            timeEntry0 = line.Substring(startindex, scaningindex - startindex)

            'timeentry1
            While line.Chars(scaningindex) = " "c
                scaningindex += 1
                If scaningindex >= line.Length Then Return False
            End While
            startindex = scaningindex
            scaningindex = line.IndexOf(" "c, startindex)
            If scaningindex < 0 Then Return False
            timeEntry1 = line.Substring(startindex, scaningindex - startindex)

            'year or time
            While line.Chars(scaningindex) = " "c
                scaningindex += 1
                If scaningindex >= line.Length Then Return False
            End While
            startindex = scaningindex
            scaningindex = line.IndexOf(" "c, startindex)
            If scaningindex < 0 Then Return False

            Dim dateStr As String = ""
            Dim timeStr As String = ""
            ' A token containing a colon is a time, so the year is omitted and the current year is
            ' assumed. Example: Sep, 1, 13:02 is parsed from "<current year>-Sep-1 13:02".
            If line.Substring(startindex, scaningindex - startindex).Contains(":") Then
                dateStr = DateTime.Now.Year.ToString()
                timeStr = line.Substring(startindex, scaningindex - startindex)
                If Not Date.TryParse(dateStr & "-" & timeEntry0 & "-" & timeEntry1 & " " & timeStr, cLastWriteTime) Then Return False

                ' A year-less date falling 183 or more days in the future is taken as last year's.
                If cLastWriteTime.Subtract(DateTime.Now).Days >= 183 Then
                    dateStr = (DateTime.Now.Year - 1).ToString()

                    If Not Date.TryParse(dateStr & "-" & timeEntry0 & "-" & timeEntry1 & " " & timeStr, cLastWriteTime) Then Return False
                End If

                If DateTime.Now.Subtract(cLastWriteTime).Days >= 183 Then
                    dateStr = (DateTime.Now.Year - 1).ToString()
                    If Not Date.TryParse(dateStr & "-" & timeEntry0 & "-" & timeEntry1 & " " & timeStr, cLastWriteTime) Then Return False
                End If
            Else
                ' Otherwise the token is the year and no time is given, so the timestamp falls at
                ' midnight of that day.
                dateStr = line.Substring(startindex, scaningindex - startindex)
                If Not Date.TryParse(dateStr & "-" & timeEntry0 & "-" & timeEntry1 & " " & timeStr, cLastWriteTime) Then Return False
            End If

            'name
            While line.Chars(scaningindex) = " "c
                scaningindex += 1
                If scaningindex >= line.Length Then Return False
            End While
            ' The name is the rest of the line, so for a symbolic link it includes the arrow and
            ' the target text.
            cName = line.Substring(scaningindex)

            ri = New FileSimpleInfo(cName, cSize, cLastWriteTime, ciscollection, cPermission)

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends SITE CHMOD for id through the SITECHMOD method registered in the shared constructor.
    ''' The permission travels in InternalCommand as an octal string (493 becomes "755"), which
    ''' GetBytes places before the path parameter. Only reply 200 (CommandOK) counts as success, and
    ''' failures map as in the other operations.
    ''' </summary>
    Public Function Chmod(ByVal id As ResourceId, ByVal permission As Integer) As ReturnedInfo
        Const WhereAmI As String = "FtpFs.Chmod :: "

        Dim targeturi As Uri = id.Uri

        Dim request As FtpWebRequest
        Do
            Try
                request = Me.CreateRequest(targeturi)
                request.Method = XSITECHMOD
                ' InternalCommand is instance state read while GetResponse sends the command, so
                ' it must be set before that call; concurrent Chmod calls on one instance share
                ' it.
                Me.InternalCommand = Convert.ToString(permission, 8)

                Using response As FtpWebResponse = Me.GetResponse(request, True)
                    If response.StatusCode <> FtpStatusCode.CommandOK Then Throw New SimpleWebException("Unassumed " & request.Method & " response" & vbCrLf & "Status: " & CStr(CInt((response.StatusCode))), Nothing, WebExceptionStatus.ProtocolError, response)
                End Using

                Exit Do
            Catch ex As SimpleWebException
                If ex.Status = WebExceptionStatus.KeepAliveFailure Then
                    Continue Do
                ElseIf ex.StatusCode = CInt(FtpStatusCode.NotLoggedIn) Then
                    Throw New UnauthorizedException(ex)
                ElseIf ex.StatusCode = CInt(FtpStatusCode.ActionNotTakenFileUnavailable) Then
                    Throw New RemoteResourceNotFoundException(targeturi, ex)
                End If
                Throw
            End Try
        Loop

        Return New ResourceId(targeturi, Me)
    End Function

    ''' <summary>
    ''' Octal permission text for the next SITECHMOD command, read by InjectionFtpEncoding.GetBytes
    ''' through the credential's Client.
    ''' </summary>
    Friend InternalCommand As String = ""
End Class
