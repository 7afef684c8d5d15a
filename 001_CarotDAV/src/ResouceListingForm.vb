' Progress dialog for a resource listing that runs on a separate thread. A timer polls the shared
' pDataObject every 200 ms and copies its counters into the text boxes. When the thread has ended,
' the dialog closes with OK; the cancel button closes it with Cancel. The caller must set
' pDataObject and Thread before the form is shown, because each tick dereferences both.
Option Strict On

Public Class ResouceListingForm

    Friend pDataObject As CarotDAVDataObject
    Public Thread As System.Threading.Thread
    Private pTaskbarButtonCreated As Boolean = False

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' The flag is set once and never reset. Callers read it through TaskbarButtonCreated.
        If m.Msg = TaskbarManager.TaskbarButtonCreatedMessage Then
            pTaskbarButtonCreated = True
        End If
        MyBase.WndProc(m)
    End Sub
    Public ReadOnly Property TaskbarButtonCreated() As Boolean
        Get
            Return pTaskbarButtonCreated
        End Get
    End Property

    Private Sub ListingResoucesForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Polling starts only after the form is visible.
        Timer1.Interval = 200
        Timer1.Start()
    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        ' Closing here does not stop Thread.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Only targetid is read under the lock. sizes is read with Interlocked.Read because a
        ' 64-bit read is not atomic in a 32-bit process.
        SyncLock pDataObject.syncobject
            Me.TextBoxUri.Text = pDataObject.targetid.ToString()
        End SyncLock
        ' "#,0" with the invariant culture groups thousands, so 1234567 shows as "1,234,567"
        ' whatever the user's locale.
        Me.TextBoxFiles.Text = pDataObject.files.ToString("#,0", System.Globalization.CultureInfo.InvariantCulture)
        Me.TextBoxFoldes.Text = pDataObject.folders.ToString("#,0", System.Globalization.CultureInfo.InvariantCulture)
        Me.TextBoxRestFolders.Text = pDataObject.restfolders.ToString("#,0", System.Globalization.CultureInfo.InvariantCulture)
        Me.TextBoxTotalSize.Text = System.Threading.Interlocked.Read(pDataObject.sizes).ToString("#,0", System.Globalization.CultureInfo.InvariantCulture)

        ' The checks run after the text boxes are filled, so the final counts are shown before the
        ' dialog closes.
        If Thread.IsAlive = False Then
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub ResouceListingForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.CarotDAV
    End Sub
End Class
