<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSRFiles
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public WithEvents btnCancel As System.Windows.Forms.Button
	Public WithEvents btnSR As System.Windows.Forms.Button
	Public WithEvents txtreplace As System.Windows.Forms.TextBox
	Public WithEvents txtSearch As System.Windows.Forms.TextBox
	Public WithEvents _Label1_1 As System.Windows.Forms.Label
	Public WithEvents _Label1_0 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSRFiles))
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnSR = New System.Windows.Forms.Button
        Me.txtreplace = New System.Windows.Forms.TextBox
        Me.txtSearch = New System.Windows.Forms.TextBox
        Me._Label1_1 = New System.Windows.Forms.Label
        Me._Label1_0 = New System.Windows.Forms.Label
        Me.Help = New System.Windows.Forms.HelpProvider
        Me.chkOptionCompare = New System.Windows.Forms.CheckBox
        Me.chkHoleWord = New System.Windows.Forms.CheckBox
        Me.chkRegEx = New System.Windows.Forms.CheckBox
        Me.mnuMain = New System.Windows.Forms.MenuStrip
        Me.mnuReplace = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuReplaceOn = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuReplaceOff = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEdit = New System.Windows.Forms.ToolStripMenuItem
        Me.mnucheckAll = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuUncheckAll = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSelectAll = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuDelete = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuOptions = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSearchFilesOnly = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSearchFilesAndFolders = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSearchFoldersOnly = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuShowBack = New System.Windows.Forms.ToolStripMenuItem
        Me.btnSRAll = New System.Windows.Forms.Button
        Me.btnSearch = New System.Windows.Forms.Button
        Me.sStripSR = New System.Windows.Forms.StatusStrip
        Me.sLBLSR = New System.Windows.Forms.ToolStripStatusLabel
        Me.tslbl1 = New System.Windows.Forms.ToolStripStatusLabel
        Me.tspb1 = New System.Windows.Forms.ToolStripProgressBar
        Me.cmnuRegExSearch = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmnuRegExReplace = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.btnShowRegExSearch = New System.Windows.Forms.Button
        Me.btnShowRegExReplace = New System.Windows.Forms.Button
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.btnSelFldr = New System.Windows.Forms.Button
        Me.txtFolder = New System.Windows.Forms.TextBox
        Me.TxtMask = New System.Windows.Forms.TextBox
        Me.chkRekursive = New System.Windows.Forms.CheckBox
        Me.lvSearch = New System.Windows.Forms.ListView
        Me.FolderImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.btnLoadSelected = New System.Windows.Forms.Button
        Me.FBD1 = New System.Windows.Forms.FolderBrowserDialog
        Me.mnuMain.SuspendLayout()
        Me.sStripSR.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.SystemColors.Control
        Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnCancel.Location = New System.Drawing.Point(475, 117)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnCancel.Size = New System.Drawing.Size(79, 25)
        Me.btnCancel.TabIndex = 12
        Me.btnCancel.Text = "Schließen"
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'btnSR
        '
        Me.btnSR.BackColor = System.Drawing.SystemColors.Control
        Me.btnSR.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnSR.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnSR.Location = New System.Drawing.Point(138, 117)
        Me.btnSR.Name = "btnSR"
        Me.btnSR.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnSR.Size = New System.Drawing.Size(84, 25)
        Me.btnSR.TabIndex = 9
        Me.btnSR.Text = "Ersetzen"
        Me.btnSR.UseVisualStyleBackColor = False
        '
        'txtreplace
        '
        Me.txtreplace.AcceptsReturn = True
        Me.txtreplace.BackColor = System.Drawing.SystemColors.Window
        Me.txtreplace.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtreplace.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtreplace.Location = New System.Drawing.Point(304, 81)
        Me.txtreplace.MaxLength = 0
        Me.txtreplace.Name = "txtreplace"
        Me.txtreplace.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtreplace.Size = New System.Drawing.Size(232, 20)
        Me.txtreplace.TabIndex = 3
        '
        'txtSearch
        '
        Me.txtSearch.AcceptsReturn = True
        Me.txtSearch.BackColor = System.Drawing.SystemColors.Window
        Me.txtSearch.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtSearch.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtSearch.Location = New System.Drawing.Point(12, 81)
        Me.txtSearch.MaxLength = 0
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtSearch.Size = New System.Drawing.Size(232, 20)
        Me.txtSearch.TabIndex = 2
        '
        '_Label1_1
        '
        Me._Label1_1.BackColor = System.Drawing.SystemColors.Control
        Me._Label1_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._Label1_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._Label1_1.Location = New System.Drawing.Point(304, 65)
        Me._Label1_1.Name = "_Label1_1"
        Me._Label1_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._Label1_1.Size = New System.Drawing.Size(153, 17)
        Me._Label1_1.TabIndex = 13
        Me._Label1_1.Text = "Ersetzen durch"
        '
        '_Label1_0
        '
        Me._Label1_0.BackColor = System.Drawing.SystemColors.Control
        Me._Label1_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._Label1_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._Label1_0.Location = New System.Drawing.Point(12, 62)
        Me._Label1_0.Name = "_Label1_0"
        Me._Label1_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._Label1_0.Size = New System.Drawing.Size(153, 17)
        Me._Label1_0.TabIndex = 12
        Me._Label1_0.Text = "Suchen"
        '
        'Help
        '
        Me.Help.HelpNamespace = "PhotoPrinter.chm"
        '
        'chkOptionCompare
        '
        Me.chkOptionCompare.Location = New System.Drawing.Point(572, 24)
        Me.chkOptionCompare.Name = "chkOptionCompare"
        Me.chkOptionCompare.Size = New System.Drawing.Size(128, 43)
        Me.chkOptionCompare.TabIndex = 4
        Me.chkOptionCompare.Text = "Groß- und Kleinschreibung beachten"
        Me.chkOptionCompare.UseVisualStyleBackColor = True
        '
        'chkHoleWord
        '
        Me.chkHoleWord.AutoSize = True
        Me.chkHoleWord.Location = New System.Drawing.Point(572, 71)
        Me.chkHoleWord.Name = "chkHoleWord"
        Me.chkHoleWord.Size = New System.Drawing.Size(124, 17)
        Me.chkHoleWord.TabIndex = 5
        Me.chkHoleWord.Text = "ganzes Wort suchen"
        Me.chkHoleWord.UseVisualStyleBackColor = True
        '
        'chkRegEx
        '
        Me.chkRegEx.AutoSize = True
        Me.chkRegEx.Location = New System.Drawing.Point(572, 94)
        Me.chkRegEx.Name = "chkRegEx"
        Me.chkRegEx.Size = New System.Drawing.Size(123, 17)
        Me.chkRegEx.TabIndex = 6
        Me.chkRegEx.Text = "Reguläre Ausdrücke"
        Me.chkRegEx.UseVisualStyleBackColor = True
        '
        'mnuMain
        '
        Me.mnuMain.BackColor = System.Drawing.SystemColors.InactiveCaptionText
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuReplace, Me.mnuEdit, Me.mnuOptions})
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.Size = New System.Drawing.Size(770, 24)
        Me.mnuMain.TabIndex = 14
        Me.mnuMain.Text = "MenuStrip1"
        '
        'mnuReplace
        '
        Me.mnuReplace.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuReplace.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuReplaceOn, Me.mnuReplaceOff})
        Me.mnuReplace.Name = "mnuReplace"
        Me.mnuReplace.Size = New System.Drawing.Size(61, 20)
        Me.mnuReplace.Text = "Ersetzen"
        '
        'mnuReplaceOn
        '
        Me.mnuReplaceOn.CheckOnClick = True
        Me.mnuReplaceOn.Name = "mnuReplaceOn"
        Me.mnuReplaceOn.Size = New System.Drawing.Size(102, 22)
        Me.mnuReplaceOn.Text = "Ein"
        '
        'mnuReplaceOff
        '
        Me.mnuReplaceOff.CheckOnClick = True
        Me.mnuReplaceOff.Name = "mnuReplaceOff"
        Me.mnuReplaceOff.Size = New System.Drawing.Size(102, 22)
        Me.mnuReplaceOff.Text = "aus"
        '
        'mnuEdit
        '
        Me.mnuEdit.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnucheckAll, Me.mnuUncheckAll, Me.mnuSelectAll, Me.mnuDelete})
        Me.mnuEdit.Name = "mnuEdit"
        Me.mnuEdit.Size = New System.Drawing.Size(71, 20)
        Me.mnuEdit.Text = "&Bearbeiten"
        '
        'mnucheckAll
        '
        Me.mnucheckAll.Name = "mnucheckAll"
        Me.mnucheckAll.Size = New System.Drawing.Size(198, 22)
        Me.mnucheckAll.Text = "&Alle abhaken"
        Me.mnucheckAll.Visible = False
        '
        'mnuUncheckAll
        '
        Me.mnuUncheckAll.Name = "mnuUncheckAll"
        Me.mnuUncheckAll.Size = New System.Drawing.Size(198, 22)
        Me.mnuUncheckAll.Text = "&Häkchen entfernen"
        Me.mnuUncheckAll.Visible = False
        '
        'mnuSelectAll
        '
        Me.mnuSelectAll.Name = "mnuSelectAll"
        Me.mnuSelectAll.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.A), System.Windows.Forms.Keys)
        Me.mnuSelectAll.Size = New System.Drawing.Size(198, 22)
        Me.mnuSelectAll.Text = "&Alle auswählen"
        '
        'mnuDelete
        '
        Me.mnuDelete.Name = "mnuDelete"
        Me.mnuDelete.ShortcutKeys = System.Windows.Forms.Keys.Delete
        Me.mnuDelete.Size = New System.Drawing.Size(198, 22)
        Me.mnuDelete.Text = "&Löschen"
        '
        'mnuOptions
        '
        Me.mnuOptions.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSearchFilesOnly, Me.mnuSearchFilesAndFolders, Me.mnuSearchFoldersOnly, Me.mnuShowBack})
        Me.mnuOptions.Name = "mnuOptions"
        Me.mnuOptions.Size = New System.Drawing.Size(63, 20)
        Me.mnuOptions.Text = "&Optionen"
        '
        'mnuSearchFilesOnly
        '
        Me.mnuSearchFilesOnly.Checked = True
        Me.mnuSearchFilesOnly.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuSearchFilesOnly.Name = "mnuSearchFilesOnly"
        Me.mnuSearchFilesOnly.Size = New System.Drawing.Size(217, 22)
        Me.mnuSearchFilesOnly.Text = "nur Dateien suchen"
        '
        'mnuSearchFilesAndFolders
        '
        Me.mnuSearchFilesAndFolders.Name = "mnuSearchFilesAndFolders"
        Me.mnuSearchFilesAndFolders.Size = New System.Drawing.Size(217, 22)
        Me.mnuSearchFilesAndFolders.Text = "Dateien und Ordner suchen"
        '
        'mnuSearchFoldersOnly
        '
        Me.mnuSearchFoldersOnly.Name = "mnuSearchFoldersOnly"
        Me.mnuSearchFoldersOnly.Size = New System.Drawing.Size(217, 22)
        Me.mnuSearchFoldersOnly.Text = "nur Ordner suchen"
        '
        'mnuShowBack
        '
        Me.mnuShowBack.CheckOnClick = True
        Me.mnuShowBack.Name = "mnuShowBack"
        Me.mnuShowBack.Size = New System.Drawing.Size(217, 22)
        Me.mnuShowBack.Text = "BAK - Dateien anzeigen"
        '
        'btnSRAll
        '
        Me.btnSRAll.BackColor = System.Drawing.SystemColors.Control
        Me.btnSRAll.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnSRAll.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnSRAll.Location = New System.Drawing.Point(228, 117)
        Me.btnSRAll.Name = "btnSRAll"
        Me.btnSRAll.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnSRAll.Size = New System.Drawing.Size(86, 25)
        Me.btnSRAll.TabIndex = 10
        Me.btnSRAll.Text = "Alle ersetzen"
        Me.btnSRAll.UseVisualStyleBackColor = False
        '
        'btnSearch
        '
        Me.btnSearch.BackColor = System.Drawing.SystemColors.Control
        Me.btnSearch.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnSearch.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnSearch.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnSearch.Location = New System.Drawing.Point(12, 117)
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnSearch.Size = New System.Drawing.Size(87, 25)
        Me.btnSearch.TabIndex = 8
        Me.btnSearch.Text = "Suchen"
        Me.btnSearch.UseVisualStyleBackColor = False
        '
        'sStripSR
        '
        Me.sStripSR.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.sLBLSR, Me.tslbl1, Me.tspb1})
        Me.sStripSR.Location = New System.Drawing.Point(0, 489)
        Me.sStripSR.Name = "sStripSR"
        Me.sStripSR.Size = New System.Drawing.Size(770, 22)
        Me.sStripSR.TabIndex = 14
        Me.sStripSR.Text = "StatusStrip1"
        '
        'sLBLSR
        '
        Me.sLBLSR.Name = "sLBLSR"
        Me.sLBLSR.Size = New System.Drawing.Size(0, 17)
        '
        'tslbl1
        '
        Me.tslbl1.AutoSize = False
        Me.tslbl1.Name = "tslbl1"
        Me.tslbl1.Size = New System.Drawing.Size(403, 17)
        Me.tslbl1.Spring = True
        Me.tslbl1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tspb1
        '
        Me.tspb1.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.tspb1.AutoSize = False
        Me.tspb1.Name = "tspb1"
        Me.tspb1.Size = New System.Drawing.Size(350, 16)
        '
        'cmnuRegExSearch
        '
        Me.cmnuRegExSearch.Name = "cmnuRegExSearch"
        Me.cmnuRegExSearch.Size = New System.Drawing.Size(61, 4)
        '
        'cmnuRegExReplace
        '
        Me.cmnuRegExReplace.Name = "cmnuRegExSearch"
        Me.cmnuRegExReplace.Size = New System.Drawing.Size(61, 4)
        '
        'btnShowRegExSearch
        '
        Me.btnShowRegExSearch.Location = New System.Drawing.Point(247, 81)
        Me.btnShowRegExSearch.Name = "btnShowRegExSearch"
        Me.btnShowRegExSearch.Size = New System.Drawing.Size(22, 20)
        Me.btnShowRegExSearch.TabIndex = 10
        Me.btnShowRegExSearch.Text = ">"
        Me.btnShowRegExSearch.UseVisualStyleBackColor = True
        '
        'btnShowRegExReplace
        '
        Me.btnShowRegExReplace.Location = New System.Drawing.Point(545, 80)
        Me.btnShowRegExReplace.Name = "btnShowRegExReplace"
        Me.btnShowRegExReplace.Size = New System.Drawing.Size(22, 20)
        Me.btnShowRegExReplace.TabIndex = 11
        Me.btnShowRegExReplace.Text = ">"
        Me.btnShowRegExReplace.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(304, 24)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(63, 13)
        Me.Label2.TabIndex = 19
        Me.Label2.Text = "Suchmaske"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(29, 13)
        Me.Label1.TabIndex = 18
        Me.Label1.Text = "Pfad"
        '
        'btnSelFldr
        '
        Me.btnSelFldr.Location = New System.Drawing.Point(250, 40)
        Me.btnSelFldr.Name = "btnSelFldr"
        Me.btnSelFldr.Size = New System.Drawing.Size(48, 19)
        Me.btnSelFldr.TabIndex = 16
        Me.btnSelFldr.TabStop = False
        Me.btnSelFldr.Text = "Sel"
        Me.btnSelFldr.UseVisualStyleBackColor = True
        '
        'txtFolder
        '
        Me.txtFolder.Location = New System.Drawing.Point(12, 40)
        Me.txtFolder.Name = "txtFolder"
        Me.txtFolder.Size = New System.Drawing.Size(232, 20)
        Me.txtFolder.TabIndex = 0
        '
        'TxtMask
        '
        Me.TxtMask.Location = New System.Drawing.Point(304, 40)
        Me.TxtMask.Name = "TxtMask"
        Me.TxtMask.Size = New System.Drawing.Size(232, 20)
        Me.TxtMask.TabIndex = 1
        Me.TxtMask.Text = "*"
        '
        'chkRekursive
        '
        Me.chkRekursive.AutoSize = True
        Me.chkRekursive.Location = New System.Drawing.Point(572, 117)
        Me.chkRekursive.Name = "chkRekursive"
        Me.chkRekursive.Size = New System.Drawing.Size(63, 17)
        Me.chkRekursive.TabIndex = 7
        Me.chkRekursive.Text = "rekursiv"
        Me.chkRekursive.UseVisualStyleBackColor = True
        '
        'lvSearch
        '
        Me.lvSearch.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvSearch.FullRowSelect = True
        Me.lvSearch.Location = New System.Drawing.Point(0, 148)
        Me.lvSearch.Name = "lvSearch"
        Me.lvSearch.Size = New System.Drawing.Size(770, 338)
        Me.lvSearch.SmallImageList = Me.FolderImageList
        Me.lvSearch.TabIndex = 13
        Me.lvSearch.UseCompatibleStateImageBehavior = False
        Me.lvSearch.View = System.Windows.Forms.View.Details
        '
        'FolderImageList
        '
        Me.FolderImageList.ImageStream = CType(resources.GetObject("FolderImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.FolderImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.FolderImageList.Images.SetKeyName(0, "ClosedFolder")
        Me.FolderImageList.Images.SetKeyName(1, "OpenFolder")
        Me.FolderImageList.Images.SetKeyName(2, "MYCOMP")
        Me.FolderImageList.Images.SetKeyName(3, "PERSONAL")
        Me.FolderImageList.Images.SetKeyName(4, "CDDRIVE")
        Me.FolderImageList.Images.SetKeyName(5, "DRIVE")
        Me.FolderImageList.Images.SetKeyName(6, "FLOPPY")
        Me.FolderImageList.Images.SetKeyName(7, "File")
        Me.FolderImageList.Images.SetKeyName(8, "DESKTOP")
        '
        'btnLoadSelected
        '
        Me.btnLoadSelected.BackColor = System.Drawing.SystemColors.Control
        Me.btnLoadSelected.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnLoadSelected.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnLoadSelected.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnLoadSelected.Location = New System.Drawing.Point(390, 117)
        Me.btnLoadSelected.Name = "btnLoadSelected"
        Me.btnLoadSelected.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnLoadSelected.Size = New System.Drawing.Size(79, 25)
        Me.btnLoadSelected.TabIndex = 11
        Me.btnLoadSelected.Text = "Laden"
        Me.btnLoadSelected.UseVisualStyleBackColor = False
        '
        'frmSRFiles
        '
        Me.AcceptButton = Me.btnSearch
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(770, 511)
        Me.Controls.Add(Me.btnLoadSelected)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnSelFldr)
        Me.Controls.Add(Me.lvSearch)
        Me.Controls.Add(Me.txtFolder)
        Me.Controls.Add(Me.sStripSR)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.mnuMain)
        Me.Controls.Add(Me.TxtMask)
        Me.Controls.Add(Me.btnSearch)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnShowRegExSearch)
        Me.Controls.Add(Me.btnSRAll)
        Me.Controls.Add(Me.txtSearch)
        Me.Controls.Add(Me.txtreplace)
        Me.Controls.Add(Me._Label1_0)
        Me.Controls.Add(Me.chkRekursive)
        Me.Controls.Add(Me.btnShowRegExReplace)
        Me.Controls.Add(Me._Label1_1)
        Me.Controls.Add(Me.btnSR)
        Me.Controls.Add(Me.chkOptionCompare)
        Me.Controls.Add(Me.chkRegEx)
        Me.Controls.Add(Me.chkHoleWord)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Help.SetHelpKeyword(Me, "index.htm#1.1.8_Search_")
        Me.Help.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.Topic)
        Me.Help.SetHelpString(Me, "")
        Me.Location = New System.Drawing.Point(4, 19)
        Me.MainMenuStrip = Me.mnuMain
        Me.MinimumSize = New System.Drawing.Size(703, 516)
        Me.Name = "frmSRFiles"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Help.SetShowHelp(Me, True)
        Me.Text = "Search&Replace"
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.sStripSR.ResumeLayout(False)
        Me.sStripSR.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Help As System.Windows.Forms.HelpProvider
    Friend WithEvents chkOptionCompare As System.Windows.Forms.CheckBox
    Friend WithEvents chkHoleWord As System.Windows.Forms.CheckBox
    Friend WithEvents chkRegEx As System.Windows.Forms.CheckBox
    Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuReplace As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents btnSRAll As System.Windows.Forms.Button
    Public WithEvents btnSearch As System.Windows.Forms.Button
    Friend WithEvents mnuReplaceOn As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReplaceOff As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents sStripSR As System.Windows.Forms.StatusStrip
    Friend WithEvents sLBLSR As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tslbl1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tspb1 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents cmnuRegExSearch As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cmnuRegExReplace As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents btnShowRegExSearch As System.Windows.Forms.Button
    Friend WithEvents btnShowRegExReplace As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnSelFldr As System.Windows.Forms.Button
    Friend WithEvents txtFolder As System.Windows.Forms.TextBox
    Friend WithEvents TxtMask As System.Windows.Forms.TextBox
    Friend WithEvents chkRekursive As System.Windows.Forms.CheckBox
    Friend WithEvents lvSearch As System.Windows.Forms.ListView
    Public WithEvents btnLoadSelected As System.Windows.Forms.Button
    Friend WithEvents mnuEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnucheckAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuUncheckAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSelectAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FBD1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents FolderImageList As System.Windows.Forms.ImageList
    Friend WithEvents mnuOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSearchFilesOnly As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSearchFilesAndFolders As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSearchFoldersOnly As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuShowBack As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDelete As System.Windows.Forms.ToolStripMenuItem
End Class
