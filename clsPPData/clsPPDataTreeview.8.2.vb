' Context-menu and keyboard handlers for a tree of picture categories: they toggle per-category
' flags, number slideshow pictures, choose a category's disk folder and copy, cut or paste
' category nodes. Each handler reads the selected node, whose Tag holds a DataNodeProps, or the
' selected parent-category row _SelPCat. It changes that ParentCategoriesRow and saves it at once
' through DBPP.UpdateDTParentCat. The picture list view _lvData is re-sorted or reloaded
' afterwards so it shows the new state. Copy and cut record the source node in the globals
' gcopiedNode or gcutNode, which a later paste reads back. gStatus is overwritten before each
' step, so after a failure it names the last step reached.
Imports System.Data.SQLite
Imports PictureListView.ImageProperty
Imports System.ComponentModel
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsErrorHandling
Imports PictureListView
Imports LibBrabeTro.dsGlobal
Imports LibBrabeTro.clsLogFiles
Imports System.IO

Partial Public Class clsPPDataTreeview
    Inherits TreeView
    Implements LibBrabeTro.IFrmLang

#Region " Properties "
    ''' <summary>
    ''' Picture list view whose DataItems give the on-screen order used when numbering the category
    ''' currently displayed.
    ''' </summary>
    Public Property LVData() As clsPictureDataListview
    ''' <summary>
    ''' Dataset that supplies the SQLite connection ConPP and the update, delete and folder-change
    ''' methods called by these handlers.
    ''' </summary>
    Public Property DBPP() As dsPP
#End Region

#Region " private ContextMenu Sub "
    Private Sub cmnuSlideShow_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmnuSlideShow.Click
        Const cSFunction As String = "clsPPDataTreeview.cmnuSlideShow_Click"
        Dim bLoaded As Boolean
        gStatus = cSFunction & " Start"
        Dim blnIsSlideShow As Boolean = True
        ' Xor with True inverts the check, so a False check becomes True and a True check becomes
        ' False.
        cmnuSlideShow.Checked = cmnuSlideShow.Checked Xor blnIsSlideShow
        ' The toggled flag is written into the row before the Try, so a rollback below leaves this
        ' in-memory value and the menu check as they are.
        _SelPCat.IsSlideShow = cmnuSlideShow.Checked
        Dim lTrans As SQLiteTransaction = Nothing
        Try
            ' The connection is opened only if it was closed, and bLoaded records that, so Finally
            ' closes only a connection this method opened.
            If DBPP.ConPP.State = ConnectionState.Closed Then
                DBPP.ConPP.Open()
                bLoaded = True
            End If
            ' The parent-category row and the position updates further down share one transaction,
            ' so they commit or roll back together.
            lTrans = DBPP.ConPP.BeginTransaction : DBPP.UpdateDTParentCat(lTrans, New dsPP.ParentCategoriesRow() {_SelPCat})
            If cmnuSlideShow.Checked Then
                ' A link icon is used when the parent node shows a link icon or the category has
                ' more than one parent; otherwise the plain slideshow icon is used.
                If _SelNode.Parent.ImageKey = "link" OrElse _SelNode.Parent.ImageKey = "link_edit" OrElse DBPP.NumParents(_SelPCat.CategoriesRowByParentCatCat_Cat) > 1 Then
                    _SelNode.ImageKey = "link_SlideShow" : _SelNode.SelectedImageKey = "link_SlideShow_Sel"
                Else
                    _SelNode.ImageKey = "SlideShow" : _SelNode.SelectedImageKey = "SlideShow_Sel"
                End If

                ' Slideshow positions are numbered from 1.
                Dim lpos As Integer = 1
                ' When the list view already shows this category, every displayed item is
                ' renumbered in display order. Otherwise only rows whose position is null or 0 get
                ' numbers, counting from 1. For example, rows with positions 3, null and 0 become
                ' 3, 1 and 2.
                If _lvData.Category Is _SelPCat.CategoriesRowByParentCatCat_Cat Then
                    gStatus = cSFunction & " Enumerating DataItems"
                    For Each lDataItem As clsPictureDataListview.DataLVItem In LVData.DataItems
                        lDataItem.CatOPicsRow.Position = lpos
                        lpos += 1
                    Next
                Else
                    gStatus = cSFunction & " Enumberating CatOPicsRows"
                    'hier muss der Cat geladen werden und nicht die Pic, wie in LoadCategory
                    For Each lCatOPicsDrv As dsPP.CategoriesOfPicturesRow In _
                    _SelPCat.CategoriesRowByParentCatCat_Cat.GetCategoriesOfPicturesRows
                        If lCatOPicsDrv.IsPositionNull OrElse lCatOPicsDrv.Position = 0L Then
                            lCatOPicsDrv.Position = lpos
                            lpos += 1
                        End If
                    Next
                End If
                gStatus = cSFunction & " UpdateDTCatOPics"
                ' Writes the changed picture-to-category rows inside the same transaction as the
                ' category row.
                DBPP.UpdateDTCatOPics(lTrans)
                gStatus = cSFunction & " Sort"
                ' The list is re-sorted by its last sort column. The second argument is False here
                ' and True when the slideshow is turned off.
                If _lvData IsNot Nothing Then _lvData.Sort(LVData.LastSortColumn, False)
            Else
                ' The same link test as above chooses the normal category icons when the slideshow
                ' is switched off.
                If _SelNode.Parent.ImageKey = "link" OrElse _SelNode.Parent.ImageKey = "link_edit" OrElse DBPP.NumParents(_SelPCat.CategoriesRowByParentCatCat_Cat) > 1 Then
                    _SelNode.ImageKey = "link" : _SelNode.SelectedImageKey = "link_edit"
                Else
                    _SelNode.ImageKey = "Cat" : _SelNode.SelectedImageKey = "Cat_Sel"
                End If

                gStatus = cSFunction & " Sort2"
                If _lvData IsNot Nothing Then _lvData.Sort(LVData.LastSortColumn, True)
            End If
            gStatus = cSFunction & " Commit"
            ' The commit runs only after every update above has succeeded.
            lTrans.Commit()
        Catch X As Exception
            ' Any failure rolls back both the category flag and the positions in the database
            ' before the error is reported.
            If lTrans IsNot Nothing Then lTrans.Rollback()
            HandleError(X, cSFunction)
        Finally
            If bLoaded Then DBPP.ConPP.Close()
            ' The transaction is disposed after the connection is closed, whether it was committed
            ' or rolled back.
            If lTrans IsNot Nothing Then lTrans.Dispose() : lTrans = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Sets up the menu each time it opens. Update items start visible but disabled and are enabled
    ''' only when the selected category can be refreshed from disk.
    ''' </summary>
    Private Sub CMnuPPData_Opening(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMnuPPData.Opening
        Const cSFunction As String = "clsPPDataTreeview.CMnuPPData_Opening"
        gStatus = cSFunction & " Start"
        Try
            If _EditMenu IsNot Nothing Then
                ' If another context menu was active, its items are passed to InitCMenu together
                ' with the edit menu's drop-down items before this menu becomes the active one.
                If SelectedContextMenu IsNot Nothing Then InitCMenu(_EditMenu.DropDownItems, SelectedContextMenu.Items)
                SelectedContextMenu = CMnuPPData
            End If
            gStatus = cSFunction & "Disable Update Menus"
            cmnuUpdate.Visible = True
            cmnuUpdate.Enabled = False
            cmnuAddPicturesOnCheck.Enabled = False
            cmnuAddPicturesOnCheck.Visible = True
            cmnuRemovePicturesOnCheck.Enabled = False
            cmnuRemovePicturesOnCheck.Visible = True

            cmnuUpdatePicturesOnCheck.Enabled = False
            cmnuUpdatePicturesOnCheck.Visible = True
            cmnuOpenFolderOnDisk.Enabled = False
            If _SelNode IsNot Nothing Then
                Dim lSelNodeProps As DataNodeProps = CType(_SelNode.Tag, DataNodeProps)
                ' Deleted and detached rows are skipped, so folder actions are offered only for
                ' live rows.
                If lSelNodeProps.ParentCategoryRow.RowState = DataRowState.Unchanged OrElse lSelNodeProps.ParentCategoryRow.RowState = DataRowState.Modified _
                OrElse lSelNodeProps.ParentCategoryRow.RowState = DataRowState.Added Then
                    ' Folder actions need a non-null, non-empty folder that exists on disk. If the
                    ' folder is missing, every update item stays disabled.
                    If Not lSelNodeProps.ParentCategoryRow.IsFolderNull AndAlso Not String.IsNullOrEmpty(lSelNodeProps.ParentCategoryRow.Folder) AndAlso DirectoryExists(lSelNodeProps.ParentCategoryRow.Folder) Then
                        gStatus = cSFunction & "Enable Update Menus"
                        cmnuUpdatePicturesOnCheck.Checked = lSelNodeProps.ParentCategoryRow.UpdateFilesOnCheck
                        cmnuUpdatePicturesOnCheck.Enabled = True
                        cmnuAddPicturesOnCheck.Enabled = True
                        cmnuAddPicturesOnCheck.Checked = lSelNodeProps.ParentCategoryRow.AddFilesOnCheck
                        cmnuRemovePicturesOnCheck.Enabled = True
                        cmnuRemovePicturesOnCheck.Checked = lSelNodeProps.ParentCategoryRow.RemoveFilesOnCheck
                        ' Update is enabled only when adding or removing files on check is
                        ' switched on; the update-files flag alone does not enable it.
                        If lSelNodeProps.ParentCategoryRow.AddFilesOnCheck OrElse lSelNodeProps.ParentCategoryRow.RemoveFilesOnCheck Then cmnuUpdate.Enabled = True
                        cmnuOpenFolderOnDisk.Enabled = True
                    End If
                End If
                gStatus = cSFunction & " Disable Paste Menus"
                cmnuPaste.Enabled = False
                cmnuPasteLink.Enabled = False
                gStatus = cSFunction & " Enable/disable Paste Menus"
                ' Paste accepts a tree node, a file drop list or a collection of list-view items.
                ' Paste-link accepts only a tree node.
                If Clipboard.GetDataObject IsNot Nothing Then
                    If Clipboard.GetDataObject.GetDataPresent(GetType(TreeNode)) _
                    OrElse Clipboard.ContainsFileDropList _
                    OrElse Clipboard.GetDataObject.GetDataPresent(GetType(clsPictureDataListview.clsColDataLVItems)) Then
                        gStatus = cSFunction & " Enable Paste Menus"
                        cmnuPaste.Enabled = True
                        gStatus = cSFunction & " Enable PasteLink Menu"
                        If Clipboard.GetDataObject.GetDataPresent(GetType(TreeNode)) Then
                            gStatus = cSFunction & " Enable PasteLink Menu set enabled"
                            cmnuPasteLink.Enabled = True
                        End If
                    End If
                End If
            End If
            gStatus = cSFunction & " enable/disable SlideShow"
            ' The slideshow items are refreshed only for an unchanged row, so a row with pending
            ' edits keeps the state the menu had before. The remove-numbers item is visible in
            ' both branches.
            If _SelPCat IsNot Nothing AndAlso _SelPCat.RowState = DataRowState.Unchanged Then
                If _SelPCat.IsSlideShow Then
                    gStatus = cSFunction & " enable SlideShow"
                    cmnuSlideShow.Checked = True
                    cmnuSlideShowNumber.Visible = True
                    cmnuRemoveNumbers.Visible = True
                Else
                    gStatus = cSFunction & " Disable SlideShow"

                    cmnuSlideShow.Checked = False
                    cmnuSlideShowNumber.Visible = False
                    cmnuRemoveNumbers.Visible = True
                End If
            End If
        Catch X As Exception
            HandleError(X, cSFunction)
        End Try

    End Sub

    ''' <summary>
    ''' Cancel does nothing. No renames only the display text and PictureRow.Name. Yes also renames
    ''' the file on disk.
    ''' </summary>
    Private Sub cmnuSlideShowNumber_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuSlideShowNumber.Click
        Dim Rv As DialogResult = _
        MessageBox.Show(GetLang("ChangeFilename", "Möchten Sie auch den Dateinamen ändern?", Me), _
        GetLang("Number", "Nummerieren", Me), _
        MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3)

        If Rv <> Windows.Forms.DialogResult.Cancel Then
            For Each lLVData As clsPictureDataListview.DataLVItem In _lvData.DataItems
                ' Builds the new name from the item's stored position and current text. The third
                ' argument is False here and True when removing numbers.
                lLVData.Text = ClsGlobal.Number(lLVData.CatOPicsRow.Position, lLVData.Text, False)
                lLVData.PictureRow.Name = lLVData.Text
                If Rv = Windows.Forms.DialogResult.Yes Then
                    Try
                        If File.Exists(lLVData.PictureRow.File) Then
                            ' RenameFile takes only the new name, so the file stays in its
                            ' directory. The stored path is then rebuilt from that directory and
                            ' the new name.
                            If Not Path.GetFileName(lLVData.PictureRow.File) = lLVData.Text Then My.Computer.FileSystem.RenameFile(lLVData.PictureRow.File, lLVData.Text)
                            lLVData.PictureRow.File = IO.Path.Combine(Path.GetDirectoryName(lLVData.PictureRow.File), lLVData.Text)
                        End If
                    Catch
                    End Try
                End If
                Try
                    ' Each picture row is saved through its own dataset. A failure is reported for
                    ' that item and the loop goes on with the next one.
                    CType(lLVData.PictureRow.Table.DataSet, dsPP).UpdateDTPictures(lLVData.PictureRow)
                Catch X As Exception
                    HandleError(X, "clsPPDataTreeview.cmnuSlideShowNumber_Click")
                End Try
            Next
        End If
    End Sub

    Private Sub cmnuRemoveNumbers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuRemoveNumbers.Click
        Dim Rv As DialogResult = _
            MessageBox.Show(GetLang("ChangeFilename", "Möchten Sie auch den Dateinamen ändern?", Me), _
            GetLang("Number", "Nummerieren", Me), _
            MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3)

        If Rv <> Windows.Forms.DialogResult.Cancel Then
            For Each lLVData As clsPictureDataListview.DataLVItem In _lvData.DataItems
                ' Same flow as numbering, but Number is called with True.
                lLVData.Text = ClsGlobal.Number(lLVData.CatOPicsRow.Position, lLVData.Text, True)
                lLVData.PictureRow.Name = lLVData.Text
                If Rv = Windows.Forms.DialogResult.Yes Then
                    Try
                        If File.Exists(lLVData.PictureRow.File) Then
                            If Not Path.GetFileName(lLVData.PictureRow.File) = lLVData.Text Then My.Computer.FileSystem.RenameFile(lLVData.PictureRow.File, lLVData.Text)
                            lLVData.PictureRow.File = IO.Path.Combine(Path.GetDirectoryName(lLVData.PictureRow.File), lLVData.Text)
                        End If
                    Catch
                    End Try
                End If
                Try
                    CType(lLVData.PictureRow.Table.DataSet, dsPP).UpdateDTPictures(lLVData.PictureRow)
                Catch X As Exception
                    HandleError(X, "clsPPDataTreeview.cmnuSlideShowNumber_Click")
                End Try

            Next
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick a new folder for the selected category. The dialog starts at the current
    ''' folder, or at an empty path when none is set.
    ''' </summary>
    Private Sub cmnuSelectFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuSelectFolder.Click
        If _SelNode Is Nothing Then Exit Sub
        Dim SelNodeProps As DataNodeProps = CType(_SelNode.Tag, DataNodeProps)
        Using f As New FolderBrowserDialog
            f.SelectedPath = If(SelNodeProps.ParentCategoryRow.IsFolderNull, "", SelNodeProps.ParentCategoryRow.Folder)
            If f.ShowDialog = DialogResult.OK Then
                ' When a folder was already set, the user can move that path across the whole
                ' database. Yes replaces the old path with the new one everywhere, reloads the
                ' list and returns without setting this row's Folder directly.
                If Not SelNodeProps.ParentCategoryRow.IsFolderNull AndAlso Not String.IsNullOrEmpty(SelNodeProps.ParentCategoryRow.Folder) Then
                    If MessageBox.Show(GetLang("ChangeFolderInDatabase", "Soll der Ordner in der gesamten Datenbank geändert werden?", Me), _
                    "Folder", _
                    MessageBoxButtons.YesNo, MessageBoxIcon.Question) _
                    = Windows.Forms.DialogResult.Yes Then
                        DBPP.ChangeFolderInDatabase(SelNodeProps.ParentCategoryRow.Folder, f.SelectedPath)
                        _lvData.LoadCategory(_SelPCat, False, 2)
                        Exit Sub
                    End If
                End If
                ' With no previous folder, or when the user answers No, only this row changes. It
                ' is saved without a transaction.
                SelNodeProps.ParentCategoryRow.Folder = f.SelectedPath
                DBPP.UpdateDTParentCat(Nothing, New dsPP.ParentCategoriesRow() {SelNodeProps.ParentCategoryRow})
            End If
        End Using
    End Sub

    Private Sub cmnuAddPicturesOnCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuAddPicturesOnCheck.Click
        Dim blnIsSlideShow As Boolean = True
        ' The check is flipped before the selection test, so it toggles even when no node is
        ' selected and then nothing is saved.
        cmnuAddPicturesOnCheck.Checked = cmnuAddPicturesOnCheck.Checked Xor blnIsSlideShow
        If _SelNode Is Nothing Then Exit Sub
        Dim SelNodeProps As DataNodeProps = CType(_SelNode.Tag, DataNodeProps)
        SelNodeProps.ParentCategoryRow.AddFilesOnCheck = cmnuAddPicturesOnCheck.Checked
        DBPP.UpdateDTParentCat(Nothing, New dsPP.ParentCategoriesRow() {SelNodeProps.ParentCategoryRow})
    End Sub
    Private Sub cmnuRemovePicturesOnCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuRemovePicturesOnCheck.Click
        Dim blnIsSlideShow As Boolean = True
        cmnuRemovePicturesOnCheck.Checked = cmnuRemovePicturesOnCheck.Checked Xor blnIsSlideShow
        If _SelNode Is Nothing Then Exit Sub
        Dim SelNodeProps As DataNodeProps = CType(_SelNode.Tag, DataNodeProps)
        SelNodeProps.ParentCategoryRow.RemoveFilesOnCheck = cmnuRemovePicturesOnCheck.Checked
        DBPP.UpdateDTParentCat(Nothing, New dsPP.ParentCategoriesRow() {SelNodeProps.ParentCategoryRow})
    End Sub
    ''' <summary>
    ''' Hides and freezes the list while UpdateFolder refreshes the selected category from disk,
    ''' then reloads the category the list was showing.
    ''' </summary>
    Private Sub cmnuUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuUpdate.Click
        If _SelNode Is Nothing Then Exit Sub
        _lvData.Items.Clear()
        _lvData.BeginUpdate()
        _lvData.Visible = False
        ' Clears the flag that Escape sets in KeyDown before the folder run starts.
        ClsGlobal.gBLNEsc = False
        UpdateFolder(_SelNode, True, True, False, False, False, "", "", True, Nothing)
        _lvData.Visible = True
        _lvData.EndUpdate()
        _lvData.LoadCategory(_lvData.ParentCategory, False, 2)
    End Sub

    Private Sub cmnuUpdatePicturesOnCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuUpdatePicturesOnCheck.Click
        Dim blnIsSlideShow As Boolean = True
        cmnuUpdatePicturesOnCheck.Checked = cmnuUpdatePicturesOnCheck.Checked Xor blnIsSlideShow
        If _SelNode Is Nothing Then Exit Sub
        Dim SelNodeProps As DataNodeProps = CType(_SelNode.Tag, DataNodeProps)
        SelNodeProps.ParentCategoryRow.UpdateFilesOnCheck = cmnuUpdatePicturesOnCheck.Checked
        DBPP.UpdateDTParentCat(Nothing, New dsPP.ParentCategoriesRow() {SelNodeProps.ParentCategoryRow})
    End Sub
#End Region

#Region "private/overridden TreeView Sub"
    ''' <summary>
    ''' Escape only sets the global gBLNEsc and marks the key handled. Delete is routed to the
    ''' delete menu handler with the key event passed as its EventArgs.
    ''' </summary>
    Private Sub clsPPDataTreeview_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Escape
                gBLNEsc = True
                e.Handled = True
            Case Keys.Delete
                cMnuDelete_Click(sender, e)
        End Select
    End Sub
#End Region

#Region "Paste/PasteLink/Cut/Delete"

    ''' <summary>
    ''' Copy and cut both place the node on the clipboard, and each clears the other's global. Paste
    ''' uses gcutNode to tell a move from a copy.
    ''' </summary>
    Private Sub cmnuCopyClip_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuCopyClip.Click
        If SelectedNode IsNot Nothing Then
            Dim lData As New DataObject(SelectedNode)
            Clipboard.SetDataObject(lData)
            gcutNode = Nothing
            gcopiedNode = SelectedNode
        End If
    End Sub

    Private Sub cmnuCut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuCut.Click
        If SelectedNode IsNot Nothing Then
            Dim lData As New DataObject(SelectedNode)
            Clipboard.SetDataObject(lData)
            gcutNode = SelectedNode
            gcopiedNode = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The paste target is the right-clicked node first, then _SelNode, then the tree's
    ''' SelectedNode.
    ''' </summary>
    Private Sub cmnuPaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuPaste.Click
        Const cSFunction As String = "clsPPDataTreeview.cmnuPaste_Click"
        gStatus = cSFunction & " Start"
        Dim lselnode As TreeNode
        If _RightClickedNode IsNot Nothing Then
            lselnode = _RightClickedNode
        Else
            lselnode = If(_SelNode Is Nothing, SelectedNode, _SelNode)
        End If
        If lselnode IsNot Nothing Then
            Dim lSelNodeProps As DataNodeProps = CType(lselnode.Tag, DataNodeProps)
            Dim lSelPcat As dsPP.ParentCategoriesRow = lSelNodeProps.ParentCategoryRow
            ' Formats are checked in order: tree node, file drop, list-view items. Only the first
            ' one present is pasted.
            If Clipboard.GetDataObject.GetDataPresent(GetType(TreeNode)) Then
                PasteTreeNode(lselnode, lSelNodeProps, lSelPcat)
            ElseIf Clipboard.GetDataObject.GetDataPresent(DataFormats.FileDrop, True) Then
                PasteFileDrop(lselnode, lSelPcat)
            ElseIf Clipboard.GetDataObject.GetDataPresent(GetType(clsPictureDataListview.clsColDataLVItems)) Then
                PasteColDataLVItems(lselnode, lSelPcat)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Paste a TreeNode
    ''' </summary>
    Private Sub PasteTreeNode(ByVal SelNode As TreeNode, ByVal selNodeProps As DataNodeProps, ByVal lSelPcat As dsPP.ParentCategoriesRow)
        Try
            'nach Möglichkeit den CatRow nicht aus dem TreeView holen, da gefährlich
            Dim lCopiedTreeNode As TreeNode = CType(Clipboard.GetDataObject.GetData(GetType(TreeNode)), TreeNode)
            ' The node read back from the clipboard may have no DataNodeProps in its Tag. In that
            ' case it is matched by Name against the cut node first, then the copied node, and the
            ' Tag is taken from the match.
            Dim CopiedParentCatProps As DataNodeProps = CType(lCopiedTreeNode.Tag, DataNodeProps)
            If CopiedParentCatProps Is Nothing Then
                If gcutNode IsNot Nothing AndAlso lCopiedTreeNode.Name = gcutNode.Name Then
                    CopiedParentCatProps = CType(gcutNode.Tag, DataNodeProps)
                ElseIf gcopiedNode IsNot Nothing AndAlso lCopiedTreeNode.Name = gcopiedNode.Name Then
                    CopiedParentCatProps = CType(gcopiedNode.Tag, DataNodeProps)
                End If
            End If
            If CopiedParentCatProps IsNot Nothing Then
                If selNodeProps IsNot Nothing Then
                    ' Creates a copy of the source parent category under the target category.
                    ' Pasting a category into itself raises the exception handled below.
                    Dim lNewPcat As dsPP.ParentCategoriesRow = _
                    InsertAndCopyPCat(selNodeProps.ParentCategoryRow, CopiedParentCatProps.ParentCategoryRow, True)
                    If lNewPcat IsNot Nothing Then
                        ' For a cut, the original node and its other tree nodes are removed and
                        ' its row is deleted, which turns the copy into a move. gcutNode is
                        ' cleared so a second paste cannot repeat the move, and the new category
                        ' is added to the tree under the target.
                        If gcutNode IsNot Nothing AndAlso lCopiedTreeNode.Name = gcutNode.Name Then
                            gcutNode.Remove()
                            RemoveNodesOfParentCategory(CopiedParentCatProps.ParentCategoryRow, False, False)
                            DBPP.DeleteParentCat(CopiedParentCatProps.ParentCategoryRow, Nothing, False, False)
                            gcutNode = Nothing
                            AddCategory(lNewPcat.CategoriesRowByParentCatCat_Cat, lNewPcat, selNodeProps.ParentCategoryRow, False, False)
                        End If
                    End If
                End If
            End If
        Catch X As dsPP.CategoryMayNotBeAddedToItselfException
            ' Shows the self-insertion error as a localized message box instead of passing it to
            ' the general error handler.
            MessageBox.Show(GetLang("CategoryMayNotBeAddedToItself", "Eine Kategorie kann nicht zu sich selbst hinzugefügt werden!", Me), X.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch X As Exception
            HandleError(X, "clsPPDataTreeview.PasteTreeNode")
        End Try
    End Sub
#End Region

End Class
