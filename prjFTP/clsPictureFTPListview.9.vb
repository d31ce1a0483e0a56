' Builds the context menus for a picture list view that browses FTP or WebDav content, and exposes
' the state other code needs: the item collection, copied items, the linked folder tree view, the
' connection properties and the edit menu. The constructor builds the menus and then makes sure
' the FTP item collection exists, and FTPItems also creates it on first use if it is still
' missing.
Option Explicit On 

Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports LibBrabeTro
Imports LibBrabeTro.clsFTPWebDav

Partial Public Class clsPictureFTPListview
    Inherits PictureListView.ucPictureListview

    ''' <summary>
    ''' True when a debugger is attached at the moment the control is created, otherwise False, so
    ''' item drawing differs under debugging until a caller sets the property.
    ''' </summary>
    Private _blnDontDrawItemFTPWebDav As Boolean = System.Diagnostics.Debugger.IsAttached

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim Resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(clsPictureFTPListview))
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
        Me.TreeNodeImageList.ImageStream = CType(Resources.GetObject("TreeNodeImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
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
        InitializeComponent()
        If _FTPLVItemCol Is Nothing Then
            _FTPLVItemCol = New FTPLVItemCol(Me)
        End If
    End Sub

    Public Property blnDontDrawItemFTPWebDav() As Boolean
        Get
            Return _blnDontDrawItemFTPWebDav
        End Get
        Set(ByVal value As Boolean)
            _blnDontDrawItemFTPWebDav = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the same collection as colCopy, so changes made through either property show up in
    ''' both.
    ''' </summary>
    Public ReadOnly Property colCopyFTP() As clsColFTPLVItems
        Get
            Return _colCopy
        End Get
    End Property

    Public ReadOnly Property UnsavedFTPImages() As Integer
        Get
            ' Counts FTP items whose props already hold a loaded image. Every item's Tag must be
            ' an LVItemProps, because the cast runs before the type test.
            Dim lvi As ListViewItem
            Dim cnt As Integer = 0
            If Not Me.VirtualMode Then
                For Each lvi In Me.Items
                    If DirectCast(lvi.Tag, LVItemProps).Img IsNot Nothing AndAlso TypeOf lvi Is FTPLVItem Then
                        cnt += 1
                    End If
                Next
            Else
                ' Items cannot be enumerated in virtual mode, so the count covers only the items
                ' held in myCache.
                For Each lvi In myCache
                    If DirectCast(lvi.Tag, LVItemProps).Img IsNot Nothing AndAlso TypeOf lvi Is FTPLVItem Then
                        cnt += 1
                    End If
                Next
            End If
            Return cnt
        End Get
    End Property

    Public ReadOnly Property colCopy() As clsColFTPLVItems
        Get
            Return _colCopy
        End Get
    End Property

    Public Property tvFTP() As clsFTPFolderTreeview
        Get
            Return _FTPTreeview
        End Get
        Set(ByVal value As clsFTPFolderTreeview)
            _FTPTreeview = value
        End Set
    End Property

    Public ReadOnly Property FTPProps() As FTPProps
        Get
            Return _FTPProps
        End Get
    End Property


    Public ReadOnly Property FTPItems() As FTPLVItemCol
        Get
            If _FTPLVItemCol Is Nothing Then
                _FTPLVItemCol = New FTPLVItemCol(Me)
            End If
            Return _FTPLVItemCol
        End Get
    End Property
    Public Property EditMenuFTP() As ToolStripMenuItem
        Get
            Return _EditMenu
        End Get
        Set(ByVal Value As ToolStripMenuItem)
            _EditMenu = Value
        End Set
    End Property


End Class
