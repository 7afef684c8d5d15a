' Holds the connection settings for this cloud drive file system and turns them into configured
' SkyDriveFs clients. TryCreate accepts either of two URI schemes and rewrites the second to the
' first. The constructor registers both schemes and sets defaults that InnerGetClient copies, with
' proxy and timeouts, onto each new client. The OAuth dialog and the token refresh both use such a
' client to get a token pair, which is stored with SetUserPass. GetExtensionMethod adds context
' menu items whose handlers create or delete view or edit sharing links for the selected
' resources.
Imports Valrador.Fs
Imports Valrador.Fs.HttpHelper
Imports System.Collections.Generic

<Serializable()>
Public Class SkyDriveConnectionSetting : Inherits ConnectionSettingBase
#Region "Type Converter"
    Public Shared ReadOnly Property TypeName() As String
        Get
            Return "OneDrive"
        End Get
    End Property

    ''' <summary>
    ''' A URI with SchemeSkyDrive is rebuilt by UriBuilder with only the scheme swapped, so every
    ''' setting created here carries SkyDriveFs.Scheme. For any other scheme, c is left untouched
    ''' and False is returned.
    ''' </summary>
    Public Shared Shadows Function TryCreate(ByVal target As Uri, ByRef c As ConnectionSettingBase) As Boolean
        If target.Scheme = SkyDriveFs.Scheme Then
            ' The setting is constructed before TargetUri is assigned, so the constructor has
            ' already registered both schemes with NoHostRootedUriParser.
            c = New SkyDriveConnectionSetting()
            c.TargetUri = target
            Return True
        ElseIf target.Scheme = SkyDriveFs.SchemeSkyDrive Then
            c = New SkyDriveConnectionSetting()
            Dim ub As New UriBuilder(target)
            ub.Scheme = SkyDriveFs.Scheme
            c.TargetUri = ub.Uri
            Return True
        End If
        Return False
    End Function

    Public Shadows Shared Function GetDefaultFavicon() As System.Drawing.Icon
        Return My.Resources.SkyDrive
    End Function
#End Region

    Public Sub New()
        ' Both schemes are registered with port 443 on every construction, not once per process.
        NoHostRootedUriParser.Register(SkyDriveFs.Scheme, 443)
        NoHostRootedUriParser.Register(SkyDriveFs.SchemeSkyDrive, 443)
        ' Both timeouts start at 30000, and InnerGetClient copies them to each client.
        Me.ReadWriteTimeout = 30000
        Me.ConnectTimeout = 30000
        Me.AutoSplit = False
        Me.SplitSizeMB = 100
        Me.AddDummyExtension = False
        Me.LongFileNameResumeUploadWorkaround = True
        Me.DontCheckHash = False
        Me.DontRequestGzip = False
        Me.DontRequestDeflate = False
        Me.DontRequestBrotli = False
    End Sub

    Public Overrides ReadOnly Property SecureType() As SecureType
        Get
            Return SecureType.Secure
        End Get
    End Property

    Public Overrides Function GetBaseClient() As Valrador.Fs.FsBase
        Return Me.InnerGetClient
    End Function
    ''' <summary>
    ''' Each call builds a separate client from the current field values. A later change to a
    ''' setting does not reach clients that already exist.
    ''' </summary>
    Public Function InnerGetClient() As SkyDriveFs
        Dim fs As New SkyDriveFs(Me)
        fs.AddDummyExtension = Me.AddDummyExtension
        fs.LongFilenameResumeUploadWorkaround = Me.LongFileNameResumeUploadWorkaround
        fs.DontCheckHash = Me.DontCheckHash
        fs.DontRequestGzip = Me.DontRequestGzip
        fs.DontRequestDeflate = Me.DontRequestDeflate
        fs.DontRequestBrotli = Me.DontRequestBrotli
        ' Default uses the system proxy, Specify builds one from the stored fields, and any other
        ' value means no proxy.
        If Me.Proxy = ProxyType.Default Then
            fs.Proxy = System.Net.WebRequest.GetSystemWebProxy()
        ElseIf Me.Proxy = ProxyType.Specify Then
            Dim domainIndex As Integer = Me.ProxyUserName.IndexOf("\")
            Dim networkCredential As System.Net.NetworkCredential
            If domainIndex >= 0 Then
                networkCredential = New System.Net.NetworkCredential(Me.ProxyUserName.Substring(domainIndex + 1), Me.ProxyPassword, Me.ProxyUserName.Substring(0, domainIndex))
            Else
                networkCredential = New System.Net.NetworkCredential(Me.ProxyUserName, Me.ProxyPassword)
            End If
            fs.Proxy = New System.Net.WebProxy(Me.ProxyUri, Me.ProxyByPassLocal, Me.ProxyByPassList, networkCredential)
        Else
            fs.Proxy = Nothing
        End If
        fs.ConnectTimeout = Me.ConnectTimeout
        fs.ReadWriteTimeout = Me.ReadWriteTimeout
        Return fs
    End Function
    Public Overrides Function GetSettingForm() As System.Windows.Forms.Form
        Return New SkyDriveConnectionSettingForm()
    End Function

    ''' <summary>
    ''' Records that the user chose not to remember the token, so RefreshAccessToken does not mark
    ''' the setting for persisting.
    ''' </summary>
    Dim IsTemporary As Boolean = False
    Public Overrides Function DoAuthorization(ByVal mainform As System.Windows.Forms.Form, ByVal target As Uri, ByVal PersistSelectable As Boolean) As Boolean
        Using dialog As New OAuth2Dialog
            dialog.Target = target.ToString()
            dialog.AuthorizationEndpoint = SkyDriveFs.CreateAuthUri()
            ' The remember box is offered only when the caller allows persistence and DontSave is
            ' off. Otherwise Remember is forced False and the state becomes Temporary.
            If PersistSelectable AndAlso Not Me.DontSave Then
                dialog.ShowRememberCheckBox = True
                dialog.Remember = True
            Else
                dialog.ShowRememberCheckBox = False
                dialog.Remember = False
            End If

            ' A failed token exchange shows its message and then the dialog again. The method
            ' returns False only when the user leaves the dialog without OK.
            While dialog.ShowDialog(mainform) = DialogResult.OK
                Dim result As String()
                Try
                    ' A fresh client in the "Auth" group performs each exchange attempt, so a
                    ' failed attempt leaves nothing behind for the next one.
                    Dim client As SkyDriveFs = Me.InnerGetClient()
                    client.GroupName = "Auth"
                    result = client.GetAccessToken(dialog.Code)
                Catch ex As Exception
                    MessageBox.Show(mainform, ex.Message)
                    Continue While
                End Try
                ' The first two elements of the exchange result are stored as the user and
                ' password pair.
                Me.SetUserPass(result(0), result(1))
                If dialog.Remember Then
                    Me.PersistState = ConnectionSettingBase.PersistStateType.NeedPersist
                Else
                    Me.PersistState = ConnectionSettingBase.PersistStateType.Temporary
                End If
                IsTemporary = Not dialog.Remember
                Return True
            End While
        End Using
        Return False
    End Function
    Public Overrides Sub Reset()
        MyBase.Reset()
        IsTemporary = False
        ' Clearing the time lets the next RefreshAccessToken call refresh at once.
        RefreshInvalidTime = Nothing
    End Sub

    ''' <summary>
    ''' Nothing is Date.MinValue, so the first refresh always proceeds.
    ''' </summary>
    Dim RefreshInvalidTime As Date = Nothing
    Public Sub RefreshAccessToken()
        ' The lock serializes refreshes. A caller that waited on it finds the 10 second window set
        ' and returns without a second refresh.
        SyncLock SyncObject
            If Date.Now < RefreshInvalidTime Then
                Return
            End If

            Dim client As SkyDriveFs = Me.InnerGetClient()
            client.GroupName = "Auth"

            Dim result As String() = client.RefreshAccessToken()
            Me.SetUserPass(result(0), result(1))
            If Not IsTemporary Then Me.PersistState = ConnectionSettingBase.PersistStateType.NeedPersist

            ' For example, a refresh at 12:00:00 makes calls before 12:00:10 return early.
            RefreshInvalidTime = Date.Now.AddSeconds(10)
        End SyncLock
    End Sub

    Public AddDummyExtension As Boolean
    Public LongFileNameResumeUploadWorkaround As Boolean
    Public DontCheckHash As Boolean
    Public DontRequestGzip As Boolean
    Public DontRequestDeflate As Boolean
    Public DontRequestBrotli As Boolean

    Public Overrides Function GetExtensionMethod(ris() As Valrador.Fs.ResourceInfo) As Valrador.Fs.FsSpecificContextMenuItem()
        ' With AutoSplit or encryption on, Nothing is returned instead of an empty array.
        If Me.AutoSplit Then Return Nothing
        If Me.UseEncryption Then Return Nothing

        Dim result As New List(Of FsSpecificContextMenuItem)
        ' The handlers start at index 1, so at least two entries are needed for one resource to be
        ' processed. With three entries, indices 1 and 2 are handled.
        If ris.Length >= 2 Then
            result.Add(New FsSpecificContextMenuItem("Get View Link", True, AddressOf CreateSharingLinkEvent, "view"))
            result.Add(New FsSpecificContextMenuItem("Delete View Link", True, AddressOf DeleteSharingLinkEvent, "view"))
            result.Add(New FsSpecificContextMenuItem("Get Edit Link", True, AddressOf CreateSharingLinkEvent, "edit"))
            result.Add(New FsSpecificContextMenuItem("Delete Edit Link", True, AddressOf DeleteSharingLinkEvent, "edit"))
        End If

        Return result.ToArray()
    End Function

    Private Sub CreateSharingLinkEvent(ByVal sender As Object, ByVal e As Valrador.Fs.ResourceInfoEventArgs)
        Dim fs As SkyDriveFs = DirectCast(e.Fs, SkyDriveFs)
        Dim ris As ResourceInfo() = e.ResourceInfos

        Dim list As New List(Of String)
        Dim editable As Boolean = False

        ' Only the tag "edit" selects edit links. Any other tag, including Nothing, selects view
        ' links.
        Select Case TryCast(e.Tag, String)
            Case "edit"
                ' The default button is Cancel, so pressing Enter does not create links.
                If MessageBox.Show("Edit Links of selected resources will be created.", "Create Link Confirm", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> Windows.Forms.DialogResult.OK Then
                    Return
                Else
                    editable = True
                End If
            Case Else
                If MessageBox.Show("View Links of selected resources will be created.", "Create Link Confirm", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> Windows.Forms.DialogResult.OK Then
                    Return
                Else
                    editable = False
                End If
        End Select

        For i As Integer = 1 To ris.Length - 1
            ' A failed creation keeps this default, so the row reads path, "error", empty link,
            ' with the same tab-separated columns as a successful row.
            Dim str As String = "error" & vbTab

            Try
                Dim link As SkyDriveFs.SharingLink = fs.CreateSharingLink(ris(i).Id, editable)
                str = link.state & vbTab & link.link.AbsoluteUri
            Catch ex As Exception

            End Try
            list.Add(ris(i).Id.Uri.LocalPath & vbTab & str)
        Next

        ' If sender is not a Form, parentForm is Nothing and the list window opens without an
        ' owner.
        Dim parentForm As Form = TryCast(sender, Form)
        Dim listF As New LinkListForm()
        listF.Data = list.ToArray()
        listF.Icon = GetDefaultFavicon()
        listF.Text = "Sharing Links"
        listF.Show(parentForm)
    End Sub

    Private Sub DeleteSharingLinkEvent(ByVal sender As Object, ByVal e As Valrador.Fs.ResourceInfoEventArgs)
        Dim fs As SkyDriveFs = DirectCast(e.Fs, SkyDriveFs)
        Dim ris As ResourceInfo() = e.ResourceInfos

        Dim list As New List(Of String)
        Dim editable As Boolean = False

        Select Case TryCast(e.Tag, String)
            Case "edit"
                If MessageBox.Show("Edit Links of selected resources will be deleted.", "Delete Link Confirm", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> Windows.Forms.DialogResult.OK Then
                    Return
                Else
                    editable = True
                End If
            Case Else
                If MessageBox.Show("View Links of selected resources will be deleted.", "Delete Link Confirm", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> Windows.Forms.DialogResult.OK Then
                    Return
                Else
                    editable = False
                End If
        End Select

        Dim success As Integer = 0
        Dim failure As Integer = 0

        ' success counts deleted links, while failure counts resources whose listing or deletion
        ' threw. Deletions made before a throw stay counted. For example, two matching links with
        ' the second deletion failing gives success 1 and failure 1.
        For i As Integer = 1 To ris.Length - 1
            Dim id As Uri = Nothing

            Try
                Dim links() As SkyDriveFs.SharingLink = fs.GetSharingLinks(ris(i).Id)
                For j As Integer = 0 To links.Length - 1
                    ' Only links whose editable flag matches the chosen kind are deleted, and
                    ' links of the other kind are kept.
                    If links(j).editable = editable Then
                        fs.DeleteSharingLink(ris(i).Id, links(j).id)
                        success += 1
                    End If
                Next
            Catch ex As Exception
                failure += 1
            End Try
        Next

        MessageBox.Show("ShareLinks are revoked." & vbCrLf & "Revoked: " & success.ToString() & vbCrLf & "Error: " & failure.ToString())
    End Sub
End Class
