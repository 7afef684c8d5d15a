Imports System.Runtime.InteropServices

''' <summary>
''' Windows 7 taskbar: application id, progress on the taskbar button and the jump list. Without
''' Windows 7 or later (Mono on Linux among them) every call returns without doing anything.
''' </summary>
Public NotInheritable Class TaskbarManager
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each value is passed unchanged to ITaskbarList3.SetProgressState, so each must equal the
    ''' native flag. NoProgress removes the bar from the button, and Indeterminate shows activity
    ''' with no value.
    ''' </summary>
    Public Enum TaskbarProgressBarStatus
        NoProgress = 0
        Indeterminate = &H1
        Normal = &H2
        [Error] = &H4
        Paused = &H8
    End Enum

#Region "COM"
    ''' <summary>
    ''' The methods of ITaskbarList and ITaskbarList2 are listed first, in declaration order,
    ''' because a COM interface declared as InterfaceIsIUnknown is called by slot position. Adding,
    ''' dropping or reordering a method moves every later slot, so the wrong native method would
    ''' then run.
    ''' </summary>
    <ComImport(), Guid("ea1afb91-9e28-4b86-90e9-9e9f8a5eefaf"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Private Interface ITaskbarList3
        Sub HrInit()
        Sub AddTab(ByVal hwnd As IntPtr)
        Sub DeleteTab(ByVal hwnd As IntPtr)
        Sub ActivateTab(ByVal hwnd As IntPtr)
        Sub SetActiveAlt(ByVal hwnd As IntPtr)
        Sub MarkFullscreenWindow(ByVal hwnd As IntPtr, <MarshalAs(UnmanagedType.Bool)> ByVal fFullscreen As Boolean)
        Sub SetProgressValue(ByVal hwnd As IntPtr, ByVal ullCompleted As ULong, ByVal ullTotal As ULong)
        Sub SetProgressState(ByVal hwnd As IntPtr, ByVal tbpFlags As TaskbarProgressBarStatus)
    End Interface

    ''' <summary>
    ''' Writing New CTaskbarList() creates the shell object registered under this CLSID. The
    ''' DirectCast then asks that object for ITaskbarList3 and fails if the object does not provide
    ''' it.
    ''' </summary>
    <ComImport(), Guid("56FDF344-FD6D-11d0-958A-006097C9A090")> _
    Private Class CTaskbarList
    End Class

    ''' <summary>
    ''' Only SetAppID, BeginList, AppendKnownCategory and CommitList are called. AppendCategory and
    ''' AddUserTasks are declared so that the later methods keep their slots.
    ''' </summary>
    <ComImport(), Guid("6332debf-87b5-4670-90c0-5e57b408a49e"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Private Interface ICustomDestinationList
        Sub SetAppID(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszAppID As String)
        ''' <summary>
        ''' ppv receives an IObjectArray of the items the user removed from the list, and pcMinSlots
        ''' receives how many slots the list shows. Both values are ignored.
        ''' </summary>
        Sub BeginList(ByRef pcMinSlots As UInteger, ByRef riid As Guid, ByRef ppv As IntPtr)
        Sub AppendCategory(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszCategory As String, ByVal poa As IntPtr)
        Sub AppendKnownCategory(ByVal category As Integer)
        Sub AddUserTasks(ByVal poa As IntPtr)
        Sub CommitList()
    End Interface

    <ComImport(), Guid("77f10cf0-3db5-4966-b520-b7c54fd35ed6")> _
    Private Class CDestinationList
    End Class

    <ComImport(), Guid("12337d35-94c6-48a0-bce7-6a9c69d4d600"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Private Interface IApplicationDestinations
        Sub SetAppID(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszAppID As String)
        ''' <summary>
        ''' Declared only to keep RemoveAllDestinations in its slot.
        ''' </summary>
        Sub RemoveDestination(<MarshalAs(UnmanagedType.IUnknown)> ByVal punk As Object)
        Sub RemoveAllDestinations()
    End Interface

    <ComImport(), Guid("86c14003-4d6b-4ef3-a7b4-0506663b2e68")> _
    Private Class CApplicationDestinations
    End Class

    ''' <summary>
    ''' Methods up to SetPath in vtable order; the unused ones only hold their slots.
    ''' </summary>
    <ComImport(), Guid("000214F9-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Private Interface IShellLinkW
        Sub GetPath()
        Sub GetIDList()
        Sub SetIDList()
        Sub GetDescription()
        Sub SetDescription(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszName As String)
        Sub GetWorkingDirectory()
        Sub SetWorkingDirectory(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszDir As String)
        Sub GetArguments()
        Sub SetArguments(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszArgs As String)
        Sub GetHotkey()
        Sub SetHotkey()
        Sub GetShowCmd()
        Sub SetShowCmd()
        Sub GetIconLocation()
        Sub SetIconLocation(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszIconPath As String, ByVal iIcon As Integer)
        Sub SetRelativePath()
        Sub Resolve()
        Sub SetPath(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszFile As String)
    End Interface

    <ComImport(), Guid("00021401-0000-0000-C000-000000000046")> _
    Private Class CShellLink
    End Class

    ''' <summary>
    ''' Only SetValue and Commit are called. The parameterless methods declared before them just
    ''' hold their slots.
    ''' </summary>
    <ComImport(), Guid("886d8eeb-8cf2-4446-8d02-cdba1dbdcf99"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Private Interface IPropertyStore
        Sub GetCount()
        Sub GetAt()
        Sub GetValue()
        Sub SetValue(ByRef key As PROPERTYKEY, ByRef pv As PROPVARIANT)
        Sub Commit()
    End Interface

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure PROPERTYKEY
        Public fmtid As Guid
        Public pid As Integer
    End Structure

    ''' <summary>
    ''' Two UShort-wide fields come first: vt, then three reserved words. After them come two
    ''' pointer-sized fields standing in for the union. With vt set to VT_LPWSTR, only p is read, as
    ''' a pointer to a wide string.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure PROPVARIANT
        Public vt As UShort
        Public wReserved1 As UShort
        Public wReserved2 As UShort
        Public wReserved3 As UShort
        Public p As IntPtr
        Public p2 As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure SHARDAPPIDINFOLINK
        ''' <summary>
        ''' psl is a raw IShellLinkW interface pointer rather than a managed object, so its
        ''' reference count has to be managed by hand, as AddToRecent does.
        ''' </summary>
        Public psl As IntPtr
        <MarshalAs(UnmanagedType.LPWStr)> Public pszAppID As String
    End Structure

    Private NotInheritable Class NativeMethods
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns the same message id to every process that passes the same string, or 0 if
        ''' registration fails.
        ''' </summary>
        <DllImport("user32.dll", CharSet:=CharSet.Unicode)> _
        Public Shared Function RegisterWindowMessage(ByVal lpString As String) As Integer
        End Function

        ''' <summary>
        ''' The returned HRESULT is ignored by SetAppUserModelID.
        ''' </summary>
        <DllImport("shell32.dll", CharSet:=CharSet.Unicode)> _
        Public Shared Function SetCurrentProcessExplicitAppUserModelID(ByVal AppID As String) As Integer
        End Function

        ''' <summary>
        ''' Passing the structure ByRef hands the native call the address of a marshalled copy, with
        ''' pszAppID converted to a wide string for the length of the call.
        ''' </summary>
        <DllImport("shell32.dll")> _
        Public Shared Sub SHAddToRecentDocs(ByVal uFlags As Integer, ByRef pv As SHARDAPPIDINFOLINK)
        End Sub
    End Class

    Private Const KDC_RECENT As Integer = 2
    Private Const SHARD_APPIDINFOLINK As Integer = 7
    Private Const VT_LPWSTR As UShort = 31
    ''' <summary>
    ''' The interface BeginList is asked for when it returns the list of removed items.
    ''' </summary>
    Private Shared ReadOnly IID_IObjectArray As New Guid("92CA9DCD-5622-4bba-A805-5E9F541BD8C9")
    ''' <summary>
    ''' Together with pid 2 (set in AddToRecent), this format id forms the key of the title property
    ''' the shell shows for a link.
    ''' </summary>
    Private Shared ReadOnly PKEY_Title As New Guid("F29F85E0-4FF9-1068-AB91-08002B27B3D9")
#End Region

    ''' <summary>
    ''' Stays -1 when the OS check fails. A window procedure comparing message numbers against it
    ''' will then never match, because -1 is not a registered message.
    ''' </summary>
    Private Shared pTaskbarButtonCreatedMessage As Integer = -1
    ''' <summary>
    ''' Created on first use by GetTaskbarList and kept for the life of the process. Every form's
    ''' progress calls share it.
    ''' </summary>
    Private Shared pTaskbarList As ITaskbarList3

    ''' <summary>
    ''' The message Windows sends once a window's taskbar button exists; -1 (no message) until
    ''' RegisterTaskbarMessage ran on Windows 7 or later.
    ''' </summary>
    Public Shared ReadOnly Property TaskbarButtonCreatedMessage() As Integer
        Get
            Return pTaskbarButtonCreatedMessage
        End Get
    End Property

    Public Shared ReadOnly Property IsSupportJumpList() As Boolean
        Get
            ' Mono on Linux reports Unix, not Win32NT, so it fails the first test. Windows Vista
            ' reports 6.0 and fails the second, and Windows 7 reports 6.1 and passes.
            Return Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version >= New Version(6, 1)
        End Get
    End Property

    Public Shared Sub RegisterTaskbarMessage()
        If Not IsSupportJumpList Then Exit Sub
        ' The returned id lets a form recognise the message that says its taskbar button exists.
        pTaskbarButtonCreatedMessage = NativeMethods.RegisterWindowMessage("TaskbarButtonCreated")
    End Sub

    Public Shared Sub SetAppUserModelID(ByVal appid As String)
        If Not IsSupportJumpList Then Exit Sub
        NativeMethods.SetCurrentProcessExplicitAppUserModelID(appid)
    End Sub

    ''' <summary>
    ''' Shows (True) or hides (False) the Recent category in the application's jump list.
    ''' </summary>
    Public Shared Sub SetJumpListKnownCategory(ByVal appid As String, ByVal recent As Boolean)
        If Not IsSupportJumpList Then Exit Sub
        ' The whole custom list is rebuilt on each call. Calling BeginList and then CommitList
        ' replaces what was there before.
        Dim cdl As ICustomDestinationList = DirectCast(New CDestinationList(), ICustomDestinationList)
        Try
            cdl.SetAppID(appid)
            Dim slots As UInteger
            Dim removed As IntPtr
            ' IID_IObjectArray is passed so that removed receives that interface. Anything added
            ' between here and CommitList becomes the new list.
            cdl.BeginList(slots, IID_IObjectArray, removed)
            ' The removed-items array is not used, so its reference is dropped at once.
            If removed <> IntPtr.Zero Then Marshal.Release(removed)
            ' With recent False nothing is appended, and the committed list has no Recent
            ' category.
            If recent Then cdl.AppendKnownCategory(KDC_RECENT)
            cdl.CommitList()
        Finally
            ' Releases the runtime wrapper in every case, even when BeginList or CommitList
            ' throws.
            Marshal.ReleaseComObject(cdl)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a shortcut (exe with args, shown as title) to the Recent category of the jump list.
    ''' </summary>
    Public Shared Sub AddToRecent(ByVal appid As String, ByVal exepath As String, ByVal args As String, ByVal title As String, ByVal description As String, ByVal iconpath As String, ByVal iconindex As Integer)
        If Not IsSupportJumpList Then Exit Sub
        ' The link lives only in memory. SHAddToRecentDocs reads it during the call, so it is
        ' never saved to disk.
        Dim link As IShellLinkW = DirectCast(New CShellLink(), IShellLinkW)
        Dim plink As IntPtr = IntPtr.Zero
        Try
            link.SetPath(exepath)
            link.SetArguments(args)
            link.SetDescription(description)
            link.SetIconLocation(iconpath, iconindex)
            Dim key As PROPERTYKEY
            ' IShellLinkW has no title setter, so the title goes through the link's IPropertyStore
            ' under this key.
            key.fmtid = PKEY_Title
            key.pid = 2
            Dim pv As PROPVARIANT
            pv.vt = VT_LPWSTR
            ' The title is copied to COM task memory because VT_LPWSTR expects a native
            ' wide-string pointer there.
            pv.p = Marshal.StringToCoTaskMemUni(title)
            Try
                ' The cast queries the same link object for IPropertyStore.
                Dim ps As IPropertyStore = DirectCast(link, IPropertyStore)
                ps.SetValue(key, pv)
                ps.Commit()
            Finally
                ' The title buffer is freed once Commit has returned, even if SetValue or Commit
                ' throws.
                Marshal.FreeCoTaskMem(pv.p)
            End Try
            Dim info As SHARDAPPIDINFOLINK
            ' Returns a native IShellLinkW pointer carrying its own reference. That reference is
            ' released in the Finally block below.
            plink = Marshal.GetComInterfaceForObject(link, GetType(IShellLinkW))
            info.psl = plink
            info.pszAppID = appid
            ' SHARD_APPIDINFOLINK makes the shell file the link under appid rather than under the
            ' process's own id.
            NativeMethods.SHAddToRecentDocs(SHARD_APPIDINFOLINK, info)
        Finally
            If plink <> IntPtr.Zero Then Marshal.Release(plink)
            Marshal.ReleaseComObject(link)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every entry the application's jump list has collected.
    ''' </summary>
    Public Shared Sub ClearJumpList(ByVal appid As String)
        If Not IsSupportJumpList Then Exit Sub
        ' Creates a separate object on each call and releases it in the Finally block.
        Dim ad As IApplicationDestinations = DirectCast(New CApplicationDestinations(), IApplicationDestinations)
        Try
            ad.SetAppID(appid)
            ' Clears what the shell collected for appid, such as Recent entries. It does not touch
            ' the custom list built by SetJumpListKnownCategory.
            ad.RemoveAllDestinations()
        Finally
            Marshal.ReleaseComObject(ad)
        End Try
    End Sub

    Private Shared Function GetTaskbarList() As ITaskbarList3
        ' The first call creates the object. Later calls reuse it, so HrInit runs only once.
        If pTaskbarList Is Nothing Then
            Dim tl As ITaskbarList3 = DirectCast(New CTaskbarList(), ITaskbarList3)
            ' HrInit has to run before any other ITaskbarList3 method is used, so the object is
            ' stored only after it succeeds.
            tl.HrInit()
            pTaskbarList = tl
        End If
        Return pTaskbarList
    End Function

    Public Shared Sub SetProgressState(ByVal form As Form, ByVal state As TaskbarProgressBarStatus)
        If Not IsSupportJumpList Then Exit Sub
        ' form.Handle creates the window handle if it does not exist yet. The taskbar shows the
        ' state only once the button exists, which is why UpDownForm waits for
        ' TaskbarButtonCreated.
        GetTaskbarList().SetProgressState(form.Handle, state)
    End Sub

    Public Shared Sub SetProgressValue(ByVal form As Form, ByVal completed As ULong, ByVal total As ULong)
        If Not IsSupportJumpList Then Exit Sub
        ' A completed value of 0 with total 100 shows an empty bar. With 50 and 100 the bar is
        ' half full.
        GetTaskbarList().SetProgressValue(form.Handle, completed, total)
    End Sub
End Class
