Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports Valrador.Fs
Imports Valrador.Fs.iCloud
Imports Xunit

''' <summary>
''' Test helpers and xUnit tests that drive the iCloud file system plug-in against the local service
''' at Base(). NewSetting redirects the plug-in's shared auth and setup URIs to that service and
''' builds a setting for one fixed account. Two-step sign-in reaches the sent code through
''' StartTwoStep, and CodeFromLog then reads that code back from the service's log by session id.
''' Connect keeps the resulting trust token in module state, so only its first call goes through
''' two-step sign-in. The tests cover sign-in, a wrong code, a saved trust token, a wrong password,
''' and file create, write, move and delete.
''' </summary>
Public Module StandIn
    ''' <summary>The stand-ins' base address: STANDINS_URL, else http://127.0.0.1:8790/.</summary>
    Public Function Base() As String
        ' The default ends in a slash because callers append relative paths to it with &.
        Return If(Environment.GetEnvironmentVariable("STANDINS_URL"), "http://127.0.0.1:8790/")
    End Function

    ''' <summary>Points the plug-in at the stand-in; a setting for its account.</summary>
    Public Function NewSetting(Optional password As String = Nothing) As iCloudConnectionSetting
        ' This writes into the plug-in's shared default settings, so every client created
        ' afterwards in this process uses Base().
        Dim s As Valrador.Fs.iCloud.My.MySettings = Valrador.Fs.iCloud.My.MySettings.Default
        s("AuthUri") = Base() & "icloud/appleauth/auth/"
        s("SetupUri") = Base() & "icloud/setup/ws/1/"
        Dim setting As New iCloudConnectionSetting With {.TargetUri = New Uri("icloud:///")}
        ' The password comes from the argument first, then STANDIN_ICLOUD_PASSWORD, then
        ' "icloudpass".
        setting.SetUserPass("standin@example.com", If(password, If(Environment.GetEnvironmentVariable("STANDIN_ICLOUD_PASSWORD"), "icloudpass")))
        Return setting
    End Function

    ''' <summary>The code the stand-in printed to its log for this sign-in.</summary>
    Public Function CodeFromLog(setting As iCloudConnectionSetting) As String
        Dim text As String
        ' FileShare.ReadWrite lets the log be read while the service still has it open for
        ' writing.
        Using f As New FileStream(If(Environment.GetEnvironmentVariable("STANDINS_LOG"), "/tmp/standins.log"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite), r As New StreamReader(f)
            text = r.ReadToEnd
        End Using
        ' Matching on this sign-in's sessionid skips codes logged for other sessions.
        ' AppleAuthInfo must already be set, and with no match the result is an empty string.
        Return Regex.Match(text, "verification code (\d+) for session " & Regex.Escape(setting.AppleAuthInfo.sessionid)).Groups(1).Value
    End Function

    ''' <summary>Sign-in up to the sent code: the two-step path's device.</summary>
    Public Function StartTwoStep(fs As iCloudFs, setting As iCloudConnectionSetting) As String
        ' The first DoAuth on this account must fail and leave authtype "hsa"; the device and code
        ' calls rely on that state.
        Assert.Throws(Of UnauthorizedException)(Sub() fs.DoAuth())
        Assert.Equal("hsa", setting.AppleAuthInfo.authtype)
        Dim device As String = fs.ListDeviceHsa1()(0).id
        fs.RequestSendCodeHsa1(device)
        Return device
    End Function

    ''' <summary>
    ''' Shared by every Connect call in the process; Nothing until the first successful two-step
    ''' sign-in.
    ''' </summary>
    Private pTrustToken As String

    ''' <summary>A signed-in client; the two-step path is taken once, later ones use its trust token.</summary>
    Public Function Connect() As iCloudFs
        Dim setting As iCloudConnectionSetting = NewSetting()
        If pTrustToken Is Nothing Then
            ' Order matters: the code is verified, DoAuth completes sign-in, and only then can
            ' Trust return a token.
            Dim fs As iCloudFs = setting.InnerGetClient
            fs.Do2StepAuth(StartTwoStep(fs, setting), CodeFromLog(setting))
            fs.DoAuth()
            pTrustToken = fs.Trust()
            ' A fresh setting ensures the returned client signs in with the trust token alone, not
            ' the session just built.
            setting = NewSetting()
        End If
        setting.TrustToken = pTrustToken
        Return DirectCast(setting.GetClient, iCloudFs)
    End Function

    Public Function Upload(fs As iCloudFs, parent As ResourceId, name As String, data As Byte()) As ResourceInfo
        ' The byte count is declared when the stream is opened, and CloseWrite returns the stored
        ' file's info.
        Dim st As Stream = fs.OpenWrite(parent, name, data.Length, Nothing)
        st.Write(data, 0, data.Length)
        Return DirectCast(fs.CloseWrite(st), ResourceInfo)
    End Function

    Public Function Download(fs As iCloudFs, id As ResourceId) As String
        Using st As Stream = fs.OpenRead(id, 0, -1), r As New StreamReader(st)
            Return r.ReadToEnd
        End Using
    End Function
End Module

Public Class iCloudFsTests
    <Fact> Public Sub TwoStepSignInFillsAccount()
        Dim setting As iCloudConnectionSetting = NewSetting()
        Dim fs As iCloudFs = setting.InnerGetClient
        fs.Do2StepAuth(StartTwoStep(fs, setting), CodeFromLog(setting))
        fs.DoAuth()
        Assert.Equal({"Stand-in User", "standin@example.com"}, {setting.CloudLoginInfo.fullname, setting.CloudLoginInfo.email})
        Assert.NotEmpty(fs.Trust())
    End Sub

    <Fact> Public Sub WrongCodeIsRefusedAndTheRightOneStillWorks()
        Dim setting As iCloudConnectionSetting = NewSetting()
        Dim fs As iCloudFs = setting.InnerGetClient
        Dim device As String = StartTwoStep(fs, setting)
        Dim code As String = CodeFromLog(setting)
        ' The wrong code is the right one plus one, wrapped to four digits: "9999" gives "0000"
        ' and "0420" gives "0421". The following lines check that this failure does not spoil the
        ' real code.
        Assert.Throws(Of iCloudFs.IncorrectVerificationCodeException)(Sub() fs.Do2StepAuth(device, ((CInt(code) + 1) Mod 10000).ToString("0000")))
        fs.Do2StepAuth(device, code)
        fs.DoAuth()
        Assert.NotNull(setting.CloudLoginInfo)
    End Sub

    <Fact> Public Sub SavedTrustTokenSkipsTwoStep()
        Dim setting As iCloudConnectionSetting = DirectCast(Connect().ConnectionSetting, iCloudConnectionSetting)
        ' Auth state is persisted into the setting before serialization so it survives the XML
        ' round trip.
        setting.PersistAuthInfo()
        ' The extra type lets the serializer write and read the derived setting through its base
        ' type.
        Dim xs As New XmlSerializer(GetType(ConnectionSettingBase), {GetType(iCloudConnectionSetting)})
        Dim saved As New StringWriter
        xs.Serialize(saved, setting)
        Dim loaded As iCloudConnectionSetting = DirectCast(xs.Deserialize(New StringReader(saved.ToString)), iCloudConnectionSetting)
        loaded.InnerGetClient.DoAuth()
        Assert.NotNull(loaded.CloudLoginInfo)
    End Sub

    <Fact> Public Sub WrongPasswordIsUnauthorized()
        Dim setting As iCloudConnectionSetting = NewSetting("wrong")
        Assert.Throws(Of UnauthorizedException)(Sub() setting.InnerGetClient.DoAuth())
        ' A rejected password leaves AppleAuthInfo unset, unlike the two-step failure.
        Assert.Null(setting.AppleAuthInfo)
    End Sub

    <Fact> Public Sub FileOperations()
        Dim fs As iCloudFs = Connect()
        ' A GUID in "N" form gives each run its own top-level folder.
        Dim root As ResourceId = DirectCast(fs.CreateCollection(fs.GetInfo(New Uri("icloud:///")).Id, "t" & Guid.NewGuid.ToString("N")), ResourceInfo).Id
        Dim sub1 As ResourceId = DirectCast(fs.CreateCollection(root, "sub"), ResourceInfo).Id
        ' A second collection with the same name must be refused.
        Assert.Throws(Of DestinationAlreadyExistsException)(Function() fs.CreateCollection(root, "sub"))
        Dim a As ResourceInfo = Upload(fs, root, "a", Encoding.ASCII.GetBytes("aa"))
        Upload(fs, root, "b", Encoding.ASCII.GetBytes("bb"))
        ' Overwriting with a declared length of 3 replaces the two-byte content.
        Dim st As Stream = fs.OpenWriteOver(a.Id, 3)
        st.Write(Encoding.ASCII.GetBytes("aaa"), 0, 3)
        Assert.Equal(3L, DirectCast(fs.CloseWrite(st), ResourceInfo).Size)
        ' A Nothing parent renames the file in place.
        fs.Move(a.Id, Nothing, "a 2", False)
        fs.Move(fs.GetInfo(New Uri(root.Uri, "b")).Id, sub1, "c", False)
        ' Paths are relative to root: the space in "a 2" appears escaped as %20, collections end
        ' in "/", and "b" is gone after its move.
        Assert.Equal({"a%202", "sub/"}, fs.GetEntries(root).Select(Function(x) x.Id.Uri.AbsolutePath.Substring(root.Uri.AbsolutePath.Length)).ToArray)
        Assert.Equal("aaa", Download(fs, fs.GetInfo(New Uri(root.Uri, "a%202")).Id))
        Assert.Equal("bb", Download(fs, fs.GetInfo(New Uri(root.Uri, "sub/c")).Id))
        fs.Delete(sub1)
        ' Deleting "sub" also removes the moved file "c", so the path no longer resolves.
        Assert.Throws(Of RemoteResourceNotFoundException)(Function() fs.GetInfo(New Uri(root.Uri, "sub/")))
        fs.Delete(root)
    End Sub
End Class
