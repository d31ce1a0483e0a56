Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents EditToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UndoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RedoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents CutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PasteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator11 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRename As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator12 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuRotateRight As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRotateLeft As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAutoRotate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSend As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSendSelection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSendChecked As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuConvertRaw As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuResize As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuNumber As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SelectAllToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuUncheck As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCheckSelected As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSelectChecked As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPicturesPerPrint As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenWith As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAddApplication As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuStartViewer As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDefaultApp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenWithDefaultAutoStart As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuProperties As System.Windows.Forms.ToolStripMenuItem
End Class
