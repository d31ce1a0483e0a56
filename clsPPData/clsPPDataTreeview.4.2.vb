' Extends TreeView with its context menus, an image list, category creation, lazy loading of child
' levels on expand, and drag-over feedback. During a drag, clsTVDragOver highlights the node under
' the pointer and records it in mDragOverNode. It also sets m_iScrollDir and starts the two
' timers. Each TimerTVHover tick compares mHoverNode with mDragOverNode to decide whether the
' pointer has rested on one node long enough to open it. TimerTVScroll keeps scrolling in the
' chosen direction until DragOver disables it.
Imports LibBrabeTro.ClsGlobal
Imports System.Threading
Imports System.ComponentModel
Imports LibBrabeTro
Imports System.Math
Imports System.Xml.Schema

Partial Public Class clsPPDataTreeview
    Inherits TreeView

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(clsPPDataTreeview))
        Me.CMnuPPData = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmnuCut = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuCopyClip = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuPaste = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuPasteLink = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.CMnuAddCat = New System.Windows.Forms.ToolStripMenuItem()
        Me.CMnuAddPicture = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.cMnuDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmnuSlideShow = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuSlideShowNumber = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuRemoveNumbers = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmnuAddPicturesOnCheck = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuRemovePicturesOnCheck = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuUpdatePicturesOnCheck = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuSelectFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuUpdate = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuOpenFolderOnDisk = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmnuSplit = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuRefresh = New System.Windows.Forms.ToolStripMenuItem()
        Me.ppDataTreeImagList = New System.Windows.Forms.ImageList(Me.components)
        Me.cmnuCopyMove = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmnuCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuLink = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuMove = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuCopyMoveCancel = New System.Windows.Forms.ToolStripMenuItem()
        Me.TimerTVHover = New System.Windows.Forms.Timer(Me.components)
        Me.TimerTVScroll = New System.Windows.Forms.Timer(Me.components)
        Me.TimerGotFocus = New System.Windows.Forms.Timer(Me.components)
        Me.cmnuProperties = New System.Windows.Forms.ToolStripMenuItem()
        Me.CMnuPPData.SuspendLayout()
        Me.cmnuCopyMove.SuspendLayout()
        Me.SuspendLayout()
        '
        'CMnuPPData
        '
        Me.CMnuPPData.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmnuCut, Me.cmnuCopyClip, Me.cmnuPaste, Me.cmnuPasteLink, Me.ToolStripSeparator4, Me.CMnuAddCat, Me.CMnuAddPicture, Me.ToolStripSeparator1, Me.cMnuDelete, Me.ToolStripSeparator2, Me.cmnuSlideShow, Me.cmnuSlideShowNumber, Me.cmnuRemoveNumbers, Me.ToolStripSeparator3, Me.cmnuAddPicturesOnCheck, Me.cmnuRemovePicturesOnCheck, Me.cmnuUpdatePicturesOnCheck, Me.cmnuSelectFolder, Me.cmnuUpdate, Me.cmnuOpenFolderOnDisk, Me.cmnuProperties, Me.ToolStripSeparator5, Me.cmnuSplit, Me.cmnuClose, Me.cmnuRefresh})
        Me.CMnuPPData.Name = "CMnuPPData"
        Me.CMnuPPData.Size = New System.Drawing.Size(241, 474)
        '
        'cmnuCut
        '
        Me.cmnuCut.Name = "cmnuCut"
        Me.cmnuCut.Size = New System.Drawing.Size(240, 22)
        Me.cmnuCut.Text = "&Ausschneiden"
        '
        'cmnuCopyClip
        '
        Me.cmnuCopyClip.Name = "cmnuCopyClip"
        Me.cmnuCopyClip.Size = New System.Drawing.Size(240, 22)
        Me.cmnuCopyClip.Text = "&kopieren"
        '
        'cmnuPaste
        '
        Me.cmnuPaste.Name = "cmnuPaste"
        Me.cmnuPaste.Size = New System.Drawing.Size(240, 22)
        Me.cmnuPaste.Text = "&Einfügen"
        '
        'cmnuPasteLink
        '
        Me.cmnuPasteLink.Name = "cmnuPasteLink"
        Me.cmnuPasteLink.Size = New System.Drawing.Size(240, 22)
        Me.cmnuPasteLink.Text = "&Link einfügen"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(237, 6)
        '
        'CMnuAddCat
        '
        Me.CMnuAddCat.Name = "CMnuAddCat"
        Me.CMnuAddCat.Size = New System.Drawing.Size(240, 22)
        Me.CMnuAddCat.Text = "Kategorie hinzufügen"
        '
        'CMnuAddPicture
        '
        Me.CMnuAddPicture.Name = "CMnuAddPicture"
        Me.CMnuAddPicture.Size = New System.Drawing.Size(240, 22)
        Me.CMnuAddPicture.Text = "Bild hinzufügen"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(237, 6)
        '
        'cMnuDelete
        '
        Me.cMnuDelete.Image = Global.clsPPData.My.Resources.Resources.DELETE
        Me.cMnuDelete.Name = "cMnuDelete"
        Me.cMnuDelete.Size = New System.Drawing.Size(240, 22)
        Me.cMnuDelete.Text = "Löschen"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(237, 6)
        '
        'cmnuSlideShow
        '
        Me.cmnuSlideShow.Name = "cmnuSlideShow"
        Me.cmnuSlideShow.Size = New System.Drawing.Size(240, 22)
        Me.cmnuSlideShow.Text = "DiaShow"
        '
        'cmnuSlideShowNumber
        '
        Me.cmnuSlideShowNumber.Image = Global.clsPPData.My.Resources.Resources.Nummerieren
        Me.cmnuSlideShowNumber.Name = "cmnuSlideShowNumber"
        Me.cmnuSlideShowNumber.Size = New System.Drawing.Size(240, 22)
        Me.cmnuSlideShowNumber.Text = "Nummerieren"
        Me.cmnuSlideShowNumber.Visible = False
        '
        'cmnuRemoveNumbers
        '
        Me.cmnuRemoveNumbers.Name = "cmnuRemoveNumbers"
        Me.cmnuRemoveNumbers.Size = New System.Drawing.Size(240, 22)
        Me.cmnuRemoveNumbers.Text = "Nummern entfernen"
        Me.cmnuRemoveNumbers.Visible = False
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(237, 6)
        '
        'cmnuAddPicturesOnCheck
        '
        Me.cmnuAddPicturesOnCheck.Name = "cmnuAddPicturesOnCheck"
        Me.cmnuAddPicturesOnCheck.Size = New System.Drawing.Size(240, 22)
        Me.cmnuAddPicturesOnCheck.Text = "Bilder bei Update hinzufügen"
        Me.cmnuAddPicturesOnCheck.Visible = False
        '
        'cmnuRemovePicturesOnCheck
        '
        Me.cmnuRemovePicturesOnCheck.Name = "cmnuRemovePicturesOnCheck"
        Me.cmnuRemovePicturesOnCheck.Size = New System.Drawing.Size(240, 22)
        Me.cmnuRemovePicturesOnCheck.Text = "Bilder bei Update löschen"
        Me.cmnuRemovePicturesOnCheck.Visible = False
        '
        'cmnuUpdatePicturesOnCheck
        '
        Me.cmnuUpdatePicturesOnCheck.Name = "cmnuUpdatePicturesOnCheck"
        Me.cmnuUpdatePicturesOnCheck.Size = New System.Drawing.Size(240, 22)
        Me.cmnuUpdatePicturesOnCheck.Text = "Daten beim Update aktualisieren"
        '
        'cmnuSelectFolder
        '
        Me.cmnuSelectFolder.Name = "cmnuSelectFolder"
        Me.cmnuSelectFolder.Size = New System.Drawing.Size(240, 22)
        Me.cmnuSelectFolder.Text = "Ordner auswählen"
        '
        'cmnuUpdate
        '
        Me.cmnuUpdate.Name = "cmnuUpdate"
        Me.cmnuUpdate.Size = New System.Drawing.Size(240, 22)
        Me.cmnuUpdate.Text = "Update"
        Me.cmnuUpdate.Visible = False
        '
        'cmnuOpenFolderOnDisk
        '
        Me.cmnuOpenFolderOnDisk.Name = "cmnuOpenFolderOnDisk"
        Me.cmnuOpenFolderOnDisk.Size = New System.Drawing.Size(240, 22)
        Me.cmnuOpenFolderOnDisk.Text = "Ordner öffnen"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(237, 6)
        '
        'cmnuSplit
        '
        Me.cmnuSplit.Name = "cmnuSplit"
        Me.cmnuSplit.Size = New System.Drawing.Size(240, 22)
        Me.cmnuSplit.Text = "&Teilen"
        '
        'cmnuClose
        '
        Me.cmnuClose.Name = "cmnuClose"
        Me.cmnuClose.Size = New System.Drawing.Size(240, 22)
        Me.cmnuClose.Text = "schließen"
        Me.cmnuClose.Visible = False
        '
        'cmnuRefresh
        '
        Me.cmnuRefresh.Name = "cmnuRefresh"
        Me.cmnuRefresh.Size = New System.Drawing.Size(240, 22)
        Me.cmnuRefresh.Text = "&aktualisieren"
        '
        'ppDataTreeImagList
        '
        Me.ppDataTreeImagList.ImageStream = CType(resources.GetObject("ppDataTreeImagList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ppDataTreeImagList.TransparentColor = System.Drawing.Color.Transparent
        Me.ppDataTreeImagList.Images.SetKeyName(0, "Cat")
        Me.ppDataTreeImagList.Images.SetKeyName(1, "Cat_Sel")
        Me.ppDataTreeImagList.Images.SetKeyName(2, "SlideShow")
        Me.ppDataTreeImagList.Images.SetKeyName(3, "SlideShow_Sel")
        Me.ppDataTreeImagList.Images.SetKeyName(4, "link")
        Me.ppDataTreeImagList.Images.SetKeyName(5, "link_edit")
        Me.ppDataTreeImagList.Images.SetKeyName(6, "link_SlideShow")
        Me.ppDataTreeImagList.Images.SetKeyName(7, "link_SlideShow_Sel")
        '
        'cmnuCopyMove
        '
        Me.cmnuCopyMove.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmnuCopy, Me.cmnuLink, Me.cmnuMove, Me.cmnuCopyMoveCancel})
        Me.cmnuCopyMove.Name = "cmnuCopyMove"
        Me.cmnuCopyMove.Size = New System.Drawing.Size(165, 92)
        '
        'cmnuCopy
        '
        Me.cmnuCopy.Name = "cmnuCopy"
        Me.cmnuCopy.Size = New System.Drawing.Size(164, 22)
        Me.cmnuCopy.Text = "&kopieren"
        '
        'cmnuLink
        '
        Me.cmnuLink.Name = "cmnuLink"
        Me.cmnuLink.Size = New System.Drawing.Size(164, 22)
        Me.cmnuLink.Text = "&als Link einfügen"
        '
        'cmnuMove
        '
        Me.cmnuMove.Name = "cmnuMove"
        Me.cmnuMove.Size = New System.Drawing.Size(164, 22)
        Me.cmnuMove.Text = "&verschieben"
        '
        'cmnuCopyMoveCancel
        '
        Me.cmnuCopyMoveCancel.Name = "cmnuCopyMoveCancel"
        Me.cmnuCopyMoveCancel.Size = New System.Drawing.Size(164, 22)
        Me.cmnuCopyMoveCancel.Text = "&abbrechen"
        '
        'TimerTVHover
        '
        '
        'TimerTVScroll
        '
        '
        'cmnuProperties
        '
        Me.cmnuProperties.Name = "cmnuProperties"
        Me.cmnuProperties.Size = New System.Drawing.Size(240, 22)
        Me.cmnuProperties.Text = "Eigenschaften"
        '
        'clsPPDataTreeview
        '
        Me.AllowDrop = True
        Me.ContextMenuStrip = Me.CMnuPPData
        Me.ImageIndex = 0
        Me.ImageList = Me.ppDataTreeImagList
        Me.LabelEdit = True
        Me.LineColor = System.Drawing.Color.Black
        Me.SelectedImageIndex = 1
        Me.CMnuPPData.ResumeLayout(False)
        Me.cmnuCopyMove.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    ''' <summary>
    ''' Picks the target node: the right-clicked node first, then _SelNode, then SelectedNode. Its
    ''' Tag must be a DataNodeProps, or CType throws. The category row reached from
    ''' ParentCategoryRow through CategoriesRowByParentCatCat_Cat becomes the parent of the new DBPP
    ''' category, which AddCategory then shows. An empty or cancelled InputBox adds nothing.
    ''' </summary>
    Private Sub CMnuAddCat_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CMnuAddCat.Click
        Dim ni As TreeNode
        If _RightClickedNode IsNot Nothing Then
            ni = _RightClickedNode
        Else
            ni = If(_SelNode IsNot Nothing, _SelNode, SelectedNode)
        End If
        If ni IsNot Nothing Then
            Dim ndp = CType(ni.Tag, DataNodeProps)
            Dim pcr = ndp.ParentCategoryRow
            Dim cn As String = InputBox(GetLang("NewCategory", "Neue Kategorie", Me))
            If Not String.IsNullOrEmpty(cn) Then
                Me.AddCategory(DBPP.AddCategory(cn, False, "", False, False, pcr.CategoriesRowByParentCatCat_Cat, Nothing, Nothing), False, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the children of each child that has no nodes yet, so the tree stays filled one level
    ''' below what is expanded. Children that already have nodes are not reloaded. The whole pass is
    ''' skipped while _blnSelSearch is set.
    ''' </summary>
    Private Sub clsPPDataTreeview_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles Me.BeforeExpand
        _initialPath = Nothing
        If _blnSelSearch Then Exit Sub
        Dim cif = 0

        If gStatusProgressbar IsNot Nothing Then
            gStatusProgressbar.Maximum = e.Node.Nodes.Count
            gStatusProgressbar.Visible = True
            gStatusProgressbar.Value = cif
        End If
        ' The progress bar counts from 1 to the child count; with 3 children its Value goes 1, 2,
        ' 3 and the bar is then hidden.
        For Each CNode As TreeNode In e.Node.Nodes
            cif += 1
            If gStatusProgressbar IsNot Nothing Then
                gStatusProgressbar.Maximum = e.Node.Nodes.Count
                gStatusProgressbar.Visible = True
                gStatusProgressbar.Value = cif
            End If
            If CNode.Nodes.Count = 0 Then
                GetCategories(CNode, False)
            End If
        Next
        If gStatusProgressbar IsNot Nothing Then gStatusProgressbar.Visible = False
    End Sub

    ''' <summary>
    ''' Only file drops, TreeNode objects and FTPProps are handled; any other data leaves the event
    ''' untouched.
    ''' </summary>
    Private Sub clsTVDragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) _
        Handles Me.DragOver

        If Not e.Data.GetDataPresent(DataFormats.FileDrop, True) AndAlso _
            Not e.Data.GetDataPresent(GetType(TreeNode)) AndAlso _
            Not e.Data.GetDataPresent(GetType(clsFTPWebDav.FTPProps)) Then Exit Sub
        Dim NodeDropedOn As TreeNode
        With DirectCast(sender, clsPPDataTreeview)
            Dim lowerRightOfTheNode As Point = .PointToClient(New Point(e.X, e.Y))
            NodeDropedOn = .HitTest(lowerRightOfTheNode).Node
            ' Copy, Move and Link are all offered for files, and for a node dragged over any node
            ' other than itself. FTPProps data gets Copy only.
            If e.Data.GetDataPresent(DataFormats.FileDrop, True) OrElse _
               (e.Data.GetDataPresent(GetType(TreeNode)) AndAlso _
                CType(e.Data.GetData(GetType(TreeNode)), TreeNode) IsNot NodeDropedOn) Then
                e.Effect = DragDropEffects.Copy Or DragDropEffects.Move _
                        Or DragDropEffects.Link
            ElseIf e.Data.GetDataPresent(GetType(clsFTPWebDav.FTPProps)) Then
                e.Effect = DragDropEffects.Copy
            End If
            ' The rest runs only when the pointer reaches a different node, so a node's old red
            ' highlight is reset to white just once per change.
            If NodeDropedOn IsNot mDragOverNode Then
                If _HighlightedNode IsNot Nothing Then _HighlightedNode.BackColor = Color.White

                If NodeDropedOn IsNot Nothing Then
                    NodeDropedOn.BackColor = Color.Red
                    _HighlightedNode = NodeDropedOn
                End If

                ' The scroll zone is 10 pixels inside the top and bottom edges. For example, with
                ' a client height of 200, Y = 195 gives 205 > 200, so the tree scrolls down.
                If lowerRightOfTheNode.Y + 10 > ClientRectangle.Height Then
                    'scroll down
                    m_iScrollDir = 1
                    TimerTVScroll.Enabled = True
                ElseIf lowerRightOfTheNode.Y < ClientRectangle.Top + 10 Then
                    'scroll up
                    m_iScrollDir = -1
                    TimerTVScroll.Enabled = True
                Else
                    'don't scroll
                    TimerTVScroll.Enabled = False
                End If
                gStatus = "clsPPDataTreeview.clsTVDragOver GetNodeAt"
                NodeDropedOn = .GetNodeAt(lowerRightOfTheNode)
                mDragOverNode = NodeDropedOn

                'fix problem with some nodes not expanding when hovered.
                If NodeDropedOn IsNot Nothing AndAlso NodeDropedOn.FirstNode IsNot Nothing AndAlso Not NodeDropedOn.FirstNode.IsVisible And Not mHoverNode Is NodeDropedOn Then
                    mHovercount = 0
                    ' a. timer will activate
                    mHoverNode = NodeDropedOn
                    TimerTVHover.Enabled = True
                    ' b. timer will deactivate.
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' The first tick only counts. Each later tick adds one while the pointer stays on mHoverNode.
    ''' When the count passes 8 (the ninth tick on the same node), the node is opened. Leaving the
    ''' node, or a missing node, resets the count and stops the timer.
    ''' </summary>
    Private Sub TimerTVHover_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerTVHover.Tick
        gStatus = "clsPPDataTreeview.TimerTVHover_Tick Start"
        If mHovercount = 0 Then
            ' This is the first (no movement) so roll it over
            mHovercount += 1
        ElseIf mHovercount >= 1 Then
            ' This is the second so ensure it's still mHoverNode
            ' (if one or both are nothing, it was a drag over)
            If mHoverNode IsNot Nothing AndAlso mDragOverNode IsNot Nothing Then
                ' See if it's still the same node (if they've moved the
                ' mouse off of it, it will have changed
                If mHoverNode Is mDragOverNode Then
                    ' It is so increment mHovercount again
                    mHovercount += 1
                    ' Once mHovercount exceeds 8, it is long enough
                    ' to be a hover, so open it
                    If mHovercount > 8 Then
                        ' EnsureVisible on the first child expands the hovered node, and the timer
                        ' then stops.
                        If mHoverNode.FirstNode IsNot Nothing Then
                            mHoverNode.FirstNode.EnsureVisible()
                            mHovercount = 0
                            TimerTVHover.Enabled = False
                        End If
                    End If
                Else
                    ' mHoverNode is different than mDragOverNode. Reset everything.
                    mHoverNode = Nothing
                    TimerTVHover.Enabled = False
                    mHovercount = 0
                End If
            Else
                ' mHoverNode and/or mDragOverNode is
                ' nothing. Reset everything.
                TimerTVHover.Enabled = False
                mHoverNode = Nothing
                mHovercount = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' m_iScrollDir, set in DragOver, picks the wParam: -1 sends 0 and 1 sends 1. Any other value
    ''' sends nothing.
    ''' </summary>
    Private Sub TimerTVScroll_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerTVScroll.Tick
        gStatus = "clsPPDataTreeview.TimerTVScroll_Tick Start"
        If m_iScrollDir = -1 Then
            Call clsApi.SendMessage(Me.Handle, 277, 0, 1)
        ElseIf m_iScrollDir = 1 Then
            Call clsApi.SendMessage(Me.Handle, 277, 1, 1)
        End If
    End Sub

End Class
