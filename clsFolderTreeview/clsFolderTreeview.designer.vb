<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ClsFolderTreeview
    Inherits System.Windows.Forms.TreeView

    'Required by the Component Designer.
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ClsFolderTreeview))
        Me.TreeNodeImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.cmnuCopyMove = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmnuCopy = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnuMove = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnuCopyMoveCancel = New System.Windows.Forms.ToolStripMenuItem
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
    Public WithEvents TreeNodeImageList As System.Windows.Forms.ImageList
    Protected WithEvents cmnuCopyMove As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cmnuCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuMove As System.Windows.Forms.ToolStripMenuItem
    Protected WithEvents TimerTVHover As System.Windows.Forms.Timer
    Protected WithEvents TimerTVScroll As System.Windows.Forms.Timer
    Protected WithEvents tGotFocusSelect As System.Windows.Forms.Timer
    Friend WithEvents cmnuCopyMoveCancel As System.Windows.Forms.ToolStripMenuItem

End Class
