Imports System.Security.Cryptography

Namespace Valrador.Fs

    ''' <summary>
    ''' Encrypts the names and contents of files and folders on another FsBase with AES-256 in CTR
    ''' mode, counter block n being IV + n (128-bit big endian) encrypted with AES-ECB.
    ''' Keys: Rfc2898DeriveBytes(key, UTF-8 "Valrador.Fs.EncryptFs", 10000) gives 64 bytes, the AES
    ''' key and then the HMAC-SHA256 key for names.
    ''' File: a random 16-byte IV, then the content. Name: escape &amp; base32 (a-z2-7) of IV and
    ''' the UTF-8 name, IV being HMAC-SHA256(name) cut to 16 bytes, so a name always gives the same
    ''' stored name. Other entries are unencrypted: shown as they are, or hidden as set.
    ''' </summary>
    Public Class EncryptFs
        Inherits FsBase

        ''' <summary>
        ''' Length of the IV in bytes. It is both the clear header before each stored file's content
        ''' and the HMAC-derived prefix of each encrypted name, so stored sizes and ranges are
        ''' shifted by it.
        ''' </summary>
        Private Const HeaderSize As Integer = 16
        Private Const Base32 As String = "abcdefghijklmnopqrstuvwxyz234567"
        ''' <summary>
        ''' The wrapped file system that holds the stored names and bytes. Every operation here ends
        ''' as a call on it, made with inner ids.
        ''' </summary>
        Private pFs As FsBase
        ''' <summary>
        ''' Prefix put before every encrypted name. DecryptName rejects any stored name that does
        ''' not start with it, and the comparison is ordinal, so case counts.
        ''' </summary>
        Private pEscape As String
        ''' <summary>
        ''' These flags only affect listings, where WrapList drops unencrypted files or folders when
        ''' the matching flag is True. Lookups by uri or id still reach such entries.
        ''' </summary>
        Private pHideFile, pHideDirectory As Boolean
        ''' <summary>
        ''' Both are filled once in the constructor from the derived 64 bytes. pKey drives the CTR
        ''' key stream for names and contents alike, while pMacKey only makes the name IVs.
        ''' </summary>
        Private pKey(31), pMacKey(31) As Byte

        Public Sub New(ByVal fs As FsBase, ByVal key As String, ByVal escape As String, ByVal hidefile As Boolean, ByVal hidedirectory As Boolean)
            MyBase.New(fs.ConnectionSetting)
            pFs = fs
            pEscape = escape
            pHideFile = hidefile
            pHideDirectory = hidedirectory
            ' The derivation runs once per instance with a fixed salt and 10000 iterations, so the
            ' same key string always gives the same two keys and thus the same stored names. A
            ' different key makes DecryptName reject every name.
            Using d As New Rfc2898DeriveBytes(key, System.Text.Encoding.UTF8.GetBytes("Valrador.Fs.EncryptFs"), 10000)
                Dim k() As Byte = d.GetBytes(64)
                Array.Copy(k, pKey, 32)
                Array.Copy(k, 32, pMacKey, 0, 32)
            End Using
            ' Passes the wrapped file system's log messages on, so listeners of this instance see
            ' them too.
            AddHandler fs.LogMessage, Sub(sender, e) OnLogMessage(e.Message)
        End Sub

#Region "Forwarded"
        Public Overrides ReadOnly Property Ability As FsAbility
            Get
                ' Stored hashes and Exif are those of the encrypted bytes, and stored names keep case.
                Return pFs.Ability And Not (FsAbility.HashCheck Or FsAbility.Property Or FsAbility.IgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' Client and group names live only on the wrapped file system, so setting them here
        ''' changes it directly.
        ''' </summary>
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

#Region "Crypto"
        ''' <summary>XORs count bytes of buffer from offset with the key stream from byte pos on.</summary>
        Private Sub Crypt(ByVal iv() As Byte, ByVal pos As Long, ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            ' Nothing is done for zero or negative counts, which also covers a Read that returned
            ' 0 at the end of the stream.
            If count <= 0 Then Return
            ' first is the counter index of the block holding byte pos, and n is the number of
            ' blocks up to and including the one holding the last byte. For example, pos 20 and
            ' count 30 give first 1 and n = (20+30+15)\16-1 = 3, so blocks 1 to 3 cover bytes 16
            ' to 63.
            Dim first As Long = pos \ 16
            Dim n As Integer = CInt((pos + count + 15) \ 16 - first)
            Dim ctr(n * 16 - 1), ks(n * 16 - 1) As Byte
            For b As Integer = 0 To n - 1
                Dim x As Long = first + b
                Dim c As Integer = 0
                ' Adds the block index to the IV as two 128-bit big-endian numbers, from the last
                ' byte up, with carry. For example, an IV ending in FF plus index 1 gives a last
                ' byte of 00 and a carry of 1 into byte 14. A carry out of byte 0 is dropped, so
                ' the sum wraps modulo 2^128.
                For j As Integer = 15 To 0 Step -1
                    c += CInt(iv(j)) + CInt(x And &HFF)
                    ctr(b * 16 + j) = CByte(c And &HFF)
                    c >>= 8
                    x >>= 8
                Next
            Next
            Using a As Aes = Aes.Create()
                a.Mode = CipherMode.ECB
                a.Padding = PaddingMode.None
                ' ECB without padding encrypts each counter block on its own, which is exactly the
                ' CTR key stream, and it makes the IV argument irrelevant. ctr.Length is always a
                ' multiple of 16, as no-padding ECB needs.
                Using t As ICryptoTransform = a.CreateEncryptor(pKey, New Byte(15) {})
                    t.TransformBlock(ctr, 0, ctr.Length, ks, 0)
                End Using
            End Using
            ' skip is pos's offset inside the first block: in the example above, pos 20 gives skip
            ' 4, so the buffer uses key stream bytes 4 to 33. XOR is its own inverse, so this same
            ' call both encrypts and decrypts.
            Dim skip As Integer = CInt(pos Mod 16)
            For i As Integer = 0 To count - 1
                buffer(offset + i) = buffer(offset + i) Xor ks(skip + i)
            Next
        End Sub

        ''' <summary>
        ''' The IV is the first 16 bytes of HMAC-SHA256 over the UTF-8 name, and the name bytes are
        ''' encrypted with that IV's key stream from position 0. Equal names therefore always give
        ''' equal stored names, which lets lookups by uri find entries without listing folders.
        ''' </summary>
        Private Function EncryptName(ByVal name As String) As String
            Dim p() As Byte = System.Text.Encoding.UTF8.GetBytes(name)
            Dim b(HeaderSize + p.Length - 1) As Byte
            Using h As New HMACSHA256(pMacKey)
                Array.Copy(h.ComputeHash(p), b, HeaderSize)
            End Using
            p.CopyTo(b, HeaderSize)
            ' Only the bytes after the header are XORed; the IV part stays in the clear.
            Crypt(b, 0, b, HeaderSize, p.Length)
            Dim sb As New System.Text.StringBuilder(pEscape)
            Dim acc As Integer = 0, bits As Integer = 0
            ' Packs 8 bits per byte into acc and emits 5-bit groups from the top while at least 5
            ' bits wait. Only the low bits of acc matter, because each group is masked with 31.
            For Each x As Byte In b
                acc = (acc << 8) Or x
                bits += 8
                Do While bits >= 5
                    bits -= 5
                    sb.Append(Base32((acc >> bits) And 31))
                Loop
            Next
            ' Pads the last 1 to 4 leftover bits with zeros on the right. For example, a 1-byte
            ' name gives 17 bytes = 136 bits, which is 27 full groups plus 1 leftover bit, so 28
            ' characters follow the prefix.
            If bits > 0 Then sb.Append(Base32((acc << (5 - bits)) And 31))
            Return sb.ToString
        End Function

        ''' <summary>The name stored as stored, or Nothing when it is no name encrypted with this key.</summary>
        Private Function DecryptName(ByVal stored As String) As String
            ' Names without the prefix count as unencrypted entries, and the callers show them as
            ' they are.
            If Not stored.StartsWith(pEscape, StringComparison.Ordinal) Then Return Nothing
            Dim b As New List(Of Byte)
            Dim acc As Integer = 0, bits As Integer = 0
            ' Lowercasing lets a stored name whose case was changed still decode. Any character
            ' outside the alphabet marks a foreign name.
            For Each ch As Char In stored.Substring(pEscape.Length).ToLowerInvariant
                Dim v As Integer = Base32.IndexOf(ch)
                If v < 0 Then Return Nothing
                acc = (acc << 5) Or v
                bits += 5
                ' A byte is taken from the top each time 8 bits have gathered. The 0 to 4 padding
                ' bits left at the end are dropped, which undoes EncryptName's last step.
                If bits >= 8 Then
                    bits -= 8
                    b.Add(CByte((acc >> bits) And 255))
                End If
            Next
            ' Fewer than 16 bytes cannot hold an IV; an empty name still decodes to exactly 16.
            If b.Count < HeaderSize Then Return Nothing
            Dim a() As Byte = b.ToArray
            ' Decrypts in place with the stored IV, the one that EncryptName derived from the
            ' plain name.
            Crypt(a, 0, a, HeaderSize, a.Length - HeaderSize)
            Dim name As String = System.Text.Encoding.UTF8.GetString(a, HeaderSize, a.Length - HeaderSize)
            ' The IV is the name's HMAC: a wrong key or a foreign name does not give it back.
            If Not String.Equals(EncryptName(name), stored, StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Return name
        End Function

        ''' <summary>
        ''' Fetches only the first 16 stored bytes of a file. It is used when content is read or
        ''' resumed from a position other than 0, so the IV and the content come from two separate
        ''' requests.
        ''' </summary>
        Private Function ReadIv(ByVal innerid As ResourceId) As Byte()
            Using st As System.IO.Stream = pFs.OpenRead(innerid, 0, HeaderSize)
                Return ReadHeader(st)
            End Using
        End Function

        ''' <summary>
        ''' Loops because Read may return fewer bytes than asked. A stored file shorter than 16
        ''' bytes ends the stream early and raises EndOfStreamException.
        ''' </summary>
        Private Shared Function ReadHeader(ByVal st As System.IO.Stream) As Byte()
            Dim iv(HeaderSize - 1) As Byte
            Dim n As Integer = 0
            Do While n < HeaderSize
                Dim r As Integer = st.Read(iv, n, HeaderSize - n)
                If r <= 0 Then Throw New System.IO.EndOfStreamException
                n += r
            Loop
            Return iv
        End Function

        ''' <summary>
        ''' Every new or overwritten content gets a fresh random IV, written in the clear before any
        ''' content. The returned CtrStream starts the key stream at content position 0, so the
        ''' caller's first byte lands at stored offset 16.
        ''' </summary>
        Private Function StartWrite(ByVal st As System.IO.Stream) As System.IO.Stream
            Dim iv(HeaderSize - 1) As Byte
            Using r As RandomNumberGenerator = RandomNumberGenerator.Create()
                r.GetBytes(iv)
            End Using
            st.Write(iv, 0, HeaderSize)
            Return New CtrStream(Me, st, iv, 0)
        End Function
#End Region

#Region "Ids"
        ''' <summary>Replaces each name below BaseUri by f(name), or keeps it where f gives Nothing.</summary>
        Private Function MapUri(ByVal u As Uri, ByVal f As Func(Of String, String)) As Uri
            ' b is BaseUri with a trailing slash and no query or fragment, and u's query and
            ' fragment are dropped too. A uri outside BaseUri comes back unchanged, without f
            ' being called.
            Dim b As String = UriUtil.AddLastSlash(BaseUri).GetLeftPart(UriPartial.Path)
            Dim s As String = u.GetLeftPart(UriPartial.Path)
            If Not s.StartsWith(b, StringComparison.OrdinalIgnoreCase) Then Return u
            ' Empty segments, such as the one after a trailing slash, are kept so the result keeps
            ' that slash. For example, base path /d/ and path /d/x/y/ give the segments x, y and
            ' an empty one.
            Dim segs() As String = s.Substring(b.Length).Split("/"c)
            For i As Integer = 0 To segs.Length - 1
                If segs(i) = "" Then Continue For
                ' Names are unescaped before f sees them and escaped again afterwards, so f works
                ' on plain names.
                Dim n As String = f(Uri.UnescapeDataString(segs(i)))
                If n IsNot Nothing Then segs(i) = Uri.EscapeDataString(n)
            Next
            Return New Uri(b & String.Join("/", segs))
        End Function

        ''' <summary>
        ''' Calls f with the stored uri of a shown one: all names encrypted, or else, name by name,
        ''' encrypted where such an entry exists and as they are where not.
        ''' </summary>
        Private Function ByUri(Of T)(ByVal u As Uri, ByVal f As Func(Of Uri, T)) As T
            Dim b As String = UriUtil.AddLastSlash(BaseUri).GetLeftPart(UriPartial.Path)
            ' The first attempt encrypts every segment in one call on the wrapped file system,
            ' which finds any path made only of encrypted entries.
            Try
                Return f(MapUri(u, AddressOf EncryptName))
            Catch ex As RemoteResourceNotFoundException When u.GetLeftPart(UriPartial.Path).StartsWith(b, StringComparison.OrdinalIgnoreCase)
            End Try
            ' This fallback runs only for uris below BaseUri; elsewhere the exception propagates.
            ' Segment by segment, it asks whether the encrypted form exists under the prefix built
            ' so far, and keeps the escaped plain segment when it does not. It costs one GetInfo
            ' per segment, and a path missing in both forms still reaches f, which then reports
            ' it.
            Dim segs() As String = u.GetLeftPart(UriPartial.Path).Substring(b.Length).Split("/"c)
            For i As Integer = 0 To segs.Length - 1
                If segs(i) = "" Then Continue For
                ' Every segment but the last ends with a slash, and a trailing empty segment makes
                ' the last real one end with a slash too.
                Dim tail As String = If(i < segs.Length - 1, "/", "")
                Dim e As String = b & Uri.EscapeDataString(EncryptName(Uri.UnescapeDataString(segs(i)))) & tail
                Try
                    pFs.GetInfo(New Uri(e))
                    b = e
                Catch ex As RemoteResourceNotFoundException
                    b &= segs(i) & tail
                End Try
            Next
            Return f(New Uri(b))
        End Function

        Private Function WrapId(ByVal id As ResourceId) As EncryptId
            Dim last As String = Nothing
            ' last is overwritten for each non-empty segment, so it ends as the decryption of the
            ' final name. Encrypted is thus True only when the entry's own name is encrypted,
            ' whatever its parents are. Outside BaseUri f is never called, and last stays Nothing.
            Dim u As Uri = MapUri(id.Uri, Function(n)
                                              last = DecryptName(n)
                                              Return last
                                          End Function)
            Return New EncryptId(u, id, last IsNot Nothing, Me)
        End Function

        Private Function WrapInfo(ByVal info As ResourceInfo) As ResourceInfo
            ' Works on a clone, so the info the wrapped file system returned is left unchanged.
            info = DirectCast(info.Clone, ResourceInfo)
            Dim id As EncryptId = WrapId(info.Id)
            info.Id = id
            info.IsEncrypted = id.Encrypted
            ' The shown size of an encrypted file leaves out the IV header, so 116 stored bytes
            ' show as 100. Folders and stored sizes below 16 are left alone.
            If id.Encrypted AndAlso Not info.IsCollection AndAlso info.Size >= HeaderSize Then info.Size -= HeaderSize
            Return info
        End Function

        ''' <summary>
        ''' An operation's result may be a full info, a bare id or something else. Only the first
        ''' two carry stored uris that need mapping; the rest pass through.
        ''' </summary>
        Private Function Wrap(ByVal r As ReturnedInfo) As ReturnedInfo
            If TypeOf r Is ResourceInfo Then Return WrapInfo(DirectCast(r, ResourceInfo))
            If TypeOf r Is ResourceId Then Return WrapId(DirectCast(r, ResourceId))
            Return r
        End Function

        ''' <summary>Wraps infos, hiding unencrypted entries as set; the first skip ones are kept.</summary>
        Private Function WrapList(ByVal infos() As ResourceInfo, ByVal skip As Integer) As ResourceInfo()
            Dim r As New List(Of ResourceInfo)
            For i As Integer = 0 To infos.Length - 1
                Dim w As ResourceInfo = WrapInfo(infos(i))
                ' An entry is kept when it is among the first skip ones, when it is encrypted, or
                ' when its kind is not set to be hidden. skip 1 keeps the target that the
                ' InfoAndEntries calls put first, even if that target is unencrypted.
                If i < skip OrElse w.IsEncrypted OrElse Not If(w.IsCollection, pHideDirectory, pHideFile) Then r.Add(w)
            Next
            Return r.ToArray
        End Function

        Private Function Unwrap(ByVal id As ResourceId) As EncryptId
            ' Ids from this class already hold the inner id. Any other id is resolved through
            ' GetInfo by its uri, read as a shown uri, and GetInfo here always returns an
            ' EncryptId.
            Dim e As EncryptId = TryCast(id, EncryptId)
            If e Is Nothing Then e = DirectCast(GetInfo(id.Uri).Id, EncryptId)
            Return e
        End Function

        ''' <summary>
        ''' Clones the info and swaps in the inner id, so all other fields reach the wrapped file
        ''' system as given. Nothing, for example a missing original, passes through.
        ''' </summary>
        Private Function UnwrapInfo(ByVal info As ResourceInfo) As ResourceInfo
            If info Is Nothing Then Return Nothing
            Dim r As ResourceInfo = DirectCast(info.Clone, ResourceInfo)
            r.Id = Unwrap(info.Id).InnerId
            Return r
        End Function

        ''' <summary>
        ''' A moved or copied entry keeps its kind of name: encrypted entries get the new name
        ''' encrypted, and unencrypted ones keep it plain.
        ''' </summary>
        Private Function StoredName(ByVal e As EncryptId, ByVal name As String) As String
            Return If(e.Encrypted, EncryptName(name), name)
        End Function
#End Region

#Region "GetInfo/GetEntries"
        ''' <summary>
        ''' Turns the shown uri into the stored one through ByUri, then maps the result back to
        ''' shown names.
        ''' </summary>
        Public Overrides Function GetInfo(ByVal targeturi As Uri) As ResourceInfo
            Return WrapInfo(ByUri(targeturi, Function(u) pFs.GetInfo(u)))
        End Function

        Public Overrides Function GetInfo(ByVal id As ResourceId) As ResourceInfo
            Return WrapInfo(pFs.GetInfo(Unwrap(id).InnerId))
        End Function

        Public Overrides Function GetParentInfo(ByVal id As ResourceId) As ResourceInfo
            Return WrapInfo(pFs.GetParentInfo(Unwrap(id).InnerId))
        End Function

        Public Overrides Function GetEntries(ByVal id As ResourceId) As ResourceInfo()
            Return WrapList(pFs.GetEntries(Unwrap(id).InnerId), 0)
        End Function

        Public Overrides Function GetInfoAndEntries(ByVal targeturi As Uri) As ResourceInfo()
            Return WrapList(ByUri(targeturi, Function(u) pFs.GetInfoAndEntries(u)), 1)
        End Function

        Public Overrides Function GetInfoAndEntries(ByVal id As ResourceId) As ResourceInfo()
            Return WrapList(pFs.GetInfoAndEntries(Unwrap(id).InnerId), 1)
        End Function

        Public Overrides Function GetParentInfoAndEntries(ByVal childid As ResourceId) As ResourceInfo()
            Return WrapList(pFs.GetParentInfoAndEntries(Unwrap(childid).InnerId), 1)
        End Function
#End Region

#Region "Operations"
        Public Overrides Function CreateCollection(ByVal parentid As ResourceId, ByVal name As String) As ReturnedInfo
            ' New folders always get encrypted names, even inside an unencrypted folder.
            Return Wrap(pFs.CreateCollection(Unwrap(parentid).InnerId, EncryptName(name)))
        End Function

        Public Overrides Sub Delete(ByVal id As ResourceId)
            pFs.Delete(Unwrap(id).InnerId)
        End Sub

        Public Overrides Function Move(ByVal id As ResourceId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As ReturnedInfo
            Dim e As EncryptId = Unwrap(id)
            ' When the new parent or the new name is Nothing, it is passed on as Nothing.
            Return Wrap(pFs.Move(e.InnerId, If(newparentid Is Nothing, Nothing, Unwrap(newparentid).InnerId), If(newname Is Nothing, Nothing, StoredName(e, newname)), overwrite))
        End Function

        Public Overrides Function Copy(ByVal id As ResourceId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As ReturnedInfo
            Dim e As EncryptId = Unwrap(id)
            Return Wrap(pFs.Copy(e.InnerId, If(newparentid Is Nothing, Nothing, Unwrap(newparentid).InnerId), If(newname Is Nothing, Nothing, StoredName(e, newname)), overwrite))
        End Function

        Public Overrides Function SetResourceInfo(ByVal info As ResourceInfo, ByVal original As ResourceInfo) As ReturnedInfo
            ' Both infos go down carrying inner ids, and the result comes back with shown names.
            Return Wrap(pFs.SetResourceInfo(UnwrapInfo(info), UnwrapInfo(original)))
        End Function

        Public Overrides Function SetProperties(ByVal id As ResourceId, ByVal prop As ResourceProperties) As ReturnedInfo
            Return Wrap(pFs.SetProperties(Unwrap(id).InnerId, prop))
        End Function

        Public Overrides Function OpenRead(ByVal id As ResourceId, ByRef start As Long, ByRef length As Long) As System.IO.Stream
            Dim e As EncryptId = Unwrap(id)
            ' Unencrypted files are read straight from the wrapped file system, with their ranges
            ' unchanged.
            If Not e.Encrypted Then Return pFs.OpenRead(e.InnerId, start, length)
            Dim iv() As Byte
            Dim st As System.IO.Stream
            ' Reading from the start takes one request for header and content. The length grows by
            ' 16 (a negative length passes unchanged), and the header is consumed from the same
            ' stream. The length the wrapped call grants through ByRef is given back without the
            ' header, so length 100 asks for stored bytes 0 to 115.
            If start = 0 Then
                Dim l As Long = If(length < 0, length, length + HeaderSize)
                st = pFs.OpenRead(e.InnerId, 0, l)
                iv = ReadHeader(st)
                length = If(l < 0, l, l - HeaderSize)
            Else
                ' Reading from elsewhere gets the IV through a separate read and shifts the
                ' content range by 16. The wrapped call may move s, so start reports the content
                ' position actually granted; start 1000 asks for stored offset 1016.
                iv = ReadIv(e.InnerId)
                Dim s As Long = start + HeaderSize
                st = pFs.OpenRead(e.InnerId, s, length)
                start = s - HeaderSize
            End If
            ' The key stream starts at the content position, which matches where the stored range
            ' begins after the header.
            Return New CtrStream(Me, st, iv, start)
        End Function

        Public Overrides Function OpenWrite(ByVal parentid As ResourceId, ByVal name As String, ByVal length As Long, ByVal prop As ResourceProperties) As System.IO.Stream
            ' New files always get an encrypted name and content, and the announced length
            ' includes the 16-byte header.
            Return StartWrite(pFs.OpenWrite(Unwrap(parentid).InnerId, EncryptName(name), If(length < 0, length, length + HeaderSize), prop))
        End Function

        Public Overrides Function OpenWriteOver(ByVal id As ResourceId, ByVal length As Long) As System.IO.Stream
            Return OpenWriteOver(id, length, Nothing)
        End Function

        Public Overrides Function OpenWriteOver(ByVal id As ResourceId, ByVal length As Long, ByVal prop As ResourceProperties) As System.IO.Stream
            Dim e As EncryptId = Unwrap(id)
            ' Overwriting keeps the entry's kind: encrypted content is rewritten from the start
            ' under a new random IV from StartWrite.
            If Not e.Encrypted Then Return pFs.OpenWriteOver(e.InnerId, length, prop)
            Return StartWrite(pFs.OpenWriteOver(e.InnerId, If(length < 0, length, length + HeaderSize), prop))
        End Function

        Public Overrides Function OpenWriteResume(ByVal id As ResourceId, ByRef start As Long, ByRef length As Long) As System.IO.Stream
            Return OpenWriteResume(id, start, length, Nothing)
        End Function

        Public Overrides Function OpenWriteResume(ByVal id As ResourceId, ByRef start As Long, ByRef length As Long, ByVal prop As ResourceProperties) As System.IO.Stream
            Dim e As EncryptId = Unwrap(id)
            If Not e.Encrypted Then Return pFs.OpenWriteResume(e.InnerId, start, length, prop)
            ' Resuming keeps the existing IV so the appended bytes continue the same key stream.
            ' The resume offset is shifted by 16, and start reports the content position that the
            ' wrapped call granted.
            Dim iv() As Byte = ReadIv(e.InnerId)
            Dim s As Long = start + HeaderSize
            Dim st As System.IO.Stream = pFs.OpenWriteResume(e.InnerId, s, length, prop)
            start = s - HeaderSize
            Return New CtrStream(Me, st, iv, start)
        End Function

        Public Overrides Function CloseWrite(ByVal st As System.IO.Stream) As ReturnedInfo
            ' Encrypted writes return a CtrStream around a stream of the wrapped file system.
            ' Closing the wrapper closes that stream too, and pFs.CloseWrite is then handed the
            ' stream it returned itself. Unencrypted writes return the wrapped stream directly,
            ' and it goes through unchanged.
            Dim c As CtrStream = TryCast(st, CtrStream)
            If c IsNot Nothing Then
                c.Close()
                st = c.BaseStream
            End If
            Return Wrap(pFs.CloseWrite(st))
        End Function

        Public Overrides Function GetLock(ByVal id As ResourceId, ByVal owner As String, ByVal timeoutseconds As Integer, ByVal scope As LockScope) As String
            ' Locks are taken on the stored entry.
            Return pFs.GetLock(Unwrap(id).InnerId, owner, timeoutseconds, scope)
        End Function

        Public Overrides Sub ReleaseLock(ByVal id As ResourceId, ByVal locktoken As String)
            pFs.ReleaseLock(Unwrap(id).InnerId, locktoken)
        End Sub
#End Region

        ''' <summary>An id with the shown (decrypted) uri and the id of the stored entry.</summary>
        <Serializable()> _
        Public Class EncryptId
            Inherits ResourceId

            ''' <summary>
            ''' True when the entry's own name decrypted with this key. It decides whether contents
            ''' are decrypted, sizes are shortened and new names are encrypted.
            ''' </summary>
            Public Encrypted As Boolean
            ''' <summary>
            ''' Id of the stored entry on the wrapped file system; every forwarded call uses it.
            ''' </summary>
            Public InnerId As ResourceId

            Public Sub New(ByVal u As Uri, ByVal innerid As ResourceId, ByVal encrypted As Boolean, ByVal fs As FsBase)
                ' The hash is kept only for unencrypted entries, because a stored hash of an
                ' encrypted file describes the ciphertext.
                MyBase.New(u, innerid.Tag, If(encrypted, Nothing, innerid.Hash), fs)
                Me.InnerId = innerid
                Me.Encrypted = encrypted
            End Sub
        End Class

        ''' <summary>Reads or writes through the CTR key stream from a given content position.</summary>
        Private Class CtrStream
            Inherits System.IO.Stream

            ''' <summary>
            ''' The wrapped file system's stream, which CloseWrite hands back to pFs.
            ''' </summary>
            Public ReadOnly BaseStream As System.IO.Stream
            Private pOwner As EncryptFs
            Private pIv() As Byte
            ''' <summary>
            ''' Content position, not stored position, of the next byte; it sets where Crypt takes
            ''' the key stream from. It only moves forward, which is why the stream cannot seek.
            ''' </summary>
            Private pPos As Long

            Public Sub New(ByVal owner As EncryptFs, ByVal st As System.IO.Stream, ByVal iv() As Byte, ByVal pos As Long)
                pOwner = owner
                BaseStream = st
                pIv = iv
                pPos = pos
            End Sub

            Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
                ' Decrypts in place only the n bytes actually read. n may be less than count and
                ' is 0 at the end.
                Dim n As Integer = BaseStream.Read(buffer, offset, count)
                pOwner.Crypt(pIv, pPos, buffer, offset, n)
                pPos += n
                Return n
            End Function

            Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
                ' Encrypts a copy so the caller's buffer is left unchanged.
                Dim b(count - 1) As Byte
                Array.Copy(buffer, offset, b, 0, count)
                pOwner.Crypt(pIv, pPos, b, 0, count)
                BaseStream.Write(b, 0, count)
                pPos += count
            End Sub

            Public Overrides ReadOnly Property CanRead As Boolean
                Get
                    Return BaseStream.CanRead
                End Get
            End Property

            Public Overrides ReadOnly Property CanWrite As Boolean
                Get
                    Return BaseStream.CanWrite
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

            ''' <summary>
            ''' Reports the content bytes passed so far, counted from the position given at
            ''' creation.
            ''' </summary>
            Public Overrides Property Position As Long
                Get
                    Return pPos
                End Get
                Set(value As Long)
                    Throw New NotSupportedException
                End Set
            End Property

            Public Overrides Sub Flush()
                BaseStream.Flush()
            End Sub

            Public Overrides Function Seek(ByVal offset As Long, ByVal origin As System.IO.SeekOrigin) As Long
                Throw New NotSupportedException
            End Function

            Public Overrides Sub SetLength(ByVal value As Long)
                Throw New NotSupportedException
            End Sub

            Protected Overrides Sub Dispose(ByVal disposing As Boolean)
                ' Closes the wrapped stream, which CloseWrite relies on before it passes that
                ' stream on.
                If disposing Then BaseStream.Close()
                MyBase.Dispose(disposing)
            End Sub
        End Class

    End Class

End Namespace
