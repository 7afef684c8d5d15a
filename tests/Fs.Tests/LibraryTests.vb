Imports Valrador.Fs
Imports Valrador.Numerics
Imports Xunit

Public Class JsonTests
    <Fact> Public Sub ReadsNestedValues()
        ' The text nests an array holding an integer, a real and an escaped string inside an
        ' object, next to an object holding true and null, so one parse covers every value kind
        ' and both escape forms.
        Dim j As JsonObject = JsonObject.ReadJson("{""a"":[1,2.5,""x\u00e9\n""],""b"":{""c"":true,""d"":null}}")
        Assert.Equal(JsonObject.JsonType.Hash, j.Type)
        Assert.Equal(1L, j("a")(0).Integer)
        Assert.Equal(2.5, j("a")(1).Double)
        Assert.Equal("x" & ChrW(&HE9) & vbLf, j("a")(2).String)
        Assert.True(j("b")("c").Boolean)
        Assert.True(j("b")("d").IsNothing)
        ' Indexing a missing key gives a value that can itself be indexed and reports IsNothing,
        ' so chained lookups through absent keys do not throw.
        Assert.True(j("missing")("deeper").IsNothing)
        ' A bare literal ends the text (a JSON answer of just null).
        Assert.True(JsonObject.ReadJson("null").IsNothing)
        Assert.False(JsonObject.ReadJson("false").Boolean)
        Assert.Equal(42L, JsonObject.ReadJson("42").Integer)
    End Sub

    <Fact> Public Sub MalformedInputIsRefused()
        ' The text stops inside the array after 2, so the reader must throw
        ' InvalidServerResponseException instead of returning a partial value.
        Assert.Throws(Of InvalidServerResponseException)(Function() JsonObject.ReadJson("{""a"":[1,2"))
    End Sub
End Class

Public Class ContentRangeTests
    <Fact> Public Sub ReplacesRequestWithServedRange()
        Dim start As Long = 150, length As Long = 50
        ' The server served bytes 100-199, not the 50 bytes asked for from 150, so the parser
        ' overwrites start with 100 and length with 199 - 100 + 1 = 100 and returns the total
        ' 1000.
        Assert.Equal(1000L, FsBase.ParseContentRange("bytes 100-199/1000", start, length))
        Assert.Equal(100L, start)
        Assert.Equal(100L, length)
        start = 0 : length = -1
        ' An unknown total written as * returns -1, and the open length -1 is replaced by the
        ' served 9 - 0 + 1 = 10.
        Assert.Equal(-1L, FsBase.ParseContentRange("bytes 0-9/*", start, length))
        Assert.Equal(10L, length)
    End Sub

    <Fact> Public Sub RefusesInconsistentOrShortRanges()
        Dim start As Long = 0, length As Long = -1
        ' An open request from 0 answered with only bytes 0-99 of 1000 leaves 900 bytes unserved
        ' and must be refused.
        Assert.Throws(Of InvalidServerResponseException)(Function() FsBase.ParseContentRange("bytes 0-99/1000", start, length))
        start = 50 : length = 10
        ' The answer starts at 60, after the requested start 50, so bytes 50 to 59 are missing
        ' from it.
        Assert.Throws(Of InvalidServerResponseException)(Function() FsBase.ParseContentRange("bytes 60-99/1000", start, length))
        start = 0 : length = 200
        ' A bounded request for 200 bytes that gets only 100 raises InvalidRangeException, a
        ' different exception from the open request above.
        Assert.Throws(Of InvalidRangeException)(Function() FsBase.ParseContentRange("bytes 0-99/1000", start, length))
    End Sub
End Class

Public Class UriUtilTests
    <Fact> Public Sub NamesAndParents()
        Dim folder As New Uri("http://host/a%20b/c/")
        ' GetLastName ignores the folder's trailing slash and returns its last segment.
        Assert.Equal("c", UriUtil.GetLastName(folder))
        Assert.Equal(New Uri("http://host/a%20b/"), UriUtil.GetParent(folder))
        Dim child As Uri = UriUtil.CombineName(folder, "x y#1.txt")
        ' The space and the # are escaped, so the name stays one path segment and does not start a
        ' fragment; GetLastName reverses the escaping.
        Assert.Equal("http://host/a%20b/c/x%20y%231.txt", child.AbsoluteUri)
        Assert.Equal("x y#1.txt", UriUtil.GetLastName(child))
        Assert.True(UriUtil.IsChild(folder, child))
        ' IsChild holds only for the direct parent, so the grandparent gives False.
        Assert.False(UriUtil.IsChild(New Uri("http://host/a%20b/"), child))
        Assert.Equal(New Uri("http://host/a%20b/c"), UriUtil.RemoveLastSlash(folder))
        Assert.True(UriUtil.IsRoot(New Uri("http://host/")))
        ' The third argument sets case sensitivity: False treats /A/ and /a/ as equal, and True
        ' does not.
        Assert.True(UriUtil.UriEquals(New Uri("http://host/A/"), New Uri("http://host/a/"), False))
        Assert.False(UriUtil.UriEquals(New Uri("http://host/A/"), New Uri("http://host/a/"), True))
    End Sub

    <Fact> Public Sub HostLessFolderKeepsItsForm()
        ' A URI with an empty host and three slashes must keep that form when the slash is added,
        ' and the host-less root must still count as its parent.
        Dim folder As Uri = UriUtil.AddLastSlash(New Uri("googledrive:///a"))
        Assert.Equal("googledrive:///a/", folder.AbsoluteUri)
        Assert.True(UriUtil.IsChild(New Uri("googledrive:///"), folder))
    End Sub

    <Fact> Public Sub NextCopyNameCounts()
        ' The first copy gets (2) before the extension, an existing number goes up by one, and a
        ' name without an extension gets the number at its end.
        Assert.Equal("a (2).txt", UriUtil.CreateNextCopyName("a.txt"))
        Assert.Equal("a (3).txt", UriUtil.CreateNextCopyName("a (2).txt"))
        Assert.Equal("folder (2)", UriUtil.CreateNextCopyName("folder"))
    End Sub
End Class

Public Class BigIntegerTests
    ' The Diffie-Hellman exchange of the SSH key exchange: both sides reach the same secret.
    <Fact> Public Sub ModPowAgreesWithFramework()
        Dim p As String = "FFFFFFFFFFFFFFFFC90FDAA22168C234C4C6628B80DC1CD129024E088A67CC74020BBEA63B139B22514A08798E3404DDEF9519B3CD3A431B302B0A6DF25F14374FE1356D6D51C245E485B576625E7EC6F44C42E9A637ED6B0BFF5CB6F406B7EDEE386BFB5A899FA5AE9F24117C4B1FE649286651ECE65381FFFFFFFFFFFFFFFF"
        ' p is parsed from hex into the unsigned type, so its leading F digits do not make it
        ' negative.
        Dim mp As UBigInteger = UBigInteger.Parse(p, Globalization.NumberStyles.HexNumber)
        Dim x As UBigInteger = UBigInteger.Parse("123456789012345678901234567890123456789")
        Dim y As UBigInteger = UBigInteger.Parse("987654321098765432109876543210987654321")
        Dim gx As UBigInteger = UBigInteger.ModPow(2, x, mp)
        Dim gy As UBigInteger = UBigInteger.ModPow(2, y, mp)
        Assert.Equal(UBigInteger.ModPow(gy, x, mp), UBigInteger.ModPow(gx, y, mp))
        ' The framework's HexNumber parse reads a leading F as a sign bit, so a 0 is put in front
        ' to keep the modulus positive.
        Dim bp As Numerics.BigInteger = Numerics.BigInteger.Parse("0" & p, Globalization.NumberStyles.HexNumber)
        ' x moves to System.Numerics through its decimal string, so this one comparison checks
        ' both ModPow and decimal formatting against the framework.
        Dim expected As Numerics.BigInteger = Numerics.BigInteger.ModPow(2, Numerics.BigInteger.Parse(x.ToString("D")), bp)
        Assert.Equal(expected.ToString, gx.ToString("D"))
        ' Multiply is checked the same way, against the framework's product of the two 39-digit
        ' numbers.
        Assert.Equal((Numerics.BigInteger.Parse(x.ToString("D")) * Numerics.BigInteger.Parse(y.ToString("D"))).ToString, UBigInteger.Multiply(x, y).ToString("D"))
    End Sub
End Class

Public Class SignInDialogTests
    ' The sign-in link is opened by the desktop's xdg-open off Windows; a stand-in for it records what it is handed.
    <Fact> Public Sub LinkHandsTheWholeAddressToTheBrowser()
        Dim dir As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "browser-" & Guid.NewGuid().ToString("N"))
        System.IO.Directory.CreateDirectory(dir)
        ' The script writes its first argument into the file opened; printf '%s' adds no newline,
        ' so the file holds exactly the address.
        System.IO.File.WriteAllText(System.IO.Path.Combine(dir, "xdg-open"), "#!/bin/sh" & vbLf & "printf '%s' ""$1"" > """ & dir & "/opened""" & vbLf)
        ' The script must be executable, or the search through PATH would not run it.
        Process.Start("chmod", "+x " & System.IO.Path.Combine(dir, "xdg-open")).WaitForExit()
        Dim path As String = Environment.GetEnvironmentVariable("PATH")
        ' Putting the folder first in PATH means this xdg-open is found before any other; the
        ' Finally block puts PATH back.
        Environment.SetEnvironmentVariable("PATH", dir & System.IO.Path.PathSeparator & path)
        ' The long client_id and the & in the query make a cut-off or split address fail the
        ' comparison.
        Dim address As String = "http://127.0.0.1:8790/dropbox/oauth2/authorize?response_type=code&client_id=" & New String("x"c, 200)
        Try
            Using d As New OAuth2Dialog With {.AuthorizationEndpoint = address}
                Dim link As Windows.Forms.LinkLabel = d.Controls.OfType(Of Windows.Forms.LinkLabel)().Single()
                ' OnLinkClicked is protected, so reflection calls it with the label's first link,
                ' as a click would.
                GetType(Windows.Forms.LinkLabel).GetMethod("OnLinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(link, {New Windows.Forms.LinkLabelLinkClickedEventArgs(link.Links(0))})
            End Using
            ' The script runs as a separate process, so the test polls for its output file for up
            ' to 10 seconds before reading it.
            Dim limit As DateTime = DateTime.Now.AddSeconds(10)
            While Not System.IO.File.Exists(System.IO.Path.Combine(dir, "opened")) AndAlso DateTime.Now < limit
                Threading.Thread.Sleep(100)
            End While
            Assert.Equal(address, System.IO.File.ReadAllText(System.IO.Path.Combine(dir, "opened")))
        Finally
            Environment.SetEnvironmentVariable("PATH", path)
            ' Passing True removes the script and its output file along with the folder.
            System.IO.Directory.Delete(dir, True)
        End Try
    End Sub
End Class
