' Wraps another FsBase so that large files are written as numbered parts but listed, read and
' handled as one file. Listings from the inner file system go through Join, which folds parts
' sharing a base name into one entry with a SplitId. Any operation given a SplitId finds the parts
' again with Parts, from a fresh listing of the parent, and applies itself to each part. Other ids
' go straight to the inner file system. OpenWrite chooses a plain inner write or a WriteStream by
' the declared length, and such a stream must come back through CloseWrite to yield the SplitId.
' Reads of split files go through ReadStream, which opens one part at a time.
Namespace Valrador.Fs

    ''' <summary>
    ''' Stores a file larger than the split size (or of unknown length) on another FsBase as parts
    ''' named name &amp; escape &amp; "0001", "0002"..., each of the split size but the last, and
    ''' shows them as one file. Other entries pass through with the inner ids.
    ''' </summary>
    Public Class AutoSplitFs
        Inherits FsBase

        Private pFs As FsBase
        ''' <summary>
        ''' In bytes, compared directly with stream lengths and byte counts.
        ''' </summary>
        Private pSplitSize As Long
        Private pEscape As String

        Public Sub New(ByVal fs As FsBase, ByVal splitsize As Long, ByVal escape As String)
            MyBase.New(fs.ConnectionSetting)
            pFs = fs
            pSplitSize = splitsize
            pEscape = escape
            ' Messages from the inner file system are raised again here, so listeners of this
            ' wrapper see them too.
            AddHandler fs.LogMessage, Sub(sender, e) OnLogMessage(e.Message)
        End Sub

#Region "Forwarded"
        Public Overrides ReadOnly Property Ability As FsAbility
            Get
                ' A split file has no single stored hash or Exif, and is not resumed.
                Return pFs.Ability And Not (FsAbility.HashCheck Or FsAbility.Property Or FsAbility.PartialWrite)
            End Get
        End Property

        Public Overrides Property ClientName As String
            Get
                Return pFs.ClientName
            End Get
            Set(value As String)
                pFs.ClientName = value
            End Set
        End Property

        Public Overrides Property GroupName As String
            Get
                Return pFs.GroupName
            End Get
            Set(value As String)
                pFs.GroupName = value
            End Set
        End Property

        Public Overrides ReadOnly Property LastSecureType As SecureType
            Get
                Return pFs.LastSecureType
            End Get
        End Property

        Public Overrides Sub ResetConnection()
            pFs.ResetConnection()
        End Sub
#End Region

#Region "Parts"
        Private Function PartName(ByVal name As String, ByVal no As Integer) As String
            ' D4 pads to at least four digits. With escape "." the name "a.bin" and part 3 give
            ' "a.bin.0003"; part 10000 gives five digits, which the pattern in BaseName still
            ' accepts.
            Return name & pEscape & no.ToString("D4")
        End Function

        ''' <summary>The name of the file a part belongs to, or Nothing when info is no part.</summary>
        Private Function BaseName(ByVal info As ResourceInfo, ByRef no As Integer) As String
            ' The greedy group takes everything before the last escape followed by digits. With
            ' escape ".", "movie.mp4.0012" gives base "movie.mp4" and number 12. Collections are
            ' never parts.
            Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match( _
                UriUtil.GetLastname(info.Id.Uri), "^(.+)" & System.Text.RegularExpressions.Regex.Escape(pEscape) & "(\d{4,})$")
            If info.IsCollection OrElse Not m.Success Then Return Nothing
            no = CInt(m.Groups(2).Value)
            Return m.Groups(1).Value
        End Function

        Private Function MakeInfo(ByVal name As String, ByVal parts As IList(Of ResourceInfo)) As ResourceInfo
            ' The clone keeps the first part's other metadata. The size becomes the sum of the
            ' parts and the modified time the latest one; for parts of 100, 100 and 30 bytes the
            ' size is 230.
            Dim info As ResourceInfo = DirectCast(parts(0).Clone, ResourceInfo)
            ' The uri is the first part's folder plus the joined name, and BaseId is the first
            ' part's inner id.
            info.Id = New SplitId(UriUtil.CombineName(UriUtil.GetParent(parts(0).Id.Uri), name), parts(0).Id, Me)
            info.Size = 0
            For Each p As ResourceInfo In parts
                info.Size += p.Size
                If p.LastModifiedTime > info.LastModifiedTime Then info.LastModifiedTime = p.LastModifiedTime
            Next
            info.IsSplitted = True
            Return info
        End Function

        ''' <summary>Shows the parts among infos as one entry each; the first skip entries are kept.</summary>
        Private Function Join(ByVal infos() As ResourceInfo, ByVal skip As Integer) As ResourceInfo()
            Dim r As New List(Of ResourceInfo)
            ' Keyed by base name. SortedList orders each group by part number, so Values come in
            ' the order 1, 2, 3 even from an unsorted listing; a repeated number keeps the later
            ' entry.
            Dim groups As New Dictionary(Of String, SortedList(Of Integer, ResourceInfo))
            For i As Integer = 0 To infos.Length - 1
                Dim no As Integer
                ' With skip 1, the first entry of an info-and-entries listing, the folder itself,
                ' is never taken for a part.
                Dim b As String = If(i < skip, Nothing, BaseName(infos(i), no))
                If b Is Nothing Then
                    r.Add(infos(i))
                Else
                    If Not groups.ContainsKey(b) Then groups(b) = New SortedList(Of Integer, ResourceInfo)
                    groups(b)(no) = infos(i)
                End If
            Next
            For Each g As KeyValuePair(Of String, SortedList(Of Integer, ResourceInfo)) In groups
                ' Joined entries are added after all pass-through entries. A group with gaps in
                ' its numbering is still joined, sized by the parts found.
                r.Add(MakeInfo(g.Key, g.Value.Values))
            Next
            Return r.ToArray
        End Function

        Private Function Parts(ByVal id As SplitId) As IList(Of ResourceInfo)
            Dim name As String = UriUtil.GetLastname(id.Uri)
            Dim r As New SortedList(Of Integer, ResourceInfo)
            ' The parent listing is fetched again on every call, so the result reflects the
            ' current parts. Entry 0 is the parent itself, hence the loop from 1.
            Dim infos() As ResourceInfo = pFs.GetParentInfoAndEntries(id.BaseId)
            For i As Integer = 1 To infos.Length - 1
                Dim no As Integer
                If BaseName(infos(i), no) = name Then r(no) = infos(i)
            Next
            If r.Count = 0 Then Throw New RemoteResourceNotFoundException(id.Uri)
            Return r.Values
        End Function

        ''' <summary>
        ''' Parent lookups and locks need a real inner id, so a split file is represented by its
        ''' first part.
        ''' </summary>
        Private Shared Function BaseOf(ByVal id As ResourceId) As ResourceId
            Dim s As SplitId = TryCast(id, SplitId)
            Return If(s Is Nothing, id, s.BaseId)
        End Function

        ''' <summary>Calls f for each part with its id and the part name for newname; Nothing keeps the folder or the name.</summary>
        Private Function EachPart(ByVal s As SplitId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal f As Func(Of ResourceId, String, ReturnedInfo)) As ReturnedInfo
            Dim first As ReturnedInfo = Nothing
            ' Without a new name the current one is kept.
            If newname Is Nothing Then newname = UriUtil.GetLastName(s.Uri)
            Dim ps As IList(Of ResourceInfo) = Parts(s)
            For i As Integer = 0 To ps.Count - 1
                ' Parts are renumbered from 1 in sorted order, so parts numbered 1, 2 and 4 come
                ' out as 1, 2 and 3.
                Dim r As ReturnedInfo = f(ps(i).Id, PartName(newname, i + 1))
                If i = 0 Then first = r
            Next
            Dim info As ResourceInfo = TryCast(first, ResourceInfo)
            ' The inner call may return either an info or an id; either one gives the first part's
            ' new inner id.
            Dim baseid As ResourceId = If(info Is Nothing, TryCast(first, ResourceId), info.Id)
            If baseid Is Nothing Then Return Nothing
            Return New SplitId(UriUtil.CombineName(If(newparentid Is Nothing, UriUtil.GetParent(s.Uri), newparentid.Uri), newname), baseid, Me)
        End Function
#End Region

#Region "GetInfo/GetEntries"
        Public Overrides Function GetInfo(ByVal targeturi As Uri) As ResourceInfo
            Try
                ' A whole file is tried first. Only on not-found is the parent listing searched
                ' for a joined entry with the same last name.
                Return pFs.GetInfo(targeturi)
            Catch ex As RemoteResourceNotFoundException
                Dim r() As ResourceInfo = Join(pFs.GetInfoAndEntries(UriUtil.GetParent(targeturi)), 1)
                For i As Integer = 1 To r.Length - 1
                    If r(i).IsSplitted AndAlso UriUtil.GetLastname(r(i).Id.Uri) = UriUtil.GetLastname(targeturi) Then Return r(i)
                Next
                ' Rethrows the original not-found exception when no split file matches either.
                Throw
            End Try
        End Function

        Public Overrides Function GetInfo(ByVal id As ResourceId) As ResourceInfo
            Dim s As SplitId = TryCast(id, SplitId)
            If s Is Nothing Then Return pFs.GetInfo(id)
            ' Rebuilt from a fresh listing on every call, so sizes and times are current.
            Return MakeInfo(UriUtil.GetLastname(s.Uri), Parts(s))
        End Function

        Public Overrides Function GetParentInfo(ByVal id As ResourceId) As ResourceInfo
            Return pFs.GetParentInfo(BaseOf(id))
        End Function

        Public Overrides Function GetEntries(ByVal id As ResourceId) As ResourceInfo()
            ' A plain entries listing has no self entry, so nothing is skipped.
            Return Join(pFs.GetEntries(id), 0)
        End Function

        Public Overrides Function GetInfoAndEntries(ByVal targeturi As Uri) As ResourceInfo()
            Try
                Return Join(pFs.GetInfoAndEntries(targeturi), 1)
            Catch ex As RemoteResourceNotFoundException
                ' The fallback finds split files through GetInfo and returns only that entry,
                ' since a file has no children.
                Return New ResourceInfo() {GetInfo(targeturi)}
            End Try
        End Function

        Public Overrides Function GetInfoAndEntries(ByVal id As ResourceId) As ResourceInfo()
            ' A split file has no children, so only its own info is returned.
            If TypeOf id Is SplitId Then Return New ResourceInfo() {GetInfo(id)}
            Return Join(pFs.GetInfoAndEntries(id), 1)
        End Function

        Public Overrides Function GetParentInfoAndEntries(ByVal childid As ResourceId) As ResourceInfo()
            Return Join(pFs.GetParentInfoAndEntries(BaseOf(childid)), 1)
        End Function
#End Region

#Region "Operations"
        Public Overrides Function CreateCollection(ByVal parentid As ResourceId, ByVal name As String) As ReturnedInfo
            Return pFs.CreateCollection(parentid, name)
        End Function

        Public Overrides Sub Delete(ByVal id As ResourceId)
            Dim s As SplitId = TryCast(id, SplitId)
            If s Is Nothing Then
                pFs.Delete(id)
            Else
                For Each p As ResourceInfo In Parts(s)
                    pFs.Delete(p.Id)
                Next
            End If
        End Sub

        Public Overrides Function Move(ByVal id As ResourceId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As ReturnedInfo
            Dim s As SplitId = TryCast(id, SplitId)
            If s Is Nothing Then Return pFs.Move(id, newparentid, newname, overwrite)
            Return EachPart(s, newparentid, newname, Function(p, n) pFs.Move(p, newparentid, n, overwrite))
        End Function

        Public Overrides Function Copy(ByVal id As ResourceId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As ReturnedInfo
            Dim s As SplitId = TryCast(id, SplitId)
            If s Is Nothing Then Return pFs.Copy(id, newparentid, newname, overwrite)
            Return EachPart(s, newparentid, newname, Function(p, n) pFs.Copy(p, newparentid, n, overwrite))
        End Function

        Public Overrides Function SetResourceInfo(ByVal info As ResourceInfo, ByVal original As ResourceInfo) As ReturnedInfo
            Dim s As SplitId = TryCast(info.Id, SplitId)
            If s Is Nothing Then Return pFs.SetResourceInfo(info, original)
            For Each p As ResourceInfo In Parts(s)
                Dim i As ResourceInfo = DirectCast(info.Clone, ResourceInfo)
                i.Id = p.Id
                i.Size = p.Size
                pFs.SetResourceInfo(i, p)
            Next
            Return s
        End Function

        Public Overrides Function SetProperties(ByVal id As ResourceId, ByVal prop As ResourceProperties) As ReturnedInfo
            Dim s As SplitId = TryCast(id, SplitId)
            If s Is Nothing Then Return pFs.SetProperties(id, prop)
            For Each p As ResourceInfo In Parts(s)
                pFs.SetProperties(p.Id, prop)
            Next
            Return s
        End Function

        Public Overrides Function OpenRead(ByVal id As ResourceId, ByRef start As Long, ByRef length As Long) As System.IO.Stream
            Dim s As SplitId = TryCast(id, SplitId)
            If s Is Nothing Then Return pFs.OpenRead(id, start, length)
            Dim ps As IList(Of ResourceInfo) = Parts(s)
            Dim total As Long = 0
            For Each p As ResourceInfo In ps
                total += p.Size
            Next
            ' A negative length means to the end, and a range past the end is cut. With total 230,
            ' start 200 and length 50, length becomes 30. The caller sees the adjusted length.
            If length < 0 OrElse start + length > total Then length = total - start
            Return New ReadStream(Me, ps, start, start + length)
        End Function

        Public Overrides Function OpenWrite(ByVal parentid As ResourceId, ByVal name As String, ByVal length As Long, ByVal prop As ResourceProperties) As System.IO.Stream
            ' A known length up to the split size is written as one plain file. A larger or
            ' unknown (-1) length goes to parts; with a split size of 100, length 100 stays whole
            ' and 101 becomes parts of 100 and 1.
            If length >= 0 AndAlso length <= pSplitSize Then Return pFs.OpenWrite(parentid, name, length, prop)
            Return New WriteStream(Me, parentid, name, length, prop)
        End Function

        Public Overrides Function OpenWriteOver(ByVal id As ResourceId, ByVal length As Long) As System.IO.Stream
            Return OpenWriteOver(id, length, Nothing)
        End Function

        Public Overrides Function OpenWriteOver(ByVal id As ResourceId, ByVal length As Long, ByVal prop As ResourceProperties) As System.IO.Stream
            If Not TypeOf id Is SplitId AndAlso length >= 0 AndAlso length <= pSplitSize Then Return pFs.OpenWriteOver(id, length, prop)
            ' The file changes between split and whole, or its parts change: written anew.
            Dim parentid As ResourceId = pFs.GetParentInfo(BaseOf(id)).Id
            Delete(id)
            Return OpenWrite(parentid, UriUtil.GetLastname(id.Uri), length, prop)
        End Function

        Public Overrides Function OpenWriteResume(ByVal id As ResourceId, ByRef start As Long, ByRef length As Long) As System.IO.Stream
            Return OpenWriteResume(id, start, length, Nothing)
        End Function

        Public Overrides Function OpenWriteResume(ByVal id As ResourceId, ByRef start As Long, ByRef length As Long, ByVal prop As ResourceProperties) As System.IO.Stream
            If TypeOf id Is SplitId Then Throw New NotSupportedException("A split file cannot be resumed.")
            Return pFs.OpenWriteResume(id, start, length, prop)
        End Function

        Public Overrides Function CloseWrite(ByVal st As System.IO.Stream) As ReturnedInfo
            Dim w As WriteStream = TryCast(st, WriteStream)
            If w Is Nothing Then Return pFs.CloseWrite(st)
            ' Closing writes the last part and sets FirstPart.
            w.Close()
            Dim info As ResourceInfo = TryCast(w.FirstPart, ResourceInfo)
            ' Even a file that fit in one part, because its length was unknown, is returned as a
            ' SplitId, matching how Join lists it.
            Return New SplitId(UriUtil.CombineName(w.ParentId.Uri, w.Name), If(info Is Nothing, TryCast(w.FirstPart, ResourceId), info.Id), Me)
        End Function

        Public Overrides Function GetLock(ByVal id As ResourceId, ByVal owner As String, ByVal timeoutseconds As Integer, ByVal scope As LockScope) As String
            ' Only the first part is locked.
            Return pFs.GetLock(BaseOf(id), owner, timeoutseconds, scope)
        End Function

        Public Overrides Sub ReleaseLock(ByVal id As ResourceId, ByVal locktoken As String)
            pFs.ReleaseLock(BaseOf(id), locktoken)
        End Sub
#End Region

        ''' <summary>The id of a split file: its own uri, and BaseId, the inner id of its first part.</summary>
        <Serializable()> _
        Public Class SplitId
            Inherits ResourceId

            ''' <summary>
            ''' The inner id of the first part, used to find the folder and the sibling parts.
            ''' </summary>
            Public BaseId As ResourceId

            Public Sub New(ByVal u As Uri, ByVal baseid As ResourceId, ByVal fs As FsBase)
                MyBase.New(u, fs)
                Me.BaseId = baseid
            End Sub
        End Class

        ''' <summary>Reads the bytes from start to end across the parts, opening each in turn.</summary>
        Private Class ReadStream
            Inherits System.IO.Stream

            Private pOwner As AutoSplitFs
            Private pParts As IList(Of ResourceInfo)
            ''' <summary>
            ''' pPos is the absolute file offset and pEnd is exclusive. pCurrentEnd is where the
            ''' open part's range stops.
            ''' </summary>
            Private pPos, pEnd, pCurrentEnd As Long
            Private pCurrent As System.IO.Stream

            Public Sub New(ByVal owner As AutoSplitFs, ByVal parts As IList(Of ResourceInfo), ByVal start As Long, ByVal [end] As Long)
                pOwner = owner
                pParts = parts
                pPos = start
                pEnd = [end]
            End Sub

            Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
                Do While count > 0 AndAlso pPos < pEnd
                    If pCurrent Is Nothing Then
                        Dim partstart As Long = 0
                        ' Finds the part holding pPos by adding up part sizes. For sizes 100, 100
                        ' and 30 with pPos 150 and pEnd 230: second part, s = 50, l = 100 - 50 =
                        ' 50, pCurrentEnd = 200.
                        For Each p As ResourceInfo In pParts
                            If pPos < partstart + p.Size Then
                                Dim s As Long = pPos - partstart
                                Dim l As Long = Math.Min(p.Size, pEnd - partstart) - s
                                pCurrentEnd = pPos + l
                                pCurrent = pOwner.pFs.OpenRead(p.Id, s, l)
                                Exit For
                            End If
                            partstart += p.Size
                        Next
                    End If
                    ' The read is capped at the part's range, so a single Read never crosses into
                    ' the next part.
                    Dim n As Integer = pCurrent.Read(buffer, offset, CInt(Math.Min(count, pCurrentEnd - pPos)))
                    If n > 0 Then
                        pPos += n
                        ' Returns as soon as any bytes arrive, so a Read may return fewer than
                        ' count.
                        Return n
                    End If
                    pCurrent.Close()
                    pCurrent = Nothing
                    ' A part that ends before its expected range is reported as an error rather
                    ' than letting later bytes shift.
                    If pPos < pCurrentEnd Then Throw New System.IO.EndOfStreamException
                Loop
                Return 0
            End Function

            Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
                Throw New NotSupportedException
            End Sub

            Public Overrides ReadOnly Property CanRead As Boolean
                Get
                    Return True
                End Get
            End Property

            Public Overrides ReadOnly Property CanWrite As Boolean
                Get
                    Return False
                End Get
            End Property

            Public Overrides ReadOnly Property CanSeek As Boolean
                Get
                    Return False
                End Get
            End Property

            Public Overrides ReadOnly Property Length As Long
                Get
                    Throw New NotSupportedException
                End Get
            End Property

            Public Overrides Property Position As Long
                Get
                    Return pPos
                End Get
                Set(value As Long)
                    Throw New NotSupportedException
                End Set
            End Property

            Public Overrides Sub Flush()
            End Sub

            Public Overrides Function Seek(ByVal offset As Long, ByVal origin As System.IO.SeekOrigin) As Long
                Throw New NotSupportedException
            End Function

            Public Overrides Sub SetLength(ByVal value As Long)
                Throw New NotSupportedException
            End Sub

            Protected Overrides Sub Dispose(ByVal disposing As Boolean)
                If disposing AndAlso pCurrent IsNot Nothing Then pCurrent.Close()
                pCurrent = Nothing
                MyBase.Dispose(disposing)
            End Sub
        End Class

        ''' <summary>Writes the parts one after another; closing writes the last one (or an empty first one).</summary>
        Private Class WriteStream
            Inherits System.IO.Stream

            Public ReadOnly ParentId As ResourceId
            Public ReadOnly Name As String
            Public FirstPart As ReturnedInfo
            Private pOwner As AutoSplitFs
            Private pLength, pWritten As Long
            Private pProp As ResourceProperties
            ''' <summary>
            ''' The number of the last part opened, 0 before any.
            ''' </summary>
            Private pNo As Integer
            Private pCurrent As System.IO.Stream

            Public Sub New(ByVal owner As AutoSplitFs, ByVal parentid As ResourceId, ByVal name As String, ByVal length As Long, ByVal prop As ResourceProperties)
                pOwner = owner
                Me.ParentId = parentid
                Me.Name = name
                pLength = length
                pProp = prop
            End Sub

            Private Sub OpenPart()
                pNo += 1
                ' With a known length each part is opened with its exact size; 230 bytes and a
                ' split size of 100 give 100, 100 and 30. An unknown length passes -1 to each
                ' part.
                Dim l As Long = If(pLength < 0, -1L, Math.Min(pOwner.pSplitSize, pLength - pWritten))
                pCurrent = pOwner.pFs.OpenWrite(ParentId, pOwner.PartName(Name, pNo), l, pProp)
            End Sub

            Private Sub ClosePart()
                pCurrent.Close()
                Dim r As ReturnedInfo = pOwner.pFs.CloseWrite(pCurrent)
                ' Only the first part's result is kept; CloseWrite uses it as the SplitId's
                ' BaseId.
                If pNo = 1 Then FirstPart = r
                pCurrent = Nothing
            End Sub

            Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
                Do While count > 0
                    If pCurrent Is Nothing Then OpenPart()
                    ' pNo times the split size minus pWritten is the room left in the current
                    ' part. With split 100, 80 written and count 50: write 20, close the part,
                    ' open part 2, write 30.
                    Dim n As Integer = CInt(Math.Min(count, pNo * pOwner.pSplitSize - pWritten))
                    pCurrent.Write(buffer, offset, n)
                    pWritten += n
                    offset += n
                    count -= n
                    ' The part is closed right at the boundary. Data ending exactly there leaves
                    ' no empty extra part, because Dispose finds pCurrent empty.
                    If pWritten = pNo * pOwner.pSplitSize Then ClosePart()
                Loop
            End Sub

            Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
                Throw New NotSupportedException
            End Function

            Public Overrides ReadOnly Property CanRead As Boolean
                Get
                    Return False
                End Get
            End Property

            Public Overrides ReadOnly Property CanWrite As Boolean
                Get
                    Return True
                End Get
            End Property

            Public Overrides ReadOnly Property CanSeek As Boolean
                Get
                    Return False
                End Get
            End Property

            Public Overrides ReadOnly Property Length As Long
                Get
                    Throw New NotSupportedException
                End Get
            End Property

            Public Overrides Property Position As Long
                Get
                    Return pWritten
                End Get
                Set(value As Long)
                    Throw New NotSupportedException
                End Set
            End Property

            Public Overrides Sub Flush()
                If pCurrent IsNot Nothing Then pCurrent.Flush()
            End Sub

            Public Overrides Function Seek(ByVal offset As Long, ByVal origin As System.IO.SeekOrigin) As Long
                Throw New NotSupportedException
            End Function

            Public Overrides Sub SetLength(ByVal value As Long)
                Throw New NotSupportedException
            End Sub

            Protected Overrides Sub Dispose(ByVal disposing As Boolean)
                If disposing Then
                    ' When nothing was written, an empty first part is still created so the file
                    ' exists.
                    If pNo = 0 Then OpenPart()
                    ' Writes out the last, partly filled part.
                    If pCurrent IsNot Nothing Then ClosePart()
                End If
                MyBase.Dispose(disposing)
            End Sub
        End Class

    End Class

End Namespace
