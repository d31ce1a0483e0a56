<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmImportLang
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmImportLang))
        Me.sStripImport = New System.Windows.Forms.StatusStrip()
        Me.sLBLImport = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tslbl1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tspb1 = New System.Windows.Forms.ToolStripProgressBar()
        Me.cdlg1 = New System.Windows.Forms.OpenFileDialog()
        Me.Help = New System.Windows.Forms.HelpProvider()
        Me.MainMenu = New System.Windows.Forms.MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImport = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileSave = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileSaveAs = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSearch = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSearchSearch = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSearchReplace = New System.Windows.Forms.ToolStripMenuItem()
        Me.tvLang = New System.Windows.Forms.TreeView()
        Me.CMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cMenuAdd = New System.Windows.Forms.ToolStripMenuItem()
        Me.CMenuDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.CMenuRename = New System.Windows.Forms.ToolStripMenuItem()
        Me.CMenuProperties = New System.Windows.Forms.ToolStripMenuItem()
        Me.IL1 = New System.Windows.Forms.ImageList(Me.components)
        Me.cdlg2 = New System.Windows.Forms.SaveFileDialog()
        Me.sStripImport.SuspendLayout()
        Me.MainMenu.SuspendLayout()
        Me.CMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'sStripImport
        '
        Me.sStripImport.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.sLBLImport, Me.tslbl1, Me.tspb1})
        Me.sStripImport.Location = New System.Drawing.Point(0, 377)
        Me.sStripImport.Name = "sStripImport"
        Me.sStripImport.Size = New System.Drawing.Size(357, 22)
        Me.sStripImport.TabIndex = 12
        Me.sStripImport.Text = "StatusStrip1"
        '
        'sLBLImport
        '
        Me.sLBLImport.Name = "sLBLImport"
        Me.sLBLImport.Size = New System.Drawing.Size(0, 17)
        '
        'tslbl1
        '
        Me.tslbl1.AutoSize = False
        Me.tslbl1.Name = "tslbl1"
        Me.tslbl1.Size = New System.Drawing.Size(220, 17)
        Me.tslbl1.Spring = True
        '
        'tspb1
        '
        Me.tspb1.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.tspb1.Name = "tspb1"
        Me.tspb1.Size = New System.Drawing.Size(120, 16)
        '
        'cdlg1
        '
        Me.cdlg1.DefaultExt = "XML"
        Me.cdlg1.FileName = "BrabeTroLangSettings.XML"
        Me.cdlg1.Filter = "XML (*.XML)|*.xml|Alle Dateien(*.*)|*.*"
        Me.cdlg1.ShowReadOnly = True
        '
        'Help
        '
        Me.Help.HelpNamespace = "PhotoPrinter.chm"
        '
        'MainMenu
        '
        Me.MainMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuSearch})
        Me.MainMenu.Location = New System.Drawing.Point(0, 0)
        Me.MainMenu.Name = "MainMenu"
        Me.MainMenu.Size = New System.Drawing.Size(357, 24)
        Me.MainMenu.TabIndex = 13
        Me.MainMenu.Text = "MenuStrip1"
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFileOpen, Me.mnuImport, Me.mnuFileSave, Me.mnuFileSaveAs, Me.mnuExit})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Size = New System.Drawing.Size(44, 20)
        Me.mnuFile.Text = "Datei"
        '
        'mnuFileOpen
        '
        Me.mnuFileOpen.Name = "mnuFileOpen"
        Me.mnuFileOpen.Size = New System.Drawing.Size(147, 22)
        Me.mnuFileOpen.Text = "öffnen"
        '
        'mnuImport
        '
        Me.mnuImport.Name = "mnuImport"
        Me.mnuImport.Size = New System.Drawing.Size(147, 22)
        Me.mnuImport.Text = "import"
        '
        'mnuFileSave
        '
        Me.mnuFileSave.Name = "mnuFileSave"
        Me.mnuFileSave.Size = New System.Drawing.Size(147, 22)
        Me.mnuFileSave.Text = "speichern"
        '
        'mnuFileSaveAs
        '
        Me.mnuFileSaveAs.Name = "mnuFileSaveAs"
        Me.mnuFileSaveAs.Size = New System.Drawing.Size(147, 22)
        Me.mnuFileSaveAs.Text = "speichern als"
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(147, 22)
        Me.mnuExit.Text = "beenden"
        '
        'mnuSearch
        '
        Me.mnuSearch.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSearchSearch, Me.mnuSearchReplace})
        Me.mnuSearch.Name = "mnuSearch"
        Me.mnuSearch.Size = New System.Drawing.Size(54, 20)
        Me.mnuSearch.Text = "Suchen"
        '
        'mnuSearchSearch
        '
        Me.mnuSearchSearch.Name = "mnuSearchSearch"
        Me.mnuSearchSearch.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.F), System.Windows.Forms.Keys)
        Me.mnuSearchSearch.Size = New System.Drawing.Size(217, 22)
        Me.mnuSearchSearch.Text = "Suche"
        '
        'mnuSearchReplace
        '
        Me.mnuSearchReplace.Name = "mnuSearchReplace"
        Me.mnuSearchReplace.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.H), System.Windows.Forms.Keys)
        Me.mnuSearchReplace.Size = New System.Drawing.Size(217, 22)
        Me.mnuSearchReplace.Text = "Suchen && ersetzen"
        '
        'tvLang
        '
        Me.tvLang.ContextMenuStrip = Me.CMenu
        Me.tvLang.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvLang.HideSelection = False
        Me.tvLang.ImageIndex = 0
        Me.tvLang.ImageList = Me.IL1
        Me.tvLang.LabelEdit = True
        Me.tvLang.Location = New System.Drawing.Point(0, 24)
        Me.tvLang.Name = "tvLang"
        Me.tvLang.SelectedImageIndex = 6
        Me.tvLang.Size = New System.Drawing.Size(357, 353)
        Me.tvLang.TabIndex = 14
        '
        'CMenu
        '
        Me.CMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cMenuAdd, Me.CMenuDelete, Me.CMenuRename, Me.CMenuProperties})
        Me.CMenu.Name = "CMenu"
        Me.CMenu.Size = New System.Drawing.Size(154, 92)
        '
        'cMenuAdd
        '
        Me.cMenuAdd.Name = "cMenuAdd"
        Me.cMenuAdd.Size = New System.Drawing.Size(153, 22)
        Me.cMenuAdd.Text = "hinzufügen"
        '
        'CMenuDelete
        '
        Me.CMenuDelete.Name = "CMenuDelete"
        Me.CMenuDelete.Size = New System.Drawing.Size(153, 22)
        Me.CMenuDelete.Text = "löschen"
        '
        'CMenuRename
        '
        Me.CMenuRename.Name = "CMenuRename"
        Me.CMenuRename.Size = New System.Drawing.Size(153, 22)
        Me.CMenuRename.Text = "umbenennen"
        '
        'CMenuProperties
        '
        Me.CMenuProperties.Name = "CMenuProperties"
        Me.CMenuProperties.Size = New System.Drawing.Size(153, 22)
        Me.CMenuProperties.Text = "Eigenschaften"
        '
        'IL1
        '
        Me.IL1.ImageStream = CType(resources.GetObject("IL1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.IL1.TransparentColor = System.Drawing.Color.Transparent
        Me.IL1.Images.SetKeyName(0, "0")
        Me.IL1.Images.SetKeyName(1, "1")
        Me.IL1.Images.SetKeyName(2, "2")
        Me.IL1.Images.SetKeyName(3, "3")
        Me.IL1.Images.SetKeyName(4, "4")
        Me.IL1.Images.SetKeyName(5, "5")
        Me.IL1.Images.SetKeyName(6, "6")
        '
        'cdlg2
        '
        Me.cdlg2.DefaultExt = "XML"
        Me.cdlg2.FileName = "BrabeTroLangSettings.XML"
        Me.cdlg2.Filter = "XML (*.XML)|*.xml|Alle Dateien(*.*)|*.*"
        '
        'frmImportLang
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(357, 399)
        Me.Controls.Add(Me.tvLang)
        Me.Controls.Add(Me.sStripImport)
        Me.Controls.Add(Me.MainMenu)
        Me.Help.SetHelpKeyword(Me, "index.htm#1_1_9_Sprachdatei_importieren__Sprachdatei_editieren")
        Me.Help.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.Topic)
        Me.Help.SetHelpString(Me, "")
        Me.MainMenuStrip = Me.MainMenu
        Me.Name = "frmImportLang"
        Me.Help.SetShowHelp(Me, True)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmImportLang"
        Me.sStripImport.ResumeLayout(False)
        Me.sStripImport.PerformLayout()
        Me.MainMenu.ResumeLayout(False)
        Me.MainMenu.PerformLayout()
        Me.CMenu.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents sStripImport As System.Windows.Forms.StatusStrip
    Friend WithEvents sLBLImport As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents cdlg1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Help As System.Windows.Forms.HelpProvider
    Friend WithEvents MainMenu As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tvLang As System.Windows.Forms.TreeView
    Friend WithEvents IL1 As System.Windows.Forms.ImageList
    Friend WithEvents mnuFileSave As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tslbl1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tspb1 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents CMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cMenuAdd As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CMenuDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CMenuRename As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CMenuProperties As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cdlg2 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents mnuFileSaveAs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSearch As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSearchSearch As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSearchReplace As System.Windows.Forms.ToolStripMenuItem
End Class
