Imports System.Runtime.InteropServices

''' <summary>
''' A ListView with the comctl32 item states (overlay marks, cut, drop highlight) and tile columns.
''' Mono's ListView is managed and has no such states, so there these calls change nothing.
''' </summary>
Public Class WallMarkListView
    Inherits ListView

    ''' <summary>
    ''' The numbers are overlay numbers. ListViewOverlay shifts them into the overlay bits, and they
    ''' match only if SetOverlayIcon registered images under 1 and 2.
    ''' </summary>
    Public Enum MarkType
        None = 0
        Encrypt = 1
        Warning = 2
    End Enum

    Private NotInheritable Class NativeMethods
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The list-view messages are numbered as offsets from LVM_FIRST.
        ''' </summary>
        Public Const LVM_FIRST As Integer = &H1000
        Public Const LVM_SETITEMSTATE As Integer = LVM_FIRST + 43
        Public Const LVM_SETTILEINFO As Integer = LVM_FIRST + 164
        Public Const LVIS_CUT As Integer = &H4
        Public Const LVIS_DROPHILITED As Integer = &H8
        ''' <summary>
        ''' The overlay number sits in bits 8 to 11 of the item state, which is why ListViewOverlay
        ''' shifts by 8. That allows overlay numbers up to 15.
        ''' </summary>
        Public Const LVIS_OVERLAYMASK As Integer = &HF00

        ''' <summary>
        ''' LVM_SETITEMSTATE reads only state and stateMask from this structure. The other fields
        ''' keep the native field layout.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
        Public Structure LVITEM
            Public mask As Integer
            Public iItem As Integer
            Public iSubItem As Integer
            Public state As Integer
            Public stateMask As Integer
            Public pszText As IntPtr
            Public cchTextMax As Integer
            Public iImage As Integer
            Public lParam As IntPtr
            Public iIndent As Integer
        End Structure

        <StructLayout(LayoutKind.Sequential)> _
        Public Structure LVTILEINFO
            Public cbSize As Integer
            Public iItem As Integer
            Public cColumns As Integer
            Public puColumns As IntPtr
        End Structure

        <DllImport("user32.dll", CharSet:=CharSet.Unicode)> _
        Public Shared Function SendMessage(ByVal hWnd As HandleRef, ByVal msg As Integer, ByVal wParam As IntPtr, ByRef lParam As LVITEM) As IntPtr
        End Function

        <DllImport("user32.dll", CharSet:=CharSet.Unicode)> _
        Public Shared Function SendMessage(ByVal hWnd As HandleRef, ByVal msg As Integer, ByVal wParam As IntPtr, ByRef lParam As LVTILEINFO) As IntPtr
        End Function

        <DllImport("comctl32.dll")> _
        Public Shared Function ImageList_SetOverlayImage(ByVal himl As HandleRef, ByVal iImage As Integer, ByVal iOverlay As Integer) As Boolean
        End Function
    End Class

    ''' <summary>
    ''' False on Mono under Linux, where the ListView is managed code and there is no native control
    ''' to send messages to.
    ''' </summary>
    Private Shared ReadOnly Property IsWindows() As Boolean
        Get
            Return Environment.OSVersion.Platform = PlatformID.Win32NT
        End Get
    End Property

    ''' <summary>
    ''' Only the bits set in mask change. Other state bits, such as selection, keep their values.
    ''' </summary>
    Private Shared Sub SetItemState(ByVal item As ListViewItem, ByVal state As Integer, ByVal mask As Integer)
        If Not IsWindows Then Exit Sub
        ' Without a window handle there is no native control yet, and an item whose ListView is
        ' Nothing has been removed. Either case returns without doing anything.
        If item Is Nothing OrElse item.ListView Is Nothing OrElse Not item.ListView.IsHandleCreated Then Exit Sub
        Dim lvi As New NativeMethods.LVITEM
        lvi.state = state
        lvi.stateMask = mask
        ' wParam carries the item's current index, so the item must still belong to the list when
        ' this is called.
        NativeMethods.SendMessage(New HandleRef(item.ListView, item.ListView.Handle), NativeMethods.LVM_SETITEMSTATE, New IntPtr(item.Index), lvi)
    End Sub

    ''' <summary>
    ''' Shows the overlay image registered under the number of the mark (see SetOverlayIcon).
    ''' </summary>
    Public Shared Sub ListViewOverlay(ByVal item As ListViewItem, ByVal mark As MarkType)
        ' For example, Warning (2) gives 2 << 8 = &H200 inside the &HF00 mask, and None (0) clears
        ' whatever overlay the item had.
        SetItemState(item, CInt(mark) << 8, NativeMethods.LVIS_OVERLAYMASK)
    End Sub

    Public Shared Sub ListViewItemSetStateCut(ByVal item As ListViewItem, ByVal value As Boolean)
        ' Sending 0 under the LVIS_CUT mask clears the cut state and leaves other bits alone. The
        ' same applies to the drop highlight below.
        SetItemState(item, If(value, NativeMethods.LVIS_CUT, 0), NativeMethods.LVIS_CUT)
    End Sub

    Public Shared Sub ListViewItemSetStateDropHilited(ByVal item As ListViewItem, ByVal value As Boolean)
        SetItemState(item, If(value, NativeMethods.LVIS_DROPHILITED, 0), NativeMethods.LVIS_DROPHILITED)
    End Sub

    ''' <summary>
    ''' Registers image imageindex of the list as overlay number overlayindex (1 to 15).
    ''' </summary>
    Public Shared Sub SetOverlayIcon(ByVal imagelist As ImageList, ByVal imageindex As Integer, ByVal overlayindex As Integer)
        If Not IsWindows Then Exit Sub
        ' Reading imagelist.Handle creates the native image list if needed. The overlay must be
        ' registered on the list the ListView draws from.
        NativeMethods.ImageList_SetOverlayImage(New HandleRef(imagelist, imagelist.Handle), imageindex, overlayindex)
    End Sub

    ''' <summary>
    ''' Chooses which sub-item columns the Tile view shows under the item's name.
    ''' </summary>
    Public Sub SetTileVisibleColumn(ByVal index As Integer, ByVal ParamArray columns() As Integer)
        ' Tile information belongs to the native control, so it is lost if the handle is created
        ' later. Callers must call this again after handle creation.
        If Not IsWindows OrElse Not IsHandleCreated Then Exit Sub
        ' Four bytes hold each Integer. At least four bytes are allocated so that an empty list
        ' still gives a valid pointer, with cColumns set to 0.
        Dim cols As IntPtr = Marshal.AllocHGlobal(4 * Math.Max(columns.Length, 1))
        Try
            ' For example, SetTileVisibleColumn(3, 1, 4) writes {1, 4} so that item 3's tile shows
            ' sub-items 1 and 4 under its name.
            Marshal.Copy(columns, 0, cols, columns.Length)
            Dim ti As New NativeMethods.LVTILEINFO
            ti.cbSize = Marshal.SizeOf(ti)
            ti.iItem = index
            ti.cColumns = columns.Length
            ti.puColumns = cols
            NativeMethods.SendMessage(New HandleRef(Me, Handle), NativeMethods.LVM_SETTILEINFO, IntPtr.Zero, ti)
        Finally
            ' SendMessage returns only after the control has handled the message, so the column
            ' buffer can be freed immediately afterwards.
            Marshal.FreeHGlobal(cols)
        End Try
    End Sub
End Class
