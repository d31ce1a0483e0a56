' Handles the events of a category tree whose nodes carry DataNodeProps in Tag and use the key
' "Node" plus the parent-category row ID. GetCategoriesSearch and BeforeExpand fill nodes from
' DBPP. BeforeSelect updates _SelPCat and _SelNode, raises ParentCategorySelected and loads
' _lvData. A label edit saves the new name, copies it to every matching node in this tree and its
' linked split trees, and can rename the folder on disk. During a drag, DragOver highlights the
' target node and starts the scroll and hover timers.
Imports clsPPData.dsPP
Imports System.Data.SQLite
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal

Partial Public Class clsPPDataTreeview
    Inherits TreeView
    Implements LibBrabeTro.IFrmLang


#Region "Form Methods"
    ''' <summary>
    ''' Adds or reuses one child under ParentNode for each row in DBPP.ParentCategories, advancing
    ''' the progress bar by one per row so Maximum equals the row count.
    ''' </summary>
    Private Sub GetCategoriesSearch(ByVal ParentNode As TreeNode)
        'Hier werden alle Kategorien, die als Kinder einer Parent-Kategorie haben, eingelesen
        gStatus = "clsPPDataTreeview.GetCategories Start"
        ' Both checks run before the cast below, so a bad node fails with a clear message instead
        ' of a null reference.
        If ParentNode Is Nothing Then
            Throw New ApplicationException("ParentNode is nothing!")
        ElseIf ParentNode.Tag Is Nothing Then
            Throw New ApplicationException("ParentNode.Tag is nothing")
        End If
        'Kategorienzweige einfügen
        Dim r As DataRow
        Dim drPCat As dsPP.ParentCategoriesRow = CType(ParentNode.Tag, DataNodeProps).ParentCategoryRow
        Dim drCat As dsPP.CategoriesRow
        Dim intValue As Integer

        If gStatusProgressbar IsNot Nothing Then
            gStatusProgressbar.Maximum = DBPP.ParentCategories.Rows.Count
            gStatusProgressbar.Visible = True
            gStatusProgressbar.Value = intValue
        End If

        For Each r In DBPP.ParentCategories.Rows
            drPCat = CType(r, dsPP.ParentCategoriesRow)
            drCat = drPCat.CategoriesRowByParentCatCat_Cat
            SetStatusLabel(GetLang("LoadingCat", "Lade Karegorie", Me) + " " + drCat.Name)
            intValue += 1

            If gStatusProgressbar IsNot Nothing Then
                gStatusProgressbar.Maximum = DBPP.ParentCategories.Rows.Count
                gStatusProgressbar.Visible = True
            End If
            If gStatusProgressbar IsNot Nothing Then
                gStatusProgressbar.Value = intValue
            End If


            ' Nodes.Item returns Nothing when no child has this key, so calling this again reuses
            ' nodes instead of adding duplicates; ChangeNodeText finds nodes by the same key.
            Dim existenode As TreeNode = ParentNode.Nodes.Item("Node" & drPCat.ID)
            Dim Node As TreeNode
            If existenode IsNot Nothing Then
                Node = existenode
            Else
                Node = ParentNode.Nodes.Add("Node" & drPCat.ID, drCat.Name)
            End If

            'Key und Data setzen
            Node.Tag = New DataNodeProps(drCat, drPCat.CategoriesRowByParentCatParentCat_Cat, drPCat)
            ' A node gets a link icon if its parent's ImageKey contains "link" (this check is
            ' case-sensitive), or if the category has more than one parent. For example, a
            ' category under two parents shows "link". The icon keys match the ImageList names set
            ' in InitializeComponent.
            If Node.Parent.ImageKey.IndexOf("link") >= 0 OrElse DBPP.NumParents(drCat, Nothing) > 1 Then
                'Kategorie ist ein Link
                If Not drPCat.IsSlideShow Then
                    Node.ImageKey = "link"
                    Node.SelectedImageKey = "link_edit"
                Else
                    'Slide Show
                    Node.ImageKey = "link_SlideShow"
                    Node.SelectedImageKey = "link_SlideShow_Sel"
                End If
            Else
                'Kategorie ist Parent
                If Not drPCat.IsSlideShow Then
                    Node.ImageKey = "Cat"
                    Node.SelectedImageKey = "Cat_Sel"
                Else
                    'Slide Show
                    Node.ImageKey = "SlideShow"
                    Node.SelectedImageKey = "SlideShow_Sel"
                End If
            End If
        Next
        If gStatusProgressbar IsNot Nothing Then
            gStatusProgressbar.Visible = False
        End If
    End Sub

    Private Sub clsPPDataTreeview_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles Me.AfterLabelEdit
        Dim n As TreeNode = e.Node
        If n Is Nothing Then Exit Sub
        ' The root node and nodes without DataNodeProps cannot be renamed, so their edit is
        ' cancelled.
        If Not n Is rootDataNode AndAlso TypeOf n.Tag Is DataNodeProps Then
            Dim dr As dsPP.CategoriesRow = CType(n.Tag, DataNodeProps).CategoryRow
            _SelPCat = CType(n.Tag, DataNodeProps).ParentCategoryRow
            _SelNode = n
            ' An empty or null label cancels the edit, so a category name is never blank.
            If String.IsNullOrEmpty(e.Label) Then
                e.CancelEdit = True
                Exit Sub
            End If
            Try
                dr.Name = e.Label
                DBPP.UpdateDTCat(dr, True, Nothing)
                ' A link node means the category appears under several parents. Each of its
                ' parent-category rows is updated so that every copy of the node shows the new
                ' name. A plain node only updates the nodes of the selected parent category.
                If n.ImageKey.IndexOf("link", StringComparison.CurrentCultureIgnoreCase) <> -1 Then
                    Dim drPCat As dsPP.ParentCategoriesRow
                    For Each drPCat In dr.GetParentCategoriesRowsByParentCatCat_Cat()
                        ChangeNodeText(Me, n, drPCat, e.Label, False, False)
                    Next
                Else
                    ChangeNodeText(Me, n, _SelPCat, e.Label, False, False)
                End If
                ' Errors here are only shown to the user. The new name stays in the database and
                ' in the tree, because the edit is not cancelled.
                Try
                    'Festplatte direckt ändern?
                    If DirectoryExists(_SelPCat.Folder) Then
                        If MessageBox.Show(GetLang("RenameDirectory", "Möchten sie das Verzeichnis auf der Festplatte auch ändern?", Me), _
                                           "Directory", MessageBoxButtons.YesNo, MessageBoxIcon.Question, _
                                           MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                            ' The new path keeps the old parent directory and swaps only the last
                            ' part, e.g. folder "D:\Pics\Old" with label "New" becomes
                            ' "D:\Pics\New". The database paths are then changed and the list view
                            ' reloads the category.
                            Rename(_SelPCat.Folder, IO.Path.Combine(IO.Path.GetDirectoryName(_SelPCat.Folder), e.Label))
                            DBPP.ChangeFolderInDatabase(_SelPCat.Folder, IO.Path.Combine(IO.Path.GetDirectoryName(_SelPCat.Folder), e.Label), Nothing)
                            _lvData.LoadCategory(_SelPCat, False, 2)
                        End If
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            Catch ex As Exception
                ' Cancelling the edit leaves the old text on the node that was edited.
                MsgBox(ex.Message)
                e.CancelEdit = True
            End Try
        Else
            e.CancelEdit = True
        End If

    End Sub

    ''' <summary>
    ''' Damit, welche es auch nutzen kann, bestimmt immer alle angezeigten Bäume 
    ''' mitzuädern.
    ''' </summary>
    Private Sub ChangeNodeText(ByVal tvData As clsPPDataTreeview, ByVal n As TreeNode, ByVal PCat As dsPP.ParentCategoriesRow, ByVal label As String, ByVal blnParentTree As Boolean, ByVal blnChildTree As Boolean)
        ' Sets the text on every node in tvData with the key of PCat, skipping n. The TreeView
        ' sets n's text itself when the edit is not cancelled. It then recurses into the split
        ' tree below and the one above. The two flags stop the walk from turning back: a call
        ' moving down passes blnChildTree=True, so that tree does not go back up. A call moving up
        ' passes blnParentTree=True, so it does not come back down. With A split into B and B into
        ' C, starting at B updates B, then C, then A, each once.
        Dim tn As TreeNode
        Dim tns As TreeNode()

        tns = tvData.Nodes.Find("Node" & PCat.ID, True)
        For Each tn In tns
            If Not tn Is n Then
                tn.Text = label
            End If
        Next

        If Not blnParentTree AndAlso tvData.SplitTree IsNot Nothing Then
            ChangeNodeText(tvData.SplitTree, n, PCat, label, False, True)
        End If

        If Not blnChildTree AndAlso tvData.ParentSplitTree IsNot Nothing Then
            ChangeNodeText(tvData.ParentSplitTree, n, PCat, label, True, False)
        End If
    End Sub

    Private Sub clsPPDataTreeview_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles Me.BeforeSelect
        gStatus = "clsPPDataTreeview.clsPPDataTreeview_BeforeSelect Start"
        Dim n As TreeNode = e.Node
        ' Any selection ends the pending got-focus handling.
        _blnLostFocus = False
        _blnFirstFocus = False
        TimerGotFocus.Stop()
        ' Selecting the node that is already selected, or one without DataNodeProps, changes
        ' nothing.
        If n Is Nothing OrElse n Is _SelNode OrElse Not TypeOf n.Tag Is DataNodeProps Then Exit Sub
        gStatus = "clsPPDataTreeview.clsPPDataTreeview_BeforeSelect Getting RowCat"
        Dim dnp As DataNodeProps = CType(n.Tag, DataNodeProps)
        RefreshDNodeProps(dnp)
        Dim dr As dsPP.CategoriesRow = dnp.CategoryRow
        Dim drPCat As ParentCategoriesRow = dnp.ParentCategoryRow
        ' Rows that were deleted or detached cannot be read safely, so the selection goes ahead
        ' without loading data.
        If dr Is Nothing OrElse drPCat Is Nothing Then Exit Sub
        If dr.RowState = DataRowState.Detached OrElse _
            dr.RowState = DataRowState.Deleted OrElse _
            drPCat.RowState = DataRowState.Deleted OrElse _
            drPCat.RowState = DataRowState.Detached Then
            Exit Sub
        End If
        ' If this parent category is already selected and already shown in the list view, it is
        ' not loaded again.
        If drPCat Is _SelPCat AndAlso (_lvData Is Nothing OrElse drPCat Is _lvData.ParentCategory) Then Exit Sub

        ' The new selection is stored before the event is raised, so handlers see it. If a handler
        ' cancels, the previous values are restored and the tree keeps its old selection.
        Dim prevPCat As ParentCategoriesRow = _SelPCat
        Dim prevNode As TreeNode = _SelNode
        _SelPCat = drPCat
        _SelNode = n
        Dim args As New ParentCategorySelectEventArgs(drPCat)
        RaiseEvent ParentCategorySelected(sender, args)

        If args.Cancel Then
            _SelPCat = prevPCat
            _SelNode = prevNode
            e.Cancel = True
            Exit Sub
        End If

        'Daten in der ListView anzeigen
        If _lvData Is Nothing Then Exit Sub
        _lvData.LoadCategory(drPCat, _blnSelSearch, 2)
    End Sub

    Private Sub CMnuAddCat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMnuAddCat.Click
        Dim n As TreeNode
        ' The target node is taken in this order: the right-clicked node, then _SelNode, then
        ' SelectedNode.
        If _RightClickedNode IsNot Nothing Then
            n = _RightClickedNode
        Else
            n = If(_SelNode IsNot Nothing, _SelNode, SelectedNode)
        End If

        If n IsNot Nothing Then
            Dim dataprops As DataNodeProps = CType(n.Tag, DataNodeProps)
            Dim pCatRow As dsPP.ParentCategoriesRow = dataprops.ParentCategoryRow
            Dim strNewName As String = InputBox(GetLang("NewCategory", "Neue Kategorie", Me))
            ' InputBox returns an empty string on Cancel, so nothing is added. The new category
            ' goes under the category of the node's parent-category row.
            If Not String.IsNullOrEmpty(strNewName) Then
                'Valid name
                AddCategory(DBPP.AddCategory(strNewName, False, "", False, False, pCatRow.CategoriesRowByParentCatCat_Cat, Nothing, Nothing), False, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads children one level ahead, so each visible child of the expanding node gets its own
    ''' children and shows an expand mark. Children that already have nodes are skipped. The whole
    ''' step is skipped while _blnSelSearch is set.
    ''' </summary>
    Private Sub clsPPDataTreeview_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles Me.BeforeExpand
        _initialPath = Nothing
        Dim intValue As Integer
        Dim childNode As TreeNode
        If Not _blnSelSearch Then
            If gStatusProgressbar IsNot Nothing Then
                gStatusProgressbar.Maximum = e.Node.Nodes.Count
                gStatusProgressbar.Visible = True
                gStatusProgressbar.Value = intValue
            End If
            ' BeginUpdate and EndUpdate stop the tree from redrawing for each node that is added.
            BeginUpdate()
            For Each childNode In e.Node.Nodes
                intValue += 1
                If gStatusProgressbar IsNot Nothing Then
                    gStatusProgressbar.Maximum = e.Node.Nodes.Count
                    gStatusProgressbar.Visible = True
                    gStatusProgressbar.Value = intValue
                End If
                'Kinder nur einlesen, wenn noch keine vorhanden sind
                If childNode.Nodes.Count = 0 Then
                    GetCategories(childNode, False, True)
                End If
            Next
            EndUpdate()
            If gStatusProgressbar IsNot Nothing Then
                gStatusProgressbar.Visible = False
            End If
        End If
    End Sub
#End Region

#Region "ContextmenuStrip"
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(clsPPDataTreeview))
        Me.CMnuPPData = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmnuCut = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnuCopyClip = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnuPaste = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnuPasteLink = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator
        Me.CMnuAddCat = New System.Windows.Forms.ToolStripMenuItem
        Me.CMnuAddPicture = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.cMnuDelete = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.cmnuSlideShow = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnuSlideShowNumber = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnuRemoveNumbers = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.cmnuAddPicturesOnCheck = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnuRemovePicturesOnCheck = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnuUpdatePicturesOnCheck = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnuSelectFolder = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnuUpdate = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnuOpenFolderOnDisk = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator
        Me.cmnuSplit = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnuClose = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnuRefresh = New System.Windows.Forms.ToolStripMenuItem
        Me.ppDataTreeImagList = New System.Windows.Forms.ImageList(Me.components)
        Me.cmnuCopyMove = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmnuCopy = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnuLink = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnuMove = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnuCopyMoveCancel = New System.Windows.Forms.ToolStripMenuItem
        Me.TimerTVHover = New System.Windows.Forms.Timer(Me.components)
        Me.TimerTVScroll = New System.Windows.Forms.Timer(Me.components)
        Me.TimerGotFocus = New System.Windows.Forms.Timer(Me.components)
        Me.cmnuProperties = New System.Windows.Forms.ToolStripMenuItem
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
        Me.cMnuDelete.Image = My.Resources.Resources.DELETE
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
        Me.cmnuSlideShowNumber.Image = My.Resources.Resources.Nummerieren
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
#End Region

#Region "Drg&Drag"
    Private Sub clsTVDragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver
        ' Only file drops, TreeNodes and FTPProps are handled. Anything else jumps to the end and
        ' keeps the default drop effect.
        If Not e.Data.GetDataPresent(DataFormats.FileDrop, True) AndAlso _
            Not e.Data.GetDataPresent(GetType(TreeNode)) AndAlso _
            Not e.Data.GetDataPresent(GetType(clsFTPWebDav.FTPProps)) Then GoTo SpringAus

        Dim tv As clsPPDataTreeview = CType(sender, clsPPDataTreeview)
        Dim pt As Point
        Dim NodeAtPoint As TreeNode
        With tv
            pt = .PointToClient(New Point(e.X, e.Y))
        End With
        NodeAtPoint = tv.HitTest(pt).Node

        ' A TreeNode dragged over itself gets no effect here, so it cannot be dropped on itself.
        ' FTP items can only be copied.
        If e.Data.GetDataPresent(DataFormats.FileDrop, True) OrElse _
           (e.Data.GetDataPresent(GetType(TreeNode)) AndAlso e.Data.GetData(GetType(TreeNode)) IsNot NodeAtPoint) Then
            'Datei oder oder Node und nicht auf eine spezielle Gruppe
            e.Effect = DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link
        ElseIf e.Data.GetDataPresent(GetType(clsFTPWebDav.FTPProps)) Then
            e.Effect = DragDropEffects.Copy
        End If

        ' Highlighting, scrolling and hover only change when the cursor moves to another node.
        ' While the cursor stays on one node, the scroll timer keeps its last state.
        If NodeAtPoint IsNot mDragOverNode Then
            If _HighlightedNode IsNot Nothing Then
                _HighlightedNode.BackColor = Color.White
            End If

            If Not NodeAtPoint Is Nothing Then
                NodeAtPoint.BackColor = Color.Red
                _HighlightedNode = NodeAtPoint
            End If

            'Check the coordinates
            If pt.Y + 10 > ClientRectangle.Height Then
                m_iScrollDir = 1
                TimerTVScroll.Enabled = True
            ElseIf pt.Y < ClientRectangle.Top + 10 Then
                m_iScrollDir = -1
                TimerTVScroll.Enabled = True
            Else
                TimerTVScroll.Enabled = False
            End If

            gStatus = "clsPPDataTreeview.clsTVDragOver GetNodeAt"
            NodeAtPoint = tv.GetNodeAt(pt)

            mDragOverNode = NodeAtPoint
            If Not NodeAtPoint Is Nothing Then
                ' A collapsed node (its first child is not visible) that is not already the hover
                ' node restarts the hover count and TimerTVHover.
                If Not NodeAtPoint.FirstNode Is Nothing AndAlso _
                    Not NodeAtPoint.FirstNode.IsVisible _
                    And Not mHoverNode Is NodeAtPoint Then
                    mHovercount = 0
                    mHoverNode = NodeAtPoint
                    TimerTVHover.Enabled = True
                End If
            End If
        End If
SpringAus:
    End Sub
#End Region
End Class
