' Shows an animated figure in a borderless, per-pixel-transparent window and offers connection
' shortcuts from its context menu. Form_Load positions the window, draws the first frame and
' starts Timer1. Each tick then advances through _bitmaps and pushes the frame to the window
' through SetBitmap. The context menu is filled from pSetting, so the caller must assign pSetting
' before the form loads. Choosing an entry opens a MainForm bound to that setting.
Imports System.Runtime.InteropServices
Public Class PronamaChan

#Region "Import(From DLL)"
    Private Const WS_EX_LAYERED As Integer = &H80000
    Private Const WS_BORDER As Integer = &H800000
    Private Const WS_THICKFRAME As Integer = &H40000

    Private Const AC_SRC_OVER As Byte = &H0
    Private Const AC_SRC_ALPHA As Byte = &H1
    Private Const ULW_COLORKEY = &H1
    Private Const ULW_ALPHA = &H2
    Private Const ULW_OPAQUE = &H4

    Private Const WM_NCHITTEST As Integer = &H84
    Private Const HTCAPTION As Integer = 2

    <DllImport("gdi32.dll", EntryPoint:="DeleteObject")>
    Private Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean

    End Function
    <DllImport("gdi32.dll", EntryPoint:="SelectObject", SetLastError:=True,
        ExactSpelling:=True)>
    Public Shared Function SelectObject(ByVal hDC As IntPtr,
        ByVal hObject As IntPtr) As IntPtr
    End Function
    <DllImport("user32.dll", EntryPoint:="UpdateLayeredWindow", SetLastError:=True,
        ExactSpelling:=True)>
    Public Shared Function UpdateLayeredWindow(hwnd As IntPtr, hdcDst As IntPtr,
        <[In]()> ByRef pptDst As Point, <[In]()> ByRef psize As Size, hdcSrc As IntPtr,
        <[In]()> ByRef pptSrc As Point, ByRef crKey As Integer,
        <[In]()> ByRef pblend As BLENDFUNCTION, dwFlags As Integer) As Boolean
    End Function
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure BLENDFUNCTION
        Public BlendOp As Byte
        Public BlendFlags As Byte
        Public SourceConstantAlpha As Byte
        Public AlphaFormat As Byte
    End Structure
#End Region

    ''' <summary>
    ''' Pointer position in client coordinates, saved on MouseDown and used as the drag anchor.
    ''' </summary>
    Private mousePoint As Drawing.Point
    Private Sub Form1_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove

        ' Dragging with the left button shifts the window by the pointer's offset from the anchor.
        ' Because the window follows the pointer, e.X stays close to mousePoint.X while the drag
        ' lasts.
        If (e.Button And MouseButtons.Left) = MouseButtons.Left Then

            Me.Left += e.X - mousePoint.X
            Me.Top += e.Y - mousePoint.Y
        End If

    End Sub

    Private Sub Form1_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        mousePoint.X = e.X
        mousePoint.Y = e.Y
    End Sub

    ''' <summary>
    ''' Frame order and per-frame delays share indices, and _count is the current index into both.
    ''' </summary>
    Private _bitmaps As Bitmap()
    Private _intervals As Integer()
    Private _count As Integer

    Private _rnd As Random = New Random

    Friend pSetting As WebDAVClientSetting

    Protected Overrides ReadOnly Property CreateParams As CreateParams

        Get

            Dim cp As CreateParams = MyBase.CreateParams
            ' UpdateLayeredWindow in SetBitmap needs the layered extended style. Removing the
            ' border and the resizing frame leaves only the bitmap visible.
            cp.ExStyle = cp.ExStyle Or WS_EX_LAYERED
            cp.Style = cp.Style And (Not WS_BORDER)
            cp.Style = cp.Style And (Not WS_THICKFRAME)

            Return cp
        End Get
    End Property

    Protected Overrides Sub WndProc(ByRef m As Message)

        MyBase.WndProc(m)

    End Sub

    Private Sub Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' The frames run 0, 1, 2, 1, so the animation plays forward and then back to rest.
        _intervals = New Integer() {2500, 100, 100, 100}
        _bitmaps = New Bitmap() {My.Resources.sd0_, My.Resources.sd1_, My.Resources.sd2_, My.Resources.sd1_}
        _count = 0

        ' Places the window in the bottom-right corner of the primary screen's working area, sized
        ' by the first frame.
        Location = New Point(Screen.PrimaryScreen.WorkingArea.Right - _bitmaps(0).Width,
            Screen.PrimaryScreen.WorkingArea.Bottom - _bitmaps(0).Height)
        SetBitmap(_bitmaps(_count))
        Timer1.Start()

        ' With more than 10 settings, the entries go into a "Connect" submenu in list order. With
        ' 1 to 10, each entry is inserted at index 0, so they appear above the separator in
        ' reverse list order. With 0 settings, nothing is added.
        If pSetting.ConnectionSettings.Count > 10 Then
            Dim ConnectionMenu As New ToolStripMenuItem("Connect")
            ContextMenuStrip1.Items.Insert(0, New ToolStripSeparator)
            ContextMenuStrip1.Items.Insert(0, ConnectionMenu)
            For ic As Integer = 0 To pSetting.ConnectionSettings.Count - 1
                ' Only settings whose exact type is the base class are skipped. Subclasses pass
                ' this check.
                If pSetting.ConnectionSettings(ic).GetType Is GetType(Valrador.Fs.ConnectionSettingBase) Then
                    Continue For
                End If
                Dim tsmi As New ToolStripMenuItem
                tsmi.Tag = pSetting.ConnectionSettings(ic)
                tsmi.Text = pSetting.ConnectionSettings(ic).Name
                tsmi.Image = MainForm.GetFavicon(pSetting.ConnectionSettings(ic)).ToBitmap
                AddHandler tsmi.Click, AddressOf ConnectionToolStripMenuItem_Click
                ConnectionMenu.DropDownItems.Add(tsmi)
            Next
        ElseIf pSetting.ConnectionSettings.Count > 0 Then
            ContextMenuStrip1.Items.Insert(0, New ToolStripSeparator)
            For ic As Integer = 0 To pSetting.ConnectionSettings.Count - 1
                If pSetting.ConnectionSettings(ic).GetType Is GetType(Valrador.Fs.ConnectionSettingBase) Then
                    Continue For
                End If
                Dim tsmi As New ToolStripMenuItem
                tsmi.Tag = pSetting.ConnectionSettings(ic)
                tsmi.Text = pSetting.ConnectionSettings(ic).Name
                tsmi.Image = MainForm.GetFavicon(pSetting.ConnectionSettings(ic)).ToBitmap
                AddHandler tsmi.Click, AddressOf ConnectionToolStripMenuItem_Click
                ContextMenuStrip1.Items.Insert(0, tsmi)
            Next
        End If

    End Sub

    Sub SetBitmap(ByVal SrcBmp As Bitmap)
        ' gs gives a screen DC for the destination. gd gives the DC that the source HBITMAP is
        ' selected into.
        Dim gs As Graphics = Graphics.FromHwnd(IntPtr.Zero)
        Dim gd As Graphics = Graphics.FromImage(SrcBmp)
        Dim bmpHanle As IntPtr
        Dim bmpHanleOLD As IntPtr
        Dim hDC As IntPtr = gs.GetHdc
        Dim hdcDest As IntPtr = gd.GetHdc

        ' The alpha-0 background colour keeps the bitmap's own transparency in the HBITMAP.
        bmpHanle = SrcBmp.GetHbitmap(Color.FromArgb(0))
        bmpHanleOLD = SelectObject(hdcDest, bmpHanle)

        Dim blend As New BLENDFUNCTION
        blend.BlendOp = AC_SRC_OVER
        blend.BlendFlags = 0
        ' With a constant alpha of 255 and AC_SRC_ALPHA, each pixel's own alpha alone decides the
        ' blending.
        blend.SourceConstantAlpha = 255
        blend.AlphaFormat = AC_SRC_ALPHA

        Dim result As Boolean = UpdateLayeredWindow(Me.Handle, hDC, Me.Location,
            New Size(SrcBmp.Width, SrcBmp.Height), hdcDest,
            New Point(0, 0), 0, blend, ULW_ALPHA)

        ' The previous object is selected back before the HBITMAP is deleted. After that, the HDCs
        ' are released before their Graphics objects are disposed.
        SelectObject(hdcDest, bmpHanleOLD)
        DeleteObject(bmpHanle)
        gd.ReleaseHdc(hdcDest)
        gs.ReleaseHdc(hDC)
        gd.Dispose()
        gs.Dispose()

        If Not result Then
            Dim LastError As Integer = Marshal.GetLastWin32Error
            ' Cleanup has already run at this point, so a failed update raises an exception whose
            ' message is the error number.
            Throw New ApplicationException(LastError.ToString)
        End If
    End Sub

    Private Sub Timer1_Tick_1(sender As Object, e As System.EventArgs) Handles Timer1.Tick
        Me._count += 1

        ' For example, when _count is 3 it becomes 4, which equals the length, so the count wraps
        ' to 0 and shows the resting frame.
        If Me._count >= Me._bitmaps.Length Then
            Me._count = 0
        End If

        Me.SetBitmap(Me._bitmaps(Me._count))

        If Me._count = 0 Then
            ' The resting frame stays for a random 1000 to 3999 ms (the upper bound of Next is
            ' exclusive). The other frames use their fixed 100 ms.
            Me.Timer1.Interval = Me._rnd.Next(1000, 4000)
        Else
            Me.Timer1.Interval = Me._intervals(Me._count)
        End If
    End Sub

    Private Sub ConnectionToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' Each click opens a separate MainForm that shares this form's pSetting, with the chosen
        ' setting taken from the item's Tag.
        Dim MF As New MainForm
        MF.pSetting = pSetting
        MF.BootConnection = CType(CType(sender, ToolStripMenuItem).Tag, Valrador.Fs.ConnectionSettingBase)
        MF.Show()
    End Sub

    Private Sub ClosePronamaChanToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ClosePronamaChanToolStripMenuItem.Click
        ' Closes only this window, whereas Exit below ends the whole application.
        Me.Close()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        Application.Exit()
    End Sub

    Private Sub PronamaChanToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PronamaChanToolStripMenuItem.Click
        ' Hands the address to the shell, which opens it in the default browser.
        Process.Start("http://pronama.azurewebsites.net/pronama-en/")
    End Sub
End Class
