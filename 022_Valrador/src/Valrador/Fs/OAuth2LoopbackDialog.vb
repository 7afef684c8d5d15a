Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Windows.Forms

Namespace Valrador.Fs
    ''' <summary>
    ''' Shows the authorization link for Target and listens on 127.0.0.1:Port for the browser's
    ''' redirect (GET /?code=...&amp;state=...). A request whose state differs from State is refused;
    ''' the first one with a code answers a short page, sets Code and closes with DialogResult.OK.
    ''' The port is taken when the dialog is created, so it can go into the authorization URI.
    ''' </summary>
    Public Class OAuth2LoopbackDialog
        Inherits Form

        Private UriTextBox As TextBox
        Private LinkLabel1 As LinkLabel
        Private RememberCheckBox As CheckBox
        Private pShowRememberCheckBox As Boolean = True
        ''' <summary>
        ''' Exposed so the caller can generate values such as State; it is disposed together with
        ''' the form.
        ''' </summary>
        Private pRandom As RandomNumberGenerator = RandomNumberGenerator.Create()
        Private pListener As TcpListener
        Private pPort As Integer
        ''' <summary>
        ''' Set only on the UI thread, through BeginInvoke in OnAccept.
        ''' </summary>
        Private pCode As String = Nothing
        ''' <summary>
        ''' When left as Nothing, the state check is skipped and any state is accepted.
        ''' </summary>
        Private pState As String = Nothing

        Public Sub New()
            InitDialog(Me, "Web Authorization", 176)
            AddLabel(Me, "Authorization for", 8)
            UriTextBox = AddTextBox(Me, 24, True)
            AddLabel(Me, "Step1: Open Link Below", 48)
            LinkLabel1 = AddLink(Me, 64)
            AddLabel(Me, "Step2: Authorize the application on the site", 88)
            AddLabel(Me, "This dialog closes when the browser returns.", 108)
            RememberCheckBox = AddCheckBox(Me, "Remember Authorization Info", 124)
            AddButtons(Me, False)
            ' Port 0 lets the system pick a free port, and binding to loopback takes connections
            ' from this machine only.
            pListener = New TcpListener(IPAddress.Loopback, 0)
            pListener.Start()
            ' Read right after Start, so Port is known before the authorization URI is built and
            ' before the form is shown.
            pPort = DirectCast(pListener.LocalEndpoint, IPEndPoint).Port
        End Sub

        Public ReadOnly Property Random() As RandomNumberGenerator
            Get
                Return pRandom
            End Get
        End Property

        Public ReadOnly Property Port() As Integer
            Get
                Return pPort
            End Get
        End Property

        Public Property State() As String
            Get
                Return pState
            End Get
            Set(ByVal value As String)
                pState = value
            End Set
        End Property

        Public ReadOnly Property Code() As String
            Get
                Return pCode
            End Get
        End Property

        Public Property Target() As String
            Get
                Return UriTextBox.Text
            End Get
            Set(ByVal value As String)
                UriTextBox.Text = value
            End Set
        End Property

        Public Property AuthorizationEndpoint() As String
            Get
                Return LinkLabel1.Text
            End Get
            Set(ByVal value As String)
                LinkLabel1.Text = value
            End Set
        End Property

        Public Property Remember() As Boolean
            Get
                Return RememberCheckBox.Checked
            End Get
            Set(ByVal value As Boolean)
                RememberCheckBox.Checked = value
            End Set
        End Property

        Public Property ShowRememberCheckBox() As Boolean
            Get
                Return pShowRememberCheckBox
            End Get
            Set(ByVal value As Boolean)
                pShowRememberCheckBox = value
                RememberCheckBox.Visible = value
            End Set
        End Property

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            ' Accepting starts only when the form loads; each connection is handled by OnAccept,
            ' which queues the next accept itself.
            pListener.BeginAcceptTcpClient(AddressOf OnAccept, Nothing)
        End Sub

        Private Sub OnAccept(ByVal ar As IAsyncResult)
            Dim client As TcpClient
            Try
                ' EndAcceptTcpClient throws once Dispose has stopped the listener; returning here
                ' ends the accept loop.
                client = pListener.EndAcceptTcpClient(ar)
            Catch ex As Exception
                Return
            End Try
            Dim code As String = Nothing
            Try
                Using client
                    ' The next accept begins only after this client is finished, so these
                    ' 10-second timeouts keep a silent connection from stalling the dialog.
                    client.ReceiveTimeout = 10000
                    client.SendTimeout = 10000
                    ' leaveopen False, so disposing st also closes the network stream.
                    Using st As New LineCommandStream(client.GetStream, System.Text.Encoding.UTF8, False)
                        Dim requestline As String = st.ReadLine
                        Dim line As String = requestline
                        ' The headers are read and ignored up to the blank line or end of stream;
                        ' a missing request line skips the loop.
                        While Not String.IsNullOrEmpty(line)
                            line = st.ReadLine
                        End While
                        Dim status As String = "404 Not Found"
                        Dim message As String = "Not found."
                        ' "GET /?code=abc&state=xyz HTTP/1.1" gives parts(1) =
                        ' "/?code=abc&state=xyz" and q = 1; any path with a query is accepted, and
                        ' parts(0) always exists because Split returns at least one element.
                        Dim parts As String() = If(requestline, "").Split(" "c)
                        Dim q As Integer = If(parts.Length >= 2, parts(1).IndexOf("?"c), -1)
                        If parts(0) = "GET" AndAlso q >= 0 Then
                            Dim query As System.Collections.Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(parts(1).Substring(q + 1))
                            ' A missing state also fails this test, because VB compares Nothing as
                            ' an empty string; state is checked before error and code.
                            If pState IsNot Nothing AndAlso query("state") <> pState Then
                                status = "400 Bad Request"
                                message = "Invalid state."
                            ElseIf query("error") IsNot Nothing Then
                                status = "400 Bad Request"
                                message = "Authorization failed: " & query("error")
                            ElseIf query("code") IsNot Nothing Then
                                code = query("code")
                                status = "200 OK"
                                message = "Authorization completed. You may close this window."
                            End If
                        End If
                        ' The message can contain text from the query, so it is HTML-encoded
                        ' before going into the page.
                        Dim body As Byte() = System.Text.Encoding.UTF8.GetBytes("<html><head><title>Authorization</title></head><body><p>" & WebUtility.HtmlEncode(message) & "</p></body></html>")
                        ' Content-Length is the byte count of the UTF-8 body, not its character
                        ' count.
                        Dim head As Byte() = System.Text.Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf & "Content-Type: text/html; charset=utf-8" & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                        st.Write(head, 0, head.Length)
                        st.Write(body, 0, body.Length)
                    End Using
                End Using
            Catch ex As Exception
            End Try
            Try
                ' A request without an accepted code leaves the dialog open and listening; after a
                ' code no further accept is started, so later requests are not answered.
                If code Is Nothing Then
                    pListener.BeginAcceptTcpClient(AddressOf OnAccept, Nothing)
                Else
                    ' The callback runs off the UI thread, so Code and DialogResult are set
                    ' through BeginInvoke; setting DialogResult closes the modal dialog.
                    Me.BeginInvoke(New MethodInvoker(Sub()
                                                         pCode = code
                                                         Me.DialogResult = DialogResult.OK
                                                     End Sub))
                End If
            Catch ex As Exception
            End Try
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If disposing Then
                    ' Stopping the listener makes a pending accept complete, and its
                    ' EndAcceptTcpClient throws inside OnAccept, which then returns.
                    pListener.Stop()
                    pRandom.Dispose()
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub
    End Class
End Namespace
