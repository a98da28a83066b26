Imports System.Globalization
Imports System.Reflection
Imports System.Text

''' <summary>The rules that the search, the preview and the settings rest on.</summary>
Public Class TestRegole

    ''' <summary>
    ''' Writes the bytes to one temp file and reads them back. The out text starts as a non-null
    ''' marker, so a failed read can be checked for resetting it to Nothing, and failure is returned
    ''' as Nothing. The calls that leave maxBytes at 0 read files of up to 32 bytes, so 0 is not a
    ''' zero-byte cap.
    ''' </summary>
    Private Shared Function Leggi(byteFile As Byte(), Optional maxBytes As Long = 0, Optional saltaBinari As Boolean = True) As String
        Dim p = Path.Combine(CartellaTemp(), "f.bin")
        File.WriteAllBytes(p, byteFile)
        Dim testo As String = "non letto"
        If Not FileContentReader.TryReadAllText(p, maxBytes, saltaBinari, testo) Then
            Assert.Null(testo)
            Return Nothing
        End If
        Return testo
    End Function

    <Fact>
    Sub LetturaDelContenuto()
        ' Prepends the given BOM bytes to the encoded text.
        Dim bom = Function(b As Byte(), t As String, enc As Encoding) b.Concat(enc.GetBytes(t)).ToArray()
        Assert.Equal("àb", Leggi(bom({&HEF, &HBB, &HBF}, "àb", Encoding.UTF8)))
        ' The NULs of UTF-16 and UTF-32 after their BOM are text, even when binaries are skipped.
        Assert.Equal("ciao", Leggi(bom({&HFF, &HFE}, "ciao", Encoding.Unicode)))
        Assert.Equal("ciao", Leggi(bom({&HFE, &HFF}, "ciao", Encoding.BigEndianUnicode)))
        ' FF FE 00 00 starts with the UTF-16 little-endian BOM. The expected "ciao" means the
        ' four-byte UTF-32 form is recognised, not read as UTF-16 followed by a NUL.
        Assert.Equal("ciao", Leggi(bom({&HFF, &HFE, 0, 0}, "ciao", Encoding.UTF32)))
        ' Without BOM it is told by the NULs at odd positions.
        Assert.Equal("testo senza bom", Leggi(Encoding.Unicode.GetBytes("testo senza bom"), saltaBinari:=False))
        ' More than 1/32 of control bytes marks a sample binary.
        Assert.Null(Leggi(Encoding.ASCII.GetBytes(New String("a"c, 30) & ChrW(1) & ChrW(27))))
        ' 30 letters plus 2 control bytes is 2 of 32, above 1/32, so that sample is binary. Here
        ' 31 letters plus 1 control byte is exactly 1/32, not above, so it reads as text of 32
        ' characters.
        Assert.Equal(32, Leggi(Encoding.ASCII.GetBytes(New String("a"c, 31) & ChrW(1))).Length)
        ' CR LF and a lone CR both become LF.
        Assert.Equal("a" & vbLf & "b" & vbLf & "c", Leggi(Encoding.ASCII.GetBytes("a" & vbCrLf & "b" & vbCr & "c")))
        ' maxBytes is an inclusive size cap: the 10-byte file fails at 9 and is read at 10. An
        ' empty file under a cap of 1 gives an empty string, not a failure.
        Assert.Null(Leggi(Encoding.ASCII.GetBytes("0123456789"), maxBytes:=9))
        Assert.Equal("0123456789", Leggi(Encoding.ASCII.GetBytes("0123456789"), maxBytes:=10))
        Assert.Equal("", Leggi({}, maxBytes:=1))
        Dim testo As String = "x"
        ' A missing file makes the call return False instead of throwing.
        Assert.False(FileContentReader.TryReadAllText(Path.Combine(CartellaTemp(), "manca"), 0, False, testo))
    End Sub

    ''' <summary>
    ''' Formats each match as offset:length, separated by spaces, in the order FindAll yields them.
    ''' </summary>
    Private Shared Function Posizioni(m As IContentMatcher, testo As String) As String
        Return String.Join(" ", m.FindAll(testo).Select(Function(p) p.Offset & ":" & p.Length))
    End Function

    <Fact>
    Sub CorrispondenzeLetteraliERegex()
        ' As these cases show, the second constructor argument makes matching case-sensitive and
        ' the third limits it to whole words. "Alfa" at 0 matches because case is ignored.
        Assert.Equal("0:4 10:4", Posizioni(New LiteralMatcher("alfa", False, True), "Alfa beta alfa"))
        ' Underscore counts as a word character, so "_alfa" is not a whole word, and neither is
        ' the "alfa" inside "alfabeta".
        Assert.Equal("", Posizioni(New LiteralMatcher("alfa", False, True), "alfabeta _alfa"))
        ' Matches do not overlap: in "aaaaa" the pairs at 0 and 2 are taken and the last "a" is
        ' left.
        Assert.Equal("0:2 2:2", Posizioni(New LiteralMatcher("aa", True, False), "aaaaa"))
        Assert.Equal("", Posizioni(New LiteralMatcher("A", True, False), "aaa"))
        Assert.True(New LiteralMatcher("", False, False).IsEmpty)
        ' Zero-length matches are skipped; whole word keeps alternation inside the boundaries.
        Assert.Equal("1:2", Posizioni(New RegexMatcher("a*", False, False), "baab"))
        ' "cat" inside "cats" fails the boundary, which leaves "dog" at 5.
        Assert.Equal("5:3", Posizioni(New RegexMatcher("cat|dog", False, True), "cats dog"))
        Assert.True(New RegexMatcher("", False, False).IsEmpty)
        ' This is the same pattern the link test expects to end a search with an error.
        Assert.Throws(Of ArgumentException)(Function() New RegexMatcher("foo[(", False, False))
    End Sub

    <Fact>
    Sub ContestoDelleCorrispondenze()
        Dim testo = "riga1" & vbLf & "ab" & vbTab & "XYZ" & ChrW(1) & "fine"
        Dim m = MatchContextBuilder.BuildMatches(testo, {New ContentMatchPosition With {.Offset = 9, .Length = 3}}).Single()
        Assert.Equal(2, m.Line)
        Assert.Equal(4, m.Column)
        ' The preview runs back across the line break, with the LF and the tab shown as spaces and
        ' the control character after the match shown as a dot.
        Assert.Equal("riga1 ab ", m.PreviewBefore)
        Assert.Equal("XYZ", m.PreviewMatch)
        Assert.Equal(".fine", m.PreviewAfter)
        Dim lungo = New String("x"c, 100) & "Y" & New String("z"c, 100)
        m = MatchContextBuilder.BuildMatches(lungo, {New ContentMatchPosition With {.Offset = 100, .Length = 1}}).Single()
        ' With 100 characters on each side of the match, the preview is cut to 60 before and 60
        ' after.
        Assert.Equal(60, m.PreviewBefore.Length)
        Assert.Equal(60, m.PreviewAfter.Length)
        ' A position beyond the end of the text yields no match rather than an error.
        Assert.Empty(MatchContextBuilder.BuildMatches("", {New ContentMatchPosition With {.Offset = 5, .Length = 1}}))
    End Sub

    <Fact>
    Sub NomiDiFile()
        ' Entries are split on ";" and ",", trimmed, and blank ones dropped, which leaves "*.txt",
        ' "rep?rt" and "log". A second argument of True makes matching case-sensitive.
        Dim nomi As New FileNameMatcher(" *.txt; rep?rt ,log;;", False)
        Assert.True(nomi.IsMatch("a.TXT"))
        Assert.True(nomi.IsMatch("report"))
        ' A wildcard pattern must cover the whole name, so "report.doc" fails "rep?rt". A plain
        ' pattern such as "log" matches anywhere in the name, as in "changelog.md".
        Assert.False(nomi.IsMatch("report.doc"))
        Assert.True(nomi.IsMatch("changelog.md"))
        Assert.False(nomi.IsMatch("a.doc"))
        Assert.False(New FileNameMatcher("*.txt", True).IsMatch("a.TXT"))
        ' With the fallback a plain pattern is an extension.
        Dim estensioni As New FileNameMatcher("txt,.md", False, True)
        Assert.True(estensioni.IsMatch("a.txt"))
        Assert.True(estensioni.IsMatch("b.MD"))
        ' In extension mode "txt" no longer matches as a substring. "txt" and ".md" both work,
        ' with or without the dot, and case is ignored.
        Assert.False(estensioni.IsMatch("txt.doc"))
        Dim vuoto As New FileNameMatcher(" ; ", False)
        Assert.True(vuoto.IsEmpty)
        ' An empty filter lets every name through with IsMatch, while IsAnyMatch needs at least
        ' one pattern to hit.
        Assert.True(vuoto.IsMatch("x"))
        Assert.False(vuoto.IsAnyMatch("x"))
    End Sub

    <Fact>
    Sub DimensioniDigitate()
        ' ParseSize is private and shared, so it is reached by reflection with no instance. Its
        ' result is a nullable Long.
        Dim parse = Function(t As String, u As String) CType(GetType(MainForm).GetMethod("ParseSize", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {t, u}), Long?)
        ' The thread culture is changed to test parsing and restored in Finally, so other tests
        ' keep theirs.
        Dim cultura = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
            ' Comma and dot are both taken as the decimal separator under either culture: 1.5 *
            ' 1024 * 1024 = 1572864.
            Assert.Equal(1572864L, parse("1,5", "MB"))
            Assert.Equal(1572864L, parse("1.5", "MB"))
            Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
            Assert.Equal(1572864L, parse("1.5", "MB"))
            Assert.Equal(1572864L, parse("1,5", "MB"))
            ' Units are case-insensitive powers of 1024, and "B" or no unit means bytes. Text that
            ' is not a non-negative number gives Nothing.
            Assert.Equal(2048L, parse("2", "kb"))
            Assert.Equal(3L * 1024 * 1024 * 1024, parse("3", "GB"))
            Assert.Equal(7L, parse("7", "B"))
            Assert.Equal(7L, parse("7", Nothing))
            Assert.Null(parse("abc", "KB"))
            Assert.Null(parse("-1", "KB"))
            Assert.Null(parse(" ", "KB"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cultura
        End Try
    End Sub

    <Fact>
    Sub ImpostazioniSuFile()
        ' The lines cover a comment, a value containing "=", padding, a line with no "=", an empty
        ' key and three boolean spellings.
        ProfiloPulito(eula:=False, altreRighe:="# commento" & vbLf & "A=b=c" & vbLf & "  Chiave = valore " & vbLf &
                      "senzauguale" & vbLf & "=vuota" & vbLf & "Vero=True" & vbLf & "Zero=0" & vbLf & "Boh=forse" & vbLf)
        ' The split is at the first "=", keys and values are trimmed, and keys match regardless of
        ' case.
        Assert.Equal("b=c", AppSettings.LoadText("A"))
        Assert.Equal("valore", AppSettings.LoadText("chiave"))
        ' Lines without "=" and an empty key are not stored, so the default comes back.
        Assert.Equal("d", AppSettings.LoadText("senzauguale", "d"))
        Assert.Equal("d", AppSettings.LoadText("", "d"))
        Assert.True(AppSettings.LoadBoolean("Vero", False))
        ' "0" reads as False. An unrecognised value such as "forse" leaves the default in place,
        ' as a missing key does.
        Assert.False(AppSettings.LoadBoolean("Zero", True))
        Assert.True(AppSettings.LoadBoolean("Boh", True))
        Assert.True(AppSettings.LoadBoolean("Manca", True))
        AppSettings.SaveBoolean("Nuova", True)
        ' Saving rewrites the whole file: comment lines are not kept, the other entries are, and
        ' booleans are written as 1.
        Dim file = IO.File.ReadAllText(Path.Combine(CartellaConfig, "settings.ini"))
        Assert.DoesNotContain("# commento", file)
        Assert.Contains("A=b=c", file)
        Assert.Contains("Nuova=1", file)
    End Sub

    <Fact>
    Sub CronologiaSuFile()
        ProfiloPulito()
        Dim mru = Path.Combine(CartellaConfig, "mru.txt")
        ' The file has a line before any section, a blank line, and thirteen contents, c1 to c13
        ' (c1 plus Range(2, 12)).
        File.WriteAllLines(mru, {"prima", "[Names]", "n1", "", "[Contents]", "c1"}.Concat(Enumerable.Range(2, 12).Select(Function(i) "c" & i)))
        Dim store = MruStore.Load()
        ' Lines before the first section and blank lines are ignored. Each list keeps only its
        ' first ten entries, so c11 to c13 are lost.
        Assert.Equal({"n1"}, store.Names)
        Assert.Equal(Enumerable.Range(1, 10).Select(Function(i) "c" & i), store.Contents)
        store.PushName("Foo")
        store.PushName("foo")
        store.PushName("Foo")
        ' Names compare case-sensitively, so "Foo" and "foo" are both kept. Pushing an existing
        ' name moves it to the front instead of adding a copy: Foo,n1, then foo,Foo,n1, then
        ' Foo,foo,n1.
        Assert.Equal({"Foo", "foo", "n1"}, store.Names)
        store.PushContent("nuovo")
        ' A push into a full list of ten puts the new entry first and drops the last one, c10.
        Assert.Equal(10, store.Contents.Count)
        Assert.Equal("nuovo", store.Contents(0))
        Assert.Equal("c9", store.Contents.Last())
        store.Save()
        ' Save followed by Load gives back the same names.
        Assert.Equal({"Foo", "foo", "n1"}, MruStore.Load().Names)
    End Sub

End Class
