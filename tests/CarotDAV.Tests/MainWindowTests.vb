Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports CarotDAV
Imports Xunit

''' <summary>
''' The main window's commands, used on a File connection to a fresh folder as a user does (the
''' address box and Go, then the menu items and buttons), in the program started by StartFixture.
''' </summary>
Partial Public Class ProgramTests

    ''' <summary>
    ''' Finds the program's first open MainForm and runs f on that window's UI thread through
    ''' Invoke, which blocks until f returns; Invoke hands back Object, hence the DirectCast.
    ''' </summary>
    Private Shared Function OnUi(Of T)(ByVal f As Func(Of MainForm, T)) As T
        Dim w As MainForm = Application.OpenForms.OfType(Of MainForm)().First()
        Return DirectCast(w.Invoke(New Func(Of T)(Function() f(w))), T)
    End Function

    ''' <summary>Polls until done answers True or the deadline passes.</summary>
    Private Shared Sub WaitUntil(ByVal deadline As DateTime, ByVal done As Func(Of Boolean))
        ' done is checked before each 100 ms sleep; at the deadline the loop simply ends without
        ' failing, so callers make their own assertion afterwards.
        While Not done() AndAlso DateTime.Now < deadline
            Thread.Sleep(100)
        End While
    End Sub

    Private Shared Function Names(ByVal w As MainForm) As String()
        ' Row texts in the order the list currently shows them.
        Return w.ResourceListView.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray()
    End Function

    ''' <summary>
    ''' A folder holding the folder z and the files a.bin (20000 bytes, 2019), b.txt (5, 2021) and
    ''' c.dat (2000, 2020), shown in the main window.
    ''' </summary>
    Private Shared Function Browse() As String
        Dim root As String = Path.Combine(Path.GetTempPath(), "carotdav-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(root, "z"))
        ' Sizes 5 < 2000 < 20000 and years 2019 < 2020 < 2021 fall in orders different from the
        ' names, so sorting by size or by date gives an order of its own.
        For Each f In {Tuple.Create("a.bin", 20000, 2019), Tuple.Create("b.txt", 5, 2021), Tuple.Create("c.dat", 2000, 2020)}
            ' Each file is all zero bytes, f.Item2 long; its last write time is 1 January of
            ' f.Item3.
            File.WriteAllBytes(Path.Combine(root, f.Item1), New Byte(f.Item2 - 1) {})
            File.SetLastWriteTime(Path.Combine(root, f.Item1), New DateTime(f.Item3, 1, 1))
        Next
        ShowFolder(root)
        Return root
    End Function

    Private Shared Sub ShowFolder(ByVal folder As String)
        OnUi(Function(w)
                 w.UriToolStripTextBox.Text = New Uri(folder & "/").AbsoluteUri
                 w.ToolStripGoButton.PerformClick()
                 Return True
             End Function)
    End Sub

    <Fact> Public Sub BackAndForwardWalkTheVisitedFolders()
        ' DoCallBack runs the body inside the program's AppDomain, where the MainForm lives; that
        ' is why every body here is a Shared method with no arguments.
        pDomain.DoCallBack(AddressOf History)
    End Sub

    Private Shared Sub History()
        Dim root As String = Browse()
        ShowFolder(Path.Combine(root, "z"))
        ' After browsing root and then z, Back must put root's address into the box and Forward
        ' must restore z's.
        Assert.Equal(New Uri(root & "/").ToString(), OnUi(Function(w)
                                                              w.BackToolStripButton.PerformClick()
                                                              Return w.UriToolStripTextBox.Text
                                                          End Function))
        Assert.Equal(New Uri(root & "/z/").ToString(), OnUi(Function(w)
                                                                w.ForwardToolStripMenuItem.PerformClick()
                                                                Return w.UriToolStripTextBox.Text
                                                            End Function))
        Directory.Delete(root, True)
    End Sub

    <Fact> Public Sub SortsByEachKeyBothWays()
        pDomain.DoCallBack(AddressOf Sorting)
    End Sub

    Private Shared Sub Sorting()
        Dim root As String = Browse()
        ' The six sort items are read on the UI thread, in the same order as expected below.
        Dim keys() As ToolStripItem = OnUi(Function(w) New ToolStripItem() {w.SortNameToolStripMenuItem, w.SortSizeToolStripMenuItem, w.SortLastModifiedDateToolStripMenuItem, w.SortURIToolStripMenuItem, w.SortStatusToolStripMenuItem, w.SortCreationDateToolStripMenuItem})
        ' Ascending orders; creation times are the file system's own.
        Dim expected()() As String = {New String() {"a.bin", "b.txt", "c.dat"}, New String() {"b.txt", "c.dat", "a.bin"}, New String() {"a.bin", "c.dat", "b.txt"}, New String() {"a.bin", "b.txt", "c.dat"}, New String() {"a.bin", "b.txt", "c.dat"}, Nothing}
        ' Each key is clicked twice, and the second click must reverse the order of the files.
        For i As Integer = 0 To keys.Length - 1
            Dim key As ToolStripItem = keys(i)
            Dim first() As String = OnUi(Function(w)
                                             key.PerformClick()
                                             Return Names(w)
                                         End Function)
            Dim second() As String = OnUi(Function(w)
                                              key.PerformClick()
                                              Return Names(w)
                                          End Function)
            ' Folder z stays first in both directions, so only the file rows after it are
            ' compared.
            Assert.Equal("z", first(0))
            Assert.Equal("z", second(0))
            Assert.Equal(first.Skip(1).Reverse(), second.Skip(1))
            ' Which click sorts ascending depends on the state the previous key left, so the
            ' expected order may come from either one; creation times have no expected order.
            If expected(i) IsNot Nothing Then Assert.True(first.Skip(1).SequenceEqual(expected(i)) OrElse second.Skip(1).SequenceEqual(expected(i)), key.Name)
        Next
        Directory.Delete(root, True)
    End Sub

    <Fact> Public Sub GroupsByNameSizeAndType()
        pDomain.DoCallBack(AddressOf Grouping)
    End Sub

    Private Shared Sub Grouping()
        Dim root As String = Browse()
        ' Clicks the given grouping item and maps each row's text to its group header, or "" when
        ' the row is in no group.
        Dim groups As Func(Of ToolStripItem, Dictionary(Of String, String)) =
            Function(item) OnUi(Function(w)
                                    item.PerformClick()
                                    Return w.ResourceListView.Items.Cast(Of ListViewItem)().ToDictionary(Function(i) i.Text, Function(i) If(i.Group Is Nothing, "", i.Group.Header))
                                End Function)
        Dim bySize = groups(OnUi(Function(w) w.GroupSizeToolStripMenuItem))
        ' a.bin at 20000 bytes falls in 10-100 kiB, b.txt at 5 bytes in 0-10 kiB, and folder z in
        ' Other.
        Assert.Equal({"10-100 kiB", "0-10 kiB", "Other"}, {bySize("a.bin"), bySize("b.txt"), bySize("z")})
        Dim byType = groups(OnUi(Function(w) w.GroupTypeToolStripMenuItem1))
        ' Files group by their upper-cased extension, folders under Folder.
        Assert.Equal({".BIN", ".TXT", "Folder"}, {byType("a.bin"), byType("b.txt"), byType("z")})
        Dim byName = groups(OnUi(Function(w) w.GroupNameToolStripMenuItem))
        Assert.Equal({"A-H", "Q-Z"}, {byName("c.dat"), byName("z")})
        ' Invoked only for the click; switching grouping off must turn ShowGroups off.
        groups.Invoke(OnUi(Function(w) w.GroupNoneToolStripMenuItem1))
        Assert.False(OnUi(Function(w) w.ResourceListView.ShowGroups))
        Directory.Delete(root, True)
    End Sub

    <Fact> Public Sub SearchFiltersTheList()
        pDomain.DoCallBack(AddressOf Search)
    End Sub

    Private Shared Sub Search()
        Dim root As String = Browse()
        ' What leaving the search box does.
        Dim search As Func(Of String, String()) =
            Function(text) OnUi(Function(w)
                                    w.SearchToolStripTextBox.Text = text
                                    ' OnValidated is protected on ToolStripControlHost, so it is
                                    ' invoked through reflection to raise Validated on the search
                                    ' box as leaving it would.
                                    GetType(ToolStripControlHost).GetMethod("OnValidated", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(w.SearchToolStripTextBox, {EventArgs.Empty})
                                    Return Names(w).OrderBy(Function(n) n).ToArray()
                                End Function)
        ' Only a.bin and b.txt contain "b"; c.dat and folder z are hidden.
        Assert.Equal({"a.bin", "b.txt"}, search("b"))
        Assert.Empty(search("none"))
        ' An empty search text lists all four rows again: z and the three files.
        Assert.Equal(4, search("").Length)
        search.Invoke("b")
        ' With "b" still filtering, clicking the search button must bring back all four rows.
        Assert.Equal(4, OnUi(Function(w)
                                 w.SearchToolStripButton.PerformClick()
                                 Return Names(w).Length
                             End Function))
        Directory.Delete(root, True)
    End Sub

    <Fact> Public Sub ExportedConnectionImportsEqual()
        pDomain.DoCallBack(AddressOf ExportImport)
    End Sub

    Private Shared Sub ExportImport()
        Dim cs As New Valrador.Fs.File.FileConnectionSetting()
        cs.Name = "Exported"
        cs.TargetUri = New Uri("file:///tmp/")
        Dim file As String = Path.GetTempFileName()
        ' Round trip through a file: the import must give back the same type and serialize to the
        ' same XML as the exported setting.
        XmlSettingManager.ExportSetting(cs, file)
        Dim back As Valrador.Fs.ConnectionSettingBase = XmlSettingManager.ImportSetting(file)
        IO.File.Delete(file)
        Assert.IsType(Of Valrador.Fs.File.FileConnectionSetting)(back)
        Assert.Equal(XmlSettingManager.XmlSerializeConnectionSetting(cs), XmlSettingManager.XmlSerializeConnectionSetting(back))
    End Sub

    <Fact> Public Sub NewerVersionIsAnnounced()
        pDomain.DoCallBack(AddressOf VersionCheck)
    End Sub

    ''' <summary>
    ''' Runs the check against a version file and tells whether the New Version item shows.
    ''' </summary>
    Private Shared Function CheckVersion(ByVal line As String) As Boolean
        Dim file As String = Path.GetTempFileName()
        ' The version file holds a single line with the version and a line feed.
        IO.File.WriteAllText(file, line & vbLf)
        ' Pointing VersionCheckUri at the file's URI makes the check read this file.
        CarotDAV.My.MySettings.Default("VersionCheckUri") = New Uri(file).AbsoluteUri
        ' pVersionChecker is Nothing whenever no check is running, which the waits below rely on.
        Dim worker As PropertyInfo = GetType(MainForm).GetProperty("pVersionChecker", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim limit As DateTime = DateTime.Now.AddSeconds(60)
        ' The check started with the program ends first.
        WaitUntil(limit, Function() OnUi(Function(w) worker.GetValue(w) Is Nothing))
        OnUi(Function(w)
                 ' Hiding the item first leaves Available reflecting only the result of this
                 ' check.
                 w.NewVersionToolStripMenuItem.Visible = False
                 GetType(MainForm).GetMethod("VersionCheck", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(w, Nothing)
                 Return True
             End Function)
        WaitUntil(limit, Function() OnUi(Function(w) worker.GetValue(w) Is Nothing))
        IO.File.Delete(file)
        ' Available reports whether the item is set to show, even while its menu is closed, which
        ' Visible would not.
        Return OnUi(Function(w) w.NewVersionToolStripMenuItem.Available)
    End Function

    Private Shared Sub VersionCheck()
        Dim own As Version = GetType(MainForm).Assembly.GetName().Version
        ' The same version with Build + 1 counts as newer and must show the item; the program's
        ' own version must not.
        Assert.True(CheckVersion(New Version(own.Major, own.Minor, own.Build + 1).ToString()))
        Assert.False(CheckVersion(own.ToString()))
    End Sub

    ''' <summary>What the system raises on the list for a drop at the screen point p.</summary>
    Private Shared Sub DropAt(ByVal lv As ListView, ByVal data As IDataObject, ByVal p As Point, ByVal allowed As DragDropEffects)
        ' keyState 0 means no key is held; the same args go to all three calls, so an effect set
        ' while entering or passing over the list carries over to the drop.
        Dim e As New DragEventArgs(data, 0, p.X, p.Y, allowed, DragDropEffects.None)
        For Each name As String In {"OnDragEnter", "OnDragOver", "OnDragDrop"}
            GetType(Control).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(lv, {e})
        Next
    End Sub

    <Fact> Public Sub DroppedFilesAreUploaded()
        pDomain.DoCallBack(AddressOf Drop)
    End Sub

    Private Shared Sub Drop()
        Dim root As String = Path.Combine(Path.GetTempPath(), "carotdav-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(root)
        ShowFolder(root)
        Dim source As String = Path.Combine(Path.GetTempPath(), "dropped-" & Guid.NewGuid().ToString("N") & ".txt")
        IO.File.WriteAllText(source, "dropped")
        OnUi(Function(w)
                 Dim lv As ListView = w.ResourceListView
                 ' A point just inside the list's bottom-right corner lies below the rows, so the
                 ' drop targets the folder shown.
                 Dim p As Point = lv.PointToScreen(New Point(lv.Width - 5, lv.Height - 5))
                 DropAt(lv, New DataObject(DataFormats.FileDrop, New String() {source}), p, DragDropEffects.Copy Or DragDropEffects.Move)
                 Return True
             End Function)
        Dim target As String = Path.Combine(root, Path.GetFileName(source))
        ' Uploading happens after the drop returns; waiting for the full 7 bytes of "dropped"
        ' avoids reading a partly written file.
        WaitUntil(DateTime.Now.AddSeconds(30), Function() IO.File.Exists(target) AndAlso New FileInfo(target).Length = 7)
        Assert.Equal("dropped", IO.File.ReadAllText(target))
        ' The folder was empty when listed: Select All follows the new row without a click.
        WaitUntil(DateTime.Now.AddSeconds(5), Function() OnUi(Function(w) w.SelectAllToolStripMenuItem.Enabled))
        Assert.True(OnUi(Function(w) w.SelectAllToolStripMenuItem.Enabled))
        IO.File.Delete(source)
        Directory.Delete(root, True)
    End Sub

    <Fact> Public Sub DraggedFilesMoveOntoAFolderRow()
        pDomain.DoCallBack(AddressOf DragInside)
    End Sub

    ''' <summary>What ItemDrag starts, then the drop onto the row of z with no key held.</summary>
    Private Shared Sub DragInside()
        Dim root As String = Browse()
        OnUi(Function(w)
                 Dim lv As ListView = w.ResourceListView
                 Dim rows As List(Of ListViewItem) = lv.Items.Cast(Of ListViewItem)().ToList()
                 ' Selects a.bin and b.txt and deselects every other row.
                 rows.ForEach(Sub(i) i.Selected = i.Text = "a.bin" OrElse i.Text = "b.txt")
                 Dim dragged As Valrador.Fs.ResourceInfo() = rows.Where(Function(i) i.Selected).Select(Function(i) DirectCast(i.Tag, Valrador.Fs.ResourceInfo)).ToArray()
                 Dim field As Func(Of String, FieldInfo) = Function(n) GetType(MainForm).GetField(n, BindingFlags.NonPublic Or BindingFlags.Instance)
                 ' Builds the data object ItemDrag would create from the selected rows'
                 ' ResourceInfo tags and the window's cache.
                 Dim d As New CarotDAVDataObject(w.CurrentConnectionSetting, dragged, CarotDAVDataObject.CarotDAVDataObjectType.DragDrop, DirectCast(GetType(MainForm).GetProperty("pCache", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(w), CacheManager))
                 ' While pDraggingDataObject holds the object, the window handles the drop as a
                 ' drag from its own list; it is cleared again right after the drop.
                 field("pDraggingDataObject").SetValue(w, d)
                 ' Four pixels inside the top-left corner of z's row, in screen coordinates as
                 ' DropAt expects.
                 Dim p As Point = lv.PointToScreen(rows.First(Function(i) i.Text = "z").Bounds.Location + New Size(4, 4))
                 DropAt(lv, New DataObject(d), p, DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link)
                 field("pDraggingDataObject").SetValue(w, Nothing)
                 Return True
             End Function)
        ' The move finishes after the drop returns, so the wait ends once b.txt has left root.
        WaitUntil(DateTime.Now.AddSeconds(30), Function() Not IO.File.Exists(Path.Combine(root, "b.txt")))
        Assert.Equal({"a.bin", "b.txt"}, Directory.GetFiles(Path.Combine(root, "z")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n).ToArray())
        ' Only c.dat, which was not selected, stays in root.
        Assert.Equal({"c.dat"}, Directory.GetFiles(root).Select(Function(f) Path.GetFileName(f)).ToArray())
        Directory.Delete(root, True)
    End Sub
End Class
