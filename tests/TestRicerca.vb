''' <summary>Search, stop, results, preview and editing, history.</summary>
Public Class TestRicerca

    <Fact>
    Sub RicercaPerContenutoElencaIFileTrovati()
        ProfiloPulito()
        ' Name and content pairs: two files contain "alfa" and tre.txt does not, so two of three
        ' scanned files are found.
        Dim cartella = CartellaConFile("uno.txt", "alfa beta alfa", "due.log", "gamma" & vbLf & "alfa", "tre.txt", "nulla")
        Dim f = ApriForm()
        Try
            f.txtPaths.Text = cartella
            f.txtContent.Text = "alfa"
            Cerca(f)
            Assert.Equal(2, f.lvResults.VirtualListSize)
            ' Names are sorted before comparing, so the order in which the search reports them
            ' does not matter.
            Assert.Equal({"due.log", "uno.txt"}, Risultati(f).Select(Function(r) r.FileName).OrderBy(Function(n) n))
            Assert.Equal("Completato — 2 file trovati su 3 scansionati", f.lblStatusMain.Text)

            ' A search that ends with more results queued than one drain moves lists them all.
            Dim molti = CartellaTemp()
            ' With empty files and an empty content field, every file is expected in the list,
            ' 1600 in all.
            For i = 1 To 1600
                File.WriteAllText(Path.Combine(molti, i & ".txt"), "")
            Next
            f.txtPaths.Text = molti
            f.txtContent.Text = ""
            f.btnSearch.PerformClick()
            ' The UI thread sleeps, so no timer tick drains the queue before the search ends.
            Threading.Thread.Sleep(2000)
            ' The search button coming back enabled is taken as the end of the search.
            Assert.True(Attendi(Function() f.btnSearch.Enabled), "la ricerca non finisce")
            Assert.Equal(1600, f.lvResults.VirtualListSize)
        Finally
            Chiudi(f)
        End Try
    End Sub

    ''' <summary>
    ''' Runs a search and returns the found names joined by commas. Ordinal sorting keeps the
    ''' expected strings independent of culture, with uppercase before lowercase.
    ''' </summary>
    Private Shared Function Trovati(f As MainForm) As String
        Cerca(f)
        Return String.Join(",", Risultati(f).Select(Function(r) r.FileName).OrderBy(Function(n) n, StringComparer.Ordinal))
    End Function

    <Fact>
    Sub OpzioniDiRicerca()
        ProfiloPulito()
        Dim cartella = CartellaTemp()
        Directory.CreateDirectory(Path.Combine(cartella, "sub"))
        File.WriteAllText(Path.Combine(cartella, "uno.txt"), "Alfa beta")
        File.WriteAllText(Path.Combine(cartella, "due.log"), "alfabeto")
        File.WriteAllText(Path.Combine(cartella, "sub", "tre.txt"), "ALFA")
        ' bin.dat holds a zero byte, so it is the file that only appears when binaries are not
        ' skipped.
        File.WriteAllBytes(Path.Combine(cartella, "bin.dat"), {97, 108, 102, 97, 0, 1, 2})
        File.WriteAllText(Path.Combine(cartella, "old.txt"), "alfa")
        ' old.txt gets an old write time for the date filters, and big.txt is over 3000 bytes for
        ' the size filters.
        File.SetLastWriteTime(Path.Combine(cartella, "old.txt"), New DateTime(2020, 1, 1))
        File.WriteAllText(Path.Combine(cartella, "big.txt"), "alfa " & New String("x"c, 3000))
        Dim f = ApriForm()
        Try
            f.txtPaths.Text = cartella
            ' With only a name filter and no content, every file whose name fits is listed.
            f.txtName.Text = "*.log"
            Assert.Equal("due.log", Trovati(f))
            ' A plain name pattern matches part of the name.
            f.txtName.Text = "un"
            Assert.Equal("uno.txt", Trovati(f))
            f.txtName.Text = ""
            f.txtContent.Text = "alfa"
            ' Content matching ignores case by default. bin.dat is left out because the
            ' skip-binaries box starts checked, as the next step shows by unchecking it.
            Assert.Equal("big.txt,due.log,old.txt,tre.txt,uno.txt", Trovati(f))
            f.chkSkipBin.Checked = False
            Assert.Equal("big.txt,bin.dat,due.log,old.txt,tre.txt,uno.txt", Trovati(f))
            f.chkSkipBin.Checked = True
            f.chkRecursive.Checked = False
            ' Without recursion, sub/tre.txt drops out.
            Assert.Equal("big.txt,due.log,old.txt,uno.txt", Trovati(f))
            f.chkRecursive.Checked = True
            ' A text equal to a history entry but for case would pick that entry in the combo.
            f.txtContent.Text = "ALF"
            f.chkCase.Checked = True
            ' Only tre.txt holds "ALF" in that case, since uno.txt has "Alfa".
            Assert.Equal("tre.txt", Trovati(f))
            f.chkCase.Checked = False
            f.txtContent.Text = "alfa"
            f.chkWholeWord.Checked = True
            ' Whole word drops due.log, whose "alfabeto" has "alfa" only as a prefix.
            Assert.Equal("big.txt,old.txt,tre.txt,uno.txt", Trovati(f))
            f.chkWholeWord.Checked = False
            f.cmbMode.SelectedIndex = SearchMode.Regex
            f.txtContent.Text = "alfa\w+"
            ' "alfa\w+" needs word characters right after "alfa", which only "alfabeto" has.
            Assert.Equal("due.log", Trovati(f))
            f.cmbMode.SelectedIndex = SearchMode.Wildcard
            f.txtContent.Text = "a?fa*o"
            ' "?" stands for one character and "*" for a run, so "a?fa*o" needs an "o" somewhere
            ' after "alfa", found only in "alfabeto".
            Assert.Equal("due.log", Trovati(f))
            f.cmbMode.SelectedIndex = SearchMode.Literal
            f.txtContent.Text = "alfa"
            f.txtExt.Text = "log"
            ' The extension field limits results to .log files.
            Assert.Equal("due.log", Trovati(f))
            f.txtExt.Text = ""
            f.txtExclude.Text = "*.log; big*"
            ' Exclusions take the same ";"-separated wildcard list, removing due.log and big.txt.
            Assert.Equal("old.txt,tre.txt,uno.txt", Trovati(f))
            f.txtExclude.Text = ""
            f.chkFromDate.Checked = True
            f.dtpFromDate.Value = New DateTime(2021, 1, 1)
            ' A from-date after old.txt's write time excludes it.
            Assert.Equal("big.txt,due.log,tre.txt,uno.txt", Trovati(f))
            f.chkFromDate.Checked = False
            f.chkToDate.Checked = True
            f.dtpToDate.Value = New DateTime(2020, 1, 1)
            ' A to-date equal to old.txt's write time keeps only old.txt, so that bound is
            ' inclusive.
            Assert.Equal("old.txt", Trovati(f))
            f.chkToDate.Checked = False
            f.chkSizeFrom.Checked = True
            f.txtSizeFrom.Text = "2"
            f.cmbSizeFromUnit.SelectedItem = "KB"
            ' 2 KB is 2048 bytes, which only big.txt exceeds.
            Assert.Equal("big.txt", Trovati(f))
            f.chkSizeFrom.Checked = False
            f.chkSizeTo.Checked = True
            f.txtSizeTo.Text = "4"
            f.cmbSizeToUnit.SelectedItem = "B"
            ' A 4-byte upper bound keeps the two 4-byte files "alfa" and "ALFA", so the limit is
            ' inclusive. The 8-byte due.log and the 9-byte uno.txt are excluded.
            Assert.Equal("old.txt,tre.txt", Trovati(f))
        Finally
            Chiudi(f)
        End Try
    End Sub

    <Fact>
    Sub FermaInterrompeUnaRicercaLunga()
        ProfiloPulito()
        Dim cartella = CartellaTemp()
        ' Each of the 3000 files holds 8000 filler characters before the word, so the search runs
        ' long enough to be stopped partway.
        Dim testo = New String("z"c, 8000) & " ago"
        For i = 1 To 3000
            File.WriteAllText(Path.Combine(cartella, i & ".txt"), testo)
        Next
        Dim f = ApriForm()
        Try
            f.txtPaths.Text = cartella
            f.txtContent.Text = "ago"
            f.btnSearch.PerformClick()
            ' The stop item must already be enabled when PerformClick returns, which means the
            ' search goes on after the click.
            Assert.True(f.mnuActionStop.Enabled, "Ferma non attivo")
            f.mnuActionStop.PerformClick()
            Assert.True(Attendi(Function() f.btnSearch.Enabled), "la ricerca non si ferma")
            Assert.Equal("Ricerca interrotta", f.lblStatusMain.Text)
            ' Fewer results than files shows the stop took effect before the end.
            Assert.True(Risultati(f).Count < 3000)
        Finally
            Chiudi(f)
        End Try
    End Sub

    <Fact>
    Sub RisultatiOrdinatiAnteprimaModificaESchermoIntero()
        ProfiloPulito()
        ' Match counts: a.txt has 3, b.txt 1, c.txt 2.
        Dim cartella = CartellaConFile("a.txt", "x alfa" & vbLf & "y alfa z alfa", "b.txt", "alfa", "c.txt", "alfa alfa")
        Dim a = Path.Combine(cartella, "a.txt")
        Dim f = ApriForm()
        Try
            f.txtPaths.Text = cartella
            f.txtContent.Text = "alfa"
            Cerca(f)
            Dim ordine = Function() String.Join(",", Risultati(f).Select(Function(r) r.FileName))
            ' Column 4 sorts by match count, ascending on the first click and descending on the
            ' second. Column 0 then sorts by name.
            Chiama(f, "lvResults_ColumnClick", f.lvResults, New ColumnClickEventArgs(4))
            Assert.Equal("b.txt,c.txt,a.txt", ordine())
            Chiama(f, "lvResults_ColumnClick", f.lvResults, New ColumnClickEventArgs(4))
            Assert.Equal("a.txt,c.txt,b.txt", ordine())
            Chiama(f, "lvResults_ColumnClick", f.lvResults, New ColumnClickEventArgs(0))
            Assert.Equal("a.txt,b.txt,c.txt", ordine())

            f.lvResults.Items(0).Selected = True
            Dim editor = CType(Campo(f, "rtbPreview"), FastColoredTextBoxNS.FastColoredTextBox)
            ' a.txt is row 0 after the name sort, and its first match starts at 2 in "x alfa".
            Assert.Equal("1 / 3", f.lblMatchInfo.Text)
            Assert.Equal(2, editor.SelectionStart)
            f.btnPrevMatch.PerformClick()
            Assert.Equal("3 / 3", f.lblMatchInfo.Text)
            Assert.Equal(16, editor.SelectionStart)
            Assert.Equal("alfa", editor.SelectedText)
            f.btnNextMatch.PerformClick()
            ' Going forward from the last match wraps back to the first.
            Assert.Equal("1 / 3", f.lblMatchInfo.Text)

            ' Editing and saving with the button, then with Ctrl+S.
            Assert.False(f.btnSaveFile.Enabled)
            editor.Text = "nuovo"
            Assert.True(f.btnSaveFile.Enabled)
            f.btnSaveFile.PerformClick()
            Assert.Equal("nuovo", File.ReadAllText(a))
            Assert.Equal("File salvato: " & a, f.lblStatusMain.Text)
            editor.Text = "ancora"
            ' The private key handler is called directly to send Ctrl+S.
            Chiama(f, "rtbPreview_KeyDown", editor, New KeyEventArgs(Keys.Control Or Keys.S))
            Assert.Equal("ancora", File.ReadAllText(a))

            ' Unsaved changes: Cancel keeps the preview, No drops the edit.
            editor.Text = "perso"
            ' Clearing the selection first makes the following Selected = True a new selection of
            ' another file.
            f.lvResults.SelectedIndices.Clear()
            Dim visti = ConDialoghi(Sub() f.lvResults.Items(2).Selected = True, Rispondi(DialogResult.Cancel))
            Assert.StartsWith("Il file ha modifiche non salvate", visti.Single())
            Assert.Equal(a, f.lblPreviewPath.Text)
            f.lvResults.SelectedIndices.Clear()
            ' Answering No moves the preview to c.txt and leaves a.txt as last saved.
            ConDialoghi(Sub() f.lvResults.Items(2).Selected = True, Rispondi(DialogResult.No))
            Assert.Equal(Path.Combine(cartella, "c.txt"), f.lblPreviewPath.Text)
            Assert.Equal("ancora", File.ReadAllText(a))
            ' Yes with a save that fails keeps the edit and its preview.
            editor.Text = "tenuto"
            f.lvResults.SelectedIndices.Clear()
            ' Moving the folder away makes the pending save of c.txt fail.
            Directory.Move(cartella, cartella & "_spostata")
            visti = ConDialoghi(Sub() f.lvResults.Items(0).Selected = True, Rispondi(DialogResult.Yes))
            Assert.StartsWith("Impossibile salvare", visti.Last())
            Assert.Equal(Path.Combine(cartella, "c.txt"), f.lblPreviewPath.Text)
            Assert.Equal("tenuto", editor.Text)
            ' With the folder back in place, the kept edit saves normally.
            Directory.Move(cartella & "_spostata", cartella)
            f.btnSaveFile.PerformClick()
            Assert.Equal("tenuto", File.ReadAllText(Path.Combine(cartella, "c.txt")))

            ' Full screen and back to column 0, row 1 of the preview layout.
            f.btnFullscreen.PerformClick()
            ' Full screen moves the editor into a separate Form.
            Assert.IsType(Of Form)(editor.Parent)
            Chiama(f, "rtbPreview_KeyDown", editor, New KeyEventArgs(Keys.Escape))
            ' DoEvents runs pending messages before the editor's parent is checked.
            Application.DoEvents()
            Assert.Same(f.tlpPreview, editor.Parent)
            Assert.Equal(New TableLayoutPanelCellPosition(0, 1), f.tlpPreview.GetCellPosition(editor))
        Finally
            Chiudi(f)
        End Try
    End Sub

    <Fact>
    Sub CronologiaNuovaRicercaEdEsci()
        ProfiloPulito()
        Dim f = ApriForm()
        Try
            f.txtPaths.Text = CartellaTemp()
            ' Twelve searches push n1 to n12 and c1 to c12 into the history.
            For i = 1 To 12
                f.txtName.Text = "n" & i
                f.txtContent.Text = "c" & i
                Cerca(f)
            Next
            f.txtName.Text = "n5"
            f.txtContent.Text = "c13"
            Cerca(f)
            ' History is capped at ten. n5 moves to the front instead of repeating, so n1 and n2
            ' drop out; c13 is new, so c1 to c3 drop out.
            Dim nomi = {"n5", "n12", "n11", "n10", "n9", "n8", "n7", "n6", "n4", "n3"}
            Dim contenuti = {"c13", "c12", "c11", "c10", "c9", "c8", "c7", "c6", "c5", "c4"}
            Assert.Equal(nomi, f.txtName.Items.Cast(Of String))
            Assert.Equal(contenuti, f.txtContent.Items.Cast(Of String))
            ' mru.txt holds the two sections in order, each header followed by its entries, with
            ' no blank lines.
            Assert.Equal({"[Names]"}.Concat(nomi).Concat({"[Contents]"}).Concat(contenuti),
                         File.ReadAllLines(Path.Combine(CartellaConfig, "mru.txt")))

            ' New clears both fields and the results list.
            f.mnuFileNew.PerformClick()
            Assert.Equal("", f.txtName.Text)
            Assert.Equal("", f.txtContent.Text)
            Assert.Equal(0, f.lvResults.VirtualListSize)
            ' Exit disposes the form; Chiudi still runs in Finally.
            f.mnuFileExit.PerformClick()
            Assert.True(f.IsDisposed)
        Finally
            Chiudi(f)
        End Try
        ' The next start fills the combos from mru.txt.
        f = ApriForm()
        Try
            Assert.Equal("n5", f.txtName.Items(0))
            Assert.Equal("c13", f.txtContent.Items(0))
        Finally
            Chiudi(f)
        End Try
    End Sub

End Class
