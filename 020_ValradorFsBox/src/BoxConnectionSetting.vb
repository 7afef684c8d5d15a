' Holds the options for a Box connection and turns them into configured BoxFs clients. TryCreate
' claims URIs whose scheme equals BoxFs.Scheme. InnerGetClient copies this object's flags, proxy
' and timeouts onto each new client. DoAuthorization exchanges an OAuth2 code for values stored
' through SetUserPass, and RefreshAccessToken later renews them under SyncObject, throttled by
' RefreshInvalidTime, which Reset clears. GetExtensionMethod adds shared-link menu items whose
' handlers report the outcome for each resource.
Imports Valrador.Fs

''' <summary>
''' ConnectionSetting of Box
''' </summary>
<Serializable()> _
Public Class BoxConnectionSetting
    Inherits ConnectionSettingBase
    ''' <summary>
    ''' These flags are read only when InnerGetClient builds a client, so a client created earlier
    ''' keeps the values it was given.
    ''' </summary>
    Public DontCheckHash As Boolean
    Public DontRequestGzip As Boolean
    Public DontRequestDeflate As Boolean
    Public DontRequestBrotli As Boolean

    ''' <summary>
    '''  AccessToken refresh invalid time
    ''' </summary>
    Dim RefreshInvalidTime As Date

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' UriParser of box is not have host, it is used file uri as not normal.
        NoHostRootedUriParser.Register(BoxFs.Scheme, 443)
        ' 30 * 1000 gives 30000 for both timeouts, which InnerGetClient passes unchanged to each
        ' client.
        Me.ReadWriteTimeout = 30 * 1000
        Me.ConnectTimeout = 30 * 1000
        Me.DontRequestGzip = False
        Me.DontRequestDeflate = False
        ' Every flag starts False, so a new setting requests each compression and checks hashes
        ' unless the user changes it.
        Me.DontCheckHash = False
        Me.DontRequestGzip = False
        Me.DontRequestDeflate = False
        Me.DontRequestBrotli = False
        ' MinValue means the first RefreshAccessToken call is never skipped, because Date.Now is
        ' never earlier than it.
        RefreshInvalidTime = Date.MinValue
    End Sub

    ''' <summary>
    ''' ConnectionSetting Type Name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property TypeName As String
        Get
            ' Fixed name that identifies this setting type.
            Return "Box"
        End Get
    End Property

    ''' <summary>
    ''' Try Create from Uri
    ''' </summary>
    ''' <param name="target">Target</param>
    ''' <param name="c">Result Instance</param>
    ''' <returns>Success or not</returns>
    ''' <remarks></remarks>
    Public Shared Function TryCreate(target As Uri, ByRef c As ConnectionSettingBase) As Boolean
        ' On a scheme mismatch, c is left untouched and False lets another setting type try the
        ' URI; target must not be Nothing.
        If target.Scheme = BoxFs.Scheme Then
            c = New BoxConnectionSetting
            c.TargetUri = target
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Get Default Favicon
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDefaultFavicon() As Icon
        ' The same icon is also set on the shared-link result form.
        Return My.Resources.Box
    End Function

    ''' <summary>
    ''' SecureType
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property SecureType As SecureType
        Get
            Return SecureType.Secure
        End Get
    End Property

    ''' <summary>
    ''' GetBaseClient
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetBaseClient() As FsBase
        ' Each call returns a newly built client, not a cached one.
        Return InnerGetClient()
    End Function

    ''' <summary>
    ''' GetClient
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InnerGetClient() As BoxFs
        ' A fresh BoxFs per call, so proxy and timeout changes apply only to clients built
        ' afterwards.
        Dim ins As New BoxFs(Me)
        ins.DontRequestGzip = Me.DontRequestGzip
        ins.DontRequestDeflate = Me.DontRequestDeflate
        ins.DontCheckHash = Me.DontCheckHash
        ins.DontRequestGzip = Me.DontRequestGzip
        ins.DontRequestDeflate = Me.DontRequestDeflate
        ins.DontRequestBrotli = Me.DontRequestBrotli
        ' Default uses the system proxy. Any value other than Default or Specify means
        ' no proxy.
        If Me.Proxy = ProxyType.Default Then
            ins.Proxy = System.Net.WebRequest.GetSystemWebProxy
        ElseIf Me.Proxy = ProxyType.Specify Then
            Dim index As Integer = Me.ProxyUserName.IndexOf("\")
            Dim cred As System.Net.NetworkCredential
            If index >= 0 Then
                cred = New System.Net.NetworkCredential(Me.ProxyUserName.Substring(index + 1), Me.ProxyPassword, Me.ProxyUserName.Substring(0, index))
            Else
                cred = New System.Net.NetworkCredential(Me.ProxyUserName, Me.ProxyPassword)
            End If
            ' Bypass-local flag, bypass list and the credential built above all go into a single
            ' WebProxy.
            ins.Proxy = New System.Net.WebProxy(Me.ProxyUri, Me.ProxyByPassLocal, Me.ProxyByPassList, cred)
        Else
            ins.Proxy = Nothing
        End If
        ' Timeouts are copied last, after the proxy is set, and apply the same way in every proxy
        ' branch.
        ins.ConnectTimeout = Me.ConnectTimeout
        ins.ReadWriteTimeout = Me.ReadWriteTimeout
        Return ins
    End Function

    ''' <summary>
    ''' Create SettingForm
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetSettingForm() As Windows.Forms.Form
        Return New BoxConnectionSettingForm
    End Function

    ''' <summary>
    ''' Do OAuth2 Authorization
    ''' </summary>
    ''' <param name="mainform">Parent form</param>
    ''' <param name="target">Request Target Url</param>
    ''' <param name="PersistSelectable">Persist Option Selectable Form or not</param>
    ''' <returns>Success or not</returns>
    ''' <remarks></remarks>
    Public Overrides Function DoAuthorization(mainform As System.Windows.Forms.Form, target As System.Uri, PersistSelectable As Boolean) As Boolean
        ' Auth
        Using frm As New OAuth2Dialog
            ' The target string is only handed to the dialog, and the endpoint comes from BoxFs.
            frm.Target = target.ToString()
            frm.AuthorizationEndpoint = BoxFs.CreateAuthUri
            ' The user may choose to remember only when the caller allows it and DontSave is off;
            ' otherwise the box is hidden and Remember is forced True, which leads to NeedPersist.
            If PersistSelectable AndAlso Not Me.DontSave Then
                frm.ShowRememberCheckBox = True
                frm.Remember = False
            Else
                frm.ShowRememberCheckBox = False
                frm.Remember = True
            End If
            If frm.ShowDialog(mainform) = System.Windows.Forms.DialogResult.OK Then
                Dim cli = Me.InnerGetClient
                ' Same group name that RefreshAccessToken uses for its token requests.
                cli.GroupName = "Auth"
                ' An exception here leaves this method, and Using still disposes the dialog;
                ' otherwise the first two returned values become the stored user and password.
                Dim res = cli.GetAccessToken(frm.Code)
                ' set username password refreshtoken
                Me.SetUserPass(res(0), res(1))
                If frm.Remember Then
                    Me.PersistState = PersistStateType.NeedPersist
                Else
                    ' not remember
                    Me.PersistState = PersistStateType.Temporary
                End If
                Return True
            End If
        End Using
        ' Any dialog result other than OK leaves the stored credentials and PersistState
        ' unchanged.
        Return False
    End Function

    ''' <summary>
    ''' Reset invalid AccessToken, RefreshToken
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Reset()
        MyBase.Reset()
        ' Clearing the time lets the next RefreshAccessToken call request new tokens at once, even
        ' inside the 10 second window.
        Me.RefreshInvalidTime = Date.MinValue
    End Sub

    Public Sub RefreshAccessToken()
        ' The lock serializes refreshes: if two threads arrive together, the first refreshes and
        ' sets the time to Now+10s, and the second then finds Now earlier than that and returns
        ' without another request.
        SyncLock Me.SyncObject
            ' 10 sec rule, Reset で、無効になっていて、あらたにリクエストすべきとなった時刻より前なら何もしない
            If Date.Now < Me.RefreshInvalidTime Then
                Exit Sub
            End If
            Dim cli = Me.InnerGetClient()
            cli.GroupName = "Auth"
            ' If this throws, RefreshInvalidTime is not moved, so the next call tries again.
            Dim res = cli.RefreshAccessToken()
            ' set username password refreshtoken
            Me.SetUserPass(res(0), res(1))
            ' Only Normal is upgraded. A Temporary chosen in the dialog is kept.
            If Me.PersistState = PersistStateType.Normal Then
                ' Normal becomes NeedPersist so the renewed tokens get saved; Temporary and
                ' NeedPersist stay as they are.
                Me.PersistState = PersistStateType.NeedPersist
            End If
            ' 10 sec rule を設定
            Me.RefreshInvalidTime = Date.Now.AddSeconds(10)
        End SyncLock
    End Sub

    ''' <summary>
    ''' GetExtensionMethod
    ''' </summary>
    ''' <param name="ris"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetExtensionMethod(ris() As ResourceInfo) As FsSpecificContextMenuItem()
        ' No Box-specific items are offered when AutoSplit or UseEncryption is on.
        If Me.AutoSplit Then
            Return Nothing
        End If
        If Me.UseEncryption Then
            Return Nothing
        End If
        Dim l As New List(Of FsSpecificContextMenuItem)
        ' Both handlers start at index 1, so fewer than two entries gives an empty array instead
        ' of items that would act on nothing.
        If ris.Length >= 2 Then
            l.Add(New FsSpecificContextMenuItem("Create Shared Link", True, AddressOf Me.CreateSharedLinkEvent))
            l.Add(New FsSpecificContextMenuItem("Revoke Shared Link", True, AddressOf Me.DeleteSharedLinkEvent))
        End If
        Return l.ToArray
    End Function

    Private Sub CreateSharedLinkEvent(sender As Object, e As ResourceInfoEventArgs)
        If System.Windows.Forms.MessageBox.Show("SharedLinks of selected resources will be created.", _
                                                "Create SharedLink Confirm", _
                                                System.Windows.Forms.MessageBoxButtons.OKCancel, _
                                                System.Windows.Forms.MessageBoxIcon.Exclamation, _
                                                System.Windows.Forms.MessageBoxDefaultButton.Button2) _
        <> System.Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If
        Dim bfs = DirectCast(e.Fs, BoxFs)
        Dim ris() As ResourceInfo = e.ResourceInfos
        Dim res As New List(Of String)
        ' Element 0 is skipped; with three entries, indices 1 and 2 are processed.
        For i = 1 To ris.Length - 1
            Dim url As String = ""
            Dim mes As String = "error"
            Try
                ' A failure is swallowed, so that row keeps "error" and an empty URL and the loop
                ' goes on.
                url = bfs.CreateSharedLink(ris(i).Id, Nothing).AbsoluteUri
                mes = "created"
            Catch ex As Exception
            End Try
            ' Each row holds three fields separated by tabs: local path, status, then URL.
            res.Add(ris(i).Id.Uri.LocalPath & vbTab & mes & vbTab & url)
        Next
        ' owner is Nothing when sender is not a Form, and the result window then opens without an
        ' owner.
        Dim owner = TryCast(sender, System.Windows.Forms.Form)
        Dim frm = New LinkListForm
        frm.Data = res.ToArray
        frm.Icon = GetDefaultFavicon()
        frm.Text = "Shared Links"
        ' Show, not ShowDialog, so the list stays open without blocking the caller.
        frm.Show(owner)
    End Sub

    Private Sub DeleteSharedLinkEvent(sender As Object, e As ResourceInfoEventArgs)
        If System.Windows.Forms.MessageBox.Show("SharedLinks of selected resources will be deleted.", _
                                                "Delete SharedLink Confirm", _
                                                System.Windows.Forms.MessageBoxButtons.OKCancel, _
                                                System.Windows.Forms.MessageBoxIcon.Exclamation, _
                                                System.Windows.Forms.MessageBoxDefaultButton.Button2) _
        <> System.Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If
        Dim bfs = DirectCast(e.Fs, BoxFs)
        Dim ris() As ResourceInfo = e.ResourceInfos
        Dim res As New List(Of String)
        Dim success As Integer = 0
        Dim fault As Integer = 0
        ' Uses the same index 1 start as creation, and counts each resource as either success or
        ' fault.
        For i = 1 To ris.Length - 1
            Dim url As Uri = Nothing
            Try
                bfs.DeleteSharedLink(ris(i).Id)
                success += 1
            Catch ex As Exception
                fault += 1
            End Try
        Next
        ' Only the totals are shown, so this message does not say which resources failed.
        System.Windows.Forms.MessageBox.Show("SharedLinks are Deleted." & vbCrLf & _
        "Deleted: " & success.ToString & vbCrLf & "Error: " & fault.ToString)
    End Sub

End Class
