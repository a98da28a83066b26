' Copies the running application's own files into a per-user folder under local application data,
' then puts Desktop and Start menu shortcuts to the copied executable. InstallaPerUtenteCorrente
' drives the sequence. It checks the current executable and creates the destination. It then hands
' copying to CopiaFileApplicazione, which filters names through VaCopiato. It checks that the
' installed executable exists, and only then creates both shortcuts through CreaShortcut. All work
' runs inside one Try, so failures come back as False plus the ByRef error text instead of an
' exception.
Imports System.IO

''' <summary>
''' Gestisce l'installazione per utente corrente e la creazione dei collegamenti
''' standard richiesti dal progetto.
''' </summary>
Public Module InstallazioneUtente

    ''' <summary>
    ''' Returns True only when the installed executable exists and both shortcut steps ran without
    ''' throwing. On False, percorsoExeInstallato may already hold the destination path if the
    ''' failure came after that path was computed.
    ''' </summary>
    Public Function InstallaPerUtenteCorrente(ByRef percorsoExeInstallato As String, ByRef errore As String) As Boolean
        ' Both outputs are cleared first, so an early return never leaves a caller's previous
        ' values in place.
        percorsoExeInstallato = ""
        errore = ""

        Try
            Dim eseguibileCorrente As String = Application.ExecutablePath
            If String.IsNullOrWhiteSpace(eseguibileCorrente) OrElse Not File.Exists(eseguibileCorrente) Then
                errore = "Eseguibile corrente non trovato."
                Return False
            End If

            Dim cartellaOrigine As String = Path.GetDirectoryName(eseguibileCorrente)
            If String.IsNullOrWhiteSpace(cartellaOrigine) Then
                errore = "Cartella origine non valida."
                Return False
            End If

            ' Example: with local application data at <LocalAppData>, the destination is
            ' <LocalAppData>\Programs\FileFinder.
            Dim cartellaDestinazione As String = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "Programs",
                "FileFinder")

            ' CreateDirectory does nothing when the folder already exists, so installing again
            ' over an existing install is allowed.
            Directory.CreateDirectory(cartellaDestinazione)
            CopiaFileApplicazione(cartellaOrigine, cartellaDestinazione)

            ' The installed executable keeps the running one's file name. It is only copied if
            ' VaCopiato accepts that name, so an executable renamed away from the FileFinder
            ' prefix fails the existence check below unless such a file is already there.
            percorsoExeInstallato = Path.Combine(cartellaDestinazione, Path.GetFileName(eseguibileCorrente))

            ' When running from the destination itself, copying is skipped, but this check still
            ' passes because the running executable is already there.
            If Not File.Exists(percorsoExeInstallato) Then
                errore = "Installazione incompleta: eseguibile installato non trovato."
                Return False
            End If

            ' Shortcut errors go to the Catch below. So a False result can follow a complete file
            ' copy, and a Start menu failure can follow a Desktop shortcut that was already
            ' created.
            CreaCollegamentoDesktop(percorsoExeInstallato)
            CreaCollegamentoMenuStart(percorsoExeInstallato)
            Return True
        Catch ex As Exception
            errore = ex.Message
            Return False
        End Try
    End Function

    Private Sub CopiaFileApplicazione(cartellaOrigine As String, cartellaDestinazione As String)
        ' Full paths are compared, and case is ignored, so relative or differently cased spellings
        ' of the same folder are recognised.
        Dim origineCompleta As String = Path.GetFullPath(cartellaOrigine)
        Dim destinazioneCompleta As String = Path.GetFullPath(cartellaDestinazione)

        ' Running from the installed folder would mean copying each file onto itself, so the whole
        ' copy is skipped.
        If String.Equals(origineCompleta, destinazioneCompleta, StringComparison.OrdinalIgnoreCase) Then
            Exit Sub
        End If

        ' Only files directly in the source folder are enumerated; subfolders and their contents
        ' are never copied.
        For Each percorsoFile In Directory.GetFiles(cartellaOrigine)
            Dim nomeFile As String = Path.GetFileName(percorsoFile)
            If Not VaCopiato(nomeFile) Then Continue For

            Dim percorsoDestinazione As String = Path.Combine(cartellaDestinazione, nomeFile)
            ' Overwrite is True, so files from a previous install are replaced.
            File.Copy(percorsoFile, percorsoDestinazione, True)
        Next
    End Sub

    ''' <summary>
    ''' Example traces: FastColoredTextBox.dll is True by its explicit match; FileFinder.exe,
    ''' FileFinder.dll and FileFinder.runtimeconfig.json are True; FileFinder.pdb is False by
    ''' extension; Other.dll is False by prefix. Every comparison ignores case.
    ''' </summary>
    Private Function VaCopiato(nomeFile As String) As Boolean
        If String.IsNullOrWhiteSpace(nomeFile) Then Return False
        If String.Equals(nomeFile, "FastColoredTextBox.dll", StringComparison.OrdinalIgnoreCase) Then Return True
        If Not nomeFile.StartsWith("FileFinder", StringComparison.OrdinalIgnoreCase) Then Return False

        Dim estensione As String = Path.GetExtension(nomeFile)
        Return String.Equals(estensione, ".exe", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(estensione, ".dll", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(estensione, ".json", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub CreaCollegamentoDesktop(percorsoExe As String)
        Dim destinazioneDesktop As String = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
        ' An empty special-folder path skips the shortcut silently, so installation can still
        ' succeed without a Desktop shortcut.
        If String.IsNullOrWhiteSpace(destinazioneDesktop) Then Exit Sub

        Dim percorsoLink As String = Path.Combine(destinazioneDesktop, "FileFinder.lnk")
        CreaShortcut(percorsoLink, percorsoExe)
    End Sub

    Private Sub CreaCollegamentoMenuStart(percorsoExe As String)
        Dim cartellaStartMenu As String = Environment.GetFolderPath(Environment.SpecialFolder.StartMenu)
        If String.IsNullOrWhiteSpace(cartellaStartMenu) Then Exit Sub

        ' The shortcut goes into the Programs subfolder of the per-user Start menu, which is
        ' created if missing. An empty Start menu path skips it, as on the Desktop.
        Dim cartellaProgrammi As String = Path.Combine(cartellaStartMenu, "Programs")
        Directory.CreateDirectory(cartellaProgrammi)

        Dim percorsoLink As String = Path.Combine(cartellaProgrammi, "FileFinder.lnk")
        CreaShortcut(percorsoLink, percorsoExe)
    End Sub

    Private Sub CreaShortcut(percorsoLink As String, percorsoExe As String)
        ' WScript.Shell is late-bound COM, so no interop reference is needed. If the ProgID is not
        ' registered, CreateObject throws.
        Dim shell As Object = Nothing
        Dim shortcut As Object = Nothing

        Try
            shell = CreateObject("WScript.Shell")
            Dim tipoShell As Type = shell.GetType()
            shortcut = tipoShell.InvokeMember("CreateShortcut",
                                              Reflection.BindingFlags.InvokeMethod,
                                              Nothing,
                                              shell,
                                              New Object() {percorsoLink})

            Dim tipoShortcut As Type = shortcut.GetType()
            ' GetDirectoryName can return Nothing (for example for a root path), so an empty
            ' string is set as the working directory instead.
            Dim cartellaLavoro As String = Path.GetDirectoryName(percorsoExe)

            tipoShortcut.InvokeMember("TargetPath",
                                      Reflection.BindingFlags.SetProperty,
                                      Nothing,
                                      shortcut,
                                      New Object() {percorsoExe})
            tipoShortcut.InvokeMember("WorkingDirectory",
                                      Reflection.BindingFlags.SetProperty,
                                      Nothing,
                                      shortcut,
                                      New Object() {If(cartellaLavoro, "")})
            ' Uses the path,index form; index 0 selects the first icon in the executable.
            tipoShortcut.InvokeMember("IconLocation",
                                      Reflection.BindingFlags.SetProperty,
                                      Nothing,
                                      shortcut,
                                      New Object() {percorsoExe & ",0"})
            tipoShortcut.InvokeMember("Description",
                                      Reflection.BindingFlags.SetProperty,
                                      Nothing,
                                      shortcut,
                                      New Object() {"FileFinder"})
            ' The .lnk file is written only by Save, so an exception while setting a property
            ' leaves no shortcut on disk.
            tipoShortcut.InvokeMember("Save",
                                      Reflection.BindingFlags.InvokeMethod,
                                      Nothing,
                                      shortcut,
                                      Array.Empty(Of Object)())
        Finally
            ' The Finally runs even when a call throws. It releases the shortcut before the shell
            ' that created it, so neither COM reference waits for garbage collection.
            If shortcut IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(shortcut) Then
                Runtime.InteropServices.Marshal.FinalReleaseComObject(shortcut)
            End If

            If shell IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(shell) Then
                Runtime.InteropServices.Marshal.FinalReleaseComObject(shell)
            End If
        End Try
    End Sub
End Module
