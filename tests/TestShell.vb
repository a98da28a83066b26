Imports System.ComponentModel

''' <summary>What the program asks of the shell: results menu, install, updates, help.</summary>
Public Class TestShell

    ''' <summary>
    ''' Looks up a menu item by the name of its private field.
    ''' </summary>
    Private Shared Function Voce(f As MainForm, nome As String) As ToolStripMenuItem
        Return CType(Campo(f, nome), ToolStripMenuItem)
    End Function

    <Fact>
    Sub MenuDeiRisultatiEDoppioClic()
        ProfiloPulito()
        ' explorer.exe is set up with ProgrammaFinto so that its command lines can be checked
        ' later through Registrato.
        Dim explorer = ProgrammaFinto("explorer.exe")
        Dim cartella = CartellaConFile("a.txt", "alfa", "b.txt", "alfa")
        Dim f = ApriForm()
        Try
            f.txtPaths.Text = cartella
            f.txtContent.Text = "alfa"
            Cerca(f)
            ' Sorting by name makes rows 0 and 1 a.txt and b.txt.
            Chiama(f, "lvResults_ColumnClick", f.lvResults, New ColumnClickEventArgs(0))
            f.lvResults.Items(0).Selected = True
            f.lvResults.Items(1).Selected = True
            ' The opening handler is called directly. With two rows selected, Open is disabled and
            ' the archive item's text shows the count.
            Chiama(f, "CtxResults_Opening", f.lvResults.ContextMenuStrip, New CancelEventArgs())
            Assert.False(Voce(f, "_miOpen").Enabled)
            Assert.Equal("Crea &archivio 7z da 2 file (max compressione)...", Voce(f, "_miArchive7z").Text)

            ' 7z.exe is found after the ";" that ends PATH; "Aprire la cartella?" runs explorer.exe.
            Dim archivio = Path.Combine(CartellaTemp(), "prova.7z")
            Dim visti = ConDialoghi(Sub(v)
                                        Voce(f, "_miArchive7z").PerformClick()
                                        Assert.True(Attendi(Function() v.Count >= 2, 60))
                                    End Sub, Function(fm)
                                                 If fm.Text.StartsWith("Crea archivio 7z") Then Return SalvaCome(archivio)(fm)
                                                 fm.DialogResult = DialogResult.Yes
                                                 Return True
                                             End Function)
            Assert.StartsWith("Archivio creato con successo", visti(1))
            ' Yes to the folder question calls explorer with /select and the archive path.
            Assert.Contains("/select," & archivio, Registrato(explorer, "prova.7z"))
            ' The archive tool lists the new archive through redirected output, and both files
            ' must appear in the listing.
            Dim elenco = Process.Start(New ProcessStartInfo("7zz", "l """ & archivio & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim testo = elenco.StandardOutput.ReadToEnd()
            Assert.Contains("a.txt", testo)
            Assert.Contains("b.txt", testo)

            f.lvResults.SelectedIndices.Clear()
            f.lvResults.Items(0).Selected = True
            Chiama(f, "CtxResults_Opening", f.lvResults.ContextMenuStrip, New CancelEventArgs())
            ' With a single row selected, Open Path calls explorer with /select on that file.
            Voce(f, "_miOpenPath").PerformClick()
            Assert.Contains("/select," & Path.Combine(cartella, "a.txt"), Registrato(explorer, "a.txt"))
            ' Mono has no shell to open documents nor shell32: each action says so.
            visti = ConDialoghi(Sub()
                                    Voce(f, "_miOpen").PerformClick()
                                    Voce(f, "_miProperties").PerformClick()
                                    Chiama(f, "lvResults_DoubleClick", f.lvResults, EventArgs.Empty)
                                End Sub, Rispondi(DialogResult.OK))
            ' Each of the three actions gives one dialog, and the double click acts like Open.
            Assert.Equal(3, visti.Count)
            Assert.StartsWith("Impossibile aprire il file:", visti(0))
            Assert.StartsWith("Impossibile mostrare le proprietà:", visti(1))
            Assert.StartsWith("Impossibile aprire il file:", visti(2))
        Finally
            Chiudi(f)
        End Try
    End Sub

    <Fact>
    Sub InstallazioneMenuContestualeEDisinstallazione()
        ProfiloPulito()
        Dim cmd = ProgrammaFinto("cmd.exe")
        ' The default install folder is deleted first so the installation starts from nothing. The
        ' desktop folder is created to receive the shortcut.
        Dim cartella = DisinstallazioneUtente.PercorsoInstallazionePredefinito()
        If Directory.Exists(cartella) Then Directory.Delete(cartella, True)
        Dim desktop = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
        Directory.CreateDirectory(desktop)
        Dim f = ApriForm()
        Try
            ' Yes answers both prompts; the installation message comes first, then the menu
            ' integration one.
            Dim visti = ConDialoghi(Sub() f.mnuInstallUser.PerformClick(), Rispondi(DialogResult.Yes))
            Assert.StartsWith("Installazione completata.", visti(0))
            Assert.StartsWith("Integrazione completata.", visti(1))
            ' Exactly these five files are copied, compared in ordinal order.
            Assert.Equal({"FastColoredTextBox.dll", "FileFinder.TestRunner.exe", "FileFinder.Tests.dll", "FileFinder.WScriptShell.dll", "FileFinder.exe"},
                         Directory.GetFiles(cartella).Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n, StringComparer.Ordinal))
            Dim installato = Path.Combine(cartella, Path.GetFileName(Application.ExecutablePath))
            ' The shortcut is read as text lines, and one must be a TargetPath pointing at the
            ' installed executable.
            Assert.Contains("TargetPath=" & installato, File.ReadAllLines(Path.Combine(desktop, "FileFinder.lnk")))
            ' The classic menu, in Mono's registry.
            Assert.Equal(installato, IntegrazioneExplorer.LeggiPercorsoExeConfigurato())
            ' After integration the button offers an update, and the setting records the
            ' integration prompt as done.
            Assert.Equal("Menu contestuale: aggiorna...", f.btnMenuContestuale.Text)
            Assert.True(AppSettings.LoadBoolean("PromptIntegrazioneExplorerCompletato", False))
            visti = ConDialoghi(Sub() f.mnuInstallRimuoviMenu.PerformClick(), Rispondi(DialogResult.Yes))
            ' The removal confirmation is the second dialog, after the question; the button text
            ' then reverts.
            Assert.Equal("Menu contestuale rimosso correttamente.", visti(1))
            Assert.False(IntegrazioneExplorer.MenuContestualeInstallato())
            Assert.Equal("Menu contestuale...", f.btnMenuContestuale.Text)

            visti = ConDialoghi(Sub() f.mnuInstallDisinstalla.PerformClick(), Rispondi(DialogResult.Yes))
            Assert.Equal("Disinstallazione pianificata correttamente.", visti.Last())
            ' Uninstalling removes the install folder, the desktop shortcut and the config folder.
            Assert.False(Directory.Exists(cartella))
            Assert.False(File.Exists(Path.Combine(desktop, "FileFinder.lnk")))
            Assert.False(Directory.Exists(CartellaConfig))
        Finally
            Chiudi(f)
        End Try

        Dim altra = CartellaTemp(), errore As String = Nothing
        ' An unrelated temp folder and the install folder's parent are refused, while the install
        ' folder itself is accepted even with a trailing "/".
        Assert.False(DisinstallazioneUtente.PercorsoDisinstallabileSicuro(altra))
        Assert.False(DisinstallazioneUtente.PercorsoDisinstallabileSicuro(Path.GetDirectoryName(cartella)))
        Assert.True(DisinstallazioneUtente.PercorsoDisinstallabileSicuro(cartella & "/"))
        ' A refused path leaves the folder where it was.
        Assert.False(DisinstallazioneUtente.PianificaRimozioneCartella(altra, False, errore))
        Assert.True(Directory.Exists(altra))
        ' From inside the folder the removal is left to a script run after exit.
        Assert.True(DisinstallazioneUtente.PianificaRimozioneCartella(cartella, True, errore))
        ' The script recorded for cmd.exe must set DIR to the folder and remove it with rmdir /s
        ' /q.
        Dim rimozione = Registrato(cmd, "endlocal")
        Assert.Contains("set ""DIR=" & cartella & """", rimozione)
        Assert.Contains("rmdir /s /q ""%DIR%""", rimozione)
    End Sub

    <Fact>
    Sub AggiornamentoDellaCopiaInstallata()
        ProfiloPulito()
        Dim f = ApriForm()
        ' The extracted version is the first token of eight digits, a dot and four digits. Seven
        ' digits before the dot give an empty string.
        Assert.Equal("12345678.1234", Chiama(f, "EstraiVersioneDaTesto", "build 12345678.1234 x 87654321.4321"))
        Assert.Equal("", Chiama(f, "EstraiVersioneDaTesto", "1234567.1234"))
        ' Only a strictly newer remote version counts; an equal or empty one does not.
        Assert.True(CBool(Chiama(f, "VersioneRemotaPiuRecente", "20260423.1341", VersioneApp)))
        Assert.False(CBool(Chiama(f, "VersioneRemotaPiuRecente", VersioneApp, VersioneApp)))
        Assert.False(CBool(Chiama(f, "VersioneRemotaPiuRecente", "", VersioneApp)))

        Dim cmd = ProgrammaFinto("cmd.exe")
        ' A profile folder with an accented name.
        Dim dati = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
        ' XDG_DATA_HOME is redirected to a folder with an accented name, so the default install
        ' path read next lies under it. The old value is restored in Finally.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(CartellaTemp(), "Università"))
        Dim cartella = DisinstallazioneUtente.PercorsoInstallazionePredefinito()
        Directory.CreateDirectory(cartella)
        Dim installato = Path.Combine(cartella, Path.GetFileName(Application.ExecutablePath))
        File.WriteAllText(installato, "vecchio")
        ' One server answers both URLs set below. The downloaded file is later expected to hold
        ' the version text, so the body is the same for either path.
        Dim server = ServerHttp("20991231.2359")
        Dim indirizzo = "http://127.0.0.1:" & CType(server.LocalEndpoint, Net.IPEndPoint).Port
        AppSettings.SaveText("UrlVersioneRemota", indirizzo & "/versione.php")
        AppSettings.SaveText("UrlDownloadEseguibile", indirizzo & "/FileFinder.exe")
        Try
            ' Yes accepts the update, and the action waits for the offer and the confirmation.
            Dim visti = ConDialoghi(Sub(v)
                                        f.mnuHelpCheckUpdates.PerformClick()
                                        Assert.True(Attendi(Function() v.Count >= 2))
                                    End Sub, Rispondi(DialogResult.Yes))
            Assert.StartsWith("È disponibile una nuova versione.", visti(0))
            Assert.Equal("Aggiornamento della copia installata pianificato correttamente.", visti(1))
            ' The replacement script copies the download over the installed copy.
            Dim script = Registrato(cmd, "endlocal")
            Assert.Contains("set ""DST=" & installato & """", script)
            ' SRC is taken from the script with a regex and must point at the downloaded file.
            Dim sorgente = Text.RegularExpressions.Regex.Match(script, "set ""SRC=(.*)""").Groups(1).Value
            Assert.Equal("20991231.2359", File.ReadAllText(sorgente))
        Finally
            server.Stop()
            ' Cleanup stops the server, deletes the accented folder and restores XDG_DATA_HOME
            ' before closing the form.
            Directory.Delete(cartella, True)
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", dati)
            Chiudi(f)
        End Try
    End Sub

    <Fact>
    Sub AiutoLicenzeEInformazioni()
        ProfiloPulito()
        Dim f = ApriForm()
        Dim licenze As New List(Of String)
        ' Collects the text of each licences form and closes it with its own button; any other
        ' form gets OK. In the one-line If, both the assignment and the Return run only when the
        ' form is not a FormLicenze.
        Dim leggiLicenze = Function(fm As Form)
                               Dim fl = TryCast(fm, FormLicenze)
                               If fl Is Nothing Then fm.DialogResult = DialogResult.OK : Return True
                               licenze.Add(fl.rtbDocumento.Text)
                               fl.btnChiudi.PerformClick()
                               Return True
                           End Function
        Try
            Dim visti = ConDialoghi(Sub()
                                        f.mnuHelpLicenze.PerformClick()
                                        f.mnuHelpSite.PerformClick()
                                        f.mnuHelpAbout.PerformClick()
                                    End Sub, leggiLicenze)
            Assert.Contains("FastColoredTextBox", licenze.Single())
            ' The licences form takes the first of the three texts. The site link fails without a
            ' shell, and the About text starts with the program name and version.
            Assert.StartsWith("Impossibile aprire il link:", visti(1))
            Assert.StartsWith("FileFinder 20260423.1340", visti(2))
        Finally
            Chiudi(f)
        End Try
        ' The agreement's own button opens the same licences.
        Using eula As New FormEula("accordo", "testo delle licenze")
            eula.Show()
            ConDialoghi(Sub() eula.btnLicenze.PerformClick(), leggiLicenze)
            ' The licences form shows the text given to the agreement, not the program's own
            ' licences.
            Assert.Equal("testo delle licenze", licenze.Last())
        End Using
    End Sub

End Class
