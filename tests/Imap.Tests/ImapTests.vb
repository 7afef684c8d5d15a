Imports System.IO
Imports System.Text
Imports Valrador.Fs
Imports Valrador.Fs.Imap
Imports Xunit

' Against .ci/servers/imap.sh (dovecot on 127.0.0.1); the env vars default to that script's values.
Public Class ImapFsTests
    Private Shared Function Env(name As String, def As String) As String
        Dim v As String = Environment.GetEnvironmentVariable(name)
        ' Unlike If(v, def), this also falls back to the default when the variable is set but
        ' empty.
        Return If(String.IsNullOrEmpty(v), def, v)
    End Function

    ''' <summary>
    ''' This is read once, when the class is first used. Tests compare listed messages against the
    ''' files stored under this Maildir.
    ''' </summary>
    Private Shared ReadOnly Maildir As String = Path.Combine(Env("IMAP_DIR", "/srv/imap-test"), "home", Env("IMAP_USER", "imapuser"), "Maildir")
    ''' <summary>
    ''' The name holds a non-ASCII letter and an ampersand, so both escapes of the mailbox-name
    ''' encoding are exercised.
    ''' </summary>
    Private Const Drafts As String = "Entwürfe & Co"

    Private Shared Function Client(Optional password As String = Nothing) As FsBase
        Dim s As New ImapConnectionSetting
        s.TargetUri = New Uri("imap://127.0.0.1:" & Env("IMAP_PORT", "1143") & "/")
        ' A password passed by a test wins over the environment's; WrongPasswordIsRefused passes
        ' "wrong".
        s.SetUserPass(Env("IMAP_USER", "imapuser"), If(password, Env("IMAP_PASS", "imappass")))
        Return s.GetClient()
    End Function

    Private Shared Function Root() As Uri
        Return New Uri("imap://127.0.0.1:" & Env("IMAP_PORT", "1143") & "/")
    End Function

    <Fact> Public Sub ListsMailboxesByRealName()
        Dim fs As FsBase = Client()
        ' Mailbox names must come back decoded, as a user would type them, not in their encoded
        ' wire form.
        Dim names = fs.GetEntries(New ResourceId(Root(), fs)).Select(Function(e) UriUtil.GetLastName(e.Id.Uri)).ToList()
        Assert.Contains("INBOX", names)
        Assert.Contains(Drafts, names)
    End Sub

    <Fact> Public Sub ListsMessagesWithSizesAndDates()
        Dim fs As FsBase = Client()
        Dim folder As Uri = UriUtil.AddLastSlash(UriUtil.CombineName(Root(), Drafts))
        Dim e As ResourceInfo = Assert.Single(fs.GetEntries(New ResourceId(folder, fs)))
        ' On disk the mailbox lies under its encoded name with a leading dot. The listed size must
        ' equal that stored file's length exactly.
        Dim file As String = Assert.Single(Directory.GetFiles(Path.Combine(Maildir, ".Entw&APw-rfe &- Co", "cur")))
        Assert.False(e.IsCollection)
        Assert.Equal(New FileInfo(file).Length, e.Size)
        Assert.Equal(New DateTime(2023, 11, 16, 12, 30, 0, DateTimeKind.Utc), e.LastModifiedTime.ToUniversalTime())
        ' The message's Subject header is exposed as a property of the entry.
        Assert.Equal("Entwurf", e.Properties("Subject").Value)
    End Sub

    <Fact> Public Sub DownloadsMessageAsStored()
        Dim fs As FsBase = Client()
        Dim inbox As Uri = UriUtil.AddLastSlash(UriUtil.CombineName(Root(), "INBOX"))
        ' All stored messages are read first. Each download only has to match one of them byte for
        ' byte, so the listing order does not matter.
        Dim stored = Directory.GetFiles(Path.Combine(Maildir, "cur")).Select(Function(f) File.ReadAllBytes(f)).ToList()
        For Each e As ResourceInfo In fs.GetEntries(New ResourceId(inbox, fs))
            Dim start As Long = 0, length As Long = -1
            Using st As Stream = fs.OpenRead(e.Id, start, length), ms As New MemoryStream
                st.CopyTo(ms)
                Dim got As Byte() = ms.ToArray()
                Assert.Equal(e.Size, CLng(got.Length))
                Assert.Contains(stored, Function(b) b.SequenceEqual(got))
            End Using
        Next
    End Sub

    <Fact> Public Sub ListsNestedMailbox()
        Dim fs As FsBase = Client()
        Dim archiv As ResourceInfo() = fs.GetInfoAndEntries(UriUtil.AddLastSlash(UriUtil.CombineName(Root(), "Archiv")))
        ' The listing holds the folder itself as entry 0 along with its children. The nested
        ' mailbox is therefore the collection whose URI differs from entry 0.
        Dim nested As ResourceInfo = Assert.Single(archiv, Function(e) e.IsCollection AndAlso e.Id.Uri <> archiv(0).Id.Uri)
        Assert.Equal("2023", UriUtil.GetLastName(nested.Id.Uri))
        Dim mail As ResourceInfo = Assert.Single(fs.GetInfoAndEntries(nested.Id.Uri), Function(e) Not e.IsCollection)
        Dim start As Long = 0, length As Long = -1
        Using st As Stream = fs.OpenRead(mail.Id, start, length), ms As New MemoryStream
            st.CopyTo(ms)
            ' A nested mailbox is stored in a directory that joins the parent and child names with
            ' a dot.
            Assert.Equal(File.ReadAllBytes(Assert.Single(Directory.GetFiles(Path.Combine(Maildir, ".Archiv.2023", "cur")))), ms.ToArray())
        End Using
    End Sub

    <Fact> Public Sub ListsMailboxWithQuotesInItsName()
        Dim fs As FsBase = Client()
        ' The doubled quotes give a name with literal quote marks. IMAP requires such a name to be
        ' escaped inside a quoted string or sent as a literal.
        Dim folder As Uri = UriUtil.AddLastSlash(UriUtil.CombineName(Root(), "Say ""Hi"""))
        Dim e As ResourceInfo = Assert.Single(fs.GetEntries(New ResourceId(folder, fs)))
        Assert.Equal("Quoted", e.Properties("Subject").Value)
    End Sub

    <Fact> Public Sub WrongPasswordIsRefused()
        ' A refused login must surface as UnauthorizedException on the first call that needs the
        ' connection.
        Assert.Throws(Of UnauthorizedException)(Function() Client("wrong").GetInfoAndEntries(Root()))
    End Sub
End Class

Public Class ImapUtf7Tests
    <Fact> Public Sub EncodesAndDecodesMailboxNames()
        Dim enc As New ImapUtf7Encoding
        ' In IMAP's modified UTF-7, a literal & becomes "&-", runs of non-ASCII characters become
        ' base64 between & and -, and the slash stays as it is. Each pair is checked in both
        ' directions.
        For Each pair In {({"Entwürfe & Co", "Entw&APw-rfe &- Co"}), ({"日本語/R&D", "&ZeVnLIqe-/R&-D"})}
            Assert.Equal(pair(1), Encoding.ASCII.GetString(enc.GetBytes(pair(0))))
            Assert.Equal(pair(0), enc.DecodeFromString(pair(1)))
        Next
    End Sub
End Class

Public Class ImapResponseTests
    <Fact> Public Sub ReadsResponsesWithLiterals()
        ' The first FETCH has a 9-byte literal, "ab" + CRLF + "{1}" + CRLF, which looks like a
        ' line break and a literal marker but must be taken as plain data. The second FETCH has a
        ' 3-byte literal holding a quote, and a 0-byte literal.
        Dim server As String = "* OK ready" & vbCrLf &
            "* 1 FETCH (UID 7 BODY[] {9}" & vbCrLf & "ab" & vbCrLf & "{1}" & vbCrLf & ")" & vbCrLf &
            "* 2 FETCH (ENVELOPE (NIL {3}" & vbCrLf & "x""y NIL) BODY[] {0}" & vbCrLf & ")" & vbCrLf &
            "T0 OK done" & vbCrLf
        ' A MemoryStream plays the server's side, so the response parser is exercised without a
        ' network.
        Using ic As New ImapConnection(New MemoryStream(Encoding.ASCII.GetBytes(server)), False)
            Dim r As ImapCommand() = ic.ReadResponses(Nothing)
            Assert.Equal(3, r.Length)
            ' Each literal's bytes move into Buffers in order, and the argument text keeps an
            ' empty {} where the literal stood.
            Assert.Equal("FETCH (UID 7 BODY[] {})", r(0).Arguments)
            Assert.Equal("ab" & vbCrLf & "{1}" & vbCrLf, Encoding.ASCII.GetString(r(0).Buffers(0)))
            Assert.Equal("FETCH (ENVELOPE (NIL {} NIL) BODY[] {})", r(1).Arguments)
            ' The empty literal still yields its own empty buffer rather than being skipped.
            Assert.Equal({"x""y", ""}, r(1).Buffers.Select(Function(b) Encoding.ASCII.GetString(b)).ToArray())
        End Using
    End Sub
End Class
