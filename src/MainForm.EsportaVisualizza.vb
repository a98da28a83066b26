Imports System.IO
Imports System.Text

Partial Public Class MainForm

    ''' <summary>
    ''' Results are copied under _resultsLock, so the export works on a fixed snapshot even if
    ''' _results changes while the dialog is open or the file is written.
    ''' </summary>
    Private Sub mnuFileExport_Click(sender As Object, e As EventArgs) Handles mnuFileExport.Click
        Dim righe As List(Of SearchResult)
        SyncLock _resultsLock
            righe = New List(Of SearchResult)(_results)
        End SyncLock
        If righe.Count = 0 Then
            lblStatusMain.Text = "Nessun risultato da esportare"
            Return
        End If

        Dim percorso As String
        Using sfd As New SaveFileDialog()
            sfd.Filter = "File CSV (*.csv)|*.csv"
            sfd.Title = "Esporta risultati"
            sfd.AddExtension = True
            sfd.DefaultExt = "csv"
            sfd.FileName = "FileFinder_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".csv"
            sfd.OverwritePrompt = True
            If sfd.ShowDialog(Me) <> DialogResult.OK Then Return
            percorso = sfd.FileName
        End Using

        ' Same columns, order and formatting as the list; every field is quoted.
        Dim sb As New StringBuilder()
        ' The header row uses the list's column captions, so the six fields written for each
        ' result below must stay in the same order as the columns of lvResults.
        sb.AppendLine(RigaCsv(lvResults.Columns.Cast(Of ColumnHeader).Select(Function(c) c.Text)))
        For Each r In righe
            sb.AppendLine(RigaCsv({r.FileName, r.DirectoryPath, FormatSize(r.Size), r.LastModified.ToString("yyyy-MM-dd HH:mm"),
                                   If(r.MatchCount > 0, r.MatchCount.ToString(), ""), r.FirstMatchPreview}))
        Next
        Try
            ' UTF8Encoding(True) writes a byte order mark, so programs opening the CSV can tell it
            ' is UTF-8.
            File.WriteAllText(percorso, sb.ToString(), New UTF8Encoding(True))
            lblStatusMain.Text = "Risultati esportati: " & percorso
        Catch ex As Exception
            Log.WriteException("mnuFileExport_Click", ex)
            MessageBox.Show(Me, "Impossibile esportare:" & vbCrLf & ex.Message, "FileFinder", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Shared Function RigaCsv(campi As IEnumerable(Of String)) As String
        ' A null field becomes an empty quoted field, and inner quotes are doubled, so the text He
        ' said "hi" is written as "He said ""hi""".
        Return String.Join(",", campi.Select(Function(c) """" & If(c, "").Replace("""", """""") & """"))
    End Function

    ''' <summary>The two items act as one choice, and the selected result is shown again in that mode.</summary>
    Private Sub mnuViewPreview_Click(sender As Object, e As EventArgs) Handles mnuViewPreviewText.Click, mnuViewPreviewHex.Click
        ' Each check is set from the sender, so exactly one of the two items ends up checked.
        mnuViewPreviewText.Checked = sender Is mnuViewPreviewText
        mnuViewPreviewHex.Checked = sender Is mnuViewPreviewHex
        lvResults_SelectedIndexChanged(lvResults, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Read-only dump of the first 64 KB. No result is kept as previewed, so there is no match
    ''' navigation and nothing to save.
    ''' </summary>
    Private Sub ShowHexPreview(r As SearchResult)
        ' Clearing these leaves no previewed result, so saving and match navigation have nothing
        ' to act on.
        _previewResult = Nothing
        _previewText = ""
        _previewMatchIndex = -1
        lblPreviewPath.Text = r.FilePath
        Dim sb As New StringBuilder()
        Try
            Dim buffer(64 * 1024 - 1) As Byte
            Dim letti As Integer = 0
            Using fs As New FileStream(r.FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                Do
                    ' Read can return fewer bytes than asked for, so the loop continues until the
                    ' buffer is full or Read returns zero at end of file.
                    Dim n = fs.Read(buffer, letti, buffer.Length - letti)
                    If n <= 0 Then Exit Do
                    letti += n
                Loop While letti < buffer.Length
            End Using
            ' Offset, 16 bytes in hex, then the same bytes as text with non-printable ones as ".".
            For riga As Integer = 0 To letti - 1 Step 16
                ' The last row may be short. For a 20-byte file, the row at 16 has n = 4, and the
                ' 12 missing bytes are padded with three spaces each so the text column stays
                ' aligned.
                Dim n = Math.Min(16, letti - riga)
                sb.Append(riga.ToString("X8")).Append("  ")
                For i = 0 To 15
                    sb.Append(If(i < n, buffer(riga + i).ToString("X2") & " ", "   "))
                Next
                sb.Append(" ")
                For i = 0 To n - 1
                    Dim b = buffer(riga + i)
                    ' Only bytes 32 to 126 are shown as characters.
                    sb.Append(If(b >= 32 AndAlso b < 127, ChrW(b), "."c))
                Next
                sb.Append(ControlChars.Lf)
            Next
        Catch ex As Exception
            ' Any read failure replaces the partial dump with a message.
            sb.Clear().Append("(impossibile leggere il file per l'anteprima)")
        End Try
        ' The flag is raised only while the box is refilled, and Finally lowers it even if a step
        ' throws.
        _suppressDirty = True
        Try
            rtbPreview.Clear()
            rtbPreview.ClearStylesBuffer()
            rtbPreview.Text = sb.ToString()
            rtbPreview.ReadOnly = True
        Finally
            _suppressDirty = False
        End Try
        _previewDirty = False
        UpdateSaveEnabled()
        UpdateMatchInfoLabel()
    End Sub

End Class
