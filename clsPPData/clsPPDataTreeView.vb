' Declares the state behind a TreeView subclass that links tree nodes to rows of the dsPP dataset.
' This state includes the dataset and its category tables, and the selected, right-clicked,
' hovered and highlighted nodes. It also includes the context menus and timers, references to a
' paired split tree, and the events the class publishes. The properties at the end only read or
' write their backing fields, with no checks or side effects, so setting them changes nothing else
' in the tree.
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal


Partial Public Class clsPPDataTreeview
    Inherits TreeView
    Implements LibBrabeTro.IFrmLang
    Public rootDataNode As TreeNode
    Public Exif As ClsExif


    ''' <summary>
    ''' WithEvents lets Handles clauses in this class bind to the dataset's events. Assigning a new
    ''' dsPP moves those bindings to the new object, and assigning Nothing detaches them.
    ''' </summary>
    Private WithEvents _DBPP As dsPP
    Private _LastLoadedParentCategory As dsPP.ParentCategoriesRow
    Private _LastLoadedParentCategoryID As Long

    Private _SelNode As TreeNode
    Private _RightClickedNode As TreeNode

    Private _SelPCat As dsPP.ParentCategoriesRow
    Private _blnDBPPCreated As Boolean

    Private _PPDataPictureListview As clsPictureDataListview


    ''' <summary>
    ''' As with _DBPP, reassigning this WithEvents field rebinds any Handles clauses to the new
    ''' table instance.
    ''' </summary>
    Private WithEvents Categories As dsPP.CategoriesDataTable

    Private WithEvents ParentCategories As dsPP.ParentCategoriesDataTable
    Private CopyMove As ClsGlobal.enumCopyMove

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ppDataTreeImagList As System.Windows.Forms.ImageList
    Friend WithEvents cmnuCopyMove As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cmnuCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuMove As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuCopyMoveCancel As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents CMnuPPData As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents CMnuAddCat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TimerTVHover As System.Windows.Forms.Timer
    Friend WithEvents TimerTVScroll As System.Windows.Forms.Timer
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cMnuDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cmnuSlideShow As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuSlideShowNumber As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuRemoveNumbers As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cmnuAddPicturesOnCheck As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuRemovePicturesOnCheck As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuSelectFolder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuUpdate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuUpdatePicturesOnCheck As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuCut As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuCopyClip As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuPaste As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cmnuLink As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuPasteLink As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cmnuRefresh As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuOpenFolderOnDisk As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuSplit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuClose As System.Windows.Forms.ToolStripMenuItem
    Private _Application As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase
    ''' <summary>
    ''' SByte spans -128 to 127, so this field can carry a sign as well as a magnitude.
    ''' </summary>
    Private m_iScrollDir As SByte
    Private mHoverNode As TreeNode
    Private mDragOverNode As TreeNode
    Private mHovercount As Integer
    Friend WithEvents TimerGotFocus As System.Windows.Forms.Timer
    Private _HighlightedNode As TreeNode
    Private _MouseButton As MouseButtons
    Private _blnDontRaiseEvents As Boolean
    Private _blnLostFocus As Boolean
    Private _blnHasFocus As Boolean
    Private _lvData As clsPictureDataListview
    Private _EditMenu As System.Windows.Forms.ToolStripMenuItem
    Private Const ClassName As String = "clsPPDataTreeview"
    Private _initialPCatID As Long
    Private _initialPath As String
    Private _ignoreFocus As Boolean
    ''' <summary>
    ''' A Public Event can be raised only from inside this class through RaiseEvent; outside code
    ''' can only add or remove handlers.
    ''' </summary>
    Public Event ParentCategorySelected As ParentCategorySelectedEventHandler
    Public Event LoadFolder As LoadFolderEventHandler
    Private _blnSelSearch As Boolean
    Private _blnUpdateExif As Boolean
    Private _SearchedPictureFile As String
    Public Event SplitTreeAdded As SplitTreeAddedEventHandler
    Public Event SplitTreeRemoved As SplitTreeRemovedEventHandler

    ''' <summary>
    ''' These two references of the same type let one tree point to a second tree and the second
    ''' point back to it. Both stay Nothing until they are assigned.
    ''' </summary>
    Friend SplitTree As clsPPDataTreeview
    Friend ParentSplitTree As clsPPDataTreeview
    Friend WithEvents CMnuAddPicture As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuProperties As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' HasFocus is only a stored flag. Setting it does not move keyboard focus, so it can disagree
    ''' with the control's own Focused property.
    ''' </summary>
    Public Property HasFocus() As Boolean
        Get
            Return _blnHasFocus
        End Get
        Set(ByVal value As Boolean)
            _blnHasFocus = value
        End Set
    End Property

    ''' <summary>
    ''' The setter is public, so callers can store any node here, including Nothing or a node that
    ''' does not belong to this tree.
    ''' </summary>
    Public Property RightClickedNode() As TreeNode
        Get
            Return _RightClickedNode
        End Get
        Set(ByVal value As TreeNode)
            _RightClickedNode = value
        End Set
    End Property

    Public Property SelSearch() As Boolean
        Get
            Return _blnSelSearch
        End Get
        Set(ByVal value As Boolean)
            _blnSelSearch = value
        End Set
    End Property

    ''' <summary>
    ''' Outside code can only read this property; only code inside this class can change _SelPCat,
    ''' which stays Nothing until it is set.
    ''' </summary>
    Public ReadOnly Property SelPCat() As dsPP.ParentCategoriesRow
        Get
            Return _SelPCat
        End Get
    End Property

    ''' <summary>
    ''' The setter stores the given menu item reference as it is and attaches no handlers to it.
    ''' </summary>
    Public Property EditMenu() As System.Windows.Forms.ToolStripMenuItem
        Get
            Return _EditMenu
        End Get
        Set(ByVal value As System.Windows.Forms.ToolStripMenuItem)
            _EditMenu = value
        End Set
    End Property
End Class
