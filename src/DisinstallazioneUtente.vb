Imports System.IO

''' <summary>
''' Controparte di InstallazioneUtente: rimuove collegamenti, configurazioni e la cartella
''' dell'installazione per utente corrente.
''' </summary>
Public Module DisinstallazioneUtente

    ''' <summary>
    ''' The folder InstallaPerUtenteCorrente copies into, %LOCALAPPDATA%\Programs\FileFinder, or ""
    ''' when it cannot be resolved.
    ''' </summary>
    Public Function PercorsoInstallazionePredefinito() As String
        Try
            Dim base As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            If String.IsNullOrWhiteSpace(base) Then Return ""
            Return Path.GetFullPath(Path.Combine(base, "Programs", "FileFinder"))
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' True only for the per-user install folder, so uninstall never removes any other folder.
    ''' </summary>
    Public Function PercorsoDisinstallabileSicuro(percorso As String) As Boolean
        Dim predefinito As String = PercorsoInstallazionePredefinito()
        If String.IsNullOrWhiteSpace(percorso) OrElse String.IsNullOrWhiteSpace(predefinito) Then Return False
        Try
            Return String.Equals(Path.GetFullPath(percorso).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar),
                                 predefinito.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar),
                                 StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the FileFinder.lnk shortcuts that InstallazioneUtente creates on the Desktop and in
    ''' Start menu\Programs. Missing shortcuts are no error.
    ''' </summary>
    Public Sub RimuoviCollegamentiUtente()
        EliminaFileSeEsiste(Environment.SpecialFolder.DesktopDirectory, "FileFinder.lnk")
        EliminaFileSeEsiste(Environment.SpecialFolder.StartMenu, Path.Combine("Programs", "FileFinder.lnk"))
    End Sub

    ''' <summary>
    ''' Removes %APPDATA%\FileFinder (settings.ini, mru.txt) and %LOCALAPPDATA%\FileFinder (the
    ''' modern menu's work folder).
    ''' </summary>
    Public Sub RimuoviConfigurazioniUtente()
        For Each cartellaSpeciale In {Environment.SpecialFolder.ApplicationData, Environment.SpecialFolder.LocalApplicationData}
            Try
                Dim base As String = Environment.GetFolderPath(cartellaSpeciale)
                If String.IsNullOrWhiteSpace(base) Then Continue For
                Dim cartella As String = Path.Combine(base, "FileFinder")
                If Directory.Exists(cartella) Then Directory.Delete(cartella, True)
            Catch ex As Exception
                Log.Write("RimuoviConfigurazioniUtente: " & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Deletes the folder now when the running program is outside it. Otherwise a hidden cmd
    ''' script retries the removal after the program has exited, as the update replacement does.
    ''' </summary>
    Public Function PianificaRimozioneCartella(cartella As String, eseguibileCorrenteDentro As Boolean, ByRef errore As String) As Boolean
        errore = ""
        Try
            If Not PercorsoDisinstallabileSicuro(cartella) Then
                errore = "Cartella non disinstallabile: " & cartella
                Return False
            End If

            If Not eseguibileCorrenteDentro Then
                If Directory.Exists(cartella) Then Directory.Delete(cartella, True)
                Return True
            End If

            Dim batPath = Path.Combine(Path.GetTempPath(), "ff_uninstall_" & Guid.NewGuid().ToString("N") & ".bat")
            Dim b As New System.Text.StringBuilder()
            b.AppendLine("@echo off")
            b.AppendLine("chcp 65001 >nul")
            b.AppendLine("setlocal")
            b.AppendLine("set ""DIR=" & cartella.Replace("""", """""").Replace("%", "%%") & """")
            ' Up to 40 attempts about one second apart, while the program releases its files.
            b.AppendLine("for /L %%i in (1,1,40) do (")
            b.AppendLine("  rmdir /s /q ""%DIR%"" >nul 2>&1")
            b.AppendLine("  if not exist ""%DIR%"" goto :cleanup")
            b.AppendLine("  timeout /t 1 /nobreak >nul")
            b.AppendLine(")")
            b.AppendLine(":cleanup")
            b.AppendLine("del ""%~f0"" >nul 2>&1")
            b.AppendLine("endlocal")
            File.WriteAllText(batPath, b.ToString(), New System.Text.UTF8Encoding(False))

            Dim psi As New ProcessStartInfo("cmd.exe", "/c """ & batPath.Replace("""", """""") & """") With {
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .WindowStyle = ProcessWindowStyle.Hidden,
                .WorkingDirectory = Path.GetDirectoryName(batPath)
            }
            If Process.Start(psi) Is Nothing Then
                errore = "Impossibile avviare lo script di disinstallazione."
                Return False
            End If
            Return True
        Catch ex As Exception
            errore = ex.Message
            Return False
        End Try
    End Function

    Private Sub EliminaFileSeEsiste(cartellaSpeciale As Environment.SpecialFolder, relativo As String)
        Try
            Dim base As String = Environment.GetFolderPath(cartellaSpeciale)
            If String.IsNullOrWhiteSpace(base) Then Exit Sub
            Dim percorso As String = Path.Combine(base, relativo)
            If File.Exists(percorso) Then File.Delete(percorso)
        Catch ex As Exception
            Log.Write("RimuoviCollegamentiUtente: " & ex.Message)
        End Try
    End Sub
End Module
