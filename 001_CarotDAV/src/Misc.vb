Imports System.Runtime.InteropServices

''' <summary>
''' Helpers of the prompt dialogs: auto-retry period, user idle time and window flashing.
''' </summary>
Public NotInheritable Class Misc
    Private Sub New()
    End Sub

    <Flags()> _
    Public Enum FLASHWINFOFlags As UInteger
        FLASHW_STOP = 0
        FLASHW_CAPTION = 1
        FLASHW_TRAY = 2
        FLASHW_ALL = 3
        FLASHW_TIMER = 4
        FLASHW_TIMERNOFG = 12
    End Enum

    Private NotInheritable Class NativeMethods
        Private Sub New()
        End Sub

        <StructLayout(LayoutKind.Sequential)> _
        Public Structure LASTINPUTINFO
            Public cbSize As UInteger
            Public dwTime As UInteger
        End Structure

        <StructLayout(LayoutKind.Sequential)> _
        Public Structure FLASHWINFO
            Public cbSize As UInteger
            Public hwnd As IntPtr
            Public dwFlags As FLASHWINFOFlags
            Public uCount As UInteger
            Public dwTimeout As UInteger
        End Structure

        <DllImport("user32.dll")> _
        Public Shared Function GetLastInputInfo(ByRef plii As LASTINPUTINFO) As Boolean
        End Function

        <DllImport("user32.dll")> _
        Public Shared Function FlashWindowEx(ByRef pwfi As FLASHWINFO) As Boolean
        End Function
    End Class

    Private Shared rnd As New Random()

    ''' <summary>
    ''' Minutes to wait before an automatic retry: 1 to 2 minutes for the first retry, doubling with
    ''' each further one up to 64 to 128. A count below 1 gives -1, no automatic retry.
    ''' </summary>
    Public Shared Function CalcRandomizedRetryPeriod(ByVal retrycount As Integer) As Integer
        If retrycount < 1 Then Return -1
        Dim basemin As Integer = 1 << Math.Min(retrycount - 1, 6)
        SyncLock rnd
            Return rnd.Next(basemin, basemin * 2 + 1)
        End SyncLock
    End Function

    ''' <summary>
    ''' Milliseconds since the user's last input. Without Windows it is not known and 0 is returned.
    ''' </summary>
    Public Shared Function GetIdleTime() As Long
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return 0
        Dim lii As New NativeMethods.LASTINPUTINFO
        lii.cbSize = CUInt(Marshal.SizeOf(lii))
        If Not NativeMethods.GetLastInputInfo(lii) Then Return 0
        ' Both counters are milliseconds since boot and wrap at 2^32.
        Dim idle As Long = (CLng(Environment.TickCount) And &HFFFFFFFFL) - CLng(lii.dwTime)
        If idle < 0 Then idle += &H100000000L
        Return idle
    End Function

    ''' <summary>
    ''' Flashes the form's caption and taskbar button; FLASHW_STOP ends it. Nothing happens without
    ''' Windows.
    ''' </summary>
    Public Shared Sub FlashWindow(ByVal form As Form, ByVal flags As FLASHWINFOFlags, ByVal count As Integer, ByVal timeout As Integer)
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Exit Sub
        Dim fi As New NativeMethods.FLASHWINFO
        fi.cbSize = CUInt(Marshal.SizeOf(fi))
        fi.hwnd = form.Handle
        fi.dwFlags = flags
        fi.uCount = CUInt(count)
        fi.dwTimeout = CUInt(timeout)
        NativeMethods.FlashWindowEx(fi)
    End Sub
End Class
