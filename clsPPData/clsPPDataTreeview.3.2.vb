' Fills this TreeView with category nodes built from the typed dataset behind DBPP, and keeps node
' text, selection and the list view in step with that data. GetCategories walks the
' parent-category link rows below a node's category, reuses or adds a node keyed "Node" plus the
' link ID, picks its image, and recurses along the path in _initialPath or through the whole tree.
' GetCategoriesSearch adds a node for every link row in the table directly under one node, without
' recursion. The label-edit handler saves the new category name and updates matching nodes in
' split trees through ChangeNodeText. The select handler raises ParentCategorySelected and loads
' the list view; the shared fields _SelPCat and _SelNode hold the current choice.
#Region " Imports "
Option Strict On

Imports LibBrabeTro
#End Region

Partial Public Class clsPPDataTreeview
    Inherits TreeView
    Implements IFrmLang

#Region " Events "

#End Region

#Region " Fileds "

#End Region

#Region " Methods "
    ''' <summary>
    ''' Without blnRecurse, only nodes whose FullPath starts _initialPath are expanded further. For
    ''' example, with _initialPath "Root\A\B", node "Root\A" gives IndexOf 0 and is recursed into,
    ''' while "Root\C" gives -1 and is skipped. With blnRecurse every child is loaded down the whole
    ''' tree.
    ''' </summary>
    Private Sub GetCategories(ByVal ParentNode As TreeNode, ByVal blnRecurse As Boolean)
        Dim blnpath As Boolean
        Dim blnCheckPathSet As Boolean
        Dim blnFound As Boolean
        Dim DataProps As DataNodeProps
        Dim i As Integer

        gStatus = "clsPPDataTreeview.GetCategories Start"
        Try
            ' Redraw is suspended here and resumed by EndUpdate in the outer Finally, so each
            ' recursive call pairs its own Begin and End.
            BeginUpdate()
            Dim nNewNode As TreeNode
            ' These checks sit outside the inner Try, so they reach the caller after EndUpdate
            ' instead of going to HandleError.
            If ParentNode Is Nothing Then Throw New ApplicationException("ParentNode is nothing!")
            If ParentNode.Tag Is Nothing Then Throw New ApplicationException("ParentNode.Tag is nothing")
            DataProps = CType(ParentNode.Tag, DataNodeProps)
            Dim drParent As dsPP.CategoriesRow = DataProps.CategoryRow
            Dim drCat As dsPP.CategoriesRow
            Dim blnOwnConnection As Boolean
            Dim drParentCat As dsPP.ParentCategoriesRow = DataProps.ParentCategoryRow
            Try
                ' The connection is opened only if it is closed, and blnOwnConnection lets the
                ' Finally close only what this call opened, so recursive calls reuse the outer
                ' call's connection.
                If DBPP.ConPP.State = ConnectionState.Closed Then
                    DBPP.ConPP.Open()
                    blnOwnConnection = True
                End If

                ' After the dataset is refilled, the rows held in the Tag can be missing or
                ' detached; RefreshDNodeProps looks them up again through their stored IDs.
                If drParent Is Nothing _
                    OrElse (drParent IsNot Nothing AndAlso drParent.RowState = DataRowState.Detached) Then
                    RefreshDNodeProps(DataProps)
                    drParent = DataProps.CategoryRow
                    drParentCat = DataProps.ParentCategoryRow
                End If
                ' The cached link row is looked up again by its stored ID for the same reason.
                If _LastLoadedParentCategory IsNot Nothing AndAlso _LastLoadedParentCategory.RowState = DataRowState.Detached Then
                    _LastLoadedParentCategory = DBPP.ParentCategories.FindByID(_LastLoadedParentCategoryID)
                End If
                ' Only an unchanged parent row is loaded. A missing, added, modified or deleted
                ' row reaches the Else, whose exception goes to HandleError.
                If drParent IsNot Nothing AndAlso drParent.RowState = DataRowState.Unchanged Then
                    ' FilldsPPT is called for this category only when the remembered link belongs
                    ' to a different parent category; the current link is then remembered, so
                    ' repeated loads of the same parent don't refill. With nothing remembered, no
                    ' refill happens.
                    If Not _LastLoadedParentCategory Is Nothing AndAlso _LastLoadedParentCategory.RowState = DataRowState.Unchanged AndAlso drParent.ID <> _LastLoadedParentCategory.ParentCategoryID Then
                        DBPP.FilldsPPT(drParent.ID, Nothing, Nothing, False, Nothing, False, True, False)
                        _LastLoadedParentCategory = drParentCat
                        _LastLoadedParentCategoryID = drParentCat.ID
                    End If

                    If gStatusProgressbar IsNot Nothing Then
                        ' Maximum is the number of child link rows (upper bound plus one), and i
                        ' counts the links processed, starting at 0.
                        gStatusProgressbar.Maximum = drParent.GetParentCategoriesRowsByParentCatParentCat_Cat.GetUpperBound(0) + 1
                        gStatusProgressbar.Visible = True
                        gStatusProgressbar.Value = i
                    End If
                    For Each drParentCat In drParent.GetParentCategoriesRowsByParentCatParentCat_Cat
                        drCat = drParentCat.CategoriesRowByParentCatCat_Cat
                        SetStatusLabel(GetLang("LoadingCat", "Lade Karegorie", Me) & " " & drCat.Name)
                        i += 1
                        If gStatusProgressbar IsNot Nothing Then
                            gStatusProgressbar.Maximum = drParent.GetParentCategoriesRowsByParentCatParentCat_Cat.GetUpperBound(0) + 1
                            gStatusProgressbar.Visible = True
                        End If
                        If gStatusProgressbar IsNot Nothing Then gStatusProgressbar.Value = i

                        ' A category linked below itself is skipped, which keeps that link from
                        ' recursing forever.
                        If drCat.ID <> drParent.ID Then
                            Try
                                ' An existing node with the same key is reused, otherwise a new one is added.
                                ' If adding fails, the error is rethrown only when no such node exists.
                                nNewNode = ParentNode.Nodes("Node" & drParentCat.ID)
                                If nNewNode Is Nothing Then nNewNode = ParentNode.Nodes.Add("Node" & drParentCat.ID, drCat.Name)
                            Catch ex As Exception
                                ' Reached when Add fails; an existing node with the key is used
                                ' instead.
                                Dim tn As TreeNode = ParentNode.Nodes("Node" & drParentCat.ID)
                                If tn IsNot Nothing Then
                                    nNewNode = tn
                                Else
                                    Throw ex
                                End If
                            End Try

                            ' The rows stored in the Tag are what RefreshDNodeProps and the event
                            ' handlers read later.
                            nNewNode.Tag = New DataNodeProps(drCat, drParent, drParentCat)
                            'Images as link or not as link stored within parent category
                            If (nNewNode.Parent.ImageKey.IndexOf("link") = -1 AndAlso DBPP.NumParents(drCat, Nothing) <= 1) Then
                            Else
                                ' Link images are used when the parent node already shows a link
                                ' image or NumParents reports more than one parent. For example, a
                                ' category placed in two parents shows as a link in both places,
                                ' and the GoTo skips the plain image assignment.
                                If drParentCat.IsSlideShow = False Then
                                    nNewNode.ImageKey = "link"
                                    nNewNode.SelectedImageKey = "link_edit"
                                Else
                                    nNewNode.ImageKey = "link_SlideShow"
                                    nNewNode.SelectedImageKey = "link_SlideShow_Sel"
                                End If

                                GoTo SkipImageAssign
                            End If
                            If drParentCat.IsSlideShow = False Then
                                nNewNode.ImageKey = "Cat"
                                nNewNode.SelectedImageKey = "Cat_Sel"
                            Else
                                nNewNode.ImageKey = "SlideShow"
                                nNewNode.SelectedImageKey = "SlideShow_Sel"
                            End If
SkipImageAssign:
                            ' FullPath joins the node texts from the root with the PathSeparator,
                            ' for example "Root\A\B".
                            nNewNode.ToolTipText() = nNewNode.FullPath

                            ' With an empty _initialPath, blnpath keeps its last value.
                            If Not String.IsNullOrEmpty(_initialPath) Then
                                blnpath = _initialPath.IndexOf(nNewNode.FullPath) = 0
                            End If
                            ' blnCheckPathSet records whether the last child was on the path. When
                            ' neither flag is set and blnRecurse is False, the child keeps its
                            ' node but gets no children.
                            If blnCheckPathSet = False AndAlso blnpath = False Then
                                If Not blnRecurse Then Continue For
                            End If

                            If blnpath = True Then
                                blnCheckPathSet = blnpath
                                ' On an exact match the node is shown and selected, and clearing
                                ' _initialPath makes this selection happen once.
                                If _initialPath IsNot Nothing AndAlso _initialPath = nNewNode.FullPath Then
                                    nNewNode.EnsureVisible()
                                    Me.SelectedNode = nNewNode
                                    _initialPath = Nothing
                                End If
                            Else
                                blnCheckPathSet = False
                            End If

                            GetCategories(nNewNode, blnRecurse)
                        End If
                    Next
                    If gStatusProgressbar IsNot Nothing Then gStatusProgressbar.Visible = False
                    blnFound = blnpath
                Else
                    Throw New ApplicationException("drCat not found for Node " & ParentNode.Text)
                End If
            Catch ex As Exception
                ' Errors from the loop are reported here and not passed up, so a failing child
                ' stops the load of its siblings but not of the outer levels.
                clsErrorHandling.HandleError(ex, "clsPPDataTreeview.GetCategories")
            Finally
                ' Runs before the outer Finally, so the connection is closed before EndUpdate.
                If blnOwnConnection Then DBPP.ConPP.Close()
            End Try

        Finally
            EndUpdate()
        End Try
    End Sub
    ''' <summary>
    ''' Rows are looked up again only when CategoryRow is missing or detached. ParentCategoryRow is
    ''' refreshed only inside that branch, so a detached link row beside a valid category row is
    ''' kept. FindByID returns Nothing for an ID that is gone.
    ''' </summary>
    Private Sub RefreshDNodeProps(ByRef DNodeProps As clsPPDataTreeview.DataNodeProps)
        If DNodeProps.CategoryRow Is Nothing _
                                OrElse (DNodeProps.CategoryRow IsNot Nothing AndAlso DNodeProps.CategoryRow.RowState = DataRowState.Detached) _
                                Then
            DNodeProps.CategoryRow = DBPP.Categories.FindByID(DNodeProps.CategoryID)
            If DNodeProps.ParentCategoryRow Is Nothing _
                OrElse (DNodeProps.ParentCategoryRow IsNot Nothing AndAlso DNodeProps.ParentCategoryRow.RowState = DataRowState.Detached) _
                Then DNodeProps.ParentCategoryRow = DBPP.ParentCategories.FindByID(DNodeProps.ParentCategoryID)
        End If
    End Sub
    ''' <summary>
    ''' Puts every link row of the ParentCategories table directly under ParentNode as a flat list:
    ''' no recursion, no self-link check and no path handling. The row read from the Tag is
    ''' overwritten by the loop variable.
    ''' </summary>
    Private Sub GetCategoriesSearch(ByVal ParentNode As TreeNode)
        Dim blnCheckPath As Boolean
        Dim i As Integer

        gStatus = "clsPPDataTreeview.GetCategories Start"
        If ParentNode Is Nothing Then Throw New ApplicationException("ParentNode is nothing!")
        If ParentNode.Tag Is Nothing Then Throw New ApplicationException("ParentNode.Tag is nothing")
        Dim blnFound As Boolean
        Dim nNewNode As TreeNode
        Dim drParentCat As dsPP.ParentCategoriesRow = CType(ParentNode.Tag, DataNodeProps).ParentCategoryRow
        Dim drCat As dsPP.CategoriesRow

        If gStatusProgressbar IsNot Nothing Then
            ' Maximum here is the total number of link rows in the table.
            gStatusProgressbar.Maximum = DBPP.ParentCategories.Rows.Count
            gStatusProgressbar.Visible = True
            gStatusProgressbar.Value = i
        End If
        For Each drParentCat In DBPP.ParentCategories.Rows
            drCat = drParentCat.CategoriesRowByParentCatCat_Cat
            SetStatusLabel(GetLang("LoadingCat", "Lade Karegorie", Me) & " " & drCat.Name)
            i += 1
            If gStatusProgressbar IsNot Nothing Then
                gStatusProgressbar.Maximum = DBPP.ParentCategories.Rows.Count
                gStatusProgressbar.Visible = True
            End If
            If gStatusProgressbar IsNot Nothing Then gStatusProgressbar.Value = i

            ' Nodes are reused by their "Node" plus link ID key, so a second run does not
            ' duplicate them.
            Dim tn As TreeNode = ParentNode.Nodes("Node" & drParentCat.ID)
            If tn IsNot Nothing Then
                nNewNode = tn
            Else
                nNewNode = ParentNode.Nodes.Add("Node" & drParentCat.ID, drCat.Name)
            End If

                ' The Tag takes its parent category from the link row's own relation, not from
                ' ParentNode, because the list is flat.
                nNewNode.Tag = New DataNodeProps(drCat, drParentCat.CategoriesRowByParentCatParentCat_Cat, drParentCat)
                'Images as link or not as link stored within parent category
                If (nNewNode.Parent.ImageKey.IndexOf("link") = -1 AndAlso DBPP.NumParents(drCat, Nothing) <= 1) Then
                Else
                    If drParentCat.IsSlideShow = False Then
                        nNewNode.ImageKey = "link"
                        nNewNode.SelectedImageKey = "link_edit"
                    Else
                        nNewNode.ImageKey = "link_SlideShow"
                        nNewNode.SelectedImageKey = "link_SlideShow_Sel"
                    End If

                    ' Continue For keeps the plain image from replacing the link image, as the
                    ' GoTo does in GetCategories.
                    Continue For
                End If
                If drParentCat.IsSlideShow = False Then
                    nNewNode.ImageKey = "Cat"
                    nNewNode.SelectedImageKey = "Cat_Sel"
                Else
                    nNewNode.ImageKey = "SlideShow"
                    nNewNode.SelectedImageKey = "SlideShow_Sel"
                End If

            Next
            If gStatusProgressbar IsNot Nothing Then gStatusProgressbar.Visible = False
            blnFound = blnCheckPath
    End Sub

    ''' <summary>
    ''' An empty label, as when editing is cancelled or the text is cleared, cancels the edit. The
    ''' root node and nodes without DataNodeProps can't be renamed. _SelPCat and _SelNode are set to
    ''' the edited node before saving.
    ''' </summary>
    Private Sub clsPPDataTreeview_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles Me.AfterLabelEdit
        Dim n As TreeNode = e.Node
        If n IsNot Nothing Then

            If n IsNot rootDataNode AndAlso TypeOf n.Tag Is DataNodeProps Then
                Dim dr As dsPP.CategoriesRow = CType(n.Tag, DataNodeProps).CategoryRow
                _SelPCat = CType(n.Tag, DataNodeProps).ParentCategoryRow
                _SelNode = n
                If String.IsNullOrEmpty(e.Label) Then
                    e.CancelEdit = True
                Else
                    Try
                        dr.Name = e.Label
                        DBPP.UpdateDTCat(dr, True, Nothing)
                        ' A node with a link image stands for a category under several parents, so
                        ' the nodes of every link row of that category get the new text. Otherwise
                        ' only the nodes of the selected link are updated.
                        If n.ImageKey.IndexOf("link", StringComparison.CurrentCultureIgnoreCase) <> -1 Then
                            Dim drPCat As dsPP.ParentCategoriesRow
                            For Each drPCat In dr.GetParentCategoriesRowsByParentCatCat_Cat()
                                ChangeNodeText(Me, n, drPCat, e.Label, False, False)
                            Next

                        Else
                            ChangeNodeText(Me, n, _SelPCat, e.Label, False, False)
                        End If
                        Try
                            ' The folder is renamed only if it exists and the user confirms. The
                            ' new path keeps the parent directory and uses the label as its last
                            ' part, for example "...\Old" with label "New" gives "...\New".
                            If DirectoryExists(_SelPCat.Folder) Then

                                If MessageBox.Show(GetLang("RenameDirectory", "Möchten sie das Verzeichnis auf der Festplatte auch ändern?", Me), "Directory",
                                                   MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) _
                                = Windows.Forms.DialogResult.Yes Then
                                    Rename(_SelPCat.Folder, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(_SelPCat.Folder), e.Label))
                                    ' Runs after the disk rename and gets the same old folder
                                    ' string, so the database paths move from old to new. The list
                                    ' view is then reloaded to show the new paths.
                                    DBPP.ChangeFolderInDatabase(_SelPCat.Folder, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(_SelPCat.Folder), e.Label), Nothing)
                                    _lvData.LoadCategory(_SelPCat, False, 2)
                                End If
                            End If
                        Catch ex As Exception
                            ' Folder errors are only shown, and the edit stays because the name is
                            ' already saved. The outer Catch cancels the edit when saving the name
                            ' fails.
                            MsgBox(ex.Message)
                        End Try
                    Catch ex As Exception
                        MsgBox(ex.Message)
                        e.CancelEdit = True
                    End Try

                End If
            Else
                e.CancelEdit = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Find with searchAllChildren True returns matching nodes at any depth. n is skipped because
    ''' the edit sets its own text. The flags stop the walk from turning back: going to SplitTree
    ''' passes blnChildTree True, so that tree doesn't climb back to its ParentSplitTree, and going
    ''' up passes blnParentTree True, so the parent doesn't go down again.
    ''' </summary>
    Private Sub ChangeNodeText(ByVal tvData As clsPPDataTreeview, ByVal n As TreeNode, ByVal PCat As dsPP.ParentCategoriesRow,
                               ByVal label As String, ByVal blnParentTree As Boolean,
                                ByVal blnChildTree As Boolean)
        Dim tnOtherNode As TreeNode
        For Each tnOtherNode In tvData.Nodes.Find("Node" & PCat.ID, True)
            If tnOtherNode IsNot n Then
                tnOtherNode.Text = label
            End If
        Next
        If blnParentTree = False _
        AndAlso tvData.SplitTree IsNot Nothing _
        Then
            ChangeNodeText(tvData.SplitTree, n, PCat, label, False, True)
        End If
        If blnChildTree = False _
        AndAlso tvData.ParentSplitTree IsNot Nothing _
        Then
            ChangeNodeText(tvData.ParentSplitTree, n, PCat, label, True, False)
        End If
    End Sub

    ''' <summary>
    ''' Resets the focus flags and stops TimerGotFocus on every selection attempt. The rest runs
    ''' only for a node other than _SelNode that carries DataNodeProps.
    ''' </summary>
    Private Sub clsPPDataTreeview_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles Me.BeforeSelect
        gStatus = "clsPPDataTreeview.clsPPDataTreeview_BeforeSelect Start"
        Dim n As TreeNode = e.Node
        _blnLostFocus = False
        _blnFirstFocus = False
        TimerGotFocus.Stop()
        If n IsNot Nothing _
        AndAlso n IsNot _SelNode _
        AndAlso TypeOf n.Tag Is DataNodeProps _
        Then
            gStatus = "clsPPDataTreeview.clsPPDataTreeview_BeforeSelect Getting RowCat"
            Dim drCat As dsPP.CategoriesRow
            Dim drPCat As dsPP.ParentCategoriesRow
            Dim DNodeProps As DataNodeProps = CType(n.Tag, DataNodeProps)
            RefreshDNodeProps(DNodeProps)
            drCat = DNodeProps.CategoryRow
            drPCat = DNodeProps.ParentCategoryRow
            ' When a row is detached or deleted, the handler returns without cancelling, so the
            ' node is selected but no event is raised and the list view is not loaded.
            If drCat IsNot Nothing Then
                If drCat.RowState = DataRowState.Detached Then
                    Return
                ElseIf drCat.RowState = DataRowState.Deleted Then
                    Return
                ElseIf drPCat.RowState = DataRowState.Deleted Then
                    Return
                ElseIf drPCat.RowState = DataRowState.Detached Then
                    Return
                End If

                ' Also fires when the link is unchanged but the list view shows another one. The
                ' previous values are kept so that a handler setting Cancel restores both fields
                ' and stops the tree selection.
                If drPCat IsNot _SelPCat OrElse (
                _lvData IsNot Nothing AndAlso drPCat IsNot _lvData.ParentCategory) Then
                    Dim prevPCat As dsPP.ParentCategoriesRow = _SelPCat
                    Dim prevNode As TreeNode = _SelNode
                    _SelPCat = drPCat
                    _SelNode = n
                    Dim pArgs As New ParentCategorySelectEventArgs(drPCat)
                    RaiseEvent ParentCategorySelected(sender, pArgs)
                    If pArgs.Cancel Then
                        _SelPCat = prevPCat
                        _SelNode = prevNode
                        e.Cancel = True
                    Else
                        ' _blnSelSearch is passed to LoadCategory so the list view loads the
                        ' category for the current search state.
                        If _lvData IsNot Nothing Then _lvData.LoadCategory(drPCat, _blnSelSearch, 2)
                    End If

                End If
            End If
        End If
    End Sub
#End Region


End Class
