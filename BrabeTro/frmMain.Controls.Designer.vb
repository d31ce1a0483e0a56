Option Explicit On
Option Infer Off
Imports clsPPData

Partial Class frmMain
    Inherits System.Windows.Forms.Form

#Region " File Menu "
    Friend WithEvents mnuEditLang As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
#End Region

#Region " View Menu "
    Friend WithEvents ViewToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolBarToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StatusBarToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FoldersToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuShowSubfolders As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuVirtual As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLoadImages As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSort As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRefresh As System.Windows.Forms.ToolStripMenuItem
#End Region

#Region " Tools Menu "
    Friend WithEvents ToolsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OptionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMultiTask As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOptionsMono As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLanguage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLangDeutsch As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLangEnglish As System.Windows.Forms.ToolStripMenuItem
#End Region

#Region " Help Menu "
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ContentsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents IndexToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SearchToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
#End Region

#Region " Treeview Controls "
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer

    Public WithEvents mnuFavorites As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuAddFav As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuFavAddFolder As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuSep As System.Windows.Forms.ToolStripSeparator
#End Region

#Region "Presonal"
    Friend WithEvents mnuWIA As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWIAScan As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenDatabase As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSearchDatabase As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuClearUndo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuThrowEx As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDonate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuNewDB As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImportDatabase As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRegisterShellExtension As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRemoveShellExtension As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDataBase As System.Windows.Forms.ToolStripMenuItem
#End Region

#Region " Timers "
    Friend WithEvents TEnableMenus As System.Windows.Forms.Timer
#End Region

#Region " Controls "
    Friend WithEvents clsTVData As clsPPDataTreeview
    Friend WithEvents Listview As clsPictureDataListview
#End Region

End Class
