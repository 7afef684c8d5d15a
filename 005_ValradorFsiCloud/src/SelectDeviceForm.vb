''' <summary>Picks the device that a two-step verification code is sent to.</summary>
Public Class SelectDeviceForm
    Inherits Form

    Private ReadOnly DeviceListBox As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
    ''' <summary>
    ''' OK starts disabled and only tracks the selection, so the dialog cannot be confirmed with no
    ''' device chosen.
    ''' </summary>
    Private ReadOnly OKButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Enabled = False}

    Public Sub New()
        Me.Text = "Select Device"
        Me.ClientSize = New Size(288, 160)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True}
        buttons.Controls.Add(cancel)
        buttons.Controls.Add(OKButton)
        Me.Controls.Add(DeviceListBox)
        Me.Controls.Add(New Label With {.Text = "Send the verification code to:", .Dock = DockStyle.Top})
        Me.Controls.Add(buttons)
        Me.AcceptButton = OKButton
        Me.CancelButton = cancel
        ' This runs on every selection change, including the one that the Devices setter triggers.
        AddHandler DeviceListBox.SelectedIndexChanged, Sub() OKButton.Enabled = DeviceListBox.SelectedItem IsNot Nothing
    End Sub

    Public WriteOnly Property Devices As iCloudFs.Device()
        Set(value As iCloudFs.Device())
            DeviceListBox.Items.Clear()
            DeviceListBox.Items.AddRange(value)
            ' The first device is selected up front, which fires SelectedIndexChanged and enables
            ' OK. With an empty array, OK stays disabled and only Cancel closes the dialog.
            If DeviceListBox.Items.Count > 0 Then DeviceListBox.SelectedIndex = 0
        End Set
    End Property

    Public ReadOnly Property SelectedDevice As iCloudFs.Device
        Get
            ' The cast holds because Devices only ever adds Device items. The list shows each one
            ' through Device.ToString, which returns its name.
            Return DirectCast(DeviceListBox.SelectedItem, iCloudFs.Device)
        End Get
    End Property
End Class
