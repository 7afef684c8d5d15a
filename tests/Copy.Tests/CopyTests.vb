Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports Valrador.Fs
Imports Valrador.Fs.Copy
Imports Xunit

' Runs against the Copy stand-in (stubs/StandIns/Copy.vb) at the addresses in App.config.
Public Class CopyFsTests
    Shared Sub New()
        ' Mono's settings provider reads "<entry assembly>.config", and xunit's test AppDomain has
        ' no entry assembly, so App.config's values are handed to the plug-in's settings here.
        Dim section As ClientSettingsSection = CType(ConfigurationManager.GetSection("applicationSettings/Valrador.Fs.Copy.My.MySettings"), ClientSettingsSection)
        ' Each setting's serialized value is copied as text into the object returned by the
        ' plug-in's shared Default property, which is found through reflection.
        Dim settings As ApplicationSettingsBase = CType(GetType(CopyFs).Assembly.GetType("Valrador.Fs.Copy.My.MySettings").GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)
        For Each e As SettingElement In section.Settings
            settings(e.Name) = e.Value.ValueXml.InnerText
        Next
    End Sub

    ''' <summary>
    ''' Holds the credentials from the first sign-in, so the later tests in this class reuse them
    ''' instead of repeating the token exchange.
    ''' </summary>
    Private Shared pSignedIn As CopyConnectionSetting

    ''' <summary>Signs in once through the code's own token calls and the stand-in's authorize page.</summary>
    Private Shared Function SignedIn() As CopyConnectionSetting
        If pSignedIn IsNot Nothing Then Return pSignedIn
        Dim s As New CopyConnectionSetting()
        s.TargetUri = New Uri("copy:/")
        Dim c As CopyFs = s.InnerGetClient()
        ' Called with no token and an empty secret, GetTokenSecret yields a request token and its
        ' secret, in req(0) and req(1).
        Dim req As String() = c.GetTokenSecret(Nothing, "", Nothing)
        Dim page As String
        Using wc As New WebClient()
            page = wc.DownloadString(CopyFs.OAuthAuthEndPoint & "?oauth_token=" & req(0))
        End Using
        ' The verifier is taken from the element with id "verifier" on the authorize page. The
        ' second GetTokenSecret call trades the request token, its secret and the verifier for an
        ' access token and secret, which SetUserPass then stores.
        Dim acc As String() = c.GetTokenSecret(req(0), req(1), RegularExpressions.Regex.Match(page, "id=""verifier"">([^<]+)<").Groups(1).Value)
        s.SetUserPass(acc(0), acc(1))
        pSignedIn = s
        Return s
    End Function

    Private Shared Function NewFolder(ByVal fs As FsBase) As ResourceId
        ' The folder name is "t" plus eight hex characters of a new GUID, so separate tests do not
        ' meet each other's files.
        Return CType(fs.CreateCollection(New ResourceId(New Uri("copy:/"), fs), "t" & Guid.NewGuid().ToString("N").Substring(0, 8)), ResourceInfo).Id
    End Function

    Private Shared Function Upload(ByVal fs As FsBase, ByVal parent As ResourceId, ByVal name As String, ByVal data As Byte()) As ResourceInfo
        ' The stream is opened for the exact length and written in one call, and CloseWrite
        ' returns the info of the stored file.
        Dim st As Stream = fs.OpenWrite(parent, name, data.Length, Nothing)
        st.Write(data, 0, data.Length)
        Return CType(fs.CloseWrite(st), ResourceInfo)
    End Function

    ''' <summary>
    ''' start and length are ByRef, so the caller sees the values that OpenRead writes back, which
    ''' describe the range actually served.
    ''' </summary>
    Private Shared Function Read(ByVal fs As FsBase, ByVal id As ResourceId, ByRef start As Long, ByRef length As Long) As Byte()
        Using st As Stream = fs.OpenRead(id, start, length), ms As New MemoryStream()
            st.CopyTo(ms)
            Return ms.ToArray()
        End Using
    End Function

    Private Shared Function Find(ByVal entries As ResourceInfo(), ByVal name As String) As ResourceInfo
        ' Matches each entry on the last segment of its URI and returns Nothing when no entry has
        ' that name.
        Return entries.FirstOrDefault(Function(e) UriUtil.GetLastName(e.Id.Uri) = name)
    End Function

    <Fact> Public Sub SignsInAndReadsTheAccountOnAWindowsFormsThread()
        ' As the test form does: a blocking call on a thread with the Windows Forms context.
        Dim fs As CopyFs = CType(SignedIn().GetClient(), CopyFs)
        fs.ConnectTimeout = 5000
        Dim result As Object = Nothing
        ' Any exception is kept as the result, so a failure on the worker thread is not lost. It
        ' then shows up as a type mismatch in IsType after Join.
        Dim t As New Threading.Thread(Sub()
                                          Threading.SynchronizationContext.SetSynchronizationContext(New System.Windows.Forms.WindowsFormsSynchronizationContext())
                                          Try
                                              result = fs.GetAccountInfo()
                                          Catch ex As Exception
                                              result = ex
                                          End Try
                                      End Sub)
        t.Start()
        t.Join()
        Dim ai As CopyFs.AccountInfo = Assert.IsType(Of CopyFs.AccountInfo)(result)
        Assert.False(String.IsNullOrEmpty(ai.id))
        Assert.True(ai.storage_quota > 0)
    End Sub

    <Fact> Public Sub UploadsListsAndReadsRanges()
        Dim fs As FsBase = SignedIn().GetClient()
        Dim dir As ResourceId = NewFolder(fs)
        ' The bytes cycle through 0 to 250, so a chunk read from the wrong offset would not match
        ' the expected data.
        Dim data As Byte() = Enumerable.Range(0, 100000).Select(Function(i) CByte(i Mod 251)).ToArray()
        Upload(fs, dir, "a b(1).bin", data)
        ' A name with a non-ASCII character, next to one with a space and parentheses, checks that
        ' names survive the round trip through the URI.
        Upload(fs, dir, "caf" & ChrW(&HE9) & ".txt", New Byte() {65})
        Dim entries As ResourceInfo() = fs.GetEntries(dir)
        Assert.Equal(2, entries.Length)
        Dim big As ResourceInfo = Find(entries, "a b(1).bin")
        Assert.Equal(100000L, big.Size)
        Assert.Equal(1L, Find(entries, "caf" & ChrW(&HE9) & ".txt").Size)
        ' A length of -1 asks for everything from start to the end of the file.
        Dim start As Long = 0, length As Long = -1
        Assert.Equal(data, Read(fs, big.Id, start, length))
        ' A resumed download asks for the rest from an offset and is told the range it got.
        start = 60000 : length = -1
        Assert.Equal(data.Skip(60000).ToArray(), Read(fs, big.Id, start, length))
        ' Reading from 60000 to the end of the 100000 bytes must report start 60000 and length
        ' 40000, that is 100000 - 60000.
        Assert.Equal(60000L, start)
        Assert.Equal(40000L, length)
    End Sub

    <Fact> Public Sub RenamesMovesAndDeletes()
        Dim fs As FsBase = SignedIn().GetClient()
        Dim dir As ResourceId = NewFolder(fs)
        Dim sub1 As ResourceId = CType(fs.CreateCollection(dir, "sub"), ResourceInfo).Id
        Dim f As ResourceInfo = Upload(fs, dir, "old.txt", New Byte() {1, 2, 3})
        Dim renamed As ResourceInfo = CType(fs.Move(f.Id, Nothing, "new.txt", False), ResourceInfo)
        ' Renaming the folder to the name the file now holds must fail rather than replace the
        ' file.
        Assert.Throws(Of DestinationAlreadyExistsException)(Function() fs.Move(sub1, Nothing, "new.txt", False))
        ' Passing Nothing as the new name keeps "new.txt" while moving the file into sub1.
        Dim moved As ResourceInfo = CType(fs.Move(renamed.Id, sub1, Nothing, False), ResourceInfo)
        Assert.Equal(3L, fs.GetInfo(moved.Id).Size)
        Assert.Single(fs.GetEntries(dir))
        ' Deleting sub1 takes the moved file with it, so its info can no longer be found.
        fs.Delete(sub1)
        Assert.Throws(Of RemoteResourceNotFoundException)(Function() fs.GetInfo(moved.Id))
    End Sub

    <Fact> Public Sub RejectedSignatureAsksToSignInAgain()
        Dim s As New CopyConnectionSetting()
        s.TargetUri = New Uri("copy:/")
        ' Pairs the real access token with a wrong secret, so the request signature is refused,
        ' and the test expects the error to allow a retry.
        s.SetUserPass(SignedIn().UserName, "not-the-secret")
        Dim ex As UnauthorizedException = Assert.Throws(Of UnauthorizedException)(Function() s.GetClient().GetEntries(New ResourceId(s.TargetUri, s.GetClient())))
        Assert.True(ex.CanRetry)
    End Sub

    <Fact> Public Sub SignsAsRfc5849Example()
        ' RFC 5849 3.4.1: the example request, with this client's key, timestamp and nonce.
        Dim s As New CopyConnectionSetting()
        s.TargetUri = New Uri("copy:/")
        Dim fs As New CopyFs(s)
        ' CreateRequest is private and is reached through reflection. Its arguments are the
        ' lowercase method, the URI, raw name=value parameters that include spaces, an encoded
        ' character and a duplicate name, then a token and a token secret.
        Dim create As MethodInfo = GetType(CopyFs).GetMethod("CreateRequest", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim req As HttpWebRequest = CType(create.Invoke(fs, New Object() {"post", New Uri("http://example.com/request"),
            New String() {"b5==%3D", "a3=a", "c@=", "a2=r b", "c2=", "a3=2 q"}, "kkk9d7dh3k39sjv7", "dh893hdasih9"}), HttpWebRequest)
        Dim q As New Dictionary(Of String, String)
        ' Splits the query on & and = and unescapes each value, so the test can read back the
        ' nonce, timestamp and signature that the client added.
        For Each pair As String In req.RequestUri.Query.TrimStart("?"c).Split("&"c)
            q(pair.Split("="c)(0)) = Uri.UnescapeDataString(pair.Split("="c)(1))
        Next
        ' The base string has the uppercase method, the encoded URI, and every parameter
        ' percent-encoded and sorted by name and then value, so "a3=2 q" comes before "a3=a". The
        ' nonce is encoded twice because values are encoded once inside the parameter string, and
        ' that string is encoded again.
        Dim expected As String = "POST&http%3A%2F%2Fexample.com%2Frequest&a2%3Dr%2520b%26a3%3D2%2520q%26a3%3Da%26b5%3D%253D%25253D%26c%2540%3D%26c2%3D%26oauth_consumer_key%3D9djdj82h48djs9d2%26oauth_nonce%3D7d8f3e4a%26oauth_signature_method%3DHMAC-SHA1%26oauth_timestamp%3D137131201%26oauth_token%3Dkkk9d7dh3k39sjv7" _
            .Replace("9djdj82h48djs9d2", CopyFs.ConsumerKey).Replace("7d8f3e4a", UriUtil.OAuthEncode(UriUtil.OAuthEncode(q("oauth_nonce")))).Replace("137131201", q("oauth_timestamp"))
        ' lastsig is a private field, read through reflection, that holds the base string the
        ' client signed.
        Assert.Equal(expected, CStr(GetType(CopyFs).GetField("lastsig", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(fs)))
        ' The HMAC-SHA1 key is the consumer secret and the token secret joined by "&". The Base64
        ' of the digest of the expected string must equal the oauth_signature the client sent.
        Using h As New HMACSHA1(Encoding.ASCII.GetBytes(CopyFs.ConsumerSecret & "&dh893hdasih9"))
            Assert.Equal(Convert.ToBase64String(h.ComputeHash(Encoding.ASCII.GetBytes(expected))), q("oauth_signature"))
        End Using
    End Sub
End Class
