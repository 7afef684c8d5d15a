' Holds the settings for one Google Drive connection and turns them into working clients.
' TryCreate builds a setting from a URI with the Google Drive scheme. InnerGetClient copies the
' options and proxy settings into a new GoogledriveFs each time it is called. DoAuthorization runs
' an OAuth2 PKCE sign-in through a loopback dialog, and RefreshAccessToken renews the tokens; both
' store the two returned token strings through SetUserPass and update PersistState.
' GetExtensionMethod adds shared-link context menu items, and their handlers act on the selected
' resources.
Imports Valrador.Fs
Imports System
Imports System.IO
Imports System.Net
Imports System.Security
Imports Valrador

<Serializable>
Public Class GoogledriveConnectionSetting
    Inherits ConnectionSettingBase

    Public Sub New()
        ' Registration runs on every construction, including the one inside TryCreate, before
        ' TargetUri is assigned.
        NoHostRootedUriParser.Register(GoogledriveFs.Scheme, 443)
    End Sub

    Public Shared ReadOnly Property TypeName As String
        Get
            Return "Google Drive"
        End Get
    End Property

    Public Shared Function TryCreate(target As Uri, ByRef c As ConnectionSettingBase) As Boolean
        ' Only the GoogledriveFs scheme matches; for any other scheme c is left untouched and
        ' False is returned.
        Select Case target.Scheme
            Case GoogledriveFs.Scheme
                c = New GoogledriveConnectionSetting()
                c.TargetUri = target
                Return True
        End Select
        Return False
    End Function

    Public Shared Function GetDefaultFavicon() As Drawing.Icon
        Return My.Resources.GoogleDrive
    End Function

    Public Overrides ReadOnly Property SecureType As SecureType
        Get
            Return Fs.SecureType.Secure
        End Get
    End Property

    Public Overrides Function GetBaseClient() As FsBase
        Return InnerGetClient()
    End Function

    ''' <summary>
    ''' Each call builds a fresh client from the current field values, so changes made later to this
    ''' setting do not reach a client that already exists.
    ''' </summary>
    Friend Function InnerGetClient() As GoogledriveFs
        Dim client As New GoogledriveFs(Me)
        client.CustomClientID = CustomClientID
        client.CustomClientSecret = CustomClientSecret
        client.DontUseTrashBox = DontUseTrashBox
        client.UseProperty = UseProperty
        client.DontCheckHash = DontCheckHash
        client.DontRequestGzip = DontRequestGzip
        client.DontRequestDeflate = DontRequestDeflate
        client.DontRequestBrotli = DontRequestBrotli
        ' Any proxy type other than Default or Specify means no proxy.
        If Proxy = ProxyType.Default Then
            client.Proxy = WebRequest.GetSystemWebProxy
        ElseIf Proxy = ProxyType.Specify Then
            Dim pos As Integer = Me.ProxyUserName.IndexOf("\")
            Dim cred As NetworkCredential

            If pos >= 0 Then
                cred = New NetworkCredential(ProxyUserName.Substring(pos + 1), ProxyPassword, ProxyUserName.Substring(0, pos))
            Else
                cred = New NetworkCredential(ProxyUserName, ProxyPassword)
            End If

            client.Proxy = New WebProxy(ProxyUri, ProxyByPassLocal, ProxyByPassList, cred)
        Else
            client.Proxy = Nothing
        End If
        client.ConnectTimeout = ConnectTimeout
        client.ReadWriteTimeout = ReadWriteTimeout

        Return client
    End Function

    Public Overrides Function GetSettingForm() As Form
        Return New GoogledriveConnectionSettingForm()
    End Function

    Public Overrides Function DoAuthorization(mainform As Form, target As Uri, PersistSelectable As Boolean) As Boolean
        Dim fs As GoogledriveFs = InnerGetClient()
        Using form As New OAuth2LoopbackDialog
            Using sha256 As Cryptography.SHA256 = Cryptography.SHA256.Create()
                Dim codeVerifier As String
                Dim codeChallenge As String

                ' 32 random bytes encode to 44 Base64 characters with one "=" pad, so the URL-safe
                ' verifier is 43 characters long.
                Dim r(31) As Byte
                form.Random.GetBytes(r)
                codeVerifier = Convert.ToBase64String(r).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
                ' The challenge is the SHA-256 of the verifier's ASCII bytes in the same padless
                ' URL-safe Base64, which makes it 43 characters. Only the challenge goes into the
                ' authorization URI, and the verifier is kept for the token exchange.
                Dim hash = sha256.ComputeHash(Text.Encoding.ASCII.GetBytes(codeVerifier))
                codeChallenge = Convert.ToBase64String(hash).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)

                Dim state As String
                ' The buffer is refilled with new random bytes, so state does not depend on the
                ' verifier.
                form.Random.GetBytes(r)
                state = Convert.ToBase64String(r).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)

                form.Target = target.ToString
                form.State = state
                ' The same form.Port is passed again to GetAccessToken, so the authorization
                ' request and the token exchange use the same loopback port.
                form.AuthorizationEndpoint = fs.CreateAuthUri(form.Port, codeChallenge, state)

                ' When the checkbox is hidden, Remember is forced to True, so a successful sign-in
                ' always sets PersistState to NeedPersist.
                If PersistSelectable AndAlso Not Me.DontSave Then
                    form.ShowRememberCheckBox = True
                    form.Remember = False
                Else
                    form.ShowRememberCheckBox = False
                    form.Remember = True
                End If

                If form.ShowDialog(mainform) = DialogResult.OK Then
                    ' A second client tagged with the "Auth" group performs the code exchange. If
                    ' that call throws, no tokens are stored and PersistState is unchanged.
                    Dim fs2 As GoogledriveFs = InnerGetClient()
                    fs2.GroupName = "Auth"
                    Dim token() As String = fs2.GetAccessToken(form.Code, form.Port, codeVerifier)
                    SetUserPass(token(0), token(1))
                    If form.Remember Then
                        Me.PersistState = ConnectionSettingBase.PersistStateType.NeedPersist
                    Else
                        Me.PersistState = ConnectionSettingBase.PersistStateType.Temporary
                    End If
                    Return True
                End If
            End Using
        End Using
        Return False
    End Function

    Public CustomClientID As String = String.Empty
    Public CustomClientSecret As String = String.Empty
    Public DontUseTrashBox As Boolean = False
    Public UseProperty As Boolean = True
    Public DontCheckHash As Boolean = False
    Public DontRequestGzip As Boolean = False
    Public DontRequestDeflate As Boolean = False
    Public DontRequestBrotli As Boolean = False

    Public Overrides Sub Reset()
        MyBase.Reset()
        ' Clearing the throttle time makes the next RefreshAccessToken call contact the service at
        ' once.
        RefreshInvalidTime = Date.MinValue
    End Sub

    ''' <summary>
    ''' Until this time, refresh requests are skipped; Date.MinValue means there is no throttle.
    ''' </summary>
    Private RefreshInvalidTime As Date = Date.MinValue

    Public Sub RefreshAccessToken()
        SyncLock SyncObject
            ' Because of the lock, concurrent callers are handled one at a time. If a refresh
            ' finishes at time T, every call before T plus 10 seconds returns here, so the callers
            ' queued behind it do not refresh again.
            If Date.Now < RefreshInvalidTime Then Exit Sub
            Dim fs As GoogledriveFs = InnerGetClient()
            fs.GroupName = "Auth"
            Dim token() As String = fs.RefreshAccessToken()
            SetUserPass(token(0), token(1))
            ' Only the Normal state is raised to NeedPersist, and Temporary is left as it is.
            If Me.PersistState = PersistStateType.Normal Then
                Me.PersistState = PersistStateType.NeedPersist
            End If
            ' The window is set only after a successful refresh; if the refresh throws, the time
            ' stays as it was and the next call tries again.
            RefreshInvalidTime = Date.Now.AddSeconds(10)
        End SyncLock
    End Sub

    Public Overrides Function GetExtensionMethod(ris() As ResourceInfo) As FsSpecificContextMenuItem()
        ' When AutoSplit or encryption is on, Nothing is returned rather than an empty array.
        If AutoSplit Then Return Nothing
        If Me.UseEncryption Then Return Nothing

        Dim ret As New List(Of FsSpecificContextMenuItem)
        ' Both handlers start at index 1, so the first element is never acted on. For that reason
        ' the menu needs at least two elements and a tagged Id on the first one.
        If ris.Length >= 2 AndAlso ris(0).Id.Tag IsNot Nothing Then
            ret.Add(New FsSpecificContextMenuItem("Create SharedLink", True, AddressOf CreateSharedLinkEvent))
            ret.Add(New FsSpecificContextMenuItem("Delete SharedLink", True, AddressOf DeleteSharedLinkEvent))
        End If
        Return ret.ToArray
    End Function


    Private Sub CreateSharedLinkEvent(sender As Object, e As ResourceInfoEventArgs)
        If MessageBox.Show("SharedLinks of selected resources will be created.", "Create SharedLink Confirm", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> Windows.Forms.DialogResult.OK Then Return

        Dim fs As GoogledriveFs = CType(e.Fs, GoogledriveFs)
        Dim targets() As ResourceInfo = e.ResourceInfos
        Dim ret As New List(Of String)

        ' Each failure is caught per item and recorded as "error" with an empty link, so one bad
        ' item does not stop the rest. Each row is path, tab, status, tab, link.
        For i = 1 To targets.Length - 1
            Dim link As String = ""
            Dim stat As String = "error"
            Try
                link = fs.CreateSharedLink(targets(i).Id).AbsoluteUri
                stat = "created"
            Catch ex As Exception
            End Try
            ret.Add(targets(i).Id.Uri.LocalPath + vbTab + stat + vbTab + link)
        Next

        ' If sender is not a Form, the list window is shown without an owner.
        Dim form As Form = TryCast(sender, Form)
        Dim frm As New LinkListForm()
        frm.Data = ret.ToArray()
        frm.Icon = GetDefaultFavicon()
        frm.Text = "SharedLinks"
        frm.Show(form)
    End Sub

    Private Sub DeleteSharedLinkEvent(sender As Object, e As ResourceInfoEventArgs)
        If MessageBox.Show("SharedLinks of selected resources will be deleted.", "Delete SharedLink Confirm", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> Windows.Forms.DialogResult.OK Then Return

        Dim fs As GoogledriveFs = CType(e.Fs, GoogledriveFs)
        Dim targets() As ResourceInfo = e.ResourceInfos
        Dim ret As New List(Of String)

        Dim countOk As Integer = 0
        Dim countError As Integer = 0
        ' Successes and failures are only counted; the summary does not say which items failed.
        For i = 1 To targets.Length - 1
            Dim link As Uri = Nothing
            Try
                fs.DeleteSharedLink(targets(i).Id)
                countOk += 1
            Catch ex As Exception
                countError += 1
            End Try
        Next

        MessageBox.Show("SharedLinks are deleted." + vbCrLf + "Deleted: " + countOk.ToString + vbCrLf + "Error: " + countError.ToString())
    End Sub
End Class
