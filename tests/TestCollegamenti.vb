''' <summary>The parts that the program joins at start and from its menus.</summary>
Public Class TestCollegamenti

    Private Shared Function FormConFile(ParamArray contenuti As String()) As MainForm
        Dim f = ApriForm()
        ' Contents become alternating name and content items, as in the other calls to
        ' CartellaConFile: ("alfa", "beta") gives "f0.txt", "alfa", "f1.txt", "beta", so each file
        ' is named after its position.
        f.txtPaths.Text = CartellaConFile(contenuti.SelectMany(Function(c, i) {"f" & i & ".txt", c}).ToArray())
        Return f
    End Function

    <Fact>
    Sub RegexNonValidaChiudeLaRicercaConErrore()
        ProfiloPulito()
        Dim f = FormConFile("foo")
        Try
            ' The unclosed bracket and parenthesis make the pattern invalid, and RegexMatcher
            ' rejects such a pattern with an ArgumentException in its constructor. The search must
            ' then end with an error status and a disabled stop button, not stay running.
            f.txtContent.Text = "foo[("
            ' The enum value is used as the combo index, so the combo's item order has to follow
            ' SearchMode.
            f.cmbMode.SelectedIndex = SearchMode.Regex
            Cerca(f)
            Assert.StartsWith("Errore: ", f.lblStatusMain.Text)
            Assert.False(f.btnStop.Enabled)
        Finally
            Chiudi(f)
        End Try
    End Sub

    <Fact>
    Sub IlTemaSalvatoSiApplicaAllAvvio()
        ' A Theme=Dark line in the settings must be applied as the form opens, both to the form
        ' and to the results list.
        ProfiloPulito(altreRighe:="Theme=Dark")
        Dim f = ApriForm()
        Try
            Assert.Equal(ThemePalette.Dark().Background, f.BackColor)
            Assert.Equal(ThemePalette.Dark().SurfaceAlt, f.lvResults.BackColor)
        Finally
            Chiudi(f)
        End Try
        ' A fresh profile without the Theme line falls back to the light palette.
        ProfiloPulito()
        f = ApriForm()
        Try
            Assert.Equal(ThemePalette.Light().Background, f.BackColor)
        Finally
            Chiudi(f)
        End Try
    End Sub

    <Fact>
    Sub ControllaAggiornamentiUsaLIndirizzoDelleImpostazioni()
        ProfiloPulito()
        Dim f = ApriForm()
        Try
            ' Each case pairs the version the server reports with the start of the dialog
            ' expected: a far higher version offers an update, and the app's own version reports
            ' none.
            For Each caso In {("20991231.2359", "È disponibile una nuova versione"), (VersioneApp, "Nessun aggiornamento disponibile")}
                Dim server = ServerHttp("versione " & caso.Item1)
                ' The check has to follow the UrlVersioneRemota setting, here pointed at the local
                ' server's port. A new server and setting are made for each case.
                AppSettings.SaveText("UrlVersioneRemota", "http://127.0.0.1:" & CType(server.LocalEndpoint, Net.IPEndPoint).Port & "/versione.php")
                ' The dialog may show after PerformClick returns, so the action waits until a text
                ' has been collected. Answering No declines the update offer.
                Dim visti = ConDialoghi(Sub(v)
                                            f.mnuHelpCheckUpdates.PerformClick()
                                            Assert.True(Attendi(Function() v.Count > 0))
                                        End Sub, Rispondi(DialogResult.No))
                server.Stop()
                ' Single means each case must raise exactly one dialog.
                Assert.StartsWith(caso.Item2, visti.Single())
            Next
        Finally
            Chiudi(f)
        End Try
    End Sub

    <Fact>
    Sub EsportaScriveIlCsvDellaLista()
        ProfiloPulito()
        Dim f = FormConFile("alfa", "beta", "alfa alfa")
        Try
            Dim csv = Path.Combine(CartellaTemp(), "risultati.csv")
            f.mnuFileExport.PerformClick()
            Assert.Equal("Nessun risultato da esportare", f.lblStatusMain.Text)
            f.txtContent.Text = "alfa"
            Cerca(f)
            ' Column 4 is the match-count column, so f0.txt (1 match) comes before f2.txt (2
            ' matches). f1.txt has no match, which leaves a header and two rows.
            Chiama(f, "lvResults_ColumnClick", f.lvResults, New ColumnClickEventArgs(4))
            ConDialoghi(Sub() f.mnuFileExport.PerformClick(), SalvaCome(csv))
            Dim righe = File.ReadAllLines(csv)
            Assert.Equal("""Nome file"",""Cartella"",""Dim."",""Modificato"",""#"",""Anteprima""", righe(0))
            Assert.Equal(3, righe.Length)
            Assert.StartsWith("""f0.txt"",", righe(1))
            ' Every field is quoted and the preview marks the matched text with « and ». In "alfa
            ' alfa" only the first occurrence is marked.
            Assert.EndsWith(",""1"",""«alfa»""", righe(1))
            Assert.EndsWith(",""2"",""«alfa» alfa""", righe(2))
            Assert.Equal("Risultati esportati: " & csv, f.lblStatusMain.Text)
        Finally
            Chiudi(f)
        End Try
    End Sub

    <Fact>
    Sub AnteprimaHexETestoSiAlternano()
        ProfiloPulito()
        Dim f = FormConFile("ABC alfa")
        Try
            f.txtContent.Text = "alfa"
            Cerca(f)
            f.lvResults.Items(0).Selected = True
            Application.DoEvents()
            f.mnuViewPreviewHex.PerformClick()
            Dim editor = CType(Campo(f, "rtbPreview"), RichTextBox)
            ' The row holds the offset and the eight bytes. It is padded with 3 * 8 spaces for the
            ' empty byte slots, at three characters each, plus 2 spaces before the character
            ' column. The trailing line feed is trimmed before comparing.
            Assert.Equal("00000000  41 42 43 20 61 6C 66 61" & New String(" "c, 3 * 8 + 2) & "ABC alfa", editor.Text.TrimEnd(ControlChars.Lf))
            Assert.True(editor.ReadOnly)
            ' The hex view is read-only and shows no match navigation. Switching back to text
            ' restores "1 / 1" and unchecks the hex item.
            Assert.Equal("0 / 0", f.lblMatchInfo.Text)
            Assert.False(f.mnuViewPreviewText.Checked)
            f.mnuViewPreviewText.PerformClick()
            Assert.Equal("ABC alfa", editor.Text)
            Assert.Equal("1 / 1", f.lblMatchInfo.Text)
            Assert.False(f.mnuViewPreviewHex.Checked)
        Finally
            Chiudi(f)
        End Try
    End Sub

End Class
