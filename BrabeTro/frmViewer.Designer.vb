<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmViewer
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmViewer))
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnRemoveRed = New System.Windows.Forms.Button()
        Me.btnRotateRight = New System.Windows.Forms.Button()
        Me.btnRotateLeft = New System.Windows.Forms.Button()
        Me.btnEdit = New System.Windows.Forms.Button()
        Me.nudPrints = New System.Windows.Forms.NumericUpDown()
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnCrop = New System.Windows.Forms.Button()
        Me.btnZoomMinus = New System.Windows.Forms.Button()
        Me.btnZoomPlus = New System.Windows.Forms.Button()
        Me.btnScale200 = New System.Windows.Forms.Button()
        Me.btnScale50 = New System.Windows.Forms.Button()
        Me.btnZoom = New System.Windows.Forms.Button()
        Me.btnScale100 = New System.Windows.Forms.Button()
        Me.chkPrint = New System.Windows.Forms.CheckBox()
        Me.btnRight = New System.Windows.Forms.Button()
        Me.btnLeft = New System.Windows.Forms.Button()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.DateiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSave = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSaveAs = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRename = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPageSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrintPreview = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuProperties = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UndoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RedoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuClip = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuResetSelection = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRotateRight = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRotateLeft = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRotate180 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAutoRotate = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFlipVert = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFlipHoriz = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRemoveRedEyes = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHist = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuOpenWith = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddApplication = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuDefaultApp = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpenWithDefaultAutoStart = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFullScreen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFavorites = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFitToPrint = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUseEmbeddedColorProfile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSlideShow = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSlideShowSecs0 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSlideShowSecs1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSlideShowSecs2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSlideShowSecs3 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSlideShowSecs5 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSlideShowSecs10 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSlideShowSecsFree = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPresentation = New System.Windows.Forms.ToolStripMenuItem()
        Me.cdlg1 = New System.Windows.Forms.SaveFileDialog()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlFullScreen = New System.Windows.Forms.Panel()
        Me.btnFSClose = New System.Windows.Forms.Button()
        Me.btnSlideShowStop = New System.Windows.Forms.Button()
        Me.btnFSExit = New System.Windows.Forms.Button()
        Me.btnSlideShow = New System.Windows.Forms.Button()
        Me.btnFSRight = New System.Windows.Forms.Button()
        Me.btnFSLeft = New System.Windows.Forms.Button()
        Me.TimerMouseHide = New System.Windows.Forms.Timer(Me.components)
        Me.TimerSlideShow = New System.Windows.Forms.Timer(Me.components)
        Me.TimerPnlHide = New System.Windows.Forms.Timer(Me.components)
        Me.Help = New System.Windows.Forms.HelpProvider()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.UcpB = New clsZoomPictureBox.UCPBox()
        Me.TimerResetIdle = New System.Windows.Forms.Timer(Me.components)
        Me.Panel1.SuspendLayout()
        CType(Me.nudPrints, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MenuStrip1.SuspendLayout()
        Me.pnlFullScreen.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnRemoveRed)
        Me.Panel1.Controls.Add(Me.btnRotateRight)
        Me.Panel1.Controls.Add(Me.btnRotateLeft)
        Me.Panel1.Controls.Add(Me.btnEdit)
        Me.Panel1.Controls.Add(Me.nudPrints)
        Me.Panel1.Controls.Add(Me.btnDelete)
        Me.Panel1.Controls.Add(Me.btnCrop)
        Me.Panel1.Controls.Add(Me.btnZoomMinus)
        Me.Panel1.Controls.Add(Me.btnZoomPlus)
        Me.Panel1.Controls.Add(Me.btnScale200)
        Me.Panel1.Controls.Add(Me.btnScale50)
        Me.Panel1.Controls.Add(Me.btnZoom)
        Me.Panel1.Controls.Add(Me.btnScale100)
        Me.Panel1.Controls.Add(Me.chkPrint)
        Me.Panel1.Controls.Add(Me.btnRight)
        Me.Panel1.Controls.Add(Me.btnLeft)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 442)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(775, 31)
        Me.Panel1.TabIndex = 0
        '
        'btnRemoveRed
        '
        Me.btnRemoveRed.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRemoveRed.Image = My.Resources.Resources.RedEye
        Me.btnRemoveRed.Location = New System.Drawing.Point(612, 6)
        Me.btnRemoveRed.Name = "btnRemoveRed"
        Me.btnRemoveRed.Size = New System.Drawing.Size(22, 20)
        Me.btnRemoveRed.TabIndex = 18
        Me.ToolTip1.SetToolTip(Me.btnRemoveRed, "Zoom +")
        Me.btnRemoveRed.UseVisualStyleBackColor = True
        '
        'btnRotateRight
        '
        Me.btnRotateRight.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRotateRight.Image = My.Resources.Resources.rotateRight
        Me.btnRotateRight.Location = New System.Drawing.Point(484, 6)
        Me.btnRotateRight.Name = "btnRotateRight"
        Me.btnRotateRight.Size = New System.Drawing.Size(22, 20)
        Me.btnRotateRight.TabIndex = 17
        Me.ToolTip1.SetToolTip(Me.btnRotateRight, "drehen nach rechts")
        Me.btnRotateRight.UseVisualStyleBackColor = True
        '
        'btnRotateLeft
        '
        Me.btnRotateLeft.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRotateLeft.Image = My.Resources.Resources.rotateLeft
        Me.btnRotateLeft.Location = New System.Drawing.Point(457, 6)
        Me.btnRotateLeft.Name = "btnRotateLeft"
        Me.btnRotateLeft.Size = New System.Drawing.Size(22, 20)
        Me.btnRotateLeft.TabIndex = 16
        Me.ToolTip1.SetToolTip(Me.btnRotateLeft, "drehen nach linkgs")
        Me.btnRotateLeft.UseVisualStyleBackColor = True
        '
        'btnEdit
        '
        Me.btnEdit.Image = My.Resources.Resources.Edit
        Me.btnEdit.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnEdit.Location = New System.Drawing.Point(565, 4)
        Me.btnEdit.Name = "btnEdit"
        Me.btnEdit.Size = New System.Drawing.Size(42, 24)
        Me.btnEdit.TabIndex = 15
        Me.btnEdit.Text = "Edit"
        Me.btnEdit.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnEdit.UseVisualStyleBackColor = True
        '
        'nudPrints
        '
        Me.nudPrints.Location = New System.Drawing.Point(200, 6)
        Me.nudPrints.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudPrints.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudPrints.Name = "nudPrints"
        Me.nudPrints.Size = New System.Drawing.Size(44, 20)
        Me.nudPrints.TabIndex = 14
        Me.nudPrints.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'btnDelete
        '
        Me.btnDelete.AutoSize = True
        Me.btnDelete.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnDelete.Image = My.Resources.Resources.delete
        Me.btnDelete.Location = New System.Drawing.Point(249, 6)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(22, 21)
        Me.btnDelete.TabIndex = 13
        Me.ToolTip1.SetToolTip(Me.btnDelete, "löschen")
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'btnCrop
        '
        Me.btnCrop.Image = My.Resources.Resources.Crop
        Me.btnCrop.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCrop.Location = New System.Drawing.Point(639, 4)
        Me.btnCrop.Name = "btnCrop"
        Me.btnCrop.Size = New System.Drawing.Size(89, 24)
        Me.btnCrop.TabIndex = 12
        Me.btnCrop.Text = "Zuschneiden"
        Me.btnCrop.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnCrop.UseVisualStyleBackColor = True
        '
        'btnZoomMinus
        '
        Me.btnZoomMinus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnZoomMinus.Image = My.Resources.Resources.ZoomMinus
        Me.btnZoomMinus.Location = New System.Drawing.Point(538, 6)
        Me.btnZoomMinus.Name = "btnZoomMinus"
        Me.btnZoomMinus.Size = New System.Drawing.Size(22, 20)
        Me.btnZoomMinus.TabIndex = 11
        Me.ToolTip1.SetToolTip(Me.btnZoomMinus, "Zoom -")
        Me.btnZoomMinus.UseVisualStyleBackColor = True
        '
        'btnZoomPlus
        '
        Me.btnZoomPlus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnZoomPlus.Image = My.Resources.Resources.Zoomplus
        Me.btnZoomPlus.Location = New System.Drawing.Point(511, 6)
        Me.btnZoomPlus.Name = "btnZoomPlus"
        Me.btnZoomPlus.Size = New System.Drawing.Size(22, 20)
        Me.btnZoomPlus.TabIndex = 10
        Me.ToolTip1.SetToolTip(Me.btnZoomPlus, "Zoom +")
        Me.btnZoomPlus.UseVisualStyleBackColor = True
        '
        'btnScale200
        '
        Me.btnScale200.Location = New System.Drawing.Point(367, 5)
        Me.btnScale200.Name = "btnScale200"
        Me.btnScale200.Size = New System.Drawing.Size(42, 23)
        Me.btnScale200.TabIndex = 8
        Me.btnScale200.Text = "200%"
        Me.btnScale200.UseVisualStyleBackColor = True
        '
        'btnScale50
        '
        Me.btnScale50.Location = New System.Drawing.Point(276, 4)
        Me.btnScale50.Name = "btnScale50"
        Me.btnScale50.Size = New System.Drawing.Size(40, 24)
        Me.btnScale50.TabIndex = 7
        Me.btnScale50.Text = "50%"
        Me.btnScale50.UseVisualStyleBackColor = True
        '
        'btnZoom
        '
        Me.btnZoom.Location = New System.Drawing.Point(414, 4)
        Me.btnZoom.Name = "btnZoom"
        Me.btnZoom.Size = New System.Drawing.Size(38, 24)
        Me.btnZoom.TabIndex = 6
        Me.btnZoom.Text = "Fit"
        Me.btnZoom.UseVisualStyleBackColor = True
        '
        'btnScale100
        '
        Me.btnScale100.Location = New System.Drawing.Point(321, 4)
        Me.btnScale100.Name = "btnScale100"
        Me.btnScale100.Size = New System.Drawing.Size(41, 24)
        Me.btnScale100.TabIndex = 5
        Me.btnScale100.Text = "100%"
        Me.btnScale100.UseVisualStyleBackColor = True
        '
        'chkPrint
        '
        Me.chkPrint.AutoSize = True
        Me.chkPrint.Location = New System.Drawing.Point(128, 8)
        Me.chkPrint.Name = "chkPrint"
        Me.chkPrint.Size = New System.Drawing.Size(67, 17)
        Me.chkPrint.TabIndex = 4
        Me.chkPrint.Text = "Drucken"
        Me.chkPrint.UseVisualStyleBackColor = True
        '
        'btnRight
        '
        Me.btnRight.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRight.Location = New System.Drawing.Point(91, 1)
        Me.btnRight.Name = "btnRight"
        Me.btnRight.Size = New System.Drawing.Size(32, 31)
        Me.btnRight.TabIndex = 3
        Me.btnRight.Text = ">"
        Me.btnRight.UseVisualStyleBackColor = True
        '
        'btnLeft
        '
        Me.btnLeft.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnLeft.Location = New System.Drawing.Point(54, 1)
        Me.btnLeft.Name = "btnLeft"
        Me.btnLeft.Size = New System.Drawing.Size(32, 31)
        Me.btnLeft.TabIndex = 2
        Me.btnLeft.Text = "<"
        Me.btnLeft.UseVisualStyleBackColor = True
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DateiToolStripMenuItem, Me.EditToolStripMenuItem, Me.mnuView, Me.mnuFavorites, Me.mnuSettings})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(775, 24)
        Me.MenuStrip1.TabIndex = 2
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'DateiToolStripMenuItem
        '
        Me.DateiToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSave, Me.mnuSaveAs, Me.mnuRename, Me.mnuPageSetup, Me.mnuPrintPreview, Me.ToolStripMenuItem1, Me.mnuProperties})
        Me.DateiToolStripMenuItem.Name = "DateiToolStripMenuItem"
        Me.DateiToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.DateiToolStripMenuItem.Text = "&Datei"
        '
        'mnuSave
        '
        Me.mnuSave.Name = "mnuSave"
        Me.mnuSave.Size = New System.Drawing.Size(165, 22)
        Me.mnuSave.Text = "&Speichern"
        '
        'mnuSaveAs
        '
        Me.mnuSaveAs.Name = "mnuSaveAs"
        Me.mnuSaveAs.Size = New System.Drawing.Size(165, 22)
        Me.mnuSaveAs.Text = "&Speichern unter"
        '
        'mnuRename
        '
        Me.mnuRename.Name = "mnuRename"
        Me.mnuRename.Size = New System.Drawing.Size(165, 22)
        Me.mnuRename.Text = "&umbenennen"
        '
        'mnuPageSetup
        '
        Me.mnuPageSetup.Name = "mnuPageSetup"
        Me.mnuPageSetup.Size = New System.Drawing.Size(165, 22)
        Me.mnuPageSetup.Text = "&Seite einrichten"
        '
        'mnuPrintPreview
        '
        Me.mnuPrintPreview.Image = CType(resources.GetObject("mnuPrintPreview.Image"), System.Drawing.Image)
        Me.mnuPrintPreview.ImageTransparentColor = System.Drawing.Color.Black
        Me.mnuPrintPreview.Name = "mnuPrintPreview"
        Me.mnuPrintPreview.Size = New System.Drawing.Size(165, 22)
        Me.mnuPrintPreview.Text = "&Druck Voransicht"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(162, 6)
        '
        'mnuProperties
        '
        Me.mnuProperties.Name = "mnuProperties"
        Me.mnuProperties.Size = New System.Drawing.Size(165, 22)
        Me.mnuProperties.Text = "&Eigenschaften"
        '
        'EditToolStripMenuItem
        '
        Me.EditToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.UndoToolStripMenuItem, Me.RedoToolStripMenuItem, Me.ToolStripSeparator4, Me.mnuClip, Me.mnuResetSelection, Me.mnuCopy, Me.mnuDelete, Me.mnuRotateRight, Me.mnuRotateLeft, Me.mnuRotate180, Me.mnuAutoRotate, Me.ToolStripSeparator6, Me.mnuFlipVert, Me.mnuFlipHoriz, Me.ToolStripSeparator3, Me.mnuEdit, Me.mnuRemoveRedEyes, Me.mnuHist, Me.ToolStripSeparator5, Me.mnuOpenWith})
        Me.EditToolStripMenuItem.Name = "EditToolStripMenuItem"
        Me.EditToolStripMenuItem.Size = New System.Drawing.Size(71, 20)
        Me.EditToolStripMenuItem.Text = "&Bearbeiten"
        '
        'UndoToolStripMenuItem
        '
        Me.UndoToolStripMenuItem.Image = CType(resources.GetObject("UndoToolStripMenuItem.Image"), System.Drawing.Image)
        Me.UndoToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Black
        Me.UndoToolStripMenuItem.Name = "UndoToolStripMenuItem"
        Me.UndoToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Z), System.Windows.Forms.Keys)
        Me.UndoToolStripMenuItem.Size = New System.Drawing.Size(203, 22)
        Me.UndoToolStripMenuItem.Text = "&Rückgängig"
        '
        'RedoToolStripMenuItem
        '
        Me.RedoToolStripMenuItem.Image = CType(resources.GetObject("RedoToolStripMenuItem.Image"), System.Drawing.Image)
        Me.RedoToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Black
        Me.RedoToolStripMenuItem.Name = "RedoToolStripMenuItem"
        Me.RedoToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Y), System.Windows.Forms.Keys)
        Me.RedoToolStripMenuItem.Size = New System.Drawing.Size(203, 22)
        Me.RedoToolStripMenuItem.Text = "&Wiederholen"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(200, 6)
        '
        'mnuClip
        '
        Me.mnuClip.Enabled = False
        Me.mnuClip.Image = My.Resources.Resources.Crop
        Me.mnuClip.Name = "mnuClip"
        Me.mnuClip.Size = New System.Drawing.Size(203, 22)
        Me.mnuClip.Text = "&Zuschneiden"
        '
        'mnuResetSelection
        '
        Me.mnuResetSelection.Name = "mnuResetSelection"
        Me.mnuResetSelection.Size = New System.Drawing.Size(203, 22)
        Me.mnuResetSelection.Text = "&Auswahl zurücksetzen"
        '
        'mnuCopy
        '
        Me.mnuCopy.Image = My.Resources.Resources.CopyToolStripMenuItemImage
        Me.mnuCopy.Name = "mnuCopy"
        Me.mnuCopy.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.C), System.Windows.Forms.Keys)
        Me.mnuCopy.Size = New System.Drawing.Size(203, 22)
        Me.mnuCopy.Text = "&Kopieren"
        '
        'mnuDelete
        '
        Me.mnuDelete.Image = My.Resources.Resources.delete
        Me.mnuDelete.Name = "mnuDelete"
        Me.mnuDelete.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.D), System.Windows.Forms.Keys)
        Me.mnuDelete.Size = New System.Drawing.Size(203, 22)
        Me.mnuDelete.Text = "&Löschen"
        '
        'mnuRotateRight
        '
        Me.mnuRotateRight.Image = My.Resources.Resources.rotateRight
        Me.mnuRotateRight.Name = "mnuRotateRight"
        Me.mnuRotateRight.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Right), System.Windows.Forms.Keys)
        Me.mnuRotateRight.Size = New System.Drawing.Size(203, 22)
        Me.mnuRotateRight.Text = "&Drehen 90+"
        '
        'mnuRotateLeft
        '
        Me.mnuRotateLeft.Image = My.Resources.Resources.rotateLeft
        Me.mnuRotateLeft.Name = "mnuRotateLeft"
        Me.mnuRotateLeft.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Left), System.Windows.Forms.Keys)
        Me.mnuRotateLeft.Size = New System.Drawing.Size(203, 22)
        Me.mnuRotateLeft.Text = "&Drehen 90-"
        '
        'mnuRotate180
        '
        Me.mnuRotate180.Name = "mnuRotate180"
        Me.mnuRotate180.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Down), System.Windows.Forms.Keys)
        Me.mnuRotate180.Size = New System.Drawing.Size(203, 22)
        Me.mnuRotate180.Text = "&Drehen 180"
        '
        'mnuAutoRotate
        '
        Me.mnuAutoRotate.Image = My.Resources.Resources.rotate_automatically
        Me.mnuAutoRotate.Name = "mnuAutoRotate"
        Me.mnuAutoRotate.Size = New System.Drawing.Size(203, 22)
        Me.mnuAutoRotate.Text = "&Automatisch drehen"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(200, 6)
        '
        'mnuFlipVert
        '
        Me.mnuFlipVert.Name = "mnuFlipVert"
        Me.mnuFlipVert.Size = New System.Drawing.Size(203, 22)
        Me.mnuFlipVert.Text = "&Vertikal spiegeln"
        '
        'mnuFlipHoriz
        '
        Me.mnuFlipHoriz.Name = "mnuFlipHoriz"
        Me.mnuFlipHoriz.Size = New System.Drawing.Size(203, 22)
        Me.mnuFlipHoriz.Text = "&Horizontal spiegeln"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(200, 6)
        '
        'mnuEdit
        '
        Me.mnuEdit.Image = My.Resources.Resources.Edit
        Me.mnuEdit.Name = "mnuEdit"
        Me.mnuEdit.Size = New System.Drawing.Size(203, 22)
        Me.mnuEdit.Text = "&Bildbearbeitung"
        '
        'mnuRemoveRedEyes
        '
        Me.mnuRemoveRedEyes.Enabled = False
        Me.mnuRemoveRedEyes.Name = "mnuRemoveRedEyes"
        Me.mnuRemoveRedEyes.Size = New System.Drawing.Size(203, 22)
        Me.mnuRemoveRedEyes.Text = "&Rote Augen entfernen"
        '
        'mnuHist
        '
        Me.mnuHist.Checked = True
        Me.mnuHist.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuHist.Name = "mnuHist"
        Me.mnuHist.Size = New System.Drawing.Size(203, 22)
        Me.mnuHist.Text = "&Histogramm"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(200, 6)
        '
        'mnuOpenWith
        '
        Me.mnuOpenWith.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAddApplication, Me.ToolStripSeparator9, Me.mnuDefaultApp})
        Me.mnuOpenWith.Name = "mnuOpenWith"
        Me.mnuOpenWith.Size = New System.Drawing.Size(203, 22)
        Me.mnuOpenWith.Text = "&Öffnen mit"
        '
        'mnuAddApplication
        '
        Me.mnuAddApplication.Name = "mnuAddApplication"
        Me.mnuAddApplication.Size = New System.Drawing.Size(198, 22)
        Me.mnuAddApplication.Text = "Anwendung hinzufügen"
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(195, 6)
        '
        'mnuDefaultApp
        '
        Me.mnuDefaultApp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOpenWithDefaultAutoStart})
        Me.mnuDefaultApp.Name = "mnuDefaultApp"
        Me.mnuDefaultApp.Size = New System.Drawing.Size(198, 22)
        Me.mnuDefaultApp.Text = "Voreinstellung"
        '
        'mnuOpenWithDefaultAutoStart
        '
        Me.mnuOpenWithDefaultAutoStart.Name = "mnuOpenWithDefaultAutoStart"
        Me.mnuOpenWithDefaultAutoStart.Size = New System.Drawing.Size(134, 22)
        Me.mnuOpenWithDefaultAutoStart.Text = "auto Start"
        '
        'mnuView
        '
        Me.mnuView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFullScreen})
        Me.mnuView.Name = "mnuView"
        Me.mnuView.Size = New System.Drawing.Size(54, 20)
        Me.mnuView.Text = "&Ansicht"
        '
        'mnuFullScreen
        '
        Me.mnuFullScreen.Name = "mnuFullScreen"
        Me.mnuFullScreen.ShortcutKeys = System.Windows.Forms.Keys.F11
        Me.mnuFullScreen.Size = New System.Drawing.Size(142, 22)
        Me.mnuFullScreen.Text = "&Vollbild"
        '
        'mnuFavorites
        '
        Me.mnuFavorites.Image = My.Resources.Resources.Favoriten
        Me.mnuFavorites.Name = "mnuFavorites"
        Me.mnuFavorites.Size = New System.Drawing.Size(81, 20)
        Me.mnuFavorites.Text = "&Favoriten"
        '
        'mnuSettings
        '
        Me.mnuSettings.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFitToPrint, Me.mnuUseEmbeddedColorProfile, Me.mnuSlideShow, Me.mnuPresentation})
        Me.mnuSettings.Name = "mnuSettings"
        Me.mnuSettings.Size = New System.Drawing.Size(82, 20)
        Me.mnuSettings.Text = "Einstellungen"
        '
        'mnuFitToPrint
        '
        Me.mnuFitToPrint.CheckOnClick = True
        Me.mnuFitToPrint.Name = "mnuFitToPrint"
        Me.mnuFitToPrint.Size = New System.Drawing.Size(266, 22)
        Me.mnuFitToPrint.Text = "an Druck anpassen"
        '
        'mnuUseEmbeddedColorProfile
        '
        Me.mnuUseEmbeddedColorProfile.Name = "mnuUseEmbeddedColorProfile"
        Me.mnuUseEmbeddedColorProfile.Size = New System.Drawing.Size(266, 22)
        Me.mnuUseEmbeddedColorProfile.Text = "&eingebettetes Fabschema verwenden"
        '
        'mnuSlideShow
        '
        Me.mnuSlideShow.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSlideShowSecs0, Me.mnuSlideShowSecs1, Me.mnuSlideShowSecs2, Me.mnuSlideShowSecs3, Me.mnuSlideShowSecs5, Me.mnuSlideShowSecs10, Me.mnuSlideShowSecsFree})
        Me.mnuSlideShow.Name = "mnuSlideShow"
        Me.mnuSlideShow.Size = New System.Drawing.Size(266, 22)
        Me.mnuSlideShow.Text = "DiaShow"
        '
        'mnuSlideShowSecs0
        '
        Me.mnuSlideShowSecs0.Name = "mnuSlideShowSecs0"
        Me.mnuSlideShowSecs0.Size = New System.Drawing.Size(137, 22)
        Me.mnuSlideShowSecs0.Text = "0,5"
        '
        'mnuSlideShowSecs1
        '
        Me.mnuSlideShowSecs1.Name = "mnuSlideShowSecs1"
        Me.mnuSlideShowSecs1.Size = New System.Drawing.Size(137, 22)
        Me.mnuSlideShowSecs1.Text = "1"
        '
        'mnuSlideShowSecs2
        '
        Me.mnuSlideShowSecs2.Name = "mnuSlideShowSecs2"
        Me.mnuSlideShowSecs2.Size = New System.Drawing.Size(137, 22)
        Me.mnuSlideShowSecs2.Text = "2"
        '
        'mnuSlideShowSecs3
        '
        Me.mnuSlideShowSecs3.Name = "mnuSlideShowSecs3"
        Me.mnuSlideShowSecs3.Size = New System.Drawing.Size(137, 22)
        Me.mnuSlideShowSecs3.Text = "3"
        '
        'mnuSlideShowSecs5
        '
        Me.mnuSlideShowSecs5.Name = "mnuSlideShowSecs5"
        Me.mnuSlideShowSecs5.Size = New System.Drawing.Size(137, 22)
        Me.mnuSlideShowSecs5.Text = "5"
        '
        'mnuSlideShowSecs10
        '
        Me.mnuSlideShowSecs10.Name = "mnuSlideShowSecs10"
        Me.mnuSlideShowSecs10.Size = New System.Drawing.Size(137, 22)
        Me.mnuSlideShowSecs10.Text = "10"
        '
        'mnuSlideShowSecsFree
        '
        Me.mnuSlideShowSecsFree.Name = "mnuSlideShowSecsFree"
        Me.mnuSlideShowSecsFree.Size = New System.Drawing.Size(137, 22)
        Me.mnuSlideShowSecsFree.Text = "FreierWert"
        '
        'mnuPresentation
        '
        Me.mnuPresentation.CheckOnClick = True
        Me.mnuPresentation.Name = "mnuPresentation"
        Me.mnuPresentation.Size = New System.Drawing.Size(266, 22)
        Me.mnuPresentation.Text = "&Präsentationsmodus"
        '
        'cdlg1
        '
        Me.cdlg1.Filter = "JPG-Dateien|*.jpg;*.jpeg|Tif-Dateien|*.Tif|PCX-Dateien|*.PCX|PNG-Dateien|*.PNG"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(198, 22)
        Me.ToolStripMenuItem2.Text = "Anwendung hinzufügen"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(195, 6)
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(198, 22)
        Me.ToolStripMenuItem3.Text = "Voreinstellung"
        '
        'pnlFullScreen
        '
        Me.pnlFullScreen.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.pnlFullScreen.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlFullScreen.CausesValidation = False
        Me.pnlFullScreen.Controls.Add(Me.btnFSClose)
        Me.pnlFullScreen.Controls.Add(Me.btnSlideShowStop)
        Me.pnlFullScreen.Controls.Add(Me.btnFSExit)
        Me.pnlFullScreen.Controls.Add(Me.btnSlideShow)
        Me.pnlFullScreen.Controls.Add(Me.btnFSRight)
        Me.pnlFullScreen.Controls.Add(Me.btnFSLeft)
        Me.pnlFullScreen.Location = New System.Drawing.Point(248, 362)
        Me.pnlFullScreen.Name = "pnlFullScreen"
        Me.pnlFullScreen.Size = New System.Drawing.Size(218, 37)
        Me.pnlFullScreen.TabIndex = 4
        '
        'btnFSClose
        '
        Me.btnFSClose.Font = New System.Drawing.Font("Arial", 6.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnFSClose.Location = New System.Drawing.Point(195, 0)
        Me.btnFSClose.Name = "btnFSClose"
        Me.btnFSClose.Size = New System.Drawing.Size(16, 17)
        Me.btnFSClose.TabIndex = 8
        Me.btnFSClose.Text = "X"
        Me.ToolTip1.SetToolTip(Me.btnFSClose, "Menü schließen")
        Me.btnFSClose.UseVisualStyleBackColor = True
        '
        'btnSlideShowStop
        '
        Me.btnSlideShowStop.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSlideShowStop.Image = My.Resources.Resources.Pause
        Me.btnSlideShowStop.Location = New System.Drawing.Point(36, 3)
        Me.btnSlideShowStop.Name = "btnSlideShowStop"
        Me.btnSlideShowStop.Size = New System.Drawing.Size(32, 31)
        Me.btnSlideShowStop.TabIndex = 7
        Me.ToolTip1.SetToolTip(Me.btnSlideShowStop, "Stop")
        Me.btnSlideShowStop.UseVisualStyleBackColor = True
        '
        'btnFSExit
        '
        Me.btnFSExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnFSExit.Image = My.Resources.Resources.Schließen
        Me.btnFSExit.Location = New System.Drawing.Point(157, 3)
        Me.btnFSExit.Name = "btnFSExit"
        Me.btnFSExit.Size = New System.Drawing.Size(32, 31)
        Me.btnFSExit.TabIndex = 6
        Me.ToolTip1.SetToolTip(Me.btnFSExit, "schließen")
        Me.btnFSExit.UseVisualStyleBackColor = True
        '
        'btnSlideShow
        '
        Me.btnSlideShow.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSlideShow.Image = My.Resources.Resources.Start
        Me.btnSlideShow.Location = New System.Drawing.Point(7, 3)
        Me.btnSlideShow.Name = "btnSlideShow"
        Me.btnSlideShow.Size = New System.Drawing.Size(32, 31)
        Me.btnSlideShow.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.btnSlideShow, "Diashow")
        Me.btnSlideShow.UseVisualStyleBackColor = True
        '
        'btnFSRight
        '
        Me.btnFSRight.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnFSRight.Image = My.Resources.Resources.Vor
        Me.btnFSRight.Location = New System.Drawing.Point(112, 3)
        Me.btnFSRight.Name = "btnFSRight"
        Me.btnFSRight.Size = New System.Drawing.Size(32, 31)
        Me.btnFSRight.TabIndex = 4
        Me.ToolTip1.SetToolTip(Me.btnFSRight, "vorg")
        Me.btnFSRight.UseVisualStyleBackColor = True
        '
        'btnFSLeft
        '
        Me.btnFSLeft.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnFSLeft.Image = My.Resources.Resources.Zurück
        Me.btnFSLeft.Location = New System.Drawing.Point(83, 3)
        Me.btnFSLeft.Name = "btnFSLeft"
        Me.btnFSLeft.Size = New System.Drawing.Size(32, 31)
        Me.btnFSLeft.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me.btnFSLeft, "zurück")
        Me.btnFSLeft.UseVisualStyleBackColor = True
        '
        'TimerMouseHide
        '
        Me.TimerMouseHide.Interval = 5000
        '
        'TimerSlideShow
        '
        Me.TimerSlideShow.Interval = 5000
        '
        'TimerPnlHide
        '
        Me.TimerPnlHide.Interval = 20000
        '
        'UcpB
        '
        Me.UcpB.Application = Nothing
        Me.UcpB.AutoScroll = True
        Me.UcpB.Cursor = System.Windows.Forms.Cursors.Default
        Me.UcpB.DrawCircle = False
        Me.UcpB.FullScreenMode = False
        Me.UcpB.Image = Nothing
        Me.UcpB.Location = New System.Drawing.Point(0, 24)
        Me.UcpB.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.UcpB.Name = "UcpB"
        Me.UcpB.path = Nothing
        Me.UcpB.PicCompression = CType(95, Long)
        Me.UcpB.Scale = 1.0!
        Me.UcpB.Size = New System.Drawing.Size(775, 417)
        Me.UcpB.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.UcpB.Stream = Nothing
        Me.UcpB.TabIndex = 3
        Me.UcpB.XYRelation = 0R
        '
        'TimerResetIdle
        '
        Me.TimerResetIdle.Interval = 30000
        '
        'frmViewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(775, 473)
        Me.Controls.Add(Me.pnlFullScreen)
        Me.Controls.Add(Me.UcpB)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Help.SetHelpKeyword(Me, "index.htm#2.Viewer")
        Me.Help.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.Topic)
        Me.Help.SetHelpString(Me, "")
        Me.KeyPreview = True
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmViewer"
        Me.Help.SetShowHelp(Me, True)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "_frmViewer"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.nudPrints, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.pnlFullScreen.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents btnRight As System.Windows.Forms.Button
    Friend WithEvents btnLeft As System.Windows.Forms.Button
    Friend WithEvents chkPrint As System.Windows.Forms.CheckBox
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents DateiToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveAs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UndoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RedoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRotateRight As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRotateLeft As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuOpenWith As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAddApplication As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuDefaultApp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnScale100 As System.Windows.Forms.Button
    Friend WithEvents btnZoom As System.Windows.Forms.Button
    Friend WithEvents btnScale50 As System.Windows.Forms.Button
    Friend WithEvents btnScale200 As System.Windows.Forms.Button
    Friend WithEvents btnZoomPlus As System.Windows.Forms.Button
    Friend WithEvents btnZoomMinus As System.Windows.Forms.Button
    Friend WithEvents UcpB As clsZoomPictureBox.UCPBox
    Friend WithEvents mnuClip As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnCrop As System.Windows.Forms.Button
    Friend WithEvents mnuSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFitToPrint As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSave As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cdlg1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents btnDelete As System.Windows.Forms.Button
    Friend WithEvents mnuAutoRotate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuResetSelection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPrintPreview As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents nudPrints As System.Windows.Forms.NumericUpDown
    Friend WithEvents mnuPageSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenWithDefaultAutoStart As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuProperties As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFullScreen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlFullScreen As System.Windows.Forms.Panel
    Friend WithEvents btnFSRight As System.Windows.Forms.Button
    Friend WithEvents btnFSLeft As System.Windows.Forms.Button
    Friend WithEvents btnSlideShow As System.Windows.Forms.Button
    Friend WithEvents btnFSExit As System.Windows.Forms.Button
    Friend WithEvents btnSlideShowStop As System.Windows.Forms.Button
    Friend WithEvents TimerMouseHide As System.Windows.Forms.Timer
    Friend WithEvents TimerSlideShow As System.Windows.Forms.Timer
    Friend WithEvents btnFSClose As System.Windows.Forms.Button
    Friend WithEvents mnuSlideShow As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSlideShowSecs0 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSlideShowSecs1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSlideShowSecs2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSlideShowSecs3 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSlideShowSecs5 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSlideShowSecs10 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSlideShowSecsFree As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TimerPnlHide As System.Windows.Forms.Timer
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHist As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnEdit As System.Windows.Forms.Button
    Friend WithEvents Help As System.Windows.Forms.HelpProvider
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuFlipVert As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFlipHoriz As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuUseEmbeddedColorProfile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFavorites As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRename As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnRotateLeft As System.Windows.Forms.Button
    Friend WithEvents btnRotateRight As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents mnuRotate180 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRemoveRedEyes As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnRemoveRed As System.Windows.Forms.Button
    Friend WithEvents mnuPresentation As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TimerResetIdle As System.Windows.Forms.Timer
End Class
