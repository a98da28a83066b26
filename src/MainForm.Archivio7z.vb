' Builds a maximum-compression .7z archive from the selected search results by running an external
' 7z.exe. The click handler chains several steps: it checks the selection, locates the executable,
' asks for a destination, writes the absolute paths to a temporary UTF-8 list file and launches 7z
' with that list. While the process runs, the menu item stays disabled and the progress bar is
' shown. The temporary list is deleted afterwards and the UI is restored on every exit path once
' launch has been attempted.
Imports System.Runtime.InteropServices

Partial Public Class MainForm

    ' ═══════════════════════════════════════════════════════════════════════════
    '  ARCHIVIO 7z (max compressione) - richiede 7-Zip installato
    ' ═══════════════════════════════════════════════════════════════════════════

    ' Crea un archivio .7z con livello massimo di compressione contenente
    ' tutti i file selezionati/checked. Cerca 7z.exe nelle posizioni standard.
    Private Async Sub MiArchive7z_Click(sender As Object, e As EventArgs)

        ' An empty selection ends the handler silently, before any dialog or file is created.
        Dim selezionati As List(Of SearchResult) = GetSelectedResults()
        If selezionati.Count = 0 Then Exit Sub

        ' Cerca 7z.exe
        Dim sevenZipPath As String = FindSevenZipExe()
        If sevenZipPath Is Nothing Then
            MessageBox.Show(Me,
                "7-Zip non è stato trovato." & vbCrLf & vbCrLf &
                "Installa 7-Zip da https://www.7-zip.org/ per creare archivi .7z.",
                "FileFinder", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Dialog salvataggio
        Dim archivioOutput As String
        Using sfd As New SaveFileDialog()
            sfd.Filter = "Archivio 7z (*.7z)|*.7z"
            sfd.Title = "Crea archivio 7z (max compressione)"
            sfd.AddExtension = True
            sfd.DefaultExt = "7z"
            ' The default name carries a timestamp down to the second, so two archives made within
            ' the same second propose the same name and rely on the overwrite prompt.
            sfd.FileName = "FileFinder_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".7z"
            sfd.OverwritePrompt = True

            If sfd.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            archivioOutput = sfd.FileName
        End Using

        ' Crea file temporaneo con la lista dei path assoluti
        Dim tempListFile As String = IO.Path.Combine(IO.Path.GetTempPath(),
            "ff_list_" & Guid.NewGuid().ToString("N") & ".txt")

        ' UTF8Encoding(True) writes a byte order mark, and the -scsUTF-8 switch in the command
        ' tells 7z to read the list as UTF-8. On failure nothing in the UI has changed yet, so the
        ' handler can simply exit.
        Try
            ' Scrivi i path con UTF-8 (inclusi nomi con accenti/spazi/parentesi)
            IO.File.WriteAllLines(tempListFile,
                selezionati.Select(Function(x) x.FilePath),
                New System.Text.UTF8Encoding(True))
        Catch ex As Exception
            Log.WriteException("7z list file", ex)
            MessageBox.Show(Me, "Impossibile creare la lista file: " & ex.Message,
                "FileFinder", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        ' Comando 7z che legge la lista da file (@lista).
        ' -mx=9 = massima compressione, -spf = path assoluti, -y = auto-yes
        Dim cmd As String = $"a -t7z -mx=9 -spf -y -scsUTF-8 ""{archivioOutput}"" @""{tempListFile}"""

        ' Every path in the command is wrapped in quotes so spaces survive. UseShellExecute must
        ' be False for the output redirection below to be allowed.
        Dim psi As New ProcessStartInfo(sevenZipPath, cmd)
        psi.UseShellExecute = False
        psi.CreateNoWindow = True
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.StandardOutputEncoding = System.Text.Encoding.UTF8
        psi.StandardErrorEncoding = System.Text.Encoding.UTF8

        Dim statusOriginale As String = lblStatusMain.Text
        lblStatusMain.Text = $"Creazione archivio 7z in corso ({selezionati.Count} file)..."
        ' The menu item is disabled across the awaits so a second click cannot start another
        ' archive; the Finally block re-enables it.
        pbMain.Visible = True
        _miArchive7z.Enabled = False

        Try
            Using proc = Process.Start(psi)
                ' Both streams start draining before the wait, so 7z cannot stall on a full output
                ' pipe. WaitForExit runs on the thread pool so the UI thread stays free, and each
                ' Await resumes on the UI thread, which makes the label updates below legal.
                Dim stdOutTask = proc.StandardOutput.ReadToEndAsync()
                Dim stdErrTask = proc.StandardError.ReadToEndAsync()
                Await Task.Run(Sub() proc.WaitForExit())
                Await Task.WhenAll(stdOutTask, stdErrTask)

                If proc.ExitCode = 0 Then
                    lblStatusMain.Text = $"Archivio creato: {archivioOutput}"
                    If MessageBox.Show(Me,
                        $"Archivio creato con successo:{vbCrLf}{archivioOutput}{vbCrLf}{vbCrLf}Aprire la cartella?",
                        "FileFinder", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                        ' The /select switch opens the folder with the new archive highlighted. A
                        ' failure to start Explorer is ignored because the archive already exists.
                        Try : Process.Start("explorer.exe", "/select,""" & archivioOutput & """") : Catch : End Try
                    End If
                Else
                    lblStatusMain.Text = $"Errore 7z (exit {proc.ExitCode})"
                    ' Reading Result does not block here because WhenAll has already completed
                    ' both reads.
                    Log.Write($"7z exit={proc.ExitCode} stderr={stdErrTask.Result} stdout={stdOutTask.Result}")
                    MessageBox.Show(Me,
                        $"7-Zip ha riportato un errore (exit {proc.ExitCode}):{vbCrLf}{vbCrLf}{stdErrTask.Result}{vbCrLf}{stdOutTask.Result}",
                        "FileFinder", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            End Using
        Catch ex As Exception
            Log.WriteException("7z launch", ex)
            lblStatusMain.Text = "Errore avvio 7z: " & ex.Message
            MessageBox.Show(Me, ex.Message, "FileFinder", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Deleting here removes the list whether 7z succeeded, failed or never started. The
            ' progress bar returns to the search state rather than being hidden, so a running
            ' search keeps its bar.
            Try : IO.File.Delete(tempListFile) : Catch : End Try
            pbMain.Visible = _isSearching
            _miArchive7z.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Sequential Unicode layout mirrors the Win32 SHELLEXECUTEINFOW structure, so field order and
    ''' types must not change; cbSize has to hold the marshalled size of this structure before it is
    ''' passed to the API.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure SHELLEXECUTEINFO
        Public cbSize As Integer
        Public fMask As UInteger
        Public hwnd As IntPtr
        <MarshalAs(UnmanagedType.LPWStr)> Public lpVerb As String
        <MarshalAs(UnmanagedType.LPWStr)> Public lpFile As String
        <MarshalAs(UnmanagedType.LPWStr)> Public lpParameters As String
        <MarshalAs(UnmanagedType.LPWStr)> Public lpDirectory As String
        Public nShow As Integer
        Public hInstApp As IntPtr
        Public lpIDList As IntPtr
        <MarshalAs(UnmanagedType.LPWStr)> Public lpClass As String
        Public hkeyClass As IntPtr
        Public dwHotKey As UInteger
        Public hIcon As IntPtr
        Public hProcess As IntPtr
    End Structure

End Class
