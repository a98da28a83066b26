Partial Class MainForm
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(MainForm))
        menuMain = New MenuStrip()
        mnuFile = New ToolStripMenuItem()
        mnuFileNew = New ToolStripMenuItem()
        mnuFileExport = New ToolStripMenuItem()
        mnuFileSep1 = New ToolStripSeparator()
        mnuFileExit = New ToolStripMenuItem()
        mnuAction = New ToolStripMenuItem()
        mnuActionSearch = New ToolStripMenuItem()
        mnuActionStop = New ToolStripMenuItem()
        mnuInstall = New ToolStripMenuItem()
        mnuInstallUser = New ToolStripMenuItem()
        mnuInstallMenuContestuale = New ToolStripMenuItem()
        mnuInstallSep1 = New ToolStripSeparator()
        mnuInstallRimuoviMenu = New ToolStripMenuItem()
        mnuInstallDisinstalla = New ToolStripMenuItem()
        mnuView = New ToolStripMenuItem()
        mnuViewPreviewText = New ToolStripMenuItem()
        mnuViewPreviewHex = New ToolStripMenuItem()
        mnuHelp = New ToolStripMenuItem()
        mnuHelpCheckUpdates = New ToolStripMenuItem()
        mnuHelpSite = New ToolStripMenuItem()
        mnuHelpLicenze = New ToolStripMenuItem()
        mnuHelpSep1 = New ToolStripSeparator()
        mnuHelpAbout = New ToolStripMenuItem()
        statusMain = New StatusStrip()
        lblStatusMain = New ToolStripStatusLabel()
        lblScanned = New ToolStripStatusLabel()
        lblMatched = New ToolStripStatusLabel()
        lblElapsed = New ToolStripStatusLabel()
        pbMain = New ToolStripProgressBar()
        splitOuter = New SplitContainer()
        splitTop = New SplitContainer()
        gbSearch = New GroupBox()
        lblName = New Label()
        txtName = New ComboBox()
        btnInstallUser = New Button()
        btnMenuContestuale = New Button()
        btnSearch = New Button()
        btnStop = New Button()
        lblContent = New Label()
        txtContent = New ComboBox()
        lblMode = New Label()
        cmbMode = New ComboBox()
        chkRecursive = New CheckBox()
        chkCase = New CheckBox()
        chkWholeWord = New CheckBox()
        chkFuzzy = New CheckBox()
        chkSkipBin = New CheckBox()
        chkZip = New CheckBox()
        lblExt = New Label()
        txtExt = New TextBox()
        lblExclude = New Label()
        txtExclude = New TextBox()
        lblPaths = New Label()
        txtPaths = New TextBox()
        btnAddPath = New Button()
        btnClearPaths = New Button()
        gbFilters = New GroupBox()
        lblDate = New Label()
        chkFromDate = New CheckBox()
        dtpFromDate = New DateTimePicker()
        chkToDate = New CheckBox()
        dtpToDate = New DateTimePicker()
        lblSize = New Label()
        chkSizeFrom = New CheckBox()
        txtSizeFrom = New TextBox()
        cmbSizeFromUnit = New ComboBox()
        chkSizeTo = New CheckBox()
        txtSizeTo = New TextBox()
        cmbSizeToUnit = New ComboBox()
        splitBottom = New SplitContainer()
        lvResults = New ListView()
        colName = New ColumnHeader()
        colFolder = New ColumnHeader()
        colSize = New ColumnHeader()
        colModified = New ColumnHeader()
        colMatches = New ColumnHeader()
        colPreview = New ColumnHeader()
        lblLiveStats = New Label()
        tlpPreview = New TableLayoutPanel()
        pnlPreviewBar = New Panel()
        btnPrevMatch = New Button()
        btnNextMatch = New Button()
        lblMatchInfo = New Label()
        btnSaveFile = New Button()
        btnFullscreen = New Button()
        lblPreviewPath = New Label()
        folderBrowser = New FolderBrowserDialog()
        drainTimer = New System.Windows.Forms.Timer(components)
        tipMain = New ToolTip(components)
        menuMain.SuspendLayout()
        statusMain.SuspendLayout()
        CType(splitOuter, ComponentModel.ISupportInitialize).BeginInit()
        splitOuter.Panel1.SuspendLayout()
        splitOuter.Panel2.SuspendLayout()
        splitOuter.SuspendLayout()
        CType(splitTop, ComponentModel.ISupportInitialize).BeginInit()
        splitTop.Panel1.SuspendLayout()
        splitTop.Panel2.SuspendLayout()
        splitTop.SuspendLayout()
        gbSearch.SuspendLayout()
        gbFilters.SuspendLayout()
        CType(splitBottom, ComponentModel.ISupportInitialize).BeginInit()
        splitBottom.Panel1.SuspendLayout()
        splitBottom.Panel2.SuspendLayout()
        splitBottom.SuspendLayout()
        tlpPreview.SuspendLayout()
        pnlPreviewBar.SuspendLayout()
        SuspendLayout()
        ' 
        ' menuMain
        ' 
        menuMain.Items.AddRange(New ToolStripItem() {mnuFile, mnuAction, mnuInstall, mnuView, mnuHelp})
        menuMain.Location = New Point(0, 0)
        menuMain.Name = "menuMain"
        menuMain.Size = New Size(1450, 24)
        menuMain.TabIndex = 0
        ' 
        ' mnuFile
        ' 
        mnuFile.DropDownItems.AddRange(New ToolStripItem() {mnuFileNew, mnuFileExport, mnuFileSep1, mnuFileExit})
        mnuFile.Name = "mnuFile"
        mnuFile.Size = New Size(37, 20)
        mnuFile.Text = "&File"
        ' 
        ' mnuFileNew
        ' 
        mnuFileNew.Name = "mnuFileNew"
        mnuFileNew.ShortcutKeys = Keys.Control Or Keys.N
        mnuFileNew.Size = New Size(190, 22)
        mnuFileNew.Text = "Nuova ricerca"
        ' 
        ' mnuFileExport
        ' 
        mnuFileExport.Name = "mnuFileExport"
        mnuFileExport.Size = New Size(190, 22)
        mnuFileExport.Text = "Esporta risultati..."
        ' 
        ' mnuFileSep1
        ' 
        mnuFileSep1.Name = "mnuFileSep1"
        mnuFileSep1.Size = New Size(187, 6)
        ' 
        ' mnuFileExit
        ' 
        mnuFileExit.Name = "mnuFileExit"
        mnuFileExit.ShortcutKeys = Keys.Alt Or Keys.F4
        mnuFileExit.Size = New Size(190, 22)
        mnuFileExit.Text = "Esci"
        ' 
        ' mnuAction
        ' 
        mnuAction.DropDownItems.AddRange(New ToolStripItem() {mnuActionSearch, mnuActionStop})
        mnuAction.Name = "mnuAction"
        mnuAction.Size = New Size(55, 20)
        mnuAction.Text = "&Azione"
        ' 
        ' mnuActionSearch
        ' 
        mnuActionSearch.Name = "mnuActionSearch"
        mnuActionSearch.ShortcutKeys = Keys.F5
        mnuActionSearch.Size = New Size(178, 22)
        mnuActionSearch.Text = "Cerca"
        ' 
        ' mnuActionStop
        ' 
        mnuActionStop.Name = "mnuActionStop"
        mnuActionStop.ShortcutKeys = Keys.Shift Or Keys.F5
        mnuActionStop.Size = New Size(178, 22)
        mnuActionStop.Text = "Ferma"
        mnuActionStop.ToolTipText = "Interrompe la ricerca in corso."
        ' 
        ' mnuInstall
        ' 
        mnuInstall.DropDownItems.AddRange(New ToolStripItem() {mnuInstallUser, mnuInstallMenuContestuale, mnuInstallSep1, mnuInstallRimuoviMenu, mnuInstallDisinstalla})
        mnuInstall.Name = "mnuInstall"
        mnuInstall.Size = New Size(56, 20)
        mnuInstall.Text = "&Installa"
        ' 
        ' mnuInstallUser
        ' 
        mnuInstallUser.Name = "mnuInstallUser"
        mnuInstallUser.Size = New Size(234, 22)
        mnuInstallUser.Text = "Installa per utente corrente..."
        mnuInstallUser.ToolTipText = "Installa FileFinder per il solo utente corrente."
        ' 
        ' mnuInstallMenuContestuale
        ' 
        mnuInstallMenuContestuale.Name = "mnuInstallMenuContestuale"
        mnuInstallMenuContestuale.Size = New Size(234, 22)
        mnuInstallMenuContestuale.Text = "Configura menu contestuale..."
        mnuInstallMenuContestuale.ToolTipText = "Configura integrazione di FileFinder nel menu contestuale di Esplora risorse."
        ' 
        ' mnuInstallSep1
        ' 
        mnuInstallSep1.Name = "mnuInstallSep1"
        mnuInstallSep1.Size = New Size(231, 6)
        ' 
        ' mnuInstallRimuoviMenu
        ' 
        mnuInstallRimuoviMenu.Name = "mnuInstallRimuoviMenu"
        mnuInstallRimuoviMenu.Size = New Size(234, 22)
        mnuInstallRimuoviMenu.Text = "Rimuovi menu contestuale..."
        mnuInstallRimuoviMenu.ToolTipText = "Rimuove integrazione menu contestuale classica/moderna."
        ' 
        ' mnuInstallDisinstalla
        ' 
        mnuInstallDisinstalla.Name = "mnuInstallDisinstalla"
        mnuInstallDisinstalla.Size = New Size(234, 22)
        mnuInstallDisinstalla.Text = "Disinstalla FileFinder..."
        mnuInstallDisinstalla.ToolTipText = "Disinstalla FileFinder dal profilo utente corrente."
        ' 
        ' mnuView
        ' 
        mnuView.DropDownItems.AddRange(New ToolStripItem() {mnuViewPreviewText, mnuViewPreviewHex})
        mnuView.Name = "mnuView"
        mnuView.Size = New Size(69, 20)
        mnuView.Text = "&Visualizza"
        ' 
        ' mnuViewPreviewText
        ' 
        mnuViewPreviewText.Checked = True
        mnuViewPreviewText.CheckState = CheckState.Checked
        mnuViewPreviewText.Name = "mnuViewPreviewText"
        mnuViewPreviewText.Size = New Size(159, 22)
        mnuViewPreviewText.Text = "Anteprima testo"
        ' 
        ' mnuViewPreviewHex
        ' 
        mnuViewPreviewHex.Name = "mnuViewPreviewHex"
        mnuViewPreviewHex.Size = New Size(159, 22)
        mnuViewPreviewHex.Text = "Anteprima hex"
        ' 
        ' mnuHelp
        ' 
        mnuHelp.DropDownItems.AddRange(New ToolStripItem() {mnuHelpCheckUpdates, mnuHelpSite, mnuHelpLicenze, mnuHelpSep1, mnuHelpAbout})
        mnuHelp.Name = "mnuHelp"
        mnuHelp.Size = New Size(24, 20)
        mnuHelp.Text = "&?"
        ' 
        ' mnuHelpCheckUpdates
        ' 
        mnuHelpCheckUpdates.Name = "mnuHelpCheckUpdates"
        mnuHelpCheckUpdates.Size = New Size(213, 22)
        mnuHelpCheckUpdates.Text = "Controlla aggiornamenti..."
        ' 
        ' mnuHelpSite
        ' 
        mnuHelpSite.Name = "mnuHelpSite"
        mnuHelpSite.Size = New Size(213, 22)
        mnuHelpSite.Text = "Pagina ufficiale..."
        ' 
        ' mnuHelpLicenze
        ' 
        mnuHelpLicenze.Name = "mnuHelpLicenze"
        mnuHelpLicenze.Size = New Size(213, 22)
        mnuHelpLicenze.Text = "Licenze open source..."
        ' 
        ' mnuHelpSep1
        ' 
        mnuHelpSep1.Name = "mnuHelpSep1"
        mnuHelpSep1.Size = New Size(210, 6)
        ' 
        ' mnuHelpAbout
        ' 
        mnuHelpAbout.Name = "mnuHelpAbout"
        mnuHelpAbout.Size = New Size(213, 22)
        mnuHelpAbout.Text = "Informazioni..."
        ' 
        ' statusMain
        ' 
        statusMain.Items.AddRange(New ToolStripItem() {lblStatusMain, lblScanned, lblMatched, lblElapsed, pbMain})
        statusMain.Location = New Point(0, 752)
        statusMain.Name = "statusMain"
        statusMain.Size = New Size(1450, 24)
        statusMain.TabIndex = 2
        ' 
        ' lblStatusMain
        ' 
        lblStatusMain.Name = "lblStatusMain"
        lblStatusMain.Size = New Size(1219, 19)
        lblStatusMain.Spring = True
        lblStatusMain.Text = "Pronto"
        lblStatusMain.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' lblScanned
        ' 
        lblScanned.BorderSides = ToolStripStatusLabelBorderSides.Left Or ToolStripStatusLabelBorderSides.Top Or ToolStripStatusLabelBorderSides.Right Or ToolStripStatusLabelBorderSides.Bottom
        lblScanned.Name = "lblScanned"
        lblScanned.Size = New Size(83, 19)
        lblScanned.Text = "Scansionati: 0"
        ' 
        ' lblMatched
        ' 
        lblMatched.BorderSides = ToolStripStatusLabelBorderSides.Left Or ToolStripStatusLabelBorderSides.Top Or ToolStripStatusLabelBorderSides.Right Or ToolStripStatusLabelBorderSides.Bottom
        lblMatched.Name = "lblMatched"
        lblMatched.Size = New Size(59, 19)
        lblMatched.Text = "Trovati: 0"
        ' 
        ' lblElapsed
        ' 
        lblElapsed.BorderSides = ToolStripStatusLabelBorderSides.Left Or ToolStripStatusLabelBorderSides.Top Or ToolStripStatusLabelBorderSides.Right Or ToolStripStatusLabelBorderSides.Bottom
        lblElapsed.Name = "lblElapsed"
        lblElapsed.Size = New Size(74, 19)
        lblElapsed.Text = "00:00:00.000"
        ' 
        ' pbMain
        ' 
        pbMain.Name = "pbMain"
        pbMain.Size = New Size(140, 18)
        pbMain.Style = ProgressBarStyle.Marquee
        pbMain.Visible = False
        ' 
        ' splitOuter
        ' 
        splitOuter.Dock = DockStyle.Fill
        splitOuter.FixedPanel = FixedPanel.Panel1
        splitOuter.Location = New Point(0, 24)
        splitOuter.Name = "splitOuter"
        splitOuter.Orientation = Orientation.Horizontal
        ' 
        ' splitOuter.Panel1
        ' 
        splitOuter.Panel1.Controls.Add(splitTop)
        splitOuter.Panel1MinSize = 170
        ' 
        ' splitOuter.Panel2
        ' 
        splitOuter.Panel2.Controls.Add(splitBottom)
        splitOuter.Panel2MinSize = 200
        splitOuter.Size = New Size(1450, 728)
        splitOuter.SplitterDistance = 170
        splitOuter.SplitterWidth = 6
        splitOuter.TabIndex = 1
        ' 
        ' splitTop
        ' 
        splitTop.Dock = DockStyle.Fill
        splitTop.FixedPanel = FixedPanel.Panel2
        splitTop.Location = New Point(0, 0)
        splitTop.Name = "splitTop"
        ' 
        ' splitTop.Panel1
        ' 
        splitTop.Panel1.Controls.Add(gbSearch)
        splitTop.Panel1MinSize = 500
        ' 
        ' splitTop.Panel2
        ' 
        splitTop.Panel2.Controls.Add(gbFilters)
        splitTop.Panel2MinSize = 260
        splitTop.Size = New Size(1450, 170)
        splitTop.SplitterDistance = 1082
        splitTop.SplitterWidth = 6
        splitTop.TabIndex = 0
        ' 
        ' gbSearch
        ' 
        gbSearch.Controls.Add(lblName)
        gbSearch.Controls.Add(txtName)
        gbSearch.Controls.Add(btnInstallUser)
        gbSearch.Controls.Add(btnMenuContestuale)
        gbSearch.Controls.Add(btnSearch)
        gbSearch.Controls.Add(btnStop)
        gbSearch.Controls.Add(lblContent)
        gbSearch.Controls.Add(txtContent)
        gbSearch.Controls.Add(lblMode)
        gbSearch.Controls.Add(cmbMode)
        gbSearch.Controls.Add(chkRecursive)
        gbSearch.Controls.Add(chkCase)
        gbSearch.Controls.Add(chkWholeWord)
        gbSearch.Controls.Add(chkFuzzy)
        gbSearch.Controls.Add(chkSkipBin)
        gbSearch.Controls.Add(chkZip)
        gbSearch.Controls.Add(lblExt)
        gbSearch.Controls.Add(txtExt)
        gbSearch.Controls.Add(lblExclude)
        gbSearch.Controls.Add(txtExclude)
        gbSearch.Controls.Add(lblPaths)
        gbSearch.Controls.Add(txtPaths)
        gbSearch.Controls.Add(btnAddPath)
        gbSearch.Controls.Add(btnClearPaths)
        gbSearch.Dock = DockStyle.Fill
        gbSearch.Location = New Point(0, 0)
        gbSearch.Name = "gbSearch"
        gbSearch.Padding = New Padding(8, 6, 8, 8)
        gbSearch.Size = New Size(1082, 170)
        gbSearch.TabIndex = 0
        gbSearch.TabStop = False
        gbSearch.Text = "Ricerca"
        ' 
        ' lblName
        ' 
        lblName.Location = New Point(12, 25)
        lblName.Name = "lblName"
        lblName.Size = New Size(75, 19)
        lblName.TabIndex = 0
        lblName.Text = "Nome file:"
        lblName.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' txtName
        ' 
        txtName.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        txtName.FormattingEnabled = True
        txtName.Location = New Point(90, 22)
        txtName.Name = "txtName"
        txtName.Size = New Size(512, 23)
        txtName.TabIndex = 1
        tipMain.SetToolTip(txtName, "Pattern nome file (anche wildcard: *.txt;report*).")
        ' 
        ' btnInstallUser
        ' 
        btnInstallUser.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnInstallUser.Font = New Font("Segoe UI Semibold", 9F, FontStyle.Bold)
        btnInstallUser.Location = New Point(608, 20)
        btnInstallUser.Name = "btnInstallUser"
        btnInstallUser.Size = New Size(138, 26)
        btnInstallUser.TabIndex = 22
        btnInstallUser.Text = "Installa programma"
        tipMain.SetToolTip(btnInstallUser, "Installa FileFinder nel profilo utente corrente.")
        btnInstallUser.UseVisualStyleBackColor = True
        ' 
        ' btnMenuContestuale
        ' 
        btnMenuContestuale.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnMenuContestuale.Font = New Font("Segoe UI Semibold", 9F, FontStyle.Bold)
        btnMenuContestuale.Location = New Point(752, 20)
        btnMenuContestuale.Name = "btnMenuContestuale"
        btnMenuContestuale.Size = New Size(138, 26)
        btnMenuContestuale.TabIndex = 23
        btnMenuContestuale.Text = "Menu contestuale..."
        tipMain.SetToolTip(btnMenuContestuale, "Configura integrazione Explorer: menu contestuale classico/moderno.")
        btnMenuContestuale.UseVisualStyleBackColor = True
        ' 
        ' btnSearch
        ' 
        btnSearch.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnSearch.Location = New Point(896, 20)
        btnSearch.Name = "btnSearch"
        btnSearch.Size = New Size(82, 26)
        btnSearch.TabIndex = 2
        btnSearch.Text = "Cerca"
        tipMain.SetToolTip(btnSearch, "Avvia la ricerca (F5).")
        btnSearch.UseVisualStyleBackColor = True
        ' 
        ' btnStop
        ' 
        btnStop.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnStop.Enabled = False
        btnStop.Location = New Point(984, 20)
        btnStop.Name = "btnStop"
        btnStop.Size = New Size(82, 26)
        btnStop.TabIndex = 3
        btnStop.Text = "Ferma"
        tipMain.SetToolTip(btnStop, "Interrompe la ricerca in corso (Shift+F5).")
        btnStop.UseVisualStyleBackColor = True
        ' 
        ' lblContent
        ' 
        lblContent.Location = New Point(12, 53)
        lblContent.Name = "lblContent"
        lblContent.Size = New Size(75, 19)
        lblContent.TabIndex = 4
        lblContent.Text = "Contenuto:"
        lblContent.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' txtContent
        ' 
        txtContent.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        txtContent.FormattingEnabled = True
        txtContent.Location = New Point(90, 50)
        txtContent.Name = "txtContent"
        txtContent.Size = New Size(976, 23)
        txtContent.TabIndex = 5
        tipMain.SetToolTip(txtContent, "Testo o pattern da cercare nel contenuto file.")
        ' 
        ' lblMode
        ' 
        lblMode.Location = New Point(12, 81)
        lblMode.Name = "lblMode"
        lblMode.Size = New Size(75, 19)
        lblMode.TabIndex = 6
        lblMode.Text = "Modalità:"
        lblMode.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' cmbMode
        ' 
        cmbMode.DropDownStyle = ComboBoxStyle.DropDownList
        cmbMode.FormattingEnabled = True
        cmbMode.Items.AddRange(New Object() {"Letterale", "Regex", "Wildcard", "Query booleana", "Prossimità"})
        cmbMode.Location = New Point(90, 78)
        cmbMode.Name = "cmbMode"
        cmbMode.Size = New Size(180, 23)
        cmbMode.TabIndex = 7
        tipMain.SetToolTip(cmbMode, "Modalità ricerca contenuto: letterale, regex o wildcard.")
        ' 
        ' chkRecursive
        ' 
        chkRecursive.AutoSize = True
        chkRecursive.Checked = True
        chkRecursive.CheckState = CheckState.Checked
        chkRecursive.Location = New Point(285, 81)
        chkRecursive.Name = "chkRecursive"
        chkRecursive.Size = New Size(74, 19)
        chkRecursive.TabIndex = 8
        chkRecursive.Text = "Ricorsivo"
        chkRecursive.UseVisualStyleBackColor = True
        ' 
        ' chkCase
        ' 
        chkCase.AutoSize = True
        chkCase.Location = New Point(370, 81)
        chkCase.Name = "chkCase"
        chkCase.Size = New Size(40, 19)
        chkCase.TabIndex = 9
        chkCase.Text = "Aa"
        chkCase.UseVisualStyleBackColor = True
        ' 
        ' chkWholeWord
        ' 
        chkWholeWord.AutoSize = True
        chkWholeWord.Location = New Point(420, 81)
        chkWholeWord.Name = "chkWholeWord"
        chkWholeWord.Size = New Size(92, 19)
        chkWholeWord.TabIndex = 10
        chkWholeWord.Text = "Parola intera"
        chkWholeWord.UseVisualStyleBackColor = True
        ' 
        ' chkFuzzy
        ' 
        chkFuzzy.AutoSize = True
        chkFuzzy.Enabled = False
        chkFuzzy.Location = New Point(520, 81)
        chkFuzzy.Name = "chkFuzzy"
        chkFuzzy.Size = New Size(55, 19)
        chkFuzzy.TabIndex = 11
        chkFuzzy.Text = "Fuzzy"
        chkFuzzy.UseVisualStyleBackColor = True
        ' 
        ' chkSkipBin
        ' 
        chkSkipBin.AutoSize = True
        chkSkipBin.Checked = True
        chkSkipBin.CheckState = CheckState.Checked
        chkSkipBin.Location = New Point(585, 81)
        chkSkipBin.Name = "chkSkipBin"
        chkSkipBin.Size = New Size(84, 19)
        chkSkipBin.TabIndex = 12
        chkSkipBin.Text = "Salta binari"
        chkSkipBin.UseVisualStyleBackColor = True
        ' 
        ' chkZip
        ' 
        chkZip.AutoSize = True
        chkZip.Enabled = False
        chkZip.Location = New Point(680, 81)
        chkZip.Name = "chkZip"
        chkZip.Size = New Size(89, 19)
        chkZip.TabIndex = 13
        chkZip.Text = "Cerca in ZIP"
        chkZip.UseVisualStyleBackColor = True
        ' 
        ' lblExt
        ' 
        lblExt.Location = New Point(12, 111)
        lblExt.Name = "lblExt"
        lblExt.Size = New Size(75, 19)
        lblExt.TabIndex = 14
        lblExt.Text = "Estensioni:"
        lblExt.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' txtExt
        ' 
        txtExt.Location = New Point(90, 108)
        txtExt.Name = "txtExt"
        txtExt.Size = New Size(380, 23)
        txtExt.TabIndex = 15
        tipMain.SetToolTip(txtExt, "Estensioni incluse, separate da ';' (es. *.txt;*.log).")
        ' 
        ' lblExclude
        ' 
        lblExclude.Location = New Point(485, 111)
        lblExclude.Name = "lblExclude"
        lblExclude.Size = New Size(55, 19)
        lblExclude.TabIndex = 16
        lblExclude.Text = "Escludi:"
        lblExclude.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' txtExclude
        ' 
        txtExclude.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        txtExclude.Location = New Point(545, 108)
        txtExclude.Name = "txtExclude"
        txtExclude.Size = New Size(521, 23)
        txtExclude.TabIndex = 17
        tipMain.SetToolTip(txtExclude, "Pattern nomi file/cartelle da escludere.")
        ' 
        ' lblPaths
        ' 
        lblPaths.Location = New Point(12, 143)
        lblPaths.Name = "lblPaths"
        lblPaths.Size = New Size(75, 19)
        lblPaths.TabIndex = 18
        lblPaths.Text = "Percorsi:"
        lblPaths.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' txtPaths
        ' 
        txtPaths.AllowDrop = True
        txtPaths.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        txtPaths.Font = New Font("Consolas", 9F)
        txtPaths.Location = New Point(90, 140)
        txtPaths.Name = "txtPaths"
        txtPaths.Size = New Size(756, 22)
        txtPaths.TabIndex = 19
        tipMain.SetToolTip(txtPaths, "Percorsi ricerca separati da ';'. Supporta drag&drop.")
        ' 
        ' btnAddPath
        ' 
        btnAddPath.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnAddPath.Location = New Point(860, 138)
        btnAddPath.Name = "btnAddPath"
        btnAddPath.Size = New Size(116, 26)
        btnAddPath.TabIndex = 20
        btnAddPath.Text = "Aggiungi cartella..."
        tipMain.SetToolTip(btnAddPath, "Aggiunge una cartella all'elenco percorsi.")
        btnAddPath.UseVisualStyleBackColor = True
        ' 
        ' btnClearPaths
        ' 
        btnClearPaths.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnClearPaths.Location = New Point(985, 138)
        btnClearPaths.Name = "btnClearPaths"
        btnClearPaths.Size = New Size(81, 26)
        btnClearPaths.TabIndex = 21
        btnClearPaths.Text = "Svuota"
        tipMain.SetToolTip(btnClearPaths, "Svuota i percorsi selezionati.")
        btnClearPaths.UseVisualStyleBackColor = True
        ' 
        ' gbFilters
        ' 
        gbFilters.Controls.Add(lblDate)
        gbFilters.Controls.Add(chkFromDate)
        gbFilters.Controls.Add(dtpFromDate)
        gbFilters.Controls.Add(chkToDate)
        gbFilters.Controls.Add(dtpToDate)
        gbFilters.Controls.Add(lblSize)
        gbFilters.Controls.Add(chkSizeFrom)
        gbFilters.Controls.Add(txtSizeFrom)
        gbFilters.Controls.Add(cmbSizeFromUnit)
        gbFilters.Controls.Add(chkSizeTo)
        gbFilters.Controls.Add(txtSizeTo)
        gbFilters.Controls.Add(cmbSizeToUnit)
        gbFilters.Dock = DockStyle.Fill
        gbFilters.Location = New Point(0, 0)
        gbFilters.Name = "gbFilters"
        gbFilters.Padding = New Padding(8, 6, 8, 8)
        gbFilters.Size = New Size(362, 170)
        gbFilters.TabIndex = 0
        gbFilters.TabStop = False
        gbFilters.Text = "Filtri"
        ' 
        ' lblDate
        ' 
        lblDate.Font = New Font("Segoe UI Semibold", 9F, FontStyle.Bold)
        lblDate.Location = New Point(3, 25)
        lblDate.Name = "lblDate"
        lblDate.Size = New Size(120, 19)
        lblDate.TabIndex = 0
        lblDate.Text = "Data modifica:"
        lblDate.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' chkFromDate
        ' 
        chkFromDate.AutoSize = True
        chkFromDate.Location = New Point(11, 50)
        chkFromDate.Name = "chkFromDate"
        chkFromDate.Size = New Size(39, 19)
        chkFromDate.TabIndex = 1
        chkFromDate.Text = "da"
        chkFromDate.UseVisualStyleBackColor = True
        ' 
        ' dtpFromDate
        ' 
        dtpFromDate.Enabled = False
        dtpFromDate.Format = DateTimePickerFormat.Short
        dtpFromDate.Location = New Point(56, 48)
        dtpFromDate.Name = "dtpFromDate"
        dtpFromDate.Size = New Size(102, 23)
        dtpFromDate.TabIndex = 2
        ' 
        ' chkToDate
        ' 
        chkToDate.AutoSize = True
        chkToDate.Location = New Point(168, 50)
        chkToDate.Name = "chkToDate"
        chkToDate.Size = New Size(32, 19)
        chkToDate.TabIndex = 3
        chkToDate.Text = "a"
        chkToDate.UseVisualStyleBackColor = True
        ' 
        ' dtpToDate
        ' 
        dtpToDate.Enabled = False
        dtpToDate.Format = DateTimePickerFormat.Short
        dtpToDate.Location = New Point(213, 48)
        dtpToDate.Name = "dtpToDate"
        dtpToDate.Size = New Size(102, 23)
        dtpToDate.TabIndex = 4
        ' 
        ' lblSize
        ' 
        lblSize.Font = New Font("Segoe UI Semibold", 9F, FontStyle.Bold)
        lblSize.Location = New Point(3, 80)
        lblSize.Name = "lblSize"
        lblSize.Size = New Size(120, 19)
        lblSize.TabIndex = 5
        lblSize.Text = "Dimensione:"
        lblSize.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' chkSizeFrom
        ' 
        chkSizeFrom.AutoSize = True
        chkSizeFrom.Location = New Point(9, 106)
        chkSizeFrom.Name = "chkSizeFrom"
        chkSizeFrom.Size = New Size(34, 19)
        chkSizeFrom.TabIndex = 6
        chkSizeFrom.Text = "≥"
        chkSizeFrom.UseVisualStyleBackColor = True
        ' 
        ' txtSizeFrom
        ' 
        txtSizeFrom.Enabled = False
        txtSizeFrom.Location = New Point(43, 104)
        txtSizeFrom.Name = "txtSizeFrom"
        txtSizeFrom.Size = New Size(58, 23)
        txtSizeFrom.TabIndex = 7
        txtSizeFrom.TextAlign = HorizontalAlignment.Right
        tipMain.SetToolTip(txtSizeFrom, "Dimensione minima file.")
        ' 
        ' cmbSizeFromUnit
        ' 
        cmbSizeFromUnit.DropDownStyle = ComboBoxStyle.DropDownList
        cmbSizeFromUnit.Enabled = False
        cmbSizeFromUnit.FormattingEnabled = True
        cmbSizeFromUnit.Items.AddRange(New Object() {"B", "KB", "MB", "GB"})
        cmbSizeFromUnit.Location = New Point(107, 104)
        cmbSizeFromUnit.Name = "cmbSizeFromUnit"
        cmbSizeFromUnit.Size = New Size(60, 23)
        cmbSizeFromUnit.TabIndex = 8
        tipMain.SetToolTip(cmbSizeFromUnit, "Unità per dimensione minima.")
        ' 
        ' chkSizeTo
        ' 
        chkSizeTo.AutoSize = True
        chkSizeTo.Location = New Point(175, 106)
        chkSizeTo.Name = "chkSizeTo"
        chkSizeTo.Size = New Size(34, 19)
        chkSizeTo.TabIndex = 9
        chkSizeTo.Text = "≤"
        chkSizeTo.UseVisualStyleBackColor = True
        ' 
        ' txtSizeTo
        ' 
        txtSizeTo.Enabled = False
        txtSizeTo.Location = New Point(209, 104)
        txtSizeTo.Name = "txtSizeTo"
        txtSizeTo.Size = New Size(58, 23)
        txtSizeTo.TabIndex = 10
        txtSizeTo.TextAlign = HorizontalAlignment.Right
        tipMain.SetToolTip(txtSizeTo, "Dimensione massima file.")
        ' 
        ' cmbSizeToUnit
        ' 
        cmbSizeToUnit.DropDownStyle = ComboBoxStyle.DropDownList
        cmbSizeToUnit.Enabled = False
        cmbSizeToUnit.FormattingEnabled = True
        cmbSizeToUnit.Items.AddRange(New Object() {"B", "KB", "MB", "GB"})
        cmbSizeToUnit.Location = New Point(273, 104)
        cmbSizeToUnit.Name = "cmbSizeToUnit"
        cmbSizeToUnit.Size = New Size(60, 23)
        cmbSizeToUnit.TabIndex = 11
        tipMain.SetToolTip(cmbSizeToUnit, "Unità per dimensione massima.")
        ' 
        ' splitBottom
        ' 
        splitBottom.Dock = DockStyle.Fill
        splitBottom.Location = New Point(0, 0)
        splitBottom.Name = "splitBottom"
        ' 
        ' splitBottom.Panel1
        ' 
        splitBottom.Panel1.Controls.Add(lvResults)
        splitBottom.Panel1.Controls.Add(lblLiveStats)
        splitBottom.Panel1MinSize = 250
        ' 
        ' splitBottom.Panel2
        ' 
        splitBottom.Panel2.Controls.Add(tlpPreview)
        splitBottom.Panel2MinSize = 250
        splitBottom.Size = New Size(1450, 552)
        splitBottom.SplitterDistance = 723
        splitBottom.SplitterWidth = 6
        splitBottom.TabIndex = 0
        ' 
        ' lvResults
        ' 
        lvResults.Columns.AddRange(New ColumnHeader() {colName, colFolder, colSize, colModified, colMatches, colPreview})
        lvResults.Dock = DockStyle.Fill
        lvResults.FullRowSelect = True
        lvResults.Location = New Point(0, 28)
        lvResults.Name = "lvResults"
        lvResults.ShowItemToolTips = True
        lvResults.Size = New Size(723, 524)
        lvResults.TabIndex = 0
        lvResults.UseCompatibleStateImageBehavior = False
        lvResults.View = View.Details
        lvResults.VirtualMode = True
        ' 
        ' colName
        ' 
        colName.Text = "Nome file"
        colName.Width = 180
        ' 
        ' colFolder
        ' 
        colFolder.Text = "Cartella"
        colFolder.Width = 220
        ' 
        ' colSize
        ' 
        colSize.Text = "Dim."
        colSize.TextAlign = HorizontalAlignment.Right
        colSize.Width = 70
        ' 
        ' colModified
        ' 
        colModified.Text = "Modificato"
        colModified.Width = 120
        ' 
        ' colMatches
        ' 
        colMatches.Text = "#"
        colMatches.TextAlign = HorizontalAlignment.Right
        colMatches.Width = 40
        ' 
        ' colPreview
        ' 
        colPreview.Text = "Anteprima"
        colPreview.Width = 400
        ' 
        ' lblLiveStats
        ' 
        lblLiveStats.Dock = DockStyle.Top
        lblLiveStats.Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold)
        lblLiveStats.Location = New Point(0, 0)
        lblLiveStats.Name = "lblLiveStats"
        lblLiveStats.Padding = New Padding(8, 6, 8, 6)
        lblLiveStats.Size = New Size(723, 28)
        lblLiveStats.TabIndex = 1
        lblLiveStats.Text = "Pronto"
        lblLiveStats.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' tlpPreview
        ' 
        tlpPreview.ColumnCount = 1
        tlpPreview.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        tlpPreview.Controls.Add(pnlPreviewBar, 0, 0)
        tlpPreview.Dock = DockStyle.Fill
        tlpPreview.Location = New Point(0, 0)
        tlpPreview.Name = "tlpPreview"
        tlpPreview.RowCount = 2
        tlpPreview.RowStyles.Add(New RowStyle(SizeType.Absolute, 34F))
        tlpPreview.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        tlpPreview.Size = New Size(721, 552)
        tlpPreview.TabIndex = 0
        ' 
        ' pnlPreviewBar
        ' 
        pnlPreviewBar.Controls.Add(btnPrevMatch)
        pnlPreviewBar.Controls.Add(btnNextMatch)
        pnlPreviewBar.Controls.Add(lblMatchInfo)
        pnlPreviewBar.Controls.Add(btnSaveFile)
        pnlPreviewBar.Controls.Add(btnFullscreen)
        pnlPreviewBar.Controls.Add(lblPreviewPath)
        pnlPreviewBar.Dock = DockStyle.Fill
        pnlPreviewBar.Location = New Point(3, 3)
        pnlPreviewBar.Name = "pnlPreviewBar"
        pnlPreviewBar.Size = New Size(715, 28)
        pnlPreviewBar.TabIndex = 0
        ' 
        ' btnPrevMatch
        ' 
        btnPrevMatch.Enabled = False
        btnPrevMatch.Location = New Point(0, 2)
        btnPrevMatch.Name = "btnPrevMatch"
        btnPrevMatch.Size = New Size(30, 24)
        btnPrevMatch.TabIndex = 0
        btnPrevMatch.Text = "◀"
        tipMain.SetToolTip(btnPrevMatch, "Vai al match precedente.")
        btnPrevMatch.UseVisualStyleBackColor = True
        ' 
        ' btnNextMatch
        ' 
        btnNextMatch.Enabled = False
        btnNextMatch.Location = New Point(33, 2)
        btnNextMatch.Name = "btnNextMatch"
        btnNextMatch.Size = New Size(30, 24)
        btnNextMatch.TabIndex = 1
        btnNextMatch.Text = "▶"
        tipMain.SetToolTip(btnNextMatch, "Vai al match successivo.")
        btnNextMatch.UseVisualStyleBackColor = True
        ' 
        ' lblMatchInfo
        ' 
        lblMatchInfo.Location = New Point(69, 2)
        lblMatchInfo.Name = "lblMatchInfo"
        lblMatchInfo.Size = New Size(70, 24)
        lblMatchInfo.TabIndex = 2
        lblMatchInfo.Text = "0 / 0"
        lblMatchInfo.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' btnSaveFile
        ' 
        btnSaveFile.Enabled = False
        btnSaveFile.Location = New Point(145, 2)
        btnSaveFile.Name = "btnSaveFile"
        btnSaveFile.Size = New Size(90, 24)
        btnSaveFile.TabIndex = 3
        btnSaveFile.Text = "Salva (Ctrl+S)"
        tipMain.SetToolTip(btnSaveFile, "Salva il file in anteprima (Ctrl+S).")
        btnSaveFile.UseVisualStyleBackColor = True
        ' 
        ' btnFullscreen
        ' 
        btnFullscreen.Location = New Point(238, 2)
        btnFullscreen.Name = "btnFullscreen"
        btnFullscreen.Size = New Size(130, 24)
        btnFullscreen.TabIndex = 4
        btnFullscreen.Text = "Schermo intero (F11)"
        tipMain.SetToolTip(btnFullscreen, "Apri editor a schermo intero (F11).")
        btnFullscreen.UseVisualStyleBackColor = True
        ' 
        ' lblPreviewPath
        ' 
        lblPreviewPath.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        lblPreviewPath.AutoEllipsis = True
        lblPreviewPath.Location = New Point(375, 2)
        lblPreviewPath.Name = "lblPreviewPath"
        lblPreviewPath.Size = New Size(337, 24)
        lblPreviewPath.TabIndex = 5
        lblPreviewPath.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' folderBrowser
        ' 
        folderBrowser.Description = "Seleziona una cartella da includere nella ricerca"
        ' 
        ' MainForm
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1450, 776)
        Controls.Add(splitOuter)
        Controls.Add(statusMain)
        Controls.Add(menuMain)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        MainMenuStrip = menuMain
        MinimumSize = New Size(900, 540)
        Name = "MainForm"
        StartPosition = FormStartPosition.CenterScreen
        Text = "FileFinder"
        menuMain.ResumeLayout(False)
        menuMain.PerformLayout()
        statusMain.ResumeLayout(False)
        statusMain.PerformLayout()
        splitOuter.Panel1.ResumeLayout(False)
        splitOuter.Panel2.ResumeLayout(False)
        CType(splitOuter, ComponentModel.ISupportInitialize).EndInit()
        splitOuter.ResumeLayout(False)
        splitTop.Panel1.ResumeLayout(False)
        splitTop.Panel2.ResumeLayout(False)
        CType(splitTop, ComponentModel.ISupportInitialize).EndInit()
        splitTop.ResumeLayout(False)
        gbSearch.ResumeLayout(False)
        gbSearch.PerformLayout()
        gbFilters.ResumeLayout(False)
        gbFilters.PerformLayout()
        splitBottom.Panel1.ResumeLayout(False)
        splitBottom.Panel2.ResumeLayout(False)
        CType(splitBottom, ComponentModel.ISupportInitialize).EndInit()
        splitBottom.ResumeLayout(False)
        tlpPreview.ResumeLayout(False)
        pnlPreviewBar.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub
End Class
