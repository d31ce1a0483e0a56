Partial Public Class ClsFolderTreeview
    Inherits System.Windows.Forms.TreeView

    'Required by the Windows Form Designer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ClsFolderTreeview))
        Me.TreeNodeImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.cmnuCopyMove = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmnuCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuMove = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuCopyMoveCancel = New System.Windows.Forms.ToolStripMenuItem()
        Me.TimerTVHover = New System.Windows.Forms.Timer(Me.components)
        Me.TimerTVScroll = New System.Windows.Forms.Timer(Me.components)
        Me.tGotFocusSelect = New System.Windows.Forms.Timer(Me.components)
        Me.cmnuCopyMove.SuspendLayout()
        Me.SuspendLayout()
        '
        'TreeNodeImageList
        '
        Me.TreeNodeImageList.ImageStream = CType(resources.GetObject("TreeNodeImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.TreeNodeImageList.TransparentColor = System.Drawing.Color.Transparent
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
        'cmnuCopyMove
        '
        Me.cmnuCopyMove.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmnuCopy, Me.cmnuMove, Me.cmnuCopyMoveCancel})
        Me.cmnuCopyMove.Name = "cmnuCopyMove"
        Me.cmnuCopyMove.Size = New System.Drawing.Size(144, 70)
        '
        'cmnuCopy
        '
        Me.cmnuCopy.Name = "cmnuCopy"
        Me.cmnuCopy.Size = New System.Drawing.Size(143, 22)
        Me.cmnuCopy.Text = "&kopieren"
        '
        'cmnuMove
        '
        Me.cmnuMove.Name = "cmnuMove"
        Me.cmnuMove.Size = New System.Drawing.Size(143, 22)
        Me.cmnuMove.Text = "&verschieben"
        '
        'cmnuCopyMoveCancel
        '
        Me.cmnuCopyMoveCancel.Name = "cmnuCopyMoveCancel"
        Me.cmnuCopyMoveCancel.Size = New System.Drawing.Size(143, 22)
        Me.cmnuCopyMoveCancel.Text = "&abbrechen"
        '
        'TimerTVHover
        '
        '
        'TimerTVScroll
        '
        '
        'tGotFocusSelect
        '
        '
        'ClsFolderTreeview
        '
        Me.AllowDrop = True
        Me.ImageIndex = 0
        Me.ImageList = Me.TreeNodeImageList
        Me.LabelEdit = True
        Me.LineColor = System.Drawing.Color.Black
        Me.SelectedImageIndex = 1
        Me.ShowNodeToolTips = True
        Me.cmnuCopyMove.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
