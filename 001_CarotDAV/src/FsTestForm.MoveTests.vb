' Exercises the Move and Copy operations of pFS against a live remote store: rename in place, move
' to another folder, and move with rename, each for a file and then a folder, plus overwrite and
' copy variants. Each test creates its own items under the base URI with SubCreateFile and
' SubCreateFolder and then performs the operation. It checks the returned value, whether the
' source is gone or preserved, and the entry listed under the expected parent. For files it also
' checks the content through SubReadConfirm. Any mismatch throws, which aborts the test and skips
' the cleanup that follows. Each test that finishes deletes what it created, so the same names can
' be reused by the next test.
Imports Valrador.Fs
Imports Valrador.Fs.Webdav
Partial Public Class FsTestForm
    Inherits System.Windows.Forms.Form

#Region "State"

#End Region

#Region "Test"

    ''' <summary>
    ''' Renames a file and then a folder inside the base folder by passing no new parent. When the
    ''' store does not force overwrites, it also checks that renaming onto an existing name is
    ''' refused and leaves both items intact.
    ''' </summary>
    Private Sub MoveTest1(ByVal base As Uri, ByVal name As String, ByVal destname As String)
        Log("MoveTest1 Rename　" & name & " " & destname)
        ' The base URI is resolved to an id once. Every later create and lookup goes through
        ' baseid and a child name rather than through a URI.
        Dim baseid As ResourceId = pFS.GetInfo(base).Id
        Dim id As ResourceId
        ' The source is filled from seed with FileSize bytes, so SubReadConfirm can later prove
        ' that the renamed file still carries the same content.
        Dim sourceid As ResourceId = SubCreateFile(baseid, name, seed, FileSize)

        'move file
        Dim t As ReturnedInfo

        'delete existing file
        Try
            ' Clears any item already at destname so the plain rename below has no target in its
            ' way. A missing item is the normal case, so its not-found exception is swallowed.
            Dim info As ResourceInfo = pFS.GetInfo(baseid, destname)
            pFS.Delete(info.Id)
        Catch ex As RemoteResourceNotFoundException
        End Try
        ' Nothing as the new parent asks for a rename within the current folder, which the lookup
        ' through baseid below relies on. Overwrite is False.
        t = pFS.Move(sourceid, Nothing, destname, False)
        ' Move may hand back either a full ResourceInfo or only a ResourceId. Returned info must
        ' equal a fresh GetInfo of the same id. A bare id is resolved with GetInfo, so the checks
        ' below can use tinfo in both cases.
        Dim tinfo As ResourceInfo = TryCast(t, ResourceInfo)
        If Not tinfo Is Nothing Then
            Log("info returned")
            id = tinfo.Id
            Dim tinfo2 As ResourceInfo = pFS.GetInfo(id)
            If Not RiEqual(tinfo, tinfo2) Then Throw New Exception
        Else
            Log("id returned")
            id = TryCast(t, ResourceId)
            tinfo = pFS.GetInfo(id)
        End If
        ' The id and its info must both describe a non-collection whose last URI segment is
        ' destname. For example, renaming a.txt to b.txt must yield a URI ending in b.txt.
        If id.IsCollection Then Throw New Exception
        If UriUtil.GetLastName(id.Uri) <> destname Then Throw New Exception
        If tinfo.IsCollection Then Throw New Exception
        If UriUtil.GetLastName(tinfo.Id.Uri) <> destname Then Throw New Exception
        If tinfo.Size <> FileSize Then Throw New Exception
        ' The old URI must no longer resolve, which is what separates a move from a copy.
        SubConfirmNotExists(sourceid.Uri)
        ' Looking up destname under the original parent confirms that the item stayed in the same
        ' folder and that the listing agrees with what Move reported.
        Dim tinfo3 As ResourceInfo = pFS.GetInfo(baseid, destname)
        If Not RiEqual(tinfo, tinfo3) Then Throw New Exception
        ' Content is read through the id the listing returns, not the one Move returned.
        SubReadConfirm(tinfo3.Id, seed, FileSize)

        'cleanup
        pFS.Delete(tinfo3.Id)

        'move file to existing file
        If (pFS.Ability And FsAbility.ForceOverwrite) = 0 Then
            ' This block runs only when Ability lacks ForceOverwrite. The target is written from
            ' seed2 with 10 bytes, so its size and content both differ from the source and any
            ' swap or overwrite would be detected.
            sourceid = SubCreateFile(baseid, name, seed, FileSize)
            Dim destid As ResourceId = SubCreateFile(baseid, destname, seed2, 10)
            Try
                t = pFS.Move(sourceid, Nothing, destname, False)
                ' This line is reached only if Move returned normally onto an existing name
                ' without overwrite, which the test counts as a bad server response. The expected
                ' DestinationAlreadyExistsException jumps past it.
                Throw New InvalidServerResponseException 'FALSE
            Catch ex As DestinationAlreadyExistsException
            End Try
            ' After the refused move, the source must still hold its seed data under the old name
            ' and the target its 10 seed2 bytes. Both are then deleted so the folder cases can
            ' reuse the names.
            tinfo = pFS.GetInfo(baseid, name)
            SubReadConfirm(tinfo.Id, seed, FileSize)
            pFS.Delete(tinfo.Id)
            tinfo3 = pFS.GetInfo(baseid, destname)
            SubReadConfirm(tinfo3.Id, seed2, 10)
            pFS.Delete(tinfo3.Id)
        End If

        'move folder
        sourceid = SubCreateFolder(baseid, name).Id
        ' The folder rename repeats the file checks with IsCollection expected to be true. Size
        ' and content are not checked for a folder.
        t = pFS.Move(sourceid, Nothing, destname, False)
        tinfo = TryCast(t, ResourceInfo)
        If Not tinfo Is Nothing Then
            Log("info returned")
            id = tinfo.Id
            Dim tinfo2 As ResourceInfo = pFS.GetInfo(id)
            If Not RiEqual(tinfo, tinfo2) Then Throw New Exception
        Else
            Log("id returned")
            id = TryCast(t, ResourceId)
            tinfo = pFS.GetInfo(id)
        End If
        If Not id.IsCollection Then Throw New Exception
        If UriUtil.GetLastName(id.Uri) <> destname Then Throw New Exception
        If Not tinfo.IsCollection Then Throw New Exception
        If UriUtil.GetLastName(tinfo.Id.Uri) <> destname Then Throw New Exception
        SubConfirmNotExists(sourceid.Uri)
        tinfo3 = pFS.GetInfo(baseid, destname)
        ' Beyond matching the returned info, the listed entry must itself be a collection.
        If Not tinfo3.IsCollection Then Throw New Exception
        If Not RiEqual(tinfo, tinfo3) Then Throw New Exception
        'cleanup
        pFS.Delete(tinfo3.Id)

        'move folder to existing folder
        If (pFS.Ability And FsAbility.ForceOverwrite) = 0 Then
            ' This is the same refusal check for folders. Both folders exist before Move runs, and
            ' after the exception both must still be listed as collections before they are
            ' deleted.
            sourceid = SubCreateFolder(baseid, name).Id
            Dim destid As ResourceId = SubCreateFolder(baseid, destname).Id
            Try
                t = pFS.Move(sourceid, Nothing, destname, False)
                Throw New InvalidServerResponseException 'FALSE
            Catch ex As DestinationAlreadyExistsException
            End Try
            tinfo = pFS.GetInfo(baseid, name)
            If Not tinfo.IsCollection Then Throw New Exception
            'cleanup
            pFS.Delete(tinfo.Id)
            tinfo3 = pFS.GetInfo(baseid, destname)
            If Not tinfo3.IsCollection Then Throw New Exception
            'cleanup
            pFS.Delete(tinfo3.Id)
        End If
    End Sub

    ''' <summary>
    ''' Moves a file and then a folder into a newly created subfolder while keeping the name, then
    ''' checks that a move onto an existing name there is refused. The subfolder is removed at the
    ''' end.
    ''' </summary>
    Private Sub MoveTest2(ByVal base As Uri, ByVal name As String, ByVal dirname As String)
        Log("MoveTest2 Move " & name & " " & dirname)
        Dim baseid As ResourceId = pFS.GetInfo(base).Id

        'create dir
        Dim dirid As ResourceId = SubCreateFolder(baseid, dirname).Id

        'create file
        Dim id As ResourceId
        Dim sourceid As ResourceId = SubCreateFile(baseid, name, seed, FileSize)

        'move file to dir
        Dim t As ReturnedInfo
        ' Nothing as the new name keeps the source name, so the checks below compare the last URI
        ' segment with name rather than with a new one.
        t = pFS.Move(sourceid, dirid, Nothing, False)
        Dim tinfo As ResourceInfo = TryCast(t, ResourceInfo)

        If Not tinfo Is Nothing Then
            Log("info returned")
            id = tinfo.Id
            Dim tinfo2 As ResourceInfo = pFS.GetInfo(id)
            If Not RiEqual(tinfo, tinfo2) Then Throw New Exception
        Else
            Log("id returned")
            id = TryCast(t, ResourceId)
            tinfo = pFS.GetInfo(id)
        End If
        If id.IsCollection Then Throw New Exception
        If UriUtil.GetLastName(id.Uri) <> name Then Throw New Exception
        If tinfo.IsCollection Then Throw New Exception
        If UriUtil.GetLastName(tinfo.Id.Uri) <> name Then Throw New Exception
        If tinfo.Size <> FileSize Then Throw New Exception
        SubConfirmNotExists(sourceid.Uri)
        ' The lookup goes through dirid instead of baseid, proving that the item changed parent.
        Dim tinfo3 As ResourceInfo = pFS.GetInfo(dirid, name)
        If Not RiEqual(tinfo, tinfo3) Then Throw New Exception
        SubReadConfirm(tinfo3.Id, seed, FileSize)

        'cleanup
        pFS.Delete(tinfo3.Id)

        'move file to existing destination
        If (pFS.Ability And FsAbility.ForceOverwrite) = 0 Then
            sourceid = SubCreateFile(baseid, name, seed, FileSize)
            ' The conflicting file has the same name inside dirid and holds 10 bytes from seed2.
            Dim destid As ResourceId = SubCreateFile(dirid, name, seed2, 10)
            Try
                t = pFS.Move(sourceid, dirid, Nothing, False)
                Throw New InvalidServerResponseException 'FALSE
            Catch ex As DestinationAlreadyExistsException
            End Try
            ' The source must remain under baseid with its seed data, and the file in dirid must
            ' keep its seed2 content.
            tinfo = pFS.GetInfo(baseid, name)
            SubReadConfirm(tinfo.Id, seed, FileSize)
            pFS.Delete(tinfo.Id)
            tinfo3 = pFS.GetInfo(dirid, name)
            SubReadConfirm(tinfo3.Id, seed2, 10)
            pFS.Delete(tinfo3.Id)
        End If

        'move dir
        sourceid = SubCreateFolder(baseid, name).Id
        ' The folder is moved into dirid under its own name. The checks mirror the file case with
        ' IsCollection inverted.
        t = pFS.Move(sourceid, dirid, Nothing, False)
        tinfo = TryCast(t, ResourceInfo)
        If Not tinfo Is Nothing Then
            Log("info returned")
            id = tinfo.Id
            Dim tinfo2 As ResourceInfo = pFS.GetInfo(id)
            If Not RiEqual(tinfo, tinfo2) Then Throw New Exception
        Else
            Log("id returned")
            id = TryCast(t, ResourceId)
            tinfo = pFS.GetInfo(id)
        End If
        If Not id.IsCollection Then Throw New Exception
        If UriUtil.GetLastName(id.Uri) <> name Then Throw New Exception
        If Not tinfo.IsCollection Then Throw New Exception
        If UriUtil.GetLastName(tinfo.Id.Uri) <> name Then Throw New Exception
        SubConfirmNotExists(sourceid.Uri)
        tinfo3 = pFS.GetInfo(dirid, name)
        If Not tinfo3.IsCollection Then Throw New Exception
        If Not RiEqual(tinfo, tinfo3) Then Throw New Exception
        'cleanup
        pFS.Delete(tinfo3.Id)

        'move dir to existing destination
        If (pFS.Ability And FsAbility.ForceOverwrite) = 0 Then
            sourceid = SubCreateFolder(baseid, name).Id
            ' A folder with the same name already inside dirid should trigger the refusal.
            Dim destid As ResourceId = SubCreateFolder(dirid, name).Id
            Try
                t = pFS.Move(sourceid, dirid, Nothing, False)
                Throw New InvalidServerResponseException 'FALSE
            Catch ex As DestinationAlreadyExistsException
            End Try
            tinfo = pFS.GetInfo(baseid, name)
            If Not tinfo.IsCollection Then Throw New Exception
            'cleanup
            pFS.Delete(tinfo.Id)
            tinfo3 = pFS.GetInfo(dirid, name)
            If Not tinfo3.IsCollection Then Throw New Exception
            'cleanup
            pFS.Delete(tinfo3.Id)
        End If
        'delete dir
        pFS.Delete(dirid) 'delete
    End Sub

    ''' <summary>
    ''' Moves into the subfolder and renames in the same call, so every result is expected as
    ''' destname under dirid.
    ''' </summary>
    Private Sub MoveTest3(ByVal base As Uri, ByVal name As String, ByVal destname As String, ByVal dirname As String)
        Log("MoveTest3 MoveAndRename " & name & " " & destname & " " & dirname)
        Dim baseid As ResourceId = pFS.GetInfo(base).Id

        'create dir
        Dim dirid As ResourceId = SubCreateFolder(baseid, dirname).Id

        'create file
        Dim id As ResourceId
        Dim sourceid As ResourceId = SubCreateFile(baseid, name, seed, FileSize)

        'move file to dir
        Dim t As ReturnedInfo
        ' Both a new parent and a new name are passed. The item named name under baseid should end
        ' up as destname inside dirid.
        t = pFS.Move(sourceid, dirid, destname, False)
        Dim tinfo As ResourceInfo = TryCast(t, ResourceInfo)

        If Not tinfo Is Nothing Then
            Log("info returned")
            id = tinfo.Id
            Dim tinfo2 As ResourceInfo = pFS.GetInfo(id)
            If Not RiEqual(tinfo, tinfo2) Then Throw New Exception
        Else
            Log("id returned")
            id = TryCast(t, ResourceId)
            tinfo = pFS.GetInfo(id)
        End If
        If id.IsCollection Then Throw New Exception
        If UriUtil.GetLastName(id.Uri) <> destname Then Throw New Exception
        If tinfo.IsCollection Then Throw New Exception
        If UriUtil.GetLastName(tinfo.Id.Uri) <> destname Then Throw New Exception
        If tinfo.Size <> FileSize Then Throw New Exception
        SubConfirmNotExists(sourceid.Uri)
        ' The source URI must be gone, and destname must be listed under dirid, not under baseid.
        Dim tinfo3 As ResourceInfo = pFS.GetInfo(dirid, destname)
        If Not RiEqual(tinfo, tinfo3) Then Throw New Exception
        SubReadConfirm(tinfo3.Id, seed, FileSize)

        'cleanup
        pFS.Delete(tinfo3.Id)

        'move file to existing destination
        If (pFS.Ability And FsAbility.ForceOverwrite) = 0 Then
            sourceid = SubCreateFile(baseid, name, seed, FileSize)
            ' The conflict is created at the exact combined destination: destname inside dirid, 10
            ' bytes from seed2.
            Dim destid As ResourceId = SubCreateFile(dirid, destname, seed2, 10)
            Try
                t = pFS.Move(sourceid, dirid, destname, False)
                Throw New InvalidServerResponseException 'FALSE
            Catch ex As DestinationAlreadyExistsException
            End Try
            tinfo = pFS.GetInfo(baseid, name)
            SubReadConfirm(tinfo.Id, seed, FileSize)
            pFS.Delete(tinfo.Id)
            tinfo3 = pFS.GetInfo(dirid, destname)
            SubReadConfirm(tinfo3.Id, seed2, 10)
            pFS.Delete(tinfo3.Id)
        End If

        'move dir
        sourceid = SubCreateFolder(baseid, name).Id

        ' The folder version of the combined move uses the same checks, with the entry expected as
        ' a collection.
        t = pFS.Move(sourceid, dirid, destname, False)
        tinfo = TryCast(t, ResourceInfo)
        If Not tinfo Is Nothing Then
            Log("info returned")
            id = tinfo.Id
            Dim tinfo2 As ResourceInfo = pFS.GetInfo(id)
            If Not RiEqual(tinfo, tinfo2) Then Throw New Exception
        Else
            Log("id returned")
            id = TryCast(t, ResourceId)
            tinfo = pFS.GetInfo(id)
        End If
        If Not id.IsCollection Then Throw New Exception
        If UriUtil.GetLastName(id.Uri) <> destname Then Throw New Exception
        If Not tinfo.IsCollection Then Throw New Exception
        If UriUtil.GetLastName(tinfo.Id.Uri) <> destname Then Throw New Exception
        SubConfirmNotExists(sourceid.Uri)
        tinfo3 = pFS.GetInfo(dirid, destname)
        If Not RiEqual(tinfo, tinfo3) Then Throw New Exception
        If Not tinfo3.IsCollection Then Throw New Exception
        'cleanup
        pFS.Delete(tinfo3.Id)

        'move dir to existing destination
        If (pFS.Ability And FsAbility.ForceOverwrite) = 0 Then
            sourceid = SubCreateFolder(baseid, name).Id
            ' The existing folder sits at destname inside dirid, so the combined move should be
            ' refused and leave both folders in place.
            Dim destid As ResourceId = SubCreateFolder(dirid, destname).Id
            Try
                t = pFS.Move(sourceid, dirid, destname, False)
                Throw New InvalidServerResponseException 'FALSE
            Catch ex As DestinationAlreadyExistsException
            End Try
            tinfo = pFS.GetInfo(baseid, name)
            If Not tinfo.IsCollection Then Throw New Exception
            'cleanup
            pFS.Delete(tinfo.Id)
            tinfo3 = pFS.GetInfo(dirid, destname)
            If Not tinfo3.IsCollection Then Throw New Exception
            'cleanup
            pFS.Delete(tinfo3.Id)
        End If
        'delete dir
        pFS.Delete(dirid) 'delete
    End Sub

    ''' <summary>
    ''' Renames a file onto an existing file with overwrite True and expects the source to replace
    ''' it.
    ''' </summary>
    Private Sub MoveOverwriteTest1(ByVal base As Uri, ByVal name As String, ByVal destname As String)
        Log("MoveOverwriteTest1 Rename " & name & " " & destname)
        Dim baseid As ResourceId = pFS.GetInfo(base).Id
        Dim id As ResourceId
        Dim sourceid As ResourceId = SubCreateFile(baseid, name, seed, FileSize)
        ' The target uses seed2 but the same FileSize as the source, so the size check alone
        ' cannot tell them apart. If the old target survived, the size would still equal FileSize,
        ' but reading it against seed would fail.
        Dim destid As ResourceId = SubCreateFile(baseid, destname, seed2, FileSize)

        'move file
        Dim t As ReturnedInfo
        ' Overwrite is True, so no DestinationAlreadyExistsException is expected here.
        t = pFS.Move(sourceid, Nothing, destname, True)
        Dim tinfo As ResourceInfo = TryCast(t, ResourceInfo)
        If Not tinfo Is Nothing Then
            Log("info returned")
            id = tinfo.Id
            Dim tinfo2 As ResourceInfo = pFS.GetInfo(id)
            If Not RiEqual(tinfo, tinfo2) Then Throw New Exception
        Else
            Log("id returned")
            id = TryCast(t, ResourceId)
            tinfo = pFS.GetInfo(id)
        End If
        If id.IsCollection Then Throw New Exception
        If UriUtil.GetLastName(id.Uri) <> destname Then Throw New Exception
        If tinfo.IsCollection Then Throw New Exception
        If UriUtil.GetLastName(tinfo.Id.Uri) <> destname Then Throw New Exception
        If tinfo.Size <> FileSize Then Throw New Exception
        SubConfirmNotExists(sourceid.Uri)
        Dim tinfo3 As ResourceInfo = pFS.GetInfo(baseid, destname)
        If Not RiEqual(tinfo, tinfo3) Then Throw New Exception
        ' Reading with seed through the id from Move shows that the entry now holds the source
        ' data, not the replaced seed2 data.
        SubReadConfirm(id, seed, FileSize)

        'cleanup
        pFS.Delete(id)

    End Sub

    ''' <summary>
    ''' Moves a file into dirid onto a same-named file with overwrite set, keeping the name.
    ''' </summary>
    Private Sub MoveOVerwriteTest2(ByVal base As Uri, ByVal name As String, ByVal dirname As String)
        Log("MoveOVerwriteTest2 Move " & name & " " & dirname)
        ' Logs the Move signature being exercised, with the name argument written as null.
        Log("Public Function Move(ByVal id As ResourceId, ByVal newparentid As ResourceId, null, ByVal overwrite As Boolean) As ResourceId")
        Dim baseid As ResourceId = pFS.GetInfo(base).Id

        'create dir
        Dim dirid As ResourceId = SubCreateFolder(baseid, dirname).Id

        'create file
        Dim id As ResourceId
        Dim sourceid As ResourceId = SubCreateFile(baseid, name, seed, FileSize)
        ' This same-size seed2 file in dirid is the entry the move is expected to replace.
        Dim destid As ResourceId = SubCreateFile(dirid, name, seed2, FileSize)

        'move file to dir
        Dim t As ReturnedInfo
        t = pFS.Move(sourceid, dirid, Nothing, True)
        Dim tinfo As ResourceInfo = TryCast(t, ResourceInfo)

        If Not tinfo Is Nothing Then
            Log("info returned")
            id = tinfo.Id
            Dim tinfo2 As ResourceInfo = pFS.GetInfo(id)
            If Not RiEqual(tinfo, tinfo2) Then Throw New Exception
        Else
            Log("id returned")
            id = TryCast(t, ResourceId)
            tinfo = pFS.GetInfo(id)
        End If
        If id.IsCollection Then Throw New Exception
        If UriUtil.GetLastName(id.Uri) <> name Then Throw New Exception
        If tinfo.IsCollection Then Throw New Exception
        If UriUtil.GetLastName(tinfo.Id.Uri) <> name Then Throw New Exception
        If tinfo.Size <> FileSize Then Throw New Exception
        SubConfirmNotExists(sourceid.Uri)
        Dim tinfo3 As ResourceInfo = pFS.GetInfo(dirid, name)
        If Not RiEqual(tinfo, tinfo3) Then Throw New Exception
        ' Content must match seed, which shows that the moved file replaced the seed2 file.
        SubReadConfirm(tinfo3.Id, seed, FileSize)

        'cleanup
        pFS.Delete(id)
        ' dirid is removed after the moved file, so nothing created by this test remains.
        pFS.Delete(dirid)

    End Sub

    ''' <summary>
    ''' Moves a file into dirid and renames it onto an existing destname there, with overwrite set.
    ''' </summary>
    Private Sub MoveOverwriteTest3(ByVal base As Uri, ByVal name As String, ByVal destname As String, ByVal dirname As String)
        Log("MoveOverwriteTest3 MoveAndRename " & name & " " & destname & " " & dirname)
        Dim baseid As ResourceId = pFS.GetInfo(base).Id

        'create dir
        Dim dirid As ResourceId = SubCreateFolder(baseid, dirname).Id

        'create file
        Dim id As ResourceId
        Dim sourceid As ResourceId = SubCreateFile(baseid, name, seed, FileSize)
        ' The existing target has the same size as the source but holds seed2, so only the content
        ' read below can tell which file survived.
        Dim destid As ResourceId = SubCreateFile(dirid, destname, seed2, FileSize)

        'move file to dir
        Dim t As ReturnedInfo
        t = pFS.Move(sourceid, dirid, destname, True)
        Dim tinfo As ResourceInfo = TryCast(t, ResourceInfo)

        If Not tinfo Is Nothing Then
            Log("info returned")
            id = tinfo.Id
            Dim tinfo2 As ResourceInfo = pFS.GetInfo(id)
            If Not RiEqual(tinfo, tinfo2) Then Throw New Exception
        Else
            Log("id returned")
            id = TryCast(t, ResourceId)
            tinfo = pFS.GetInfo(id)
        End If
        If id.IsCollection Then Throw New Exception
        If UriUtil.GetLastName(id.Uri) <> destname Then Throw New Exception
        If tinfo.IsCollection Then Throw New Exception
        If UriUtil.GetLastName(tinfo.Id.Uri) <> destname Then Throw New Exception
        If tinfo.Size <> FileSize Then Throw New Exception
        SubConfirmNotExists(sourceid.Uri)
        Dim tinfo3 As ResourceInfo = pFS.GetInfo(dirid, destname)
        If Not RiEqual(tinfo, tinfo3) Then Throw New Exception
        ' A seed match through the returned id confirms that the source content replaced the
        ' target.
        SubReadConfirm(id, seed, FileSize)

        'cleanup
        pFS.Delete(id)
        ' The subfolder is deleted last, after the moved file inside it.
        pFS.Delete(dirid)

    End Sub

    ''' <summary>
    ''' Copies a file and then a folder to destname inside the base folder and checks that the
    ''' source is left unchanged. It then checks that copying onto an existing name is refused when
    ''' the store neither forces nor offers overwriting.
    ''' </summary>
    Private Sub CopyTest1(ByVal base As Uri, ByVal name As String, ByVal destname As String)
        Log("CopyTest1 RenameCopy " & name & " " & destname)
        Dim baseid As ResourceId = pFS.GetInfo(base).Id
        Dim id As ResourceId
        Dim sourceid As ResourceId = SubCreateFile(baseid, name, seed, FileSize)
        Dim tinfo3 As ResourceInfo
        'copy file
        Dim t As ReturnedInfo
        Dim tinfo As ResourceInfo
        ' This snapshot of the source is taken before the copy and compared afterwards to show
        ' that Copy did not alter the original.
        Dim tinfo0 As ResourceInfo = pFS.GetInfo(sourceid)
        ' Nothing as the parent copies within baseid under the new name.
        t = pFS.Copy(sourceid, Nothing, destname, False)
        tinfo = TryCast(t, ResourceInfo)
        If Not tinfo Is Nothing Then
            Log("info returned")
            id = tinfo.Id
            Dim tinfo2 As ResourceInfo = pFS.GetInfo(id)
            If Not RiEqual(tinfo, tinfo2) Then Throw New Exception
        Else
            Log("id returned")
            id = TryCast(t, ResourceId)
            tinfo = pFS.GetInfo(id)
        End If
        If id.IsCollection Then Throw New Exception
        If UriUtil.GetLastName(id.Uri) <> destname Then Throw New Exception
        If tinfo.IsCollection Then Throw New Exception
        If UriUtil.GetLastName(tinfo.Id.Uri) <> destname Then Throw New Exception
        If tinfo.Size <> FileSize Then Throw New Exception

        ' Unlike the move tests, the source must still exist, equal to its snapshot and readable
        ' with seed. The copy must be listed under destname with the same seed content.
        tinfo3 = pFS.GetInfo(baseid, name)
        If Not RiEqual(tinfo0, tinfo3) Then Throw New Exception
        SubReadConfirm(tinfo3.Id, seed, FileSize)
        Dim tinfo2_3 As ResourceInfo = pFS.GetInfo(baseid, destname)
        If Not RiEqual(tinfo, tinfo2_3) Then Throw New Exception
        SubReadConfirm(tinfo2_3.Id, seed, FileSize)

        'cleanup
        pFS.Delete(tinfo2_3.Id)
        ' The source is deleted through the id in the snapshot taken before the copy.
        pFS.Delete(tinfo0.Id)

        'copy file to existing file
        If (pFS.Ability And FsAbility.ForceOverwrite) = 0 AndAlso (pFS.Ability And FsAbility.OverWriteFile) = 0 Then
            ' This block is skipped when Ability has either ForceOverwrite or OverWriteFile set.
            ' Refusal is expected only from a store with neither flag.
            sourceid = SubCreateFile(baseid, name, seed, FileSize)
            Dim destid As ResourceId = SubCreateFile(baseid, destname, seed2, 10)
            Try
                t = pFS.Copy(sourceid, Nothing, destname, False)
                ' This line is reached only if Copy returned normally onto an existing name, which
                ' counts as a bad response. The expected refusal exception skips it.
                Throw New InvalidServerResponseException 'FALSE
            Catch ex As DestinationAlreadyExistsException
            End Try
            tinfo = pFS.GetInfo(baseid, name)
            SubReadConfirm(tinfo.Id, seed, FileSize)
            pFS.Delete(tinfo.Id)
            ' The refused copy must leave the 10-byte seed2 target as it was.
            Dim tinfo3_2 As ResourceInfo = pFS.GetInfo(baseid, destname)
            SubReadConfirm(tinfo3_2.Id, seed2, 10)
            pFS.Delete(tinfo3_2.Id)
        End If

        'copy folder
        tinfo0 = SubCreateFolder(baseid, name)
        ' The folder is copied only when its info reports CanCopy. The folder itself is deleted
        ' after this If in either case.
        If tinfo0.CanCopy Then
            t = pFS.Copy(tinfo0.Id, Nothing, destname, False)
            tinfo = TryCast(t, ResourceInfo)
            If Not tinfo Is Nothing Then
                Log("info returned")
                id = tinfo.Id
                Dim tinfo2 As ResourceInfo = pFS.GetInfo(id)
                If Not RiEqual(tinfo, tinfo2) Then Throw New Exception
            Else
                Log("id returned")
                id = TryCast(t, ResourceId)
                tinfo = pFS.GetInfo(id)
            End If
            If Not id.IsCollection Then Throw New Exception
            If UriUtil.GetLastName(id.Uri) <> destname Then Throw New Exception
            If Not tinfo.IsCollection Then Throw New Exception
            If UriUtil.GetLastName(tinfo.Id.Uri) <> destname Then Throw New Exception

            tinfo3 = pFS.GetInfo(baseid, name)
            ' The source folder must still equal its pre-copy info held in tinfo0.
            If Not RiEqual(tinfo0, tinfo3) Then Throw New Exception
            tinfo2_3 = pFS.GetInfo(baseid, destname)
            If Not RiEqual(tinfo, tinfo2_3) Then Throw New Exception
            'cleanup
            pFS.Delete(tinfo2_3.Id)
        End If
        'cleanup
        pFS.Delete(tinfo0.Id)

        'copy folder to existing folder
        If (pFS.Ability And FsAbility.ForceOverwrite) = 0 AndAlso (pFS.Ability And FsAbility.OverWriteFile) = 0 Then
            ' tinfo holds the folder created for the conflict. When CanCopy is false, the code
            ' goes straight to deleting it.
            tinfo = SubCreateFolder(baseid, name)
            If tinfo.CanCopy Then
                id = tinfo.Id
                Dim destid As ResourceId = SubCreateFolder(baseid, destname).Id
                Try
                    t = pFS.Copy(id, Nothing, destname, False)
                    Throw New InvalidServerResponseException 'FALSE
                Catch ex As DestinationAlreadyExistsException
                End Try
                ' Reassigning tinfo to the listed source folder keeps it pointing at that folder,
                ' so the delete after the inner If removes it on both paths.
                tinfo = pFS.GetInfo(baseid, name)
                If Not tinfo.IsCollection Then Throw New Exception
                tinfo2_3 = pFS.GetInfo(baseid, destname)
                If Not tinfo2_3.IsCollection Then Throw New Exception
                'cleanup
                pFS.Delete(tinfo2_3.Id)
            End If
            'cleanup
            pFS.Delete(tinfo.Id)
        End If

    End Sub

#End Region

End Class
