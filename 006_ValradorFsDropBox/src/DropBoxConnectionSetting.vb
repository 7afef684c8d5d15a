''' <summary>
''' Holds the connection options for a Dropbox-scheme file system and turns them into configured
''' DropBoxFs clients, copying the hash and compression flags, the proxy and the timeouts onto each
''' new client. DoAuthorization runs an OAuth2 dialog, exchanges the returned code for a token pair
''' through a fresh client, stores it with SetUserPass and records whether it should be persisted.
''' GetExtensionMethod adds context-menu entries whose handlers cast the event's file system to
''' DropBoxFs to create, look up or delete shared links, or to save a remote URL into a folder.
''' </summary>
<Serializable()>
Public Class DropBoxConnectionSetting
    Inherits ConnectionSettingBase
    Public DontCheckHash As Boolean
    Public DontRequestGzip As Boolean
    Public DontRequestDeflate As Boolean
    Public DontRequestBrotli As Boolean
    Private IsTemporary As Boolean = False
    Public Sub New()
        MyBase.New()
        ' Runs on every construction, so each new instance registers the parser for the scheme
        ' with port 443 before any Uri of that scheme is parsed through it.
        NoHostRootedUriParser.Register(DropBoxFs.Scheme, 443)
        ReadWriteTimeout = 60000
        ConnectTimeout = 60000
        DontCheckHash = False
        DontRequestGzip = False
        DontRequestDeflate = False
        DontRequestBrotli = False
    End Sub

    Public Shared ReadOnly Property TypeName As String
        Get
            Return "DropBox"
        End Get
    End Property

    ''' <summary>
    ''' Accepts only a Uri whose scheme equals DropBoxFs.Scheme; on False, c is left untouched.
    ''' </summary>
    Public Shared Function TryCreate(target As Uri, ByRef c As ConnectionSettingBase) As Boolean
        If target.Scheme = DropBoxFs.Scheme Then
            c = New DropBoxConnectionSetting
            c.TargetUri = target
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function GetDefaultFavicon() As Icon
        Return My.Resources.Dropbox
    End Function

    Public Overrides ReadOnly Property SecureType As SecureType
        Get
            Return Valrador.Fs.SecureType.Secure
        End Get
    End Property

    Public Overrides Function GetBaseClient() As FsBase
        Return InnerGetClient()
    End Function

    ''' <summary>
    ''' Builds a new client on each call, so later changes to these settings never reach a client
    ''' that was already returned.
    ''' </summary>
    Public Function InnerGetClient() As DropBoxFs
        Dim c As DropBoxFs = New DropBoxFs(Me)
        c.DontCheckHash = DontCheckHash
        c.DontRequestGzip = DontRequestGzip
        c.DontRequestDeflate = DontRequestDeflate
        c.DontRequestBrotli = DontRequestBrotli

        If Proxy = ProxyType.Default Then
            c.Proxy = System.Net.WebRequest.GetSystemWebProxy
        ElseIf Proxy = ProxyType.Specify Then
            Dim domindex As Integer = ProxyUserName.IndexOf("\")
            Dim credential As System.Net.NetworkCredential
            If domindex >= 0 Then
                credential = New System.Net.NetworkCredential(ProxyUserName.Substring(domindex + 1), ProxyPassword, ProxyUserName.Substring(0, domindex))
            Else
                credential = New System.Net.NetworkCredential(ProxyUserName, ProxyPassword)
            End If
            c.Proxy = New System.Net.WebProxy(ProxyUri, ProxyByPassLocal, ProxyByPassList, credential)
        Else
            c.Proxy = Nothing
        End If
        c.ConnectTimeout = ConnectTimeout
        c.ReadWriteTimeout = ReadWriteTimeout
        Return c
    End Function

    Public Overrides Function GetSettingForm() As System.Windows.Forms.Form
        Return New DropBoxConnectionSettingForm
    End Function

    Public Overrides Function DoAuthorization(mainform As System.Windows.Forms.Form, target As Uri, PersistSelectable As Boolean) As Boolean
        Using f As New OAuth2Dialog
            f.Target = target.ToString
            f.AuthorizationEndpoint = DropBoxFs.CreateAuthUri()

            ' The remember choice is offered only when persistence is selectable and saving is
            ' allowed; otherwise Remember is forced to True with the box hidden.
            If PersistSelectable AndAlso DontSave = False Then
                f.ShowRememberCheckBox = True
                f.Remember = False
            Else
                f.ShowRememberCheckBox = False
                f.Remember = True
            End If

' Any exception while exchanging the code is shown, and the dialog opens again. Only closing it
' without OK leaves the method, and that returns False.
retryDialog:
            If f.ShowDialog(mainform) = DialogResult.OK Then
                Dim token() As String
                Try
                    Dim cc As DropBoxFs = InnerGetClient()
                    ' The token exchange runs on a separate client tagged with the "Auth" group
                    ' rather than on any client already in use.
                    cc.GroupName = "Auth"
                    token = cc.GetAccessToken(f.Code)
                Catch ex As Exception
                    MessageBox.Show(mainform, ex.Message)
                    GoTo retryDialog
                End Try
                ' The exchange is expected to return at least two strings, which become the stored
                ' user and password.
                SetUserPass(token(0), token(1))

                If f.Remember Then
                    PersistState = PersistStateType.NeedPersist
                Else
                    PersistState = PersistStateType.Temporary
                End If
                ' Kept separately from PersistState so that Reset can clear it after the base
                ' reset.
                IsTemporary = Not f.Remember
                Return True
            End If
        End Using
        Return False
    End Function

    Public Overrides Sub Reset()
        MyBase.Reset()
        IsTemporary = False
    End Sub

    Public Overrides Function GetExtensionMethod(ris() As ResourceInfo) As FsSpecificContextMenuItem()
        ' No Dropbox-specific items are offered when the connection uses AutoSplit or encryption.
        If AutoSplit Then Return Nothing
        If Me.UseEncryption Then Return Nothing
        Dim l As New List(Of FsSpecificContextMenuItem)
        ' The shared-link handlers skip entry 0 and act on entries 1 onward, so they are added
        ' only when at least two entries are present.
        If ris.Length >= 2 Then
            l.Add(New FsSpecificContextMenuItem("Create SharedLink", True, AddressOf CreateSharedLinkEvent))
            l.Add(New FsSpecificContextMenuItem("Delete SharedLink", True, AddressOf DeleteSharedLinkEvent))
        End If
        l.Add(New FsSpecificContextMenuItem("Save from URL", True, AddressOf SaveUrlEvent))
        Return l.ToArray()
    End Function

    Private Sub CreateSharedLinkEvent(ByVal sender As Object, ByVal e As ResourceInfoEventArgs)
        ' Button2 makes Cancel the default, so pressing Enter does not create links.
        If MessageBox.Show("SharedLinks of selected resources will be created.", "Create SharedLink Confirm", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2) <> Windows.Forms.DialogResult.OK Then Exit Sub
        Dim fs As DropBoxFs = DirectCast(e.Fs, DropBoxFs)
        Dim ris As ResourceInfo() = e.ResourceInfos
        Dim re As New List(Of String)
        For i = 1 To ris.Length - 1
            Dim s As String = ""
            Dim msg As String = "error"
            Try
                s = fs.CreateSharedLink(ris(i).Id, Nothing).AbsoluteUri
                msg = "created"
            Catch ex As Exception
                Try
                    s = fs.GetSharedLink(ris(i).Id).AbsoluteUri
                    msg = "exists"
                Catch ex2 As Exception
                End Try
            End Try
            ' Each row is tab-separated: local path, status, then the link, which is empty when
            ' both calls failed.
            re.Add(ris(i).Id.Uri.LocalPath & vbTab & msg & vbTab & s)

        Next
        ' Parent is Nothing when the sender is not a Form, and the list then opens without an
        ' owner.
        Dim parent As Form = TryCast(sender, Form)
        Dim f As New LinkListForm
        f.Data = re.ToArray
        f.Icon = GetDefaultFavicon()
        f.Text = "SharedLinks"
        f.Show(parent)
    End Sub

    Private Sub DeleteSharedLinkEvent(ByVal sender As Object, ByVal e As ResourceInfoEventArgs)
        If MessageBox.Show("SharedLinks of selected resources will be deleted.", "Delete SharedLink Confirm", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2) <> Windows.Forms.DialogResult.OK Then Exit Sub
        Dim fs As DropBoxFs = DirectCast(e.Fs, DropBoxFs)
        Dim ris As ResourceInfo() = e.ResourceInfos
        Dim re As New List(Of String)
        Dim deleted As Integer = 0
        Dim err As Integer = 0
        Dim no As Integer = 0
        For i = 1 To ris.Length - 1
            Dim s As Uri = Nothing
            ' Any lookup failure is counted as having no link, the same as a Nothing result.
            Try
                s = fs.GetSharedLink(ris(i).Id)
            Catch ex2 As Exception
            End Try
            If s Is Nothing Then
                no += 1
            Else
                Try
                    fs.DeleteSharedLink(s)
                    deleted += 1
                Catch ex As Exception
                    err += 1
                End Try
            End If
        Next
        MessageBox.Show("SharedLinks are deleted." & vbCrLf & "Deleted: " & deleted.ToString & vbCrLf & "No ShareLink: " & no.ToString & vbCrLf & "Error: " & err.ToString)
    End Sub

    Private Sub SaveUrlEvent(ByVal sender As Object, ByVal e As ResourceInfoEventArgs)
        Using f As New URLUploadForm
            If f.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub
            Dim fs As DropBoxFs = DirectCast(e.Fs, DropBoxFs)
            Dim name As String = f.TargetPath.Trim
            ' A blank target name falls back to the last name in the source URL.
            If name = "" Then name = UriUtil.GetLastName(f.TargetUri)
            Try
                ' The new file is placed under the Uri of entry 0, combined with the chosen name.
                fs.SaveUrl(UriUtil.CombineName(e.ResourceInfos(0).Id.Uri, name), f.TargetUri)
                MessageBox.Show("URL are saved.")
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        End Using
    End Sub

End Class
