' Displays the category hierarchy held in a dsPP dataset as a TreeView, where each node is keyed
' "Node" plus a ParentCategories row ID and tagged with a DataNodeProps that ties it to its
' category rows. A category linked under several parents therefore appears as several nodes, so
' the add, remove and icon routines look up every match with Nodes.Find and update each one.
' LoadData must run first: it opens or reuses the dataset, makes sure the root rows exist, builds
' the "//" root node and fills its children through GetCategories. Trees can be chained through
' SplitTree (below) and ParentSplitTree (above), and loads, adds and removes are forwarded along
' that chain. The blnCalledByParent, blnCalledByChild and LastLoaded flags stop each call from
' being sent back to the tree that forwarded it.
Imports LibBrabeTro
Imports System.Runtime.InteropServices
Imports System.ComponentModel

Partial Public Class clsPPDataTreeview
    Inherits TreeView
    Implements IFrmLang

    ''' <summary>
    ''' Shared helper that the DBPP and LVData setters and LoadData keep pointed at the same dataset
    ''' and list view this tree uses.
    ''' </summary>
    Public clsInsertOrUpdateItem As clsInsertOrUpdateItem = New clsInsertOrUpdateItem()



    Public Property HasFocus() As Boolean
        Get
            Return _blnHasFocus
        End Get
        Set(ByVal value As Boolean)
            _blnHasFocus = value
        End Set
    End Property


    Public Property RightClickedNode() As TreeNode
        Get
            Return _RightClickedNode
        End Get
        Set(ByVal Value As TreeNode)
            _RightClickedNode = Value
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

    Public ReadOnly Property SelPCat() As dsPP.ParentCategoriesRow
        Get
            Return _SelPCat
        End Get
    End Property


    Public Property EditMenu() As System.Windows.Forms.ToolStripMenuItem
        Get
            Return _EditMenu
        End Get
        Set(ByVal Value As System.Windows.Forms.ToolStripMenuItem)
            _EditMenu = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter keeps _LastLoadedParentCategoryID in step with the row and stores -1 when the row
    ''' is Nothing. LoadData writes both backing fields directly instead of going through this
    ''' setter.
    ''' </summary>
    Public Property LastLoadedParentCategory() As dsPP.ParentCategoriesRow
        Get
            Return _LastLoadedParentCategory
        End Get
        Set(ByVal Value As dsPP.ParentCategoriesRow)
            _LastLoadedParentCategory = Value
            If Not Value Is Nothing Then
                _LastLoadedParentCategoryID = Value.ID
            Else
                _LastLoadedParentCategoryID = -1
            End If
        End Set
    End Property
    Public Property LVData() As clsPictureDataListview
        Get
            Return _lvData
        End Get
        Set(ByVal Value As clsPictureDataListview)
            _lvData = Value
            clsInsertOrUpdateItem.LVData = _lvData
        End Set
    End Property

    Public Property Application() As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase
        Get
            Return _Application
        End Get
        Set(ByVal Value As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase)
            _Application = Value
        End Set
    End Property

    ''' <summary>
    ''' Does nothing when the same instance is assigned again. The old dataset is disposed only when
    ''' _blnDBPPCreated says this control created it in LoadData, so a dataset supplied by the
    ''' caller is never disposed here. The new dataset is also passed to the helper, its two
    ''' category tables are cached and it is forwarded down to SplitTree.
    ''' </summary>
    Public Property DBPP() As dsPP
        Get
            Return _DBPP
        End Get
        Set(ByVal value As dsPP)
            If Not value Is _DBPP Then
                If Not _DBPP Is Nothing Then
                    If _blnDBPPCreated Then
                        _DBPP.Dispose()
                        _DBPP = Nothing
                    End If
                End If
                ' The flag is reset because any value assigned through this setter counts as
                ' caller-owned. LoadData sets it back to True right after assigning a dataset it
                ' built from a file.
                _blnDBPPCreated = False
                _DBPP = value
                clsInsertOrUpdateItem.DBPP = _DBPP
                Categories = value.Categories
                ParentCategories = value.ParentCategories

                If Not SplitTree Is Nothing Then
                    SplitTree.DBPP = value
                End If
            End If
        End Set
    End Property

    Public Property blnUpdateExif() As Boolean
        Get
            Return _blnUpdateExif
        End Get
        Set(ByVal Value As Boolean)
            _blnUpdateExif = Value
        End Set
    End Property

    Public Property blnFirstFocus() As Boolean
        Get
            Return _blnFirstFocus
        End Get
        Set(ByVal Value As Boolean)
            _blnFirstFocus = Value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Reload=True keeps the existing dataset and nodes and tries to reselect InitialPath. A
    ''' non-empty FileName builds a new dataset from that file. The three split flags control
    ''' whether and in which direction the load travels along the chain of linked trees.
    ''' </summary>
    Public Sub LoadData(ByVal lvData As clsPictureDataListview, ByVal InitialPCatID As Int64, ByVal InitialPath As String, Optional ByVal FileName As String = "", Optional ByVal Reload As Boolean = False, Optional ByVal DontClearData As Boolean = False, Optional ByVal blnDontLoadSplitTree As Boolean = False, Optional ByVal blnLastLoadedChildSplittree As Boolean = False, Optional ByVal blnLastLoadedParentSplittree As Boolean = False)
        ClsGlobal.gStatus = "clsPPDataTreeview.LoadData Start"
        _lvData = lvData
        clsInsertOrUpdateItem.LVData = lvData
        Dim blnConOpened As Boolean = False
        Dim CatRoot As dsPP.CategoriesRow
        Dim PCats() As dsPP.ParentCategoriesRow
        Dim PCatRoot As dsPP.ParentCategoriesRow
        Dim FavRoot As dsPP.FavFolderRow
        Dim PicRoot As dsPP.PicturesRow
        Dim FoundNode As TreeNode

        ' On a first load, a non-empty FileName replaces the dataset. With no FileName and no
        ' dataset the method throws, and because this check sits before the Try, the exception
        ' reaches the caller instead of the error handler.
        If Not Reload Then
            If Not String.IsNullOrEmpty(FileName) Then
                DBPP = New dsPP(FileName, Me, lvData)
                ' This must follow the DBPP assignment, because the setter clears the flag and the
                ' later dispose depends on it being True.
                _blnDBPPCreated = True
                DBPP.FilldsPPT(True)
            ElseIf DBPP Is Nothing Then
                Throw New ApplicationException("NO Database Open!")
            End If
            ' Both the field and the nodes are cleared so that a new root node is created further
            ' down.
            rootDataNode = Nothing
            Nodes.Clear()
        End If
        _initialPath = InitialPath
        _initialPCatID = InitialPCatID
        ' Split trees are loaded with DontClearData=True, so a linked tree does not empty the
        ' dataset this tree has just filled.
        If Not Reload AndAlso Not DontClearData Then
            DBPP.Clear()
        End If
        Try
            BeginUpdate()
            ' The connection is opened only when it is closed, and blnConOpened records that. The
            ' Finally block then closes only a connection this method opened, and the connection
            ' stays open across all the fill calls below.
            If DBPP.ConPP.State = ConnectionState.Closed Then
                DBPP.ConPP.Open()
                blnConOpened = True
            End If
            If Not Reload Then
                DBPP.FilldsPPT(0, Nothing, Nothing, False, False, True, False, False)
                DBPP.FilldsPPTBYPictureID(-1, False, Nothing)
                ' The Pictures and FavFolder tables each need a sentinel row with ID -1. A missing
                ' sentinel is created and written back straight away.
                PicRoot = DBPP.Pictures.FindByID(-1)
                If PicRoot Is Nothing Then
                    PicRoot = DBPP.Pictures.AddPicturesRow(-1, "root", "root", "root", "root", Now, Now, 0, 0, 0, 0)
                    DBPP.UpdateDTPictures(PicRoot, Nothing, True)
                End If
                FavRoot = DBPP.FavFolder.FindByID(-1)
                If FavRoot Is Nothing Then
                    ' Constraint checks are turned off while ParentID is set to -1, which is the
                    ' row's own ID. The checks are turned back on before the row is saved.
                    DBPP.EnforceConstraints = False
                    FavRoot = DBPP.FavFolder.AddFavFolderRow(-1, "root", Nothing)
                    FavRoot.ParentID = -1
                    DBPP.EnforceConstraints = True
                    DBPP.UpdateDTFavFolder(Nothing, New dsPP.FavFolderRow() {FavRoot}, True)
                End If
                ' Category ID 0 is the root. Its first parent link becomes PCatRoot; if it has
                ' none, a link from the root to itself is created.
                CatRoot = DBPP.Categories.FindByID(0)
                If CatRoot Is Nothing Then
                    CatRoot = DBPP.AddCategory(0, "ROOT", Nothing)
                End If
                PCats = CatRoot.GetParentCategoriesRowsByParentCatCat_Cat()
                If PCats.GetUpperBound(0) > -1 Then
                    PCatRoot = PCats(0)
                Else
                    PCatRoot = DBPP.AddParentCategory(CatRoot, CatRoot, False, False, False, "", Nothing)
                End If
                _LastLoadedParentCategory = PCatRoot
                _LastLoadedParentCategoryID = PCatRoot.ID
                ' The root node always has the key "Node0", and its tooltip shows the connection
                ' string.
                If rootDataNode Is Nothing Then
                    rootDataNode = Nodes.Add("Node0", "//")
                End If
                rootDataNode.Tag = New DataNodeProps(CatRoot, CatRoot, PCatRoot)
                rootDataNode.Text = "//"
                rootDataNode.Name = "Node0"
                rootDataNode.ToolTipText = DBPP.ConPP.ConnectionString
                If Not PCatRoot.IsSlideShow Then
                    rootDataNode.ImageKey = "Cat"
                    rootDataNode.SelectedImageKey = "Cat_Sel"
                Else
                    rootDataNode.ImageKey = "SlideShow"
                    rootDataNode.SelectedImageKey = "SlideShow_Sel"
                End If
            End If
            ' In search mode the root's children are cleared first. If _initialPath still resolves
            ' to a node, that node is only reselected; otherwise the children are rebuilt with the
            ' normal or the search fill.
            If Reload Then
                If _blnSelSearch Then
                    rootDataNode.Nodes.Clear()
                End If
                FoundNode = ClsGlobal.FindTreePath(Me, _initialPath)
                If Not FoundNode Is Nothing Then
                    FoundNode.EnsureVisible()
                    SelectedNode = FoundNode
                ElseIf Not _blnSelSearch Then
                    GetCategories(rootDataNode, False)
                Else
                    GetCategoriesSearch(rootDataNode)
                End If
            Else
                GetCategories(rootDataNode, False)
            End If
            ' The parent tree receives blnLastLoadedParentSplittree=True, so it does not reload
            ' this tree as its SplitTree but can keep climbing. The child tree receives
            ' blnLastLoadedChildSplittree=True, so it keeps descending. An empty FileName together
            ' with the DBPP set just before makes every tree share this dataset.
            If Not blnDontLoadSplitTree AndAlso Not ParentSplitTree Is Nothing AndAlso Not blnLastLoadedChildSplittree Then
                ParentSplitTree.DBPP = DBPP
                ParentSplitTree.SelSearch = SelSearch
                ParentSplitTree.LoadData(_lvData, InitialPCatID, InitialPath, "", Reload, True, blnDontLoadSplitTree, False, True)
            End If
            If Not blnDontLoadSplitTree AndAlso Not SplitTree Is Nothing AndAlso Not blnLastLoadedParentSplittree Then
                SplitTree.DBPP = DBPP
                SplitTree.SelSearch = SelSearch
                SplitTree.LoadData(_lvData, InitialPCatID, InitialPath, "", Reload, True, blnDontLoadSplitTree, True, False)
            End If
        Catch ex As Exception
            ' Errors are reported and not rethrown. The Finally block still ends the update batch
            ' and closes a connection this call opened.
            clsErrorHandling.HandleError(ex, "clsPPDataTreeview.LoadData")
        Finally
            EndUpdate()
            If blnConOpened Then
                DBPP.ConPP.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds or reuses a node for CatRow under every place where each of its parents appears,
    ''' without loading the children of those nodes. The call is forwarded to the linked trees
    ''' before the local nodes are touched.
    ''' </summary>
    Public Sub AddCategory(ByVal CatRow As dsPP.CategoriesRow, Optional ByVal blnCalledByParent As Boolean = False, Optional ByVal blnCalledByChild As Boolean = False)
        If Not CatRow Is Nothing Then
            If Not blnCalledByChild AndAlso Not SplitTree Is Nothing Then
                SplitTree.AddCategory(CatRow, True, False)
            End If
            If Not blnCalledByParent AndAlso Not ParentSplitTree Is Nothing Then
                ParentSplitTree.AddCategory(CatRow, False, True)
            End If
            Dim PCatRow As dsPP.ParentCategoriesRow
            Dim NewNode As TreeNode
            Dim FoundNodes() As TreeNode
            Dim PPCatRow As dsPP.ParentCategoriesRow
            Dim ParentNode As TreeNode
            For Each PCatRow In CatRow.GetParentCategoriesRowsByParentCatCat_Cat()
                ' PPCatRow goes through the parent category's own links, so Nodes.Find locates
                ' every node that shows that parent. For example, a parent linked in two places
                ' gets the new child in both places.
                For Each PPCatRow In PCatRow.CategoriesRowByParentCatParentCat_Cat.GetParentCategoriesRowsByParentCatCat_Cat()
                    FoundNodes = Nodes.Find("Node" & PPCatRow.ID, True)
                    For Each ParentNode In FoundNodes
                        ' The key check stops a second node for the same link from being added
                        ' under one parent node.
                        If ParentNode.Nodes("Node" & PCatRow.ID) Is Nothing Then
                            NewNode = ParentNode.Nodes.Add("Node" & PCatRow.ID, CatRow.Name)
                            NewNode.Tag = New DataNodeProps(CatRow, PCatRow.CategoriesRowByParentCatParentCat_Cat, PCatRow)
                        Else
                            NewNode = ParentNode.Nodes("Node" & PCatRow.ID)
                        End If
                        ' A node gets the link icon when its parent node already shows a "link"
                        ' key, so the icon carries down a whole linked subtree, or when the
                        ' category has more than one parent. For example, a category with 2
                        ' parents gets NumParents 2 > 1 and shows "link" in both places.
                        If NewNode.Parent.ImageKey.IndexOf("link") <> -1 OrElse DBPP.NumParents(CatRow, Nothing) > 1 Then
                            If Not PCatRow.IsSlideShow Then
                                NewNode.ImageKey = "link"
                                NewNode.SelectedImageKey = "link_edit"
                            Else
                                NewNode.ImageKey = "link_SlideShow"
                                NewNode.SelectedImageKey = "link_SlideShow_Sel"
                            End If
                        Else
                            If Not PCatRow.IsSlideShow Then
                                NewNode.ImageKey = "Cat"
                                NewNode.SelectedImageKey = "Cat_Sel"
                            Else
                                NewNode.ImageKey = "SlideShow"
                                NewNode.SelectedImageKey = "SlideShow_Sel"
                            End If
                        End If
                    Next
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Acts only when both CatRow and ParentCategoryRow are set. The loops themselves take their
    ''' links from CatRow, and the row arguments are only passed on to the linked trees. Unlike the
    ''' other overload, this one fills the children of each new node and refreshes the icons of the
    ''' category's other links.
    ''' </summary>
    Public Sub AddCategory(ByVal CatRow As dsPP.CategoriesRow, ByVal ParentCategoryRow As dsPP.ParentCategoriesRow, ByVal ParentParentCategoryRow As dsPP.ParentCategoriesRow, Optional ByVal blnCalledByParent As Boolean = False, Optional ByVal blnCalledByChild As Boolean = False)
        If Not CatRow Is Nothing AndAlso Not ParentCategoryRow Is Nothing Then
            If Not blnCalledByChild AndAlso Not SplitTree Is Nothing Then
                SplitTree.AddCategory(CatRow, ParentCategoryRow, ParentParentCategoryRow, True, False)
            End If
            If Not blnCalledByParent AndAlso Not ParentSplitTree Is Nothing Then
                ParentSplitTree.AddCategory(CatRow, ParentCategoryRow, ParentParentCategoryRow, False, True)
            End If
            Dim PCatRow As dsPP.ParentCategoriesRow
            Dim NewNode As TreeNode
            Dim FoundNodes() As TreeNode
            Dim PPCatRow As dsPP.ParentCategoriesRow
            Dim ParentNode As TreeNode
            For Each PCatRow In CatRow.GetParentCategoriesRowsByParentCatCat_Cat()
                For Each PPCatRow In PCatRow.CategoriesRowByParentCatParentCat_Cat.GetParentCategoriesRowsByParentCatCat_Cat()
                    FoundNodes = Nodes.Find("Node" & PPCatRow.ID, True)
                    For Each ParentNode In FoundNodes
                        If ParentNode.Nodes("Node" & PCatRow.ID) Is Nothing Then
                            NewNode = ParentNode.Nodes.Add("Node" & PCatRow.ID, CatRow.Name)
                            NewNode.Tag = New DataNodeProps(CatRow, PCatRow.CategoriesRowByParentCatParentCat_Cat, PCatRow)
                            If NewNode.Parent.ImageKey.IndexOf("link") <> -1 OrElse DBPP.NumParents(CatRow, Nothing) > 1 Then
                                If Not PCatRow.IsSlideShow Then
                                    NewNode.ImageKey = "link"
                                    NewNode.SelectedImageKey = "link_edit"
                                Else
                                    NewNode.ImageKey = "link_SlideShow"
                                    NewNode.SelectedImageKey = "link_SlideShow_Sel"
                                End If
                            Else
                                If Not PCatRow.IsSlideShow Then
                                    NewNode.ImageKey = "Cat"
                                    NewNode.SelectedImageKey = "Cat_Sel"
                                Else
                                    NewNode.ImageKey = "SlideShow"
                                    NewNode.SelectedImageKey = "SlideShow_Sel"
                                End If
                            End If
                            ' A new node is filled right away, so a category added with an
                            ' existing subtree shows that subtree.
                            GetCategories(NewNode, False)
                        Else
                            NewNode = ParentNode.Nodes("Node" & PCatRow.ID)
                            If NewNode.Parent.ImageKey.IndexOf("link") <> -1 OrElse DBPP.NumParents(CatRow, Nothing) > 1 Then
                                If Not PCatRow.IsSlideShow Then
                                    NewNode.ImageKey = "link"
                                    NewNode.SelectedImageKey = "link_edit"
                                Else
                                    NewNode.ImageKey = "link_SlideShow"
                                    NewNode.SelectedImageKey = "link_SlideShow_Sel"
                                End If
                            Else
                                If Not PCatRow.IsSlideShow Then
                                    NewNode.ImageKey = "Cat"
                                    NewNode.SelectedImageKey = "Cat_Sel"
                                Else
                                    NewNode.ImageKey = "SlideShow"
                                    NewNode.SelectedImageKey = "SlideShow_Sel"
                                End If
                            End If
                        End If
                    Next
                    ' Adding a link raises the category's parent count, so the icons of its other
                    ' occurrences are recalculated as well.
                    SetImagesOfParentCat(PCatRow, False)
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Recalculates the icons of every other link of the same category, skipping the link that was
    ''' passed in. blnDelete lets the count allow for a link that is being removed.
    ''' </summary>
    Friend Sub SetImagesOfParentCat(ByVal ParentCategoryRow As dsPP.ParentCategoriesRow, Optional ByVal blnDelete As Boolean = False)
        If Not ParentCategoryRow.CategoriesRowByParentCatCat_Cat Is Nothing Then
            Dim OtherPCat As dsPP.ParentCategoriesRow
            For Each OtherPCat In ParentCategoryRow.CategoriesRowByParentCatCat_Cat.GetParentCategoriesRowsByParentCatCat_Cat()
                If Not OtherPCat Is ParentCategoryRow Then
                    SetPcatImages(OtherPCat, ParentCategoryRow, blnDelete)
                End If
            Next
        End If
    End Sub

    Private Sub SetPcatImages(ByVal PCat As dsPP.ParentCategoriesRow, ByVal PPCat As dsPP.ParentCategoriesRow, Optional ByVal blnDelete As Boolean = False)
        ' All nodes for this link are updated before the method recurses into the child links.
        ' Each child's test reads its parent node's ImageKey, so the parent has to be updated
        ' first.
        Dim FoundNodes() As TreeNode = Nodes.Find("Node" & PCat.ID, True)
        Dim Node As TreeNode
        Dim ChildPCat As dsPP.ParentCategoriesRow
        For Each Node In FoundNodes
            ' CInt(True) is -1 in VB, so the threshold is 1 normally and 2 when blnDelete is True
            ' for the category whose link is being removed.
            ' For example, a category with 2 parent links keeps the link icon after an add but
            ' falls back to the plain icon during a delete.
            If Node.Parent.ImageKey.IndexOf("link") <> -1 OrElse DBPP.NumParents(PCat.CategoriesRowByParentCatCat_Cat, Nothing) > 1 + CInt(blnDelete AndAlso PCat.CategoriesRowByParentCatCat_Cat Is PPCat.CategoriesRowByParentCatCat_Cat) * -1 Then
                If Not PCat.IsSlideShow Then
                    Node.ImageKey = "link"
                    Node.SelectedImageKey = "link_edit"
                Else
                    Node.ImageKey = "link_SlideShow"
                    Node.SelectedImageKey = "link_SlideShow_Sel"
                End If
            Else
                If Not PCat.IsSlideShow Then
                    Node.ImageKey = "Cat"
                    Node.SelectedImageKey = "Cat_Sel"
                Else
                    Node.ImageKey = "SlideShow"
                    Node.SelectedImageKey = "SlideShow_Sel"
                End If
            End If
        Next
        ' Child links are those where this category is the parent, so a change of icon is carried
        ' down through the whole subtree.
        For Each ChildPCat In PCat.CategoriesRowByParentCatCat_Cat.GetParentCategoriesRowsByParentCatParentCat_Cat()
            SetPcatImages(ChildPCat, PPCat, blnDelete)
        Next
    End Sub

    ''' <summary>
    ''' The call is forwarded to the linked trees before the local nodes are removed. The Find
    ''' result is taken first, so removing nodes does not change the collection being looped over,
    ''' and removing a node also removes its subtree.
    ''' </summary>
    Public Sub RemoveNodesOfParentCategory(ByVal ParentCategoryRow As dsPP.ParentCategoriesRow, Optional ByVal blnCalledByParent As Boolean = False, Optional ByVal blnCalledByChild As Boolean = False)
        If Not blnCalledByChild AndAlso Not SplitTree Is Nothing Then
            SplitTree.RemoveNodesOfParentCategory(ParentCategoryRow, True, False)
        End If
        If Not blnCalledByParent AndAlso Not ParentSplitTree Is Nothing Then
            ParentSplitTree.RemoveNodesOfParentCategory(ParentCategoryRow, False, True)
        End If
        Dim FoundNodes() As TreeNode = Nodes.Find("Node" & ParentCategoryRow.ID, True)
        Dim Node As TreeNode
        Dim Props As DataNodeProps
        Try
            BeginUpdate()
            For Each Node In FoundNodes
                Props = CType(Node.Tag, DataNodeProps)
                ' Nodes that share the key are removed only when their Tag holds this exact row
                ' object, compared by reference.
                If Props.ParentCategoryRow Is ParentCategoryRow Then
                    Node.Remove()
                End If
            Next
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "clsPPDataTreeview.RemoveNodesOfParentCategory")
        Finally
            EndUpdate()
        End Try
    End Sub

End Class
