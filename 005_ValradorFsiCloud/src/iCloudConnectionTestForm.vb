''' <summary>
''' Runs an iCloud connection check one step at a time and ticks a check box for each step that
''' passes. On load the OK button is disabled and a timer starts. The first tick stops the timer,
''' runs Check under a wait cursor, and then enables OK. Check resolves the sign-in hosts by DNS,
''' signs in through the client built from Setting, and asks for a second-factor code when one is
''' needed. It then shows the account details and resolves the drive and document service hosts. The
''' first failure skips all later steps and puts its message in the detail box, and the client
''' connection is reset either way.
''' </summary>
Public Class iCloudConnectionTestForm
    ''' <summary>
    ''' The caller must assign this before the form is shown. If it is left unset, the first step
    ''' throws and only that error message appears.
    ''' </summary>
    Public Setting As iCloudConnectionSetting

    Const GroupName As String = "Test"

    Private Sub Check()
        Dim fs As iCloudFs = Nothing

        Try
            fs = Setting.InnerGetClient
            fs.GroupName = iCloudConnectionTestForm.GroupName

            'Apple SignIn
            Me.AppleSignInTextBox.Text = My.Settings.AuthUri
            Dim u As New Uri(Me.AppleSignInTextBox.Text)
            ' The result is discarded. The lookup only has to succeed, because an unresolvable
            ' host throws and the check box below stays unticked.
            System.Net.Dns.GetHostEntry(u.Host)
            Me.AppleSigninCheckBox.Checked = True

            'iCloud SignIn
            Me.iCloudLoginTextBox.Text = My.Settings.SetupUri
            Dim u3 As New Uri(Me.iCloudLoginTextBox.Text)
            System.Net.Dns.GetHostEntry(u3.Host)
            Me.iCloudSignInCheck.Checked = True

            Try
                ' If the first attempt succeeds, no second-factor prompt appears.
                fs.DoAuth()
                Me.CheckBox1.Checked = True
                Me.TextBoxLocked.Text = Setting.AppleAuthInfo.authtype

            Catch ex As UnauthorizedException

                ' With no auth info the exception is rethrown, and the outer handler shows the
                ' message.
                If Setting.AppleAuthInfo Is Nothing = False Then
                    ' If auth info exists, the first stage got far enough to report which second
                    ' factor is required.
                    Me.CheckBox1.Checked = True
                    Me.TextBoxLocked.Text = Setting.AppleAuthInfo.authtype

                    ' For "hsa" the user picks a trusted device, a code is sent to it, and a
                    ' 4-digit code is entered.
                    If Setting.AppleAuthInfo.authtype = "hsa" Then
                        'Get device list
                        Dim ds As iCloudFs.Device() = fs.ListDeviceHsa1()

                        'Send sms code
                        Dim ID As String
                        Using arg As New SelectDeviceForm
                            arg.Devices = ds
                            If arg.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then
                                ' Cancelling either dialog throws, so the outer handler shows the
                                ' message and the later steps are skipped.
                                Throw New NotAuthorizedException
                            End If
                            ID = arg.SelectedDevice.id
                        End Using
                        fs.RequestSendCodeHsa1(ID)

                        Using arg As New InputSecurityCodeForm
                            arg.CodeLength = 4
                            arg.ShowTrustCheckBox = False
                            arg.Trust = False
LabelRetryHSA:
                            If arg.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then
                                Throw New NotAuthorizedException
                            End If

                            Try
                                'Send code & get org response
                                fs.Do2StepAuth(ID, arg.SecurityCode)
                            Catch codeEx As iCloudFs.IncorrectVerificationCodeException
                                'retry
                                arg.Message = "Error. Invalid Verification Code."
                                ' A wrong code shows an error in the same dialog and opens it
                                ' again. The loop ends only on a code the client accepts or on
                                ' cancel.
                                GoTo LabelRetryHSA

                            End Try
                        End Using

                    ElseIf Setting.AppleAuthInfo.authtype = "hsa2" Then

                        Using arg As New InputSecurityCodeForm
                            ' For "hsa2" there is no device choice, and a 6-digit code is entered.
                            arg.CodeLength = 6
                            arg.ShowTrustCheckBox = False
                            arg.Trust = False
LabelRetryHSA2:
                            If arg.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then
                                Throw New NotAuthorizedException
                            End If

                            Try
                                'Send code & get org response
                                fs.Do2FactorAuth(arg.SecurityCode)

                            Catch codeEx As iCloudFs.IncorrectVerificationCodeException
                                'retry
                                arg.Message = "Error. Invalid Code."
                                GoTo LabelRetryHSA2

                            End Try
                        End Using

                    Else
                        ' Any other auth type rethrows the original UnauthorizedException.
                        Throw

                    End If

                    ' Once the second factor is accepted, sign-in runs again to complete it.
                    fs.DoAuth()

                Else
                    Throw

                End If
            End Try

            ' If login info is absent, the account fields and both service checks are skipped
            ' without any message.
            If Setting.CloudLoginInfo Is Nothing = False Then
                Me.TextBoxName.Text = Setting.CloudLoginInfo.fullname
                Me.dsidTextBox.Text = Setting.CloudLoginInfo.dsid
                Me.TextBoxEMail.Text = Setting.CloudLoginInfo.email

                'drive ws
                Me.DriveWSTextBox.Text = Setting.CloudLoginInfo.drivewsuri
                Dim u2 As New Uri(Me.DriveWSTextBox.Text)
                System.Net.Dns.GetHostEntry(u2.Host)
                Me.DriveWSCheckBox.Checked = True

                'doc ws
                Me.DocumentWSTextBox.Text = Setting.CloudLoginInfo.docwsuri
                Dim u1 As New Uri(Me.DocumentWSTextBox.Text)
                System.Net.Dns.GetHostEntry(u1.Host)
                Me.DocWSCheckBox.Checked = True

                Me.DetailTextBox.Text = Setting.CloudLoginInfo.orgstring
            End If

        Catch ex As Exception
            Me.DetailTextBox.Text = ex.Message

        End Try

        ' This runs after success and after failure, because the outer handler catches everything.
        ' fs is Nothing only when creating the client threw.
        If fs Is Nothing = False Then
            fs.ResetConnection()
        End If
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Stopping the timer first makes Check run only once.
        Me.Timer1.Stop()

        Cursor.Current = Cursors.WaitCursor
        Me.Check()
        Cursor.Current = Cursors.Default

        Me.OKButton.Enabled = True
    End Sub

    Private Sub ConnectionTestForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = iCloudConnectionSetting.GetDefaultFavicon
        ' Deferring the check to a timer tick lets the form show before the blocking work starts.
        Me.Timer1.Start()
        Me.OKButton.Enabled = False
    End Sub
End Class
