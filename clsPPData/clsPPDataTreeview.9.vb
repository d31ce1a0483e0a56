' Pastes copied or cut picture entries and copied category nodes into the category selected in
' this tree, writing the database changes through DBPP and mirroring them in the linked picture
' list view _lvData. Picture pastes run in one SQLite transaction that is committed after the loop
' and rolled back as a whole on any exception. The tree can split itself into two stacked trees
' that share the same database and list view, and each tree keeps references to the other so that
' closing the lower one restores the upper one. A second class queues insert-or-update work items
' on the thread pool, reusing finished items and counting active work under a semaphore.
Imports System.Windows.Forms
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsErrorHandling
Imports LibBrabeTro.clsFTPWebDav
Imports clsPPData.clsPictureDataListview

Partial Public Class clsPPDataTreeview
    Inherits TreeView
    Implements LibBrabeTro.IFrmLang

    ''' <summary>
    ''' Takes the items from the clipboard, or from _lvData.colCopy if the clipboard holds none, and
    ''' adds each picture to the category of lSelPcat. If neither source has items, the paste is
    ''' handed to the list view's own paste handler.
    ''' </summary>
    Private Sub PasteFileDrop(ByVal SelNode As TreeNode, ByVal lSelPcat As dsPP.ParentCategoriesRow)
        Dim blnCloseCon As Boolean
        Dim lNewPos As Long
        Dim Trans As SQLite.SQLiteTransaction = Nothing
        gStatus = "clsPPDataTreeview.PasteFileDrop Start"
        Try
            Dim colDataCot As clsColDataLVItems
            Dim dlvi As DataLVItem
            Dim rowCOP As dsPP.CategoriesOfPicturesRow
            Dim lPos As Long

            Try

                ' The clipboard is checked first, so data placed there by another copy takes
                ' priority over the list view's internal copy collection.
                colDataCot = Clipboard.GetDataObject.GetData(GetType(clsColDataLVItems))
                If colDataCot Is Nothing Then
                    colDataCot = _lvData.colCopy
                End If
                If Not (colDataCot Is Nothing) Then
                    ' The connection is opened only if it is closed, and blnCloseCon records this
                    ' so the Finally block closes it only when this method opened it.
                    If DBPP.ConPP.State = ConnectionState.Closed Then
                        DBPP.ConPP.Open()
                        blnCloseCon = True
                    End If
                    ' All removals and additions in the loop share this transaction and become
                    ' visible together when it is committed.
                    Trans = DBPP.ConPP.BeginTransaction
                    For Each dlvi In colDataCot

                        ' A detached row belongs to no table, so it is reloaded by its stored ID
                        ' before it is used, inside the same transaction.
                        If dlvi.PictureRow IsNot Nothing AndAlso dlvi.PictureRow.RowState = DataRowState.Detached Then
                            dlvi.PictureRow = DBPP.FilldsPPTBYPictureID(dlvi.PictureID, False, Trans)
                        End If
                        ' The category-of-picture row is looked up again by ID in the DBPP table,
                        ' so the category comparison below uses rows from the live dataset.
                        If dlvi.CatOPicsRow IsNot Nothing AndAlso dlvi.CatOPicsRow.RowState = DataRowState.Detached Then
                            dlvi.CatOPicsRow = DBPP.CategoriesOfPictures.FindByID(dlvi.CatOPicsID)
                        End If

                        ' Pasting into the category the item already belongs to stops the loop at
                        ' that item, but items handled earlier in the loop are still committed.
                        If dlvi.CatOPicsRow.CategoriesRow IsNot lSelPcat.CategoriesRowByParentCatCat_Cat Then
                            ' Non-slideshow categories store position 0. Slideshow targets ask the
                            ' database once for the next free position and then count up. For
                            ' example, if the next position is 5, three pasted items get 5, 6 and
                            ' 7.
                            If (Not lSelPcat Is Nothing) AndAlso Not lSelPcat.IsSlideShow Then
                                lPos = 0
                            Else

                                If lNewPos = 0 Then
                                    lNewPos = DBPP.getNextPositionOfCat(lSelPcat.CategoryID, Trans)
                                Else
                                    lNewPos += 1
                                End If
                                lPos = lNewPos
                            End If
                            ' For a cut, the source entry is removed inside the same transaction
                            ' before the picture is added, so a rollback restores it.
                            If colDataCot.blnCut AndAlso Not _lvData Is Nothing Then
                                _lvData.DataItems.Remove(dlvi, Trans)
                            End If


                            ' Links the existing picture row to the target category at lPos and
                            ' returns the new category-of-picture row, which the list view insert
                            ' below uses.
                            rowCOP = DBPP.AddPicture(dlvi.PictureRow, lSelPcat.CategoriesRowByParentCatCat_Cat, lPos, Trans)
                            ' The list view shows only one node's contents, so items are added to
                            ' it only when the target is the node currently displayed.
                            If SelNode Is _SelNode Then
                                _lvData.InsertLVItem(dlvi.PictureRow, rowCOP, lSelPcat, False, True, False)
                            End If

                        Else
                            MsgBox(GetLang("CantPasteDLVItemInSAMECategory", "Die Daten können nicht nochmals in dieselbe Kategorie eingefügt werden!", Me))
                            Exit For
                        End If
                    Next
                    ' Runs once after the whole loop instead of once per item.
                    _lvData.OnScrollFinished(False)
                Else 'Dateien kopiert
                    ' Reached when no item collection is available, for example when files were
                    ' copied; the list view's paste handler then does the work.
                    _lvData.CMnuPaste_Click(Me, New EventArgs)
                End If
                ' Trans is still Nothing when the list view handler did the paste, so there is
                ' nothing to commit in that case.
                If Not Trans Is Nothing Then
                    Trans.Commit()
                End If
            Catch ex As Exception
                ' Rolling back undoes every removal and addition made in the loop, including those
                ' for items before the failing one.
                If Not Trans Is Nothing Then
                    Trans.Rollback()
                End If
                HandleError(ex, "clsPPDataTreeview.PasteFileDrop")
            End Try
        Finally
            If Not Trans Is Nothing Then
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Closes the connection only if this method opened it, so a connection the caller left
            ' open stays open.
            If blnCloseCon Then
                DBPP.ConPP.Close()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Does the same paste of list view items as PasteFileDrop. The only difference is that nothing
    ''' happens when neither the clipboard nor colCopy holds items.
    ''' </summary>
    Private Sub PasteColDataLVItems(ByVal SelNode As TreeNode, ByVal lSelPcat As dsPP.ParentCategoriesRow)
        Dim blnCloseCon As Boolean
        Dim lNewPos As Long
        Dim Trans As SQLite.SQLiteTransaction = Nothing
        Try
            Dim colDataCot As clsColDataLVItems
            Dim dlvi As DataLVItem
            Dim rowCOP As dsPP.CategoriesOfPicturesRow
            Dim lPos As Long
            Try

                ' The clipboard contents take priority over _lvData.colCopy, as in PasteFileDrop.
                colDataCot = Clipboard.GetDataObject.GetData(GetType(clsColDataLVItems))
                If colDataCot Is Nothing Then
                    colDataCot = _lvData.colCopy
                End If
                If Not (colDataCot Is Nothing) Then
                    If DBPP.ConPP.State = ConnectionState.Closed Then
                        DBPP.ConPP.Open()
                        blnCloseCon = True
                    End If
                    Trans = DBPP.ConPP.BeginTransaction
                    For Each dlvi In colDataCot

                        If dlvi.PictureRow IsNot Nothing AndAlso dlvi.PictureRow.RowState = DataRowState.Detached Then
                            dlvi.PictureRow = DBPP.FilldsPPTBYPictureID(dlvi.PictureID, False, Trans)
                        End If
                        If dlvi.CatOPicsRow IsNot Nothing AndAlso dlvi.CatOPicsRow.RowState = DataRowState.Detached Then
                            dlvi.CatOPicsRow = DBPP.CategoriesOfPictures.FindByID(dlvi.CatOPicsID)
                        End If

                        If dlvi.CatOPicsRow.CategoriesRow IsNot lSelPcat.CategoriesRowByParentCatCat_Cat Then
                            If (Not lSelPcat Is Nothing) AndAlso Not lSelPcat.IsSlideShow Then
                                lPos = 0
                            Else

                                ' lNewPos stays 0 until the first slideshow item, so the database
                                ' is asked for the next position only once per paste.
                                If lNewPos = 0 Then
                                    lNewPos = DBPP.getNextPositionOfCat(lSelPcat.CategoryID, Trans)
                                Else
                                    lNewPos += 1
                                End If
                                lPos = lNewPos
                            End If
                            If colDataCot.blnCut AndAlso Not _lvData Is Nothing Then
                                _lvData.DataItems.Remove(dlvi, Trans)
                            End If


                            rowCOP = DBPP.AddPicture(dlvi.PictureRow, lSelPcat.CategoriesRowByParentCatCat_Cat, lPos, Trans)
                            If SelNode Is _SelNode Then
                                _lvData.InsertLVItem(dlvi.PictureRow, rowCOP, lSelPcat, False, True, False)
                            End If

                        Else
                            MsgBox(GetLang("CantPasteDLVItemInSAMECategory", "Die Daten können nicht nochmals in dieselbe Kategorie eingefügt werden!", Me))
                            Exit For
                        End If
                    Next
                    _lvData.OnScrollFinished(False)
                End If
                If Not Trans Is Nothing Then
                    Trans.Commit()
                End If
            Catch ex As Exception
                If Not Trans Is Nothing Then
                    Trans.Rollback()
                End If
                HandleError(ex, "clsPPDataTreeview.PasteColDataLVItems")
            End Try
        Finally
            If Not Trans Is Nothing Then
                Trans.Dispose()
                Trans = Nothing
            End If
            If blnCloseCon Then
                DBPP.ConPP.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Only records the chosen mode in CopyMove. The mode is acted on elsewhere.
    ''' </summary>
    Private Sub cmnuLink_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuLink.Click
        CopyMove = enumCopyMove.Link
    End Sub

    ''' <summary>
    ''' A non-empty Language replaces the global language first. The context menus and any split
    ''' tree are then relabelled from that global setting.
    ''' </summary>
    Public Shadows Sub Initlang(Optional ByVal Language As String = "") Implements LibBrabeTro.IFrmLang.Initlang
        If Language <> "" Then
            ClsGlobal.Language = Language
        End If
        InitCmnu(cmnuCopyMove, Me.Name)
        InitCmnu(CMnuPPData, Me.Name)
        If Not SplitTree Is Nothing Then
            ' Passing an empty string makes the split tree reuse the global language that was just
            ' set.
            SplitTree.Initlang("")
        End If
    End Sub

    ''' <summary>
    ''' Adds the category of a copied or cut tree node below the category of the target node. For a
    ''' cut, the original link and its tree nodes are removed afterwards.
    ''' </summary>
    Private Sub cmnuPasteLink_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuPasteLink.Click
        Dim Node As TreeNode
        Dim strFuncName As String = "clsPPDataTreeview.cmnuPaste_Click"
        gStatus = strFuncName & " Start"

        ' The target is chosen in order: the right-clicked node, then the tracked selected node,
        ' then the TreeView's SelectedNode.
        If Not _RightClickedNode Is Nothing Then
            Node = _RightClickedNode
        ElseIf Not _SelNode Is Nothing Then
            Node = _SelNode
        Else
            Node = SelectedNode
        End If
        Dim rowNode As DataNodeProps = Nothing
        Dim Trans As SQLite.SQLiteTransaction = Nothing
        Dim blnConClosed As Boolean = False

        If Not Node Is Nothing Then
            rowNode = Node.Tag
            _SelPCat = rowNode.ParentCategoryRow
            If Clipboard.GetDataObject.GetDataPresent(GetType(TreeNode)) Then
                Try
                    Dim CopiedNode As TreeNode
                    Dim DataSource As DataNodeProps
                    CopiedNode = Clipboard.GetDataObject.GetData(GetType(TreeNode))
                    DataSource = CopiedNode.Tag
                    ' If the node taken from the clipboard has no Tag, its Name is matched against
                    ' the globally remembered cut node first and then the copied node, and that
                    ' node's Tag is used.
                    If DataSource Is Nothing Then
                        If Not gcutNode Is Nothing AndAlso CopiedNode.Name = gcutNode.Name Then
                            DataSource = gcutNode.Tag
                        ElseIf Not gcopiedNode Is Nothing AndAlso CopiedNode.Name = gcopiedNode.Name Then
                            DataSource = gcopiedNode.Tag
                        End If
                    End If
                    ' Refuses the paste when HasSameParents reports a relation between the source
                    ' and target categories, which would add a category to itself.
                    If Not DataSource Is Nothing AndAlso DBPP.HasSameParents(DataSource.CategoryRow, rowNode.CategoryRow) Then
                        MessageBox.Show(GetLang("CatMayNotBeAddedToItself", "Eine Kategorie darf nicht zu sich selber hinzugefügt werden!", Me), "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    End If

                    If Not DataSource Is Nothing Then
                        Dim row As dsPP.ParentCategoriesRow
                        ' Creates the new parent-category link and carries over the source's
                        ' folder (Nothing if it has none) and its add and remove-on-check flags.
                        row = DBPP.AddCategory(DataSource.CategoryRow, rowNode.CategoryRow, If(DataSource.ParentCategoryRow.IsFolderNull, Nothing, DataSource.ParentCategoryRow.Folder), DataSource.ParentCategoryRow.AddFilesOnCheck, DataSource.ParentCategoryRow.RemoveFilesOnCheck, Nothing)
                        If Not row Is Nothing Then
                            ' The old link is removed only for a cut and only after the new link
                            ' exists, so a failed add leaves the source in place.
                            If Not gcutNode Is Nothing AndAlso CopiedNode.Name = gcutNode.Name Then
                                gcutNode.Remove()
                                RemoveNodesOfParentCategory(DataSource.ParentCategoryRow, False, False)
                                DBPP.DeleteParentCat(DataSource.ParentCategoryRow, Nothing, False, False)
                                gcutNode = Nothing
                            End If
                            ' Adds the tree nodes for the new link below the target node's parent
                            ' category.
                            AddCategory(DataSource.CategoryRow, row, rowNode.ParentCategoryRow, False, False)
                        End If
                    End If

                Catch ex As dsPP.CategoryMayNotBeAddedToItselfException
                    MessageBox.Show(GetLang("CategoryMayNotBeAddedToItself", "Eine Kategorie kann nicht zu sich selbst hinzugefügt werden!", Me), ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Catch ex As Exception
                    HandleError(ex, strFuncName)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reloads the tree and list view for the selected node's path. A parent category ID is passed
    ''' only when the selected row is Unchanged; otherwise 0 is passed.
    ''' </summary>
    Public Sub cmnuRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuRefresh.Click
        Dim pcatid As Long
        _blnSelSearch = False
        If Not SelPCat Is Nothing AndAlso SelPCat.RowState = DataRowState.Unchanged Then
            pcatid = SelPCat.ID
        Else
            pcatid = 0
        End If
        If Not SelectedNode Is Nothing Then
            LoadData(_lvData, pcatid, SelectedNode.FullPath, "", False, False, False, False, False)
        End If
    End Sub


    ''' <summary>
    ''' Raises LoadFolder with the selected node's disk folder, but only when the folder is set, not
    ''' empty and exists.
    ''' </summary>
    Private Sub cmnuOpenFolderOnDisk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuOpenFolderOnDisk.Click
        Dim Node As TreeNode
        If Not _SelNode Is Nothing Then
            Node = _SelNode
            Dim rowNode As DataNodeProps
            rowNode = Node.Tag
            If Not rowNode.ParentCategoryRow.IsFolderNull AndAlso rowNode.ParentCategoryRow.Folder <> "" AndAlso DirectoryExists(rowNode.ParentCategoryRow.Folder) Then
                RaiseEvent LoadFolder(sender, New LoadFolderEventArgs(rowNode.ParentCategoryRow.Folder))
            End If
        End If
    End Sub

    ''' <summary>
    ''' When the tree gets focus, the previously selected context menu is passed to InitCMenu with
    ''' the edit menu's items. This tree's menu then becomes the selected one, so the order of these
    ''' two steps matters.
    ''' </summary>
    Private Sub clsPPDataTreeview_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Enter
        If Not _EditMenu Is Nothing Then
            If Not SelectedContextMenu Is Nothing Then
                InitCMenu(_EditMenu.DropDownItems, SelectedContextMenu.Items)
            End If
            SelectedContextMenu = Me.CMnuPPData
        End If
    End Sub

    ''' <summary>
    ''' Carries the parent category being selected. A handler can set Cancel to ask the raising code
    ''' to stop the selection.
    ''' </summary>
    Public Class ParentCategorySelectEventArgs
        Inherits EventArgs
        Public rowPCat As dsPP.ParentCategoriesRow
        Public Cancel As Boolean
        Public Sub New(ByVal rowPCat As dsPP.ParentCategoriesRow)
            Me.rowPCat = rowPCat
        End Sub
    End Class

    ''' <summary>
    ''' Stored in each node's Tag to tie the node to its category, the category above it and the
    ''' parent-category link between them.
    ''' </summary>
    Public Class DataNodeProps
        Public CategoryRow As dsPP.CategoriesRow
        Public CategoryRowParent As dsPP.CategoriesRow
        Public ParentCategoryRow As dsPP.ParentCategoriesRow
        ''' <summary>
        ''' The IDs are copied once in the constructor and are not updated if the row fields are
        ''' later replaced.
        ''' </summary>
        Private _CategoryID, _CategoryIDParent, _ParentCategoryID As Long
        Public Sub New()
        End Sub
        Public ReadOnly Property CategoryID() As Long
            Get
                Return _CategoryID
            End Get
        End Property
        Public ReadOnly Property CategoryIDParent() As Long
            Get
                Return _CategoryIDParent
            End Get
        End Property
        Public ReadOnly Property ParentCategoryID() As Long
            Get
                Return _ParentCategoryID
            End Get
        End Property

        ''' <summary>
        ''' All three rows must be non-null because their IDs are read here. The parameterless
        ''' constructor leaves every ID at 0.
        ''' </summary>
        Public Sub New(ByVal CategoryRow As dsPP.CategoriesRow, ByVal CategoryRowParent As dsPP.CategoriesRow, ByVal ParentCategoryRow As dsPP.ParentCategoriesRow)
            Me.CategoryRow = CategoryRow
            Me.CategoryRowParent = CategoryRowParent
            Me.ParentCategoryRow = ParentCategoryRow
            _CategoryID = CategoryRow.ID
            _ParentCategoryID = ParentCategoryRow.ID
            _CategoryIDParent = CategoryRowParent.ID
        End Sub
    End Class

    ''' <summary>
    ''' Also used for SplitTreeRemoved, where NewTree holds the tree being removed.
    ''' </summary>
    Public Class SplitTreeAddedEventArgs
        Inherits EventArgs
        Public NewTree As clsPPDataTreeview
        Public Sub New(ByVal TVData As clsPPDataTreeview)
            Me.NewTree = TVData
        End Sub
    End Class
    Public Class LoadFolderEventArgs
        Inherits EventArgs
        Public Folder As String
        Public Sub New(ByVal Folder As String)
            Me.Folder = Folder
        End Sub
    End Class

    ''' <summary>
    ''' SplitTreeRemovedEventHandler takes the same argument type as SplitTreeAddedEventHandler.
    ''' </summary>
    Public Delegate Sub LoadFolderEventHandler(ByVal sender As Object, ByVal e As LoadFolderEventArgs)
    Public Delegate Sub ParentCategorySelectedEventHandler(ByVal sender As Object, ByVal e As ParentCategorySelectEventArgs)
    Public Delegate Sub SplitTreeAddedEventHandler(ByVal sender As Object, ByVal e As SplitTreeAddedEventArgs)
    Public Delegate Sub SplitTreeRemovedEventHandler(ByVal sender As Object, ByVal e As SplitTreeAddedEventArgs)

    ''' <summary>
    ''' Creates a second tree sharing this tree's DBPP, path separator, list view and edit menu,
    ''' loads it with the starting parent category and path, and stacks both trees in a new
    ''' horizontal SplitContainer.
    ''' </summary>
    Private Sub cmnuSplit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuSplit.Click
        ' A tree can hold only one split; a second request throws until the split is closed.
        If SplitTree Is Nothing Then
            SplitTree = New clsPPDataTreeview
            SplitTree.cmnuClose.Visible = True
            With SplitTree
                .DBPP = Me.DBPP
                .PathSeparator = Me.PathSeparator
                .LoadData(_lvData, _initialPCatID, _initialPath, "", False, True, False, False, False)
                .Dock = DockStyle.Fill
                .ParentSplitTree = Me
                .Name = "clsTVData"
                .Initlang("")
                .EditMenu = Me.EditMenu
                RaiseEvent SplitTreeAdded(Me, New SplitTreeAddedEventArgs(SplitTree))
                ' This tree is removed from its parent and re-added in Panel1, with the new tree
                ' in Panel2, so the parent now holds the SplitContainer in its place.
                Dim frmsrch As Control = Me.Parent
                frmsrch.Controls.Remove(Me)
                Dim split As New SplitContainer
                split.Orientation = Orientation.Horizontal
                split.Dock = DockStyle.Fill
                frmsrch.Controls.Add(split)
                split.Panel1.Controls.Add(Me)
                split.Panel2.Controls.Add(SplitTree)
                ' The upper tree cannot be closed or split again while the lower tree exists;
                ' cmnuClose_Click undoes both settings.
                cmnuClose.Visible = False
                cmnuSplit.Enabled = False
            End With
        Else
            Throw New ApplicationException("Tree can't be split twice!")
        End If
    End Sub

    ''' <summary>
    ''' Closes a lower split tree that has no split of its own. The upper tree is moved back to the
    ''' panel that held the SplitContainer, and the container is removed.
    ''' </summary>
    Private Sub cmnuClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuClose.Click
        If Not ParentSplitTree Is Nothing AndAlso SplitTree Is Nothing Then
            RaiseEvent SplitTreeRemoved(Me, New SplitTreeAddedEventArgs(Me))

            Dim Spli As SplitterPanel = Me.Parent
            Spli.Controls.Remove(Me)
            Dim Split As SplitContainer = Spli.Parent
            ' Restoring happens only when the upper tree is still the first control in Panel1.
            If Split.Panel1.Controls(0) Is ParentSplitTree Then
                Split.Panel1.Controls.Remove(ParentSplitTree)
                Dim SplitFrame As SplitterPanel = Split.Parent
                SplitFrame.Controls.Remove(Split)
                SplitFrame.Controls.Add(ParentSplitTree)
                ParentSplitTree.cmnuSplit.Enabled = True
                ' The upper tree may be closed again only if it is itself the lower half of an
                ' earlier split.
                If Not ParentSplitTree.ParentSplitTree Is Nothing Then
                    ParentSplitTree.cmnuClose.Visible = True
                End If
                ' Clearing SplitTree lets the upper tree be split again.
                Me.Dispose()
                ParentSplitTree.SplitTree = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stops the timer first so it fires only once, then runs the selection logic for the current
    ''' node as if it had been chosen by mouse.
    ''' </summary>
    Private Sub TimerGotFocus_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerGotFocus.Tick
        TimerGotFocus.Stop()
        clsPPDataTreeview_BeforeSelect(sender, New TreeViewCancelEventArgs(Me.SelectedNode, False, TreeViewAction.ByMouse))
    End Sub

    ''' <summary>
    ''' Shows the parent category name, the folder (empty if none) and the category name of the
    ''' selected node.
    ''' </summary>
    Private Sub cmnuProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuProperties.Click
        Dim row As DataNodeProps
        Dim Msg As String
        If Not _SelNode Is Nothing Then
            row = _SelNode.Tag
            Msg = ""
            Msg &= GetLang("ParentCategory", "Übergeordnete Kategorie: ", Me) & row.CategoryRowParent.Name & vbCrLf
            Msg &= GetLang("ParentCategoryFolder", "Ordner: ", Me) & If(row.ParentCategoryRow.IsFolderNull, "", row.ParentCategoryRow.Folder) & vbCrLf
            Msg &= GetLang("Category", "Kategorie: ", Me) & row.CategoryRow.Name & vbCrLf
            MsgBox(Msg, MsgBoxStyle.Information, "Properties")
        End If
    End Sub

End Class

''' <summary>
''' Starts insert-or-update work items on the thread pool and keeps them in colInsertOrUpdateItem,
''' counting how many are active.
''' </summary>
Public Class clsThreadInsertOrUpdateItem
    Dim _ActiveThreadCount As Integer
    ''' <summary>
    ''' The semaphore s starts with one free slot and is used as a lock. Each access waits on it and
    ''' releases it in Finally, so the slot comes back even if the access throws.
    ''' </summary>
    Public Property ActiveThreadCount() As Integer
        Get
            Try
                s.WaitOne()
                Return _ActiveThreadCount
            Finally
                s.Release()
            End Try
        End Get
        Set(ByVal value As Integer)
            Try
                s.WaitOne()
                _ActiveThreadCount = value
            Finally
                s.Release()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Increments and decrements go through the same semaphore, so concurrent workers do not lose
    ''' updates.
    ''' </summary>
    Public Sub INCActiveThreadCount()
        Try
            s.WaitOne()
            _ActiveThreadCount += 1
        Finally
            s.Release()
        End Try
    End Sub

    Public Sub DECActiveThreadCount()
        Try
            s.WaitOne()
            _ActiveThreadCount -= 1
        Finally
            s.Release()
        End Try
    End Sub


    ''' <summary>
    ''' True only when every stored item reports Finished, which includes an empty collection.
    ''' </summary>
    ReadOnly Property Finished() As Boolean
        Get
            Dim itm As clsInsertOrUpdateItem
            For Each itm In _colInsertOrUpdateItem
                If Not itm.Finished Then
                    Return False
                End If
            Next
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Initial count 1 lets one thread in at a time. With WaitOne and Release always paired, the
    ''' count never goes above 1.
    ''' </summary>
    Dim s As New System.Threading.Semaphore(1, gmaxThreadCount + 2)
    ''' <summary>
    ''' Copies all arguments onto one work item and queues its InsertOrUpdateItemStart on the thread
    ''' pool. The AutoResetEvent is passed to it as its state object.
    ''' </summary>
    Public Sub Start(ByRef DBPP As dsPP, ByRef LVData As clsPictureDataListview, ByVal RootCat As dsPP.CategoriesRow, ByVal ParentCat As dsPP.ParentCategoriesRow, ByVal F As String, Optional ByVal blnUpdate As Boolean = True, Optional ByVal blnDontInsert As Boolean = False, Optional ByVal blnKeepPositionOnUpdate As Boolean = False, Optional ByVal blnKeepPicNameOnUpdate As Boolean = True, Optional ByVal blnThumbsFast As Boolean = True, Optional ByVal blnKeepThumbs As Boolean = False, Optional ByVal blnUpdateExif As Boolean = False, Optional ByVal blnAddDataItems As Boolean = True, Optional ByVal UserComment As String = "", Optional ByVal Description As String = "", Optional ByVal Name As String = "", Optional ByVal LVItem As ListViewItem = Nothing, Optional ByRef CategoryOfPictureRow As dsPP.CategoriesOfPicturesRow = Nothing, Optional ByVal Position As Long = 0, Optional ByVal ftpProps As FTPProps = Nothing, Optional ByRef Dtrans As SQLite.SQLiteTransaction = Nothing)

        Dim are As New System.Threading.AutoResetEvent(False)
        Dim itm As clsInsertOrUpdateItem = Nothing

        ' The first finished item is removed and the loop exits so that item can be reused. If
        ' none is finished, itm keeps the last item seen, or Nothing when the collection is empty.
        For Each itm In colInsertOrUpdateItem
            If itm.Finished Then
                colInsertOrUpdateItem.Remove(itm)
                Exit For
            End If
        Next

        ' A new item is created when the collection was empty or no finished item was found.
        ' Otherwise the removed finished item is reset and added back at the end.
        If itm Is Nothing OrElse Not itm.Finished Then
            itm = New clsInsertOrUpdateItem
        End If
        With itm
            .Parent = Me
            .Finished = False
            .RootCat = RootCat
            .blnDontInsert = blnDontInsert
            .blnKeepPicNameOnUpdate = blnKeepPicNameOnUpdate
            .blnKeepPositionOnUpdate = blnKeepPositionOnUpdate
            .blnKeepThumbs = blnKeepThumbs
            .blnThumbsFast = blnThumbsFast
            .blnUpdate = blnUpdate
            .blnUpdateExif = blnUpdateExif
            .blnAddDataItems = blnAddDataItems
            .CategoryOfPictureRow = CategoryOfPictureRow
            .DBPP = DBPP
            .Description = Description
            .Dtrans = Dtrans
            .F = F
            .LVData = LVData
            .LVItem = LVItem
            .Name = Name
            .ParentCat = ParentCat
            .Position = Position
            .UserComment = UserComment
            .ftpProps = ftpProps
            ' The count is raised before the item is queued, so a quick worker cannot finish
            ' before it has been counted.
            INCActiveThreadCount()
            System.Threading.ThreadPool.QueueUserWorkItem(AddressOf .InsertOrUpdateItemStart, are)
            colInsertOrUpdateItem.Add(itm)
        End With
    End Sub

    ''' <summary>
    ''' Holds queued items, both finished and running. Start removes one finished item for reuse on
    ''' each call and otherwise only adds.
    ''' </summary>
    Dim _colInsertOrUpdateItem As New ObjectModel.Collection(Of clsInsertOrUpdateItem)
    Public ReadOnly Property colInsertOrUpdateItem() As ObjectModel.Collection(Of clsInsertOrUpdateItem)
        Get
            Return _colInsertOrUpdateItem
        End Get
    End Property

    Dim blnRunning As Boolean
End Class
