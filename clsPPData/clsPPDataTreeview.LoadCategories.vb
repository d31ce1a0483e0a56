' Loads a category hierarchy from a dsPP dataset into a TreeView. Each node is keyed "Node" plus a
' ParentCategories link ID, and its Tag is a DataNodeProps holding the category row, that
' category's parent row and the link row. LoadData either opens a dataset or uses the assigned
' one, makes sure the root rows exist and builds the "//" root node, then calls GetCategories to
' add children. GetCategories adds each node's direct children but only goes deeper along the
' initial path or when recursion is requested. AddCategory and RemoveNodesOfParentCategory first
' pass the same change to SplitTree and ParentSplitTree, and caller flags keep that change from
' coming back. Icons switch to "link" when a category has more than one parent or sits under a
' link node, and SetPcatImages recomputes this down the tree.
Imports System
Imports clsPPData.PictureProperty
Imports LibBrabeTro.clsGeneral
Imports LibBrabeTro
Imports prjFTP

Partial Public Class clsPPDataTreeview
    Inherits System.Windows.Forms.TreeView
    Implements LibBrabeTro.IFrmLang

    ''' <summary>
    ''' Helper that shares this tree's list view and dataset; the LVData and DBPP setters and
    ''' LoadData keep its copies in step with this control.
    ''' </summary>
    Public clsInsertOrUpdateItem As New clsInsertOrUpdateItem

    Private _blnFirstFocus As Boolean = True

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The setter stores the row's ID beside the row, or -1 for Nothing, so GetCategories can look
    ''' the row up again by ID after a refill detaches it.
    ''' </summary>
    Property LastLoadedParentCategory() As dsPP.ParentCategoriesRow
        Get
            Return _LastLoadedParentCategory
        End Get
        Set(ByVal value As dsPP.ParentCategoriesRow)
            _LastLoadedParentCategory = value
            If Not value Is Nothing Then
                _LastLoadedParentCategoryID = value.ID
            Else
                _LastLoadedParentCategoryID = -1
            End If
        End Set
    End Property
    ''' <summary>
    ''' Also passes the list view to clsInsertOrUpdateItem so both work on the same control.
    ''' </summary>
    Public Property LVData() As clsPictureDataListview
        Get
            Return _lvData
        End Get
        Set(ByVal value As clsPictureDataListview)
            _lvData = value
            clsInsertOrUpdateItem.LVData = _lvData
        End Set
    End Property
    Public Property Application() As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase
        Get
            Return _Application
        End Get
        Set(ByVal value As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase)
            _Application = value
        End Set
    End Property
    ''' <summary>
    ''' Assigning a different dataset rewires the insert helper, the Categories and ParentCategories
    ''' tables and the child SplitTree. Assigning the same instance again does nothing.
    ''' </summary>
    Public Property DBPP() As dsPP
        Get
            Return _DBPP
        End Get
        Set(ByVal value As dsPP)
            If Not value Is _DBPP Then
                ' The old dataset is disposed only when this control created it, as
                ' _blnDBPPCreated records; datasets handed in by callers are left alone.
                If Not _DBPP Is Nothing AndAlso _blnDBPPCreated Then
                    _DBPP.Dispose()
                    _DBPP = Nothing
                End If
                ' The flag is cleared for every new value, so a caller that builds its own dataset
                ' must set it to True after assignment, as LoadData does.
                _blnDBPPCreated = False
                _DBPP = value
                clsInsertOrUpdateItem.DBPP = _DBPP
                Categories = value.Categories
                ParentCategories = value.ParentCategories
                ' Only the child split tree is updated here; LoadData sets ParentSplitTree.DBPP
                ' itself.
                If Not SplitTree Is Nothing Then


                    SplitTree.DBPP = value

                End If
            End If
        End Set
    End Property
    Property blnUpdateExif() As Boolean
        Get
            Return _blnUpdateExif
        End Get
        Set(ByVal value As Boolean)
            _blnUpdateExif = value
        End Set
    End Property
    Property blnFirstFocus() As Boolean
        Get
            Return _blnFirstFocus
        End Get
        Set(ByVal value As Boolean)
            _blnFirstFocus = value
        End Set
    End Property

    ''' <summary>
    ''' With Reload False the tree is rebuilt from scratch from a new file or the current DBPP. With
    ''' Reload True the existing nodes stay and the method tries to reselect InitialPath. The last
    ''' two flags tell a split tree which neighbour called it, so loading spreads outward and never
    ''' returns to the caller.
    ''' </summary>
    Public Sub LoadData(ByVal lvData As clsPictureDataListview, ByVal InitialPCatID As Long, ByVal InitialPath As String, Optional ByVal FileName As String = "", Optional ByVal Reload As Boolean = False, Optional ByVal DontClearData As Boolean = False, Optional ByVal blnDontLoadSplitTree As Boolean = False, Optional ByVal blnLastLoadedChildSplittree As Boolean = False, Optional ByVal blnLastLoadedParentSplittree As Boolean = False)
        ClsGlobal.gStatus = "clsPPDataTreeview.LoadData Start"

        _lvData = lvData
        clsInsertOrUpdateItem.LVData = lvData
        Dim blnClosedDBEarly As Boolean
        Dim ParCatRow As dsPP.CategoriesRow
        Dim ParentCatRows() As dsPP.ParentCategoriesRow
        Dim ParentCatRow As dsPP.ParentCategoriesRow
        Dim drFavFolder As dsPP.FavFolderRow
        Dim drPicture As dsPP.PicturesRow

        If Not Reload Then
            If Not String.IsNullOrEmpty(FileName) Then
                ' Going through the property disposes a dataset this control created earlier, and
                ' the ownership flag is set only afterwards because the setter resets it.
                DBPP = New dsPP(FileName, Me, lvData)
                _blnDBPPCreated = True
                DBPP.FilldsPPT(True)
            ElseIf DBPP Is Nothing Then
                Throw New ApplicationException("NO Database Open!")
            End If

            ' The root reference is dropped together with the nodes so that a new root node is
            ' added further down.
            rootDataNode = Nothing
            ' Mono keeps a selected child selected when its root is cleared away.
            SelectedNode = Nothing
            Nodes.Clear()
        End If
        _initialPath = InitialPath
        _initialPCatID = InitialPCatID
        ' DontClearData lets a split tree keep rows the calling tree has just loaded into the
        ' shared dataset.
        If Not Reload AndAlso Not DontClearData Then
            DBPP.Clear()
        End If

        Try
            BeginUpdate()
            ' The connection is opened only if closed, and the flag makes the Finally block close
            ' only what this call opened; nested GetCategories calls then find it open and leave
            ' it open.
            If DBPP.ConPP.State = ConnectionState.Closed Then
                DBPP.ConPP.Open()
                blnClosedDBEarly = True
            End If

            If Not Reload Then
                DBPP.FilldsPPT(0, Nothing, Nothing, False, False, True, False, False)
                DBPP.FilldsPPTBYPictureID(-1, False, Nothing)
                ' A Pictures row with ID -1 named "root" must exist; if the fill did not bring
                ' one, it is added and written back at once.
                drPicture = DBPP.Pictures.FindByID(-1)
                If drPicture Is Nothing Then
                    drPicture = DBPP.Pictures.AddPicturesRow(-1, "root", "root", "root", "root", Now, Now, 0, 0, 0, 0)
                    DBPP.UpdateDTPictures(drPicture, Nothing, True)
                End If
                drFavFolder = DBPP.FavFolder.FindByID(-1)
                If drFavFolder Is Nothing Then
                    ' The root folder's ParentID is set to its own ID -1 after the row is added,
                    ' so constraint checking is off while the row is built and back on before it
                    ' is saved.
                    DBPP.EnforceConstraints = False
                    drFavFolder = DBPP.FavFolder.AddFavFolderRow(-1, "root", Nothing)
                    drFavFolder.ParentID = -1
                    DBPP.EnforceConstraints = True
                    DBPP.UpdateDTFavFolder(Nothing, New dsPP.FavFolderRow() {drFavFolder}, True)
                End If

                ' Category ID 0 is the tree root and is created as "ROOT" when the database lacks
                ' it.
                ParCatRow = DBPP.Categories.FindByID(0)
                If ParCatRow Is Nothing Then
                    ParCatRow = DBPP.AddCategory(0, "ROOT", Nothing)
                End If
                ' The root's first link row is used, and if it has none a link of the root to
                ' itself is added. An empty array has upper bound -1, which selects the Else
                ' branch.
                ParentCatRows = ParCatRow.GetParentCategoriesRowsByParentCatCat_Cat
                If ParentCatRows.GetUpperBound(0) > -1 Then
                    ParentCatRow = ParentCatRows(0)
                Else
                    ParentCatRow = DBPP.AddParentCategory(ParCatRow, ParCatRow, False, False, False, "", Nothing)
                End If

                ' Recorded so GetCategories can compare a category with the last loaded link and
                ' decide whether to fill from the database again.
                _LastLoadedParentCategory = ParentCatRow
                _LastLoadedParentCategoryID = ParentCatRow.ID
                If rootDataNode Is Nothing Then rootDataNode = Nodes.Add("Node0", "//")
                rootDataNode.Tag = New DataNodeProps(ParCatRow, ParCatRow, ParentCatRow)
                rootDataNode.Text = "//"
                rootDataNode.Name = "Node0"
                ' The root node's tooltip shows the connection string.
                rootDataNode.ToolTipText = DBPP.ConPP.ConnectionString
                If Not ParentCatRow.IsSlideShow Then
                    rootDataNode.ImageKey = "Cat"
                    rootDataNode.SelectedImageKey = "Cat_Sel"
                Else
                    rootDataNode.ImageKey = "SlideShow"
                    rootDataNode.SelectedImageKey = "SlideShow_Sel"
                End If
            End If
            ' On reload in search mode the root's children are cleared. If the initial path still
            ' resolves to a node, that node is only selected; otherwise the children are rebuilt
            ' by a normal or a search load.
            If Reload Then
                If _blnSelSearch Then
                    rootDataNode.Nodes.Clear()
                End If
                Dim node As TreeNode

                node = ClsGlobal.FindTreePath(Me, _initialPath)

                If Not node Is Nothing Then
                    node.EnsureVisible()
                    Me.SelectedNode = node
                ElseIf Not _blnSelSearch Then
                    GetCategories(rootDataNode, False)
                Else
                    GetCategoriesSearch(rootDataNode)
                End If
            Else
                GetCategories(rootDataNode, False)
            End If
            ' ParentSplitTree is called with blnLastLoadedParentSplittree True so it skips its own
            ' SplitTree, which is this control. SplitTree is called with
            ' blnLastLoadedChildSplittree True so it skips its ParentSplitTree. Both reuse the
            ' shared data through DontClearData True.
            If Not blnDontLoadSplitTree Then
                If Not ParentSplitTree Is Nothing Then
                    If Not blnLastLoadedChildSplittree Then
                        ParentSplitTree.DBPP = DBPP
                        ParentSplitTree.SelSearch = SelSearch
                        ParentSplitTree.LoadData(_lvData, InitialPCatID, InitialPath, "", Reload, True, blnDontLoadSplitTree, , True)
                    End If
                End If
                If Not SplitTree Is Nothing Then
                    If Not blnLastLoadedParentSplittree Then
                        SplitTree.DBPP = DBPP
                        SplitTree.SelSearch = SelSearch
                        SplitTree.LoadData(_lvData, InitialPCatID, InitialPath, "", Reload, True, blnDontLoadSplitTree, True)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors are reported, not rethrown; the Finally block still ends the update and
            ' closes a connection opened here.
            clsErrorHandling.HandleError(ex, "clsPPDataTreeview.LoadData")
        Finally
            EndUpdate()
            If blnClosedDBEarly Then DBPP.ConPP.Close()
        End Try
    End Sub

    ''' <summary>
    ''' For every link of CatRow to a parent, this finds every node that shows that parent through
    ''' any of the parent's own links, then adds or refreshes the child node under it. Subcategories
    ''' are not loaded. Nothing happens when CatRow is Nothing.
    ''' </summary>
    Public Sub AddCategory(ByVal CatRow As dsPP.CategoriesRow, Optional ByVal blnCalledByParent As Boolean = False, Optional ByVal blnCalledByChild As Boolean = False)
        If CatRow Is Nothing Then
        Else
            ' The neighbour is told who called it, so the child does not call back up and the
            ' parent does not call back down.
            If Not blnCalledByChild AndAlso Not SplitTree Is Nothing Then SplitTree.AddCategory(CatRow, True)
            If Not blnCalledByParent AndAlso Not ParentSplitTree Is Nothing Then ParentSplitTree.AddCategory(CatRow, , True)
            Dim newNode As TreeNode

            ' The outer loop walks links where CatRow is the child, and the inner loop walks the
            ' parent category's own links, whose IDs are the keys of the nodes where that parent
            ' appears.
            For Each ParentCategoryRowChild As dsPP.ParentCategoriesRow In CatRow.GetParentCategoriesRowsByParentCatCat_Cat
                For Each ParentCategoryRow As dsPP.ParentCategoriesRow In ParentCategoryRowChild.CategoriesRowByParentCatParentCat_Cat.GetParentCategoriesRowsByParentCatCat_Cat
                    For Each ParentNode As TreeNode In Me.Nodes.Find("Node" & ParentCategoryRow.ID, True)

                        ' An existing child with the same key is reused and only its icon is
                        ' refreshed, so repeated calls do not add duplicates.
                        If ParentNode.Nodes("Node" & ParentCategoryRowChild.ID) Is Nothing Then
                            newNode = ParentNode.Nodes.Add("Node" & ParentCategoryRowChild.ID, CatRow.Name)
                            newNode.Tag = New DataNodeProps(CatRow, ParentCategoryRowChild.CategoriesRowByParentCatParentCat_Cat, ParentCategoryRowChild)

                        Else
                            newNode = ParentNode.Nodes("Node" & ParentCategoryRowChild.ID)
                        End If

                        ' The link icon is used when the new node's parent already shows a link
                        ' icon or when the category has more than one parent.
                        If newNode.Parent.ImageKey.IndexOf("link") <> -1 OrElse DBPP.NumParents(CatRow, Nothing) > 1 Then
                            If Not ParentCategoryRowChild.IsSlideShow Then
                                newNode.ImageKey = "link"
                                newNode.SelectedImageKey = "link_edit"
                            Else
                                newNode.ImageKey = "link_SlideShow"
                                newNode.SelectedImageKey = "link_SlideShow_Sel"
                            End If

                        Else
                            If Not ParentCategoryRowChild.IsSlideShow Then
                                newNode.ImageKey = "Cat"
                                newNode.SelectedImageKey = "Cat_Sel"
                            Else
                                newNode.ImageKey = "SlideShow"
                                newNode.SelectedImageKey = "SlideShow_Sel"
                            End If
                        End If
                    Next
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other overload, this one also loads each new node's children and then refreshes
    ''' the icons of the category's other links. ParentCategoryRow is used only for the Nothing
    ''' check and for forwarding, and ParentParentCategoryRow is only forwarded.
    ''' </summary>
    Public Sub AddCategory(ByVal CatRow As dsPP.CategoriesRow, ByVal ParentCategoryRow As dsPP.ParentCategoriesRow, ByVal ParentParentCategoryRow As dsPP.ParentCategoriesRow, Optional ByVal blnCalledByParent As Boolean = False, Optional ByVal blnCalledByChild As Boolean = False)
        If CatRow Is Nothing OrElse ParentCategoryRow Is Nothing Then
        Else
            If Not blnCalledByChild AndAlso Not SplitTree Is Nothing Then SplitTree.AddCategory(CatRow, ParentCategoryRow, ParentParentCategoryRow, True)
            If Not blnCalledByParent AndAlso Not ParentSplitTree Is Nothing Then ParentSplitTree.AddCategory(CatRow, ParentCategoryRow, ParentParentCategoryRow, , True)
            Dim childNode As TreeNode

            For Each ParentCategoryRowChild As dsPP.ParentCategoriesRow In CatRow.GetParentCategoriesRowsByParentCatCat_Cat
                For Each ParentCategoryRow2 As dsPP.ParentCategoriesRow In ParentCategoryRowChild.CategoriesRowByParentCatParentCat_Cat.GetParentCategoriesRowsByParentCatCat_Cat
                    For Each ParentNode As TreeNode In Me.Nodes.Find("Node" & ParentCategoryRow2.ID, True)
                        If ParentNode.Nodes("Node" & ParentCategoryRowChild.ID) Is Nothing Then
                            childNode = ParentNode.Nodes.Add("Node" & ParentCategoryRowChild.ID, CatRow.Name)
                            childNode.Tag = New DataNodeProps(CatRow, ParentCategoryRowChild.CategoriesRowByParentCatParentCat_Cat, ParentCategoryRowChild)
                            If childNode.Parent.ImageKey.IndexOf("link") <> -1 OrElse DBPP.NumParents(CatRow, Nothing) > 1 Then
                                If Not ParentCategoryRowChild.IsSlideShow Then
                                    childNode.ImageKey = "link"
                                    childNode.SelectedImageKey = "link_edit"
                                Else
                                    childNode.ImageKey = "link_SlideShow"
                                    childNode.SelectedImageKey = "link_SlideShow_Sel"
                                End If
                            Else
                                If Not ParentCategoryRowChild.IsSlideShow Then
                                    childNode.ImageKey = "Cat"
                                    childNode.SelectedImageKey = "Cat_Sel"
                                Else
                                    childNode.ImageKey = "SlideShow"
                                    childNode.SelectedImageKey = "SlideShow_Sel"
                                End If
                            End If

                            ' With blnRecurse False this adds the new node's direct children and
                            ' goes deeper only along a pending initial path.
                            GetCategories(childNode, False)
                        Else
                            childNode = ParentNode.Nodes("Node" & ParentCategoryRowChild.ID)
                            If childNode.Parent.ImageKey.IndexOf("link") <> -1 OrElse DBPP.NumParents(CatRow, Nothing) > 1 Then
                                If Not ParentCategoryRowChild.IsSlideShow Then
                                    childNode.ImageKey = "link"
                                    childNode.SelectedImageKey = "link_edit"
                                Else
                                    childNode.ImageKey = "link_SlideShow"
                                    childNode.SelectedImageKey = "link_SlideShow_Sel"
                                End If
                            Else
                                If Not ParentCategoryRowChild.IsSlideShow Then
                                    childNode.ImageKey = "Cat"
                                    childNode.SelectedImageKey = "Cat_Sel"
                                Else
                                    childNode.ImageKey = "SlideShow"
                                    childNode.SelectedImageKey = "SlideShow_Sel"
                                End If
                            End If


                        End If
                    Next

                    ' The category's parent count may have changed, so nodes of its other links
                    ' are re-iconed once all nodes for this link are done.
                    SetImagesOfParentCat(ParentCategoryRowChild)
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Recomputes icons for every other link of the same category, because adding or deleting one
    ''' link changes how many parents the category has.
    ''' </summary>
    Friend Sub SetImagesOfParentCat(ByVal ParentCategoryRow As dsPP.ParentCategoriesRow, Optional ByVal blnDelete As Boolean = False)
        If Not ParentCategoryRow.CategoriesRowByParentCatCat_Cat Is Nothing Then
            For Each ParentCatRowSibling As dsPP.ParentCategoriesRow In ParentCategoryRow.CategoriesRowByParentCatCat_Cat.GetParentCategoriesRowsByParentCatCat_Cat
                If ParentCatRowSibling IsNot ParentCategoryRow Then
                    SetPcatImages(ParentCatRowSibling, ParentCategoryRow, blnDelete)
                End If


            Next
        End If

    End Sub

    ''' <summary>
    ''' Recursion depth of SetPcatImages, shared by every call; it stops descent at 20 levels so
    ''' cycles in the category graph cannot recurse forever.
    ''' </summary>
    Dim m As Integer

    ''' <summary>
    ''' First sets the icon of every node for link PCat, then repeats for each child link of PCat's
    ''' category so link icons pass down the subtree.
    ''' </summary>
    Private Sub SetPcatImages(ByVal PCat As dsPP.ParentCategoriesRow, ByVal PPCat As dsPP.ParentCategoriesRow, Optional ByVal blnDelete As Boolean = False)
        For Each ParentNode As TreeNode In Me.Nodes.Find("Node" & PCat.ID, True)

            ' The link threshold depends on blnDelete: it is 1 normally and 2 when deleting a link of
            ' this category. With 2 parents, for example, the node shows "link" normally but "Cat"
            ' when blnDelete is set. A parent already showing a link icon forces the link icon
            ' either way.
            If ParentNode.Parent.ImageKey.IndexOf("link") <> -1 OrElse DBPP.NumParents(PCat.CategoriesRowByParentCatCat_Cat, Nothing) > 1 + (If(blnDelete AndAlso PCat.CategoriesRowByParentCatCat_Cat Is PPCat.CategoriesRowByParentCatCat_Cat, -1, 0) * -1) Then
                If Not PCat.IsSlideShow Then
                    ParentNode.ImageKey = "link"
                    ParentNode.SelectedImageKey = "link_edit"
                Else
                    ParentNode.ImageKey = "link_SlideShow"
                    ParentNode.SelectedImageKey = "link_SlideShow_Sel"

                End If
            Else
                If Not PCat.IsSlideShow Then
                    ParentNode.ImageKey = "Cat"
                    ParentNode.SelectedImageKey = "Cat_Sel"

                Else

                    ParentNode.ImageKey = "SlideShow"
                    ParentNode.SelectedImageKey = "SlideShow_Sel"
                End If
            End If
        Next

        ' In these recursive calls the child's category differs from PPCat's, so the reduced
        ' deletion threshold applies only at the top level and children fall back to more than 1
        ' parent.
        For Each PCatPar As dsPP.ParentCategoriesRow In PCat.CategoriesRowByParentCatCat_Cat.GetParentCategoriesRowsByParentCatParentCat_Cat
            ' The counter is raised before the nested call and lowered after it, so it counts only
            ' the current depth.
            If m < 20 Then
                m += 1
                SetPcatImages(PCatPar, PPCat, blnDelete)
                m -= 1
            End If
        Next
    End Sub
    ''' <summary>
    ''' After mirroring the removal to the split trees, this removes each node keyed by the link's
    ''' ID whose Tag holds this exact row object (a reference check); a node's descendants go with
    ''' it.
    ''' </summary>
    Public Sub RemoveNodesOfParentCategory(ByVal ParentCategoryRow As dsPP.ParentCategoriesRow, Optional ByVal blnCalledByParent As Boolean = False, Optional ByVal blnCalledByChild As Boolean = False)
        If Not blnCalledByChild AndAlso Not SplitTree Is Nothing Then SplitTree.RemoveNodesOfParentCategory(ParentCategoryRow, True)
        If Not blnCalledByParent AndAlso Not ParentSplitTree Is Nothing Then ParentSplitTree.RemoveNodesOfParentCategory(ParentCategoryRow, , True)

        Dim foundNodes As TreeNode()

        foundNodes = Me.Nodes.Find("Node" & ParentCategoryRow.ID, True)
        Try
            BeginUpdate()
            Dim DNodeProps As DataNodeProps
            For Each nd As TreeNode In foundNodes
                DNodeProps = DirectCast(nd.Tag, DataNodeProps)
                If DNodeProps.ParentCategoryRow Is ParentCategoryRow Then nd.Remove()
            Next
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "clsPPDataTreeview.RemoveNodesOfParentCategory")
        Finally
            EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Adds a child node for each link whose parent is the node's category. It descends into a
    ''' child when blnRecurse is True or when the child lies on the pending initial path, and it
    ''' selects the node whose path matches exactly. BeginUpdate and EndUpdate run only in the
    ''' outermost call.
    ''' </summary>
    Private Sub GetCategories(ByVal ParentNode As TreeNode, ByVal blnRecurse As Boolean, Optional ByVal blnisRecursive As Boolean = False)
        ClsGlobal.gStatus = "clsPPDataTreeview.GetCategories Start"
        Dim lngTemp As Integer
        Try
            If Not blnisRecursive Then BeginUpdate()
            If ParentNode Is Nothing Then
                Throw New ApplicationException("ParentNode is nothing!")
            End If
            If ParentNode.Tag Is Nothing Then
                Throw New ApplicationException("ParentNode.Tag is nothing")
            End If
            Dim ChildNode As TreeNode
            Dim NodeTag As DataNodeProps = DirectCast(ParentNode.Tag, DataNodeProps)

            Dim drCat As dsPP.CategoriesRow = NodeTag.CategoryRow
            Dim drCatSub As dsPP.CategoriesRow
            Dim drParentCategoryToAdd As dsPP.ParentCategoriesRow = NodeTag.ParentCategoryRow

            Dim blnLatePath As Boolean
            Dim blnIsPath As Boolean
            Dim blnClosedDB As Boolean
            Try
                If DBPP.ConPP.State = ConnectionState.Closed Then
                    DBPP.ConPP.Open()
                    blnClosedDB = True
                End If
                ' A missing or detached category row, for example after the dataset was refilled,
                ' is looked up again by the IDs kept in the Tag.
                If drCat Is Nothing OrElse (Not drCat Is Nothing AndAlso drCat.RowState = DataRowState.Detached) Then
                    RefreshDNodeProps(NodeTag)
                    drCat = NodeTag.CategoryRow
                    drParentCategoryToAdd = NodeTag.ParentCategoryRow
                End If
                ' The last loaded link is looked up again by its stored ID when a refill has
                ' detached it.
                If Not LastLoadedParentCategory Is Nothing AndAlso LastLoadedParentCategory.RowState = DataRowState.Detached Then
                    _LastLoadedParentCategory = DBPP.ParentCategories.FindByID(_LastLoadedParentCategoryID)
                End If
                ' Only Unchanged category rows are expanded; a missing, added or modified row
                ' falls to the Else branch and is reported as not found.
                If Not drCat Is Nothing AndAlso drCat.RowState = DataRowState.Unchanged Then
                    ' When the node's category differs from the parent category of the last loaded
                    ' link, its children are fetched from the database, and this node's link
                    ' becomes the last loaded one.
                    If Not LastLoadedParentCategory Is Nothing AndAlso LastLoadedParentCategory.RowState = DataRowState.Unchanged AndAlso drCat.ID <> LastLoadedParentCategory.ParentCategoryID Then
                        DBPP.FilldsPPT(drCat.ID, Nothing, Nothing, False, False, False, True, False)
                        _LastLoadedParentCategory = drParentCategoryToAdd
                        _LastLoadedParentCategoryID = drParentCategoryToAdd.ID
                    End If
                    If Not ClsGlobal.gStatusProgressbar Is Nothing Then
                        ' The upper bound plus one is the number of child links, for example 3 for
                        ' indices 0 to 2 and 0 for an empty array.
                        ClsGlobal.gStatusProgressbar.Maximum = drCat.GetParentCategoriesRowsByParentCatParentCat_Cat.GetUpperBound(0) + 1
                        ClsGlobal.gStatusProgressbar.Visible = True
                        ClsGlobal.gStatusProgressbar.Value = lngTemp
                    End If
                    For Each ParentCategoryRow As dsPP.ParentCategoriesRow In drCat.GetParentCategoriesRowsByParentCatParentCat_Cat
                        drParentCategoryToAdd = ParentCategoryRow
                        drCatSub = drParentCategoryToAdd.CategoriesRowByParentCatCat_Cat

                        ClsGlobal.SetStatusLabel(ClsGlobal.GetLang("LoadingCat", "Lade Karegorie", Me) & " " & drCatSub.Name)
                        lngTemp = lngTemp + 1
                        If Not ClsGlobal.gStatusProgressbar Is Nothing Then
                            ClsGlobal.gStatusProgressbar.Maximum = drCat.GetParentCategoriesRowsByParentCatParentCat_Cat.GetUpperBound(0) + 1
                            ClsGlobal.gStatusProgressbar.Visible = True
                        End If
                        If Not ClsGlobal.gStatusProgressbar Is Nothing Then
                            ClsGlobal.gStatusProgressbar.Value = lngTemp
                        End If

                        ' A link whose category is its own parent, like the root link made in
                        ' LoadData, is skipped so the node does not contain itself and recurse
                        ' forever.
                        If drCatSub.ID <> drCat.ID Then

                            ' An existing child with the same key is reused, otherwise a new one is
                            ' added. If adding fails, the error is raised again.
                            Try
                                ChildNode = ParentNode.Nodes("Node" & drParentCategoryToAdd.ID)
                                If ChildNode Is Nothing Then ChildNode = ParentNode.Nodes.Add("Node" & drParentCategoryToAdd.ID, drCatSub.Name)
                            Catch ex As Exception
                                Dim newChildNode As TreeNode
                                newChildNode = ParentNode.Nodes("Node" & drParentCategoryToAdd.ID)
                                If Not newChildNode Is Nothing Then
                                    ChildNode = newChildNode
                                Else
                                    Throw ex
                                End If
                            End Try
                            ' The Tag is replaced even on reused nodes, so they carry the current
                            ' rows.
                            ChildNode.Tag = New DataNodeProps(drCatSub, drCat, drParentCategoryToAdd)

                            ' The parent's icon is always set before its children are processed,
                            ' so a link icon passes down the tree level by level.
                            If ChildNode.Parent.ImageKey.IndexOf("link") <> -1 OrElse DBPP.NumParents(drCatSub, Nothing) > 1 Then
                                If Not drParentCategoryToAdd.IsSlideShow Then
                                    ChildNode.ImageKey = "link"
                                    ChildNode.SelectedImageKey = "link_edit"
                                Else
                                    ChildNode.ImageKey = "link_SlideShow"
                                    ChildNode.SelectedImageKey = "link_SlideShow_Sel"
                                End If


                            Else
                                If Not drParentCategoryToAdd.IsSlideShow Then
                                    ChildNode.ImageKey = "Cat"
                                    ChildNode.SelectedImageKey = "Cat_Sel"
                                Else
                                    ChildNode.ImageKey = "SlideShow"
                                    ChildNode.SelectedImageKey = "SlideShow_Sel"

                                End If
                            End If
                            ' FullPath joins node texts from the root "//" down, and is compared
                            ' with the initial path below.
                            ChildNode.ToolTipText = ChildNode.FullPath
                            ' A child is on the path when its FullPath is a prefix of
                            ' _initialPath, that is, IndexOf returns 0.
                            If _initialPath IsNot Nothing AndAlso Not _initialPath = "" Then
                                blnIsPath = _initialPath.IndexOf(ChildNode.FullPath) = 0
                            End If
                            ' A child off the path gets no subtree of its own while blnRecurse is
                            ' False; it stays collapsed with no children loaded.
                            If Not blnLatePath AndAlso Not blnIsPath AndAlso blnRecurse = False Then
                                Continue For
                            ElseIf blnIsPath Then

                                blnLatePath = blnIsPath


                                ' On an exact match the node is shown and selected, and
                                ' _initialPath is cleared so later calls do not select it again.
                                If _initialPath IsNot Nothing AndAlso _initialPath = ChildNode.FullPath Then
                                    ChildNode.EnsureVisible()
                                    Me.SelectedNode = ChildNode
                                    _initialPath = Nothing

                                End If

                            Else
                                blnLatePath = False
                            End If
                            ' Nested calls pass blnisRecursive True so only the outermost call
                            ' handles BeginUpdate and EndUpdate. A nested call catches its own
                            ' errors, so one failing branch does not stop its siblings.
                            GetCategories(ChildNode, blnRecurse, True)
                        End If
                    Next

                    If Not ClsGlobal.gStatusProgressbar Is Nothing Then
                        ClsGlobal.gStatusProgressbar.Visible = False
                    End If
                    blnLatePath = blnIsPath
                Else
                    Throw New ApplicationException("drCat not found for Node " & ParentNode.Text)
                End If

            Catch ex As Exception
                clsErrorHandling.HandleError(ex, "clsPPDataTreeview.GetCategories")
            Finally
                ' The connection is closed only if this call opened it.
                If blnClosedDB Then DBPP.ConPP.Close()
            End Try
        Finally
            If Not blnisRecursive Then EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' The category row is looked up again by CategoryID when it is missing or detached, and only
    ''' in that case the link row is refreshed by ParentCategoryID too. FindByID gives Nothing when
    ''' the ID is no longer in the table.
    ''' </summary>
    Private Sub RefreshDNodeProps(ByRef DNodeProps As DataNodeProps)
        If DNodeProps.CategoryRow Is Nothing OrElse (Not DNodeProps.CategoryRow Is Nothing AndAlso DNodeProps.CategoryRow.RowState = DataRowState.Detached) Then
            DNodeProps.CategoryRow = DBPP.Categories.FindByID(DNodeProps.CategoryID)
            If DNodeProps.ParentCategoryRow Is Nothing OrElse (Not DNodeProps.ParentCategoryRow Is Nothing AndAlso DNodeProps.ParentCategoryRow.RowState = DataRowState.Detached) Then
                DNodeProps.ParentCategoryRow = DBPP.ParentCategories.FindByID(DNodeProps.ParentCategoryID)
            End If
        End If
    End Sub


End Class
