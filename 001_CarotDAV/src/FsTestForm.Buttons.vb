' Button handlers of a test form that exercise the file-system object pFS against the address
' typed into TextBox2. Most handlers parse that address, take the name list from CreateFilenames
' and call one or more per-name test routines, then log "OK". The test routines and checks throw
' on the first mismatch, so a single failure ends the whole run and the handler's Catch logs the
' exception text instead of "OK". GetInfoTest and GetEntriesTest check that the Uri-based and
' id-based lookup overloads agree with each other, comparing results with RiEqual after
' normalising order with SortRis.
Imports System.IO

Imports Valrador.Fs
Imports Valrador.Fs.FsUtil


Partial Public Class FsTestForm
    Inherits Form


#Region "Test Method"

    Private Sub ButtonRead_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonRead.Click
        Call Log(Nothing)

        ' Parsed before the Try, so malformed text raises UriFormatException out of this handler
        ' instead of reaching its Catch.
        Dim targeturi As New Uri(TextBox2.Text)
        ' Caps the run at 100 read tests no matter how large the tree is.
        Dim numoftests = 0
        Try
            Call Log("Listing Files")
            Dim rilist As New List(Of ResourceInfo)
            ' add the target entry
            rilist.Add(pFS.GetInfo(targeturi))
            ' Each pass of this loop finds the next readable file in a breadth-first walk that
            ' starts at the target, then runs one read test on it.
            Do While (rilist.Count > 0 AndAlso numoftests < 100)
                Dim fri As ResourceInfo = Nothing
                ' The list head is always inspected: a collection appends its children to the tail
                ' and is removed; a file of 100 * 1024 * 1024 = 104857600 bytes or more is
                ' removed; a smaller file stops the scan while it is still at index 0.
                Do While rilist.Count > 0
                    If rilist(0).IsCollection Then
                        Call Log("Listing Files")
                        rilist.AddRange(pFS.GetEntries(rilist(0).Id))
                    Else
                        If rilist(0).Size < 100 * 1024 * 1024 Then
                            fri = rilist(0)
                            Exit Do
                        End If
                    End If
                    rilist.RemoveAt(0)
                Loop
                ' An empty list means the walk ran out without finding an eligible file, so the
                ' handler returns without logging "OK".
                If rilist.Count = 0 Then Return ' the server has no file
                ' Drops the chosen file from the head so the next pass resumes with the entries
                ' queued after it.
                rilist.RemoveAt(0)
                numoftests += 1
                ' fri is set here, because a non-empty list after the inner loop means it left
                ' through Exit Do.
                Call OpenReadTest(fri.Id.Uri)
            Loop
            Call Log("OK")
        Catch ex As Exception
            Call Log(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Checks that a target gives the same results whether it is written with or without a trailing
    ''' slash. fileuri is the form with the slash added and collectionuri the form with it removed.
    ''' </summary>
    Private Sub GetInfoTest(ByVal target As Uri)
        Call Log("GetInfoTest")

        ' collection only test
        Dim fileuri = UriUtil.AddLastSlash(target)
        Dim collectionuri = UriUtil.RemoveLastSlash(target)
        Call Log("GetInfo(ByVal targeturi As Uri) As ResourceInfo")
        Dim fileri = pFS.GetInfo(fileuri)
        Dim collectionri = pFS.GetInfo(collectionuri)
        ' Both spellings must resolve to the same resource.
        If Not RiEqual(fileri, collectionri) Then
            Throw New Exception("GetInfoAndEntries1 Fail 1 " + target.ToString)
        End If
        ' The returned Id must end in a slash exactly when the resource is a collection.
        If fileri.IsCollection Then
            If Not UriUtil.EndWithSlash(fileri.Id.Uri) Then
                Throw New Exception("GetInfoAndEntries1 Fail 2 " + target.ToString)
            End If
        Else
            If UriUtil.EndWithSlash(fileri.Id.Uri) Then
                Throw New Exception("GetInfoAndEntries1 Fail 3 " + target.ToString)
            End If
        End If

        Call Log("GetInfoAndEntries(ByVal targeturi As Uri) As ResourceInfo()")
        Dim fileris = pFS.GetInfoAndEntries(fileuri)
        Dim collectionris = pFS.GetInfoAndEntries(collectionuri)
        If fileris.Length = 0 Then
            Throw New Exception("GetInfoAndEntries1 Fail 4 " + target.ToString)
        End If
        ' A non-collection may list only its own entry.
        If Not fileris(0).IsCollection AndAlso fileris.Length > 1 Then
            Throw New Exception("GetInfoAndEntries1 Fail 5 " + target.ToString)
        End If
        ' Element 0 of GetInfoAndEntries must be the resource itself, matching what GetInfo
        ' returned.
        If Not RiEqual(fileri, fileris(0)) Then
            Throw New Exception("GetInfoAndEntries1 Fail 6 " + target.ToString)
        End If
        ' Both arrays go through SortRis before they are compared index by index, so the two calls
        ' need not return entries in the same order.
        SortRis(fileris, True)
        SortRis(collectionris, True)
        If fileris.Length <> collectionris.Length Then
            Throw New Exception("GetInfoAndEntries1 Fail 9 " + target.ToString)
        End If
        For i = 0 To fileris.Length - 1
            If Not RiEqual(fileris(i), collectionris(i)) Then
                Throw New Exception("GetInfoAndEntries1 Fail 7 " + target.ToString)
            End If
        Next
        ' Starts at 1 because element 0 is the resource itself; every other entry must be a child
        ' of its Uri.
        For i = 1 To fileris.Length - 1
            If Not UriUtil.IsChild(fileri.Id.Uri, fileris(i).Id.Uri) Then
                Throw New Exception("GetInfoAndEntries1 Fail 8 " + target.ToString)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Cross-checks every lookup overload for one folder: by id and by Uri, with and without the
    ''' folder's own entry, by parent id and name, and from each child back up to the parent.
    ''' </summary>
    Private Sub GetEntriesTest(ByVal target As Uri)
        Call Log("GetEntriesTest")

        Dim folderri = pFS.GetInfo(target)
        Dim folderid = folderri.Id

        Call Log("GetInfo(ByVal id As ResourceId) As ResourceInfo")
        Dim outri As ResourceInfo = pFS.GetInfo(folderid)
        If Not RiEqual(outri, folderri) Then
            Throw New Exception("GetInfoAndEntries Test Fail 1 " + folderid.ToString)
        End If
        Call Log("GetInfo(ByVal targeturi As Uri) As ResourceInfo")
        outri = pFS.GetInfo(folderid.Uri)
        If Not RiEqual(outri, folderri) Then
            Throw New Exception("GetInfoAndEntries Test Fail 2 " + folderid.ToString)
        End If

        Call Log("GetInfoAndEntries(ByVal id As ResourceId) As ResourceInfo()")
        Dim eris = pFS.GetInfoAndEntries(folderid)
        ' As in GetInfoTest, a non-collection may report only itself.
        If Not eris(0).IsCollection AndAlso eris.Length > 1 Then
            Throw New Exception("GetInfoAndEntries Fail 3 " + folderid.ToString)
        End If
        If Not RiEqual(eris(0), folderri) Then
            Throw New Exception("GetInfoAndEntries Fail 4 " + folderid.ToString)
        End If
        SortRis(eris, True)
        ' check all uri is child of parent
        For i = 1 To eris.Length - 1
            If Not UriUtil.IsChild(folderid.Uri, eris(i).Id.Uri) Then
                Throw New Exception("GetInfoAndEntries Fail 5 " + folderid.ToString)
            End If
        Next

        Call Log("GetInfoAndEntries(ByVal targeturi As Uri) As ResourceInfo()")
        Dim eris2 = pFS.GetInfoAndEntries(folderid.Uri)
        SortRis(eris2, True)
        If eris.Length <> eris2.Length Then
            Throw New Exception("GetInfoAndEntries Fail 6-1 " + folderid.ToString)
        End If
        For i = 0 To eris.Length - 1
            If Not RiEqual(eris(i), eris2(i)) Then
                Throw New Exception("GetInfoAndEntries Fail 6 " + folderid.ToString)
            End If
        Next

        Call Log("GetEntries(ByVal id As ResourceId) As ResourceInfo()")
        Dim eris3 = pFS.GetEntries(folderid)
        ' eris has parent entry
        If eris.Length <> eris3.Length + 1 Then
            Throw New Exception("GetInfoAndEntries Fail 7 " + folderid.ToString)
        End If
        ' eris3 lacks the parent entry, so it is sorted with False while eris keeps its head;
        ' eris(i) then pairs with eris3(i - 1). Example: a folder with 3 children gives
        ' eris.Length = 4 and eris3.Length = 3, and eris(1) is compared with eris3(0).
        SortRis(eris3, False)
        For i = 1 To eris.Length - 1
            If Not RiEqual(eris(i), eris3(i - 1)) Then
                Throw New Exception("GetInfoAndEntries Fail 8 " + folderid.ToString)
            End If
        Next

        Call Log("GetInfo(ByVal parentid As ResourceId, ByVal name As String) As ResourceInfo")
        For i = 1 To eris.Length - 1
            ' Looks each child up again by parent id and its last path segment.
            Dim outri2 = pFS.GetInfo(folderid, UriUtil.GetLastName(eris(i).Id.Uri))
            Dim eris5 = pFS.GetEntries(folderid)
            ' A mismatch here only fails when the backend does not report ability bit IgnoreSameName.
            If Not RiEqual(outri2, eris(i)) AndAlso ((pFS.Ability And FsAbility.IgnoreSameName) = 0) Then
                Throw New Exception("GetInfoAndEntries Fail 9 " + folderid.ToString)
            End If
        Next

        Call Log("GetParentInfo(ByVal id As ResourceId) As ResourceInfo")
        For i = 1 To eris.Length - 1
            ' Every child must report the tested folder as its parent.
            Dim outri3 = pFS.GetParentInfo(eris(i).Id)
            If Not RiEqual(outri3, folderri) Then
                Throw New Exception("GetInfoAndEntries Fail 10 " + folderid.ToString)
            End If
        Next

        Call Log("GetParentInfoAndEntries(ByVal childid As ResourceId) As ResourceInfo()")
        For i = 1 To eris.Length - 1
            Dim eris4 = pFS.GetParentInfoAndEntries(eris(i).Id)
            SortRis(eris4, True)
            ' j runs over eris4; if eris4 is longer than eris, eris(j) throws
            ' IndexOutOfRangeException, which ends the run like a failed check.
            For j = 0 To eris4.Length - 1
                If Not RiEqual(eris(j), eris4(j)) Then
                    Throw New Exception("GetInfoAndEntries Fail 11 " + folderid.ToString)
                End If
            Next
        Next

    End Sub

    Private Sub ButtonCreate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonCreate.Click
        Call Log(Nothing)

        Dim target As Uri
        Try
            target = New Uri(TextBox2.Text)

            ' CreateTest runs once for each generated name in the target.
            For Each filename As String In CreateFilenames()
                Call CreateTest(target, filename)
            Next
            Call Log("OK")
        Catch ex As Exception
            Call Log(ex.ToString)
        End Try
    End Sub

    Private Sub ButtonDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonDelete.Click
        Call Log(Nothing)

        Dim target As Uri
        Try

            target = New Uri(TextBox2.Text)

            ' Uses the same name list as ButtonCreate_Click.
            For Each name As String In CreateFilenames()
                Call DeleteTest(target, name)
            Next

            Call Log("OK")
        Catch ex As Exception
            Call Log(ex.ToString)
        End Try
    End Sub


    Private Sub ButtonWriteNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonWrite.Click
        Call Log(Nothing)

        Dim target As Uri
        Dim name As String
        Dim names() As String

        Try
            target = New Uri(TextBox2.Text)
            names = CreateFilenames()

            ' names(0) is first written with length 0, then every name is written with FileSize,
            ' and finally names(0) is written again with LargeFileSize.
            Call OpenWriteTest(target, names(0), 0)

            For Each name In names
                Call OpenWriteTest(target, name, FileSize)
            Next
            Call Log("Large file")
            Call OpenWriteTest(target, names(0), LargeFileSize)
            Call Log("OK")
        Catch ex As Exception
            Call Log(ex.ToString)
        End Try
    End Sub

    Private Sub ButtonWriteOver_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonWriteOver.Click
        Call Log(Nothing)

        Dim target As Uri
        Dim name As String
        Dim names() As String

        Try
            target = New Uri(TextBox2.Text)
            names = CreateFilenames()

            For Each name In names
                ' Same order as the new-write handler except for the zero-length case, which is
                ' not run here.
                Call OpenWriteOverTest(target, name, FileSize)
            Next
            Call Log("Large file")
            Call OpenWriteOverTest(target, names(0), LargeFileSize)
            Call Log("OK")
        Catch ex As Exception
            Call Log(ex.ToString)
        End Try
    End Sub

    Private Sub ButtonWriteResume_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonWriteResume.Click
        Call Log(Nothing)

        Dim target As Uri
        Dim name As String
        Dim names() As String

        Try
            target = New Uri(TextBox2.Text)
            names = CreateFilenames()
            ' CreateFilenames is called a second time for the loop; names is used only for the
            ' large-file case on names(0).
            For Each name In CreateFilenames()
                Call OpenWriteResumeTest(target, name, FileSize)
            Next
            Call OpenWriteResumeTest(target, names(0), LargeFileSize)
            Call Log("OK")
        Catch ex As Exception
            Call Log(ex.ToString)
        End Try
    End Sub

    Private Sub ButtonMove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonMove.Click
        Call Log(Nothing)

        Dim target As Uri
        Dim array() As String
        Dim n As String
        Dim n1 As String
        Dim n2 As String
        Dim i As Integer
        Try
            target = New Uri(TextBox2.Text)
            array = CreateFilenames()
            ' The Mod picks the next two names cyclically. Example with 5 names: i = 3 gives n =
            ' names(3), n1 = names(4), n2 = names(0). The three names differ only when the list
            ' has at least 3 entries.
            For i = 0 To array.Length - 1
                n = array(i)
                n1 = array((i + 1) Mod array.Length)
                n2 = array((i + 2) Mod array.Length)
                Call MoveTest1(target, n, n1)
                Call MoveTest2(target, n, n1)
                Call MoveTest3(target, n, n1, n2)
            Next
            Call Log("OK")
        Catch ex As Exception
            Call Log(ex.ToString)
        End Try
    End Sub

    Private Sub ButtonCopy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonCopy.Click
        Call Log(Nothing)

        Dim target As Uri
        Dim array() As String
        Dim n As String
        Dim n1 As String
        Dim n2 As String
        Dim i As Integer
        Try
            target = New Uri(TextBox2.Text)
            array = CreateFilenames()
            ' Same cyclic choice of n, n1 and n2 as in ButtonMove_Click, applied to the copy
            ' tests.
            For i = 0 To array.Length - 1
                n = array(i)
                n1 = array((i + 1) Mod array.Length)
                n2 = array((i + 2) Mod array.Length)
                Call CopyTest1(target, n, n1)
                Call CopyTest2(target, n, n1)
                Call CopyTest3(target, n, n1, n2)
            Next
            Call Log("OK")
        Catch ex As Exception
            Call Log(ex.ToString)
        End Try
    End Sub

    Private Sub ButtonMoveOverWrite_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonMoveOverWrite.Click
        Call Log(Nothing)

        Dim targeturi As Uri
        Dim array() As String
        Dim a As String
        Dim b As String
        Dim c As String
        Dim i As Integer
        Try
            targeturi = New Uri(TextBox2.Text)
            array = CreateFilenames()
            ' Same cyclic choice of names, with a, b and c passed to the overwrite-move tests.
            For i = 0 To array.Length - 1
                a = array(i)
                b = array((i + 1) Mod array.Length)
                c = array((i + 2) Mod array.Length)
                Call MoveOverwriteTest1(targeturi, a, b)
                Call MoveOVerwriteTest2(targeturi, a, b)
                Call MoveOverwriteTest3(targeturi, a, b, c)
            Next
            Call Log("OK")
        Catch ex As Exception
            Call Log(ex.ToString)
        End Try
    End Sub

    Private Sub ButtonCopyOverWrite_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonCopyOverWrite.Click
        Call Log(Nothing)

        Dim targeturi As Uri
        Dim array() As String
        Dim a As String
        Dim b As String
        Dim c As String
        Dim i As Integer
        Try
            targeturi = New Uri(TextBox2.Text)
            array = CreateFilenames()
            ' Same cyclic choice of names, with a, b and c passed to the overwrite-copy tests.
            For i = 0 To array.Length - 1
                a = array(i)
                b = array((i + 1) Mod array.Length)
                c = array((i + 2) Mod array.Length)
                Call CopyOverwriteTest1(targeturi, a, b)
                Call CopyOverwriteTest2(targeturi, a, b)
                Call CopyOverwriteTest3(targeturi, a, b, c)
            Next
            Call Log("OK")
        Catch ex As Exception
            Call Log(ex.ToString)
        End Try
    End Sub

    Private Sub ButtonSetTimes_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonSetTimes.Click
        Call Log(Nothing)

        Try
            ' dte (DateTime.MinValue) fills each time field that a call is not testing; CType(-1,
            ' FileAttributes) plays the same role for attributes.
            Dim dte As DateTime = DateTime.MinValue
            Dim targeturi As New Uri(TextBox2.Text)
            Dim an() As DateTime = CreateTimes()
            Dim aa() As FileAttributes = CreateAttributes()
            Dim ia As Integer = 0
            Dim idt As Integer = 0
            For Each name As String In CreateFilenames()
                Dim a As FileAttributes = aa(ia)
                ' Indexes advance by 13 modulo the array length, spreading picks across the array.
                ' Example with 20 entries: 0, 13, 6, 19, 12, ... All entries are reached unless
                ' the length is a multiple of 13.
                ia = (ia + 13) Mod aa.Length
                Dim ca As DateTime = an(idt)
                idt = (idt + 13) Mod an.Length

                ' Each single-field test runs only if the matching FsAbility bit is set in
                ' pFS.Ability, so one property changes per call while the others keep their
                ' placeholder values.
                If (pFS.Ability And FsAbility.Attribute) <> 0 Then
                    Call SetPropTest1(targeturi, name, New ResourceProperties(dte, dte, dte, a))
                End If
                If (pFS.Ability And FsAbility.CreationTime) <> 0 Then
                    Call SetPropTest1(targeturi, name, New ResourceProperties(ca, dte, dte, CType(-1, FileAttributes)))
                End If
                If (pFS.Ability And FsAbility.LastModifiedTime) <> 0 Then
                    Call SetPropTest1(targeturi, name, New ResourceProperties(dte, ca, dte, CType(-1, FileAttributes)))
                End If
                If (pFS.Ability And FsAbility.LastAccessTime) <> 0 Then
                    Call SetPropTest1(targeturi, name, New ResourceProperties(dte, dte, ca, CType(-1, FileAttributes)))
                End If

                ' Fresh values for the combined test: one attribute and three time values, taken
                ' by advancing idt three times.
                a = aa(ia)
                ia = (ia + 13) Mod aa.Length
                ca = an(idt)
                idt = (idt + 13) Mod an.Length
                Dim cc As DateTime = an(idt)
                idt = (idt + 13) Mod an.Length
                Dim ce As DateTime = an(idt)
                idt = (idt + 13) Mod an.Length

                ' Sets all four properties in one call; this call is not gated by any ability bit.
                Call SetPropTest1(targeturi, name, New ResourceProperties(ca, cc, ce, a))
            Next
            Call Log("OK")
        Catch ex As Exception
            Call Log(ex.ToString)
        End Try
    End Sub

#End Region

End Class
