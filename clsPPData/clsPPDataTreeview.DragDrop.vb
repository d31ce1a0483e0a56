' Handles drops onto this tree: a tree node dragged from the tree itself, files or folders from
' the file system or the picture list view, and lists of FTP/WebDAV items. The drop is resolved to
' the category node under the cursor. A popup menu then asks for copy, move or link. ShowCopyMove
' pumps messages until a menu click handler writes the shared CopyMove field. File and FTP drops
' run inside one SQLite transaction on DBPP.ConPP, with DBPP.blnDontUpdate raised during the
' insert loop. They end with UpdateAll, Commit and AcceptChanges, or with Rollback and
' RejectChanges on failure. Two timers support the drag: one reveals the children of a hovered
' node, the other auto-scrolls.
Option Strict On
Option Explicit On

Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsErrorHandling
Imports System.Data.SQLite
Imports System.Windows.Forms
Imports PictureListView
Imports LibBrabeTro.clsFTPWebDav
Imports System.Drawing

Partial Public Class clsPPDataTreeview
    Inherits TreeView
    Implements IFrmLang


   
    ''' <summary>
    ''' Counts ticks while the same node stays both hovered and dragged over. The first tick after a
    ''' reset only moves the count from 0 to 1. Each later matching tick adds one, so the count
    ''' reaches 9 (greater than 8) on the ninth tick. At that point the first child is made visible,
    ''' which expands the node. If the node has no child, the timer keeps running and the count
    ''' keeps growing.
    ''' </summary>
    Private Sub TimerTVHover_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerTVHover.Tick
        gStatus = "clsPPDataTreeview.TimerTVHover_Tick Start"

        If mHovercount = 0 Then
            mHovercount = mHovercount + 1
        ElseIf mHovercount >= 1 Then
            ' If either node is missing or the cursor has moved to a different node, the hover is
            ' abandoned and the count starts again from zero.
            If mHoverNode IsNot Nothing AndAlso mDragOverNode IsNot Nothing Then
                If mHoverNode Is mDragOverNode Then
                    mHovercount = mHovercount + 1
                    If mHovercount > 8 Then
                        If mHoverNode.FirstNode IsNot Nothing Then
                            mHoverNode.FirstNode.EnsureVisible()
                            mHovercount = 0
                            TimerTVHover.Enabled = False
                        End If
                    End If
                Else
                    mHoverNode = Nothing
                    TimerTVHover.Enabled = False
                    mHovercount = 0
                End If
            Else
                TimerTVHover.Enabled = False
                mHoverNode = Nothing
                mHovercount = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scrolls the tree while m_iScrollDir is -1 (up) or 1 (down), using WM_VSCROLL messages. At 0
    ''' a tick does nothing.
    ''' </summary>
    Private Sub TimerTVScroll_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerTVScroll.Tick
        gStatus = "clsPPDataTreeview.TimerTVScroll_Tick Start"

        If m_iScrollDir = -1 Then
            ' Each tick moves the tree by a single line.
            clsApi.SendMessage(Me.Handle, clsApi.WM_VSCROLL, clsApi.SB_LINEUP, 1)
        ElseIf m_iScrollDir = 1 Then
            clsApi.SendMessage(Me.Handle, clsApi.WM_VSCROLL, clsApi.SB_LINEDOWN, 1)
        End If
    End Sub

    ''' <summary>
    ''' Resolves the node under the drop point, then handles the first matching payload in this
    ''' order: TreeNode, FileDrop, FTPProps list. The value stored in e.Effect is what DoDragDrop
    ''' returns to the drag source, including clsTVItemDrag below.
    ''' </summary>
    Private Sub clsTVDragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        gStatus = "clsPPDataTreeview.clsTVDragDrop StarT"

        Dim blnTransActionCreated As Boolean = False
        Dim blnCloseConnection As Boolean = False
        Dim pos As Point
        With Me
            ' e.X and e.Y are screen coordinates, but HitTest needs client coordinates.
            pos = CType(.PointToClient(New Point(e.X, e.Y)), Point)
        End With
        Dim sNode As TreeNode
        With Me
            sNode = .HitTest(pos).Node
        End With
        Dim sNodeProps As DataNodeProps
        ' Dropping on empty space gives no node. Every branch below then ends with
        ' DragDropEffects.None.
        If sNode IsNot Nothing Then
            sNodeProps = CType(sNode.Tag, DataNodeProps)
        Else
            sNodeProps = Nothing
        End If
        Dim Dtrans As SQLiteTransaction = Nothing
        Dim DatenbankStand As Boolean = False
        Dim SelPCat As dsPP.ParentCategoriesRow
        If sNodeProps IsNot Nothing Then
            SelPCat = sNodeProps.ParentCategoryRow
        Else
            SelPCat = Nothing
        End If
        ' Clears any earlier escape request so it cannot cut this drop short. Also stops
        ' auto-scrolling now that the drag is over.
        gBLNEsc = False
        m_iScrollDir = 0
        TimerTVScroll.Enabled = False
        If sNode IsNot Nothing Then
            If e.Data.GetDataPresent(GetType(TreeNode)) Then 'Add Category
                Try
                    Dim MovNode As TreeNode = CType(e.Data.GetData(GetType(TreeNode)), TreeNode)
                    Dim MovedNodeProps As DataNodeProps = CType(MovNode.Tag, DataNodeProps)
                    ' Blocks inside ShowCopyMove until a menu choice is made, the wait times out,
                    ' or the program shuts down.
                    CopyMove = ShowCopyMove(New Point(e.X, e.Y))
                    Select Case CopyMove
                        Case clsGlobal.enumCopyMove.Move, clsGlobal.enumCopyMove.Link 'Move
                            ' Move and Link both create a new parent-category entry that places
                            ' the dragged category under the target category. For Move, the old
                            ' entry is deleted later by clsTVItemDrag when it sees the Move
                            ' effect. Link leaves the old entry in place.
                            Dim NewCatOPic As dsPP.ParentCategoriesRow = Me.DBPP.AddCategory(MovedNodeProps.CategoryRow, sNodeProps.CategoryRow, If(MovedNodeProps.ParentCategoryRow.IsFolderNull, Nothing, MovedNodeProps.ParentCategoryRow.Folder), MovedNodeProps.ParentCategoryRow.AddFilesOnCheck, MovedNodeProps.ParentCategoryRow.RemoveFilesOnCheck, Nothing)
                            If CopyMove = clsGlobal.enumCopyMove.Move Then
                                e.Effect = DragDropEffects.Move
                            ElseIf CopyMove = clsGlobal.enumCopyMove.Link Then
                                e.Effect = DragDropEffects.Link
                            End If
                            ' Adds the new entry to the tree under the target node's parent
                            ' category without reloading the whole tree.
                            AddCategory(NewCatOPic.CategoriesRowByParentCatCat_Cat, NewCatOPic, sNodeProps.ParentCategoryRow, False, False)
                        Case clsGlobal.enumCopyMove.Copy 'Copy
                            ' Copy duplicates the dragged parent-category entry under the target,
                            ' so the original stays and no deletion follows.
                            InsertAndCopyPCat(sNodeProps.ParentCategoryRow, MovedNodeProps.ParentCategoryRow, True, False, False, Nothing, False)
                            e.Effect = DragDropEffects.Copy
                        ' Cancel, or None after a timeout, leaves both the database and the tree
                        ' untouched.
                        Case Else
                            e.Effect = DragDropEffects.None
                    End Select
                Catch ex As dsPP.CategoryMayNotBeAddedToItselfException
                    e.Effect = DragDropEffects.None
                    MessageBox.Show(GetLang("CategoryMayNotBeAddedToItself", "Eine Kategorie kann nicht zu sich selbst hinzugefügt werden!", Me), ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Catch ex As Exception
                    e.Effect = DragDropEffects.None
                    HandleError(ex, "clsPPDataTreeview.clsTVDragDrop")

                End Try

            ElseIf e.Data.GetDataPresent(DataFormats.FileDrop, True) Then
                Dim Files() As String
                Files = CType(e.Data.GetData(DataFormats.FileDrop, True), String())
                If Files.Length > 0 Then
                    Dim NodeName As String = sNode.Name
                    ' Linking is not offered for files, so the Link entry is hidden only while the
                    ' menu is open. The menu call blocks until a choice is made.
                    cmnuLink.Visible = False
                    CopyMove = ShowCopyMove(New Point(e.X, e.Y))
                    cmnuLink.Visible = True
                    Select Case CopyMove
                        Case clsGlobal.enumCopyMove.Copy, clsGlobal.enumCopyMove.Move
                            Me.DBPP.blnDontUpdate = True
                            ' Opens the connection only if it was closed, and remembers that it
                            ' did. The Finally block then closes only a connection this method
                            ' opened.
                            If Me.DBPP.ConPP.State = ConnectionState.Closed Then
                                Me.DBPP.ConPP.Open()
                                blnCloseConnection = True
                            End If
                            Try
                                Me.Cursor = Cursors.WaitCursor
                                ' One transaction covers every dropped path, so an uncaught
                                ' failure undoes the whole drop rather than part of it.
                                Dtrans = Me.DBPP.ConPP.BeginTransaction()
                                blnTransActionCreated = True
                                Dim blnMove As Boolean = True
                                Dim blnDoUpdate As Boolean = True
                                Dim sPath As String
                                ' Zero means the next slideshow position has not been read yet.
                                ' Example: if getNextPositionOfCat returns 5, the first file gets
                                ' 5 and the following files get 6, 7 and so on without further
                                ' queries.
                                Dim MaxDirPosition As Long
                                For Each sPath In Files
                                    ' Stops processing further paths. Paths already handled stay
                                    ' in the transaction and are still committed below.
                                    If gBLNEsc Then Exit For
                                    If DirectoryExists(sPath) Then
                                        ' Errors are caught per folder, so one failing folder is
                                        ' reported and the remaining paths still run.
                                        Try
                                            InsertFolder(sPath, SelPCat, blnDoUpdate, blnMove, True, False, "", "", clsGrafics.ThumbsFast, Dtrans)
                                            DoEvents(0)
                                        Catch ex As Exception
                                            HandleError(ex, "")
                                        End Try
                                    Else
                                        ' Looks the path up in the picture list view to find out
                                        ' whether it is already a known picture row.
                                        Dim lvItems As ListViewItem
                                        If _lvData IsNot Nothing Then
                                            lvItems = CType(_lvData, ucPictureListview).GetItems(sPath)
                                        Else
                                            lvItems = Nothing
                                        End If
                                        Dim it As clsPictureDataListview.DataLVItem = TryCast(lvItems, clsPictureDataListview.DataLVItem)
                                        Dim PicRow As dsPP.PicturesRow
                                        ' Known picture: it is only assigned to the target
                                        ' category, not imported again.
                                        If it IsNot Nothing AndAlso it.PictureRow IsNot Nothing Then
                                            PicRow = it.PictureRow
                                            ' Skipped when the item's current category is already
                                            ' the target category. An item without a category
                                            ' assignment is always added.
                                            If it.CatOPicsRow Is Nothing OrElse SelPCat.CategoriesRowByParentCatCat_Cat IsNot it.CatOPicsRow.CategoriesRow Then
                                                ' For Move, the existing assignment is removed
                                                ' through the list view's item collection inside the
                                                ' same transaction.
                                                If CopyMove = clsGlobal.enumCopyMove.Move AndAlso it.CatOPicsRow IsNot Nothing Then
                                                    If _lvData IsNot Nothing Then
                                                        _lvData.DataItems.Remove(it, Dtrans)
                                                    End If
                                                End If
                                                Dim NewPos As Long
                                                ' Categories that are not slideshows do not track
                                                ' order, so their position is 0.
                                                If SelPCat.IsSlideShow = False Then
                                                    NewPos = 0
                                                Else
                                                    If MaxDirPosition = 0 Then
                                                        MaxDirPosition = DBPP.getNextPositionOfCat(SelPCat.CategoriesRowByParentCatCat_Cat.ID, Dtrans)
                                                    Else
                                                        MaxDirPosition = MaxDirPosition + 1
                                                    End If
                                                    NewPos = MaxDirPosition
                                                End If
                                                Me.DBPP.AddPicture(PicRow, SelPCat.CategoriesRowByParentCatCat_Cat, NewPos, Dtrans)
                                            End If
                                        Else 'File
                                            If sNode IsNot Nothing Then
                                                Dim ParentCategoryRow As dsPP.ParentCategoriesRow = CType(sNode.Tag, DataNodeProps).ParentCategoryRow
                                                Dim newPosition As Long
                                                If ParentCategoryRow.IsSlideShow = False Then
                                                    newPosition = 0
                                                Else
                                                    If MaxDirPosition = 0 Then
                                                        MaxDirPosition = Me.DBPP.getNextPositionOfCat(SelPCat.CategoriesRowByParentCatCat_Cat.ID, Dtrans)
                                                    Else
                                                        MaxDirPosition = MaxDirPosition + 1
                                                    End If
                                                    newPosition = MaxDirPosition
                                                End If

                                                ' The file name is taken from the dropped path
                                                ' before sPath may be replaced by the list item's
                                                ' stored path.
                                                Dim FileName As String = System.IO.Path.GetFileName(sPath)
                                                If lvItems IsNot Nothing Then
                                                    Dim LVProps As LVItemProps = CType(lvItems.Tag, LVItemProps)
                                                    ' A path stored on the list item takes precedence
                                                    ' over the dragged path.
                                                    If LVProps IsNot Nothing AndAlso Not String.IsNullOrEmpty(LVProps.Path) Then
                                                        sPath = LVProps.Path
                                                    End If
                                                End If
                                                ' Unknown file: it is inserted as a new item under
                                                ' the target's parent category, at the position
                                                ' computed above.
                                                clsInsertOrUpdateItem.InsertOrUpdateItem(ParentCategoryRow, sPath, _
                                                True, False, False, _
                                                True, clsGrafics.ThumbsFast, _
                                                False, False, False, "", "", FileName, lvItems, Nothing, newPosition, Nothing, Dtrans)
                                            End If
                                        End If


                                    End If
                                    ' Set after every path, even one that was skipped. The flag is
                                    ' false only when the catch block below runs.
                                    DatenbankStand = True
                                Next
                                ' The flag is lowered before UpdateAll so that the final write
                                ' runs with it off.
                                Me.DBPP.blnDontUpdate = False
                                gStatus = "clsPPDataTreeview.clsTVDragDrop UpdateAll"
                                ' Order matters. UpdateAll writes the pending dataset changes
                                ' through the transaction, Commit makes them permanent, and only
                                ' then does AcceptChanges mark the rows unchanged. Accepting
                                ' earlier would stop RejectChanges from undoing the dataset after
                                ' a failed commit.
                                Me.DBPP.UpdateAll(Dtrans)
                                gStatus = "clsPPDataTreeview.clsTVDragDrop Commit"
                                Dtrans.Commit()
                                Me.DBPP.AcceptChanges()

                            Catch ex As Exception
                                ' Failures outside the per-folder catch land here. The database
                                ' and the in-memory dataset are both rolled back together.
                                DatenbankStand = False
                                Dtrans.Rollback()
                                Me.DBPP.RejectChanges()
                                HandleError(ex, "clsPPDataTreeview.clsTVDragDrop")
                            Finally
                                Me.Cursor = Cursors.Default
                                If blnTransActionCreated Then
                                    Dtrans.Dispose()
                                    Dtrans = Nothing
                                End If

                                If blnCloseConnection Then Me.DBPP.ConPP.Close()
                                Me.DBPP.blnDontUpdate = False
                            End Try
                            ' Move is reported as Copy, so the drag source is never told to delete
                            ' its originals.
                            If DatenbankStand Then
                                If CopyMove = clsGlobal.enumCopyMove.Copy Then
                                    e.Effect = DragDropEffects.Copy
                                ElseIf CopyMove = clsGlobal.enumCopyMove.Move Then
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
            ElseIf e.Data.GetDataPresent(GetType(FTPProps)) Then 'Add FTP/WebDAV Items

                Dim colftpProps As List(Of FTPProps) = CType(e.Data.GetData(GetType(FTPProps)), Global.System.Collections.Generic.List(Of FTPProps))
                ' Resetting to None makes InsertFTPWebDav show the choice menu itself.
                CopyMove = clsGlobal.enumCopyMove.None
                ' Transaction, connection and success state are passed ByRef, so the values set
                ' inside are written back to this method's locals.
                InsertFTPWebDav(colftpProps, Dtrans, blnCloseConnection, sNode, blnTransActionCreated, e, DatenbankStand)
            Else
                e.Effect = DragDropEffects.None
            End If
        Else
            e.Effect = DragDropEffects.None
        End If
        ' Removes any drop-target highlight left over from the drag.
        If _HighlightedNode IsNot Nothing Then
            _HighlightedNode.BackColor = Color.White
        End If
    End Sub

    ''' <summary>
    ''' Inserts each FTP/WebDAV item as a folder under the drop node's parent category, inside one
    ''' transaction. It follows the same open, insert, UpdateAll, commit and cleanup pattern as the
    ''' file-drop branch. Results are written back through the ByRef parameters and e.Effect.
    ''' </summary>
    Private Sub InsertFTPWebDav(ByVal colftpProps As List(Of FTPProps), ByRef Dtrans As SQLiteTransaction, ByRef ConnectionOpened As Boolean, ByVal SelNode As TreeNode, ByRef blnTransActionCreated As Boolean, ByRef e As System.Windows.Forms.DragEventArgs, ByRef CopySuccessful As Boolean)
        Dim NodeName As String = ""
        If colftpProps IsNot Nothing Then
            NodeName = SelNode.Name

            ' Link is hidden and Move disabled while the menu is open. The only real choices are
            ' Copy and Cancel, or None after a timeout. A caller that sets CopyMove beforehand
            ' skips the menu.
            If Me.CopyMove = clsGlobal.enumCopyMove.None Then

                cmnuLink.Visible = False
                cmnuMove.Enabled = False
                Me.CopyMove = ShowCopyMove(New Point(e.X, e.Y))
                cmnuLink.Visible = True
                cmnuMove.Enabled = True
            End If
            Select Case Me.CopyMove

                Case clsGlobal.enumCopyMove.Copy, clsGlobal.enumCopyMove.Move
                    Me.DBPP.blnDontUpdate = True
                    If Me.DBPP.ConPP.State = ConnectionState.Closed Then
                        Me.DBPP.ConPP.Open()
                        ConnectionOpened = True
                    End If
                    Try
                        Me.Cursor = Cursors.WaitCursor
                        Dtrans = Me.DBPP.ConPP.BeginTransaction()
                        blnTransActionCreated = True
                        ' blnDoUPdate and blnMove are fresh for each item, so any change
                        ' InsertFolder might make to them cannot carry over to the next item.
                        For Each ftp As FTPProps In colftpProps
                            Dim blnDoUPdate As Boolean = True
                            Dim blnMove As Boolean = True
                            ' After an escape request, the remaining items are skipped, but the
                            ' items already inserted are still committed.
                            If gBLNEsc = False Then
                                Try
                                    InsertFolder(ftp, CType(SelNode.Tag, DataNodeProps).ParentCategoryRow, blnDoUPdate, blnMove, True, False, "", "", clsGrafics.ThumbsFast, Dtrans)
                                    DoEvents(0)

                                Catch ex As Exception
                                    HandleError(ex, "")

                                End Try
                            End If
                        Next
                        ' Set before UpdateAll and Commit. If either of them throws, the catch
                        ' block resets it to False.
                        CopySuccessful = True
                        Me.DBPP.blnDontUpdate = False
                        Me.DBPP.UpdateAll(Dtrans)
                        Dtrans.Commit()
                        Me.DBPP.AcceptChanges()
                    Catch ex As Exception
                        CopySuccessful = False
                        Dtrans.Rollback()
                        Me.DBPP.RejectChanges()
                        HandleError(ex, "clsPPDataTreeview.InsertFTPWebDav")
                    Finally
                        Me.Cursor = Cursors.Default
                        If blnTransActionCreated Then
                            Dtrans.Dispose()
                            Dtrans = Nothing
                        End If
                        If ConnectionOpened Then Me.DBPP.ConPP.Close()
                        Me.DBPP.blnDontUpdate = False
                    End Try
                    ' As in the file-drop branch, Move is reported as Copy so the source keeps its
                    ' items.
                    If CopySuccessful Then
                        If Me.CopyMove = clsGlobal.enumCopyMove.Copy Then
                            e.Effect = DragDropEffects.Copy
                        ElseIf Me.CopyMove = clsGlobal.enumCopyMove.Move Then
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

    End Sub

    ''' <summary>
    ''' Shows the copy/move menu and waits in a DoEvents loop until a menu handler sets CopyMove to
    ''' something other than None. The loop also ends on shutdown or after 10 seconds. A timeout
    ''' returns None. A shutdown leaves through Exit Function, which returns the enum's default
    ''' value rather than CopyMove.
    ''' </summary>
    Private Function ShowCopyMove(ByVal Location As Point) As clsGlobal.enumCopyMove
        Dim enStartTime As Double = Microsoft.VisualBasic.DateAndTime.Timer
        CopyMove = clsGlobal.enumCopyMove.None
        ' Location is in screen coordinates, but Show expects a point relative to this control.
        Me.cmnuCopyMove.Show(Me, Me.PointToClient(Location))

        Do Until CopyMove <> clsGlobal.enumCopyMove.None
            DoEvents(0)
            If gShutdown Then
                Exit Function
            End If
            ' Timer counts seconds since midnight. Example: started at 100.0, the loop ends once
            ' Timer passes 110.0.
            If Microsoft.VisualBasic.DateAndTime.Timer - enStartTime > 10 Then
                Exit Do
            End If
        Loop
        Return CopyMove

    End Function

    ''' <summary>
    ''' Starts a drag carrying the pressed node and waits for the result. When the drop target
    ''' reports Move, the source category entry is deleted. Within this control, only the tree-node
    ''' branch of clsTVDragDrop reports Move; the file and FTP branches report Copy instead.
    ''' </summary>
    Private Sub clsTVItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles Me.ItemDrag
        Dim theNode As TreeNode = CType(e.Item, TreeNode)
        If theNode IsNot Nothing Then
            Dim mParentNode As TreeNode
            If theNode.Parent Is Nothing Then
                mParentNode = theNode
            Else
                mParentNode = theNode.Parent
            End If
            Dim mCategoryRow As dsPP.CategoriesRow
            Dim mDataNodeProps As DataNodeProps = CType(theNode.Tag, DataNodeProps)
            mCategoryRow = mDataNodeProps.CategoryRowParent
            ' The parent-category row is captured before the drag, because the node and its row
            ' may be removed afterwards.
            Dim ParentCategoryRow As dsPP.ParentCategoriesRow = mDataNodeProps.ParentCategoryRow
            If theNode IsNot Nothing Then
                Dim DragDropData As New DataObject(theNode)
                Dim dropEffect As DragDropEffects = _
                Me.DoDragDrop(DragDropData, _
                              DragDropEffects.Copy Or _
                              DragDropEffects.Move Or DragDropEffects.Link)
                If _HighlightedNode IsNot Nothing Then
                    _HighlightedNode.BackColor = Color.White
                End If
                ' Removes the dragged node and any other nodes showing the same parent category,
                ' then deletes the row. Nothing is passed as the transaction argument.
                If dropEffect = DragDropEffects.Move Then
                    theNode.Remove()
                    RemoveNodesOfParentCategory(ParentCategoryRow, False, False)
                    Me.DBPP.DeleteParentCat(ParentCategoryRow, Nothing, False, False)
                End If
            End If
        End If
       
    End Sub

  
    ''' <summary>
    ''' The menu handlers only set CopyMove. Any value other than None ends the wait loop in
    ''' ShowCopyMove.
    ''' </summary>
    Private Sub cmnuCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuCopy.Click
        CopyMove = clsGlobal.enumCopyMove.Copy
    End Sub

    Private Sub cmnuMove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuMove.Click
        CopyMove = clsGlobal.enumCopyMove.Move
    End Sub

    ''' <summary>
    ''' Cancel differs from None, so the wait ends at once instead of timing out. The drop handlers
    ''' then treat it as DragDropEffects.None.
    ''' </summary>
    Private Sub cmnuCopyMoveCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuCopyMoveCancel.Click
        ' <-- Benutzer hat keine Entscheidung getroffen
        CopyMove = clsGlobal.enumCopyMove.Cancel
    End Sub

End Class
