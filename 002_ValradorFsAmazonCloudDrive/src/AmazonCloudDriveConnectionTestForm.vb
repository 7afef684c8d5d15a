' Checks the cloud drive connection once when the form opens. It puts each configured endpoint in
' a text box and ticks that endpoint's check box once its host resolves through DNS. Loading
' disables OK and starts a timer, and the first tick runs the check under a wait cursor and then
' enables OK. The steps run in a fixed order, so the first exception skips every later step and
' shows its message. The client taken from the setting is reset afterwards if it was obtained.
Imports System.Net

Public Class AmazonCloudDriveConnectionTestForm


    ''' <summary>
    ''' Gets or sets username.
    ''' </summary>
    Public Property Username() As String
        Get
            Return puser
        End Get
        Set(ByVal value As String)
            puser = value
        End Set
    End Property

    Private puser As String

    ''' <summary>
    ''' Gets or sets password.
    ''' </summary>
    Public Property Password() As String
        Get
            Return ppass
        End Get
        Set(ByVal value As String)
            ppass = value
        End Set
    End Property

    Private ppass As String

    ''' <summary>
    ''' Gets or sets connection setting.
    ''' </summary>
    Public Property Setting() As AmazonCloudDriveConnectionSetting
        Get
            Return pSetting
        End Get
        Set(ByVal value As AmazonCloudDriveConnectionSetting)
            pSetting = value
        End Set
    End Property

    Private pSetting As AmazonCloudDriveConnectionSetting


    Const GroupName As String = "Test"


    Private Sub Check()
        Dim fs As AmazonCloudDriveFs = Nothing
        Try
            ' Setting has to be assigned before the form loads; if it is Nothing, this call throws
            ' and the catch below reports it.
            fs = Setting.InnerGetClient()


            fs.GroupName = GroupName

            Dim auth As String = My.Settings.AuthorizeUri
            AuthEndpointTextBox.Text = auth
            Dim authUri As Uri = New Uri(auth)
            ' GetHostEntry throws when the host cannot be resolved, so the check box on the next
            ' line is ticked only after a successful lookup.
            Dim authEnt As IPHostEntry = Dns.GetHostEntry(authUri.Host)
            AuthEndpointResolvedCheck.Checked = True

            Dim token As String = My.Settings.TokenUri
            TokenEndpointTextBox.Text = token
            Dim tokenUri As Uri = New Uri(token)
            Dim tokenEnt As IPHostEntry = Dns.GetHostEntry(tokenUri.Host)
            TokenEndpointResolvedCheck.Checked = True

            Dim redirect As String = My.Settings.RedirectUri
            RedirectUriTextBox.Text = redirect
            Dim redirectUri As Uri = New Uri(redirect)
            Dim redirectEnt As IPHostEntry = Dns.GetHostEntry(redirectUri.Host)
            RedirectUriResolvedCheckBox.Checked = True

            Dim acd As String = My.Settings.ApiUri
            ApiUriTextBox.Text = acd
            Dim acdUri As Uri = New Uri(acd)
            Dim acdEnt As IPHostEntry = Dns.GetHostEntry(acdUri.Host)
            ApiUriResolvedCheckBox.Checked = True

            ' The content and metadata URLs below are read after this call, so they show the
            ' values it leaves in the setting.
            Setting.RefleshEndPoint()
            CApiCheckBox.Checked = True

            CApi1TextBox.Text = Setting.fContentUrl
            Dim capi1Uri As Uri = New Uri(CApi1TextBox.Text)
            Dim capi1Ent As IPHostEntry = Dns.GetHostEntry(capi1Uri.Host)
            CApi1CheckBox.Checked = True

            CApi2TextBox.Text = Setting.fMetadataUrl
            Dim capi2Uri As Uri = New Uri(CApi2TextBox.Text)
            Dim capi2Ent As IPHostEntry = Dns.GetHostEntry(capi2Uri.Host)
            CApi2CheckBox.Checked = True
        Catch ex As Exception
            DetailTextBox.Text = ex.Message
        End Try
        ' fs stays Nothing if InnerGetClient threw, and then there is nothing to reset.
        If fs IsNot Nothing Then
            fs.ResetConnection()
        End If
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The timer is stopped first so the check runs on one tick only instead of repeating at
        ' each interval.
        Me.Timer1.Stop()

        Cursor.Current = Cursors.WaitCursor
        Check()
        Cursor.Current = Cursors.Default

        OKButton.Enabled = True

    End Sub


    Private Sub ConnectionTestForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Me.Icon = AmazonCloudDriveConnectionSetting.GetDefaultFavicon()

        ' Waiting for a timer tick lets the form appear before the blocking DNS lookups begin.
        Me.Timer1.Start()


        Me.OKButton.Enabled = False
    End Sub

End Class
