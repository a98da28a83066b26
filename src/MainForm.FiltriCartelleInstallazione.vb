' Turns the size-filter and folder-list inputs into values the search can use, and runs the
' Explorer context-menu, per-user install, uninstall and self-update flows. Size text is parsed
' into a byte count. Folder entries are split, normalized and de-duplicated, and browse, drag-drop
' and manual typing all end in one semicolon-separated text box. The install, onboarding and
' context-menu handlers share two AppSettings keys: one records the installed executable path, the
' other stops the first-run prompt from appearing again. The menu is configured in the modern
' Windows 11 form when supported, falling back to the classic form, and removal always attempts
' both.
Imports System.IO

Partial Public Class MainForm

    'Chiave di memoria usata per non riproporre il prompt di integrazione Explorer dopo la prima risposta.
    Private Const ChiavePromptIntegrazioneCompletato As String = "PromptIntegrazioneExplorerCompletato"
    'Chiave della cache che tiene traccia dell'ultimo percorso EXE installato.
    Private Const ChiavePercorsoExeInstallato As String = "PercorsoExeInstallato"

    ' ===========================================================================
    '  CONFIGURAZIONE - Configurazione ricerca
    ' ===========================================================================

#Region "Configurazione - Configurazione ricerca"

    ' -- Dimensione --------------------------------------------------------------

    Private Sub chkSizeFrom_CheckedChanged(sender As Object, e As EventArgs) Handles chkSizeFrom.CheckedChanged
        ' Checking or unchecking the box switches the value box and its unit list together, so a
        ' disabled bound shows no editable value; the upper bound below works the same way.
        txtSizeFrom.Enabled = chkSizeFrom.Checked
        cmbSizeFromUnit.Enabled = chkSizeFrom.Checked
    End Sub

    Private Sub chkSizeTo_CheckedChanged(sender As Object, e As EventArgs) Handles chkSizeTo.CheckedChanged
        txtSizeTo.Enabled = chkSizeTo.Checked
        cmbSizeToUnit.Enabled = chkSizeTo.Checked
    End Sub

    ''' <summary>
    ''' Shared by both size boxes: only control keys such as Backspace, digits and either decimal
    ''' mark get through, and setting Handled drops every other typed character before it reaches
    ''' the box.
    ''' </summary>
    Private Sub txtSize_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtSizeFrom.KeyPress, txtSizeTo.KeyPress
        Dim c As Char = e.KeyChar
        If Char.IsControl(c) Then Return   ' Backspace, ecc.
        If Char.IsDigit(c) Then Return
        If c = "."c OrElse c = ","c Then Return
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Returns the size in bytes, or Nothing for blank, unparsable or negative text, which lets
    ''' callers treat the bound as absent; an unrecognized or Nothing unit leaves the multiplier at
    ''' 1, so the number is taken as bytes.
    ''' </summary>
    Private Shared Function ParseSize(text As String, unit As String) As Long?
        If String.IsNullOrWhiteSpace(text) Then Return Nothing
        ' Prova prima con la cultura locale, poi con quella invariante
        Dim v As Double
        ' The current culture is tried first, then invariant with "," read as ".", so both "1,5"
        ' and "1.5" are accepted. NumberStyles.Float takes no group separator, which would
        ' otherwise be skipped and make "1.5" read as 15 where "." groups digits.
        If Not Double.TryParse(text, Globalization.NumberStyles.Float,
                               Globalization.CultureInfo.CurrentCulture, v) Then
            If Not Double.TryParse(text.Replace(","c, "."c), Globalization.NumberStyles.Float,
                                   Globalization.CultureInfo.InvariantCulture, v) Then
                Return Nothing
            End If
        End If
        ' Negative values are rejected here rather than by the keypress filter, which has no minus
        ' sign.
        If v < 0 Then Return Nothing
        Dim mult As Long = 1
        ' Units are binary, so "1,5" with "MB" gives 1.5 × 1048576 = 1572864 bytes; matching is
        ' case-insensitive, so "mb" works too.
        Select Case If(unit, "").ToUpperInvariant()
            Case "KB" : mult = 1024L
            Case "MB" : mult = 1024L * 1024
            Case "GB" : mult = 1024L * 1024 * 1024
        End Select
        ' CLng rounds fractional bytes to the nearest whole, so 0.3 KB = 307.2 becomes 307.
        Return CLng(v * mult)
    End Function

#End Region

    ' ===========================================================================
    '  CERCA - Cartelle da cercare
    ' ===========================================================================

#Region "Cerca - Cartelle"

    ''' <summary>
    ''' Gives the canonical absolute form of one folder entry, or Nothing when it is blank or
    ''' Path.GetFullPath rejects it; callers skip Nothing entries.
    ''' </summary>
    Private Shared Function NormalizePath(p As String) As String
        If String.IsNullOrWhiteSpace(p) Then Return Nothing
        ' Quotes are stripped so pasted entries such as "C:\My Folder" with quotes still resolve.
        Dim percorso As String = p.Trim().Trim(""""c)
        Try
            ' A bare drive such as "C:" would otherwise resolve to the current directory on that
            ' drive; adding the separator makes it the drive root "C:\".
            If percorso.Length = 2 AndAlso percorso(1) = ":"c Then percorso &= Path.DirectorySeparatorChar
            percorso = Path.GetFullPath(percorso)
        Catch
            Return Nothing
        End Try
        ' Trailing separators are removed so "C:\Temp\" and "C:\Temp" compare equal, while roots
        ' of three characters or fewer such as "C:\" keep theirs.
        If percorso.Length > 3 Then percorso = percorso.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Return percorso
    End Function

    ''' <summary>
    ''' Splits on semicolons and line breaks, so a list typed one folder per line works, and keeps
    ''' only the first of any entries that are equal after normalization, ignoring case, in their
    ''' original order.
    ''' </summary>
    Private Shared Function ParsePaths(text As String) As List(Of String)
        Dim result As New List(Of String)
        If String.IsNullOrWhiteSpace(text) Then Return result
        ' RemoveEmptyEntries drops the blanks left by a trailing ";" or by CR+LF pairs.
        Dim tokens = text.Split(New Char() {";"c, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        For Each tok In tokens
            Dim norm = NormalizePath(tok)
            If norm Is Nothing Then Continue For
            If result.Any(Function(x) x.Equals(norm, StringComparison.OrdinalIgnoreCase)) Then Continue For
            result.Add(norm)
        Next
        Return result
    End Function

    Private Sub btnAddPath_Click(sender As Object, e As EventArgs) Handles btnAddPath.Click
        If folderBrowser.ShowDialog(Me) = DialogResult.OK Then
            AddPath(folderBrowser.SelectedPath)
        End If
    End Sub

    Private Sub btnClearPaths_Click(sender As Object, e As EventArgs) Handles btnClearPaths.Click
        txtPaths.Clear()
    End Sub

    Private Sub txtPaths_DragEnter(sender As Object, e As DragEventArgs) Handles txtPaths.DragEnter
        If e.Data IsNot Nothing AndAlso e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub

    ''' <summary>
    ''' A dropped folder is added as-is and a dropped file adds its containing folder; dropped items
    ''' that exist as neither are ignored.
    ''' </summary>
    Private Sub txtPaths_DragDrop(sender As Object, e As DragEventArgs) Handles txtPaths.DragDrop
        If e.Data Is Nothing Then Return
        Dim files = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        If files Is Nothing Then Return
        For Each f In files
            If Directory.Exists(f) Then
                AddPath(f)
            ElseIf File.Exists(f) Then
                AddPath(Path.GetDirectoryName(f))
            End If
        Next
    End Sub

    ''' <summary>
    ''' The box is parsed again before adding, so this also normalizes and de-duplicates entries
    ''' typed by hand and rewrites line-separated text as one ";"-joined line.
    ''' </summary>
    Private Sub AddPath(p As String)
        Dim norm = NormalizePath(p)
        If norm Is Nothing Then Return
        Dim current = ParsePaths(txtPaths.Text)
        If current.Any(Function(x) x.Equals(norm, StringComparison.OrdinalIgnoreCase)) Then Return
        current.Add(norm)
        txtPaths.Text = String.Join(";", current)
    End Sub

#End Region

    ' ===========================================================================
    '  SISTEMA - Integrazione Esplora risorse e ciclo di vita applicazione
    ' ===========================================================================

#Region "Sistema - Integrazione Esplora risorse"

    ''' <summary>
    ''' The menu item and the button share one flow, so both offer the same install-or-reuse choice.
    ''' </summary>
    Private Sub btnMenuContestuale_Click(sender As Object, e As EventArgs) Handles mnuInstallMenuContestuale.Click, btnMenuContestuale.Click
        ConfiguraMenuContestualeDaPulsante()
    End Sub

    Private Sub mnuInstallUser_Click(sender As Object, e As EventArgs) Handles mnuInstallUser.Click, btnInstallUser.Click
        Dim exeInstallato As String = Nothing
        If Not ProvaInstallazioneUtente(exeInstallato, "Menu installa utente") Then Return

        ' The installed path is cached only when it differs from the running executable, so a
        ' later run from another copy can still point the context menu at the installed one.
        If Not String.Equals(exeInstallato, Application.ExecutablePath, StringComparison.OrdinalIgnoreCase) Then
            AppSettings.SaveText(ChiavePercorsoExeInstallato, exeInstallato)
        End If

        Dim risposta = MessageBox.Show(Me,
            "Installazione completata." & vbCrLf & vbCrLf &
            "Vuoi configurare ora anche il menu contestuale?",
            "FileFinder",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question)

        ' The first-run prompt key is set only when configuration succeeds, so a failed or
        ' declined attempt leaves the onboarding prompt active.
        If risposta = DialogResult.Yes Then
            If ConfiguraMenuContestualePreferita(exeInstallato) Then
                AppSettings.SaveBoolean(ChiavePromptIntegrazioneCompletato, True)
            End If
        End If
    End Sub

    Private Sub mnuInstallRimuoviMenu_Click(sender As Object, e As EventArgs) Handles mnuInstallRimuoviMenu.Click
        Dim risposta = MessageBox.Show(Me,
            "Vuoi rimuovere la voce ""Cerca con File Finder"" dal menu contestuale?" & vbCrLf & vbCrLf &
            "Verrà rimossa sia la configurazione classica che quella moderna Windows 11.",
            "FileFinder - Rimuovi menu contestuale",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question)

        If risposta <> DialogResult.Yes Then Return

        ' Classic and Windows 11 entries are both removed; errore gathers one line per part that
        ' failed.
        Dim errore As String = Nothing
        If RimuoviMenuContestualeCompleto(errore) Then
            lblStatusMain.Text = "Menu contestuale rimosso"
            MessageBox.Show(Me,
                "Menu contestuale rimosso correttamente.",
                "FileFinder",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
        Else
            Log.Write("Rimozione menu contestuale: " & errore)
            MessageBox.Show(Me,
                "Rimozione menu contestuale non completata:" & vbCrLf & errore,
                "FileFinder",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Runs the steps in a fixed order: context menu, shortcuts, settings, then the install folder,
    ''' with the folder removal scheduled rather than done in place.
    ''' </summary>
    Private Sub mnuInstallDisinstalla_Click(sender As Object, e As EventArgs) Handles mnuInstallDisinstalla.Click
        Dim risposta = MessageBox.Show(Me,
            "Vuoi disinstallare FileFinder per l'utente corrente?" & vbCrLf & vbCrLf &
            "Operazioni previste:" & vbCrLf &
            " - rimozione menu contestuale" & vbCrLf &
            " - rimozione collegamenti Desktop/Start" & vbCrLf &
            " - rimozione cartella %LocalAppData%\Programs\FileFinder",
            "FileFinder - Disinstallazione",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Warning)

        If risposta <> DialogResult.Yes Then Return

        Dim avvisi As New List(Of String)

        Dim erroreMenu As String = Nothing
        ' A menu-removal failure is only recorded as a warning and does not stop the remaining
        ' steps.
        If Not RimuoviMenuContestualeCompleto(erroreMenu) Then
            If Not String.IsNullOrWhiteSpace(erroreMenu) Then avvisi.Add("Menu contestuale: " & erroreMenu)
        End If

        DisinstallazioneUtente.RimuoviCollegamentiUtente()
        DisinstallazioneUtente.RimuoviConfigurazioniUtente()

        ' An empty result covers a missing folder as well as one refused by the checks in
        ' TrovaCartellaInstallazioneUtente; both end the uninstall here as completed.
        Dim cartella = TrovaCartellaInstallazioneUtente()
        If String.IsNullOrWhiteSpace(cartella) Then
            lblStatusMain.Text = "Disinstallazione completata (nessuna cartella installata trovata)"
            If avvisi.Count = 0 Then
                MessageBox.Show(Me,
                    "Disinstallazione completata." & vbCrLf &
                    "Non è stata trovata alcuna cartella installata da rimuovere.",
                    "FileFinder",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)
            Else
                MessageBox.Show(Me,
                    "Disinstallazione completata con avvisi:" & vbCrLf &
                    String.Join(vbCrLf, avvisi),
                    "FileFinder",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning)
            End If
            Return
        End If

        ' Checked before scheduling so the scheduler knows whether the running executable sits in
        ' the folder being removed.
        Dim eseguibileCorrenteDentro = EseguibileCorrenteInCartella(cartella)
        Dim errore As String = Nothing
        If Not DisinstallazioneUtente.PianificaRimozioneCartella(cartella, eseguibileCorrenteDentro, errore) Then
            Log.Write("DisinstallazioneUtente.PianificaRimozioneCartella: " & errore)
            MessageBox.Show(Me,
                "Impossibile completare la disinstallazione:" & vbCrLf & errore,
                "FileFinder",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)
            Return
        End If

        lblStatusMain.Text = "Disinstallazione pianificata"

        ' When the running copy lives in the folder, the application exits right after the message
        ' so its files can be removed.
        If eseguibileCorrenteDentro Then
            MessageBox.Show(Me,
                "Disinstallazione avviata." & vbCrLf &
                "L'applicazione verrà chiusa per completare la rimozione.",
                "FileFinder",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
            Application.Exit()
            Return
        End If

        If avvisi.Count = 0 Then
            MessageBox.Show(Me,
                "Disinstallazione pianificata correttamente.",
                "FileFinder",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
        Else
            MessageBox.Show(Me,
                "Disinstallazione pianificata con avvisi:" & vbCrLf &
                String.Join(vbCrLf, avvisi),
                "FileFinder",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Runs only for a copy started from the per-user installation, and only until the prompt key
    ''' is set.
    ''' </summary>
    Private Sub GestisciOnboardingIntegrazioneExplorer()
        If Not EsecuzioneDaInstallazioneUtente() Then Return
        If AppSettings.LoadBoolean(ChiavePromptIntegrazioneCompletato, False) Then Return

        ' Prima scelta: integrazione contestuale sì/no/dopo.
        Dim rispostaMenu = MessageBox.Show(Me,
            "Vuoi aggiungere ""Cerca con File Finder"" al menu contestuale di Esplora risorse?" & vbCrLf & vbCrLf &
            "Sì = configura adesso" & vbCrLf &
            "No = non chiedermelo più" & vbCrLf &
            "Annulla = chiedimelo più tardi",
            "FileFinder - Configurazione iniziale",
            MessageBoxButtons.YesNoCancel,
            MessageBoxIcon.Question)

        ' Cancel leaves the key unset, so the question comes back on a later run; No sets it for
        ' good.
        If rispostaMenu = DialogResult.Cancel Then Return
        If rispostaMenu = DialogResult.No Then
            AppSettings.SaveBoolean(ChiavePromptIntegrazioneCompletato, True)
            Return
        End If

        ' Route positiva: chiediamo anche l'installazione per utente corrente nello stesso flusso.
        Dim exePerMenu = PercorsoExePreferitoPerMenuContestuale()

        ' If the user declines installation, the menu is pointed at the cached installed path or,
        ' when that is missing, at the running executable.
        Dim rispostaInstall = MessageBox.Show(Me,
            "Vuoi installare FileFinder per il solo utente corrente?" & vbCrLf & vbCrLf &
            "Verranno creati:" & vbCrLf &
            " - cartella in %LocalAppData%\Programs\FileFinder" & vbCrLf &
            " - collegamento Desktop" & vbCrLf &
            " - collegamento nel menu Start",
            "FileFinder - Installazione utente",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question)

        If rispostaInstall = DialogResult.Yes Then
            Dim exeInstallato As String = Nothing
            ' Returning here when installation fails and the user refuses the fallback also leaves
            ' the key unset, so onboarding asks again later.
            If Not ProvaInstallazioneUtente(exeInstallato, "Onboarding") Then Return
            exePerMenu = exeInstallato
            If Not String.Equals(exePerMenu, Application.ExecutablePath, StringComparison.OrdinalIgnoreCase) Then
                AppSettings.SaveText(ChiavePercorsoExeInstallato, exePerMenu)
            End If
        End If

        If ConfiguraMenuContestualePreferita(exePerMenu) Then
            AppSettings.SaveBoolean(ChiavePromptIntegrazioneCompletato, True)
        End If
    End Sub

    ''' <summary>
    ''' Returns the first run of eight digits, a dot and four digits found in the text, for example
    ''' "12345678.0042" from "v 12345678.0042 x", or an empty string when there is none.
    ''' </summary>
    Private Function EstraiVersioneDaTesto(testo As String) As String
        If String.IsNullOrWhiteSpace(testo) Then Return ""
        Dim m = System.Text.RegularExpressions.Regex.Match(testo, "(\d{8}\.\d{4})")
        If Not m.Success Then Return ""
        Return m.Groups(1).Value.Trim()
    End Function

    ''' <summary>
    ''' Compares two version strings by dropping their dots and reading the digits as one Long:
    ''' "12345678.0042" becomes 123456780042. Either string failing to parse yields False, meaning
    ''' no update. Strings in the eight-dot-four form from EstraiVersioneDaTesto have equal length
    ''' once joined, so numeric order follows the parts in order.
    ''' </summary>
    Private Function VersioneRemotaPiuRecente(versioneRemota As String, versioneLocale As String) As Boolean
        Dim remota As Long
        If Not Long.TryParse(versioneRemota.Replace(".", ""), remota) Then Return False
        Dim locale As Long
        If Not Long.TryParse(versioneLocale.Replace(".", ""), locale) Then Return False
        Return remota > locale
    End Function

    ''' <summary>
    ''' Replaces an executable that may still be locked by handing the copy to a detached cmd
    ''' script. True means only that the script started, not that the copy succeeded.
    ''' </summary>
    Private Function PianificaSostituzioneEseguibile(percorsoSorgente As String,
                                                     percorsoDestinazione As String,
                                                     riavviaDest As Boolean,
                                                     ByRef errore As String) As Boolean
        errore = ""
        Try
            If String.IsNullOrWhiteSpace(percorsoSorgente) OrElse Not File.Exists(percorsoSorgente) Then
                errore = "File sorgente aggiornamento non valido."
                Return False
            End If
            If String.IsNullOrWhiteSpace(percorsoDestinazione) Then
                errore = "Percorso destinazione non valido."
                Return False
            End If

            ' A GUID in the file name keeps concurrent or leftover scripts in the temp folder from
            ' clashing.
            Dim batPath = Path.Combine(Path.GetTempPath(), "ff_update_" & Guid.NewGuid().ToString("N") & ".bat")
            Dim b As New System.Text.StringBuilder()
            b.AppendLine("@echo off")
            ' cmd reads the lines after chcp 65001 as UTF-8, so the paths keep any character.
            b.AppendLine("chcp 65001 >nul")
            b.AppendLine("setlocal")
            ' Inside the batch file a literal % must be doubled or cmd would expand it as a
            ' variable; quotes are doubled before the value goes inside the quoted set
            ' "NAME=value" form.
            b.AppendLine("set ""SRC=" & percorsoSorgente.Replace("""", """""").Replace("%", "%%") & """")
            b.AppendLine("set ""DST=" & percorsoDestinazione.Replace("""", """""").Replace("%", "%%") & """")
            ' Up to 40 copy attempts, each failure followed by ping -n 2, which waits about one
            ' second, give the destination roughly 40 seconds to become unlocked, for example
            ' while the running program exits.
            b.AppendLine("for /L %%i in (1,1,40) do (")
            b.AppendLine("  copy /y ""%SRC%"" ""%DST%"" >nul 2>&1")
            b.AppendLine("  if not errorlevel 1 goto :ok")
            b.AppendLine("  ping 127.0.0.1 -n 2 >nul")
            b.AppendLine(")")
            b.AppendLine("goto :cleanup")
            b.AppendLine(":ok")
            If riavviaDest Then
                ' The empty "" is the window title for start; without it the quoted destination
                ' path would be taken as the title and nothing would launch.
                b.AppendLine("start """" ""%DST%""")
            End If
            ' Reached after success or after all 40 attempts fail; in both cases the source file
            ' is deleted, so a failed copy leaves no update file to retry with.
            b.AppendLine(":cleanup")
            b.AppendLine("del ""%SRC%"" >nul 2>&1")
            ' %~f0 is the script's own full path, so the script deletes itself as its last step.
            b.AppendLine("del ""%~f0"" >nul 2>&1")
            b.AppendLine("endlocal")
            ' The script is written as UTF-8 without BOM, so the "@echo off" line stays plain.
            File.WriteAllText(batPath, b.ToString(), New System.Text.UTF8Encoding(False))

            ' The batch path is quoted for cmd /c, so temp paths containing spaces still run.
            Dim args = "/c """ & batPath.Replace("""", """""") & """"
            Dim psi As New ProcessStartInfo("cmd.exe", args) With {
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .WindowStyle = ProcessWindowStyle.Hidden,
                .WorkingDirectory = Path.GetDirectoryName(batPath)
            }
            Dim proc = Process.Start(psi)
            If proc Is Nothing Then
                errore = "Impossibile avviare lo script di aggiornamento."
                Return False
            End If
            Return True
        Catch ex As Exception
            errore = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Yes installs per user first and targets the installed copy. No keeps the preferred path from
    ''' PercorsoExePreferitoPerMenuContestuale, which may be the cached install rather than this
    ''' copy.
    ''' </summary>
    Private Sub ConfiguraMenuContestualeDaPulsante()
        Dim risposta = MessageBox.Show(Me,
            "Come vuoi configurare il menu contestuale?" & vbCrLf & vbCrLf &
            "Sì = installa per utente corrente e aggiorna il menu" & vbCrLf &
            "No = aggiorna il menu usando questa copia dell'app" & vbCrLf &
            "Annulla = non fare nulla",
            "FileFinder - Menu contestuale",
            MessageBoxButtons.YesNoCancel,
            MessageBoxIcon.Question)

        If risposta = DialogResult.Cancel Then Return

        Dim exePerMenu = PercorsoExePreferitoPerMenuContestuale()

        If risposta = DialogResult.Yes Then
            Dim exeInstallato As String = Nothing
            If Not ProvaInstallazioneUtente(exeInstallato, "Pulsante menu contestuale") Then Return
            exePerMenu = exeInstallato
            If Not String.Equals(exePerMenu, Application.ExecutablePath, StringComparison.OrdinalIgnoreCase) Then
                AppSettings.SaveText(ChiavePercorsoExeInstallato, exePerMenu)
            End If
        End If

        If ConfiguraMenuContestualePreferita(exePerMenu) Then
            AppSettings.SaveBoolean(ChiavePromptIntegrazioneCompletato, True)
        End If
    End Sub

    ''' <summary>
    ''' Returns True on success, or on failure when the user agrees to continue, in which case
    ''' exeInstallato is reset to the running executable so the caller never uses a path from the
    ''' failed attempt. False only when installation fails and the user declines. contestoLog
    ''' prefixes the log line to tell the calling flow.
    ''' </summary>
    Private Function ProvaInstallazioneUtente(ByRef exeInstallato As String, contestoLog As String) As Boolean
        exeInstallato = Application.ExecutablePath

        Dim errore As String = Nothing
        Dim installato = InstallazioneUtente.InstallaPerUtenteCorrente(exeInstallato, errore)

        If installato Then
            lblStatusMain.Text = "Installazione utente completata: " & exeInstallato
            Return True
        End If

        Log.Write($"{contestoLog}: installazione utente fallita: {errore}")
        Dim risposta = MessageBox.Show(Me,
            "Installazione utente non riuscita:" & vbCrLf & errore & vbCrLf & vbCrLf &
            "Vuoi continuare usando la copia corrente senza installazione?",
            "FileFinder",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Warning)

        If risposta = DialogResult.Yes Then
            exeInstallato = Application.ExecutablePath
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Prefers the cached installed path when it still resolves and exists, otherwise the running
    ''' executable, so a deleted or moved install never ends up in the menu.
    ''' </summary>
    Private Function PercorsoExePreferitoPerMenuContestuale() As String
        Dim salvato = AppSettings.LoadText(ChiavePercorsoExeInstallato, "")
        If Not String.IsNullOrWhiteSpace(salvato) Then
            Try
                Dim full = Path.GetFullPath(salvato)
                If File.Exists(full) Then Return full
            Catch
                ' Ignora percorso salvato non valido e usa il percorso corrente.
            End Try
        End If
        Return Application.ExecutablePath
    End Function

    ''' <summary>
    ''' Registers the classic menu and shows the result itself; the Boolean lets callers decide
    ''' whether to mark onboarding as done.
    ''' </summary>
    Private Function RegistraMenuContestualeConMessaggi(percorsoExe As String) As Boolean
        Dim errore As String = Nothing
        If IntegrazioneExplorer.RegistraMenuContestuale(percorsoExe, errore) Then
            lblStatusMain.Text = "Menu contestuale aggiornato"
            AggiornaStatoPulsanteMenuContestuale()
            MessageBox.Show(Me,
                        "Integrazione completata." & vbCrLf & vbCrLf &
                        "Voce disponibile: ""Cerca con File Finder"" (cartelle, background cartella e drive)." & vbCrLf &
                        "Se non la vedi subito, riapri Esplora risorse.",
                        "FileFinder",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information)
            Return True
        End If
        Log.Write($"RegistraMenuContestuale: errore={errore}")
        MessageBox.Show(Me,
                    "Impossibile aggiornare il menu contestuale:" & vbCrLf & errore,
                    "FileFinder",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error)
        Return False
    End Function

    ''' <summary>
    ''' On systems where the Windows 11 menu is supported, the modern form is tried first and the
    ''' classic form is used only if the user accepts the fallback. Other systems go straight to the
    ''' classic form.
    ''' </summary>
    Private Function ConfiguraMenuContestualePreferita(percorsoExe As String) As Boolean
        If IntegrazioneMenuModernoWin11.SistemaSupportato() Then
            Dim errore As String = Nothing
            If IntegrazioneMenuModernoWin11.InstallaMenuModerno(percorsoExe, errore) Then
                lblStatusMain.Text = "Menu moderno Windows 11 installato"
                AggiornaStatoPulsanteMenuContestuale()
                MessageBox.Show(Me,
                        "Integrazione Windows 11 completata." & vbCrLf & vbCrLf &
                        "La voce ""Cerca con File Finder"" è ora registrata nel menu moderno.",
                        "FileFinder",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information)
                Return True
            End If

            Log.Write("ConfiguraMenuContestualePreferita: installazione moderna fallita: " & errore)
            Dim risposta = MessageBox.Show(Me,
                        "Installazione menu moderno non riuscita:" & vbCrLf & errore & vbCrLf & vbCrLf &
                        "Vuoi attivare la modalità classica (compatibilità)?",
                        "FileFinder",
                        MessageBoxButtons.YesNo,
                        MessageBoxIcon.Warning)
            If risposta <> DialogResult.Yes Then Return False
        End If

        Return RegistraMenuContestualeConMessaggi(percorsoExe)
    End Function

    ''' <summary>
    ''' Attempts both removals independently, so a classic failure does not skip the modern one. The
    ''' button state is refreshed whatever the outcome, and errore joins one line per failing part.
    ''' </summary>
    Private Function RimuoviMenuContestualeCompleto(ByRef errore As String) As Boolean
        errore = ""
        Dim problemi As New List(Of String)

        Dim errClassico As String = Nothing
        If Not IntegrazioneExplorer.RimuoviMenuContestuale(errClassico) Then
            problemi.Add("Modalità classica: " & errClassico)
        End If

        If IntegrazioneMenuModernoWin11.SistemaSupportato() Then
            Dim errModerno As String = Nothing
            If Not IntegrazioneMenuModernoWin11.RimuoviMenuModerno(errModerno) Then
                problemi.Add("Modalità moderna Windows 11: " & errModerno)
            End If
        End If

        AggiornaStatoPulsanteMenuContestuale()

        If problemi.Count = 0 Then Return True

        errore = String.Join(vbCrLf, problemi)
        Return False
    End Function

    ''' <summary>
    ''' Returns the full path of the default per-user install folder, or an empty string when the
    ''' path is empty or invalid, the folder does not exist, or PercorsoDisinstallabileSicuro
    ''' refuses it, which keeps removal limited to that folder.
    ''' </summary>
    Private Function TrovaCartellaInstallazioneUtente() As String
        Dim percorso = DisinstallazioneUtente.PercorsoInstallazionePredefinito()
        If String.IsNullOrWhiteSpace(percorso) Then Return ""

        Dim full As String = Nothing
        Try
            full = Path.GetFullPath(percorso)
        Catch
            Return ""
        End Try

        If Not Directory.Exists(full) Then Return ""

        If Not DisinstallazioneUtente.PercorsoDisinstallabileSicuro(full) Then
            Return ""
        End If

        Return full
    End Function

    ''' <summary>
    ''' Compares only the executable's own directory with the folder, after trimming trailing
    ''' separators and ignoring case. An executable in "X\bin" therefore does not count as inside
    ''' "X".
    ''' </summary>
    Private Function EseguibileCorrenteInCartella(cartella As String) As Boolean
        If String.IsNullOrWhiteSpace(cartella) Then Return False
        Try
            Dim exePath = Path.GetFullPath(Application.ExecutablePath)
            Dim exeDir = Path.GetDirectoryName(exePath)
            Dim cartellaFull = Path.GetFullPath(cartella)
            Return String.Equals((If(exeDir, "")).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar),
                                 cartellaFull.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar),
                                 StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The label depends only on whether the classic registration is present. Tag holds the
    ''' executable path that registration points to, or Nothing when there is none.
    ''' </summary>
    Private Sub AggiornaStatoPulsanteMenuContestuale()
        Dim testoDefault = If(IntegrazioneMenuModernoWin11.SistemaSupportato(), "Menu contestuale Win11...", "Menu contestuale...")
        If IntegrazioneExplorer.MenuContestualeInstallato() Then
            btnMenuContestuale.Text = "Menu contestuale: aggiorna..."
            Dim percorsoExe = IntegrazioneExplorer.LeggiPercorsoExeConfigurato()
            If Not String.IsNullOrWhiteSpace(percorsoExe) Then
                btnMenuContestuale.Tag = percorsoExe
            Else
                btnMenuContestuale.Tag = Nothing
            End If
        Else
            btnMenuContestuale.Text = testoDefault
            btnMenuContestuale.Tag = Nothing
        End If
    End Sub

#End Region

    ' ===========================================================================
    '  CERCA - Gestione pulsanti - Gestione automatismo per pulsante Cerca e Interrompi
    ' ===========================================================================

#Region "Cerca - Gestione pulsanti"

    Private Sub btnSearch_Click(sender As Object, e As EventArgs) Handles mnuActionSearch.Click, btnSearch.Click
        StartSearch()
    End Sub

    Private Sub btnStop_Click(sender As Object, e As EventArgs) Handles mnuActionStop.Click, btnStop.Click
        ' _cts is Nothing when no cancellation source exists, so Stop does nothing then; otherwise
        ' it requests cancellation through that source.
        If _cts IsNot Nothing Then _cts.Cancel()
    End Sub

#End Region

End Class
