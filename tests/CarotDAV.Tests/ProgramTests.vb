Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports CarotDAV
Imports Xunit

''' <summary>
''' Starts the program as a user does (its Main on an STA thread, in an AppDomain of its own, where
''' it is the entry assembly that XmlSettingManager and FsManager look at) and closes it at the end.
''' The tests run their checks inside that AppDomain.
''' </summary>
Public Class StartFixture
    Implements IDisposable

    Public ReadOnly Domain As AppDomain
    Private ReadOnly pThread As Thread

    Public Sub New()
        ' Deleting Setting.xml in the test's base folder makes the program start without saved
        ' settings.
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        File.Delete(Path.Combine(bin, "Setting.xml"))
        ' ApplicationBase is the test's own folder, so the new AppDomain loads CarotDAV.exe and
        ' its plug-ins from there.
        Domain = AppDomain.CreateDomain("CarotDAV", Nothing, New AppDomainSetup With {.ApplicationBase = bin})
        ' ExecuteAssembly runs Main and does not return until the program ends, so it gets a
        ' thread of its own, set to STA before it starts as Windows Forms needs.
        pThread = New Thread(Sub() Domain.ExecuteAssembly(Path.Combine(bin, "CarotDAV.exe")))
        pThread.SetApartmentState(ApartmentState.STA)
        pThread.Start()
        Dim limit As DateTime = DateTime.Now.AddSeconds(60)
        Do
            ' ProbeMainForm runs inside the program's AppDomain and reports back through the
            ' domain's "shown" data slot; polling is every 200 ms for up to 60 s.
            Domain.DoCallBack(AddressOf ProbeMainForm)
            If CBool(Domain.GetData("shown")) Then Exit Do
            If DateTime.Now > limit Then Throw New TimeoutException("no main window")
            Thread.Sleep(200)
        Loop
    End Sub

    Private Shared Sub ProbeMainForm()
        ' Mono shows the window before its Load has run (the list's columns come late in Load).
        AppDomain.CurrentDomain.SetData("shown", Application.OpenForms.OfType(Of MainForm).Any(Function(f) f.Visible AndAlso f.ResourceListView.Columns.Count > 0))
    End Sub

    Private Shared Sub CloseMainForms()
        For Each f As MainForm In Application.OpenForms.OfType(Of MainForm).ToArray()
            ' BeginInvoke posts Close to each window's UI thread without waiting; Main then
            ' returns and ends the program thread.
            f.BeginInvoke(New MethodInvoker(AddressOf f.Close))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Domain.DoCallBack(AddressOf CloseMainForms)
        ' Waits at most 30 s for Main to return before deleting the settings file the tests wrote.
        pThread.Join(TimeSpan.FromSeconds(30))
        File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Setting.xml"))
    End Sub
End Class

Partial Public Class ProgramTests
    Implements IClassFixture(Of StartFixture)

    Private ReadOnly pDomain As AppDomain

    ''' <summary>
    ''' As an xUnit class fixture, one StartFixture, and so one running program, is shared by every
    ''' test in this class's partial files.
    ''' </summary>
    Public Sub New(ByVal start As StartFixture)
        pDomain = start.Domain
    End Sub

    Private Shared ReadOnly Property SettingFile() As String
        Get
            ' Resolved inside the program's AppDomain, where XmlSettingManager looks at the
            ' program as entry assembly.
            Return Path.Combine(XmlSettingManager.SettingFolder, "Setting.xml")
        End Get
    End Property

    ''' <summary>
    ''' One File connection named "Local files"; Nothing as master password saves the settings
    ''' unencrypted.
    ''' </summary>
    Private Shared Function NewSetting(ByVal masterpassword As String) As WebDAVClientSetting
        Dim s As New WebDAVClientSetting()
        s.MasterPassword = masterpassword
        Dim cs As New Valrador.Fs.File.FileConnectionSetting()
        cs.Name = "Local files"
        cs.TargetUri = New Uri("file:///tmp/")
        s.ConnectionSettings.Add(cs)
        Return s
    End Function

    <Fact> Public Sub StartLoadsPlugins()
        pDomain.DoCallBack(AddressOf CheckPlugins)
    End Sub

    Private Shared Sub CheckPlugins()
        Dim names As String() = FsManager.GetFsNameAndType().Select(Function(p) p.Name).ToArray()
        Assert.Contains("WebDAV", names)
        Assert.Contains("File", names)
    End Sub

    <Fact> Public Sub SavesAndLoadsPlainSettings()
        pDomain.DoCallBack(AddressOf PlainSettings)
    End Sub

    Private Shared Sub PlainSettings()
        ' Saving without a master password leaves the connection name readable in the file.
        XmlSettingManager.SaveSetting(NewSetting(Nothing))
        Assert.Contains("Local files", File.ReadAllText(SettingFile))
        Dim loaded As WebDAVClientSetting = XmlSettingManager.LoadSetting(Nothing)
        Assert.IsType(Of Valrador.Fs.File.FileConnectionSetting)(loaded.ConnectionSettings.Single())
        Assert.Equal("Local files", loaded.ConnectionSettings(0).Name)
    End Sub

    <Fact> Public Sub MasterPasswordEncryptsConnections()
        pDomain.DoCallBack(AddressOf EncryptedSettings)
    End Sub

    Private Shared Sub EncryptedSettings()
        XmlSettingManager.SaveSetting(NewSetting("secret"))
        Dim text As String = File.ReadAllText(SettingFile)
        ' With a master password, the connections are written as EncryptedData and their names no
        ' longer appear in plain text.
        Assert.Contains("EncryptedData", text)
        Assert.DoesNotContain("Local files", text)
        ' Loading encrypted settings with no password raises MasterPasswordException with
        ' WrongPassword False.
        Assert.False(Assert.Throws(Of MasterPasswordException)(Function() XmlSettingManager.LoadSetting(Nothing)).WrongPassword)
        Dim loaded As WebDAVClientSetting = XmlSettingManager.LoadSetting("secret")
        Assert.Equal("Local files", loaded.ConnectionSettings.Single().Name)
    End Sub

    <Fact> Public Sub WrongMasterPasswordIsRefused()
        pDomain.DoCallBack(AddressOf WrongPassword)
    End Sub

    Private Shared Sub WrongPassword()
        XmlSettingManager.SaveSetting(NewSetting("secret"))
        ' "Secret" differs from the saved "secret" only in case, and it must still be refused with
        ' WrongPassword True.
        Assert.True(Assert.Throws(Of MasterPasswordException)(Function() XmlSettingManager.LoadSetting("Secret")).WrongPassword)
    End Sub
End Class
