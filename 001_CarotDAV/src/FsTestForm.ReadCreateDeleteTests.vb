' Exercises a remote file-system client held in pFS by reading whole and partial ranges, resuming
' writes, creating collections and deleting resources, logging each call and throwing a plain
' Exception whenever a result disagrees with what was asked. The tests share pFS, Log, Me.seed and
' the helpers SubCreateFile, SubReadConfirm, RiEqual and FileSize. The write and delete tests
' create their own resources under a base collection and delete them before returning, so they can
' run one after another with the same name. Expected range errors are caught as
' InvalidRangeException, while an unexpected success raises an Exception that no local handler
' catches.
Imports System.IO
Imports Valrador.Fs

Partial Public Class FsTestForm
    Inherits System.Windows.Forms.Form

#Region "OpenRead"
    ''' <summary>
    ''' Reads the file at target once in full as a reference, then reopens it with several start and
    ''' length pairs and checks each result byte for byte against that reference; collections and
    ''' files whose size is negative or above the limit are skipped without any check.
    ''' </summary>
    Private Sub OpenReadTest(ByVal target As Uri)
        Log("OpenReadTest " + target.ToString)
        Dim buf1() As Byte
        Dim readLen As Int32
        Dim i As Int32 = 0

        Dim startPos As Int64
        Dim length As Int64

        Dim info As ResourceInfo = pFS.GetInfo(target)
        If (info.IsCollection) Then
            Return
        End If
        Dim id As ResourceId = info.Id
        ' A negative Size means the length is not known in advance, so no reference buffer can be
        ' sized and the test ends here.
        If (info.Size < 0) Then
            ' chunk ‚ň•Ę‚é‚ƒT[ƒo‚Ş‚ ‚é‚ť‚ç‚µ‚˘
            Return
        End If
        ' 1073741824 is 2^30 bytes; the cap keeps CInt(info.Size - 1) and every Int32 index below
        ' in range.
        If (info.Size > 1073741824) Then
            ' chunk ‚ň•Ę‚é‚ƒT[ƒo‚Ş‚ ‚é‚ť‚ç‚µ‚˘
            Return
        End If
        ' The upper bound is Size - 1, so the array holds exactly Size bytes; for an empty file
        ' the bound is -1 and the array is empty.
        Dim buf2(CInt(info.Size - 1)) As Byte

        Log("OpenRead(ByVal u as Uri) As Stream")
        ' Stream.Read may return fewer bytes than requested, so the loop keeps appending at offset
        ' i until Read returns 0; i ends as the total byte count.
        Using reader As Stream = pFS.OpenRead(info.Id.Uri)
            Do While True
                readLen = reader.Read(buf2, i, buf2.Length - i)
                If (readLen = 0) Then
                    Exit Do
                End If
                i += readLen
            Loop
        End Using
        If (i <> buf2.Length) Then
            Throw New Exception("Read Fail 1 " + id.ToString)
        End If

        ' The upper bound is buf2.Length + 100, giving 101 spare bytes past the file size, so a
        ' stream that returns more than was asked still fits and shows up in the Fail 3 length
        ' check instead of overrunning.
        ReDim buf1(buf2.Length + 100)

        Log("OpenRead(ByVal id As ResourceId, 0, -1) As Stream")
        startPos = 0
        length = -1
        ' If OpenRead rewrites startPos or length through its arguments, s and l still hold the
        ' requested values for the log line and the checks below.
        Dim s As Int64 = startPos
        Dim l As Int64 = length
        Using reader As System.IO.Stream = pFS.OpenRead(id, startPos, length)
            Log("start: " & s & " -> " & startPos.ToString(Globalization.CultureInfo.InvariantCulture) _
                   & " length: " & l & " -> " & length.ToString(Globalization.CultureInfo.InvariantCulture))
            ' The provider may widen the range by starting earlier than asked, but a start later
            ' than the request would leave requested bytes out.
            If (startPos > s) Then
                Throw New Exception("Read Fail 2. Start Strange." + id.ToString)
            End If
            If (length >= 0 AndAlso l >= 0 AndAlso (s + l) < (startPos + length)) Then
                Throw New Exception("Read Fail 4. length strange")
            End If
            ' Writing from index startPos places each byte at its own file offset in buf1, so the
            ' comparison loop can index buf1 and buf2 with the same j.
            i = CInt(startPos)
            Do While True
                readLen = reader.Read(buf1, i, buf1.Length - i)
                If (readLen = 0) Then
                    Exit Do
                End If
                i += readLen
            Loop
        End Using
        ' A length of -1 means read to the end, so it becomes the count actually read; with
        ' startPos 0 and a full read it becomes Size.
        If (length < 0) Then
            length = i - startPos
        End If
        If (i <> (startPos + length)) Then
            Throw New Exception("Read Fail 3. Length Strange." + id.ToString)
        End If
        ' Only the span from startPos to startPos + length - 1 is compared; bytes of buf1 outside
        ' it are left over from earlier reads and are not checked.
        For j As Int32 = CInt(startPos) To CInt(startPos + length) - 1
            If (buf1(j) <> buf2(j)) Then
                Throw New Exception("Read Fail 5. Read Data Strange. " + id.ToString)
            End If
        Next

        Log("OpenRead(ByVal id As ResourceId, start, -1) As Stream")
        ' Open-ended read from a quarter of the file; for Size 1000 the start is 250, and after
        ' the read length becomes 750.
        startPos = info.Size \ 4
        length = -1
        s = startPos
        l = length
        Using reader As System.IO.Stream = pFS.OpenRead(id, startPos, length)
            Log("start: " & s & " -> " & startPos.ToString(Globalization.CultureInfo.InvariantCulture) _
                   & " length: " & l & " -> " & length.ToString(Globalization.CultureInfo.InvariantCulture))
            If (startPos > s) Then
                Throw New Exception("Read Fail 2. Start Strange." + id.ToString)
            End If
            If (length >= 0 AndAlso l >= 0 AndAlso (s + l) < (startPos + length)) Then
                Throw New Exception("Read Fail 4. length strange")
            End If
            i = CInt(startPos)
            Do While True
                readLen = reader.Read(buf1, i, buf1.Length - i)
                If (readLen = 0) Then
                    Exit Do
                End If
                i += readLen
            Loop
        End Using
        If (length < 0) Then
            length = i - startPos
        End If
        If (i <> (startPos + length)) Then
            Throw New Exception("Read Fail 3. Length Strange." + id.ToString)
        End If
        For j As Int32 = CInt(startPos) To CInt(startPos + length) - 1
            If (buf1(j) <> buf2(j)) Then
                Throw New Exception("Read Fail 5. Read Data Strange. " + id.ToString)
            End If
        Next

        ' Bounded read of the first half; for Size 1000 that is bytes 0 to 499.
        startPos = 0
        length = info.Size \ 2

        ' Size \ 2 is 0 for files of 0 or 1 byte, and those cases are skipped.
        If (length <> 0) Then
            s = startPos
            l = length
            Log("OpenRead(ByVal id As ResourceId, 0, length) As Stream " + id.ToString)
            Using reader As System.IO.Stream = pFS.OpenRead(id, startPos, length)
                Log("start: " & s & " -> " & startPos.ToString(Globalization.CultureInfo.InvariantCulture) _
                       & " length: " & l & " -> " & length.ToString(Globalization.CultureInfo.InvariantCulture))
                If (startPos > s) Then
                    Throw New Exception("Read Fail 2. Start Strange." + id.ToString)
                End If
                If (length >= 0 AndAlso l >= 0 AndAlso (s + l) > (startPos + length)) Then
                    Throw New Exception("Read Fail 4. length strange")
                End If
                i = CInt(startPos)
                Do While True
                    readLen = reader.Read(buf1, i, buf1.Length - i)
                    If (readLen = 0) Then
                        Exit Do
                    End If
                    i += readLen
                Loop
                If (length < 0) Then
                    length = i - startPos
                End If
                If (i <> (startPos + length)) Then
                    Throw New Exception("Read Fail 3. Length Strange." + id.ToString)
                End If
                For j As Int32 = CInt(startPos) To CInt(startPos + length) - 1
                    If (buf1(j) <> buf2(j)) Then
                        Throw New Exception("Read Fail 5. Read Data Strange. " + id.ToString)
                    End If
                Next
            End Using
        End If

        ' Start at a quarter with half the size as length; for Size 1000 this reads bytes 250 to
        ' 749.
        startPos = CInt(info.Size \ 4)
        length = CInt(info.Size \ 2)
        If (length <> 0) Then
            Log("OpenRead(ByVal id As ResourceId, start, length) As Stream")
            s = startPos
            l = length
            Using reader As System.IO.Stream = pFS.OpenRead(id, startPos, length)
                Log("start: " & s & " -> " & startPos.ToString(Globalization.CultureInfo.InvariantCulture) _
                       & " length: " & l & " -> " & length.ToString(Globalization.CultureInfo.InvariantCulture))
                If (startPos > s) Then
                    Throw New Exception("Read Fail 2. Start Strange." + id.ToString)
                End If
                If (length >= 0 AndAlso l >= 0 AndAlso (s + l) > (startPos + length)) Then
                    Throw New Exception("Read Fail 4. length strange")
                End If
                i = CInt(startPos)
                Do While True
                    readLen = reader.Read(buf1, i, buf1.Length - i)
                    If (readLen = 0) Then
                        Exit Do
                    End If
                    i += readLen
                Loop
                If (length < 0) Then
                    length = i - startPos
                End If
                If (i <> (startPos + length)) Then
                    Throw New Exception("Read Fail 3. Length Strange." + id.ToString)
                End If
                For j As Int32 = CInt(startPos) To CInt(startPos + length) - 1
                    If (buf1(j) <> buf2(j)) Then
                        Throw New Exception("Read Fail 5. Read Data Strange. " + id.ToString)
                    End If
                Next
            End Using
        End If

        ' A start equal to the file size points past the last byte, so opening or reading is
        ' expected to raise InvalidRangeException; an empty file is skipped because start 0 is
        ' then not beyond any data.
        startPos = CInt(info.Size)
        If (startPos <> 0) Then
            length = 10
            Log("OpenRead(ByVal id As ResourceId, start, length) As Stream")
            Try
                s = startPos
                l = length

                Using reader As System.IO.Stream = pFS.OpenRead(id, startPos, length)
                    Log("start: " & s & " -> " & startPos.ToString(Globalization.CultureInfo.InvariantCulture) _
                           & " length: " & l & " -> " & length.ToString(Globalization.CultureInfo.InvariantCulture))
                    If (startPos > s) Then
                        Throw New Exception("Read Fail 2. Start Strange." + id.ToString)
                    End If
                    If (length >= 0 AndAlso l >= 0 AndAlso (s + l) > (startPos + length)) Then
                        Throw New Exception("Read Fail 4. length strange")
                    End If
                    ' If the open succeeded and the start is still at or beyond the end, the
                    ' provider accepted an impossible range, which counts as failure.
                    If (startPos >= info.Size AndAlso startPos <> 0) Then
                        Throw New Exception("Invalid range request succeeded.")
                    End If
                    i = CInt(startPos)
                    Do While True
                        readLen = reader.Read(buf1, i, buf1.Length - i)
                        If (readLen = 0) Then
                            Exit Do
                        End If
                        i += readLen
                    Loop
                    If (length < 0) Then
                        length = i - startPos
                    End If
                    If (i <> (startPos + length)) Then
                        Throw New Exception("Read Fail 3. Length Strange." + id.ToString)
                    End If
                    For j As Int32 = CInt(startPos) To CInt(startPos + length) - 1
                        If (buf1(j) <> buf2(j)) Then
                            Throw New Exception("Read Fail 5. Read Data Strange. " + id.ToString)
                        End If
                    Next
                End Using
                ' Reaching this line means no InvalidRangeException occurred; this plain Exception
                ' is not matched by the Catch below, so it leaves the method as a test failure.
                Throw New Exception("should throw exception")
            Catch ex As InvalidRangeException
            End Try
        End If

        ' Same past-the-end start, but with an open-ended length of -1.
        startPos = CInt(info.Size)
        If (startPos <> 0) Then
            length = -1
            Log("OpenRead(ByVal id As ResourceId, start, -1) As Stream")
            Try
                s = startPos
                l = length

                Using reader As System.IO.Stream = pFS.OpenRead(id, startPos, length)
                    Log("start: " & s & " -> " & startPos.ToString(Globalization.CultureInfo.InvariantCulture) _
                           & " length: " & l & " -> " & length.ToString(Globalization.CultureInfo.InvariantCulture))
                    If (startPos > s) Then
                        Throw New Exception("Read Fail 2. Start Strange." + id.ToString)
                    End If
                    If (length >= 0 AndAlso l >= 0 AndAlso (s + l) > (startPos + length)) Then
                        Throw New Exception("Read Fail 4. length strange")
                    End If
                    ' With length -1 a start at or beyond Size is invalid; otherwise start plus
                    ' length must not pass Size.
                    If ((length < 0 AndAlso startPos >= info.Size) OrElse (startPos + length) > info.Size) Then
                        Throw New Exception("Invalid range request succeeded.")
                    End If
                    i = CInt(startPos)
                    Do While True
                        readLen = reader.Read(buf1, i, buf1.Length - i)
                        If (readLen = 0) Then
                            Exit Do
                        End If
                        i += readLen
                    Loop
                    If (length < 0) Then
                        length = i - startPos
                    End If
                    If (i <> (startPos + length)) Then
                        Throw New Exception("Read Fail 3. Length Strange." + id.ToString)
                    End If
                    For j As Int32 = CInt(startPos) To CInt(startPos + length) - 1
                        If (buf1(j) <> buf2(j)) Then
                            Throw New Exception("Read Fail 5. Read Data Strange. " + id.ToString)
                        End If
                    Next
                End Using
                Throw New Exception("should throw exception")
            Catch ex As InvalidRangeException
            End Try
        End If

        ' A range that begins inside the file but runs past its end; for Size 1000 it asks for
        ' bytes 990 to 1089, 90 bytes too many, and InvalidRangeException is expected.
        If (info.Size > 100) Then
            startPos = CInt(info.Size - 10)
            length = 100
            Log("OpenRead(ByVal id As ResourceId, start, length) As Stream")
            Try
                s = startPos
                l = length

                Using reader As System.IO.Stream = pFS.OpenRead(id, startPos, length)
                    Log("start: " & s & " -> " & startPos.ToString(Globalization.CultureInfo.InvariantCulture) _
                           & " length: " & l & " -> " & length.ToString(Globalization.CultureInfo.InvariantCulture))
                    If (startPos > s) Then
                        Throw New Exception("Read Fail 2. Start Strange." + id.ToString)
                    End If
                    If (length >= 0 AndAlso l >= 0 AndAlso (s + l) > (startPos + length)) Then
                        Throw New Exception("Read Fail 4. length strange")
                    End If
                    i = CInt(startPos)
                    Do While True
                        readLen = reader.Read(buf1, i, buf1.Length - i)
                        If (readLen = 0) Then
                            Exit Do
                        End If
                        i += readLen
                    Loop
                    If (length < 0) Then
                        length = i - startPos
                    End If
                    If (i <> (startPos + length)) Then
                        Throw New Exception("Read Fail 3. Length Strange." + id.ToString)
                    End If
                    For j As Int32 = CInt(startPos) To CInt(startPos + length) - 1
                        If (buf1(j) <> buf2(j)) Then
                            Throw New Exception("Read Fail 5. Read Data Strange. " + id.ToString)
                        End If
                    Next
                End Using
                Throw New Exception("should throw exception")
            Catch ex As InvalidRangeException
            End Try
        End If

    End Sub
#End Region

#Region "OpenWriteResume"

    ''' <summary>
    ''' Covers OpenWriteResume in three cases: appending size bytes to a size-byte file, rewriting
    ''' from the middle so the file ends at size * 2 bytes, and a request that must be refused. Each
    ''' case builds the file with SubCreateFile from Me.seed, writes a continuation of the same
    ''' Random(Me.seed) sequence, and checks the final metadata and contents.
    ''' </summary>
    Private Sub OpenWriteResumeTest(ByVal base As Uri, ByVal name As String, ByVal size As Int64)
        Log("OpenWriteResumeTest " + name)
        Dim baseId As ResourceId = pFS.GetInfo(base).Id
        Dim buf(1023) As Byte

        Log("Public Function OpenWriteResume(ByVal id As ResourceId, ByRef start As Int64, ByRef length As Int64) As Stream")

        ' ńĎo‚Ť
        Dim id As ResourceId = SubCreateFile(baseId, name, Me.seed, size)
        Dim closed As Boolean

        ' Resume from the current end and write size more bytes, so the file should end at size *
        ' 2.
        Dim start As Int64 = size
        Dim rnd As New Random(Me.seed)

        ' The start and length are passed as variables; the later loops use start as the offset
        ' where writing begins.
        Dim sout As System.IO.Stream = pFS.OpenWriteResume(id, start, size)

        ' closed stays True until every write has finished; if a write throws, the flag keeps True
        ' and an error from Close is swallowed so the write error is the one that propagates.
        closed = True
        Try
            Dim totalLen As Int64 = 0
            ' The first loop only draws start bytes from rnd and discards them, so the bytes
            ' written next are the sequence of Random(Me.seed) from position start onward; for
            ' start 2500 that is two 1024-byte draws and then a final 452-byte draw.
            Dim oneTime As Byte() = New Byte(1023) {}

            ' …‘ń‚˘•ş•ŞŹ€”¸
            Do While totalLen < start
                If (start - totalLen > oneTime.Length) Then
                    rnd.NextBytes(oneTime)
                    totalLen += oneTime.Length
                Else
                    Dim lastOneTime As Byte() = New Byte(CInt(start - totalLen - 1)) {}
                    rnd.NextBytes(lastOneTime)
                    totalLen += lastOneTime.Length
                End If
            Loop

            ' ć–˘•ŞŹ€”¸
            Do While totalLen < (size * 2)
                ' The final chunk is cut to what remains; for size 1500, totalLen runs 1500, 2524
                ' and then a 476-byte chunk brings it to 3000.
                If (totalLen + buf.Length > size * 2) Then
                    Dim lastBuf As Byte() = New Byte(CInt(size * 2 - totalLen) - 1) {}
                    rnd.NextBytes(lastBuf)
                    sout.Write(lastBuf, 0, lastBuf.Length)
                    totalLen += lastBuf.Length
                Else
                    rnd.NextBytes(buf)
                    sout.Write(buf, 0, buf.Length)
                    totalLen += buf.Length
                End If
            Loop
            closed = False
        Finally
            ' Catch When closed filters on the flag, so after a clean write loop a failure in
            ' Close is not hidden.
            Try
                sout.Close()
            Catch When closed
            End Try
        End Try
        ' CloseWrite returns either a full ResourceInfo or only a ResourceId, and the branches
        ' below handle both.
        Dim retInfo As ReturnedInfo = pFS.CloseWrite(sout)


        Dim info As ResourceInfo = TryCast(retInfo, ResourceInfo)
        ' When metadata comes back directly, it must match a fresh GetInfo on the returned id
        ' according to RiEqual.
        If (info IsNot Nothing) Then
            ' infoTṽ‡‰
            Log("info returned")

            id = info.Id
            Dim info2 As ResourceInfo = pFS.GetInfo(id)

            If (Not RiEqual(info, info2)) Then
                Throw New Exception
            End If
        Else
            Log("id returned")
            ' Otherwise the result is taken as a ResourceId and the metadata is fetched
            ' separately, so both branches leave id and info set for the checks that follow.
            id = TryCast(retInfo, ResourceId)
            info = pFS.GetInfo(id)
        End If
        ' Both the id and the fetched info must describe a file, not a collection, with the
        ' original name and a size of size * 2 bytes.
        If (id.IsCollection) Then
            Throw New Exception
        End If
        If (UriUtil.GetLastName(id.Uri) <> name) Then
            Throw New Exception
        End If
        If (info.IsCollection) Then
            Throw New Exception
        End If
        If (UriUtil.GetLastName(info.Id.Uri) <> name) Then
            Throw New Exception
        End If
        If (info.Size <> size * 2) Then
            Throw New Exception
        End If

        ' Reads the whole file back with the same seed and the doubled length.
        SubReadConfirm(id, Me.seed, size * 2)

        pFS.Delete(id)


        Log("Public Function OpenWriteResume(ByVal id As ResourceId, ByRef start As Int64, ByRef length As Int64) As Stream")
        ' ¨Ź•”‚ŞŹ‘‚«e‚ń‚ż‚ß
        id = SubCreateFile(baseId, name, Me.seed, size)
        ' Resume from the middle; for size 1000, start is 500 and the length passed is 1500, so
        ' bytes 500 to 1999 are rewritten and the file should again end at 2000 bytes.
        start = size \ 2
        rnd = New Random(Me.seed)

        sout = pFS.OpenWriteResume(id, start, (size * 2) - start)

        closed = True
        Try
            Dim totalLen As Int64 = 0
            Dim oneTime As Byte() = New Byte(1023) {}

            ' …‘ń‚˘•ş•ŞŹ€”¸
            Do While totalLen < start
                If (start - totalLen > oneTime.Length) Then
                    rnd.NextBytes(oneTime)
                    totalLen += oneTime.Length
                Else
                    Dim lastOneTime As Byte() = New Byte(CInt(start - totalLen - 1)) {}
                    rnd.NextBytes(lastOneTime)
                    totalLen += lastOneTime.Length
                End If
            Loop

            ' ć–˘•ŞŹ€”¸
            Do While totalLen < (size * 2)
                If (totalLen + buf.Length > size * 2) Then
                    Dim lastBuf As Byte() = New Byte(CInt(size * 2 - totalLen) - 1) {}
                    rnd.NextBytes(lastBuf)
                    sout.Write(lastBuf, 0, lastBuf.Length)
                    totalLen += lastBuf.Length
                Else
                    rnd.NextBytes(buf)
                    sout.Write(buf, 0, buf.Length)
                    totalLen += buf.Length
                End If
            Loop
            closed = False
        Finally
            Try
                sout.Close()
            Catch When closed
            End Try
        End Try
        retInfo = pFS.CloseWrite(sout)

        info = TryCast(retInfo, ResourceInfo)
        If (info IsNot Nothing) Then
            ' infoTṽ‡‰
            Log("info returned")

            id = info.Id
            Dim info2 As ResourceInfo = pFS.GetInfo(id)

            If (Not RiEqual(info, info2)) Then
                Throw New Exception
            End If
        Else
            Log("id returned")
            id = TryCast(retInfo, ResourceId)
            info = pFS.GetInfo(id)
        End If
        If (id.IsCollection) Then
            Throw New Exception
        End If
        If (UriUtil.GetLastName(id.Uri) <> name) Then
            Throw New Exception
        End If
        If (info.IsCollection) Then
            Throw New Exception
        End If
        If (UriUtil.GetLastName(info.Id.Uri) <> name) Then
            Throw New Exception
        End If
        If (info.Size <> size * 2) Then
            Throw New Exception
        End If

        SubReadConfirm(id, Me.seed, size * 2)

        pFS.Delete(id)

        Log("Public Function OpenWriteResume(ByVal id As ResourceId, ByRef start As Int64, ByRef length As Int64) As Stream")
        ' InvalidRangeException ”­Éś
        Try
            ' Third case: a new file of size bytes, with a resume request that the provider is
            ' expected to reject.
            id = SubCreateFile(baseId, name, Me.seed, size)
            start = size
            rnd = New Random(Me.seed)

            ' ć˘É‚é
            sout = pFS.OpenWriteResume(id, start, size)
            closed = True
            Try
                ' With start equal to size, the skip loop already brings totalLen to size, so the
                ' write loop below writes no bytes before Close and CloseWrite.
                Dim totalLen As Int64 = 0
                Dim oneTime As Byte() = New Byte(1023) {}

                ' …‘ń‚˘•ş•ŞŹ€”¸
                Do While totalLen < start
                    If (start - totalLen > oneTime.Length) Then
                        rnd.NextBytes(oneTime)
                        totalLen += oneTime.Length
                    Else
                        Dim lastOneTime As Byte() = New Byte(CInt(start - totalLen - 1)) {}
                        rnd.NextBytes(lastOneTime)
                        totalLen += lastOneTime.Length
                    End If
                Loop

                ' ć–˘•ŞŹ€”¸
                Do While totalLen < size
                    ' Here the target total is size, not size * 2.
                    If (totalLen + buf.Length > size) Then
                        Dim lastBuf As Byte() = New Byte(CInt(size - totalLen) - 1) {}
                        rnd.NextBytes(lastBuf)
                        sout.Write(lastBuf, 0, lastBuf.Length)
                        totalLen += lastBuf.Length
                    Else
                        rnd.NextBytes(buf)
                        sout.Write(buf, 0, buf.Length)
                        totalLen += buf.Length
                    End If
                Loop
                closed = False
            Finally
                Try
                    sout.Close()
                Catch When closed
                End Try
            End Try
            retInfo = pFS.CloseWrite(sout)

            ' Reached only when neither the open, the writes nor CloseWrite raised an error; this
            ' plain Exception is not caught here, so it fails the test.
            Throw New Exception("should raise error.")
        Catch ex As InvalidRangeException
        Catch ex As System.Net.WebException
        End Try
        ' Cleanup tolerates the file being absent, so the method still returns normally after an
        ' expected range error whether or not the file remains.
        Try
            pFS.Delete(id)
        Catch ex As RemoteResourceNotFoundException
        End Try
    End Sub
#End Region

#Region "Create"
    ''' <summary>
    ''' Creates a collection under base, accepts either kind of ReturnedInfo, checks that it is a
    ''' collection with the given name, looks it up again by parent and name, and deletes it.
    ''' </summary>
    Private Sub CreateTest(ByVal base As Uri, ByVal name As String)
        Log("CreateTest " + name)

        Dim baseId As ResourceId = pFS.GetInfo(base).Id

        Log("CreateCollection(ByVal id As ResourceId) As ResourceInfo")
        Dim id As ResourceId
        ' CreateCollection takes the parent id and the new name and returns either a ResourceInfo
        ' or a ResourceId.
        Dim retInfo As ReturnedInfo = pFS.CreateCollection(baseId, name)
        Dim info As ResourceInfo = TryCast(retInfo, ResourceInfo)
        If (info IsNot Nothing) Then
            ' infoTṽ‡‰
            Log("info returned")
            id = info.Id
            Dim info2 As ResourceInfo = pFS.GetInfo(id)
            If (Not RiEqual(info, info2)) Then
                Throw New Exception
            End If
        Else
            Log("id returned")
            id = TryCast(retInfo, ResourceId)
            info = pFS.GetInfo(id)
        End If
        ' Here the id and info must both report a collection, the opposite of the file checks in
        ' the write test.
        If (Not id.IsCollection) Then
            Throw New Exception
        End If
        If (UriUtil.GetLastName(id.Uri) <> name) Then
            Throw New Exception
        End If
        If (Not info.IsCollection) Then
            Throw New Exception
        End If
        If (UriUtil.GetLastName(info.Id.Uri) <> name) Then
            Throw New Exception
        End If

        ' Pauses one second before the lookup by parent id and name.
        Threading.Thread.Sleep(1000)

        ' •ˇ‘f‚Ě”˝‰fŇ„Žž‚É‚ç‚µ‚˘
        Dim info2b As ResourceInfo = pFS.GetInfo(baseId, name)
        ' The lookup by name must give the same id, still a collection, with the same last name,
        ' and must agree with the earlier info according to RiEqual.
        If (info2b.Id <> id) Then
            Throw New Exception("CreateCollection Fail 1. id strange.")
        End If
        If (Not info2b.IsCollection) Then
            Throw New Exception("CreateCollection Fail 3. property strange.")
        End If
        If (UriUtil.GetLastName(info2b.Id.Uri) <> name) Then
            Throw New Exception("CreateCollection Fail 5. Filename Strange.")
        End If
        If (Not RiEqual(info, info2b)) Then
            Throw New Exception("GetInfoAndEntries1 Fail 1 ")
        End If

        pFS.Delete(id)
    End Sub
#End Region

#Region "Delete"
    ''' <summary>
    ''' Checks that one name can be created and deleted repeatedly, alternating between collection
    ''' and file, under the same parent.
    ''' </summary>
    Private Sub DeleteTest(ByVal base As Uri, ByVal name As String)
        Log("DeleteTest " + name)
        ' DateTime.Now.Millisecond gives a seed from 0 to 999 for the file contents, independent
        ' of Me.seed.
        Dim seed As Int32 = DateTime.Now.Millisecond

        Dim id As ResourceId
        Dim baseId As ResourceId = pFS.GetInfo(base).Id

        ' Removes any resource already using the name, so the first CreateCollection does not meet
        ' an existing entry; a not-found error just means there is nothing to remove.
        Try
            Dim info0b As ResourceInfo = pFS.GetInfo(baseId, name)
            pFS.Delete(info0b.Id)
        Catch ex As RemoteResourceNotFoundException
        End Try

        Dim retInfo As ReturnedInfo = pFS.CreateCollection(baseId, name)
        Dim info As ResourceInfo = TryCast(retInfo, ResourceInfo)
        If (info IsNot Nothing) Then
            ' infoTṽ‡‰
            id = info.Id
        Else
            ' CType, unlike TryCast, throws if retInfo is neither type, so an unexpected return
            ' fails here rather than later.
            id = CType(retInfo, ResourceId)
        End If
        pFS.Delete(id)


        ' Same name again, right after the delete.
        retInfo = pFS.CreateCollection(baseId, name)
        info = TryCast(retInfo, ResourceInfo)
        If (info IsNot Nothing) Then
            ' infoTṽ‡‰
            id = info.Id
        Else
            id = CType(retInfo, ResourceId)
        End If
        pFS.Delete(id)

        ' A file of FileSize() bytes now takes the name that the collection held, and is then
        ' deleted.
        id = SubCreateFile(baseId, name, seed, FileSize())
        pFS.Delete(id)

        id = SubCreateFile(baseId, name, seed, FileSize())
        pFS.Delete(id)

        ' Ends with a collection again after the file, then deletes it so the name is left unused.
        retInfo = pFS.CreateCollection(baseId, name)
        info = TryCast(retInfo, ResourceInfo)
        If (info IsNot Nothing) Then
            ' infoTṽ‡‰
            id = info.Id
        Else
            id = CType(retInfo, ResourceId)
        End If
        pFS.Delete(id)
    End Sub
#End Region
End Class
