' Verification helpers for a file-system test form that use the form's pFS object. SubReadConfirm
' rebuilds the expected content of a remote file from the same Random seed used to create it, and
' fails unless every byte and the total length match. SubConfirmNotExists fails unless the lookup
' reports the resource as not found. FileSize and LargeFileSize derive test sizes from a text box.
' SortRis orders resource listings so they can be compared, and CreateTimes and CreateAttributes
' supply timestamp and attribute values to apply to test files.
Imports System.IO
Imports Valrador.Fs

Partial Public Class FsTestForm
    Inherits System.Windows.Forms.Form

#Region "Global variables"

#End Region

    ' 指定サイズ分ã®ã‚·ãƒ¼ãƒ³ãŒå­˜åœ¨ã™ã‚‹ã‹ã¿ã‚‹ã€‚å¤§ãã™ãŽã‚‹ã‹ã‚‰ãªã„ã€‚
    ' å¤±æ•—ã—ãŸã‚‰ä¾‹å¤–を吐ã。
    Private Sub SubReadConfirm(ByVal id As Valrador.Fs.ResourceId, ByVal seed As Integer, ByVal size As Long)
        ' The file is read and checked in 64 KiB chunks, so memory use stays fixed however large
        ' the file is.
        Const ChunkSize As Integer = 65536
        Dim rb1(ChunkSize - 1) As Byte
        Dim rb2 As Byte()
        Dim size2 As Long
        size2 = 0

        Dim n As Integer
        ' A fresh generator with the writer's seed reproduces the expected byte stream, and it is
        ' reused across chunks so each chunk's expected bytes continue where the previous chunk's
        ' left off.
        Dim r As New Random(seed)
        Using st = pFS.OpenRead(id, 0, -1)
            size2 = 0
            Do
                Try
                    n = st.Read(rb1, 0, rb1.Length)
                Catch ex As Exception
                    Throw
                End Try
                ' A zero-byte read marks the end of the stream.
                If n = 0 Then
                    Exit Do
                End If
                size2 += n

                ' The running total is checked after every chunk, so an overlong file fails as
                ' soon as it passes size; with size 100, the first 65536-byte chunk already
                ' throws.
                If size2 > size Then
                    Throw New Exception("Read Fail. File is too long.")
                End If

                ' rb2 is sized to the bytes actually read, so only those are compared and the
                ' generator advances by exactly n.
                ReDim rb2(n - 1)
                r.NextBytes(rb2)


                For j As Integer = 0 To n - 1
                    If rb1(j) <> rb2(j) Then
                        Throw New Exception("Read Fail. Data doesn't match. ")
                    End If
                Next
            Loop
            ' Only an exact total passes: longer fails inside the loop and shorter fails here.
            If size2 < size Then
                Throw New Exception("Read Fail. File is too short.")
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Any successful GetInfo means the resource exists and throws. Only
    ''' RemoteResourceNotFoundException is swallowed, so other lookup errors and the "exists"
    ''' exception both propagate.
    ''' </summary>
    Private Sub SubConfirmNotExists(ByRef uri As Uri)
        Try
            Dim ri = pFS.GetInfo(uri)
            Throw New Exception("Confirm Fail. File exists.")
        Catch ex As Valrador.Fs.RemoteResourceNotFoundException
        End Try
    End Sub


    ' TextBoxã‹ã‚‰ãƒ•ã‚¡ã‚¤ãƒ«ã‚µã‚¤ã‚ºã‚’è¿”ã™
    Private Function FileSize() As Long
        Dim size As Long
        ' The text box holds kilobytes, so "10" gives 10240 bytes. Text that does not parse falls
        ' back to DefFileSize, which is returned without scaling.
        If Long.TryParse(TextBoxFileSize.Text, size) Then
            Return size * 1024 'Kbyte
        End If
        Return DefFileSize
    End Function
    ' TextBoxã‹ã‚‰ã®ãƒ•ã‚¡ã‚¤ãƒ«ã‚µã‚¤ã‚ºã®100倍を返ã™
    Private Function LargeFileSize() As Long
        ' For example, 10 in the box gives 10240 × 100 = 1,024,000 bytes.
        Return FileSize() * 100
    End Function

    ' info[0].idã‹ã‚‰info[end]ã¾ã§å‰æ–¹å‚ç…§ã—合ã£ã¦å·®ä¸‹ã—ていãä¸¦ã³æ›¿ãˆã‚‹ã€‚å·®ä¸‹ã—れãªããªã£ãŸã‚‰ã‚„ã‚ã‚‹ã€‚
    ' keepfirst=true ã®ã¨ãã¯info[0]を固定ã™ã‚‹ã€‚
    Private Sub SortRis(ByVal ris() As Valrador.Fs.ResourceInfo, ByVal keepfirst As Boolean)
        ' With keepfirst, start is 1, so ris(0) is never compared or moved.
        Dim start As Integer = 0
        If keepfirst Then
            start = 1
        End If
        ' Bubble sort that swaps when the left item compares lower. The result is descending by
        ' ordinal URI, then last-modified time, then creation time: "a","b" becomes "b","a". Items
        ' equal on all three keys keep their order, and arrays with fewer than two sortable items
        ' are left as they are.
        For i As Integer = ris.Length - 2 To start Step -1
            For j As Integer = start To i
                Dim c As Integer = String.Compare(ris(j).Id.Uri.ToString(), ris(j + 1).Id.Uri.ToString(), StringComparison.Ordinal)
                If c = 0 Then
                    c = DateTime.Compare(ris(j).LastModifiedTime, ris(j + 1).LastModifiedTime)
                    If c = 0 Then
                        c = DateTime.Compare(ris(j).CreationTime, ris(j + 1).CreationTime)
                    End If
                End If
                If c < 0 Then
                    Dim tmp = ris(j)
                    ris(j) = ris(j + 1)
                    ris(j + 1) = tmp
                End If
            Next
        Next
    End Sub


    Private Function CreateTimes() As DateTime()
        Dim a As New List(Of DateTime)
        With a
            .Add(New DateTime(2015, 6, 16, 8, 11, 40)) '0
            .Add(DateTime.Now) '1
            .Add(New DateTime(1980, 1, 1, 0, 0, 0)) '2
            .Add(New DateTime(1985, 3, 31, 2, 1, 3)) '3
            .Add(New DateTime(1990, 9, 21, 23, 45, 3)) '4
            .Add(New DateTime(2000, 7, 25, 17, 33, 3)) '5
            .Add(New DateTime(2005, 2, 9, 21, 54, 3)) '6
            .Add(New DateTime(2020, 12, 7, 3, 41, 59)) '7
            .Add(New DateTime(2038, 1, 19, 3, 14, 7)) '8
            .Add(New DateTime(2038, 1, 20, 3, 14, 7)) '9
            .Add(New DateTime(2001, 9, 9, 1, 46, 40)) '10
            .Add(New DateTime(2001, 9, 19, 1, 46, 40)) '11
            .Add(New DateTime(2036, 2, 7, 6, 28, 15)) '12
            .Add(New DateTime(2036, 2, 17, 6, 28, 15)) '13
        End With
        ' When CheckBoxFT is checked, every value is kept, including those after the current time.
        If CheckBoxFT.Checked Then

        Else

            Dim i As Integer = 0
            ' The index advances only when nothing is removed, because RemoveAt shifts the later
            ' items down into position i.
            While i < a.Count
                If (DateTime.Compare(a(i), System.DateTime.Now) > 0) Then
                    a.RemoveAt(i)
                Else
                    i = i + 1
                End If
            End While
        End If
        Return a.ToArray
    End Function

    ' file attribute ã®é…列を作æˆã—è¿”ã™ã€‚
    Private Function CreateAttributes() As FileAttributes()
        ' The four single flags come first, then all 16 combinations, so each single flag appears
        ' twice and the array has 20 entries.
        Dim a As New List(Of FileAttributes)
        With a
            .Add(FileAttributes.ReadOnly)
            .Add(FileAttributes.Hidden)
            .Add(FileAttributes.System)
            .Add(FileAttributes.Archive)
        End With

        ' Each bit of i selects one flag: 1 ReadOnly, 2 Hidden, 4 System, 8 Archive. So i=5 gives
        ' ReadOnly Or System, and i=0 gives no flags.
        For i As Integer = 0 To 15
            Dim j As System.IO.FileAttributes
            j = 0
            If (i And 1) <> 0 Then
                j = j Or FileAttributes.ReadOnly
            End If
            If (i And 2) <> 0 Then
                j = j Or FileAttributes.Hidden
            End If
            If (i And 4) <> 0 Then
                j = j Or FileAttributes.System
            End If
            If (i And 8) <> 0 Then
                j = j Or FileAttributes.Archive
            End If
            a.Add(j)
        Next
        Return a.ToArray
    End Function


    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        BrotliStream.Test()
    End Sub
End Class
