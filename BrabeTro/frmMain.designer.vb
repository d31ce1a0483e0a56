<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.MenuStrip = New System.Windows.Forms.MenuStrip()
        Me.ToolStrip = New System.Windows.Forms.ToolStrip()
        Me.StatusStrip = New System.Windows.Forms.StatusStrip()
        Me.TSSLbl = New System.Windows.Forms.ToolStripStatusLabel()
        Me.sbpbar1 = New System.Windows.Forms.ToolStripProgressBar()
        Me.cmnuB = New System.Windows.Forms.ContextMenuStrip()
        Me.cmnuCopyMove = New System.Windows.Forms.ContextMenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.NewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGetPicturesFromCamera = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTwain = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTwainSelectSource = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTwainAcquire = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSave = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSaveAs = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSaveAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator14 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSearch = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSearchReplace = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuPrintOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.PrintToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPageSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSetMarginsToHardMargin = New System.Windows.Forms.ToolStripMenuItem()
        Me.PrintPreviewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator13 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuImportLang = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEditLang = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UndoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RedoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.CutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PasteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRename = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator12 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuRotateRight = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRotateLeft = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRotate180 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAutoRotate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSend = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSendSelection = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSendChecked = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuConvertRaw = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuResize = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNumber = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.SelectAllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUncheck = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCheckSelected = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelectChecked = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPicturesPerPrint = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpenWith = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddApplication = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuStartViewer = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDefaultApp = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpenWithDefaultAutoStart = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuProperties = New System.Windows.Forms.ToolStripMenuItem()
        Me.ViewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolBarToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusBarToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FoldersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuShowSubfolders = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVirtual = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLoadImages = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSort = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRepeatSort = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRefresh = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuShowPicturesFTPWebDav = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFavorites = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddFav = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFavAddFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSep = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OptionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOptionsMono = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMultiTask = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLanguage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLangDeutsch = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLangEnglish = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDataBase = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNewDB = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpenDatabase = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportDatabase = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSearchDatabase = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClearUndo = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWIA = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWIAScan = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRegisterShellExtension = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRemoveShellExtension = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddAutoPlayHandler = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRemoveAutoPlayHandler = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddWIACameraImport = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRemoveWIAHandler = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRemoveCameraHandler = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUpdate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuThrowEx = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContentsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.IndexToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SearchToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDonate = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BackToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.ForwardToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.btnDirUp = New System.Windows.Forms.ToolStripButton()
        Me.FoldersToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.ListViewToolStripButton = New System.Windows.Forms.ToolStripDropDownButton()
        Me.DetailsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LargeIconsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnDelete = New System.Windows.Forms.ToolStripButton()
        Me.ScanToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.cmnuBHide = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuMove = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuCopyMoveCancel = New System.Windows.Forms.ToolStripMenuItem()
        Me.SplitContainer = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.clsTV = New prjFTP.clsFTPFolderTreeview()
        Me.clsTVData = New clsPPData.clsPPDataTreeview()
        Me.Listview = New clsPPData.clsPictureDataListview()
        Me.PageSetupDialog1 = New System.Windows.Forms.PageSetupDialog()
        Me.PrintDialog1 = New System.Windows.Forms.PrintDialog()
        Me.PrintDocument1 = New System.Drawing.Printing.PrintDocument()
        Me.cdlg1 = New System.Windows.Forms.OpenFileDialog()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.Help = New System.Windows.Forms.HelpProvider()
        Me.TEnableMenus = New System.Windows.Forms.Timer(Me.components)
        Me.MenuStrip.SuspendLayout()
        Me.ToolStrip.SuspendLayout()
        Me.StatusStrip.SuspendLayout()
        Me.cmnuB.SuspendLayout()
        Me.cmnuCopyMove.SuspendLayout()
        CType(Me.SplitContainer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer.Panel1.SuspendLayout()
        Me.SplitContainer.Panel2.SuspendLayout()
        Me.SplitContainer.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip
        '
        Me.MenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.EditToolStripMenuItem, Me.ViewToolStripMenuItem, Me.mnuFavorites, Me.ToolsToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.MenuStrip.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip.Name = "MenuStrip"
        Me.MenuStrip.Size = New System.Drawing.Size(800, 24)
        Me.MenuStrip.TabIndex = 0
        '
        'ToolStrip
        '
        Me.ToolStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BackToolStripButton, Me.ForwardToolStripButton, Me.btnDirUp, Me.FoldersToolStripButton, Me.ListViewToolStripButton, Me.btnDelete, Me.ScanToolStripButton})
        Me.ToolStrip.Location = New System.Drawing.Point(0, 24)
        Me.ToolStrip.Name = "ToolStrip"
        Me.ToolStrip.Size = New System.Drawing.Size(800, 25)
        Me.ToolStrip.TabIndex = 1
        '
        'StatusStrip
        '
        Me.StatusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSSLbl, Me.sbpbar1})
        Me.StatusStrip.Location = New System.Drawing.Point(0, 578)
        Me.StatusStrip.Name = "StatusStrip"
        Me.StatusStrip.Size = New System.Drawing.Size(800, 22)
        Me.StatusStrip.TabIndex = 3
        '
        'TSSLbl
        '
        Me.TSSLbl.AutoSize = False
        Me.TSSLbl.Name = "TSSLbl"
        Me.TSSLbl.Size = New System.Drawing.Size(400, 17)
        Me.TSSLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'sbpbar1
        '
        Me.sbpbar1.Name = "sbpbar1"
        Me.sbpbar1.Size = New System.Drawing.Size(350, 16)
        '
        'cmnuB
        '
        Me.cmnuB.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmnuBHide})
        Me.cmnuB.Name = "cmnuB"
        '
        'cmnuCopyMove
        '
        Me.cmnuCopyMove.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmnuCopy, Me.cmnuMove, Me.cmnuCopyMoveCancel})
        Me.cmnuCopyMove.Name = "cmnuCopyMove"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NewToolStripMenuItem, Me.OpenToolStripMenuItem, Me.mnuGetPicturesFromCamera, Me.mnuTwain, Me.ToolStripSeparator1, Me.mnuSave, Me.mnuSaveAs, Me.mnuSaveAll, Me.ToolStripSeparator14, Me.mnuSearch, Me.mnuSearchReplace, Me.ToolStripSeparator2, Me.mnuPrintOptions, Me.PrintToolStripMenuItem, Me.mnuPageSetup, Me.mnuSetMarginsToHardMargin, Me.PrintPreviewToolStripMenuItem, Me.ToolStripSeparator13, Me.mnuImportLang, Me.mnuEditLang, Me.ToolStripSeparator3, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Text = "&Datei"
        '
        'NewToolStripMenuItem
        '
        Me.NewToolStripMenuItem.Name = "NewToolStripMenuItem"
        Me.NewToolStripMenuItem.Text = "&Neuer Ordner"
        '
        'OpenToolStripMenuItem
        '
        Me.OpenToolStripMenuItem.Name = "OpenToolStripMenuItem"
        Me.OpenToolStripMenuItem.Text = "Ö&ffnen"
        '
        'mnuGetPicturesFromCamera
        '
        Me.mnuGetPicturesFromCamera.Name = "mnuGetPicturesFromCamera"
        Me.mnuGetPicturesFromCamera.Text = "Bilder von der &Kamera holen"
        '
        'mnuTwain
        '
        Me.mnuTwain.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTwainSelectSource, Me.mnuTwainAcquire})
        Me.mnuTwain.Name = "mnuTwain"
        Me.mnuTwain.Text = "&Twain"
        '
        'mnuTwainSelectSource
        '
        Me.mnuTwainSelectSource.Name = "mnuTwainSelectSource"
        Me.mnuTwainSelectSource.Text = "&Quelle wählen"
        '
        'mnuTwainAcquire
        '
        Me.mnuTwainAcquire.Name = "mnuTwainAcquire"
        Me.mnuTwainAcquire.Text = "&Scannen"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        '
        'mnuSave
        '
        Me.mnuSave.Name = "mnuSave"
        Me.mnuSave.Text = "&Speichern"
        '
        'mnuSaveAs
        '
        Me.mnuSaveAs.Name = "mnuSaveAs"
        Me.mnuSaveAs.Text = "Speichern &unter"
        '
        'mnuSaveAll
        '
        Me.mnuSaveAll.Name = "mnuSaveAll"
        Me.mnuSaveAll.Text = "&Alle speichern"
        '
        'ToolStripSeparator14
        '
        Me.ToolStripSeparator14.Name = "ToolStripSeparator14"
        '
        'mnuSearch
        '
        Me.mnuSearch.Name = "mnuSearch"
        Me.mnuSearch.Text = "Dateien &suchen"
        '
        'mnuSearchReplace
        '
        Me.mnuSearchReplace.Name = "mnuSearchReplace"
        Me.mnuSearchReplace.Text = "Suchen und &ersetzen"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        '
        'mnuPrintOptions
        '
        Me.mnuPrintOptions.Name = "mnuPrintOptions"
        Me.mnuPrintOptions.Text = "Druck&optionen"
        '
        'PrintToolStripMenuItem
        '
        Me.PrintToolStripMenuItem.Name = "PrintToolStripMenuItem"
        Me.PrintToolStripMenuItem.Text = "&Drucken"
        '
        'mnuPageSetup
        '
        Me.mnuPageSetup.Name = "mnuPageSetup"
        Me.mnuPageSetup.Text = "Seite &einrichten"
        '
        'mnuSetMarginsToHardMargin
        '
        Me.mnuSetMarginsToHardMargin.Name = "mnuSetMarginsToHardMargin"
        Me.mnuSetMarginsToHardMargin.Text = "&Ränder auf Druckbereich setzen"
        '
        'PrintPreviewToolStripMenuItem
        '
        Me.PrintPreviewToolStripMenuItem.Name = "PrintPreviewToolStripMenuItem"
        Me.PrintPreviewToolStripMenuItem.Text = "Druck&voransicht"
        '
        'ToolStripSeparator13
        '
        Me.ToolStripSeparator13.Name = "ToolStripSeparator13"
        '
        'mnuImportLang
        '
        Me.mnuImportLang.Name = "mnuImportLang"
        Me.mnuImportLang.Text = "Sprache &importieren"
        '
        'mnuEditLang
        '
        Me.mnuEditLang.Name = "mnuEditLang"
        Me.mnuEditLang.Text = "Sprache &bearbeiten"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Text = "&Beenden"
        '
        'EditToolStripMenuItem
        '
        Me.EditToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.UndoToolStripMenuItem, Me.RedoToolStripMenuItem, Me.ToolStripSeparator4, Me.CutToolStripMenuItem, Me.CopyToolStripMenuItem, Me.PasteToolStripMenuItem, Me.ToolStripSeparator11, Me.mnuDelete, Me.mnuRename, Me.ToolStripSeparator12, Me.mnuRotateRight, Me.mnuRotateLeft, Me.mnuRotate180, Me.mnuAutoRotate, Me.mnuSend, Me.mnuConvertRaw, Me.mnuResize, Me.mnuNumber, Me.ToolStripSeparator5, Me.SelectAllToolStripMenuItem, Me.mnuUncheck, Me.mnuCheckSelected, Me.mnuSelectChecked, Me.mnuPicturesPerPrint, Me.mnuOpenWith, Me.ToolStripSeparator10, Me.mnuProperties})
        Me.EditToolStripMenuItem.Name = "EditToolStripMenuItem"
        Me.EditToolStripMenuItem.Text = "&Bearbeiten"
        '
        'UndoToolStripMenuItem
        '
        Me.UndoToolStripMenuItem.Name = "UndoToolStripMenuItem"
        Me.UndoToolStripMenuItem.Text = "&Rückgängig"
        '
        'RedoToolStripMenuItem
        '
        Me.RedoToolStripMenuItem.Name = "RedoToolStripMenuItem"
        Me.RedoToolStripMenuItem.Text = "&Wiederholen"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        '
        'CutToolStripMenuItem
        '
        Me.CutToolStripMenuItem.Name = "CutToolStripMenuItem"
        Me.CutToolStripMenuItem.Text = "&Ausschneiden"
        '
        'CopyToolStripMenuItem
        '
        Me.CopyToolStripMenuItem.Name = "CopyToolStripMenuItem"
        Me.CopyToolStripMenuItem.Text = "&Kopieren"
        '
        'PasteToolStripMenuItem
        '
        Me.PasteToolStripMenuItem.Name = "PasteToolStripMenuItem"
        Me.PasteToolStripMenuItem.Text = "&Einfügen"
        '
        'ToolStripSeparator11
        '
        Me.ToolStripSeparator11.Name = "ToolStripSeparator11"
        '
        'mnuDelete
        '
        Me.mnuDelete.Name = "mnuDelete"
        Me.mnuDelete.Text = "&Löschen"
        '
        'mnuRename
        '
        Me.mnuRename.Name = "mnuRename"
        Me.mnuRename.Text = "&Umbenennen"
        '
        'ToolStripSeparator12
        '
        Me.ToolStripSeparator12.Name = "ToolStripSeparator12"
        '
        'mnuRotateRight
        '
        Me.mnuRotateRight.Name = "mnuRotateRight"
        Me.mnuRotateRight.Text = "&Drehen 90+"
        '
        'mnuRotateLeft
        '
        Me.mnuRotateLeft.Name = "mnuRotateLeft"
        Me.mnuRotateLeft.Text = "&Drehen 90-"
        '
        'mnuRotate180
        '
        Me.mnuRotate180.Name = "mnuRotate180"
        Me.mnuRotate180.Text = "&Drehen 180"
        '
        'mnuAutoRotate
        '
        Me.mnuAutoRotate.Name = "mnuAutoRotate"
        Me.mnuAutoRotate.Text = "&Automatisch drehen"
        '
        'mnuSend
        '
        Me.mnuSend.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSendSelection, Me.mnuSendChecked})
        Me.mnuSend.Name = "mnuSend"
        Me.mnuSend.Text = "&Senden"
        '
        'mnuSendSelection
        '
        Me.mnuSendSelection.Name = "mnuSendSelection"
        Me.mnuSendSelection.Text = "&Auswahl"
        '
        'mnuSendChecked
        '
        Me.mnuSendChecked.Name = "mnuSendChecked"
        Me.mnuSendChecked.Text = "&Abgehakte"
        '
        'mnuConvertRaw
        '
        Me.mnuConvertRaw.Name = "mnuConvertRaw"
        Me.mnuConvertRaw.Text = "RAW &konvertieren"
        '
        'mnuResize
        '
        Me.mnuResize.Name = "mnuResize"
        Me.mnuResize.Text = "&Größe ändern"
        '
        'mnuNumber
        '
        Me.mnuNumber.Name = "mnuNumber"
        Me.mnuNumber.Text = "&Nummerieren"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        '
        'SelectAllToolStripMenuItem
        '
        Me.SelectAllToolStripMenuItem.Name = "SelectAllToolStripMenuItem"
        Me.SelectAllToolStripMenuItem.Text = "Alle &auswählen"
        '
        'mnuUncheck
        '
        Me.mnuUncheck.Name = "mnuUncheck"
        Me.mnuUncheck.Text = "Haken &entfernen"
        '
        'mnuCheckSelected
        '
        Me.mnuCheckSelected.Name = "mnuCheckSelected"
        Me.mnuCheckSelected.Text = "Auswahl a&bhaken"
        '
        'mnuSelectChecked
        '
        Me.mnuSelectChecked.Name = "mnuSelectChecked"
        Me.mnuSelectChecked.Text = "Abgehakte aus&wählen"
        '
        'mnuPicturesPerPrint
        '
        Me.mnuPicturesPerPrint.Name = "mnuPicturesPerPrint"
        Me.mnuPicturesPerPrint.Text = "Anzahl &Drucke"
        '
        'mnuOpenWith
        '
        Me.mnuOpenWith.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAddApplication, Me.ToolStripSeparator9, Me.mnuStartViewer, Me.mnuDefaultApp})
        Me.mnuOpenWith.Name = "mnuOpenWith"
        Me.mnuOpenWith.Text = "&Öffnen mit"
        '
        'mnuAddApplication
        '
        Me.mnuAddApplication.Name = "mnuAddApplication"
        Me.mnuAddApplication.Text = "Anwendung hinzufügen"
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        '
        'mnuStartViewer
        '
        Me.mnuStartViewer.Name = "mnuStartViewer"
        Me.mnuStartViewer.Text = "&Betrachter"
        '
        'mnuDefaultApp
        '
        Me.mnuDefaultApp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOpenWithDefaultAutoStart})
        Me.mnuDefaultApp.Name = "mnuDefaultApp"
        Me.mnuDefaultApp.Text = "Voreinstellung"
        '
        'mnuOpenWithDefaultAutoStart
        '
        Me.mnuOpenWithDefaultAutoStart.Name = "mnuOpenWithDefaultAutoStart"
        Me.mnuOpenWithDefaultAutoStart.Text = "auto Start"
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        '
        'mnuProperties
        '
        Me.mnuProperties.Name = "mnuProperties"
        Me.mnuProperties.Text = "&Eigenschaften"
        '
        'ViewToolStripMenuItem
        '
        Me.ViewToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolBarToolStripMenuItem, Me.StatusBarToolStripMenuItem, Me.FoldersToolStripMenuItem, Me.mnuShowSubfolders, Me.mnuVirtual, Me.mnuLoadImages, Me.mnuSort, Me.mnuRepeatSort, Me.mnuRefresh, Me.mnuShowPicturesFTPWebDav})
        Me.ViewToolStripMenuItem.Name = "ViewToolStripMenuItem"
        Me.ViewToolStripMenuItem.Text = "&Ansicht"
        '
        'ToolBarToolStripMenuItem
        '
        Me.ToolBarToolStripMenuItem.Checked = True
        Me.ToolBarToolStripMenuItem.Name = "ToolBarToolStripMenuItem"
        Me.ToolBarToolStripMenuItem.Text = "&Symbolleiste"
        '
        'StatusBarToolStripMenuItem
        '
        Me.StatusBarToolStripMenuItem.Checked = True
        Me.StatusBarToolStripMenuItem.Name = "StatusBarToolStripMenuItem"
        Me.StatusBarToolStripMenuItem.Text = "S&tatusleiste"
        '
        'FoldersToolStripMenuItem
        '
        Me.FoldersToolStripMenuItem.Checked = True
        Me.FoldersToolStripMenuItem.Name = "FoldersToolStripMenuItem"
        Me.FoldersToolStripMenuItem.Text = "&Ordner"
        '
        'mnuShowSubfolders
        '
        Me.mnuShowSubfolders.CheckOnClick = True
        Me.mnuShowSubfolders.Name = "mnuShowSubfolders"
        Me.mnuShowSubfolders.Text = "&Unterordner anzeigen"
        '
        'mnuVirtual
        '
        Me.mnuVirtual.CheckOnClick = True
        Me.mnuVirtual.Name = "mnuVirtual"
        Me.mnuVirtual.Text = "&Virtueller Modus"
        '
        'mnuLoadImages
        '
        Me.mnuLoadImages.Name = "mnuLoadImages"
        Me.mnuLoadImages.Text = "Bilder &laden"
        '
        'mnuSort
        '
        Me.mnuSort.Name = "mnuSort"
        Me.mnuSort.Text = "&Sortieren"
        '
        'mnuRepeatSort
        '
        Me.mnuRepeatSort.Name = "mnuRepeatSort"
        Me.mnuRepeatSort.Text = "Sortierung &wiederholen"
        '
        'mnuRefresh
        '
        Me.mnuRefresh.Name = "mnuRefresh"
        Me.mnuRefresh.Text = "&Aktualisieren"
        '
        'mnuShowPicturesFTPWebDav
        '
        Me.mnuShowPicturesFTPWebDav.CheckOnClick = True
        Me.mnuShowPicturesFTPWebDav.Checked = True
        Me.mnuShowPicturesFTPWebDav.Name = "mnuShowPicturesFTPWebDav"
        Me.mnuShowPicturesFTPWebDav.Text = "Bilder auf &FTP/WebDAV anzeigen"
        '
        'mnuFavorites
        '
        Me.mnuFavorites.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAddFav, Me.mnuFavAddFolder, Me.mnuSep})
        Me.mnuFavorites.Name = "mnuFavorites"
        Me.mnuFavorites.Text = "&Favoriten"
        '
        'mnuAddFav
        '
        Me.mnuAddFav.Name = "mnuAddFav"
        Me.mnuAddFav.Text = "hinzufügen"
        '
        'mnuFavAddFolder
        '
        Me.mnuFavAddFolder.Name = "mnuFavAddFolder"
        Me.mnuFavAddFolder.Text = "Ordner hinzufügen"
        '
        'mnuSep
        '
        Me.mnuSep.Name = "mnuSep"
        '
        'ToolsToolStripMenuItem
        '
        Me.ToolsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OptionsToolStripMenuItem, Me.mnuOptions, Me.mnuOptionsMono, Me.mnuMultiTask, Me.mnuLanguage, Me.mnuDataBase, Me.mnuNewDB, Me.mnuOpenDatabase, Me.mnuImportDatabase, Me.mnuSearchDatabase, Me.mnuClearUndo, Me.mnuWIA, Me.mnuRegisterShellExtension, Me.mnuRemoveShellExtension, Me.mnuAddAutoPlayHandler, Me.mnuRemoveAutoPlayHandler, Me.mnuAddWIACameraImport, Me.mnuRemoveWIAHandler, Me.mnuRemoveCameraHandler, Me.mnuUpdate, Me.mnuThrowEx})
        Me.ToolsToolStripMenuItem.Name = "ToolsToolStripMenuItem"
        Me.ToolsToolStripMenuItem.Text = "E&xtras"
        '
        'OptionsToolStripMenuItem
        '
        Me.OptionsToolStripMenuItem.Name = "OptionsToolStripMenuItem"
        Me.OptionsToolStripMenuItem.Text = "&Druckoptionen"
        '
        'mnuOptions
        '
        Me.mnuOptions.Name = "mnuOptions"
        Me.mnuOptions.Text = "&Einstellungen"
        '
        'mnuOptionsMono
        '
        Me.mnuOptionsMono.Name = "mnuOptionsMono"
        Me.mnuOptionsMono.Text = "Einstellungen &Mono"
        '
        'mnuMultiTask
        '
        Me.mnuMultiTask.Name = "mnuMultiTask"
        Me.mnuMultiTask.Text = "&Multitasking"
        '
        'mnuLanguage
        '
        Me.mnuLanguage.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuLangDeutsch, Me.mnuLangEnglish})
        Me.mnuLanguage.Name = "mnuLanguage"
        Me.mnuLanguage.Text = "&Sprache"
        '
        'mnuLangDeutsch
        '
        Me.mnuLangDeutsch.Name = "mnuLangDeutsch"
        Me.mnuLangDeutsch.Tag = "Deutsch"
        Me.mnuLangDeutsch.Text = "Deutsch"
        '
        'mnuLangEnglish
        '
        Me.mnuLangEnglish.Name = "mnuLangEnglish"
        Me.mnuLangEnglish.Tag = "English"
        Me.mnuLangEnglish.Text = "English"
        '
        'mnuDataBase
        '
        Me.mnuDataBase.CheckOnClick = True
        Me.mnuDataBase.Checked = True
        Me.mnuDataBase.Name = "mnuDataBase"
        Me.mnuDataBase.Text = "&Datenbank verwenden"
        '
        'mnuNewDB
        '
        Me.mnuNewDB.Name = "mnuNewDB"
        Me.mnuNewDB.Text = "&Neue Datenbank"
        '
        'mnuOpenDatabase
        '
        Me.mnuOpenDatabase.Name = "mnuOpenDatabase"
        Me.mnuOpenDatabase.Text = "Datenbank ö&ffnen"
        '
        'mnuImportDatabase
        '
        Me.mnuImportDatabase.Name = "mnuImportDatabase"
        Me.mnuImportDatabase.Text = "Datenbank &importieren"
        '
        'mnuSearchDatabase
        '
        Me.mnuSearchDatabase.Name = "mnuSearchDatabase"
        Me.mnuSearchDatabase.Text = "Datenbank d&urchsuchen"
        '
        'mnuClearUndo
        '
        Me.mnuClearUndo.Name = "mnuClearUndo"
        Me.mnuClearUndo.Text = "Rückgängig-&Liste leeren"
        '
        'mnuWIA
        '
        Me.mnuWIA.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuWIAScan})
        Me.mnuWIA.Name = "mnuWIA"
        Me.mnuWIA.Text = "&WIA"
        '
        'mnuWIAScan
        '
        Me.mnuWIAScan.Name = "mnuWIAScan"
        Me.mnuWIAScan.Text = "&Scannen"
        '
        'mnuRegisterShellExtension
        '
        Me.mnuRegisterShellExtension.Name = "mnuRegisterShellExtension"
        Me.mnuRegisterShellExtension.Text = "Explorer-Erweiterung &registrieren"
        '
        'mnuRemoveShellExtension
        '
        Me.mnuRemoveShellExtension.Name = "mnuRemoveShellExtension"
        Me.mnuRemoveShellExtension.Text = "Explorer-Erweiterung en&tfernen"
        '
        'mnuAddAutoPlayHandler
        '
        Me.mnuAddAutoPlayHandler.Name = "mnuAddAutoPlayHandler"
        Me.mnuAddAutoPlayHandler.Text = "AutoPlay-Handler &hinzufügen"
        '
        'mnuRemoveAutoPlayHandler
        '
        Me.mnuRemoveAutoPlayHandler.Name = "mnuRemoveAutoPlayHandler"
        Me.mnuRemoveAutoPlayHandler.Text = "AutoPlay-Handler entfe&rnen"
        '
        'mnuAddWIACameraImport
        '
        Me.mnuAddWIACameraImport.Name = "mnuAddWIACameraImport"
        Me.mnuAddWIACameraImport.Text = "WIA-&Kameraimport hinzufügen"
        '
        'mnuRemoveWIAHandler
        '
        Me.mnuRemoveWIAHandler.Name = "mnuRemoveWIAHandler"
        Me.mnuRemoveWIAHandler.Text = "WIA-Handler entfer&nen"
        '
        'mnuRemoveCameraHandler
        '
        Me.mnuRemoveCameraHandler.Name = "mnuRemoveCameraHandler"
        Me.mnuRemoveCameraHandler.Text = "Kamera-Handler entfernen"
        '
        'mnuUpdate
        '
        Me.mnuUpdate.Name = "mnuUpdate"
        Me.mnuUpdate.Text = "&Update"
        '
        'mnuThrowEx
        '
        Me.mnuThrowEx.Name = "mnuThrowEx"
        Me.mnuThrowEx.Text = "Ausnahme auslösen"
        Me.mnuThrowEx.Visible = False
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ContentsToolStripMenuItem, Me.IndexToolStripMenuItem, Me.SearchToolStripMenuItem, Me.ToolStripSeparator6, Me.mnuLog, Me.mnuDonate, Me.AboutToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Text = "&Hilfe"
        '
        'ContentsToolStripMenuItem
        '
        Me.ContentsToolStripMenuItem.Name = "ContentsToolStripMenuItem"
        Me.ContentsToolStripMenuItem.Text = "&Inhalt"
        '
        'IndexToolStripMenuItem
        '
        Me.IndexToolStripMenuItem.Name = "IndexToolStripMenuItem"
        Me.IndexToolStripMenuItem.Text = "In&dex"
        '
        'SearchToolStripMenuItem
        '
        Me.SearchToolStripMenuItem.Name = "SearchToolStripMenuItem"
        Me.SearchToolStripMenuItem.Text = "&Suchen"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        '
        'mnuLog
        '
        Me.mnuLog.Name = "mnuLog"
        Me.mnuLog.Text = "&Protokoll"
        '
        'mnuDonate
        '
        Me.mnuDonate.Name = "mnuDonate"
        Me.mnuDonate.Text = "Sp&enden"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Text = "Ü&ber BrabeTro"
        '
        'BackToolStripButton
        '
        Me.BackToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.BackToolStripButton.Name = "BackToolStripButton"
        Me.BackToolStripButton.Text = "Zurück"
        '
        'ForwardToolStripButton
        '
        Me.ForwardToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ForwardToolStripButton.Name = "ForwardToolStripButton"
        Me.ForwardToolStripButton.Text = "Vorwärts"
        '
        'btnDirUp
        '
        Me.btnDirUp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnDirUp.Name = "btnDirUp"
        Me.btnDirUp.Text = "Übergeordneter Ordner"
        '
        'FoldersToolStripButton
        '
        Me.FoldersToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.FoldersToolStripButton.Checked = True
        Me.FoldersToolStripButton.Name = "FoldersToolStripButton"
        Me.FoldersToolStripButton.Text = "Ordner"
        '
        'ListViewToolStripButton
        '
        Me.ListViewToolStripButton.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DetailsToolStripMenuItem, Me.LargeIconsToolStripMenuItem})
        Me.ListViewToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ListViewToolStripButton.Name = "ListViewToolStripButton"
        Me.ListViewToolStripButton.Text = "Ansicht"
        '
        'DetailsToolStripMenuItem
        '
        Me.DetailsToolStripMenuItem.Name = "DetailsToolStripMenuItem"
        Me.DetailsToolStripMenuItem.Text = "Details"
        '
        'LargeIconsToolStripMenuItem
        '
        Me.LargeIconsToolStripMenuItem.Name = "LargeIconsToolStripMenuItem"
        Me.LargeIconsToolStripMenuItem.Text = "Große Symbole"
        '
        'btnDelete
        '
        Me.btnDelete.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Text = "Löschen"
        '
        'ScanToolStripButton
        '
        Me.ScanToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ScanToolStripButton.Name = "ScanToolStripButton"
        Me.ScanToolStripButton.Text = "Scannen"
        '
        'cmnuBHide
        '
        Me.cmnuBHide.Name = "cmnuBHide"
        Me.cmnuBHide.Text = "Ausblenden"
        '
        'cmnuCopy
        '
        Me.cmnuCopy.Name = "cmnuCopy"
        Me.cmnuCopy.Text = "Hierher &kopieren"
        '
        'cmnuMove
        '
        Me.cmnuMove.Name = "cmnuMove"
        Me.cmnuMove.Text = "Hierher &verschieben"
        '
        'cmnuCopyMoveCancel
        '
        Me.cmnuCopyMoveCancel.Name = "cmnuCopyMoveCancel"
        Me.cmnuCopyMoveCancel.Text = "&Abbrechen"
        '
        'SplitContainer
        '
        Me.SplitContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer.Location = New System.Drawing.Point(0, 49)
        Me.SplitContainer.Name = "SplitContainer"
        '
        'SplitContainer.Panel1
        '
        Me.SplitContainer.Panel1.Controls.Add(Me.SplitContainer1)
        '
        'SplitContainer.Panel2
        '
        Me.SplitContainer.Panel2.Controls.Add(Me.Listview)
        Me.SplitContainer.Size = New System.Drawing.Size(800, 529)
        Me.SplitContainer.SplitterDistance = 250
        Me.SplitContainer.TabIndex = 2
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.clsTV)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.clsTVData)
        Me.SplitContainer1.Size = New System.Drawing.Size(250, 529)
        Me.SplitContainer1.SplitterDistance = 300
        Me.SplitContainer1.TabIndex = 0
        '
        'clsTV
        '
        Me.clsTV.Dock = System.Windows.Forms.DockStyle.Fill
        Me.clsTV.Location = New System.Drawing.Point(0, 0)
        Me.clsTV.Name = "clsTV"
        Me.clsTV.TabIndex = 0
        '
        'clsTVData
        '
        Me.clsTVData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.clsTVData.Location = New System.Drawing.Point(0, 0)
        Me.clsTVData.Name = "clsTVData"
        Me.clsTVData.TabIndex = 0
        '
        'Listview
        '
        Me.Listview.ContextMenuStrip = Me.cmnuB
        Me.Listview.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Listview.Location = New System.Drawing.Point(0, 0)
        Me.Listview.Name = "Listview"
        Me.Listview.TabIndex = 0
        '
        'PageSetupDialog1
        '
        Me.PageSetupDialog1.Document = Me.PrintDocument1
        '
        'PrintDialog1
        '
        Me.PrintDialog1.Document = Me.PrintDocument1
        Me.PrintDialog1.UseEXDialog = True
        '
        'TEnableMenus
        '
        Me.TEnableMenus.Interval = 200
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 600)
        Me.Controls.Add(Me.SplitContainer)
        Me.Controls.Add(Me.ToolStrip)
        Me.Controls.Add(Me.MenuStrip)
        Me.Controls.Add(Me.StatusStrip)
        Me.Help.SetHelpKeyword(Me, "index.htm")
        Me.Help.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.Topic)
        Me.Help.SetShowHelp(Me, True)
        Me.KeyPreview = True
        Me.MainMenuStrip = Me.MenuStrip
        Me.Name = "frmMain"
        Me.Text = "BrabeTro"
        Me.MenuStrip.ResumeLayout(False)
        Me.MenuStrip.PerformLayout()
        Me.ToolStrip.ResumeLayout(False)
        Me.ToolStrip.PerformLayout()
        Me.StatusStrip.ResumeLayout(False)
        Me.StatusStrip.PerformLayout()
        Me.cmnuB.ResumeLayout(False)
        Me.cmnuCopyMove.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer.Panel1.ResumeLayout(False)
        Me.SplitContainer.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents FoldersToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ListViewToolStripButton As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents DetailsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LargeIconsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SplitContainer As System.Windows.Forms.SplitContainer
    Friend WithEvents StatusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents TSSLbl As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents PageSetupDialog1 As System.Windows.Forms.PageSetupDialog
    Friend WithEvents PrintDialog1 As System.Windows.Forms.PrintDialog
    Friend WithEvents PrintDocument1 As System.Drawing.Printing.PrintDocument
    Friend WithEvents cmnuB As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents btnDirUp As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnDelete As System.Windows.Forms.ToolStripButton
    Friend WithEvents cdlg1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents sbpbar1 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents cmnuBHide As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Help As System.Windows.Forms.HelpProvider
    Friend WithEvents clsTV As prjFTP.clsFTPFolderTreeview
    Friend WithEvents cmnuCopyMove As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cmnuCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuMove As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuCopyMoveCancel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuStrip As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NewToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGetPicturesFromCamera As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTwain As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTwainSelectSource As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTwainAcquire As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSave As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveAs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator14 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSearch As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSearchReplace As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPrintOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PrintToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPageSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSetMarginsToHardMargin As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PrintPreviewToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator13 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuImportLang As System.Windows.Forms.ToolStripMenuItem
End Class
