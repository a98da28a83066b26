' Sets up the main search window at startup: it holds the shared search-result, preview and sort
' state, creates the preview editor at runtime, restores settings, theme and Name/Content history,
' and merges folder paths from startup or externally forwarded arguments into the path box. Load
' runs a fixed sequence that ends in a license-acceptance gate; if the user declines, the form
' closes and neither the update check nor the onboarding runs. The preview helpers turn LF-based
' character offsets in the previewed text into editor line/column positions through a sorted list
' of line-start offsets.
Imports System.IO
Imports System.Text
Imports System.Collections.Concurrent
Imports FastColoredTextBoxNS

Partial Public Class MainForm

#Region "Campi dati e stato ricerca"

    ' ─────────────────────────────────────────────────────────────────────────
    '  CAMPI DATI E STATO RICERCA
    ' ─────────────────────────────────────────────────────────────────────────

    ''' <summary>Identificativo versione/build visualizzato nella barra del titolo.</summary>
    Public ReadOnly Version As String = "File Finder 20260423.1340 © 2026 SYVEDEX"

    ''' <summary>Lista completa dei risultati trovati per la ricerca corrente.</summary>
    Private _results As New List(Of SearchResult)

    ''' <summary>
    ''' Coda lock-free alimentata dai thread di ricerca in background.
    ''' Il timer drainTimer la svuota periodicamente sul thread UI.
    ''' </summary>
    Private ReadOnly _pending As New ConcurrentQueue(Of SearchResult)

    ''' <summary>Oggetto di lock per la sezione critica accanto a _results.</summary>
    Private ReadOnly _resultsLock As New Object()

#End Region

#Region "Stato della preview testo"

    ' ─────────────────────────────────────────────────────────────────────────
    '  STATO PREVIEW TESTO
    ' ─────────────────────────────────────────────────────────────────────────

    ''' <summary>Testo completo letto dal disco per la preview corrente.</summary>
    Private _previewText As String = ""

    ''' <summary>Indice 0-based del match attualmente evidenziato (oppure -1).</summary>
    Private _previewMatchIndex As Integer = -1

#End Region

#Region "Sort"

    ' ─────────────────────────────────────────────────────────────────────────
    '  STATO SORT
    ' ─────────────────────────────────────────────────────────────────────────

    ''' <summary>Indice della colonna corrente di ordinamento (-1 = nessuna).</summary>
    Private _sortColumn As Integer = -1

    ''' <summary>Direzione corrente: True = crescente.</summary>
    Private _sortAscending As Boolean = True

#End Region

#Region "Costruttori, eventi di form e inizializzazione startup"

    ' ─────────────────────────────────────────────────────────────────────────
    '  COSTRUTTORE
    ' ─────────────────────────────────────────────────────────────────────────

    Public Sub New()
        InitializeComponent()
        ' With no startup arguments, ApplyInitialArgs adds no paths and does not bring the window
        ' forward.
        _initialArgs = Nothing
        Text = Version
    End Sub

    ''' <summary>Costruttore alternativo che riceve gli argomenti da riga di comando iniziali.</summary>
    Public Sub New(args As String())
        InitializeComponent()
        ' The arguments are only stored here; they are applied in Load, after the controls and
        ' history are ready.
        _initialArgs = args
        Text = Version
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        CreateAndAttachEditor()
        cmbMode.SelectedIndex = 0
        cmbSizeFromUnit.SelectedIndex = 2
        cmbSizeToUnit.SelectedIndex = 2
        ' The default date window is the last month up to today; the pickers stay disabled until
        ' their check boxes are ticked.
        dtpFromDate.Value = DateTime.Today.AddMonths(-1)
        dtpToDate.Value = DateTime.Today
        UpdateMatchInfoLabel()
        UpdateStatusLabels()
        lvResults.VirtualListSize = 0
        AcceptButton = btnSearch
        ' 100 ms between drains of the pending queue, so background results reach the list in
        ' batches at most about ten times per second.
        drainTimer.Interval = 100
        RebuildMatchStyle()
        ThemeManager.Apply(AppSettings.LoadTheme(), Me)
        ' Loaded before RefreshMruCombos, which reads it and also copes with Nothing.
        _mru = MruStore.Load()   ' carica cronologia Nome/Contenuto
        RefreshMruCombos()
        ' Called with portaInPrimoPiano False, so startup arguments only fill the path box without
        ' forcing activation during Load.
        ApplyInitialArgs()

        ' Attached with AddHandler because the editor is created at runtime in
        ' CreateAndAttachEditor.
        AddHandler rtbPreview.TextChanged, AddressOf rtbPreview_TextChanged
        AddHandler rtbPreview.KeyDown, AddressOf rtbPreview_KeyDown

        CreateResultsContextMenu()
        IntegrazioneExplorer.RipristinaCompatibilitaDoppioClickCartella()
        AggiornaStatoPulsanteMenuContestuale()

        ' Close is posted with BeginInvoke instead of called directly, so it runs after the Load
        ' handler has returned; the Return skips the update check and onboarding.
        If Not GarantisciAccettazioneEula() Then
            BeginInvoke(New MethodInvoker(AddressOf Close))
            Return
        End If

        ' The update check starts only once the license has been accepted.
        AvviaControlloAggiornamenti()

        ' Onboarding runs only when the running executable is in the default per-user install
        ' folder.
        If EsecuzioneDaInstallazioneUtente() Then
            GestisciOnboardingIntegrazioneExplorer()
        End If
    End Sub

    Private Sub CreateAndAttachEditor()
        ' This guard makes the method idempotent, so a second call never adds a second editor.
        If rtbPreview IsNot Nothing Then Return
        rtbPreview = New FastColoredTextBox With {
            .Name = "rtbPreview",
            .Dock = DockStyle.Fill,
            .BorderStyle = BorderStyle.None,
            .Font = New Font("Consolas", 9.75F, FontStyle.Regular, GraphicsUnit.Point),
            .ShowLineNumbers = True,
            .WordWrap = False,
            .ReadOnly = False,
            .TabIndex = 1
        }
        ' Placed in column 0, row 1 of the preview layout table.
        tlpPreview.Controls.Add(rtbPreview, 0, 1)
    End Sub

    ''' <summary>
    ''' Returns True without any UI when the stored accepted version equals the current one
    ''' (case-insensitive). Otherwise it shows the dialog and saves the current version only on OK,
    ''' so a cancel leaves the setting unchanged and the dialog returns on the next launch, as it
    ''' also does whenever the version value changes.
    ''' </summary>
    Private Function GarantisciAccettazioneEula() As Boolean
        Dim versioneAccettata As String = AppSettings.LoadText(ChiaveEulaAccettataVersione, "")
        If String.Equals(versioneAccettata, VersioneApplicazione, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Using formEula As New FormEula(CreaTestoEula(), CreaTestoLicenzeOpenSource())
            Dim risultato As DialogResult = formEula.ShowDialog(Me)
            If risultato <> DialogResult.OK Then
                Return False
            End If

            AppSettings.SaveText(ChiaveEulaAccettataVersione, VersioneApplicazione)
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Builds the license text shown in the acceptance dialog.
    ''' </summary>
    Private Function CreaTestoEula() As String
        Dim builder As New System.Text.StringBuilder()
        builder.AppendLine("FILEFINDER - CONTRATTO DI LICENZA D'USO (EULA)")
        builder.AppendLine("Versione: 20260423.1340")
        builder.AppendLine("Produttore: SYVEDEX")
        builder.AppendLine()
        builder.AppendLine("1) CONCESSIONE D'USO")
        builder.AppendLine("SYVEDEX concede all'utente una licenza non esclusiva per usare il software FileFinder.")
        builder.AppendLine()
        builder.AppendLine("2) SOFTWARE ""COSI COM'E""")
        builder.AppendLine("Il software e' fornito ""AS IS"", senza garanzie espresse o implicite, incluse a titolo esemplificativo")
        builder.AppendLine("le garanzie di commerciabilita', idoneita' a uno scopo specifico e non violazione.")
        builder.AppendLine()
        builder.AppendLine("3) LIMITAZIONE DI RESPONSABILITA'")
        builder.AppendLine("Nei limiti massimi consentiti dalla legge, SYVEDEX non risponde di danni diretti, indiretti,")
        builder.AppendLine("incidentali, speciali o consequenziali, incluse perdita di dati, fermo operativo, perdita di profitti")
        builder.AppendLine("o altre perdite economiche derivanti dall'uso o dall'impossibilita' di usare il software.")
        builder.AppendLine()
        builder.AppendLine("4) RESPONSABILITA' DELL'UTENTE")
        builder.AppendLine("L'utente e' responsabile di:")
        builder.AppendLine("- eseguire backup adeguati prima dell'uso;")
        builder.AppendLine("- verificare i risultati prodotti dal software;")
        builder.AppendLine("- usare il software nel rispetto delle leggi applicabili.")
        builder.AppendLine()
        builder.AppendLine("5) COMPONENTI OPEN SOURCE")
        builder.AppendLine("Il software include componenti open source soggetti alle rispettive licenze.")
        builder.AppendLine()
        builder.AppendLine("6) AGGIORNAMENTI")
        builder.AppendLine("Il software puo' verificare la disponibilita' di aggiornamenti online.")
        builder.AppendLine("URL pagina: https://www.vendor.example/?pagina=utility/filefinder")
        builder.AppendLine("URL versione: https://www.vendor.example/pagine/utility/filefinder/versione.php")
        builder.AppendLine("URL download: https://www.vendor.example/pagine/utility/filefinder/FileFinder.exe")
        builder.AppendLine()
        builder.AppendLine("7) ACCETTAZIONE")
        builder.AppendLine("L'uso del software implica accettazione dei termini sopra indicati.")
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Builds the third-party notices text shown as the dialog's second text.
    ''' </summary>
    Private Function CreaTestoLicenzeOpenSource() As String
        Dim builder As New System.Text.StringBuilder()
        builder.AppendLine("THIRD PARTY NOTICES - FILEFINDER")
        builder.AppendLine("Versione FileFinder: 20260423.1340")
        builder.AppendLine()
        builder.AppendLine("1) FastColoredTextBox (DLL: FastColoredTextBox.dll)")
        builder.AppendLine("- Progetto: https://github.com/PavelTorgashov/FastColoredTextBox")
        builder.AppendLine("- Licenza dichiarata: GNU Lesser General Public License v3 (LGPLv3)")
        builder.AppendLine("- Testo licenza: https://github.com/PavelTorgashov/FastColoredTextBox/blob/master/license.txt")
        builder.AppendLine("- Autore: Pavel Torgashov")
        builder.AppendLine()
        builder.AppendLine("Nota operativa:")
        builder.AppendLine("FileFinder usa FastColoredTextBox come libreria separata (DLL), mantenuta sostituibile.")
        builder.AppendLine("Per distribuzione e obblighi completi fare riferimento al testo ufficiale LGPLv3.")
        Return builder.ToString()
    End Function

    Private Function EsecuzioneDaInstallazioneUtente() As Boolean
        Return EseguibileCorrenteInCartella(DisinstallazioneUtente.PercorsoInstallazionePredefinito())
    End Function

    ''' <summary>
    ''' Returns the full path of an executable with the running file's name inside the default
    ''' install folder, or "" when that folder is blank, the file is absent or any step throws.
    ''' </summary>
    Private Function PercorsoExeInstallatoUtente() As String
        Try
            Dim cartella As String = DisinstallazioneUtente.PercorsoInstallazionePredefinito()
            If String.IsNullOrWhiteSpace(cartella) Then Return ""

            Dim exe As String = Path.GetFileName(Application.ExecutablePath)
            Dim percorso As String = Path.Combine(cartella, exe)
            If File.Exists(percorso) Then Return percorso
        Catch
            ' Nessun fallback eccezionale.
        End Try
        Return ""
    End Function

    Private Sub ApplyInitialArgs()
        AggiungiPercorsiDaArgomenti(_initialArgs, False)
    End Sub

    Public Sub RiceviArgomentiEsterni(argomenti As IEnumerable(Of String))
        AggiungiPercorsiDaArgomenti(argomenti, True)
    End Sub

    ''' <summary>
    ''' Each argument may hold several paths separated by ';', CR or LF. A piece is kept only when
    ''' NormalizePath returns a value and the directory exists, and duplicates are dropped
    ''' case-insensitively. For example, with the box holding C:\A and the argument "C:\B;C:\B", the
    ''' two pieces collapse to one and, if C:\B exists and normalizes unchanged, the box becomes
    ''' "C:\A;C:\B".
    ''' </summary>
    Private Sub AggiungiPercorsiDaArgomenti(argomenti As IEnumerable(Of String), portaInPrimoPiano As Boolean)
        ' Even with no arguments, a forwarded request still brings the window forward.
        If argomenti Is Nothing Then
            If portaInPrimoPiano Then PortaAppInPrimoPiano()
            Return
        End If

        Dim cartelleDaAggiungere As New List(Of String)()

        For Each argomento As String In argomenti
            If String.IsNullOrWhiteSpace(argomento) Then Continue For

            ' RemoveEmptyEntries drops the blank pieces produced by ";;" or by a CR LF pair.
            Dim pezzi() As String = argomento.Split({";"c, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            For Each pezzo As String In pezzi
                Dim cartella As String = NormalizePath(pezzo)
                If cartella Is Nothing OrElse Not Directory.Exists(cartella) Then Continue For
                If cartelleDaAggiungere.Any(Function(esistente) esistente.Equals(cartella, StringComparison.OrdinalIgnoreCase)) Then Continue For
                cartelleDaAggiungere.Add(cartella)
            Next
        Next

        ' When no valid folder was found, the path box text is left untouched.
        If cartelleDaAggiungere.Count > 0 Then
            ' The existing paths keep their order and the new folders are appended after them.
            Dim cartelleCorrenti As List(Of String) = ParsePaths(txtPaths.Text)
            Dim cartelleFinali As New List(Of String)(cartelleCorrenti)

            For Each cartella As String In cartelleDaAggiungere
                If Not cartelleFinali.Any(Function(esistente) esistente.Equals(cartella, StringComparison.OrdinalIgnoreCase)) Then
                    cartelleFinali.Add(cartella)
                End If
            Next

            txtPaths.Text = String.Join(";", cartelleFinali)
        End If

        If portaInPrimoPiano Then
            PortaAppInPrimoPiano()
        End If
    End Sub

    Private Sub PortaAppInPrimoPiano()
        Try
            ' A minimized window is restored first, because Show and Activate alone do not
            ' un-minimize it.
            If WindowState = FormWindowState.Minimized Then
                WindowState = FormWindowState.Normal
            End If
            Show()
            Activate()
            BringToFront()
        Catch
            ' Evita crash in caso di race durante la chiusura del form.
        End Try
    End Sub

    ''' <summary>
    ''' Aggiorna le liste a tendina Nome e Contenuto con la cronologia salvata
    ''' (<see cref="_mru"/>), conservando il testo già digitato dall'utente.
    ''' Invocato all'avvio.
    ''' </summary>
    Private Sub RefreshMruCombos()
        ' Conserva il testo attualmente digitato (può differire dalla cronologia)
        Dim testoNomeCorr As String = txtName.Text
        ' Both typed texts are restored after the item lists are rebuilt, so clearing Items does
        ' not lose what the user entered.
        Dim testoContCorr As String = txtContent.Text

        ' ── txtName — sovrascrive sempre gli item ──
        txtName.BeginUpdate()
        ' Try/Finally guarantees that EndUpdate runs even if filling fails, so the combo is not
        ' left with drawing suspended.
        Try
            txtName.Items.Clear()
            If _mru IsNot Nothing Then
                For Each v As String In _mru.Names : txtName.Items.Add(v) : Next
            End If
        Finally
            txtName.EndUpdate()
        End Try
        txtName.Text = testoNomeCorr

        ' ── txtContent — sovrascrive sempre gli item ──
        txtContent.BeginUpdate()
        Try
            txtContent.Items.Clear()
            If _mru IsNot Nothing Then
                For Each v As String In _mru.Contents : txtContent.Items.Add(v) : Next
            End If
        Finally
            txtContent.EndUpdate()
        End Try
        txtContent.Text = testoContCorr
    End Sub

#End Region

#Region "Preview testo: utilità di evidenziazione"

    ' ─────────────────────────────────────────────────────────────────────────
    '  UTILITÀ PREVIEW
    ' ─────────────────────────────────────────────────────────────────────────

    Private Sub RebuildMatchStyle()
        ' The highlight style is black text on a yellow background; each call replaces the
        ' previous style object.
        _matchStyle = New TextStyle(
            New SolidBrush(Color.Black),
            New SolidBrush(Color.FromArgb(255, 234, 0)),
            FontStyle.Regular)
    End Sub

    ''' <summary>
    ''' Ricostruisce <see cref="_previewLineStarts"/> scansionando <see cref="_previewText"/>
    ''' e contando ogni '\n' come 1 posizione, coerentemente con Match.Index del Regex.
    ''' </summary>
    Private Sub BuildPreviewLineStarts()
        _previewLineStarts = New List(Of Integer)
        _previewLineStarts.Add(0)
        If String.IsNullOrEmpty(_previewText) Then Return
        For i As Integer = 0 To _previewText.Length - 1
            ' Only LF starts a new line; in CRLF text the CR stays the last character of its line,
            ' which matches offsets counted on the same string. For example, "ab\ncd" gives starts
            ' [0, 3].
            If _previewText(i) = ControlChars.Lf Then
                _previewLineStarts.Add(i + 1)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Converte un offset LF-convention (Match.Index da Regex)
    ''' in coordinate dell'editor (colonna e indice di riga 0-based).
    ''' Usa ricerca binaria O(log n) sugli inizi riga.
    ''' </summary>
    Private Function LfOffsetToPlace(offset As Integer) As Place
        If _previewLineStarts Is Nothing OrElse _previewLineStarts.Count = 0 Then
            Return New Place(0, 0)
        End If
        Dim lo As Integer = 0, hi As Integer = _previewLineStarts.Count - 1
        While lo < hi
            Dim mid As Integer = (lo + hi + 1) \ 2
            If _previewLineStarts(mid) <= offset Then lo = mid Else hi = mid - 1
        End While
        Dim lineIndex As Integer = lo
        Dim column As Integer = offset - _previewLineStarts(lineIndex)
        ' Place takes the column first and the line index second.
        Return New Place(column, lineIndex)
    End Function

#End Region

#Region "Gestione stato controlli: filtri data"

    Private Sub chkFromDate_CheckedChanged(sender As Object, e As EventArgs) Handles chkFromDate.CheckedChanged
        ' The from-date picker is usable only while its check box is ticked.
        dtpFromDate.Enabled = chkFromDate.Checked
    End Sub

    Private Sub chkToDate_CheckedChanged(sender As Object, e As EventArgs) Handles chkToDate.CheckedChanged
        ' The to-date picker follows its own check box in the same way.
        dtpToDate.Enabled = chkToDate.Checked
    End Sub

#End Region

End Class
