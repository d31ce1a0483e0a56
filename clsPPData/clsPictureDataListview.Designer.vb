Partial Class clsPictureDataListview
    Inherits prjFTP.clsPictureFTPListview

    Friend WithEvents CMnuPPDataListview As System.Windows.Forms.ContextMenuStrip
    Private components As System.ComponentModel.IContainer
    Friend WithEvents CMnuCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CMnuCut As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cMnuDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CMnuPaste As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cMnuInsert As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cmnuInsertBefore As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuInsertAfter As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuInsertCancel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cmnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuUpdate As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents cmnuUpdateExif As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuProperties As System.Windows.Forms.ToolStripMenuItem

    ' verhindern, daß das Initialisieren des Komponenten-Designers
    ' überschrieben wird.
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(clsPictureDataListview))
        Me.CMnuPPDataListview = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CMnuCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.CMnuCut = New System.Windows.Forms.ToolStripMenuItem()
        Me.CMnuPaste = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.cMnuDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuUpdate = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuUpdateExif = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmnuProperties = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.cMnuInsert = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmnuInsertBefore = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuInsertAfter = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuInsertCancel = New System.Windows.Forms.ToolStripMenuItem()
        Me.CMnuPPDataListview.SuspendLayout()
        Me.cMnuInsert.SuspendLayout()
        Me.SuspendLayout()
        '
        'TreeNodeImageList
        '
        Me.TreeNodeImageList.ImageStream = CType(resources.GetObject("TreeNodeImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.TreeNodeImageList.Images.SetKeyName(0, "ClosedFolder")
        Me.TreeNodeImageList.Images.SetKeyName(1, "OpenFolder")
        '
        'CMnuPPDataListview
        '
        Me.CMnuPPDataListview.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CMnuCopy, Me.CMnuCut, Me.CMnuPaste, Me.ToolStripSeparator1, Me.cMnuDelete, Me.cmnuUpdate, Me.cmnuUpdateExif, Me.ToolStripSeparator2, Me.cmnuProperties, Me.ToolStripSeparator3, Me.cmnuFile})
        Me.CMnuPPDataListview.Name = "CMnuPPData"
        Me.CMnuPPDataListview.Size = New System.Drawing.Size(186, 198)
        '
        'CMnuCopy
        '
        Me.CMnuCopy.Name = "CMnuCopy"
        Me.CMnuCopy.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.C), System.Windows.Forms.Keys)
        Me.CMnuCopy.Size = New System.Drawing.Size(185, 22)
        Me.CMnuCopy.Text = "&Kopieren"
        '
        'CMnuCut
        '
        Me.CMnuCut.Name = "CMnuCut"
        Me.CMnuCut.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.X), System.Windows.Forms.Keys)
        Me.CMnuCut.Size = New System.Drawing.Size(185, 22)
        Me.CMnuCut.Text = "&Ausschneiden"
        '
        'CMnuPaste
        '
        Me.CMnuPaste.Name = "CMnuPaste"
        Me.CMnuPaste.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.V), System.Windows.Forms.Keys)
        Me.CMnuPaste.Size = New System.Drawing.Size(185, 22)
        Me.CMnuPaste.Text = "&Einfügen"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(182, 6)
        '
        'cMnuDelete
        '
        Me.cMnuDelete.Name = "cMnuDelete"
        Me.cMnuDelete.Size = New System.Drawing.Size(185, 22)
        Me.cMnuDelete.Text = "&Löschen"
        '
        'cmnuUpdate
        '
        Me.cmnuUpdate.Name = "cmnuUpdate"
        Me.cmnuUpdate.Size = New System.Drawing.Size(185, 22)
        Me.cmnuUpdate.Text = "Update"
        '
        'cmnuUpdateExif
        '
        Me.cmnuUpdateExif.CheckOnClick = True
        Me.cmnuUpdateExif.Name = "cmnuUpdateExif"
        Me.cmnuUpdateExif.Size = New System.Drawing.Size(185, 22)
        Me.cmnuUpdateExif.Text = "Exif updaten"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(182, 6)
        '
        'cmnuProperties
        '
        Me.cmnuProperties.Name = "cmnuProperties"
        Me.cmnuProperties.Size = New System.Drawing.Size(185, 22)
        Me.cmnuProperties.Text = "&Eigenschaften"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(182, 6)
        '
        'cmnuFile
        '
        Me.cmnuFile.Name = "cmnuFile"
        Me.cmnuFile.Size = New System.Drawing.Size(185, 22)
        Me.cmnuFile.Text = "Dateifunktionen"
        '
        'cMnuInsert
        '
        Me.cMnuInsert.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmnuInsertBefore, Me.cmnuInsertAfter, Me.cmnuInsertCancel})
        Me.cMnuInsert.Name = "CMnuPPData"
        Me.cMnuInsert.Size = New System.Drawing.Size(208, 70)
        '
        'cmnuInsertBefore
        '
        Me.cmnuInsertBefore.Name = "cmnuInsertBefore"
        Me.cmnuInsertBefore.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.C), System.Windows.Forms.Keys)
        Me.cmnuInsertBefore.Size = New System.Drawing.Size(207, 22)
        Me.cmnuInsertBefore.Text = "Vorher einfügen"
        '
        'cmnuInsertAfter
        '
        Me.cmnuInsertAfter.Name = "cmnuInsertAfter"
        Me.cmnuInsertAfter.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.X), System.Windows.Forms.Keys)
        Me.cmnuInsertAfter.Size = New System.Drawing.Size(207, 22)
        Me.cmnuInsertAfter.Text = "Danach einfügen"
        '
        'cmnuInsertCancel
        '
        Me.cmnuInsertCancel.Name = "cmnuInsertCancel"
        Me.cmnuInsertCancel.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.V), System.Windows.Forms.Keys)
        Me.cmnuInsertCancel.Size = New System.Drawing.Size(207, 22)
        Me.cmnuInsertCancel.Text = "Abbrechen"
        '
        'clsPictureDataListview
        '
        Me.ContextMenuStrip = Me.CMnuPPDataListview
        Me.CMnuPPDataListview.ResumeLayout(False)
        Me.cMnuInsert.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
