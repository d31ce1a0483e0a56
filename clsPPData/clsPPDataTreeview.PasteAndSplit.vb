' Handles pasting into the category tree and splitting it into two panes. Two paste routines put
' copied or cut picture items from the list view into the category behind a tree node, all inside
' one SQLite transaction. The paste-link handler attaches a whole category taken from the
' clipboard under another category. The split and close handlers nest a second tree of this class
' in a SplitContainer and later restore the layout, linking the two through SplitTree and
' ParentSplitTree. Node Tags carry DataNodeProps, which the handlers read to reach the category
' rows, and the nested EventArgs classes carry the data for the tree's events.
#Region "Imports"
Imports LibBrabeTro.ClsGlobal

Imports LibBrabeTro
#End Region
Partial Public Class clsPPDataTreeview
    Inherits System.Windows.Forms.TreeView
    Implements IFrmLang

#Region "Members"

#End Region
#Region "Contextmenu"




#End Region


#Region "Dragging childnodes to other NODES"
    ''' <summary>
    ''' Pastes copied or cut picture items into the category of lSelPcat inside one transaction.
    ''' When no item collection is available, it hands over to the list view's own paste handler.
    ''' SelNode only decides whether the list view is updated in place.
    ''' </summary>
    Private Sub PasteFileDrop(ByVal SelNode As TreeNode, ByVal lSelPcat As dsPP.ParentCategoriesRow)
        ' Set only when this method opened the connection itself, so the Finally block closes only
        ' what it opened and leaves a caller's open connection as it was.
        Dim blnTempOpenedConPP As Boolean
        Dim trans As System.Data.SQLite.SQLiteTransaction
        gStatus = "clsPPDataTreeview.PasteFileDrop Start"
        trans = Nothing
        Try
            Dim c As clsPictureDataListview.clsColDataLVItems

            Try
                ' Typed data on the clipboard comes first; if the clipboard holds something else,
                ' GetData yields Nothing and the list view's internal buffer colCopy is used
                ' instead.
                c = CType(Clipboard.GetDataObject().GetData(GetType(clsPictureDataListview.clsColDataLVItems)), clsPictureDataListview.clsColDataLVItems)
                If c Is Nothing Then
                    c = _lvData.colCopy
                End If
                If Not c Is Nothing Then
                    If Me.DBPP.ConPP.STATE = ConnectionState.Closed Then
                        Me.DBPP.ConPP.Open()
                        blnTempOpenedConPP = True
                    End If
                    ' Every database call below passes trans, so the whole paste is committed or
                    ' rolled back as one unit.
                    trans = Me.DBPP.ConPP.BeginTransaction()
                    ' pos keeps the last slideshow position handed out, so only the first item,
                    ' while pos is still zero, asks the database; the later items just count up.
                    Dim pos As Long
                    For Each Col As clsPictureDataListview.DataLVItem In c
                        ' A detached row is no longer in the dataset, so it is reloaded by its ID
                        ' within the same transaction before it serves as the source.
                        If Not Col.PictureRow Is Nothing AndAlso Col.PictureRow.RowState = DataRowState.Detached Then Col.PictureRow = Me.DBPP.FilldsPPTBYPictureID(Col.PictureID, False, trans)
                        If Not Col.CatOPicsRow Is Nothing AndAlso Col.CatOPicsRow.RowState = DataRowState.Detached Then
                            ' A detached link row is looked up again by its ID in the in-memory
                            ' CategoriesOfPictures table.
                            Col.CatOPicsRow = DBPP.CategoriesOfPictures.FindByID(Col.CatOPicsID)
                        End If
                        ' Pasting into the category the item already belongs to is refused and the
                        ' loop stops there; items handled before it stay pasted, because the
                        ' commit below still runs.
                        If Not (Col.CatOPicsRow.CategoriesRow Is lSelPcat.CategoriesRowByParentCatCat_Cat) Then
                            Dim ppos As Long
                            ' Ordinary categories get position 0, while slideshows get ascending
                            ' positions. For example, if getNextPositionOfCat returns 7, three
                            ' pasted items get 7, 8 and 9.
                            If Not lSelPcat Is Nothing AndAlso Not lSelPcat.IsSlideShow Then
                                ppos = 0
                            Else
                                If pos = 0 Then
                                    pos = _
                                        DBPP.getNextPositionOfCat( _
                                                                   lSelPcat.CategoryID, trans)
                                Else
                                    pos += 1
                                End If
                                ppos = pos
                            End If
                            ' For a cut, the item is removed from its old place within the same
                            ' transaction, before it is added to the new category.
                            If c.blnCut AndAlso Not _lvData Is Nothing Then
                                _lvData.DataItems.Remove(Col, trans)
                            End If
                            Dim rowCOP As dsPP.CategoriesOfPicturesRow = Me.DBPP.AddPicture(Col.PictureRow, lSelPcat.CategoriesRowByParentCatCat_Cat, ppos, trans)
                            ' The new row also appears as a list view item only when the target
                            ' node is the one whose pictures are being shown.
                            If SelNode Is _SelNode Then
                                _lvData.InsertLVItem(Col.PictureRow, rowCOP, lSelPcat, False, True)
                            End If

                        Else

                            MsgBox(clsGlobal.GetLang("CantPasteDLVItemInSAMECategory", "Die Daten können nicht nochmals in dieselbe Kategorie eingefügt werden!", Me))

                            Exit For
                        End If
                    Next
                    _lvData.OnScrollFinished()
                Else
                    ' Nothing to paste from here, so the list view's paste handler runs instead;
                    ' trans stays Nothing, so there is neither a commit nor a rollback.
                    _lvData.CMnuPaste_Click(Me, New System.EventArgs)
                End If
                If Not trans Is Nothing Then trans.Commit()

            Catch ex As Exception
                ' Undoes everything the loop wrote, including the removal of cut items, before the
                ' error is reported.
                If Not trans Is Nothing Then trans.Rollback()
                clsErrorHandling.HandleError(ex, "clsPPDataTreeview.PasteFileDrop")
            End Try
        Finally
            If Not trans Is Nothing Then
                ' Disposing here covers both the commit path and the rollback path.
                trans.Dispose()
                trans = Nothing
            End If
            If blnTempOpenedConPP Then
                Me.DBPP.ConPP.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Follows the same flow as PasteFileDrop, except that when no item collection is found it does
    ''' nothing rather than calling the list view's paste handler.
    ''' </summary>
    Private Sub PasteColDataLVItems( _
                       ByVal SelNode As TreeNode, _
                       ByVal lSelPcat As dsPP.ParentCategoriesRow)

        Dim blnTempOpenedConPP As Boolean
        Dim trans As System.Data.SQLite.SQLiteTransaction
        trans = Nothing
        Try
            Dim c As clsPictureDataListview.clsColDataLVItems

            Try
                c = CType(Clipboard.GetDataObject().GetData(GetType(clsPictureDataListview.clsColDataLVItems)), clsPictureDataListview.clsColDataLVItems)
                If c Is Nothing Then
                    c = _lvData.colCopy
                End If
                If Not c Is Nothing Then
                    If Me.DBPP.ConPP.STATE = ConnectionState.Closed Then
                        Me.DBPP.ConPP.Open()
                        blnTempOpenedConPP = True
                    End If
                    trans = Me.DBPP.ConPP.BeginTransaction()
                    Dim pos As Long
                    For Each Col As clsPictureDataListview.DataLVItem In c
                        If Not Col.PictureRow Is Nothing AndAlso Col.PictureRow.RowState = DataRowState.Detached Then Col.PictureRow = Me.DBPP.FilldsPPTBYPictureID(Col.PictureID, False, trans)
                        If Not Col.CatOPicsRow Is Nothing AndAlso Col.CatOPicsRow.RowState = DataRowState.Detached Then
                            Col.CatOPicsRow = DBPP.CategoriesOfPictures.FindByID(Col.CatOPicsID)
                        End If
                        If Not (Col.CatOPicsRow.CategoriesRow Is lSelPcat.CategoriesRowByParentCatCat_Cat) Then
                            Dim ppos As Long
                            If Not lSelPcat Is Nothing AndAlso Not lSelPcat.IsSlideShow Then
                                ppos = 0
                            Else
                                If pos = 0 Then
                                    pos = _
                                        DBPP.getNextPositionOfCat( _
                                                                   lSelPcat.CategoryID, trans)
                                Else
                                    pos += 1
                                End If
                                ppos = pos
                            End If
                            If c.blnCut AndAlso Not _lvData Is Nothing Then
                                _lvData.DataItems.Remove(Col, trans)
                            End If
                            Dim rowCOP As dsPP.CategoriesOfPicturesRow = Me.DBPP.AddPicture(Col.PictureRow, lSelPcat.CategoriesRowByParentCatCat_Cat, ppos, trans)
                            If SelNode Is _SelNode Then
                                _lvData.InsertLVItem(Col.PictureRow, rowCOP, lSelPcat, False, True)
                            End If

                        Else

                            MsgBox(clsGlobal.GetLang("CantPasteDLVItemInSAMECategory", "Die Daten können nicht nochmals in dieselbe Kategorie eingefügt werden!", Me))

                            Exit For
                        End If
                    Next
                    _lvData.OnScrollFinished()

                End If
                If Not trans Is Nothing Then trans.Commit()

            Catch ex As Exception
                If Not trans Is Nothing Then trans.Rollback()
                clsErrorHandling.HandleError(ex, "clsPPDataTreeview.PasteColDataLVItems")
            End Try
        Finally
            If Not trans Is Nothing Then
                trans.Dispose()
                trans = Nothing
            End If
            If blnTempOpenedConPP Then
                Me.DBPP.ConPP.Close()
            End If
        End Try
    End Sub

#End Region
#Region "Menuitems"
    ''' <summary>
    ''' Only sets CopyMove to Link; nothing is pasted here.
    ''' </summary>
    Private Sub cmnuLink_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuLink.Click
        CopyMove = enumCopyMove.Link
    End Sub

    ''' <summary>
    ''' An empty Language keeps the current global language. The split tree, if there is one, is
    ''' passed an empty string, so it follows that same global setting.
    ''' </summary>
    Public Sub Initlang(Optional ByVal Language As String = "") Implements IFrmLang.Initlang
        If Language <> "" Then clsGlobal.Language = Language
        clsGlobal.InitCmnu(Me.cmnuCopyMove, Me.Name)
        clsGlobal.InitCmnu(Me.CMnuPPData, Me.Name)
        If Not SplitTree Is Nothing Then SplitTree.Initlang("")
    End Sub

    ''' <summary>
    ''' Attaches the category held on the clipboard as a child of the target node's category; if
    ''' that category was cut, its old link and nodes are removed afterwards.
    ''' </summary>
    Private Sub cmnuPasteLink_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuPasteLink.Click
        Const cstrFN As String = "clsPPDataTreeview.cmnuPaste_Click"
        gStatus = cstrFN & " Start"
        Dim blnTemp As Boolean
        Dim transCat As System.Data.SQLite.SQLiteTransaction
        Dim SelNode As TreeNode
        ' The target is chosen in this order: the right-clicked node, then the tracked selection,
        ' then the control's SelectedNode.
        If Not _RightClickedNode Is Nothing Then
            SelNode = _RightClickedNode
        ElseIf Not _SelNode Is Nothing Then
            SelNode = _SelNode
        Else
            SelNode = Me.SelectedNode
        End If
        Dim nodeprops As DataNodeProps
        transCat = Nothing
        blnTemp = False
        If Not SelNode Is Nothing Then
            nodeprops = DirectCast(SelNode.Tag, DataNodeProps)
            _SelPCat = nodeprops.ParentCategoryRow
            If Clipboard.GetDataObject().GetDataPresent(GetType(System.Windows.Forms.TreeNode)) = True Then
                Try

                    Dim CopyNode As TreeNode
                    Dim newprops As DataNodeProps
                    CopyNode = DirectCast(Clipboard.GetDataObject().GetData(GetType(System.Windows.Forms.TreeNode)), TreeNode)
                    ' A node read back from the clipboard may come without its Tag. In that case
                    ' the props are taken from the global cut node or copied node whose Name
                    ' equals the pasted node's Text, checking the cut node first.
                    newprops = CopyNode.Tag

                    'Now assure that new prop is != NULL
                    If newprops Is Nothing Then
                        If Not gcutNode Is Nothing AndAlso CopyNode.Text = gcutNode.Name Then

                            newprops = DirectCast(gcutNode.Tag, DataNodeProps)
                        ElseIf Not gcopiedNode Is Nothing AndAlso CopyNode.Text = gcopiedNode.Name Then

                            newprops = DirectCast(gcopiedNode.Tag, DataNodeProps)
                        End If
                    End If
                    'Assure that it isn't tried to add same parent twice with same parent
                    If Not newprops Is Nothing AndAlso DBPP.HasSameParents(newprops.CategoryRow, nodeprops.CategoryRow) Then

                        MessageBox.Show( _
                            GetLang("CatMayNotBeAddedToItself", _
                            "Eine Kategorie darf nicht zu sich selber hinzugefügt werden!", Me), "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    If Not newprops Is Nothing Then
                        ' The new link copies Folder, AddFilesOnCheck and RemoveFilesOnCheck from
                        ' the source link. A null Folder is passed as Nothing without being read,
                        ' because reading a null typed-dataset column throws.
                        Dim rowCat = DBPP.AddCategory(newprops.CategoryRow, nodeprops.CategoryRow, If(newprops.ParentCategoryRow.IsFolderNull, Nothing, newprops.ParentCategoryRow.Folder), newprops.ParentCategoryRow.AddFilesOnCheck, newprops.ParentCategoryRow.RemoveFilesOnCheck, Nothing)
                        If Not rowCat Is Nothing Then
                            ' For a cut, the old node, the nodes of the old parent-category row
                            ' and that row itself are removed, and gcutNode is cleared so it
                            ' cannot be matched again.
                            If Not gcutNode Is Nothing AndAlso CopyNode.Text = gcutNode.Name Then
                                gcutNode.Remove()
                                Me.RemoveNodesOfParentCategory(newprops.ParentCategoryRow)
                                Me.DBPP.DeleteParentCat(newprops.ParentCategoryRow, Nothing)
                                gcutNode = Nothing

                            End If

                            ' The tree is updated only after the database row exists, and it is
                            ' added under the target node's parent-category row.
                            Me.AddCategory(newprops.CategoryRow, rowCat, nodeprops.ParentCategoryRow)

                        End If


                    End If
                Catch ex As dsPP.CategoryMayNotBeAddedToItselfException
                    ' Handles a self-reference that the dataset itself detects; the exception
                    ' message becomes the title of the box.
                    MessageBox.Show(GetLang("CategoryMayNotBeAddedToItself", _
                                "Eine Kategorie kann nicht zu sich selbst hinzugefügt werden!", Me), ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)

                Catch ex As Exception
                    clsErrorHandling.HandleError(ex, cstrFN)

                End Try
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Reloads the tree and list view, passing the current node's full path so the same spot can be
    ''' found again.
    ''' </summary>
    Public Sub cmnuRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles cmnuRefresh.Click
        _blnSelSearch = False
        Dim pCatID As Long
        If Not Me.SelPCat Is Nothing Then
            ' Only a saved, unchanged row has an ID worth passing on; new or edited rows fall back
            ' to 0.
            If Me.SelPCat.RowState = DataRowState.Unchanged Then
                pCatID = Me.SelPCat.ID
            Else
                pCatID = 0
            End If
        Else
            pCatID = 0
        End If

        If Me.SelectedNode Is Nothing Then
            LoadData(_lvData, pCatID, "")
        Else
            LoadData(_lvData, pCatID, Me.SelectedNode.FullPath)

        End If

    End Sub

    Private Sub cmnuOpenFolderOnDisk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuOpenFolderOnDisk.Click
        If Not _SelNode Is Nothing Then
            Dim rNodeProps As DataNodeProps = DirectCast(_SelNode.Tag, DataNodeProps)
            ' The event is raised only for a non-null, non-empty folder that exists on disk at the
            ' moment of the click.
            If Not rNodeProps.ParentCategoryRow.IsFolderNull AndAlso rNodeProps.ParentCategoryRow.Folder <> "" AndAlso DirectoryExists(rNodeProps.ParentCategoryRow.Folder) Then
                RaiseEvent LoadFolder(sender, New LoadFolderEventArgs(rNodeProps.ParentCategoryRow.Folder))
            End If
        End If
    End Sub

    ''' <summary>
    ''' When the tree gets focus, the edit menu is first rebuilt from the context menu selected
    ''' before, and only then does this tree's menu become the global selection.
    ''' </summary>
    Private Sub clsPPDataTreeview_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Enter
        If Not _EditMenu Is Nothing Then
            If Not clsGlobal.SelectedContextMenu Is Nothing Then
                InitCMenu(_EditMenu.DropDownItems, clsGlobal.SelectedContextMenu.Items)
            End If
            clsGlobal.SelectedContextMenu = Me.CMnuPPData
        End If

    End Sub

    ''' <summary>
    ''' Places a second tree of this class below this one in a horizontal SplitContainer; the new
    ''' tree shares this tree's dataset, list view and edit menu.
    ''' </summary>
    Private Sub cmnuSplit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuSplit.Click
        If SplitTree Is Nothing Then
            SplitTree = New clsPPDataTreeview
            SplitTree.cmnuClose.Visible = True
            With SplitTree
                .DBPP = DBPP
                Dim SC As SplitContainer
                .PathSeparator = Me.PathSeparator
                ' The new tree starts at the initial category and path this tree was loaded with,
                ' not at the current selection.
                .LoadData(_lvData, _initialPCatID, _initialPath, , , True)
                .Dock = DockStyle.Fill
                .ParentSplitTree = Me
                .Name = "clsTVData"
                .Initlang()
                .EditMenu = Me.EditMenu

                ' Raised before any control is moved, while the layout is still the old one.
                RaiseEvent SplitTreeAdded(Me, New SplitTreeAddedEventArgs(SplitTree))
                Dim Parent = Me.Parent
                ' This tree is taken out of its parent and moved into Panel1, with the new tree
                ' placed in Panel2.
                Parent.Controls.Remove(Me)
                SC = New SplitContainer

                SC.Orientation = Orientation.Horizontal
                SC.Dock = DockStyle.Fill
                Parent.Controls.Add(SC)
                SC.Panel1.Controls.Add(Me)
                SC.Panel2.Controls.Add(SplitTree)
                ' Close is hidden and Split disabled on this tree, so it holds at most one split;
                ' the Else branch throws if the handler runs anyway.
                Me.cmnuClose.Visible = False
                Me.cmnuSplit.Enabled = False
            End With
        Else
            Throw New ApplicationException("Tree can't be split twice!")
        End If

    End Sub

    ''' <summary>
    ''' Only a child tree with no split of its own closes itself. It removes itself, then swaps the
    ''' SplitContainer back for the parent tree in the container above.
    ''' </summary>
    Private Sub cmnuClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuClose.Click
        If Not ParentSplitTree Is Nothing Then
            If SplitTree Is Nothing Then
                RaiseEvent SplitTreeRemoved(Me, New SplitTreeAddedEventArgs(Me))
                Dim SCPanel As SplitterPanel = Me.Parent
                SCPanel.Controls.Remove(Me)
                Dim SC As SplitContainer = SCPanel.Parent
                ' Goes ahead only if Panel1 still holds the parent tree as its first control.
                If SC.Panel1.Controls.Item(0) Is ParentSplitTree Then
                    SC.Panel1.Controls.Remove(ParentSplitTree)
                    Dim SCP As SplitterPanel = SC.Parent
                    SCP.Controls.Remove(SC)
                    SCP.Controls.Add(ParentSplitTree)
                    ' The parent may split again, and it gets its Close item back when it is
                    ' itself a child tree.
                    ParentSplitTree.cmnuSplit.Enabled = True
                    If Not ParentSplitTree.ParentSplitTree Is Nothing Then
                        ParentSplitTree.cmnuClose.Visible = True
                    End If
                    ' This tree is disposed before the parent's SplitTree reference is cleared;
                    ' after that, the parent's Split click creates a new tree.
                    Me.Dispose()
                    ParentSplitTree.SplitTree = Nothing

                End If
            End If
        End If
    End Sub
#Region "Timer"


    Private Sub TimerGotFocus_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerGotFocus.Tick
        ' Stopped first so the timer fires once per start; it then replays the selection logic for
        ' the current node as if it had been clicked.
        TimerGotFocus.Stop()
        clsPPDataTreeview_BeforeSelect(sender, New System.Windows.Forms.TreeViewCancelEventArgs(Me.SelectedNode, False, TreeViewAction.ByMouse))
    End Sub
#End Region

    Private Sub cmnuProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuProperties.Click
        If Not _SelNode Is Nothing Then
            Dim strProps As String
            Dim rNodeProps As DataNodeProps = DirectCast(_SelNode.Tag, DataNodeProps)
            strProps = ""
            ' Builds three lines: the parent category name, the folder (blank when null) and the
            ' category name.
            strProps = strProps & GetLang("ParentCategory", "Übergeordnete Kategorie: ", Me) & rNodeProps.CategoryRowParent.Name & vbCrLf
            strProps = strProps & GetLang("ParentCategoryFolder", "Ordner: ", Me) & If(rNodeProps.ParentCategoryRow.IsFolderNull, "", rNodeProps.ParentCategoryRow.Folder) & vbCrLf
            strProps = strProps & GetLang("Category", "Kategorie: ", Me) & rNodeProps.CategoryRow.Name & vbCrLf
            MsgBox(strProps, MsgBoxStyle.Information, "Properties")
        End If
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Payload stored in a data node's Tag. It holds the category row, its parent category row and
    ''' the ParentCategories row, plus their IDs captured when the object is built.
    ''' </summary>
    Public Class DataNodeProps
        Public CategoryRow As dsPP.CategoriesRow
        Public CategoryRowParent As dsPP.CategoriesRow
        Public ParentCategoryRow As dsPP.ParentCategoriesRow

        Private _CategoryID As Long
        Private _CategoryIDParent As Long
        Private _ParentCategoryID As Long
        ''' <summary>
        ''' Leaves all rows as Nothing and all IDs at 0.
        ''' </summary>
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
        ''' All three rows must be non-null, since each ID is read here. The IDs keep these values
        ''' even if the public row fields are replaced later.
        ''' </summary>
        Public Sub New( _
                       ByVal CategoryRow As dsPP.CategoriesRow, _
                       ByVal CategoryRowParent As dsPP.CategoriesRow, _
                       ByVal ParentCategoryRow As dsPP.ParentCategoriesRow)
            Me.CategoryRow = CategoryRow
            Me.CategoryRowParent = CategoryRowParent
            Me.ParentCategoryRow = ParentCategoryRow
            _CategoryID = CategoryRow.ID
            _ParentCategoryID = ParentCategoryRow.ID
            _CategoryIDParent = CategoryRowParent.ID
        End Sub

    End Class
#End Region

#Region "Splitted Treeview"

    Public Class ParentCategorySelectEventArgs
        Inherits System.EventArgs

        Public rowPCat As dsPP.ParentCategoriesRow
        ''' <summary>
        ''' Starts as False; handlers are free to set it.
        ''' </summary>
        Public Cancel As Boolean

        Public Sub New(ByVal rowPCat As dsPP.ParentCategoriesRow)
            Me.rowPCat = rowPCat
        End Sub
    End Class
    Public Delegate Sub ParentCategorySelectedEventHandler(ByVal sender As Object, ByVal e As ParentCategorySelectEventArgs)

    Public Class SplitTreeAddedEventArgs
        Inherits System.EventArgs

        Public NewTree As clsPPDataTreeview

        Public Sub New(ByVal TVData As clsPPDataTreeview)
            NewTree = TVData
        End Sub
    End Class
    Public Delegate Sub SplitTreeAddedEventHandler(ByVal sender As Object, ByVal e As SplitTreeAddedEventArgs)

    ''' <summary>
    ''' Removal reuses SplitTreeAddedEventArgs, and cmnuClose passes the tree being closed.
    ''' </summary>
    Public Delegate Sub SplitTreeRemovedEventHandler(ByVal sender As Object, ByVal e As SplitTreeAddedEventArgs)

    Public Class LoadFolderEventArgs
        Inherits System.EventArgs


        Public Folder As String

        Public Sub New(ByVal Folder As String)
            Me.Folder = Folder
        End Sub
    End Class
    Public Delegate Sub LoadFolderEventHandler(ByVal sender As Object, ByVal e As LoadFolderEventArgs)


#End Region


End Class
