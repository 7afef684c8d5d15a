''' <summary>
''' Runs a staged connection check against a Swift storage service once after the form loads, and
''' ticks a checkbox for each stage that passes. Load disables OK and starts Timer1. The first tick
''' stops the timer, runs Check under a wait cursor, then enables OK. Check gets a client from
''' Setting and then works in this order: it resolves the auth host, requests a token, shows the
''' token fields, resolves the returned storage host, and lists the target container. If Setting is
''' Nothing, the resulting exception is caught and its message shown like any other failure.
''' </summary>
Public Class SwiftTestForm

    Public Property UserName As String
        Get
            Return puser
        End Get
        Set(ByVal value As String)
            puser = value
        End Set
    End Property
    Dim puser As String

    Public Property Password As String
        Get
            Return ppass
        End Get
        Set(ByVal value As String)
            ppass = value
        End Set
    End Property
    Dim ppass As String

    Public Property Setting As SwiftConnectionSetting
        Get
            Return pSetting
        End Get
        Set(ByVal value As SwiftConnectionSetting)
            pSetting = value
        End Set
    End Property

    Dim pSetting As SwiftConnectionSetting

    Const GroupName As String = "Test"

    Private Sub Check()
        ' Starts as Nothing so the cleanup after the Try runs only if a client was actually
        ' obtained.
        Dim fs As SwiftFs = Nothing

        Try
            fs = Setting.InnerGetClient
            fs.GroupName = GroupName

            'Auth Endpoint
            AuthEndpointTextBox.Text = fs.AuthEndpoint.ToString
            Dim au As New Uri(AuthEndpointTextBox.Text)
            ' The result is discarded because the call is used only to confirm the host resolves;
            ' it throws otherwise, so the checkbox below stays clear.
            System.Net.Dns.GetHostEntry(au.Host)
            AuthEndpointResolvedCheck.Checked = True

            'Auth Try
            Dim end1 As SwiftFs.SwiftTokenEndpoint = fs.GetAccessTokenEndpoint
            RequestTokenCheck.Checked = True


            SwiftEndpointTextBox.Text = end1.originalendpoint
            TokenTextBox.Text = end1.token
            ExpiresTextBox.Text = end1.expires.ToString
            TextBoxRealSwiftEndoPoint.Text = end1.endpoint

            'Swift Endpoint
            Dim au2 As New Uri(end1.endpoint)
            System.Net.Dns.GetHostEntry(au2.Host)
            SwiftEndpointResolvedCheckBox.Checked = True

            'Container listing
            fs.GetInfoAndEntries(pSetting.TargetUri)
            CheckBoxContainerListing.Checked = True

        Catch ex As Exception
            DetailTextBox.Text = ex.Message
        End Try

        ' Sits outside the Try, so the connection is reset after both success and a caught
        ' failure.
        If Not fs Is Nothing Then fs.ResetConnection()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Stopping first makes the check run once rather than on every interval.
        Timer1.Stop()
        Cursor.Current = Cursors.WaitCursor
        Check()
        Cursor.Current = Cursors.Default
        OKButton.Enabled = True
    End Sub

    Private Sub ConnectionTestForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Icon = SwiftConnectionSetting.GetDefaultFavicon
        ' The check starts from a timer tick, so the blocking network calls run only after loading
        ' has finished.
        Timer1.Start()
        OKButton.Enabled = False
    End Sub
End Class

Public Enum AuthType
    TempAuth
    KeyStoneV20
    KeyStoneV3
End Enum

Public Enum LargeObjectType
    None
    SLO
    DLO
End Enum
