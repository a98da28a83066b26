Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class MainForm

#Region "Menu contestuale risultati"

    ''' <summary>
    ''' Builds the results context menu and attaches it to the results list. The early return makes
    ''' repeated calls harmless, so items and handlers are never added twice.
    ''' </summary>
    Private Sub CreateResultsContextMenu()
        If _ctxResults IsNot Nothing Then Return

        _ctxResults = New ContextMenuStrip()
        _miOpen = New ToolStripMenuItem("&Apri")
        _miOpenPath = New ToolStripMenuItem("Apri &percorso in Esplora risorse")
        _miProperties = New ToolStripMenuItem("P&roprietà")
        Dim miSep As New ToolStripSeparator()
        _miArchive7z = New ToolStripMenuItem("Crea &archivio 7z (max compressione)...")

        ' The separator splits the single-file actions from the archive action.
        _ctxResults.Items.AddRange({_miOpen, _miOpenPath, _miProperties, miSep, _miArchive7z})

        AddHandler _miOpen.Click, AddressOf MiOpen_Click
        AddHandler _miOpenPath.Click, AddressOf MiOpenPath_Click
        AddHandler _miProperties.Click, AddressOf MiProperties_Click
        AddHandler _miArchive7z.Click, AddressOf MiArchive7z_Click
        ' Opening is hooked so item states and the archive label follow the current selection each
        ' time the menu is about to appear.
        AddHandler _ctxResults.Opening, AddressOf CtxResults_Opening

        lvResults.ContextMenuStrip = _ctxResults
    End Sub

    Private Sub CtxResults_Opening(sender As Object, e As CancelEventArgs)
        Dim nSel = lvResults.SelectedIndices.Count
        ' With no selected row the menu is cancelled and does not appear at all.
        If nSel = 0 Then
            e.Cancel = True
            Return
        End If

        ' Open, open path and properties act on one file, so they are enabled only with exactly
        ' one row selected. Archiving accepts any count. With three rows selected, the archive
        ' label becomes "Crea &archivio 7z da 3 file (max compressione)...".
        _miOpen.Enabled = (nSel = 1)
        _miOpenPath.Enabled = (nSel = 1)
        _miProperties.Enabled = (nSel = 1)
        _miArchive7z.Enabled = (nSel >= 1)
        _miArchive7z.Text = If(nSel >= 2,
            $"Crea &archivio 7z da {nSel} file (max compressione)...",
            "Crea &archivio 7z (max compressione)...")
    End Sub

    ''' <summary>
    ''' Maps selected list indices to result objects under _resultsLock, the same lock taken by the
    ''' draining and sorting code that change _results. Indices outside the list are skipped because
    ''' VirtualListSize can briefly differ from _results.Count, so the returned list may be shorter
    ''' than the selection.
    ''' </summary>
    Private Function GetSelectedResults() As List(Of SearchResult)
        Dim result As New List(Of SearchResult)()
        SyncLock _resultsLock
            For Each idx As Integer In lvResults.SelectedIndices
                If idx >= 0 AndAlso idx < _results.Count Then
                    result.Add(_results(idx))
                End If
            Next
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' UseShellExecute lets the shell pick the file's associated program. The count is checked
    ''' again because GetSelectedResults can drop out-of-range indices.
    ''' </summary>
    Private Sub MiOpen_Click(sender As Object, e As EventArgs)
        Dim sel = GetSelectedResults()
        If sel.Count <> 1 Then Return
        Try
            Process.Start(New ProcessStartInfo(sel(0).FilePath) With {.UseShellExecute = True})
        Catch ex As Exception
            Log.WriteException("MiOpen_Click", ex)
            MessageBox.Show(Me, "Impossibile aprire il file:" & vbCrLf & ex.Message,
                            "FileFinder", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub MiOpenPath_Click(sender As Object, e As EventArgs)
        Dim sel = GetSelectedResults()
        If sel.Count <> 1 Then Return
        Try
            ' The /select switch opens the containing folder with the file highlighted. The path
            ' is quoted so spaces inside it do not split the argument.
            Dim args = $"/select,""{sel(0).FilePath}"""
            Process.Start("explorer.exe", args)
        Catch ex As Exception
            Log.WriteException("MiOpenPath_Click", ex)
            MessageBox.Show(Me, "Impossibile aprire Esplora risorse:" & vbCrLf & ex.Message,
                            "FileFinder", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub MiProperties_Click(sender As Object, e As EventArgs)
        Dim sel = GetSelectedResults()
        If sel.Count <> 1 Then Return
        Try
            ShowFileProperties(sel(0).FilePath)
        Catch ex As Exception
            Log.WriteException("MiProperties_Click", ex)
            MessageBox.Show(Me, "Impossibile mostrare le proprietà:" & vbCrLf & ex.Message,
                            "FileFinder", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the shell Properties dialog through ShellExecuteEx with the "properties" verb. cbSize
    ''' must hold the marshalled structure size before the call, the invoke-ID-list mask lets the
    ''' verb reach the file's property sheet, and hwnd makes this form its owner. A False result is
    ''' turned into a Win32Exception, which MiProperties_Click catches and shows to the user.
    ''' </summary>
    Private Sub ShowFileProperties(path As String)
        Dim info As New SHELLEXECUTEINFO()
        info.cbSize = Marshal.SizeOf(info)
        info.lpVerb = "properties"
        info.lpFile = path
        info.nShow = SW_SHOW
        info.fMask = SEE_MASK_INVOKEIDLIST
        info.hwnd = Me.Handle
        If Not ShellExecuteEx(info) Then
            Throw New ComponentModel.Win32Exception(Marshal.GetLastWin32Error())
        End If
    End Sub

    ' Cerca 7z.exe nelle posizioni standard di installazione + fallback su PATH.
    ' Restituisce il percorso completo del file oppure Nothing se non trovato.
    Private Shared Function FindSevenZipExe() As String
        ' 1) Percorsi standard di installazione di 7-Zip (Program Files e Program Files x86)
        Dim hints As New List(Of String)()
        ' Both folder lookups share one Try, so a failure there only leaves fewer candidates and
        ' does not abort the search. Empty folder paths are not added.
        Try
            Dim pf = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
            If Not String.IsNullOrEmpty(pf) Then hints.Add(Path.Combine(pf, "7-Zip", "7z.exe"))
            Dim pfx86 = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)
            If Not String.IsNullOrEmpty(pfx86) Then hints.Add(Path.Combine(pfx86, "7-Zip", "7z.exe"))
        Catch
        End Try
        ' Installation folders are checked before PATH, so an installed copy is preferred over one
        ' found on PATH.
        For Each candidate In hints
            Try
                If File.Exists(candidate) Then Return candidate
            Catch
            End Try
        Next

        ' 2) Ricerca nel PATH di sistema
        Try
            Dim pathVar = Environment.GetEnvironmentVariable("PATH")
            If pathVar IsNot Nothing Then
                ' PATH is split on semicolons, blank entries are skipped and each entry is
                ' trimmed. Path.Combine can throw on an entry with invalid characters, and then
                ' only that entry is skipped. For example, "C:\Tools ;;D:\Bin" yields the
                ' candidates C:\Tools\7z.exe and D:\Bin\7z.exe.
                For Each dir As String In pathVar.Split(";"c)
                    If String.IsNullOrWhiteSpace(dir) Then Continue For
                    Dim candidate As String = Nothing
                    Try
                        candidate = Path.Combine(dir.Trim(), "7z.exe")
                    Catch
                        Continue For
                    End Try
                    Try
                        If File.Exists(candidate) Then Return candidate
                    Catch
                    End Try
                Next
            End If
        Catch
        End Try

        ' Nothing means neither the installation folders nor PATH held the executable, so callers
        ' must handle that case.
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Closing is cancelled if the user keeps unsaved preview edits. Otherwise any running search
    ''' is told to stop through its token and the history is saved. A save failure is swallowed so
    ''' it cannot block closing.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Not ConfirmDiscardDirty() Then
            e.Cancel = True
            Return
        End If
        If _cts IsNot Nothing Then _cts.Cancel()
        Try
            If _mru IsNot Nothing Then _mru.Save()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Async Sub for a fire-and-forget check. The Try catches exceptions from the awaited task,
    ''' which would otherwise go unhandled. False keeps the check silent unless a newer version
    ''' exists.
    ''' </summary>
    Private Async Sub AvviaControlloAggiornamenti()
        Try
            Await ControllaAggiornamentiAsync(False)
        Catch ex As Exception
            Log.Write("AvviaControlloAggiornamenti: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Downloads the remote version text, extracts a version, compares it with the running one and
    ''' offers an update. mostraEsitoSeUltima decides whether network errors, unrecognised text and
    ''' the up-to-date outcome are shown; the update prompt appears either way.
    ''' </summary>
    Private Async Function ControllaAggiornamentiAsync(mostraEsitoSeUltima As Boolean) As Task
        Dim versioneRemota As String = ""

        ' --- 1) Scarica manifest ---
        Try
            ' Each call creates its own client with an 8-second timeout. The address is looked up
            ' through AppSettings.LoadText, with UrlVersioneRemota passed alongside the key.
            Using http As New Net.Http.HttpClient()
                http.Timeout = TimeSpan.FromSeconds(8)
                versioneRemota = Await http.GetStringAsync(AppSettings.LoadText("UrlVersioneRemota", UrlVersioneRemota))
            End Using
        Catch ex As Exception
            Log.Write("Controllo aggiornamenti: errore rete: " & ex.Message)
            If mostraEsitoSeUltima Then
                MessageBox.Show(Me, "Impossibile verificare aggiornamenti:" & vbCrLf & ex.Message,
                                "FileFinder", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Return
        End Try

        ' --- 2) Estrai versione dal testo ---
        Dim verRemota = EstraiVersioneDaTesto(versioneRemota)
        ' A blank result from EstraiVersioneDaTesto means no usable version was found in the text,
        ' so the check stops here.
        If String.IsNullOrWhiteSpace(verRemota) Then
            Log.Write("Controllo aggiornamenti: versione remota non riconosciuta: " & versioneRemota)
            If mostraEsitoSeUltima Then
                MessageBox.Show(Me, "Formato versione remoto non riconosciuto.", "FileFinder", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Return
        End If

        ' --- 3) Confronta ---
        If Not VersioneRemotaPiuRecente(verRemota, VersioneApplicazione) Then
            ' Reached when VersioneRemotaPiuRecente reports the remote version is not newer; only
            ' a manual check tells the user.
            If mostraEsitoSeUltima Then
                MessageBox.Show(Me, "Nessun aggiornamento disponibile." & vbCrLf &
                                    "Versione corrente: 20260423.1340", "FileFinder", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Return
        End If

        ' --- 4) Nuova versione: popup automatico ---
        Dim msg As String = "È disponibile una nuova versione." & vbCrLf & vbCrLf &
                            "Installata: 20260423.1340" & vbCrLf &
                            "Disponibile: " & verRemota & vbCrLf & vbCrLf
        ' A non-blank path here leads to the automatic update. Otherwise the user can only be sent
        ' to the download page.
        Dim percorsoInstallato = PercorsoExeInstallatoUtente()

        If Not String.IsNullOrWhiteSpace(percorsoInstallato) Then
            Dim risAutoUpdate = MessageBox.Show(Me,
                                                msg & "Vuoi scaricare e aggiornare automaticamente ora?",
                                                "FileFinder - Aggiornamento",
                                                MessageBoxButtons.YesNo,
                                                MessageBoxIcon.Information)
            If risAutoUpdate = DialogResult.Yes Then
                ' Awaiting keeps the UI thread free during the download and the installation steps
                ' that follow.
                Await ScaricaEInstallaAggiornamentoAsync(verRemota, percorsoInstallato)
            End If
        Else
            Dim risManuale = MessageBox.Show(Me,
                                             msg & "L'app non risulta installata nel profilo utente." & vbCrLf & "Vuoi aprire la pagina di download?",
                                             "FileFinder - Aggiornamento",
                                             MessageBoxButtons.YesNo,
                                             MessageBoxIcon.Information)
            If risManuale = DialogResult.Yes Then
                ApriUrl(UrlDownloadEseguibile)
            End If
        End If

    End Function

    ''' <summary>
    ''' Downloads the new executable to a temporary file and hands it to
    ''' PianificaSostituzioneEseguibile for replacing the target. The name holds the version with
    ''' dots turned into underscores plus a GUID in "N" format, so two downloads get different
    ''' names. Version 1.2.3 gives FileFinder_update_1_2_3_, then 32 hex digits, then .exe.
    ''' </summary>
    Private Async Function ScaricaEInstallaAggiornamentoAsync(versioneRemota As String,
                                                              percorsoDestinazione As String) As Task
        Dim nomeFileTemp As String = $"FileFinder_update_{versioneRemota.Replace(".", "_")}_{Guid.NewGuid():N}.exe"
        Dim percorsoTemp As String = Path.Combine(Path.GetTempPath(), nomeFileTemp)

        Dim bytes As Byte()
        Try
            Using http As New Net.Http.HttpClient()
                ' The timeout is 30 seconds, longer than the version check's 8. The whole file is
                ' held in memory before it is written.
                http.Timeout = TimeSpan.FromSeconds(30)
                bytes = Await http.GetByteArrayAsync(AppSettings.LoadText("UrlDownloadEseguibile", UrlDownloadEseguibile))
            End Using
            ' The write sits inside the same Try, so a disk error is reported as a failed
            ' download.
            File.WriteAllBytes(percorsoTemp, bytes)
        Catch ex As Exception
            Log.Write("ScaricaEInstallaAggiornamentoAsync: download fallito: " & ex.Message)
            MessageBox.Show(Me, "Download aggiornamento non riuscito:" & vbCrLf & ex.Message,
                            "FileFinder", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        If Not File.Exists(percorsoTemp) Then
            MessageBox.Show(Me, "File aggiornamento non trovato dopo il download.", "FileFinder", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' Both paths are normalised with GetFullPath and compared ignoring case. This tells the
        ' scheduler whether the target is the running executable and decides below whether the app
        ' must exit.
        Dim programmaCorrente = String.Equals(Path.GetFullPath(percorsoDestinazione), Path.GetFullPath(Application.ExecutablePath), StringComparison.OrdinalIgnoreCase)
        Dim erroreSostituzione As String = Nothing
        ' When scheduling fails, erroreSostituzione carries the reason that is logged and shown.
        If Not PianificaSostituzioneEseguibile(percorsoTemp, percorsoDestinazione, programmaCorrente, erroreSostituzione) Then
            Log.Write("PianificaSostituzioneEseguibile: " & erroreSostituzione)
            MessageBox.Show(Me, "Impossibile avviare aggiornamento:" & vbCrLf & erroreSostituzione, "FileFinder", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        If programmaCorrente Then
            MessageBox.Show(Me, "Aggiornamento scaricato. L'app verrà chiusa e riavviata per completare l'update.", "FileFinder", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The app exits after scheduling, as the message announces, because the file being
            ' replaced is the one running.
            Application.Exit()
        Else
            MessageBox.Show(Me, "Aggiornamento della copia installata pianificato correttamente.", "FileFinder", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Function

    ''' <summary>
    ''' The menu check passes True, so every outcome, including "no update", is reported to the
    ''' user.
    ''' </summary>
    Private Async Sub mnuHelpCheckUpdates_Click(sender As Object, e As EventArgs) Handles mnuHelpCheckUpdates.Click
        Await ControllaAggiornamentiAsync(True)
    End Sub

End Class
