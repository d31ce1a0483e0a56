' Extends the picture list view to hold FTP items, a copy collection and a link to an FTP folder
' tree view. The designer setup builds two context menus. The main one becomes the control's
' ContextMenuStrip and offers undo, redo, copy, cut, paste, new folder, delete, update and
' properties. The separate insert menu offers before, after and cancel but is not attached to the
' control. The constructor runs that setup first and then binds an FTPLVItemCol to this instance,
' while the remaining properties hand out the stored tree view, FTP properties, edit menu and copy
' collection and count FTP items with images in memory.
Imports PictureListView
Imports clsFolderTreeview
Imports LibBrabeTro
Imports System.IO

Partial Public Class clsPictureFTPListview
    Inherits PictureListView.ucPictureListview

#Region "Privates"
    Private Const ClassName As String = "clsPictureFTPListview"
    Public Event LoadingFTPFolder As LoadingFTPFolderEventHandler
    Public Event EnableMenus As EnableMenusEventHandler  'USed to change the disabled state of menus.
    Public Event DeleteLVItems As DeleteLVItemsEventHandler 'USed to delete the items on the File treeview

    Private components As System.ComponentModel.IContainer
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents cMnuInsert As ContextMenuStrip
    Friend WithEvents cmnuInsertBefore As ToolStripMenuItem
    Friend WithEvents cmnuInsertAfter As ToolStripMenuItem
    Friend WithEvents cmnuInsertCancel As ToolStripMenuItem
    Friend WithEvents cmnuNewFolder As ToolStripMenuItem
    Public WithEvents cmnuUndo As ToolStripMenuItem
    Public WithEvents cmnuRedo As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator

    ''' <summary>
    ''' Bound to this list view at construction, and FTPItems returns this same instance, so every
    ''' caller works on one shared collection.
    ''' </summary>
    Private _FTPLVItemCol As FTPLVItemCol
    Private _FTPTreeview As clsFTPFolderTreeview
    Private _FTPProps As clsFTPWebDav.FTPProps
    Protected _lastContextMenu As System.Windows.Forms.ContextMenuStrip

    Dim _blnFirstFocus As Boolean = True
    ''' <summary>
    ''' The default follows whether a debugger is attached when the control is created; the setter
    ''' can override it afterwards.
    ''' </summary>
    Dim _blnDontDrawItemFTPWebDav As Boolean = Debugger.IsAttached

    ''' <summary>
    ''' Backing store for both colCopy and colCopyFTP, so the two properties always return the same
    ''' reference, including Nothing while it is unset.
    ''' </summary>
    Private _colCopy As clsColFTPLVItems

    Private _cmnuInsertRes As EnumcMnuInsert

    Private _EditMenu As ToolStripMenuItem
    Protected _PtDragOver As Point    'the point of the last drag over event
    Protected __cmnuFile As ToolStripMenuItem

#End Region

#Region "Subs and functions Construtor"
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(clsPictureFTPListview))
        Me.CMnuPPFTPListview = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CMnuCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.CMnuCut = New System.Windows.Forms.ToolStripMenuItem()
        Me.CMnuPaste = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmnuNewFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.cMnuDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuUpdate = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmnuProperties = New System.Windows.Forms.ToolStripMenuItem()
        Me.cMnuInsert = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmnuInsertBefore = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuInsertAfter = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuInsertCancel = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuUndo = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuRedo = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.CMnuPPFTPListview.SuspendLayout()
        Me.cMnuInsert.SuspendLayout()
        Me.SuspendLayout()
        '
        'TreeNodeImageList
        '
        Me.TreeNodeImageList.ImageStream = CType(resources.GetObject("TreeNodeImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.TreeNodeImageList.Images.SetKeyName(0, "ClosedFolder")
        Me.TreeNodeImageList.Images.SetKeyName(1, "OpenFolder")
        '
        'CMnuPPFTPListview
        '
        Me.CMnuPPFTPListview.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmnuUndo, Me.cmnuRedo, Me.ToolStripSeparator3, Me.CMnuCopy, Me.CMnuCut, Me.CMnuPaste, Me.ToolStripSeparator1, Me.cmnuNewFolder, Me.cMnuDelete, Me.cmnuUpdate, Me.ToolStripSeparator2, Me.cmnuProperties})
        Me.CMnuPPFTPListview.Name = "CMnuPPData"
        Me.CMnuPPFTPListview.Size = New System.Drawing.Size(186, 220)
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
        'cmnuNewFolder
        '
        Me.cmnuNewFolder.Name = "cmnuNewFolder"
        Me.cmnuNewFolder.Size = New System.Drawing.Size(185, 22)
        Me.cmnuNewFolder.Text = "Neuer Ordner"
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
        'cmnuUndo
        '
        Me.cmnuUndo.Name = "cmnuUndo"
        Me.cmnuUndo.Size = New System.Drawing.Size(185, 22)
        Me.cmnuUndo.Text = "Undo"
        '
        'cmnuRedo
        '
        Me.cmnuRedo.Name = "cmnuRedo"
        Me.cmnuRedo.Size = New System.Drawing.Size(185, 22)
        Me.cmnuRedo.Text = "Redo"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(182, 6)
        '
        'clsPictureFTPListview
        '
        Me.ContextMenuStrip = Me.CMnuPPFTPListview
        Me.CMnuPPFTPListview.ResumeLayout(False)
        Me.cMnuInsert.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Created here so FTPItems already has a collection bound to this list view before any
        ' caller reads it.
        If _FTPLVItemCol Is Nothing Then _FTPLVItemCol = New FTPLVItemCol(Me)

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#End Region


    Public Property blnDontDrawItemFTPWebDav As Boolean
        Get
            Return _blnDontDrawItemFTPWebDav
        End Get
        Set(value As Boolean)
            _blnDontDrawItemFTPWebDav = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the same collection as colCopy.
    ''' </summary>
    Public ReadOnly Property colCopyFTP As clsPictureFTPListview.clsColFTPLVItems
        Get
            Return _colCopy
        End Get
    End Property


    ''' <summary>
    ''' Counts FTP items whose image is held in memory. Every item's Tag must be an LVItemProps,
    ''' because Img is read before the type check, so a missing or other Tag throws even on non-FTP
    ''' items.
    ''' </summary>
    Public ReadOnly Property UnsavedFTPImages() As Integer
        Get
            ' Example: three items where two are FTPLVItems with an image and one is an FTPLVItem
            ' whose Img is Nothing give 2; a plain ListViewItem with an image is not counted.
            Dim intCount As Integer = 0
            If Not VirtualMode Then
                For Each itm As ListViewItem In Me.Items
                    If CType(itm.Tag, LVItemProps).Img IsNot Nothing AndAlso TypeOf itm Is FTPLVItem Then intCount += 1
                Next
            Else
                ' A list view in virtual mode cannot enumerate Items, so only the cached items are
                ' counted and items outside the cache are left out.
                For Each itm As ListViewItem In myCache
                    ' Applies the same test as the non-virtual branch, with the same need for
                    ' every cached Tag to be an LVItemProps.
                    If CType(itm.Tag, LVItemProps).Img IsNot Nothing AndAlso TypeOf itm Is FTPLVItem Then intCount += 1
                Next
            End If
            Return intCount
        End Get
    End Property

    Public ReadOnly Property colCopy As clsColFTPLVItems
        Get
            Return _colCopy
        End Get
    End Property


    ''' <summary>
    ''' Stored as given, with no check, so Nothing is accepted and later returned.
    ''' </summary>
    Public Property tvFTP As clsFTPFolderTreeview
        Get
            Return _FTPTreeview
        End Get
        Set(value As clsFTPFolderTreeview)
            _FTPTreeview = value
        End Set
    End Property

    ''' <summary>
    ''' There is no setter here, so this returns whatever _FTPProps holds, which is Nothing until it
    ''' is assigned.
    ''' </summary>
    Public ReadOnly Property FTPProps As clsFTPWebDav.FTPProps
        Get
            Return _FTPProps
        End Get
    End Property

    Public ReadOnly Property FTPItems As FTPLVItemCol
        Get
            ' The collection is created on first access, so this property never returns Nothing
            ' even if it is read before the constructor has set it.
            If _FTPLVItemCol Is Nothing Then _FTPLVItemCol = New FTPLVItemCol(Me)
            Return _FTPLVItemCol
        End Get
    End Property

    ''' <summary>
    ''' Only stores the menu item; setting it neither adds nor changes any menu entries.
    ''' </summary>
    Public Property EditMenuFTP As ToolStripMenuItem
        Get
            Return _EditMenu
        End Get
        Set(value As ToolStripMenuItem)
            _EditMenu = value
        End Set
    End Property

End Class
