' Adds, inspects and removes a per-user Explorer context-menu command that starts the executable
' with a clicked folder, a drive, or a folder's background path. RegistraMenuContestuale writes
' the same verb under three shell locations through ScriviVoceVerbo. Removal and the Folder
' cleanup go through EliminaVoce and PulisciChiaveSeVuota. Every change ends with NotificaExplorer
' so the shell reloads associations. Installed state and the configured executable are read back
' only from the Directory entry's command value, so the Drive and background entries are never
' checked.
Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Gestisce la voce "Cerca con File Finder" nel menu contestuale di Esplora File
''' per i campi supportati: interni di cartelle, cartelle selezionate, sfondo
''' cartella e cartelle/dischi mostrati nell'area di navigazione dei risultati.
''' </summary>
Public Module IntegrazioneExplorer
    ''' <summary>
    ''' Every relative path gets this prefix and is opened under HKEY_CURRENT_USER, giving per-user
    ''' class registrations that Windows merges into HKEY_CLASSES_ROOT.
    ''' </summary>
    Private Const RegistroClassiUtente As String = "Software\Classes"
    Private Const NomeVerbo As String = "FileFinder.Search"
    Private Const TestoVoce As String = "Cerca con File Finder"
    ''' <summary>
    ''' Sent with SHCNF_IDLIST and two null items, this tells the shell that file associations
    ''' changed.
    ''' </summary>
    Private Const SHCNE_ASSOCCHANGED As UInteger = &H8000000UI
    Private Const SHCNF_IDLIST As UInteger = &H0UI

    <System.Runtime.InteropServices.DllImport("shell32.dll")>
    Private Sub SHChangeNotify(wEventId As UInteger, uFlags As UInteger, dwItem1 As IntPtr, dwItem2 As IntPtr)
    End Sub

    ''' <summary>
    ''' Controlla se l'integrazione contestuale con Esplora File risulta attiva.
    ''' </summary>
    Public Function MenuContestualeInstallato() As Boolean
        ' Only the Directory entry counts: a verb present under Drive or the background alone
        ' still gives False.
        Return Not String.IsNullOrWhiteSpace(LeggiComandoDirectory())
    End Function

    ''' <summary>
    ''' Rimuove la compatibilità legacy per il doppio click sulle cartelle.
    ''' </summary>
    Public Sub RipristinaCompatibilitaDoppioClickCartella()
        Try
            ' Only the Folder entry is touched here; the Directory, background and Drive entries
            ' stay. Each helper swallows its own errors.
            EliminaVoce("Folder\shell\FileFinder.Search")
            PulisciChiaveSeVuota("Folder\shell")
            NotificaExplorer()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Restituisce il percorso dell'eseguibile usato dalla voce contestuale corrente.
    ''' </summary>
    Public Function LeggiPercorsoExeConfigurato() As String
        Dim comando As String = LeggiComandoDirectory

        If String.IsNullOrWhiteSpace(comando) Then Return ""
        ' Example: a command "C:\App\FileFinder.exe" "%1" yields C:\App\FileFinder.exe.
        Return EstraiPrimoPercorsoDaComando(comando)
    End Function

    ''' <summary>
    ''' Registra il verbo contestuale nei percorsi supportati di Esplora File.
    ''' </summary>
    Public Function RegistraMenuContestuale(percorsoExe As String, ByRef errore As String) As Boolean
        errore = ""

        Try
            If String.IsNullOrWhiteSpace(percorsoExe) Then
                errore = "Percorso eseguibile non valido."
                Return False
            End If

            ' GetFullPath resolves a relative path against the current directory, so the stored
            ' command does not depend on Explorer's working directory.
            Dim percorsoPienoExe As String = Path.GetFullPath(percorsoExe)

            If Not File.Exists(percorsoPienoExe) Then
                errore = "Eseguibile non trovato: " & percorsoPienoExe
                Return False
            End If

            ' %1 is the selected folder or drive. The background entry uses %V, the folder being
            ' viewed, because no item is selected there. Each placeholder is quoted so paths with
            ' spaces arrive as one argument.
            ScriviVoceVerbo("Directory\shell\FileFinder.Search", percorsoPienoExe, """%1""")
            ScriviVoceVerbo("Directory\Background\shell\FileFinder.Search", percorsoPienoExe, """%V""")
            ScriviVoceVerbo("Drive\shell\FileFinder.Search", percorsoPienoExe, """%1""")
            ' An existing entry under Folder is removed, and Folder\shell is dropped if that
            ' leaves it empty.
            EliminaVoce("Folder\shell\FileFinder.Search")
            PulisciChiaveSeVuota("Folder\shell")
            NotificaExplorer()
            Return True
        Catch ex As Exception
            errore = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rimuove il verbo contestuale dai percorsi gestiti dall'applicazione.
    ''' </summary>
    Public Function RimuoviMenuContestuale(ByRef errore As String) As Boolean
        errore = ""

        Try
            ' EliminaVoce, PulisciChiaveSeVuota and NotificaExplorer each swallow their own
            ' errors, so this returns True whether or not each location was registered.
            EliminaVoce("Directory\shell\FileFinder.Search")
            EliminaVoce("Folder\shell\FileFinder.Search")
            EliminaVoce("Directory\Background\shell\FileFinder.Search")
            EliminaVoce("Drive\shell\FileFinder.Search")
            PulisciChiaveSeVuota("Folder\shell")
            NotificaExplorer()
            Return True
        Catch ex As Exception
            errore = ex.Message
            Return False
        End Try
    End Function

    Private Sub ScriviVoceVerbo(percorsoRegistroRelativo As String,
                                percorsoExe As String,
                                argomenti As String)
        Dim percorsoCompleto As String = RegistroClassiUtente & "\" & percorsoRegistroRelativo

        ' CreateSubKey opens or creates every missing level as writable, so registering again
        ' updates the existing values in place.
        Using chiave As RegistryKey = Registry.CurrentUser.CreateSubKey(percorsoCompleto, True)
            If chiave Is Nothing Then
                Throw New InvalidOperationException("Impossibile creare la chiave: " & percorsoCompleto)
            End If

            ' The label is written both as the default value and as MUIVerb, so either one the
            ' shell reads shows the same text.
            chiave.SetValue("", TestoVoce, RegistryValueKind.String)
            chiave.SetValue("MUIVerb", TestoVoce, RegistryValueKind.String)
            chiave.SetValue("Icon", percorsoExe & ",0", RegistryValueKind.String)
            ' The Player model keeps the verb available when several items are selected.
            chiave.SetValue("MultiSelectModel", "Player", RegistryValueKind.String)
            chiave.SetValue("Position", "Top", RegistryValueKind.String)

            Using chiaveComando As RegistryKey = chiave.CreateSubKey("command", True)
                If chiaveComando Is Nothing Then
                    Throw New InvalidOperationException("Impossibile creare il comando per: " & percorsoCompleto)
                End If

                ' Example: C:\App\FileFinder.exe with "%V" gives "C:\App\FileFinder.exe" "%V". The
                ' executable is always quoted, which is the form EstraiPrimoPercorsoDaComando
                ' parses first.
                chiaveComando.SetValue("", String.Format("""{0}"" {1}", percorsoExe, argomenti), RegistryValueKind.String)
            End Using
        End Using
    End Sub

    Private Sub EliminaVoce(percorsoRegistroRelativo As String)
        Dim percorsoCompleto As String = RegistroClassiUtente & "\" & percorsoRegistroRelativo

        Try
            ' With False, a missing key is a no-op. Any other error is swallowed too, so an entry
            ' that could not be deleted is left without any report.
            Registry.CurrentUser.DeleteSubKeyTree(percorsoCompleto, False)
        Catch
        End Try
    End Sub

    Private Sub PulisciChiaveSeVuota(percorsoRegistroRelativo As String)
        Dim percorsoCompleto As String = RegistroClassiUtente & "\" & percorsoRegistroRelativo

        Try
            Dim vuota As Boolean = False
            Using chiave As RegistryKey = Registry.CurrentUser.OpenSubKey(percorsoCompleto, False)
                If chiave Is Nothing Then Exit Sub

                ' The key is deleted only when it has neither subkeys nor values, so other verbs
                ' under Folder\shell keep their parent key. It is closed before the delete.
                vuota = chiave.SubKeyCount = 0 AndAlso chiave.ValueCount = 0
            End Using

            If vuota Then
                Registry.CurrentUser.DeleteSubKey(percorsoCompleto, False)
            End If
        Catch
        End Try
    End Sub

    Private Function LeggiComandoDirectory() As String
        Dim percorsoComando As String = RegistroClassiUtente & "\Directory\shell\FileFinder.Search\command"

        Using chiave As RegistryKey = Registry.CurrentUser.OpenSubKey(percorsoComando, False)
            If chiave Is Nothing Then Return ""
            ' A missing default value, or one that is not a string, counts as not installed and
            ' gives an empty string.
            If TypeOf chiave.GetValue("") Is String Then
                Return CStr(chiave.GetValue(""))
            End If
        End Using

        Return ""
    End Function

    ''' <summary>
    ''' Quoted form returns the text between the first two quotes. Otherwise it returns the text up
    ''' to the first space, which cuts an unquoted path that contains spaces. Example: ""x has its
    ''' second quote at index 1, which falls through; with no space, the whole trimmed text ""x is
    ''' returned.
    ''' </summary>
    Private Function EstraiPrimoPercorsoDaComando(comando As String) As String
        If String.IsNullOrWhiteSpace(comando) Then Return ""

        Dim comandoPulito As String = comando.Trim()

        Dim indiceVirgolette As Integer
        If comandoPulito.StartsWith("""", StringComparison.Ordinal) Then
            indiceVirgolette = comandoPulito.IndexOf("""", 1, StringComparison.Ordinal)
            If indiceVirgolette > 1 Then
                Return comandoPulito.Substring(1, indiceVirgolette - 1)
            End If
        End If

        Dim indiceSpazio As Integer = comandoPulito.IndexOf(" "c)
        If indiceSpazio > 0 Then
            Return comandoPulito.Substring(0, indiceSpazio)
        End If

        Return comandoPulito
    End Function

    Private Sub NotificaExplorer()
        ' Notification failures are swallowed, so a completed registry change is still reported as
        ' success.
        Try
            SHChangeNotify(SHCNE_ASSOCCHANGED, SHCNF_IDLIST, IntPtr.Zero, IntPtr.Zero)
        Catch
        End Try
    End Sub
End Module
