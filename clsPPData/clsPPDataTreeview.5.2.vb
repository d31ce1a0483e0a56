' Handles drag and drop on the category tree. Three kinds of drop are accepted: a tree node from
' this tree, files or folders from the file system, and FTP/WebDav items. A pop-up menu asks
' whether to copy, move or link, and ShowCopyMove waits for the answer, which the menu click
' handlers write into the shared CopyMove field. File and FTP drops run as one SQLite transaction
' with DBPP updates deferred until the end. For a node move, clsTVItemDrag removes the source link
' only after the drop reports a Move effect.
#Region "Imports"
Imports System.IO
Imports System.Data.SQLite
Imports LibBrabeTro
Imports clsPPData.clsPPDataSQL.clsPPDataDB
#End Region

Partial Public Class clsPPDataTreeview
    Inherits TreeView
    Implements IFrmLang

#Region "Copy Drag Drop"
#Region "TV Drop"
    ''' <summary>
    ''' Runs at the drop target. The effect set on e here becomes the result of DoDragDrop in
    ''' clsTVItemDrag, which is how a node move gets completed at the source.
    ''' </summary>
    Private Sub clsTVDragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop

        ' Records progress in a global status string, which other code may read to see how far the
        ' drop got.
        ClsGlobal.gStatus = "clsPPDataTreeview.clsTVDragDrop StarT"

        ' DragEventArgs carries screen coordinates, so they are turned into client coordinates
        ' before the hit test.
        Dim pt As Point = Me.PointToClient(New Point(e.X, e.Y))
        Dim DestNode As TreeNode = Me.HitTest(pt).Node
        ' Stays Nothing when the drop is over empty space; that case is rejected below before
        ' DestNodeProps is used.
        Dim DestNodeProps As DataNodeProps = If(DestNode Is Nothing, Nothing, DirectCast(DestNode.Tag, DataNodeProps))
        Dim Dtrans As SQLiteTransaction = Nothing
        Dim successful As Boolean = False
        Dim m_dsParent As dsPP.ParentCategoriesRow = If(DestNodeProps Is Nothing, Nothing, DestNodeProps.ParentCategoryRow)
        Dim ConnectionOpened As Boolean = False
        Dim blnTransActionCreated As Boolean
        ' Clears the global escape flag so an earlier cancel cannot stop this drop; the file loop
        ' checks it before each item.
        ClsGlobal.gBLNEsc = False
        ' Stops the auto-scroll that was started while dragging near the tree's edge.
        m_iScrollDir = 0
        TimerTVScroll.Enabled = False

        If DestNode Is Nothing Then
            e.Effect = DragDropEffects.None
        ElseIf e.Data.GetDataPresent(GetType(TreeNode)) Then
            Try

                Dim SourceNode As TreeNode = DirectCast(e.Data.GetData(GetType(TreeNode)), TreeNode)
                Dim SourceProps As DataNodeProps = DirectCast(SourceNode.Tag, DataNodeProps)
                ' The screen point is passed on, and ShowCopyMove converts it itself to place the
                ' menu. The call blocks until a menu item is chosen or ten seconds pass.
                CopyMove = ShowCopyMove(New Point(e.X, e.Y))

                Select Case CopyMove
                    Case ClsGlobal.enumCopyMove.Move, ClsGlobal.enumCopyMove.Link
                        ' Move and Link both create a new parent-category row that links the
                        ' source category under the destination category, keeping the source's
                        ' folder and add/remove-on-check settings. For Move, the old link is
                        ' removed later by clsTVItemDrag once it sees the Move effect. For Link,
                        ' the source stays where it was.
                        Dim NewParentCategoriesRow As dsPP.ParentCategoriesRow = DBPP.AddCategory(SourceProps.CategoryRow, _
                                                                                                  DestNodeProps.CategoryRow, _
                                                                                                  If(SourceProps.ParentCategoryRow.IsFolderNull, Nothing, SourceProps.ParentCategoryRow.Folder), _
                                                                                                  SourceProps.ParentCategoryRow.AddFilesOnCheck, _
                                                                                                  SourceProps.ParentCategoryRow.RemoveFilesOnCheck, _
                                                                                                  Nothing)

                        If CopyMove = ClsGlobal.enumCopyMove.Move Then
                            e.Effect = DragDropEffects.Move
                        ElseIf CopyMove = ClsGlobal.enumCopyMove.Link Then
                            e.Effect = DragDropEffects.Link
                        End If

                        ' Builds the tree nodes for the new link under the destination node
                        ' without re-reading the database.
                        AddCategory(NewParentCategoriesRow.CategoriesRowByParentCatCat_Cat, NewParentCategoriesRow, DestNodeProps.ParentCategoryRow, False, False)

                    Case ClsGlobal.enumCopyMove.Copy

                        ' Copy inserts a duplicate of the source parent-category structure under
                        ' the destination instead of linking the same category.
                        InsertAndCopyPCat(DestNodeProps.ParentCategoryRow, SourceProps.ParentCategoryRow, True, False, False, Nothing, False)
                        e.Effect = DragDropEffects.Copy

                    ' Cancel, and a timeout that leaves CopyMove at None, both end here, so
                    ' nothing is changed.
                    Case Else
                        e.Effect = DragDropEffects.None

                End Select
            Catch ex As dsPP.CategoryMayNotBeAddedToItselfException
                e.Effect = DragDropEffects.None
                Dim Name As String = "CategoryMayNotBeAddedToItself"
                Dim Description As String = "Eine Kategorie kann nicht zu sich selbst hinzugefügt werden!"
                MessageBox.Show(ClsGlobal.GetLang(Name, Description, Me),
                                ex.Message,
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error)
            Catch ex As Exception
                e.Effect = DragDropEffects.None
                clsErrorHandling.HandleError(ex, "clsPPDataTreeview.clsTVDragDrop")
            End Try

        ElseIf e.Data.GetDataPresent(DataFormats.FileDrop, True) Then
            ' Holds the full paths of the dropped files and folders, in the order Explorer
            ' supplied them.
            Dim filePath As String() = e.Data.GetData(DataFormats.FileDrop, True)

            If filePath.Length > 0 Then
                Dim DestNodeName As String = DestNode.Name
                ' Link has no meaning for file-system items, so that menu entry is hidden only
                ' while this menu is open.
                cmnuLink.Visible = False
                CopyMove = ShowCopyMove(New Point(e.X, e.Y))
                cmnuLink.Visible = True
                Select Case CopyMove
                    Case ClsGlobal.enumCopyMove.Copy, ClsGlobal.enumCopyMove.Move
                        ' Defers DBPP's per-change updates so that UpdateAll writes everything
                        ' once at the end of the batch.
                        DBPP.blnDontUpdate = True
                        ' ConnectionOpened remembers whether this method opened the connection, so
                        ' the Finally block closes it only in that case.
                        If DBPP.ConPP.State = ConnectionState.Closed Then
                            DBPP.ConPP.Open()
                            ConnectionOpened = True
                        End If
                        Try
                            Me.Cursor = Cursors.WaitCursor
                            ' Every dropped item shares this transaction. An exception that
                            ' escapes the loop rolls back all items, not just the one that failed.
                            Dtrans = DBPP.ConPP.BeginTransaction()
                            blnTransActionCreated = True
                            Dim blnLoadSubCategories As Boolean = True
                            Dim blnInvertaFolderName As Boolean = True
                            ' z is the running slideshow position. It is fetched from the database
                            ' once, then incremented for each later file. For example, if
                            ' getNextPositionOfCat returns 5, three files get positions 5, 6 and
                            ' 7.
                            Dim z As Long
                            Dim LVItem As System.Windows.Forms.ListViewItem

                            For Each Datei As String In filePath

                                ' Lets the user stop a long batch. Items already handled stay in
                                ' the transaction and are still committed.
                                If ClsGlobal.gBLNEsc = True Then
                                    Exit For
                                End If

                                If ClsGlobal.DirectoryExists(Datei) Then
                                    'Verzeichnis
                                    Try
                                        ' Errors in a single folder are reported, and the loop
                                        ' goes on with the next item. DoEvents keeps the UI
                                        ' responsive and lets the escape flag be set.
                                        InsertFolder(Datei, m_dsParent, blnLoadSubCategories, blnInvertaFolderName, True, False, "", "", clsGrafics.ThumbsFast, Dtrans)
                                        ClsGlobal.DoEvents(0)

                                    Catch ex As Exception
                                        clsErrorHandling.HandleError(ex, "")
                                    Finally
                                    End Try
                                Else
#Region "Datei"
                                    'Datei
                                    LVItem = If(_lvData Is Nothing, Nothing, _lvData.Items.Item(Datei))
                                    ' A dropped file counts as a known picture only if it is also
                                    ' shown in the picture list view as a DataLVItem with a
                                    ' PictureRow.
                                    Dim LVItemDataLVItem As clsPictureDataListview.DataLVItem = TryCast(LVItem, clsPictureDataListview.DataLVItem)
                                    If LVItemDataLVItem IsNot Nothing AndAlso LVItemDataLVItem.PictureRow IsNot Nothing Then
                                        Dim PictureRow As dsPP.PicturesRow = LVItemDataLVItem.PictureRow
                                        ' Skips the picture when it already belongs to the
                                        ' destination category. Otherwise the same picture would
                                        ' get a second entry there.
                                        If LVItemDataLVItem.CatOPicsRow Is Nothing OrElse m_dsParent.CategoriesRowByParentCatCat_Cat IsNot LVItemDataLVItem.CatOPicsRow.CategoriesRow Then
                                            If CopyMove = ClsGlobal.enumCopyMove.Move Then
                                                ' Only a move detaches the picture from its current
                                                ' category, and only when it has one.
                                                If LVItemDataLVItem.CatOPicsRow IsNot Nothing Then
                                                    If _lvData IsNot Nothing Then
                                                        _lvData.DataItems.Remove(LVItemDataLVItem, Dtrans)
                                                    End If
                                                End If
                                            End If
                                            Dim Pos As Long
                                            ' Ordinary categories store every picture at position
                                            ' 0; only slideshows keep a running order.
                                            If m_dsParent.IsSlideShow = False Then
                                                Pos = 0
                                            Else
                                                If z = Nothing Then
                                                    z = DBPP.getNextPositionOfCat(m_dsParent.CategoriesRowByParentCatCat_Cat.ID, Dtrans)
                                                Else
                                                    z += 1
                                                End If
                                                Pos = z
                                            End If
                                            DBPP.AddPicture(PictureRow, m_dsParent.CategoriesRowByParentCatCat_Cat, Pos, Dtrans)
                                        End If
#End Region
                                    ElseIf DestNode IsNot Nothing Then
                                        '####################
                                        'dir
                                        '####################
                                        Dim DestNodeDataParentCategoryRow As dsPP.ParentCategoriesRow = DirectCast(DestNode.Tag, DataNodeProps).ParentCategoryRow
                                        ' Sets the position for a file not yet known to the
                                        ' database, in the same way as above, sharing the counter
                                        ' z with known pictures. The slideshow flag is read from
                                        ' the node's own parent-category row.
                                        Dim Pos As Long
                                        If DestNodeDataParentCategoryRow.IsSlideShow = False Then
                                            Pos = 0
                                        Else
                                            If z = Nothing Then
                                                z = DBPP.getNextPositionOfCat(m_dsParent.CategoriesRowByParentCatCat_Cat.ID, Dtrans)
                                            Else
                                                z += 1
                                            End If
                                            Pos = z
                                        End If
                                        ' The display name is taken from the dropped path before
                                        ' that path may be replaced below.
                                        Dim Name As String = Path.GetFileName(Datei)
                                        ' If a list-view item carries a stored path, that path is
                                        ' inserted instead of the dropped one.
                                        If LVItem IsNot Nothing Then
                                            Dim lvi As LVItemProps = LVItem.Tag
                                            If lvi IsNot Nothing AndAlso Not String.IsNullOrEmpty(lvi.Path) Then
                                                Datei = lvi.Path
                                            End If
                                        End If

                                        ' Creates or updates the picture record for this file in
                                        ' the destination category at position Pos, inside the
                                        ' shared transaction.
                                        clsInsertOrUpdateItem.InsertOrUpdateItem(DestNodeDataParentCategoryRow, Datei, True, False, False, True, clsGrafics.ThumbsFast, False, False, False, "", "", Name, LVItem, Nothing, Pos, Nothing, Dtrans)

                                    End If
                                End If
                                ' Is set after every item, so the drop counts as successful once
                                ' the loop ends without an exception.
                                successful = True


                            Next
                            ' Clears the defer flag before UpdateAll writes all collected changes.
                            ' The commit comes next, and only then are the in-memory changes
                            ' accepted. On failure, the rollback and RejectChanges keep the
                            ' DataSet in line with the database.
                            DBPP.blnDontUpdate = False
                            DBPP.UpdateAll(Dtrans)
                            Dtrans.Commit()
                            DBPP.AcceptChanges()
                        Catch ex As Exception
                            successful = False
                            Dtrans.Rollback()
                            DBPP.RejectChanges()
                            clsErrorHandling.HandleError(ex, "clsPPDataTreeview.clsTVDragDrop")
                        Finally
                            Me.Cursor = Cursors.Default
                            ' The transaction may never have been created if BeginTransaction
                            ' threw, so it is disposed only when the flag is set.
                            If blnTransActionCreated = True Then
                                Dtrans.Dispose()
                                Dtrans = Nothing
                            End If
                            If ConnectionOpened = True Then
                                DBPP.ConPP.Close()
                            End If
                            DBPP.blnDontUpdate = False
                        End Try
                        ' The Effect reported back to the drag source depends only on whether the
                        ' batch committed and on the chosen action.
                        If successful = True Then

                            If CopyMove = ClsGlobal.enumCopyMove.Copy Then
                                e.Effect = DragDropEffects.Copy
                            ElseIf CopyMove = ClsGlobal.enumCopyMove.Move Then
                                e.Effect = DragDropEffects.Copy
                            Else
                                e.Effect = DragDropEffects.None
                            End If
                        Else
                            e.Effect = DragDropEffects.None
                        End If
                    Case Else
                        e.Effect = DragDropEffects.None
                End Select

            Else
                e.Effect = DragDropEffects.None
            End If
        ElseIf e.Data.GetDataPresent(GetType(clsFTPWebDav.FTPProps)) Then
            ' Receives the FTP/WebDav entries as a list even though the format is registered under
            ' the single FTPProps type.
            Dim colftpProps As List(Of clsFTPWebDav.FTPProps) = e.Data.GetData(GetType(clsFTPWebDav.FTPProps))
            ' Resets CopyMove so that InsertFTPWebDav always shows the menu.
            CopyMove = ClsGlobal.enumCopyMove.None
            InsertFTPWebDav(colftpProps, Dtrans, ConnectionOpened, DestNode, blnTransActionCreated, e, successful)
        Else
            e.Effect = DragDropEffects.None
        End If
        ' Removes the highlight that was set on a node while dragging over it.
        If _HighlightedNode IsNot Nothing Then
            _HighlightedNode.BackColor = Color.White
        End If
    End Sub

    ''' <summary>
    ''' Imports FTP/WebDav folders under the selected category. The ByRef parameters hand the
    ''' transaction state, the connection flag and the success flag back to clsTVDragDrop's
    ''' variables.
    ''' </summary>
    Private Sub InsertFTPWebDav(ByVal colftpProps As List(Of clsFTPWebDav.FTPProps),
                                ByRef Dtrans As SQLite.SQLiteTransaction,
                                ByRef ConnectionOpened As Boolean,
                                ByVal SelNode As TreeNode,
                                ByRef blnTransActionCreated As Boolean,
                                ByRef e As System.Windows.Forms.DragEventArgs,
                                ByRef CopySuccessful As Boolean)
        Dim ToDirectory As String = ""
        If colftpProps IsNot Nothing Then
            ' ToDirectory is filled from the node name but is not passed on anywhere.
            ToDirectory = SelNode.Name
            Dim blnLoadSubCategories As Boolean
            Dim blnInvertFolderName As Boolean
            ' Link and Move are unavailable for remote items, so the user can only choose Copy or
            ' Cancel. Both entries are restored once the menu closes.
            If CopyMove = ClsGlobal.enumCopyMove.None Then
                cmnuLink.Visible = False
                cmnuMove.Enabled = False
                CopyMove = ShowCopyMove(New Point(e.X, e.Y))
                cmnuLink.Visible = True
                cmnuMove.Enabled = True
            End If

            Select Case CopyMove
                Case ClsGlobal.enumCopyMove.Copy, ClsGlobal.enumCopyMove.Move
                    DBPP.blnDontUpdate = True
                    If DBPP.ConPP.State = ConnectionState.Closed Then
                        DBPP.ConPP.Open()
                        ConnectionOpened = True
                    End If

                    Try
                        Me.Cursor = Cursors.WaitCursor
                        ' As with dropped files, all items run in one transaction. A failure
                        ' inside a single item is only reported, but a failure in UpdateAll or the
                        ' commit rolls back everything.
                        Dtrans = DBPP.ConPP.BeginTransaction()
                        blnTransActionCreated = True
                        For Each ftpProp As clsFTPWebDav.FTPProps In colftpProps
                            blnLoadSubCategories = True
                            blnInvertFolderName = True
                            ' Once escape is pressed, the rest of the list is skipped without
                            ' stopping the loop, and what was done so far is still committed.
                            If ClsGlobal.gBLNEsc = False Then
                                Try
                                    InsertFolder(ftpProp, SelPCat, blnLoadSubCategories, blnInvertFolderName, True, False, "", "", clsGrafics.ThumbsFast, Dtrans)
                                    ClsGlobal.DoEvents(0)
                                    Continue For

                                Catch ex As Exception
                                    clsErrorHandling.HandleError(ex, "")
                                    Continue For
                                Finally

                                End Try
                            End If
                        Next
                        CopySuccessful = True
                        DBPP.blnDontUpdate = False
                        DBPP.UpdateAll(Dtrans)
                        Dtrans.Commit()
                        DBPP.AcceptChanges()
                    Catch ex As Exception
                        CopySuccessful = False
                        Dtrans.Rollback()
                        DBPP.RejectChanges()
                        clsErrorHandling.HandleError(ex, "clsPPDataTreeview.InsertFTPWebDav")
                    Finally
                        Me.Cursor = Cursors.Default
                        If blnTransActionCreated = True Then
                            Dtrans.Dispose()
                            Dtrans = Nothing
                        End If
                        If ConnectionOpened = True Then
                            DBPP.ConPP.Close()
                        End If
                        DBPP.blnDontUpdate = False
                    End Try

                    With e
                        If CopySuccessful = True Then
                            If CopyMove = ClsGlobal.enumCopyMove.Copy Then
                                .Effect = DragDropEffects.Copy
                            ElseIf CopyMove = ClsGlobal.enumCopyMove.Move Then
                                .Effect = DragDropEffects.Copy
                            Else
                                .Effect = DragDropEffects.None
                            End If
                        Else
                            .Effect = DragDropEffects.None
                        End If
                    End With


                Case Else
                    e.Effect = DragDropEffects.None
            End Select

            Exit Sub
        End If
        ' Reached only when no FTP list was supplied.
        e.Effect = DragDropEffects.None
    End Sub
    ''' <summary>
    ''' Shows the copy/move menu and pumps messages until a menu click handler changes CopyMove. It
    ''' gives up after ten seconds and then returns None, which callers treat as no action. On
    ''' application shutdown it returns the enum's default value at once.
    ''' </summary>
    Private Function ShowCopyMove(ByVal Location As Point) As ClsGlobal.enumCopyMove
        Dim Start As Double = DateAndTime.Timer
        CopyMove = ClsGlobal.enumCopyMove.None
        cmnuCopyMove.Show(Me, Me.PointToClient(Location))
        While CopyMove = ClsGlobal.enumCopyMove.None
            ClsGlobal.DoEvents(0)
            If ClsGlobal.gShutdown = True Then
                Return Nothing
            End If

            ' DateAndTime.Timer counts seconds since midnight, so the difference is elapsed
            ' seconds.
            Dim Zeit As Double = DateAndTime.Timer - Start
            If Zeit > 10 Then Exit While
        End While
        Return CopyMove
    End Function

#End Region

#Region "TV Drag"

    ''' <summary>
    ''' Starts a drag for a category node. It allows move, copy and link, then finishes a move on
    ''' the source side once the drop target reports Move.
    ''' </summary>
    Private Sub clsTVItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles Me.ItemDrag

        Dim SourceNode As TreeNode = e.Item
        If SourceNode Is Nothing Then Exit Sub
        Dim SelNode As TreeNode
        If SourceNode.Parent Is Nothing Then
            SelNode = SourceNode
        Else
            SelNode = SourceNode.Parent
        End If
        Dim SourceProps As DataNodeProps = DirectCast(SourceNode.Tag, DataNodeProps)
        Dim SourceCategoryRowParent As dsPP.CategoriesRow = SourceProps.CategoryRowParent
        Dim MyParentCategoriesRow As dsPP.ParentCategoriesRow = SourceProps.ParentCategoryRow
        If SourceNode IsNot Nothing Then
            ' The node itself is put into the DataObject, so a drop handler reads it back with
            ' GetData(GetType(TreeNode)).
            Dim dataobject As DataObject = New DataObject(SourceNode)
            ' Blocks until the drop ends. The returned effect is the one that clsTVDragDrop, or
            ' another target, set.
            Dim result = DoDragDrop(dataobject,
                                    DragDropEffects.Move Or DragDropEffects.Copy Or DragDropEffects.Link)
            If _HighlightedNode IsNot Nothing Then
                _HighlightedNode.BackColor = Color.White
            End If

            ' For a move, the destination already holds the new link. The old parent-category link
            ' is removed here from the tree and the database without a transaction, while the
            ' category itself keeps existing under its new parent.
            If result = DragDropEffects.Move Then
                SourceNode.Remove()
                RemoveNodesOfParentCategory(MyParentCategoriesRow, False, False)
                DBPP.DeleteParentCat(MyParentCategoriesRow, Nothing, False, False)
            End If

        End If
    End Sub
#End Region



    ''' <summary>
    ''' Each menu handler stores the choice in CopyMove, which ends the wait loop in ShowCopyMove.
    ''' </summary>
    Private Sub cmnuCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuCopy.Click
        CopyMove = ClsGlobal.enumCopyMove.Copy
    End Sub
    Private Sub cmnuMove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuMove.Click
        CopyMove = ClsGlobal.enumCopyMove.Move
    End Sub

    ''' <summary>
    ''' Cancel is a value other than None, so it ends the wait at once, and the callers then fall
    ''' through to no effect.
    ''' </summary>
    Private Sub cmnuCopyMoveCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuCopyMoveCancel.Click
        CopyMove = ClsGlobal.enumCopyMove.Cancel
    End Sub


#End Region


End Class
