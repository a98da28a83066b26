' Runs a file search built from the form's inputs and shows its results in a virtual list, with an
' editable, highlighted preview of the selected file. StartSearch starts the engine on a
' background task and subscribes to its events. ResultFound only enqueues into _pending;
' drainTimer on the UI thread, and OnFinished at the end, move batches into _results under
' _resultsLock, and the list view reads _results by index. Selecting a row loads the file into the
' FastColoredTextBox editor, styles every match and lets Prev/Next cycle through them. Edits set
' _previewDirty, which ConfirmDiscardDirty checks before a row change or a reset, and the editor
' can be moved into a maximized borderless form and back.
Imports System.IO
Imports System.Threading
Imports FastColoredTextBoxNS

Partial Public Class MainForm

    ''' <summary>
    ''' Builds SearchOptions from the form, records history, resets the results and launches the
    ''' engine. Handlers are attached and _isSearching is set before SearchAsync runs, so no event
    ''' arrives before the form is ready for it.
    ''' </summary>
    Private Sub StartSearch()
        Log.Write($"StartSearch: called, _isSearching={_isSearching}")
        ' Blocks a second run, because _isSearching stays True until OnFinished clears it.
        If _isSearching Then Return

        ' Se l'area percorsi è vuota, apre subito il sistema di scelta cartella.
        ' Se l'utente annulla, la ricerca non parte.
        Dim paths = ParsePaths(txtPaths.Text)
        If paths.Count = 0 Then
            Log.Write("StartSearch: no paths, showing FolderBrowser")
            If folderBrowser.ShowDialog(Me) = DialogResult.OK Then
                AddPath(folderBrowser.SelectedPath)
                ' The paths are parsed again from the text box after AddPath, so the chosen folder
                ' passes through the same parsing as typed input; if that still yields nothing,
                ' the search is abandoned.
                paths = ParsePaths(txtPaths.Text)
                If paths.Count = 0 Then Return
            Else
                Return
            End If
        End If

        Dim opts As New SearchOptions With {
            .FileNamePattern = txtName.Text.Trim(),
            .ContentPattern = txtContent.Text,
            .IncludeExtensions = txtExt.Text.Trim(),
            .ExcludePatterns = txtExclude.Text.Trim(),
            .Mode = CType(cmbMode.SelectedIndex, SearchMode),
            .CaseSensitive = chkCase.Checked,
            .WholeWord = chkWholeWord.Checked,
            .Fuzzy = chkFuzzy.Checked,
            .Recursive = chkRecursive.Checked,
            .SkipBinary = chkSkipBin.Checked,
            .SearchInZip = chkZip.Checked
        }

        If chkFromDate.Checked Then opts.FromDate = dtpFromDate.Value.Date
        ' Makes the end date inclusive: the next midnight minus one tick, so picking day D gives D
        ' at 23:59:59.9999999.
        If chkToDate.Checked Then opts.ToDate = dtpToDate.Value.Date.AddDays(1).AddTicks(-1)

        ' A size bound is set only when its checkbox is ticked; ParseSize gets the unit text, or
        ' Nothing if the selected item is not a String.
        If chkSizeFrom.Checked Then opts.MinSizeBytes = ParseSize(txtSizeFrom.Text, TryCast(cmbSizeFromUnit.SelectedItem, String))
        If chkSizeTo.Checked Then opts.MaxSizeBytes = ParseSize(txtSizeTo.Text, TryCast(cmbSizeToUnit.SelectedItem, String))

        For Each p In paths
            opts.Paths.Add(p)
        Next

        ' Salva in storia per i prossimi avvii (nome + contenuto).
        If _mru Is Nothing Then _mru = MruStore.Load()
        ' The name needs a non-blank value, but the content only needs to be non-empty, so a
        ' content pattern of only spaces is still stored.
        If Not String.IsNullOrWhiteSpace(opts.FileNamePattern) Then _mru.PushName(opts.FileNamePattern)
        If Not String.IsNullOrEmpty(opts.ContentPattern) Then _mru.PushContent(opts.ContentPattern)
        _mru.Save()
        RefreshMruCombos()

        ' Empties the list, the queue and the preview before any result of the new run can arrive.
        ClearResults()

        ' Each run gets its own token source, which OnFinished disposes.
        _cts = New CancellationTokenSource()
        _engine = New SearchEngine()
        AddHandler _engine.ResultFound, AddressOf OnResultFound
        AddHandler _engine.Progress, AddressOf OnProgress
        AddHandler _engine.Finished, AddressOf OnFinished

        _isSearching = True
        UpdateControlsForSearchState()

        ' While the search runs, the timer is the only regular path that moves queued results into
        ' the list.
        drainTimer.Start()
        pbMain.Visible = True
        lblStatusMain.Text = "Ricerca in corso..."

        Log.Write("StartSearch: opts paths=[" & String.Join("|", opts.Paths) &
                  "] name='" & opts.FileNamePattern & "' content='" & opts.ContentPattern &
                  "' mode=" & opts.Mode.ToString() & " recursive=" & opts.Recursive)
        Try
            ' The task is not awaited. The continuation only logs a faulted task, and completion
            ' reaches the UI through the Finished event. The Catch covers an exception thrown
            ' before the task is returned.
            _engine.SearchAsync(opts, _cts.Token).ContinueWith(
                Sub(task)
                    ' Se SearchAsync lancia (non dovrebbe), qui lo vediamo.
                    If task.Exception IsNot Nothing Then Log.WriteException("SearchAsync task", task.Exception)
                End Sub)
        Catch ex As Exception
            Log.WriteException("SearchAsync start", ex)
            lblStatusMain.Text = "Errore avvio: " & ex.Message
        End Try
    End Sub

    Private Sub UpdateControlsForSearchState()
        btnSearch.Enabled = Not _isSearching
        btnStop.Enabled = _isSearching
        mnuActionSearch.Enabled = Not _isSearching
        mnuActionStop.Enabled = _isSearching
    End Sub

    ''' <summary>
    ''' Resets results, pending queue, preview and counters. _suppressDirty is raised around
    ''' clearing the editor so its TextChanged handler does not treat the emptied text as an edit;
    ''' the Finally restores it even if clearing throws.
    ''' </summary>
    Private Sub ClearResults()
        SyncLock _resultsLock
            _results.Clear()
        End SyncLock
        Dim junk As SearchResult = Nothing
        ' The queue is emptied too, so results of an earlier run cannot appear in the next drain.
        While _pending.TryDequeue(junk)
        End While
        ' A size of zero stops the list from asking for items that no longer exist.
        lvResults.VirtualListSize = 0
        lvResults.Invalidate()
        _previewResult = Nothing
        _previewText = ""
        _previewMatchIndex = -1
        _suppressDirty = True
        Try
            rtbPreview.Clear()
            rtbPreview.ClearStylesBuffer()
        Finally
            _suppressDirty = False
        End Try
        _previewDirty = False
        UpdateSaveEnabled()
        lblPreviewPath.Text = ""
        UpdateMatchInfoLabel()
        _lastScanned = 0
        _lastMatched = 0
        _lastElapsed = TimeSpan.Zero
        UpdateStatusLabels()
    End Sub

    ''' <summary>
    ''' Runs on the engine's thread. It only enqueues, so no control is touched off the UI thread.
    ''' </summary>
    Private Sub OnResultFound(sender As Object, r As SearchResult)
        _pending.Enqueue(r)
    End Sub

    Private Sub OnProgress(sender As Object, p As SearchProgress)
    End Sub

    ''' <summary>
    ''' Re-posts itself to the UI thread through BeginInvoke, then drains, stops the timer and shows
    ''' the final state.
    ''' </summary>
    Private Sub OnFinished(sender As Object, s As SearchSummary)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of Object, SearchSummary)(AddressOf OnFinished), sender, s)
            Return
        End If
        ' Move all queued results into the list before the timer stops, since nothing else drains
        ' after this point. Each drain moves at most 500.
        Do
            DrainPending()
        Loop Until _pending.IsEmpty
        drainTimer.Stop()
        _isSearching = False
        UpdateControlsForSearchState()
        pbMain.Visible = False
        ' The summary's final counts replace the live values copied from the engine on each tick.
        _lastScanned = s.FilesScanned
        _lastMatched = s.FilesMatched
        _lastElapsed = s.Elapsed
        UpdateStatusLabels()
        If s.Cancelled Then
            lblStatusMain.Text = "Ricerca interrotta"
        ElseIf Not String.IsNullOrEmpty(s.Error) Then
            lblStatusMain.Text = "Errore: " & s.Error
        Else
            lblStatusMain.Text = $"Completato — {s.FilesMatched} file trovati su {s.FilesScanned} scansionati"
        End If
        ' Handlers are detached and the engine dropped so the next StartSearch begins with a fresh
        ' engine and the old one keeps no reference to this form.
        If _engine IsNot Nothing Then
            RemoveHandler _engine.ResultFound, AddressOf OnResultFound
            RemoveHandler _engine.Progress, AddressOf OnProgress
            RemoveHandler _engine.Finished, AddressOf OnFinished
            _engine = Nothing
        End If
        If _cts IsNot Nothing Then
            _cts.Dispose()
            _cts = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Copies the engine's live counters into the status fields, then moves one batch of results.
    ''' </summary>
    Private Sub drainTimer_Tick(sender As Object, e As EventArgs) Handles drainTimer.Tick
        Dim eng = _engine
        If eng IsNot Nothing Then
            Interlocked.Exchange(_lastScanned, eng.Scanned)
            Interlocked.Exchange(_lastMatched, eng.Matched)
            _lastElapsed = eng.Elapsed
        End If
        UpdateStatusLabels()
        DrainPending()
    End Sub

    ''' <summary>
    ''' Moves at most 500 queued results per call so one tick cannot stall the UI: 1,200 queued
    ''' results take three calls (500, 500, 200). With a sort column active the whole list is sorted
    ''' again; otherwise the list only grows, with new items at the end.
    ''' </summary>
    Private Sub DrainPending()
        Dim added = 0
        Dim r As SearchResult = Nothing
        SyncLock _resultsLock
            While _pending.TryDequeue(r)
                _results.Add(r)
                added += 1
                If added >= 500 Then Exit While
            End While
        End SyncLock
        If added > 0 Then
            If _sortColumn >= 0 Then
                SortResultsByCurrentColumn()
            Else
                lvResults.VirtualListSize = _results.Count
            End If
        End If
    End Sub

    ''' <summary>
    ''' Formats counters with culture group separators and time as hours to milliseconds, so 75.5
    ''' seconds shows as 00:01:15.500.
    ''' </summary>
    Private Sub UpdateStatusLabels()
        Dim scanned = _lastScanned.ToString("N0")
        Dim matched = _lastMatched.ToString("N0")
        Dim elapsed = _lastElapsed.ToString("hh\:mm\:ss\.fff")
        lblScanned.Text = "Scansionati: " & scanned
        lblMatched.Text = "Trovati: " & matched
        lblElapsed.Text = elapsed
        Dim prefix = If(_isSearching, "Ricerca in corso — ", "")
        lblLiveStats.Text = prefix & "Scansionati: " & scanned & "   ·   Trovati: " & matched & "   ·   Tempo: " & elapsed
    End Sub

    ''' <summary>
    ''' Virtual list callback: the item is read under the lock, and an index outside _results gets
    ''' an empty item instead of an exception. The column order here must match the cases in
    ''' SortResultsByCurrentColumn.
    ''' </summary>
    Private Sub lvResults_RetrieveVirtualItem(sender As Object, e As RetrieveVirtualItemEventArgs) Handles lvResults.RetrieveVirtualItem
        Dim r As SearchResult = Nothing
        SyncLock _resultsLock
            If e.ItemIndex >= 0 AndAlso e.ItemIndex < _results.Count Then
                r = _results(e.ItemIndex)
            End If
        End SyncLock
        If r Is Nothing Then
            e.Item = New ListViewItem("")
            Return
        End If
        Dim it As New ListViewItem(r.FileName)
        it.SubItems.Add(r.DirectoryPath)
        it.SubItems.Add(FormatSize(r.Size))
        it.SubItems.Add(r.LastModified.ToString("yyyy-MM-dd HH:mm"))
        ' A count of zero shows as a blank cell.
        it.SubItems.Add(If(r.MatchCount > 0, r.MatchCount.ToString(), ""))
        it.SubItems.Add(r.FirstMatchPreview)
        it.ToolTipText = r.FilePath
        e.Item = it
    End Sub

    ''' <summary>
    ''' Picks the largest unit below which the size falls: 1,536 bytes gives 1.5 KB and 5,000,000
    ''' bytes gives 4.8 MB, with the decimal sign following the current culture.
    ''' </summary>
    Private Shared Function FormatSize(bytes As Long) As String
        If bytes < 1024 Then Return bytes.ToString("N0") & " B"
        If bytes < 1024 * 1024 Then Return (bytes / 1024.0).ToString("N1") & " KB"
        If bytes < 1024L * 1024 * 1024 Then Return (bytes / (1024.0 * 1024)).ToString("N1") & " MB"
        Return (bytes / (1024.0 * 1024 * 1024)).ToString("N2") & " GB"
    End Function

    ''' <summary>
    ''' Clicking the current sort column flips the direction; a new column starts ascending.
    ''' </summary>
    Private Sub lvResults_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lvResults.ColumnClick
        If e.Column = _sortColumn Then
            _sortAscending = Not _sortAscending
        Else
            _sortColumn = e.Column
            _sortAscending = True
        End If
        SortResultsByCurrentColumn()
    End Sub

    ''' <summary>
    ''' Sorts in place under the lock and reverses for descending order. Cases 0 to 5 follow the
    ''' columns built in RetrieveVirtualItem, and text columns compare without case, with Nothing as
    ''' an empty string.
    ''' </summary>
    Private Sub SortResultsByCurrentColumn()
        If _sortColumn < 0 Then Return
        SyncLock _resultsLock
            Select Case _sortColumn
                Case 0 : _results.Sort(Function(a, b) StringCompareAsc(a.FileName, b.FileName))
                Case 1 : _results.Sort(Function(a, b) StringCompareAsc(a.DirectoryPath, b.DirectoryPath))
                Case 2 : _results.Sort(Function(a, b) a.Size.CompareTo(b.Size))
                Case 3 : _results.Sort(Function(a, b) a.LastModified.CompareTo(b.LastModified))
                Case 4 : _results.Sort(Function(a, b) a.MatchCount.CompareTo(b.MatchCount))
                Case 5 : _results.Sort(Function(a, b) StringCompareAsc(a.FirstMatchPreview, b.FirstMatchPreview))
            End Select
            If Not _sortAscending Then _results.Reverse()
        End SyncLock
        lvResults.VirtualListSize = _results.Count
        ' Invalidate forces the visible rows to be fetched again in the new order.
        lvResults.Invalidate()
    End Sub

    Private Shared Function StringCompareAsc(a As String, b As String) As Integer
        Return String.Compare(If(a, ""), If(b, ""), StringComparison.CurrentCultureIgnoreCase)
    End Function

    ''' <summary>
    ''' Only a single selection opens a preview. If the user cancels the unsaved-edits prompt, the
    ''' old preview and its edits stay even though the list selection has moved.
    ''' </summary>
    Private Sub lvResults_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvResults.SelectedIndexChanged
        If lvResults.SelectedIndices.Count <> 1 Then Return
        Dim idx = lvResults.SelectedIndices(0)
        Dim r As SearchResult = Nothing
        SyncLock _resultsLock
            If idx >= 0 AndAlso idx < _results.Count Then r = _results(idx)
        End SyncLock
        If r Is Nothing Then Return
        If Not ConfirmDiscardDirty() Then Return
        ShowPreview(r)
    End Sub

    ''' <summary>
    ''' Loads the file with a 16 MiB limit (16 * 1024 * 1024 = 16,777,216) under _suppressDirty. On
    ''' failure it shows a placeholder text and resets the match state. Otherwise it highlights
    ''' every match and jumps to the first one, and the dirty flag is cleared last, after
    ''' highlighting and selection have changed the editor.
    ''' </summary>
    Private Sub ShowPreview(r As SearchResult)
        ' In a single-line If, both statements after Then belong to it, so Return runs only in hex
        ' mode.
        If mnuViewPreviewHex.Checked Then ShowHexPreview(r) : Return
        rtbPreview.ReadOnly = False
        _previewResult = r
        lblPreviewPath.Text = r.FilePath
        Dim text As String = Nothing
        Dim ok = FileContentReader.TryReadAllText(r.FilePath, 16 * 1024 * 1024, False, text)
        _suppressDirty = True
        Try
            rtbPreview.Clear()
            rtbPreview.ClearStylesBuffer()
            If Not ok OrElse text Is Nothing Then
                rtbPreview.Text = "(impossibile leggere il file per l'anteprima)"
                _previewText = ""
                _previewMatchIndex = -1
                _previewDirty = False
                UpdateMatchInfoLabel()
                UpdateSaveEnabled()
                Return
            End If
            _previewText = text
            rtbPreview.Text = text
        Finally
            _suppressDirty = False
        End Try
        ' Line starts must come from the new text before HighlightMatches and JumpToCurrentMatch
        ' map offsets to Places.
        BuildPreviewLineStarts()
        HighlightMatches(r)
        If r.Matches IsNot Nothing AndAlso r.Matches.Count > 0 Then
            _previewMatchIndex = 0
            JumpToCurrentMatch()
        Else
            _previewMatchIndex = -1
        End If
        _previewDirty = False
        UpdateSaveEnabled()
        UpdateMatchInfoLabel()
    End Sub

    ''' <summary>
    ''' Clears every style, then clips each match to the text and styles its range. With 100
    ''' characters of text, a match at offset 98 with length 5 is cut to 2 characters, and a match
    ''' at offset 100 is skipped. BeginUpdate is paired with EndUpdate in the Finally so drawing
    ''' resumes even on error.
    ''' </summary>
    Private Sub HighlightMatches(r As SearchResult)
        If r.Matches Is Nothing OrElse r.Matches.Count = 0 Then Return
        If _matchStyle Is Nothing Then RebuildMatchStyle()
        If _previewLineStarts Is Nothing Then BuildPreviewLineStarts()
        rtbPreview.BeginUpdate()
        Try
            Dim rng = rtbPreview.Range
            rng.ClearStyle(StyleIndex.All)
            Dim textLen = If(_previewText, "").Length
            For Each m In r.Matches
                If m.Offset < 0 OrElse m.Offset >= textLen Then Continue For
                Dim len = Math.Min(m.Length, textLen - m.Offset)
                If len <= 0 Then Continue For
                Dim p1 As Place = LfOffsetToPlace(m.Offset)
                Dim p2 As Place = LfOffsetToPlace(m.Offset + len)
                Dim mr = rtbPreview.GetRange(p1, p2)
                mr.SetStyle(_matchStyle)
            Next
        Finally
            rtbPreview.EndUpdate()
            rtbPreview.Invalidate()
        End Try
    End Sub

    Private Sub btnPrevMatch_Click(sender As Object, e As EventArgs) Handles btnPrevMatch.Click
        If _previewResult Is Nothing OrElse _previewResult.Matches Is Nothing OrElse _previewResult.Matches.Count = 0 Then Return
        ' Adding the count before Mod keeps the result non-negative, because VB's Mod keeps the
        ' sign of the dividend: with 4 matches, index 0 goes to (−1 + 4) Mod 4 = 3.
        _previewMatchIndex = ((_previewMatchIndex - 1) + _previewResult.Matches.Count) Mod _previewResult.Matches.Count
        JumpToCurrentMatch()
        UpdateMatchInfoLabel()
    End Sub

    Private Sub btnNextMatch_Click(sender As Object, e As EventArgs) Handles btnNextMatch.Click
        If _previewResult Is Nothing OrElse _previewResult.Matches Is Nothing OrElse _previewResult.Matches.Count = 0 Then Return
        ' Wraps forward: with 4 matches, index 3 goes to 0.
        _previewMatchIndex = (_previewMatchIndex + 1) Mod _previewResult.Matches.Count
        JumpToCurrentMatch()
        UpdateMatchInfoLabel()
    End Sub

    ''' <summary>
    ''' Selects the current match and scrolls it into view. It uses the same clipping as
    ''' HighlightMatches, so the selection and the styled range agree.
    ''' </summary>
    Private Sub JumpToCurrentMatch()
        If _previewResult Is Nothing Then Return
        If _previewMatchIndex < 0 OrElse _previewMatchIndex >= _previewResult.Matches.Count Then Return
        Dim m As ContentMatch = _previewResult.Matches(_previewMatchIndex)
        Dim textLen = If(_previewText, "").Length
        If m.Offset < 0 OrElse m.Offset >= textLen Then Return
        Dim len = Math.Min(m.Length, textLen - m.Offset)
        If len <= 0 Then Return
        Dim p1 As Place = LfOffsetToPlace(m.Offset)
        Dim p2 As Place = LfOffsetToPlace(m.Offset + len)
        rtbPreview.Selection = rtbPreview.GetRange(p1, p2)
        rtbPreview.DoSelectionVisible()
        rtbPreview.Focus()
    End Sub

    Private Sub UpdateMatchInfoLabel()
        If _previewResult Is Nothing OrElse _previewResult.Matches Is Nothing OrElse _previewResult.Matches.Count = 0 Then
            lblMatchInfo.Text = "0 / 0"
            btnPrevMatch.Enabled = False
            btnNextMatch.Enabled = False
        Else
            ' Shown 1-based, so index 0 of 5 reads as 1 / 5.
            lblMatchInfo.Text = $"{_previewMatchIndex + 1} / {_previewResult.Matches.Count}"
            btnPrevMatch.Enabled = True
            btnNextMatch.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Opens the previewed file through the shell's default association; a failure becomes a
    ''' warning box instead of an exception.
    ''' </summary>
    Private Sub lvResults_DoubleClick(sender As Object, e As EventArgs) Handles lvResults.DoubleClick
        If _previewResult Is Nothing Then Return
        Try
            Dim psi As New ProcessStartInfo(_previewResult.FilePath) With {.UseShellExecute = True}
            Process.Start(psi)
        Catch ex As Exception
            MessageBox.Show(Me, "Impossibile aprire il file:" & vbCrLf & ex.Message, "FileFinder", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the preview dirty on the first real edit only, ignoring programmatic loads and the
    ''' case with no file previewed.
    ''' </summary>
    Private Sub rtbPreview_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _suppressDirty Then Return
        If _previewResult Is Nothing Then Return
        If _previewDirty Then Return
        _previewDirty = True
        UpdateSaveEnabled()
    End Sub

    ''' <summary>
    ''' Ctrl+S saves and F11 toggles full screen; Esc exits only while the full-screen form exists.
    ''' SuppressKeyPress keeps the key from reaching the editor as typing.
    ''' </summary>
    Private Sub rtbPreview_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Control AndAlso e.KeyCode = Keys.S Then
            e.Handled = True
            e.SuppressKeyPress = True
            SavePreviewFile()
        ElseIf e.KeyCode = Keys.F11 Then
            e.Handled = True
            e.SuppressKeyPress = True
            ToggleFullscreen()
        ElseIf e.KeyCode = Keys.Escape AndAlso _fullscreenForm IsNot Nothing Then
            e.Handled = True
            e.SuppressKeyPress = True
            ToggleFullscreen()
        End If
    End Sub

    Private Sub UpdateSaveEnabled()
        btnSaveFile.Enabled = _previewDirty AndAlso _previewResult IsNot Nothing
    End Sub

    Private Sub btnSaveFile_Click(sender As Object, e As EventArgs) Handles btnSaveFile.Click
        SavePreviewFile()
    End Sub

    ''' <summary>
    ''' Writes the editor text back to the previewed file. After success, _previewText is refreshed
    ''' with CRLF turned into LF and the line starts are rebuilt, so later match navigation maps
    ''' against the saved text. On error the dirty flag stays set.
    ''' </summary>
    Private Sub SavePreviewFile()
        If _previewResult Is Nothing Then Return
        If Not _previewDirty Then Return
        Dim path = _previewResult.FilePath
        Try
            File.WriteAllText(path, rtbPreview.Text)
            _previewDirty = False
            UpdateSaveEnabled()
            lblStatusMain.Text = "File salvato: " & path
            _previewText = rtbPreview.Text.Replace(Environment.NewLine, ControlChars.Lf)
            BuildPreviewLineStarts()
        Catch ex As Exception
            Log.WriteException("SavePreviewFile", ex)
            MessageBox.Show(Me, "Impossibile salvare:" & vbCrLf & ex.Message, "FileFinder", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the caller may replace the preview, after asking about unsaved edits if
    ''' there are any.
    ''' </summary>
    Private Function ConfirmDiscardDirty() As Boolean
        If Not _previewDirty OrElse _previewResult Is Nothing Then Return True
        Dim ans = MessageBox.Show(Me, "Il file ha modifiche non salvate. Vuoi salvarle prima di cambiare anteprima?",
                                  "FileFinder", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning)
        Select Case ans
            Case DialogResult.Cancel : Return False
            ' A failed save leaves _previewDirty True, so the caller is stopped.
            Case DialogResult.Yes : SavePreviewFile() : If _previewDirty Then Return False
        End Select
        ' Yes with a failed save keeps the edits; a saved Yes and No end here. With No the edits
        ' are dropped, and clearing the flag lets the next preview replace them.
        _previewDirty = False
        UpdateSaveEnabled()
        Return True
    End Function

    Private Sub btnFullscreen_Click(sender As Object, e As EventArgs) Handles btnFullscreen.Click
        ToggleFullscreen()
    End Sub

    Private Sub ToggleFullscreen()
        If _fullscreenForm Is Nothing Then
            EnterFullscreen()
        Else
            ExitFullscreen()
        End If
    End Sub

    ''' <summary>
    ''' Moves the existing editor control into a new maximized borderless form and remembers its
    ''' parent for the way back. KeyPreview lets that form see F11 and Esc before the editor does.
    ''' </summary>
    Private Sub EnterFullscreen()
        If rtbPreview Is Nothing OrElse rtbPreview.IsDisposed Then Return
        _rtbOriginalParent = rtbPreview.Parent
        If _rtbOriginalParent Is Nothing Then Return
        _fullscreenForm = New Form() With {
            .Text = "FileFinder — Editor (F11/Esc per uscire)",
            .StartPosition = FormStartPosition.Manual,
            .FormBorderStyle = FormBorderStyle.None,
            .WindowState = FormWindowState.Maximized,
            .KeyPreview = True,
            .BackColor = Color.White
        }
        AddHandler _fullscreenForm.FormClosed, AddressOf FullscreenForm_Closed
        AddHandler _fullscreenForm.KeyDown, Sub(s, ev)
                                                If ev.KeyCode = Keys.F11 OrElse ev.KeyCode = Keys.Escape Then
                                                    ev.Handled = True
                                                    ev.SuppressKeyPress = True
                                                    ExitFullscreen()
                                                End If
                                            End Sub
        ' Taken out of its parent before being added to the new form, so the control has only one
        ' parent at a time.
        _rtbOriginalParent.Controls.Remove(rtbPreview)
        _fullscreenForm.Controls.Add(rtbPreview)
        rtbPreview.Dock = DockStyle.Fill
        _fullscreenForm.Show(Me)
        rtbPreview.Focus()
    End Sub

    Private Sub ExitFullscreen()
        If _fullscreenForm Is Nothing Then Return
        ' Closing raises FormClosed, and FullscreenForm_Closed puts the editor back, so a key
        ' press and any other close take the same path.
        _fullscreenForm.Close()
    End Sub

    ''' <summary>
    ''' Returns the editor to its original parent and puts it back in cell (0, 1) when that parent
    ''' is a TableLayoutPanel, because re-adding it loses its cell. The Finally clears
    ''' _fullscreenForm so the next toggle enters full screen again, even after an error.
    ''' </summary>
    Private Sub FullscreenForm_Closed(sender As Object, e As FormClosedEventArgs)
        Try
            If _fullscreenForm IsNot Nothing Then
                If rtbPreview.Parent Is _fullscreenForm Then
                    _fullscreenForm.Controls.Remove(rtbPreview)
                End If
                If _rtbOriginalParent IsNot Nothing AndAlso Not _rtbOriginalParent.IsDisposed Then
                    _rtbOriginalParent.Controls.Add(rtbPreview)
                    rtbPreview.Dock = DockStyle.Fill
                    Dim tlp = TryCast(_rtbOriginalParent, TableLayoutPanel)
                    If tlp IsNot Nothing Then
                        tlp.SetCellPosition(rtbPreview, New TableLayoutPanelCellPosition(0, 1))
                    End If
                End If
                ' Disposed only after the editor is removed, since disposing a form also disposes
                ' the controls it still contains.
                _fullscreenForm.Dispose()
            End If
        Catch ex As Exception
            Log.WriteException("FullscreenForm_Closed", ex)
        Finally
            _fullscreenForm = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Clears results, name and content after the unsaved-edits check, and keeps the paths and
    ''' other filters.
    ''' </summary>
    Private Sub mnuFileNew_Click(sender As Object, e As EventArgs) Handles mnuFileNew.Click
        If Not ConfirmDiscardDirty() Then Return
        ClearResults()
        txtName.Text = ""
        txtContent.Text = ""
    End Sub

    Private Sub mnuFileExit_Click(sender As Object, e As EventArgs) Handles mnuFileExit.Click
        Me.Close()
    End Sub

    Private Sub mnuHelpSite_Click(sender As Object, e As EventArgs) Handles mnuHelpSite.Click
        ApriUrl(UrlPaginaUfficiale)
    End Sub

    Private Sub mnuHelpLicenze_Click(sender As Object, e As EventArgs) Handles mnuHelpLicenze.Click
        ' Using disposes the dialog once its modal display ends.
        Using f As New FormLicenze(CreaTestoLicenzeOpenSource())
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub mnuHelpAbout_Click(sender As Object, e As EventArgs) Handles mnuHelpAbout.Click
        MessageBox.Show(Me,
            "FileFinder 20260423.1340" & vbCrLf &
            "Ricerca file parallela su .NET 10 / VB" & vbCrLf & vbCrLf &
            "Pagina ufficiale: https://www.syvedex.it/?pagina=utility/filefinder" & vbCrLf &
            "Verifica aggiornamenti: https://www.syvedex.it/pagine/utility/filefinder/versione.php" & vbCrLf &
            "Download aggiornamenti: https://www.syvedex.it/pagine/utility/filefinder/FileFinder.exe" & vbCrLf & vbCrLf &
            "Componente open source usato: FastColoredTextBox (LGPLv3)." & vbCrLf &
            "Dettagli: menu ? -> Licenze open source...",
            "Informazioni", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Opens the address with the shell; a failure is logged and shown to the user instead of being
    ''' thrown.
    ''' </summary>
    Private Sub ApriUrl(ByVal url As String)
        Try
            Dim psi As New ProcessStartInfo(url) With {.UseShellExecute = True}
            Process.Start(psi)
        Catch ex As Exception
            Log.Write("ApriUrl: " & ex.Message & " url=" & url)
            MessageBox.Show(Me, "Impossibile aprire il link:" & vbCrLf & url & vbCrLf & vbCrLf & ex.Message,
                "FileFinder", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
