' Runs a staged SFTP connection test once the form opens and reports each stage through checkboxes
' and text boxes. Load disables OK and starts Timer1. The first tick stops the timer, runs Check
' under a wait cursor, then re-enables OK. Check parses the URI, resolves the host, gets a client
' from Setting and calls CheckConnection. It copies each result field into the form, then resets
' the client's connection.
Imports Valrador.Fs
Imports Valrador.Net.Ssh

Public Class SftpConnectionTestForm

    ''' <summary>
    ''' Backed directly by UriTextBox, so a value set before Load becomes the target that Check
    ''' tests.
    ''' </summary>
    Public Property TargetUri() As String
        Get
            Return UriTextBox.Text
        End Get
        Set(ByVal value As String)
            UriTextBox.Text = value
        End Set
    End Property

    Private puser As String
    Public Property Username() As String
        Get
            Return puser
        End Get
        Set(ByVal value As String)
            puser = value
        End Set
    End Property

    Private ppass As String
    Public Property Password() As String
        Get
            Return ppass
        End Get
        Set(ByVal value As String)
            ppass = value
        End Set
    End Property

    Private pSetting As SftpConnectionSetting
    ''' <summary>
    ''' Must be assigned before the first timer tick. Check calls InnerGetClient on it, so Nothing
    ''' would raise an exception whose message lands in DetailTextBox.
    ''' </summary>
    Public Property Setting() As SftpConnectionSetting
        Get
            Return pSetting
        End Get
        Set(ByVal value As SftpConnectionSetting)
            pSetting = value
        End Set
    End Property

    Private Const GroupName As String = "Test"

    Private Sub Check()
        Dim uri As System.Uri = Nothing
        Dim f As SftpFs = Nothing
        Try
            ' An invalid absolute URI ends the check silently, leaving every stage unchecked and
            ' no detail text.
            If (System.Uri.TryCreate(UriTextBox.Text, UriKind.Absolute, uri) = False) Then
                Return
            End If
            ValidURICheck.Checked = True

            Dim dnsip As System.Net.IPAddress = Nothing
            If System.Net.IPAddress.TryParse(uri.Host, dnsip) = True Then
                ResolveDNSCheck.CheckState = CheckState.Indeterminate
            Else
                Try
                    ' The lookup result is discarded; only a failure matters, and it stops all
                    ' later stages.
                    System.Net.Dns.GetHostEntry(uri.Host)
                Catch ex As Exception
                    DetailTextBox.Text = ex.Message
                    Return
                End Try
                ResolveDNSCheck.Checked = True
            End If

            f = Setting.InnerGetClient()
            f.GroupName = GroupName

            ' Each non-Nothing result field marks its stage as passed, while HostKeyConfirmed is
            ' copied as-is.
            Dim res As SftpFs.ConnectionCheckResult = f.CheckConnection(uri)
            If (res.ServerId IsNot Nothing) Then
                CheckBoxConnectSSHServer.Checked = True
                TextBoxServerId.Text = res.ServerId
            End If
            If (res.ServerKeyExchangeInfo IsNot Nothing) Then
                CheckBoxKeyExchange.Checked = True
                TextBoxKeyExchange.Text = res.ServerKeyExchangeInfo
                TextBoxKexInfoSelected.Text = res.SelectedKeyExchangeInfo
            End If
            CheckBoxHostKey.Checked = res.HostKeyConfirmed
            If (res.HostKey IsNot Nothing) Then
                TextBoxHostKey.Text = res.HostKey
                TextBoxHostKeyFingerPrint.Text = SshUtil.GetFingerprint(res.HostKey)
            End If
            If (res.SftpVersion IsNot Nothing) Then
                CheckBoxConnectSFTPServer.Checked = True
                TextBoxSFTPVersion.Text = res.SftpVersion
            End If
            ' Failures inside CheckConnection show the stack trace, whereas the outer handler
            ' shows only the message.
            If (res.ex IsNot Nothing) Then
                DetailTextBox.Text = res.ex.Message & vbCrLf & res.ex.StackTrace
            End If
        Catch ex As Exception
            DetailTextBox.Text = ex.Message
        End Try
        ' Runs after both success and a caught failure; f stays Nothing if the check ended before
        ' the client was created.
        If (f IsNot Nothing) Then
            f.ResetConnection()
        End If
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Stopping first makes Check run only once, since it blocks the UI thread until done.
        Timer1.Stop()
        Cursor.Current = Cursors.WaitCursor
        Check()
        Cursor.Current = Cursors.Default
        Me.OKButton.Enabled = True
    End Sub

    Private Sub ConnectionTestForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = ConnectionSettingBase.GetDefaultFavicon()
        ' Deferring the check to a timer lets the form appear before the blocking test runs.
        Timer1.Start()
        Me.OKButton.Enabled = False
    End Sub

End Class
