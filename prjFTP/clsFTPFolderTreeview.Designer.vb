Partial Class clsFTPFolderTreeview
    Inherits clsFolderTreeview.ClsFolderTreeview

    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(clsFTPFolderTreeview))
        Me.CMnuPPFTPFolder = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmnuUndo = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuRedo = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmnuCut = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuPaste = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.CMnuAddFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.cMnuDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuRemoveServer = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmnuSplit = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuRefresh = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmnuProperties = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.CMnuPPFTPFolder.SuspendLayout()
        Me.SuspendLayout()
        '
        'TreeNodeImageList
        '
        Me.TreeNodeImageList.ImageStream = CType(resources.GetObject("TreeNodeImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.TreeNodeImageList.Images.SetKeyName(0, "ClosedFolder")
        Me.TreeNodeImageList.Images.SetKeyName(1, "OpenFolder")
        Me.TreeNodeImageList.Images.SetKeyName(2, "MYCOMP")
        Me.TreeNodeImageList.Images.SetKeyName(3, "PERSONAL")
        Me.TreeNodeImageList.Images.SetKeyName(4, "CDDRIVE")
        Me.TreeNodeImageList.Images.SetKeyName(5, "DRIVE")
        Me.TreeNodeImageList.Images.SetKeyName(6, "FLOPPY")
        Me.TreeNodeImageList.Images.SetKeyName(7, "folder.png")
        Me.TreeNodeImageList.Images.SetKeyName(8, "DESKTOP")
        Me.TreeNodeImageList.Images.SetKeyName(9, "NETWORK")
        Me.TreeNodeImageList.Images.SetKeyName(10, "INTERNET")
        '
        'CMnuPPFTPFolder
        '
        Me.CMnuPPFTPFolder.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmnuUndo, Me.cmnuRedo, Me.ToolStripSeparator3, Me.cmnuCopy, Me.cmnuCut, Me.cmnuPaste, Me.ToolStripSeparator4, Me.CMnuAddFolder, Me.ToolStripSeparator1, Me.cMnuDelete, Me.cmnuRemoveServer, Me.ToolStripSeparator5, Me.cmnuSplit, Me.cmnuClose, Me.cmnuRefresh, Me.ToolStripSeparator2, Me.cmnuProperties})
        Me.CMnuPPFTPFolder.Name = "CMnuPPData"
        Me.CMnuPPFTPFolder.Size = New System.Drawing.Size(176, 298)
        '
        'cmnuUndo
        '
        Me.cmnuUndo.Name = "cmnuUndo"
        Me.cmnuUndo.Size = New System.Drawing.Size(175, 22)
        Me.cmnuUndo.Text = "Rückgängig"
        '
        'cmnuRedo
        '
        Me.cmnuRedo.Name = "cmnuRedo"
        Me.cmnuRedo.Size = New System.Drawing.Size(175, 22)
        Me.cmnuRedo.Text = "Wiederherstellen"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(172, 6)
        '
        'cmnuCut
        '
        Me.cmnuCut.Name = "cmnuCut"
        Me.cmnuCut.Size = New System.Drawing.Size(175, 22)
        Me.cmnuCut.Text = "&Ausschneiden"
        '
        'cmnuPaste
        '
        Me.cmnuPaste.Name = "cmnuPaste"
        Me.cmnuPaste.Size = New System.Drawing.Size(175, 22)
        Me.cmnuPaste.Text = "&Einfügen"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(172, 6)
        '
        'CMnuAddFolder
        '
        Me.CMnuAddFolder.Name = "CMnuAddFolder"
        Me.CMnuAddFolder.Size = New System.Drawing.Size(175, 22)
        Me.CMnuAddFolder.Text = "Ordner hinzufügen"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(172, 6)
        '
        'cMnuDelete
        '
        Me.cMnuDelete.Name = "cMnuDelete"
        Me.cMnuDelete.Size = New System.Drawing.Size(175, 22)
        Me.cMnuDelete.Text = "Löschen"
        '
        'cmnuRemoveServer
        '
        Me.cmnuRemoveServer.Enabled = False
        Me.cmnuRemoveServer.Name = "cmnuRemoveServer"
        Me.cmnuRemoveServer.Size = New System.Drawing.Size(175, 22)
        Me.cmnuRemoveServer.Text = "Server entfernen"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(172, 6)
        '
        'cmnuSplit
        '
        Me.cmnuSplit.Name = "cmnuSplit"
        Me.cmnuSplit.Size = New System.Drawing.Size(175, 22)
        Me.cmnuSplit.Text = "&Teilen"
        '
        'cmnuClose
        '
        Me.cmnuClose.Name = "cmnuClose"
        Me.cmnuClose.Size = New System.Drawing.Size(175, 22)
        Me.cmnuClose.Text = "schließen"
        Me.cmnuClose.Visible = False
        '
        'cmnuRefresh
        '
        Me.cmnuRefresh.Name = "cmnuRefresh"
        Me.cmnuRefresh.Size = New System.Drawing.Size(175, 22)
        Me.cmnuRefresh.Text = "&aktualisieren"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(172, 6)
        '
        'cmnuProperties
        '
        Me.cmnuProperties.Name = "cmnuProperties"
        Me.cmnuProperties.Size = New System.Drawing.Size(175, 22)
        Me.cmnuProperties.Text = "Eigenschaften"
        '
        'cmnuCopy
        '
        Me.cmnuCopy.Name = "cmnuCopy"
        Me.cmnuCopy.Size = New System.Drawing.Size(175, 22)
        Me.cmnuCopy.Text = "kopieren"
        '
        'clsFTPFolderTreeview
        '
        Me.ContextMenuStrip = Me.CMnuPPFTPFolder
        Me.CMnuPPFTPFolder.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmnuRefresh As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuClose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuSplit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cMnuDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents CMnuAddFolder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cmnuPaste As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuCut As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cmnuProperties As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents cmnuUndo As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents cmnuRedo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cmnuRemoveServer As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuCopy As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Context menu for FTP/WebDav folders
    ''' </summary>
    ''' <remarks></remarks>
    Public WithEvents CMnuPPFTPFolder As System.Windows.Forms.ContextMenuStrip
End Class
