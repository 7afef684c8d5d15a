' Maps WebDAV or UNC locations into Windows Explorer, either as a network drive letter with its
' own label and icon, or as a folder shortcut under the shell's network-places folder. MountDrive
' and UnmountDrive pair a WNet connect or disconnect with registry writes under HKEY_CURRENT_USER,
' then call SHUpdateImage so Explorer redraws the drive icon. The icon location is read before the
' registry change and reused for the notification afterwards. MapFolder and UnmapFolder build or
' remove the shortcut folder through late-bound Shell.Application and WScript.Shell objects. The
' last members read the WebClient file-size limit, or change it and restart the WebClient service
' through elevated child processes.
Imports System.Runtime.InteropServices

Public NotInheritable Class NetDriveManager

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Holds the P/Invoke declarations used by NetDriveManager: shell32 for icon lookup and
    ''' refresh, user32 to free icon handles, and mpr for connecting, querying and cancelling
    ''' network drives.
    ''' </summary>
    Private NotInheritable Class NativeMethods

        Private Sub New()
        End Sub

        ' ファイルの属性を取得
        <StructLayout(LayoutKind.Sequential)> _
        Public Structure SHFILEINFO
            Public hIcon As IntPtr
            Public iIcon As Integer
            Public dwAttributes As UInteger
            ''' <summary>
            ''' The fixed SizeConst buffers are marshalled inline, so Marshal.SizeOf(info), passed
            ''' as cbSizeFileInfo, depends on these sizes matching the native structure.
            ''' </summary>
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> _
            Public szDisplayName As String
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> _
            Public szTypeName As String
        End Structure

        ''' <summary>
        ''' Callers join these with + rather than Or. That gives the same value only because the
        ''' bits do not overlap, e.g. SHGFI_ICON + SHGFI_LARGEICON = &amp;H100.
        ''' </summary>
        Public Const SHGFI_ICON As UInteger = &H100
        Public Const SHGFI_LARGEICON As UInteger = &H0
        Public Const SHGFI_SMALLICON As UInteger = &H1
        Public Const SHGFI_ICONLOCATION As UInteger = &H1000

        <DllImport("shell32.dll", CharSet:=CharSet.Unicode)> _
        Public Shared Function SHGetFileInfo( _
            ByVal pszPath As String, _
            ByVal dwFileAttributes As UInteger, _
            ByRef psfi As SHFILEINFO, _
            ByVal cbSizeFileInfo As Integer, _
            ByVal uFlags As UInteger _
        ) As IntPtr
        End Function

        ' 設定の変更をシェルへ通知
        <DllImport("Shell32.dll", CharSet:=CharSet.Unicode)> _
        Public Shared Sub SHUpdateImage(ByVal pszHashItem As String, ByVal iIndex As Integer, ByVal uFlags As Integer, ByVal iImageIndex As Integer)
        End Sub

        ' アイコンの破棄
        <DllImport("user32.dll", SetLastError:=True)> _
        Public Shared Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
        End Function

        ' ドライブ割り当て
        Public Const CONNECT_UPDATE_PROFILE As Integer = &H1
        ''' <summary>
        ''' Win32 result codes for the WNet calls. MountDrive compares only against NO_ERROR and
        ''' throws any other value as text.
        ''' </summary>
        Public Const NO_ERROR As Integer = 0
        Public Const ERROR_ACCESS_DENIED As Integer = 5
        Public Const ERROR_ALREADY_ASSIGNED As Integer = 85
        Public Const ERROR_BAD_DEV_TYPE As Integer = 66
        Public Const ERROR_BAD_DEVICE As Integer = 1200
        Public Const ERROR_BAD_NET_NAME As Integer = 67
        Public Const ERROR_BAD_NETPATH As Integer = 53
        Public Const ERROR_BAD_PROFILE As Integer = 1206
        Public Const ERROR_BAD_PROVIDER As Integer = 1204
        Public Const ERROR_BUSY As Integer = 170
        Public Const ERROR_CANCELLED As Integer = 1223
        Public Const ERROR_CANNOT_OPEN_PROFILE As Integer = 1205
        Public Const ERROR_DEVICE_ALREADY_REMEMBERED As Integer = 1202
        Public Const ERROR_EXTENDED_ERROR As Integer = 1208
        Public Const ERROR_INVALID_PASSWORD As Integer = 86
        Public Const ERROR_NO_NET_OR_BAD_PATH As Integer = 1203
        Public Const ERROR_NOT_CONNECTED As Integer = 2250

        ''' <summary>
        ''' NETRESOURCE is a class, so passing it ByVal still hands the native function a pointer to
        ''' the sequential structure. Password and user name are plain strings.
        ''' </summary>
        <DllImport("mpr.dll")> _
        Public Shared Function WNetAddConnection2(ByVal netResource As NETRESOURCE, ByVal password As String, ByVal Username As String, ByVal Flag As Integer) As Integer
        End Function

        ''' <summary>
        ''' length is ByRef because the native function reads it as the buffer size in characters
        ''' and may write back a required size.
        ''' </summary>
        <DllImport("mpr.dll")> _
        Public Shared Function WNetGetConnection(ByVal localName As String, ByVal remoteName As System.Text.StringBuilder, ByRef length As Integer) As Integer
        End Function

        ''' <summary>
        ''' fForce asks Windows to drop the connection even when files on it are open.
        ''' </summary>
        <DllImport("mpr.dll")> _
        Public Shared Function WNetCancelConnection2(ByVal lpName As String, ByVal dwFlags As Integer, ByVal fForce As Boolean) As Integer
        End Function

        ''' <summary>
        ''' Declared as a class with sequential layout so the field order matches the native
        ''' structure and it marshals by reference. Unset fields stay 0 or Nothing.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)> _
        Public Class NETRESOURCE
            Public dwScope As ResourceScope
            Public dwType As ResourceType
            Public dwDisplayType As ResourceDisplayType
            Public dwUsage As ResourceUsage
            Public lpLocalName As String
            Public lpRemoteName As String
            Public lpComment As String
            Public lpProvider As String
        End Class

    End Class

    ''' <summary>
    ''' Flag values for NETRESOURCE.dwType. MountDrive sets only Disk.
    ''' </summary>
    <Flags()> _
    Public Enum ResourceType As UInteger
        Any = &H0
        Disk = &H1
        Print = &H2
        Reserved = &H8
        Unknown = &HFFFFFFFFUI
    End Enum


    ''' <summary>
    ''' Values for NETRESOURCE.dwScope. MountDrive leaves this at 0.
    ''' </summary>
    Public Enum ResourceScope As UInteger
        Connected = &H1
        GlobalNet = &H2
        Remembered = &H3
        Recent = &H4
        Context = &H5
    End Enum

    <Flags()> _
    Public Enum ResourceUsage As UInteger
        Connectable = &H1
        Container = &H2
        NoLocalDevice = &H4
        Sibling = &H8
        Attached = &H10
        All = &H13
        Reserved = &H80000000UI
    End Enum

    Public Enum ResourceDisplayType As UInteger
        Generic = &H0
        Domaim = &H1
        Server = &H2
        Share = &H3
        File = &H4
        Group = &H5
        Network = &H6
        Root = &H7
        ShareAdmin = &H8
        Directory = &H9
        Tree = &HA
        NDSContainer = &HB
    End Enum

    ''' <summary>
    ''' Passed to Shell.Application.Namespace by MapFolder and UnmapFolder to locate the folder
    ''' where shortcut folders are created.
    ''' </summary>
    Private Const ssfNETHOOD As Int32 = &H13

    ''' <summary>
    ''' Connects letter to unc, records name as the Explorer label, and sets a per-letter icon from
    ''' iconpath and index. Throws if the connection fails, and in that case nothing is written to
    ''' the registry.
    ''' </summary>
    Public Shared Sub MountDrive(ByVal letter As Char, ByVal unc As String, ByVal name As String, ByVal iconpath As String, ByVal index As Integer)

        Dim local As NetDriveManager.NativeMethods.NETRESOURCE = New NetDriveManager.NativeMethods.NETRESOURCE()
        local.dwType = ResourceType.Disk     'ドライブタイプ:DISK固定
        ' A letter 'Z' becomes "Z:", the local device form WNetAddConnection2 expects.
        local.lpLocalName = letter.ToString() + ":"          'ドライブレターに:を連結
        local.lpRemoteName = unc             'UNCの指定
        local.lpProvider = Nothing           'Nothing固定

        'ドライブの割り当てを実行
        Dim result As Integer
        ' Empty password and user name strings are passed. CONNECT_UPDATE_PROFILE asks Windows to
        ' remember the mapping so it is restored at the next logon.
        result = NetDriveManager.NativeMethods.WNetAddConnection2(local, "", "", NetDriveManager.NativeMethods.CONNECT_UPDATE_PROFILE)
        'The NETRESOURCE data structure's members lpLocalName and lpRemoteName must be specified.
        If result <> NetDriveManager.NativeMethods.NO_ERROR Then
            ' The exception message is only the numeric code. For example, a letter already in use
            ' gives "85" (ERROR_ALREADY_ASSIGNED).
            Throw New Exception(result.ToString(System.Globalization.CultureInfo.InvariantCulture))
        End If

        ' The MountPoints2 subkey name is the UNC with each backslash replaced by '#', so
        ' \\server\share becomes ##server#share. Its _LabelFromReg value supplies the drive's
        ' display label.
        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\MountPoints2\" + unc.Replace("\", "#"), "_LabelFromReg", name)

        Dim oldLargeIndex As Integer
        Dim oldLabel As String
        Dim oldSmallIndex As Integer

        Dim info As NetDriveManager.NativeMethods.SHFILEINFO = New NativeMethods.SHFILEINFO()
        ' With SHGFI_ICONLOCATION, szDisplayName receives the file that holds the drive's current
        ' icon and iIcon its index there. A zero return means the query failed and no refresh is
        ' sent later.
        Dim long_folder As IntPtr = NetDriveManager.NativeMethods.SHGetFileInfo(letter.ToString() + ":", 0, info, System.Runtime.InteropServices.Marshal.SizeOf(info), NetDriveManager.NativeMethods.SHGFI_LARGEICON + NetDriveManager.NativeMethods.SHGFI_ICONLOCATION)
        oldLabel = ""
        ' Nothing assigned to an Integer is 0, so a failed second query passes 0 as the image
        ' index.
        oldSmallIndex = Nothing
        If long_folder <> IntPtr.Zero Then
            oldLabel = info.szDisplayName
            oldLargeIndex = info.iIcon

            ' The SHGFI_ICON call fills hIcon with a new icon handle and iIcon with an image-list
            ' index. The handle is owned here and is freed right after the index is read.
            Dim small_folder As IntPtr = NetDriveManager.NativeMethods.SHGetFileInfo(letter.ToString() + ":", 0, info, System.Runtime.InteropServices.Marshal.SizeOf(info), NetDriveManager.NativeMethods.SHGFI_ICON + NetDriveManager.NativeMethods.SHGFI_LARGEICON)
            If small_folder <> IntPtr.Zero Then
                oldSmallIndex = info.iIcon

                NetDriveManager.NativeMethods.DestroyIcon(info.hIcon)
            End If
        End If

        ' The DefaultIcon default value takes the "file,index" form, e.g. "icons.dll,2". The
        ' invariant culture keeps the index as plain digits.
        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\Applications\Explorer.exe\Drives\" + letter.ToString() + "\DefaultIcon", Nothing, iconpath + "," + index.ToString(System.Globalization.CultureInfo.InvariantCulture))

        ' SHUpdateImage names the old icon location so Explorer drops its cached image and picks
        ' up the DefaultIcon just written. It is skipped when the first lookup failed.
        If Not oldLabel = "" Then
            NetDriveManager.NativeMethods.SHUpdateImage(oldLabel, oldLargeIndex, 0, oldSmallIndex)
        End If

    End Sub

    ''' <summary>
    ''' Reverses MountDrive. The icon location is read while the drive still exists, then the
    ''' connection is cancelled, the icon key removed, and Explorer notified. Every step except the
    ''' cancel swallows its errors, and the cancel result is not checked, so the method never throws
    ''' for a missing drive.
    ''' </summary>
    Public Shared Sub UnmountDrive(ByVal letter As Char)

        Dim oldLargeIndex As Integer
        Dim oldLabel As String
        Dim oldSmallIndex As Integer
        Dim result As Integer

        oldLabel = ""

        ' A failed lookup leaves oldLabel empty, which later turns the shell notification into a
        ' no-op, but the disconnect still runs.
        Try
            Dim info As NetDriveManager.NativeMethods.SHFILEINFO = New NativeMethods.SHFILEINFO()
            Dim long_folder As IntPtr = NetDriveManager.NativeMethods.SHGetFileInfo(letter.ToString() + ":", 0, info, System.Runtime.InteropServices.Marshal.SizeOf(info), NetDriveManager.NativeMethods.SHGFI_LARGEICON + NetDriveManager.NativeMethods.SHGFI_ICONLOCATION)

            If long_folder <> IntPtr.Zero Then
                oldLabel = info.szDisplayName
                oldLargeIndex = info.iIcon

                Dim small_folder As IntPtr = NetDriveManager.NativeMethods.SHGetFileInfo(letter.ToString() + ":", 0, info, System.Runtime.InteropServices.Marshal.SizeOf(info), NetDriveManager.NativeMethods.SHGFI_ICON + NetDriveManager.NativeMethods.SHGFI_LARGEICON)
                If small_folder <> IntPtr.Zero Then
                    oldSmallIndex = info.iIcon

                    NetDriveManager.NativeMethods.DestroyIcon(info.hIcon)
                End If
            End If
        Catch ex As Exception
        End Try
        ' Forced cancel with CONNECT_UPDATE_PROFILE also drops the remembered mapping that
        ' MountDrive created.
        result = NetDriveManager.NativeMethods.WNetCancelConnection2(letter.ToString() + ":", NetDriveManager.NativeMethods.CONNECT_UPDATE_PROFILE, True)

        Try
            ' DeleteSubKeyTree throws when the key does not exist. The empty Catch turns that case
            ' into a no-op.
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\Classes\Applications\Explorer.exe\Drives\" + letter.ToString())
        Catch ex As Exception
        End Try

        Try
            If Not oldLabel = "" Then
                NetDriveManager.NativeMethods.SHUpdateImage(oldLabel, oldLargeIndex, 0, oldSmallIndex)
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Creates a folder named name in the ssfNETHOOD folder, holding target.lnk to unc plus a
    ''' desktop.ini that gives it the icon. Any failure is shown to the user in a message box rather
    ''' than thrown.
    ''' </summary>
    Public Shared Sub MapFolder(ByVal unc As String, ByVal name As String, ByVal iconpath As String, ByVal iconindex As Integer)


        Try

            Dim shl As Object = CreateObject("WScript.Shell")
            Dim t As Type = Type.GetTypeFromProgID("Shell.Application")
            Dim sa As Object = Activator.CreateInstance(t)
            ' Late-bound Shell.Application.Namespace(ssfNETHOOD).Self.Path resolves the folder's
            ' file-system path without a compile-time COM reference.
            Dim namespace_ As Object = t.InvokeMember("Namespace", System.Reflection.BindingFlags.InvokeMethod, Nothing, sa, New Object() {ssfNETHOOD}, System.Globalization.CultureInfo.InvariantCulture)
            Dim self As Object = namespace_.GetType().InvokeMember("Self", System.Reflection.BindingFlags.GetProperty, Nothing, namespace_, Nothing, System.Globalization.CultureInfo.InvariantCulture)
            Dim networkShortcutsPath As String = self.GetType().InvokeMember("Path", System.Reflection.BindingFlags.GetProperty, Nothing, self, New Object(-1) {}, System.Globalization.CultureInfo.InvariantCulture).ToString()

            Dim di As New System.IO.DirectoryInfo(networkShortcutsPath + "\" + name)
            If di.Exists = True Then
                ' The folder is reset to the plain Directory attribute first, because the ReadOnly
                ' attribute set at the end of this method would otherwise block the recursive
                ' delete.
                di.Attributes = System.IO.FileAttributes.Directory
                di.Delete(True)
            End If
            di.Create()

            'ショートカットを追加
            Dim sc As Object = shl.GetType().InvokeMember("CreateShortcut", System.Reflection.BindingFlags.InvokeMethod, Nothing, shl, New Object() {networkShortcutsPath + "\" + name + "\target.lnk"}, System.Globalization.CultureInfo.InvariantCulture)
            sc.GetType().InvokeMember("TargetPath", System.Reflection.BindingFlags.SetProperty, Nothing, sc, New Object() {unc}, System.Globalization.CultureInfo.InvariantCulture)
            sc.GetType().InvokeMember("IconLocation", System.Reflection.BindingFlags.SetProperty, Nothing, sc, New Object() {iconpath + "," + iconindex.ToString(System.Globalization.CultureInfo.InvariantCulture)}, System.Globalization.CultureInfo.InvariantCulture)
            sc.GetType().InvokeMember("Save", System.Reflection.BindingFlags.InvokeMethod, Nothing, sc, New Object(-1) {}, System.Globalization.CultureInfo.InvariantCulture)

            ' Besides the icon entries, the desktop.ini is written with fixed CLSID2 and Flags
            ' lines.
            Dim fi As New System.IO.FileInfo(networkShortcutsPath + "\" + name + "\desktop.ini")

            Using sw As New System.IO.StreamWriter(fi.Create())
                With sw
                    .WriteLine("[.ShellClassInfo]")
                    .WriteLine("CLSID2={0AFACED1-E828-11D1-9187-B532F1E9575D}")
                    .WriteLine("Flags=2")
                    .WriteLine("IconFile=" + iconpath)
                    .WriteLine("IconIndex=" & iconindex)
                    ' The icon is written in two forms: separate IconFile/IconIndex keys and the
                    ' combined "path,index" IconResource key.
                    .WriteLine("IconResource=" & iconpath & "," & iconindex)
                End With
            End Using


            ' Explorer reads desktop.ini only when the file is Hidden and System and its folder is
            ' ReadOnly or System, so both attribute sets are applied after writing.
            fi.Attributes = System.IO.FileAttributes.Hidden Or System.IO.FileAttributes.System

            di.Attributes = System.IO.FileAttributes.NotContentIndexed Or System.IO.FileAttributes.ReadOnly

        Catch ex As Exception
            MessageBox.Show(ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the shortcut folder MapFolder made, using the same path lookup. Unlike MapFolder,
    ''' errors are silently ignored.
    ''' </summary>
    Public Shared Sub UnmapFolder(ByVal name As String)

        Try

            Dim t As Type = Type.GetTypeFromProgID("Shell.Application")
            Dim sa As Object = Activator.CreateInstance(t)
            Dim namespace_ As Object = t.InvokeMember("Namespace", System.Reflection.BindingFlags.InvokeMethod, Nothing, sa, New Object() {ssfNETHOOD}, System.Globalization.CultureInfo.InvariantCulture)
            Dim self As Object = namespace_.GetType().InvokeMember("Self", System.Reflection.BindingFlags.GetProperty, Nothing, namespace_, Nothing, System.Globalization.CultureInfo.InvariantCulture)
            Dim networkShortcutsPath As String = self.GetType().InvokeMember("Path", System.Reflection.BindingFlags.GetProperty, Nothing, self, New Object(-1) {}, System.Globalization.CultureInfo.InvariantCulture).ToString()

            Dim di As New System.IO.DirectoryInfo(networkShortcutsPath + "\" + name)
            If di.Exists = True Then
                di.Attributes = System.IO.FileAttributes.Directory
                di.Delete(True)
            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns the letter of the first network drive whose remote name equals unc, by exact,
    ''' case-sensitive string comparison. When none match it returns Nothing, which for Char is
    ''' Chr(0).
    ''' </summary>
    Public Shared Function FindMountedDriveLetter(ByVal unc As String) As Char

        For Each drive As System.IO.DriveInfo In System.IO.DriveInfo.GetDrives()
            If drive.DriveType = IO.DriveType.Network Then

                ' The builder's capacity of 4096 characters is passed as the buffer length, so
                ' longer remote names make the call fail and the drive is skipped.
                Dim remote As New System.Text.StringBuilder(4096)

                Dim result As Integer = NetDriveManager.NativeMethods.WNetGetConnection(drive.Name(0) & ":", remote, remote.Capacity)

                If result = NetDriveManager.NativeMethods.NO_ERROR Then
                    If remote.ToString() = unc Then
                        ' drive.Name is a root such as "Z:\", so its first character is the
                        ' letter.
                        Return drive.Name(0)
                    End If
                End If
            End If

        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Shared by ReadMaxFileSize and WriteMaxFileSize so both touch the same WebClient value.
    ''' </summary>
    Public Const WebClientParameterRegPath As String = "HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\WebClient\Parameters"
    Public Const WebClientFileSizeLimitRegKey As String = "FileSizeLimitInBytes"

    ''' <summary>
    ''' Returns the WebClient file-size limit as an unsigned 32-bit amount. If the value name is
    ''' absent the default 50000000 is used. If the key is absent, GetValue returns Nothing and CInt
    ''' yields 0.
    ''' </summary>
    Public Shared Function ReadMaxFileSize() As Int64
        Dim value As Integer = CInt(Microsoft.Win32.Registry.GetValue(WebClientParameterRegPath, WebClientFileSizeLimitRegKey, 50000000))
        If value < 0 Then
            ' The REG_DWORD comes back as a signed Integer, so negatives are shifted by 2^32: a
            ' stored &HFFFFFFFF reads as -1 and returns 4294967295.
            Return &H100000000L + value
        Else
            Return value
        End If

    End Function

    ''' <summary>
    ''' Runs reg.exe with the "runas" verb to write the limit under HKEY_LOCAL_MACHINE, which needs
    ''' elevation. "runas" works only with UseShellExecute True. /f overwrites without prompting,
    ''' and the call blocks until reg.exe exits.
    ''' </summary>
    Public Shared Sub WriteMaxFileSize(ByVal size As Int64, ByVal hwnd As IntPtr)
        Dim psi As New System.Diagnostics.ProcessStartInfo()
        psi.UseShellExecute = True
        psi.FileName = "reg.exe"
        psi.Verb = "runas"
        psi.Arguments = "add " + WebClientParameterRegPath + " /v " + WebClientFileSizeLimitRegKey + " /t REG_DWORD /d " + size.ToString(System.Globalization.CultureInfo.InvariantCulture) + " /f"
        psi.ErrorDialog = True
        psi.ErrorDialogParentHandle = hwnd
        psi.CreateNoWindow = True
        psi.WindowStyle = ProcessWindowStyle.Hidden

        Try
            Using p As System.Diagnostics.Process = System.Diagnostics.Process.Start(psi)

                p.WaitForExit()
            End Using
        Catch ex As System.ComponentModel.Win32Exception
        End Try
    End Sub

    ''' <summary>
    ''' Restarts WebClient through an elevated command shell, so a limit written by WriteMaxFileSize
    ''' can take effect. WebClient is stopped first and started last around mrxdav. Each '&amp;'
    ''' runs the next command even if the previous one failed.
    ''' </summary>
    Public Shared Sub RebootWebClient(ByVal hwnd As IntPtr)
        Dim psi As New System.Diagnostics.ProcessStartInfo()
        psi.UseShellExecute = True
        psi.FileName = System.Environment.GetEnvironmentVariable("ComSpec")
        psi.Verb = "runas"
        psi.ErrorDialog = True
        psi.ErrorDialogParentHandle = hwnd
        psi.CreateNoWindow = True
        ' The trailing pause keeps the window open until a key is pressed, and WaitForExit blocks
        ' the caller until then.
        psi.Arguments = "/c net stop webclient & net stop mrxdav & net start mrxdav & net start webclient & pause"

        Try
            Using p As System.Diagnostics.Process = System.Diagnostics.Process.Start(psi)

                p.WaitForExit()
            End Using
        Catch ex As System.ComponentModel.Win32Exception
        End Try
    End Sub

End Class
