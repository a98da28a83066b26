Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Threading
Imports FastColoredTextBoxNS

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class MainForm

#Region "Controlli"

    Private components As System.ComponentModel.IContainer

    Friend WithEvents chkFromDate As System.Windows.Forms.CheckBox
    Friend WithEvents dtpFromDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents chkToDate As System.Windows.Forms.CheckBox
    Friend WithEvents dtpToDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblSize As System.Windows.Forms.Label
    Friend WithEvents chkSizeFrom As System.Windows.Forms.CheckBox
    Friend WithEvents txtSizeFrom As System.Windows.Forms.TextBox
    Friend WithEvents cmbSizeFromUnit As System.Windows.Forms.ComboBox
    Friend WithEvents chkSizeTo As System.Windows.Forms.CheckBox
    Friend WithEvents txtSizeTo As System.Windows.Forms.TextBox
    Friend WithEvents cmbSizeToUnit As System.Windows.Forms.ComboBox
    Friend WithEvents lblLiveStats As System.Windows.Forms.Label
    Friend WithEvents lvResults As System.Windows.Forms.ListView
    Friend WithEvents colName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colFolder As System.Windows.Forms.ColumnHeader
    Friend WithEvents colSize As System.Windows.Forms.ColumnHeader
    Friend WithEvents colModified As System.Windows.Forms.ColumnHeader
    Friend WithEvents colMatches As System.Windows.Forms.ColumnHeader
    Friend WithEvents colPreview As System.Windows.Forms.ColumnHeader
    Friend WithEvents tlpPreview As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents pnlPreviewBar As System.Windows.Forms.Panel
    Friend WithEvents btnPrevMatch As System.Windows.Forms.Button
    Friend WithEvents btnNextMatch As System.Windows.Forms.Button
    Friend WithEvents lblMatchInfo As System.Windows.Forms.Label
    Friend WithEvents btnSaveFile As System.Windows.Forms.Button
    Friend WithEvents btnFullscreen As System.Windows.Forms.Button
    Friend WithEvents lblPreviewPath As System.Windows.Forms.Label
    Friend WithEvents folderBrowser As System.Windows.Forms.FolderBrowserDialog
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread, so its handler can move items from
    ''' _pending into controls without Invoke. Worker threads only enqueue and leave controls alone.
    ''' </summary>
    Friend WithEvents drainTimer As System.Windows.Forms.Timer
    Friend WithEvents tipMain As System.Windows.Forms.ToolTip

#End Region

#Region "Campi privati"

    'Versione applicazione attuale.
    Const VersioneApplicazione As String = "20260423.1340"

    'URL della pagina ufficiale del programma.
    Const UrlPaginaUfficiale As String = "https://www.softhouse.example/?pagina=utility/filefinder"

    'URL del binario pubblico da usare per l'aggiornamento.
    Const UrlDownloadEseguibile As String = "https://www.softhouse.example/pagine/utility/filefinder/FileFinder.exe"

    'Endpoint remoto che restituisce la versione più recente disponibile.
    Const UrlVersioneRemota As String = "https://www.softhouse.example/pagine/utility/filefinder/versione.php"

    Const ChiaveEulaAccettataVersione As String = "EulaAccettataVersione"

    'Motore attivo della ricerca corrente, se presente.
    Dim _engine As SearchEngine

    'Token source usato per richiedere il cancel della ricerca in corso.
    Dim _cts As CancellationTokenSource

    'Flag che indica se una ricerca è in corso.
    Dim _isSearching As Boolean

    'Risultato attualmente mostrato nella preview.
    Dim _previewResult As SearchResult
    ''' <summary>
    ''' Kept as a field so each preview load reuses the same style instead of creating a new one on
    ''' rtbPreview.
    ''' </summary>
    Dim _matchStyle As TextStyle
    'Offset (inizio riga) di ogni linea nel testo della preview, usati per il
    'posizionamento rapido sul match corrente in presenza di word wrap.
    Dim _previewLineStarts As List(Of Integer)

    'Ultimi contatori noti mostrati nella barra degli stati e nelle statistiche.
    Dim _lastScanned As Long
    Dim _lastMatched As Long
    Dim _lastElapsed As TimeSpan

    'MRU dei nomi file/pattern.
    Dim _mru As MruStore

    'Argomenti iniziali passati da riga di comando.
    Private ReadOnly _initialArgs() As String

    'Flag impostato quando l'utente modifica il testo della preview.
    Dim _previewDirty As Boolean

    'Flag temporaneo per ignorare gli eventi TextChanged durante caricamento programmatico.
    Dim _suppressDirty As Boolean

    'Form fullscreen temporaneo che ospita la preview mentre è attivo.
    Dim _fullscreenForm As Form

    'Padre originale della casella di preview, ripristinato all'uscita dal fullscreen.
    Dim _rtbOriginalParent As Control

    'Casella di preview con evidenziazione dei match.
    Private rtbPreview As FastColoredTextBox

    'Menu contestuale della lista risultati e relativi comandi.
    Private _ctxResults As ContextMenuStrip
    Private _miOpen As ToolStripMenuItem
    Private _miOpenPath As ToolStripMenuItem
    Private _miProperties As ToolStripMenuItem
    Private _miArchive7z As ToolStripMenuItem

#End Region

#Region "P/Invoke proprietà shell"

    ''' <summary>
    ''' Tells ShellExecuteEx to resolve the verb through the item's shell context-menu handlers.
    ''' Verbs such as "properties" are not registered as plain commands and need this flag.
    ''' </summary>
    Private Const SEE_MASK_INVOKEIDLIST As UInteger = &HC
    ''' <summary>
    ''' Show-window value for the nShow field. 5 activates the window at its current size and
    ''' position.
    ''' </summary>
    Private Const SW_SHOW As Integer = 5

    ''' <summary>
    ''' CharSet.Unicode binds to the wide-character entry point, so paths with characters outside
    ''' the ANSI code page survive marshalling. SetLastError lets Marshal.GetLastWin32Error report
    ''' why a False return happened. The structure is passed ByRef because the call writes output
    ''' fields back into it.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="ShellExecuteEx", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function ShellExecuteEx(ByRef lpExecInfo As SHELLEXECUTEINFO) As Boolean
    End Function

#End Region

End Class
