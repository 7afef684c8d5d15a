Imports System.IO
Imports Valrador.Fs

Partial Public Class FsTestForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes size bytes of Random(seed) as a new file name under baseid and returns its id.
    ''' </summary>
    Private Function SubCreateFile(ByVal baseid As ResourceId, ByVal name As String, ByVal seed As Integer, ByVal size As Long) As ResourceId
        Return SubWrite(pFS.OpenWrite(baseid, name, size, New ResourceProperties()), seed, size)
    End Function

    ''' <summary>
    ''' Fills the write stream with size bytes of Random(seed), closes it and returns the id
    ''' CloseWrite reports.
    ''' </summary>
    Private Function SubWrite(ByVal sout As Stream, ByVal seed As Integer, ByVal size As Long) As ResourceId
        Dim rnd As New Random(seed)
        Dim closed As Boolean = True
        Try
            Dim totalLen As Long = 0
            Do While totalLen < size
                Dim chunk(CInt(Math.Min(1024, size - totalLen)) - 1) As Byte
                rnd.NextBytes(chunk)
                sout.Write(chunk, 0, chunk.Length)
                totalLen += chunk.Length
            Loop
            closed = False
        Finally
            Try
                sout.Close()
            Catch When closed
            End Try
        End Try
        Dim retInfo As ReturnedInfo = pFS.CloseWrite(sout)
        Dim info As ResourceInfo = TryCast(retInfo, ResourceInfo)
        If info IsNot Nothing Then
            Log("info returned")
            If Not RiEqual(info, pFS.GetInfo(info.Id)) Then
                Throw New Exception("CloseWrite Fail. info strange.")
            End If
            Return info.Id
        End If
        Log("id returned")
        Return CType(retInfo, ResourceId)
    End Function

    ''' <summary>
    ''' Checks a written file: a file of the given name and size holding the data of seed.
    ''' </summary>
    Private Sub SubWriteConfirm(ByVal id As ResourceId, ByVal name As String, ByVal seed As Integer, ByVal size As Long)
        Dim info As ResourceInfo = pFS.GetInfo(id)
        If id.IsCollection OrElse info.IsCollection Then
            Throw New Exception("Write Fail. Collection created.")
        End If
        If UriUtil.GetLastName(info.Id.Uri) <> name Then
            Throw New Exception("Write Fail. Filename strange.")
        End If
        If info.Size <> size Then
            Throw New Exception("Write Fail. Size strange.")
        End If
        SubReadConfirm(id, seed, size)
    End Sub

    Private Sub OpenWriteTest(ByVal base As Uri, ByVal name As String, ByVal size As Int64)
        Log("OpenWriteTest " + name)
        Dim baseId As ResourceId = pFS.GetInfo(base).Id
        Log("Public Function OpenWrite(ByVal parentid As ResourceId, ByVal name As String, ByVal length As Int64, prop As ResourceProperties) As Stream")
        Dim id As ResourceId = SubCreateFile(baseId, name, Me.seed, size)
        SubWriteConfirm(id, name, Me.seed, size)
        ' The new file must be found by parent and name.
        If pFS.GetInfo(baseId, name).Id <> id Then
            Throw New Exception("OpenWrite Fail. id strange.")
        End If
        pFS.Delete(id)
    End Sub

    ''' <summary>
    ''' Writes a short file of another seed, overwrites it with size bytes of Me.seed and checks
    ''' that only the new data remains.
    ''' </summary>
    Private Sub OpenWriteOverTest(ByVal base As Uri, ByVal name As String, ByVal size As Int64)
        Log("OpenWriteOverTest " + name)
        Dim baseId As ResourceId = pFS.GetInfo(base).Id
        Dim id As ResourceId = SubCreateFile(baseId, name, Me.seed + 1, 10)
        Log("Public Function OpenWriteOver(ByVal id As ResourceId, ByVal length As Int64) As Stream")
        Dim id2 As ResourceId = SubWrite(pFS.OpenWriteOver(id, size), Me.seed, size)
        If id2 <> id Then
            Throw New Exception("OpenWriteOver Fail. id strange.")
        End If
        SubWriteConfirm(id2, name, Me.seed, size)
        pFS.Delete(id2)
    End Sub

    ''' <summary>
    ''' Round trip of random data through BrotliSharpLib's compressor and decompressor.
    ''' </summary>
    Private NotInheritable Class BrotliStream
        Private Sub New()
        End Sub

        Public Shared Sub Test()
            Dim data(99999) As Byte
            Dim rnd As New Random(0)
            For i As Integer = 0 To data.Length - 1
                data(i) = CByte(rnd.Next(0, 16))
            Next
            Dim packed() As Byte
            Using ms As New MemoryStream()
                Using bs As New BrotliSharpLib.BrotliStream(ms, Compression.CompressionMode.Compress, True)
                    bs.Write(data, 0, data.Length)
                End Using
                packed = ms.ToArray()
            End Using
            Dim unpacked() As Byte
            Using ms As New MemoryStream()
                Using bs As New BrotliSharpLib.BrotliStream(New MemoryStream(packed), Compression.CompressionMode.Decompress)
                    bs.CopyTo(ms)
                End Using
                unpacked = ms.ToArray()
            End Using
            If unpacked.Length <> data.Length Then Throw New Exception("Brotli Fail. Length doesn't match.")
            For i As Integer = 0 To data.Length - 1
                If unpacked(i) <> data(i) Then Throw New Exception("Brotli Fail. Data doesn't match.")
            Next
            MessageBox.Show(String.Format("Brotli OK. {0} -> {1} bytes", data.Length, packed.Length))
        End Sub
    End Class
End Class
