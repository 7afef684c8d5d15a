' Exercises a file-system object, pFS, by running copy, overwrite-copy and set-properties
' operations against real resources under a base URI, and throws on the first mismatch. Each test
' follows the same path: it creates fixtures with SubCreateFile or SubCreateFolder, calls the
' operation, and turns the ReturnedInfo result into both a ResourceId and a ResourceInfo. It then
' checks the kind, last name and size, re-reads source and destination to confirm the source is
' unchanged and the copy matches, and deletes what it made. Shared members pFS, seed, seed2 and
' FileSize tie creation to the later content checks, and pFS.Ability flags decide which cases run.
' CreateFilenames builds the candidate names from the form's checkboxes.
Imports System.IO
Imports System.Text

Imports Valrador.Fs

Partial Public Class FsTestForm
    Inherits System.Windows.Forms.Form

    ' テストに使用するファイル名

    ' テストに使用するファイルの拡張子

    '-----------------------------------------------------------------------------

    Private Sub CopyTest2(ByVal base As Uri, ByVal name As String, ByVal dirname As String)
        ' Copies a file and then a folder into a new subfolder without renaming and without
        ' overwrite. Where the store cannot overwrite, it also checks that copying onto an
        ' existing entry fails and leaves both sides untouched.
        Log("CopyTest2 CopyToFolder " + name + " " + dirname)

        ' The base URI is resolved to an id once, and every later create, lookup and delete works
        ' from ids.
        Dim baseId As ResourceId = pFS.GetInfo(base).Id

        ' Every destination in this method lives under this folder, and it is deleted last, after
        ' the entries inside it have been removed.
        Dim destinationDirId As ResourceId = _
            SubCreateFolder(baseId, dirname).Id

        ' Copy -> Create、Same Name
        Dim sourceFileId As ResourceId
        Dim destinationFileId As ResourceId
        ' The file is written from seed and FileSize, and the same pair is handed to
        ' SubReadConfirm later, so the content check is tied to this creation.
        Dim sourceFileId2 As ResourceId = _
            SubCreateFile(baseId, name, seed, FileSize)

        ' Snapshot taken before the copy, so RiEqual can later show that copying did not alter the
        ' source's metadata.
        Dim si As ResourceInfo = pFS.GetInfo(sourceFileId2)

        ' Nothing for the new name means the copy keeps the source's name; the last argument is
        ' False here, while the overwrite tests pass True.
        Dim ret As ReturnedInfo = _
            pFS.Copy(sourceFileId2, destinationDirId, Nothing, False)

        ' 戻り値のResourceInfoの確認
        Dim info As ResourceInfo = TryCast(ret, ResourceInfo)
        ' Copy may return either a full ResourceInfo or only a ResourceId. Both branches leave
        ' destinationFileId and info set. When info comes back directly, it must equal a fresh
        ' GetInfo, so the returned metadata cannot differ from what the store holds.
        If Not (info Is Nothing) Then
            ' ResourceInfo
            Log("info returned")
            destinationFileId = info.Id
            Dim ri As ResourceInfo = pFS.GetInfo(destinationFileId)
            If Not RiEqual(info, ri) Then
                Throw New Exception()
            End If
        Else
            ' ResourceId
            Log("id returned")
            destinationFileId = TryCast(ret, ResourceId)
            info = pFS.GetInfo(destinationFileId)
        End If

        ' 戻り値の検証
        If Not (destinationFileId.IsCollection() = False) Then
            Throw New Exception()
        End If
        If Not (UriUtil.GetLastName(destinationFileId.Uri) = name) Then
            Throw New Exception()
        End If
        If Not (info.IsCollection = False) Then
            Throw New Exception()
        End If
        If Not (UriUtil.GetLastName(info.Id.Uri) = name) Then
            Throw New Exception()
        End If
        If Not (info.Size = FileSize) Then
            Throw New Exception()
        End If

        ' source
        ' 情報取得
        Dim rs As ResourceInfo = pFS.GetInfo(baseId, name)
        ' 比較
        If Not RiEqual(si, rs) Then
            ' Source looked up again by parent and name rather than by id, so this also proves the
            ' source is still reachable under its old name.
            Throw New Exception()
        End If
        ' 内容確認
        SubReadConfirm(rs.Id, seed, FileSize)

        ' destination
        ' 情報取得
        Dim rd As ResourceInfo = pFS.GetInfo(destinationDirId, name)
        ' 比較
        If Not RiEqual(info, rd) Then
            ' The destination is found by name inside the new folder and must match what Copy
            ' returned or what was read right after it.
            Throw New Exception()
        End If
        ' 内容確認
        SubReadConfirm(rd.Id, seed, FileSize)

        ' 破棄
        pFS.Delete(rs.Id)
        ' Both files are removed here so the AlreadyExists case below can recreate them under the
        ' same names.
        pFS.Delete(rd.Id)


        ' Copy -> AlreadyExists
        If True AndAlso _
            ((pFS.Ability And FsAbility.OverWriteFile) = 0) AndAlso _
            ((pFS.Ability And FsAbility.None) = 0) Then
            ' Overwriteしない場合
            ' DestinationにAlreadyExistsで失敗する

            ' 準備
            sourceFileId = SubCreateFile(baseId, name, seed, FileSize)
            ' The block runs only when the store lacks the OverWriteFile ability. The blocker is
            ' written with seed2 and a size of 10, so it differs from the source in both content
            ' and size, and reading it back with seed2 and 10 afterwards proves the failed copy
            ' did not touch it.
            destinationFileId = SubCreateFile(destinationDirId, name, seed2, 10)

            ' Copy実行
            Try
                ' If Copy succeeds, the next line throws an exception of a different type, which
                ' escapes the Catch and fails the test. Only DestinationAlreadyExistsException is
                ' absorbed, and any other error from Copy also propagates.
                ret = pFS.Copy(sourceFileId, destinationDirId, Nothing, False)
                ' Overwriteしないため失敗するはず
                Throw New InvalidServerResponseException()
            Catch ex As DestinationAlreadyExistsException
                ' OK
            End Try

            ' source
            rs = pFS.GetInfo(baseId, name)
            ' The source must still hold its original seed content after the refused copy.
            SubReadConfirm(rs.Id, seed, FileSize)
            pFS.Delete(rs.Id)

            ' destination
            rd = pFS.GetInfo(destinationDirId, name)
            ' The existing destination must still hold the seed2 content at size 10.
            SubReadConfirm(rd.Id, seed2, 10)
            pFS.Delete(rd.Id)
        End If


        ' Copy -> Create、Collection
        ' Create
        Dim sourceColl As ResourceInfo = SubCreateFolder(baseId, name)
        ' Folder copy is attempted only when the store reports CanCopy for the new folder, but the
        ' folder is deleted after the If either way.
        If sourceColl.CanCopy Then
            ' Copy
            ret = pFS.Copy(sourceColl.Id, destinationDirId, Nothing, False)
    
            ' 戻り値のResourceInfoの確認
            info = TryCast(ret, ResourceInfo)
            ' Same return-value normalisation as for the file copy.
            If Not (info Is Nothing) Then
                ' ResourceInfo
                Log("info returned")
                destinationFileId = info.Id
                Dim ri As ResourceInfo = pFS.GetInfo(destinationFileId)
                If Not RiEqual(info, ri) Then
                    Throw New Exception()
                End If
            Else
                ' ResourceId
                Log("id returned")
                destinationFileId = TryCast(ret, ResourceId)
                info = pFS.GetInfo(destinationFileId)
            End If
    
            ' 戻り値の検証
            If Not (destinationFileId.IsCollection() = True) Then
                Throw New Exception()
            End If
            If Not (UriUtil.GetLastName(destinationFileId.Uri) = name) Then
                Throw New Exception()
            End If
            If Not (info.IsCollection = True) Then
                Throw New Exception()
            End If
            If Not (UriUtil.GetLastName(info.Id.Uri) = name) Then
                Throw New Exception()
            End If
    
            ' source
            ' 情報取得
            rs = pFS.GetInfo(baseId, name)
            ' 比較
            If Not RiEqual(sourceColl, rs) Then
                Throw New Exception()
            End If
            ' 内容確認
            ' なし
    
            ' destination
            ' 情報取得
            Dim rd2 As ResourceInfo = pFS.GetInfo(destinationDirId, name)
            ' 比較
            If Not RiEqual(info, rd2) Then
                Throw New Exception()
            End If
            ' 内容確認
            ' なし
    
            ' 破棄
            pFS.Delete(rd2.Id)
        End If

        ' init
        pFS.Delete(sourceColl.Id)


        ' Copy -> AlreadyExists、Collection
        If True AndAlso _
            ((pFS.Ability And FsAbility.OverWriteFile) = 0) AndAlso _
            ((pFS.Ability And FsAbility.None) = 0) Then
            ' Overwriteしない場合
            ' DestinationにAlreadyExistsで失敗する

            ' 準備
            sourceColl = SubCreateFolder(baseId, name)
            ' The folder AlreadyExists case also runs only without OverWriteFile and only when the
            ' folder can be copied. The blocker is an empty folder with the same name in the
            ' destination.
            If sourceColl.CanCopy Then
                sourceFileId = sourceColl.Id
                destinationFileId = SubCreateFolder(destinationDirId, name).Id
    
                ' Copy実行
                Try
                    ' As in the file case, a successful copy reaches the throw below and fails the
                    ' test.
                    ret = pFS.Copy(sourceFileId, destinationDirId, Nothing, False)
                    ' Overwriteしないため失敗するはず
                    Throw New InvalidServerResponseException()
                Catch ex As DestinationAlreadyExistsException
                    ' OK
                End Try
    
                ' source
                sourceColl = pFS.GetInfo(baseId, name)
                ' sourceColl is re-read here, so the Delete after this block uses the current id.
                ' Only the kind is checked, because empty folders have no content to compare.
                If Not sourceColl.IsCollection Then
                    Throw New Exception()
                End If
    
                ' destination
                rd = pFS.GetInfo(destinationDirId, name)
                ' The pre-existing destination folder must still be a collection after the refused
                ' copy.
                If Not rd.IsCollection Then
                    Throw New Exception()
                End If
                pFS.Delete(rd.Id)
            End If

            ' init
            pFS.Delete(sourceColl.Id)
        End If


        ' 破棄
        pFS.Delete(destinationDirId)
    End Sub

    Private Sub CopyTest3(ByVal base As Uri, ByVal name As String, ByVal destname As String, ByVal dirname As String)
        ' Same sequence as CopyTest2, except every copy passes destname, so results are looked up
        ' and named-checked under destname in the destination folder while the source keeps name.
        Log("CopyTest3 CopyToFolderAndRename " + name + " " + destname + " " + dirname)

        ' Base resolved to an id for all later calls.
        Dim baseId As ResourceId = pFS.GetInfo(base).Id

        Dim destinationDirId As ResourceId = _
            SubCreateFolder(baseId, dirname).Id

        ' Copy -> Rename、Create、Same Name
        Dim sourceFileId As ResourceId
        Dim destinationFileId As ResourceId
        ' Source file from seed and FileSize, matched by the SubReadConfirm calls below.
        Dim sourceFileId2 As ResourceId = _
            SubCreateFile(baseId, name, seed, FileSize)

        Dim si As ResourceInfo = pFS.GetInfo(sourceFileId2)

        ' destname renames the copy during the copy itself.
        Dim ret As ReturnedInfo = _
            pFS.Copy(sourceFileId2, destinationDirId, destname, False)

        Dim info As ResourceInfo = TryCast(ret, ResourceInfo)
        ' Normalises the ResourceInfo or ResourceId result and cross-checks returned info against
        ' a fresh read.
        If Not (info Is Nothing) Then
            ' ResourceInfo
            Log("info returned")
            destinationFileId = info.Id
            Dim ri As ResourceInfo = pFS.GetInfo(destinationFileId)
            If Not RiEqual(info, ri) Then
                Throw New Exception()
            End If
        Else
            ' ResourceId
            Log("id returned")
            destinationFileId = TryCast(ret, ResourceId)
            info = pFS.GetInfo(destinationFileId)
        End If

        ' 戻り値の検証
        If Not (destinationFileId.IsCollection() = False) Then
            Throw New Exception()
        End If
        ' The last segment must be destname, not the source name.
        If Not (UriUtil.GetLastName(destinationFileId.Uri) = destname) Then
            Throw New Exception()
        End If
        If Not (info.IsCollection = False) Then
            Throw New Exception()
        End If
        If Not (UriUtil.GetLastName(info.Id.Uri) = destname) Then
            Throw New Exception()
        End If
        If Not (info.Size = FileSize) Then
            Throw New Exception()
        End If

        ' source
        ' 情報取得
        Dim rs As ResourceInfo = pFS.GetInfo(baseId, name)
        ' 比較
        If Not RiEqual(si, rs) Then
            ' The source keeps its name and metadata after the renaming copy.
            Throw New Exception()
        End If
        ' 内容確認
        SubReadConfirm(rs.Id, seed, FileSize)

        ' destination
        ' 情報取得
        Dim rd As ResourceInfo = pFS.GetInfo(destinationDirId, destname)
        ' 比較
        If Not RiEqual(info, rd) Then
            Throw New Exception()
        End If
        ' 内容確認
        SubReadConfirm(rd.Id, seed, FileSize)

        ' 破棄
        pFS.Delete(si.Id)
        ' The source is deleted through the snapshot id si.Id, which still points at it because it
        ' was never moved.
        pFS.Delete(rd.Id)


        ' Copy -> AlreadyExists
        If True AndAlso _
            ((pFS.Ability And FsAbility.OverWriteFile) = 0) AndAlso _
            ((pFS.Ability And FsAbility.None) = 0) Then
            ' Overwriteしない場合
            ' DestinationにAlreadyExistsで失敗する

            ' 準備
            sourceFileId = SubCreateFile(baseId, name, seed, FileSize)
            ' Only without OverWriteFile: the blocker uses the same seed but a size of 10, so it
            ' differs from the source by length, and reading it back at size 10 shows it was not
            ' replaced.
            destinationFileId = SubCreateFile(destinationDirId, destname, seed, 10)

            ' Copy実行
            Try
                ' A successful copy falls through to the throw and fails the test; only
                ' DestinationAlreadyExistsException counts as a pass.
                ret = pFS.Copy(sourceFileId, destinationDirId, destname, False)
                ' Overwriteしないため失敗するはず
                Throw New InvalidServerResponseException()
            Catch ex As DestinationAlreadyExistsException
                ' OK
            End Try

            ' source
            info = pFS.GetInfo(baseId, name)
            ' info is reused here to hold the source's entry and then to delete it.
            SubReadConfirm(info.Id, seed, FileSize)
            pFS.Delete(info.Id)

            ' destination
            rd = pFS.GetInfo(destinationDirId, destname)
            ' The blocker must still read back as seed at size 10.
            SubReadConfirm(rd.Id, seed, 10)
            pFS.Delete(rd.Id)
        End If


        ' Copy -> Rename、Create、Collection
        Dim sourceColl As ResourceInfo = SubCreateFolder(baseId, name)
        ' Renaming folder copy, skipped when the folder reports it cannot be copied; the source
        ' folder is removed after the If in either case.
        If sourceColl.CanCopy Then
            ' Copy
            ret = pFS.Copy(sourceColl.Id, destinationDirId, destname, False)

            ' 戻り値のResourceInfoの確認
            info = TryCast(ret, ResourceInfo)
            ' Same normalisation of the Copy result as for files.
            If Not (info Is Nothing) Then
                ' ResourceInfo
                Log("info returned")
                destinationFileId = info.Id
                Dim ri As ResourceInfo = pFS.GetInfo(destinationFileId)
                If Not RiEqual(info, ri) Then
                    Throw New Exception()
                End If
            Else
                ' ResourceId
                Log("id returned")
                destinationFileId = TryCast(ret, ResourceId)
                info = pFS.GetInfo(destinationFileId)
            End If

            ' 戻り値の検証
            If Not (destinationFileId.IsCollection() = True) Then
                Throw New Exception()
            End If
            If Not (UriUtil.GetLastName(destinationFileId.Uri) = destname) Then
                Throw New Exception()
            End If
            If Not (info.IsCollection = True) Then
                Throw New Exception()
            End If
            If Not (UriUtil.GetLastName(info.Id.Uri) = destname) Then
                Throw New Exception()
            End If

            ' source
            ' 情報取得
            rs = pFS.GetInfo(baseId, name)
            ' 比較
            If Not RiEqual(sourceColl, rs) Then
                Throw New Exception()
            End If

            ' destination
            ' 情報取得
            Dim rd2 As ResourceInfo = pFS.GetInfo(destinationDirId, destname)
            ' 比較
            If Not RiEqual(info, rd2) Then
                Throw New Exception()
            End If

            ' 破棄
            pFS.Delete(rd2.Id)
        End If

        ' init
        pFS.Delete(sourceColl.Id)


        ' Copy -> AlreadyExists、Collection
        If True AndAlso _
            ((pFS.Ability And FsAbility.OverWriteFile) = 0) AndAlso _
            ((pFS.Ability And FsAbility.None) = 0) Then
            ' Overwriteしない場合
            ' DestinationにAlreadyExistsで失敗する

            ' 準備
            sourceColl = SubCreateFolder(baseId, name)
            ' Folder AlreadyExists case with rename: an empty folder named destname is created in
            ' the destination first, so the copy must be refused.
            If sourceColl.CanCopy Then
                sourceFileId = sourceColl.Id
                destinationFileId = SubCreateFolder(destinationDirId, destname).Id

                ' Copy実行
                Try
                    ' Success is a failure here, because the throw below escapes the Catch.
                    ret = pFS.Copy(sourceFileId, destinationDirId, destname, False)
                    ' Overwriteしないため失敗するはず
                    Throw New InvalidServerResponseException()
                Catch ex As DestinationAlreadyExistsException
                    ' OK
                End Try

                ' source
                sourceColl = pFS.GetInfo(baseId, name)
                ' After the refused copy, both source and destination must still be collections.
                If Not sourceColl.IsCollection Then
                    Throw New Exception()
                End If

                ' destination
                rd = pFS.GetInfo(destinationDirId, destname)
                If Not rd.IsCollection Then
                    Throw New Exception()
                End If
                ' The blocker folder is removed here, and the source folder after the inner If.
                pFS.Delete(rd.Id)
            End If

            ' init
            pFS.Delete(sourceColl.Id)
        End If


        ' 破棄
        pFS.Delete(destinationDirId)
    End Sub

    '-----------------------------------------------------------------------------

    Private Sub CopyOverwriteTest1(ByVal base As Uri, ByVal name As String, ByVal destname As String)
        ' Copies a file to a new name in the same folder, overwriting a file already there, and
        ' checks that the target now holds the source content.
        Log("CopyOverwriteTest1 RenameCopy " + name + " " + destname)

        ' Base resolved once to an id.
        Dim baseId As ResourceId = pFS.GetInfo(base).Id

        ' Copy整合性
        Dim destinationFileId As ResourceId
        ' ファイル準備
        Dim sourceFileId2 As ResourceId = _
            SubCreateFile(baseId, name, seed, FileSize)
        ' The file to be overwritten is created with seed2 at the same FileSize, so the size check
        ' alone cannot tell old from new. Only the SubReadConfirm with seed below proves the
        ' overwrite took place.
        Dim si As ResourceInfo = pFS.GetInfo(sourceFileId2)
        ' Copy時に上書きすべきファイルを準備
        Dim destinationFileId2 As ResourceId = _
            SubCreateFile(baseId, destname, seed2, FileSize)
        ' Copy実行
        Dim ret As ReturnedInfo = _
            pFS.Copy(sourceFileId2, Nothing, destname, True)
        ' Nothing as the destination folder and lookups under baseId show the copy lands beside
        ' the source. True allows replacing the existing destname.
        Dim info As ResourceInfo = TryCast(ret, ResourceInfo)
        Dim bi As ResourceInfo
        Dim di As ResourceInfo
        ' Returned info, when present, must match a fresh read; otherwise the id is resolved with
        ' GetInfo.
        If Not (info Is Nothing) Then
            ' ResourceInfo
            Log("info returned")
            destinationFileId = info.Id
            Dim ri As ResourceInfo = pFS.GetInfo(destinationFileId)
            If Not RiEqual(info, ri) Then
                Throw New Exception()
            End If
        Else
            ' ResourceId
            Log("id returned")
            destinationFileId = TryCast(ret, ResourceId)
            info = pFS.GetInfo(destinationFileId)
        End If
        ' The target must be a file named destname with the source's size.
        If destinationFileId.IsCollection() Then
            Throw New Exception()
        End If
        If UriUtil.GetLastName(destinationFileId.Uri) <> destname Then
            Throw New Exception()
        End If
        If info.IsCollection Then
            Throw New Exception()
        End If
        If UriUtil.GetLastName(info.Id.Uri) <> destname Then
            Throw New Exception()
        End If
        If info.Size <> FileSize Then
            Throw New Exception()
        End If

        ' The source, still under name, must equal its pre-copy snapshot and keep its seed
        ' content.
        bi = pFS.GetInfo(baseId, name)
        ' 比較
        If Not RiEqual(si, bi) Then
            Throw New Exception()
        End If
        ' 内容確認
        SubReadConfirm(bi.Id, seed, FileSize)

        ' The overwritten target is re-read by name and must match the copy's result.
        di = pFS.GetInfo(baseId, destname)
        ' 比較
        If Not RiEqual(info, di) Then
            Throw New Exception()
        End If
        ' 内容確認
        SubReadConfirm(destinationFileId, seed, FileSize)

        ' 破棄
        pFS.Delete(di.Id)
        ' Both files sit in the base folder, so deleting them restores the starting state.
        pFS.Delete(si.Id)
    End Sub

    '-----------------------------------------------------------------------------

    Private Sub CopyOverwriteTest2(ByVal base As Uri, ByVal name As String, ByVal dirname As String)
        ' Copy->Create、Same Name、Overwrite
        Log("CopyOverwriteTest2 CopyToFolder " + name + " " + dirname)

        ' Copies a file into a subfolder where a same-named file already exists, with overwrite
        ' on, and checks that the target now has the source content.
        Dim baseId As ResourceId = pFS.GetInfo(base).Id

        ' Subfolder holding the file to be replaced; it is deleted last.
        Dim destinationDirId As ResourceId = _
            SubCreateFolder(baseId, dirname).Id

        ' Copy -> Create、Same Name
        Dim destinationFileId As ResourceId
        Dim sourceFileId2 As ResourceId = _
            SubCreateFile(baseId, name, seed, FileSize)

        ' Snapshot of the source before the copy, for the unchanged-source check.
        Dim si As ResourceInfo = pFS.GetInfo(sourceFileId2)

        ' Pre-existing target with seed2 and the same size, so only reading the content with seed
        ' distinguishes a real overwrite.
        Dim destinationFileId2 As ResourceId = _
            SubCreateFile(destinationDirId, name, seed2, FileSize)

        ' No new name, so the copy keeps name and must replace the existing file because the last
        ' argument is True.
        Dim ret As ReturnedInfo = _
            pFS.Copy(sourceFileId2, destinationDirId, Nothing, True)

        Dim info As ResourceInfo = TryCast(ret, ResourceInfo)
        ' Normalises the Copy result and cross-checks any returned info with a fresh read.
        If Not (info Is Nothing) Then
            ' ResourceInfo
            Log("info returned")
            destinationFileId = info.Id
            Dim ri As ResourceInfo = pFS.GetInfo(destinationFileId)
            If Not RiEqual(info, ri) Then
                Throw New Exception()
            End If
        Else
            ' ResourceId
            Log("id returned")
            destinationFileId = TryCast(ret, ResourceId)
            info = pFS.GetInfo(destinationFileId)
        End If

        ' 戻り値の検証
        If Not (destinationFileId.IsCollection() = False) Then
            Throw New Exception()
        End If
        If Not (UriUtil.GetLastName(destinationFileId.Uri) = name) Then
            Throw New Exception()
        End If
        If Not (info.IsCollection = False) Then
            Throw New Exception()
        End If
        If Not (UriUtil.GetLastName(info.Id.Uri) = name) Then
            Throw New Exception()
        End If
        If Not (info.Size = FileSize) Then
            Throw New Exception()
        End If

        ' source
        ' 情報取得
        Dim rs As ResourceInfo = pFS.GetInfo(baseId, name)
        ' 比較
        If Not RiEqual(si, rs) Then
            Throw New Exception()
        End If
        ' 内容確認
        SubReadConfirm(rs.Id, seed, FileSize)

        ' destination
        ' 情報取得
        Dim rd As ResourceInfo = pFS.GetInfo(destinationDirId, name)
        ' 比較
        If Not RiEqual(info, rd) Then
            Throw New Exception()
        End If
        ' 内容確認
        SubReadConfirm(destinationFileId, seed, FileSize)

        ' 破棄
        pFS.Delete(rd.Id)
        ' Files are removed before their parent folder is removed.
        pFS.Delete(si.Id)


        ' 破棄
        pFS.Delete(destinationDirId)
    End Sub

    ''' <summary>
    ''' Copies a file into a subfolder under a new name, replacing an existing destname there, and
    ''' checks name, size, content and the unchanged source.
    ''' </summary>
    Private Sub CopyOverwriteTest3(ByVal base As Uri, ByVal name As String, ByVal destname As String, ByVal dirname As String)
        Log("CopyOverwriteTest3 CopyToFolderAndRename " + name + " " + destname + " " + dirname)

        Dim baseId As ResourceId = pFS.GetInfo(base).Id

        ' Destination subfolder, deleted after its contents.
        Dim destinationDirId As ResourceId = _
            SubCreateFolder(baseId, dirname).Id

        ' Copy -> Rename、Create、Same Name
        Dim destinationFileId As ResourceId
        Dim sourceFileId2 As ResourceId = _
            SubCreateFile(baseId, name, seed, FileSize)

        ' Source snapshot taken before the copy.
        Dim si As ResourceInfo = pFS.GetInfo(sourceFileId2)

        ' Target to be replaced, same size but seed2 content, so only the seed read-back shows it
        ' was overwritten.
        Dim destinationFileId2 As ResourceId = _
            SubCreateFile(destinationDirId, destname, seed2, FileSize)

        ' destname renames the copy, and True permits replacing the existing destname.
        Dim ret As ReturnedInfo = _
            pFS.Copy(sourceFileId2, destinationDirId, destname, True)

        ' 戻り値のResourceInfoの確認
        Dim info As ResourceInfo = TryCast(ret, ResourceInfo)
        ' Normalises the Copy result and, when info is returned, checks it against a fresh read.
        If Not (info Is Nothing) Then
            ' ResourceInfo
            Log("info returned")
            destinationFileId = info.Id
            Dim ri As ResourceInfo = pFS.GetInfo(destinationFileId)
            If Not RiEqual(info, ri) Then
                Throw New Exception()
            End If
        Else
            ' ResourceId
            Log("id returned")
            destinationFileId = TryCast(ret, ResourceId)
            info = pFS.GetInfo(destinationFileId)
        End If

        ' 戻り値の検証
        If Not (destinationFileId.IsCollection() = False) Then
            Throw New Exception()
        End If
        If Not (UriUtil.GetLastName(destinationFileId.Uri) = destname) Then
            Throw New Exception()
        End If
        If Not (info.IsCollection = False) Then
            Throw New Exception()
        End If
        If Not (UriUtil.GetLastName(info.Id.Uri) = destname) Then
            Throw New Exception()
        End If
        If Not (info.Size = FileSize) Then
            Throw New Exception()
        End If

        ' source
        ' 情報取得
        Dim rs As ResourceInfo = pFS.GetInfo(baseId, name)
        ' 比較
        If Not RiEqual(si, rs) Then
            Throw New Exception()
        End If
        ' 内容確認
        SubReadConfirm(rs.Id, seed, FileSize)

        ' destination
        ' 情報取得
        Dim rd As ResourceInfo = pFS.GetInfo(destinationDirId, destname)
        ' 比較
        If Not RiEqual(info, rd) Then
            Throw New Exception()
        End If
        ' 内容確認
        SubReadConfirm(destinationFileId, seed, FileSize)

        ' 破棄
        pFS.Delete(rd.Id)
        ' The source is deleted by its snapshot id, and the folder after it.
        pFS.Delete(si.Id)


        ' 破棄
        pFS.Delete(destinationDirId)
    End Sub

    '-----------------------------------------------------------------------------

    Private Sub SetPropTest1(ByVal base As Uri, ByVal name As String, ByVal [prop] As ResourceProperties)
        ' Sets the given properties first on a new folder, then on a new file, and checks them
        ' both in the value SetProperties returns and in a fresh read.
        Log("SetPropTest1 " + name.ToString())
        ' Properties the store does not support are replaced by sentinels: -1 for attributes and
        ' DateTime.MinValue for times. Every later check skips a sentinel field, so unsupported
        ' properties are never compared.
        If (pFS.Ability() And FsAbility.Attribute) = 0 Then
            prop.Attributes = CType(-1, FileAttributes)
        End If
        If (pFS.Ability() And FsAbility.LastModifiedTime) = 0 Then
            prop.LastModifiedTime = DateTime.MinValue
        End If
        If (pFS.Ability() And FsAbility.CreationTime) = 0 Then
            prop.CreationTime = DateTime.MinValue
        End If
        If (pFS.Ability() And FsAbility.LastAccessTime) = 0 Then
            prop.LastAccessTime = DateTime.MinValue
        End If
        ' When every property is a sentinel there is nothing to verify, so the method returns
        ' before creating anything.
        If prop.Attributes < 0 AndAlso prop.LastModifiedTime = DateTime.MinValue AndAlso prop.CreationTime = DateTime.MinValue AndAlso prop.LastAccessTime = DateTime.MinValue Then
            Return
        End If
        ' This local seed hides the shared one and takes a value from 0 to 999 from the current
        ' millisecond; it is used only for the file created in the second half.
        Dim seed As Integer = DateTime.Now.Millisecond
        Dim baseId As ResourceId = pFS.GetInfo(base).Id
        Dim fileId As ResourceId
        Dim ret As ReturnedInfo
        Dim info As ResourceInfo

        ' Removes any leftover resource with this name from an earlier run. A not-found error is
        ' ignored, so a clean start passes straight through.
        Try
            ret = pFS.GetInfo(baseId, name)
            ' GetInfo's result is normalised like the Copy results, so the delete works whether an
            ' info or a bare id came back.
            info = TryCast(ret, ResourceInfo)
            If Not (info Is Nothing) Then
                fileId = info.Id
            Else
                fileId = TryCast(ret, ResourceId)
            End If
            pFS.Delete(fileId)
        Catch ex As RemoteResourceNotFoundException
        End Try
        ' First target is a collection, and CreateCollection's result is normalised to an id.
        Dim ret2 As ReturnedInfo = pFS.CreateCollection(baseId, name)
        Dim info2 As ResourceInfo = TryCast(ret2, ResourceInfo)
        If Not (info2 Is Nothing) Then
            fileId = info2.Id
        Else
            fileId = TryCast(ret2, ResourceId)
        End If
        ' Sets the properties, and the result is normalised again. Returned info must match a
        ' fresh read.
        Dim ret3 As ReturnedInfo = pFS.SetProperties(fileId, prop)
        Dim info3 As ResourceInfo = TryCast(ret3, ResourceInfo)
        Dim bi As ResourceInfo
        Dim di As ResourceInfo
        If Not (info3 Is Nothing) Then
            ' ResourceInfo
            Log("info returned")
            fileId = info3.Id
            bi = pFS.GetInfo(fileId)
            If Not RiEqual(info3, bi) Then
                Throw New Exception()
            End If
        Else
            ' ResourceId
            Log("id returned")
            fileId = TryCast(ret3, ResourceId)
            info3 = pFS.GetInfo(fileId)
        End If
        ' Setting properties must not change the resource's kind.
        If Not (fileId.IsCollection()) Then
            Throw New Exception()
        End If
        If Not (info3.IsCollection) Then
            Throw New Exception()
        End If
        ' Directory is ORed into both sides, so a store that adds or drops the Directory flag
        ' still passes. For example, requested Hidden and returned Hidden plus Directory compare
        ' equal.
        If Not (prop.Attributes < 0) AndAlso (((info3.Attribute Or FileAttributes.Directory) <> (prop.Attributes Or FileAttributes.Directory))) Then
            Throw New Exception("SetTimes Fail 1. File Attributes.")
        End If
        ' Times are allowed one second of difference, so a requested 10:00:00.4 and a stored
        ' 10:00:01.2 differ by 0.8 s and pass, while a full two seconds fails.
        If prop.LastModifiedTime > DateTime.MinValue Then
            If Math.Abs(info3.LastModifiedTime.Subtract(prop.LastModifiedTime).TotalSeconds) > 1 Then
                Throw New Exception("SetTimes Fail 1. Last Modified Time.")
            End If
        End If
        If prop.CreationTime > DateTime.MinValue Then
            If Math.Abs(info3.CreationTime.Subtract(prop.CreationTime).TotalSeconds) > 1 Then
                Throw New Exception("SetTimes Fail 2. Creation Time.")
            End If
        End If
        If prop.LastAccessTime > DateTime.MinValue Then
            If Math.Abs(info3.LastAccessTime.Subtract(prop.LastAccessTime).TotalSeconds) > 1 Then
                Throw New Exception("SetTimes Fail 3. Last Access Time.")
            End If
        End If

        ' Repeats the same checks on a fresh GetInfo, so the properties must be stored, not only
        ' echoed back, and the stored info must equal the returned one.
        bi = pFS.GetInfo(fileId)
        If Not (prop.Attributes < 0) AndAlso (((bi.Attribute Or FileAttributes.Directory) <> (prop.Attributes Or FileAttributes.Directory))) Then
            Throw New Exception("SetTimes Fail 1. File Attributes.")
        End If
        If prop.LastModifiedTime > DateTime.MinValue Then
            If Math.Abs(bi.LastModifiedTime.Subtract(prop.LastModifiedTime).TotalSeconds) > 1 Then
                Throw New Exception("SetTimes Fail 1. Last Modified Time.")
            End If
        End If
        If prop.CreationTime > DateTime.MinValue Then
            If Math.Abs(bi.CreationTime.Subtract(prop.CreationTime).TotalSeconds) > 1 Then
                Throw New Exception("SetTimes Fail 2. Creation Time.")
            End If
        End If
        If prop.LastAccessTime > DateTime.MinValue Then
            If Math.Abs(bi.LastAccessTime.Subtract(prop.LastAccessTime).TotalSeconds) > 1 Then
                Throw New Exception("SetTimes Fail 3. Last Access Time.")
            End If
        End If
        If Not RiEqual(info3, bi) Then
            Throw New Exception()
        End If
        ' Where attributes are supported, they are set back to 0 before the folder is deleted.
        If (pFS.Ability() And FsAbility.Attribute) <> 0 Then
            pFS.SetProperties(fileId, New ResourceProperties(CType(0, FileAttributes)))
        End If
        pFS.Delete(fileId)

        ' Second target is a file with the same name, created from the local seed and FileSize.
        fileId = SubCreateFile(baseId, name, seed, FileSize)
        ' Same property set applied to the file, and its result normalised as above.
        ret = pFS.SetProperties(fileId, [prop])
        info = TryCast(ret, ResourceInfo)
        If Not (info Is Nothing) Then
            ' ResourceInfo
            Log("info returned")
            fileId = info.Id
            di = pFS.GetInfo(fileId)
            If Not RiEqual(info, di) Then
                Throw New Exception()
            End If
        Else
            ' ResourceId
            Log("id returned")
            fileId = TryCast(ret, ResourceId)
            info = pFS.GetInfo(fileId)
        End If
        ' The file must still be a non-collection after SetProperties.
        If fileId.IsCollection() Then
            Throw New Exception()
        End If
        If info.IsCollection Then
            Throw New Exception()
        End If
        ' For files the Normal flag is ORed into both sides instead of Directory. The time checks
        ' use <> MinValue, which selects the same cases as > MinValue because no DateTime is below
        ' MinValue.
        If Not (prop.Attributes < 0) AndAlso (((info.Attribute Or FileAttributes.Normal) <> (prop.Attributes Or FileAttributes.Normal))) Then
            Throw New Exception("SetTimes Fail 1. File Attributes.")
        End If
        If prop.LastModifiedTime <> DateTime.MinValue Then
            If Math.Abs(info.LastModifiedTime.Subtract(prop.LastModifiedTime).TotalSeconds) > 1 Then
                Throw New Exception("SetTimes Fail 1. Last Modified Time.")
            End If
        End If
        If prop.CreationTime <> DateTime.MinValue Then
            If Math.Abs(info.CreationTime.Subtract(prop.CreationTime).TotalSeconds) > 1 Then
                Throw New Exception("SetTimes Fail 2. Creation Time.")
            End If
        End If
        If prop.LastAccessTime <> DateTime.MinValue Then
            If Math.Abs(info.LastAccessTime.Subtract(prop.LastAccessTime).TotalSeconds) > 1 Then
                Throw New Exception("SetTimes Fail 3. Last Access Time.")
            End If
        End If

        ' Re-reads the file from the store and repeats the attribute and time checks against the
        ' stored values.
        di = pFS.GetInfo(fileId)
        If Not (prop.Attributes < 0) AndAlso (((di.Attribute Or FileAttributes.Normal) <> (prop.Attributes Or FileAttributes.Normal))) Then
            Throw New Exception("SetTimes Fail 1. File Attributes.")
        End If
        If prop.LastModifiedTime <> DateTime.MinValue Then
            If Math.Abs(di.LastModifiedTime.Subtract(prop.LastModifiedTime).TotalSeconds) > 1 Then
                Throw New Exception("SetTimes Fail 1. Last Modified Time.")
            End If
        End If
        If prop.CreationTime <> DateTime.MinValue Then
            If Math.Abs(di.CreationTime.Subtract(prop.CreationTime).TotalSeconds) > 1 Then
                Throw New Exception("SetTimes Fail 2. Creation Time.")
            End If
        End If
        If prop.LastAccessTime <> DateTime.MinValue Then
            If Math.Abs(di.LastAccessTime.Subtract(prop.LastAccessTime).TotalSeconds) > 1 Then
                Throw New Exception("SetTimes Fail 3. Last Access Time.")
            End If
        End If
        ' Stored info must also equal the info returned by SetProperties.
        If Not RiEqual(info, di) Then
            Throw New Exception()
        End If
        ' Attributes are cleared to 0 where supported, then the file is deleted, mirroring the
        ' folder case.
        If (pFS.Ability() And FsAbility.Attribute) <> 0 Then
            pFS.SetProperties(fileId, New ResourceProperties(CType(0, FileAttributes)))
        End If
        pFS.Delete(fileId)
    End Sub

    '-----------------------------------------------------------------------------

    Private Function CreateFilenames() As String()
        ' Name stems from every checked F box are appended in checkbox order, each group adding
        ' all its entries.
        Dim baselist1 As New List(Of String)()

        If CheckBoxF1.Checked Then
            baselist1.AddRange(Name_asc)
        End If
        If CheckBoxF2.Checked Then
            baselist1.AddRange(Name_space)
        End If
        If CheckBoxF3.Checked Then
            baselist1.AddRange(Name_long)
        End If
        If CheckBoxF4.Checked Then
            baselist1.AddRange(Name_symbol1)
        End If
        If CheckBoxF5.Checked Then
            baselist1.AddRange(Name_symbol2)
        End If
        If CheckBoxF6.Checked Then
            baselist1.AddRange(Name_uni)
        End If
        If CheckBoxF7.Checked Then
            baselist1.AddRange(Name_longuni)
        End If
        If CheckBoxF8.Checked Then
            baselist1.AddRange(Name_symbol3)
        End If
        If CheckBoxF9.Checked Then
            baselist1.AddRange(Name_bwspace)
        End If

        ' Extensions from every checked E box, in the same way.
        Dim baselist2 As New List(Of String)()

        If CheckBoxE0.Checked Then
            baselist2.AddRange(Ext_none)
        End If
        If CheckBoxE1.Checked Then
            baselist2.AddRange(Ext_txt)
        End If
        If CheckBoxE2.Checked Then
            baselist2.AddRange(Ext_zip)
        End If
        If CheckBoxE3.Checked Then
            baselist2.AddRange(Ext_data)
        End If
        If CheckBoxE4.Checked Then
            baselist2.AddRange(Ext_bin)
        End If
        If CheckBoxE5.Checked Then
            baselist2.AddRange(Ext_uni)
        End If
        If CheckBoxE6.Checked Then
            baselist2.AddRange(Ext_multi)
        End If

        Dim resultList As New List(Of String)()

        If baselist1.Count = 0 Then
            baselist1.Add("")
        End If
        If baselist2.Count = 0 Then
            baselist2.Add("")
        End If

        ' len is the larger of the two counts, so the loop below covers every entry of the longer
        ' list.
        Dim len As Integer = baselist1.Count
        If len < baselist2.Count Then
            len = baselist2.Count
        End If

        ' Every character in this box is stripped from each candidate name.
        Dim exceptChar As String = TextBoxExceptChar.Text

        ' The loop runs to the longer of the two lists and wraps the shorter one with Mod, so
        ' every selected name and every selected extension is used at least once. For example, 3
        ' names and 2 extensions give n0+e0, n1+e1 and n2+e0. A group with no boxes checked
        ' counts as one empty string, so the other group's entries are used alone. If both
        ' groups are empty, the only candidate is empty and the result is empty.
        For i As Integer = 0 To len - 1
            Dim builder As New StringBuilder()
            Dim filename As String = _
                baselist1(i Mod baselist1.Count) + _
                baselist2(i Mod baselist2.Count)

            ' Each character is kept only if it does not appear in exceptChar. For example, with
            ' exceptChar ":" the candidate "a:b.txt" becomes "ab.txt".
            For j As Integer = 0 To filename.Length - 1
                If exceptChar.IndexOf(filename(j)) < 0 Then
                    builder.Append(filename(j))
                End If
            Next
            ' Candidates that become empty after stripping are dropped, so the result can be
            ' shorter than len; duplicate names are kept.
            If builder.Length > 0 Then
                resultList.Add(builder.ToString())
            End If
        Next i

        ' Returned as an array in loop order.
        Return resultList.ToArray()
    End Function

    '-----------------------------------------------------------------------------

    Private Function SubCreateFolder(ByVal id As ResourceId, ByVal name As String) As ResourceInfo
        ' Creates a folder and always hands back a ResourceInfo. When CreateCollection returns
        ' only an id, the info is fetched with GetInfo. DirectCast throws if the result is neither
        ' type.
        Dim ret As ReturnedInfo = pFS.CreateCollection(id, name)
        Dim info As ResourceInfo = TryCast(ret, ResourceInfo)
        If info Is Nothing Then
            info = pFS.GetInfo(DirectCast(ret, ResourceId))
        End If
        Return info
    End Function

End Class
