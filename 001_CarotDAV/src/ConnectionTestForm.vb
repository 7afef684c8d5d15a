' Runs a staged connectivity test against the URI in the text box and ticks one checkbox for each
' stage that passes: absolute URI parse, DNS lookup of the host, an OPTIONS request, then a
' depth-one PROPFIND. Load disables OK and starts the timer. The first tick runs the test once
' under a wait cursor and then re-enables OK. Setting must be assigned before that tick, because
' Check builds its client from it.
Option Explicit On
Option Strict On

Imports Valrador.Net
Imports System.Net

Public Class ConnectionTestForm

    Private puser As String
    Private ppass As String
    Private pSetting As ConnectionSetting
    Private Const groupname As String = "Test"

    Public Property TargetUri() As String
        Get
            Return Me.UriTextBox.Text
        End Get
        Set(ByVal value As String)
            Me.UriTextBox.Text = value
        End Set
    End Property

    Public Property Username() As String
        Get
            Return Me.puser
        End Get
        Set(ByVal value As String)
            Me.puser = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return Me.ppass
        End Get
        Set(ByVal value As String)
            Me.ppass = value
        End Set
    End Property

    Public Property Setting() As ConnectionSetting
        Get
            Return Me.pSetting
        End Get
        Set(ByVal value As ConnectionSetting)
            Me.pSetting = value
        End Set
    End Property

    Private Sub Check()
        Dim u As Uri = Nothing
        ' Each failing stage returns or jumps to the catch, so later boxes stay unchecked and show
        ' where the test stopped.
        If Not Uri.TryCreate(Me.UriTextBox.Text, UriKind.Absolute, u) Then
            Return
        End If
        Me.ValidURICheck.Checked = True
        Try
            ' The lookup result is discarded; only whether it throws matters.
            Dns.GetHostEntry(u.Host)
        Catch ex As Exception
            Me.DetailTextBox.Text = ex.Message
            LogWriter.WriteException(ex)
            Return
        End Try
        Me.ResolveDNSCheck.Checked = True
        Dim client As WebDAVClient = Me.Setting.GetWebDAVClient
        Try
            Dim op As DavResourceOptions = client.GetResourceOptions(u)
            ' A reported version above 1.0, such as 1.1, counts as HTTP/1.1.
            If op.ProtocolVersion > New Version(1, 0) Then
                Me.HTTP11Check.Checked = True
            End If
            Me.OPTIONSCheck.Checked = True
            ' Read straight after each request, so it shows the authentication that request used.
            Me.OPTIONSAuthText.Text = client.PreviousAuthType
            Me.DAVClass1Check.Checked = op.DAVSupported("1")
            Me.DAVClass2Check.Checked = op.DAVSupported("2")
            Dim infos() As DavResourceInfo
            infos = client.GetResourceInfo(u, WebDAVClient.DepthType.One)
            ' PROPFIND passes only if at least one resource came back.
            If infos.Length > 0 Then
                Me.PROPFINDCheck.Checked = True
                Me.PROPFINDAuthText.Text = client.PreviousAuthType
            End If
        Catch ex As Exception
            Me.DetailTextBox.Text = ex.Message
            LogWriter.WriteException(ex)
        End Try
        ' Reached after WebDAV success or a caught failure, but not after a DNS failure, which
        ' returns before the client exists.
        client.ResetConnection(u)
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Stopping first makes the check run only once.
        Me.Timer1.Stop()
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Me.Check()
        System.Windows.Forms.Cursor.Current = Cursors.Default
        Me.OKButton.Enabled = True
    End Sub

    Private Sub ConnectionTestForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Timer1.Start()
        Me.OKButton.Enabled = False
    End Sub
End Class
