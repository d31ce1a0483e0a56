' Drives the tree view's context menu. It toggles slide-show mode on the selected parent category,
' numbers or unnumbers the pictures shown in the linked list view, and sets a category's disk
' folder and its check-time file options. It also handles clipboard cut, copy and paste of nodes.
' The Opening handler rebuilds menu state each time from the selected node's parent-category row
' and the clipboard, and the click handlers write changes back to that row and save it through
' DBPP.UpdateDTParentCat. Cut and copy put a Tag-less node on the clipboard and remember the
' source in gcutNode or gcopiedNode, and paste needs that memory to recover the data. Most
' handlers write their current step to gStatus before each stage.
Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.IO
Imports LibBrabeTro

Partial Public Class clsPPDataTreeview
    Inherits System.Windows.Forms.TreeView
    Implements IFrmLang

#Region "Members"
#End Region

#Region "Events handlers"
    ''' <summary>
    ''' Flips the slide-show flag of the selected parent category and saves it in one SQLite
    ''' transaction together with picture positions. A selected root node, which has no parent, is
    ''' ignored.
    ''' </summary>
    Private Sub cmnuSlideShow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuSlideShow.Click
        Dim opencon As Boolean
        Dim bln As Boolean = True
        gStatus = "clsPPDataTreeview.cmnuSlideShow_Click Start"

        If _SelNode.Parent Is Nothing Then
            Exit Sub
        End If

        ' Xor with True flips the check, so False becomes True and True becomes False. The row
        ' then takes the menu's new check state.
        cmnuSlideShow.Checked = cmnuSlideShow.Checked Xor bln
        _SelPCat.IsSlideShow = cmnuSlideShow.Checked


        Dim lTrans As SQLiteTransaction = Nothing
        Try

            ' opencon records whether this handler opened the connection. Finally closes it only
            ' in that case, so a connection that was already open stays open for its owner.
            If DBPP.ConPP.State = ConnectionState.Closed Then
                DBPP.ConPP.Open()
                opencon = True
            End If
            lTrans = DBPP.ConPP.BeginTransaction

            ' The parent-category save and the position save below share lTrans, so an exception
            ' in either step rolls both back in Catch.
            DBPP.UpdateDTParentCat(lTrans, New dsPP.ParentCategoriesRow() {_SelPCat}, True)

            If cmnuSlideShow.Checked Then
                ' The plain slide-show icon is used only when the parent node has no link icon and
                ' the category has at most one parent. Otherwise the link variant is used. For
                ' example, a category with two parents gets "link_SlideShow".
                If Not _SelNode.Parent Is Nothing AndAlso _SelNode.Parent.ImageKey <> "link" AndAlso _SelNode.Parent.ImageKey <> "link_edit" AndAlso DBPP.NumParents(_SelPCat.CategoriesRowByParentCatCat_Cat, Nothing) <= 1 Then
                    _SelNode.ImageKey = "SlideShow"
                    _SelNode.SelectedImageKey = "SlideShow_Sel"
                Else
                    _SelNode.ImageKey = "link_SlideShow"
                    _SelNode.SelectedImageKey = "link_SlideShow_Sel"
                End If
                ' If the list view shows this category, every item is renumbered from 1 in the
                ' list's current order, and existing positions are overwritten: three items get 1,
                ' 2, 3. Otherwise only rows with a null or zero position are numbered, starting at
                ' 1, and rows that already have a position keep it.
                Dim i As Integer = 1
                If _lvData.Category Is _SelPCat.CategoriesRowByParentCatCat_Cat Then
                    gStatus = "clsPPDataTreeview.cmnuSlideShow_Click Enumerating DataItems"
                    For Each lv As clsPictureDataListview.DataLVItem In LVData.DataItems
                        lv.CatOPicsRow.Position = i
                        i += 1
                    Next
                Else
                    gStatus = "clsPPDataTreeview.cmnuSlideShow_Click Enumberating CatOPicsRows"
                    For Each row As dsPP.CategoriesOfPicturesRow In _SelPCat.CategoriesRowByParentCatCat_Cat.GetCategoriesOfPicturesRows()
                        If row.IsPositionNull OrElse row.Position = 0 Then
                            row.Position = i
                            i += 1
                        End If
                    Next
                End If

                gStatus = "clsPPDataTreeview.cmnuSlideShow_Click UpdateDTCatOPics"
                ' Saves the position changes inside the same transaction as the parent-category
                ' row.
                DBPP.UpdateDTCatOPics(lTrans, Nothing, True)
                gStatus = "clsPPDataTreeview.cmnuSlideShow_Click Sort"
                ' The second Sort argument is False here and True when the slide show is switched
                ' off.
                If _lvData IsNot Nothing Then _lvData.Sort(LVData.LastSortColumn, False)
            Else
                ' Same icon rule as when switching on, but it restores the normal category or link
                ' icons.
                If Not _SelNode.Parent Is Nothing AndAlso _SelNode.Parent.ImageKey <> "link" AndAlso _SelNode.Parent.ImageKey <> "link_edit" AndAlso DBPP.NumParents(_SelPCat.CategoriesRowByParentCatCat_Cat, Nothing) <= 1 Then
                    _SelNode.ImageKey = "Cat"
                    _SelNode.SelectedImageKey = "Cat_Sel"
                Else
                    _SelNode.ImageKey = "link"
                    _SelNode.SelectedImageKey = "link_edit"
                End If
                gStatus = "clsPPDataTreeview.cmnuSlideShow_Click Sort2"
                If _lvData IsNot Nothing Then _lvData.Sort(LVData.LastSortColumn, True)
            End If
            gStatus = "clsPPDataTreeview.cmnuSlideShow_Click Commit"
            ' The menu check, the row's IsSlideShow and the node icons are set outside the
            ' transaction and stay as set if Rollback runs instead.
            lTrans.Commit()
        Catch ex As Exception
            If lTrans IsNot Nothing Then lTrans.Rollback()
            clsErrorHandling.HandleError(ex, "clsPPDataTreeview.cmnuSlideShow_Click")
        Finally
            If opencon Then
                DBPP.ConPP.Close()
            End If
            ' The transaction is disposed after the connection has been closed, whether the
            ' handler committed or rolled back.
            If lTrans IsNot Nothing Then
                lTrans.Dispose()
                lTrans = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the menu each time it opens. All folder-related items start disabled, and they are
    ''' enabled only when the selected row is live and its folder exists on disk.
    ''' </summary>
    Private Sub CMnuPPData_Opening(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMnuPPData.Opening
        gStatus = "clsPPDataTreeview.CMnuPPData_Opening Start"
        Try
            ' With an edit menu attached, InitCMenu gets the edit menu's drop-downs and the
            ' previous context menu's items before this menu becomes SelectedContextMenu.
            If _EditMenu IsNot Nothing Then
                If SelectedContextMenu IsNot Nothing Then InitCMenu(_EditMenu.DropDownItems, SelectedContextMenu.Items)
                SelectedContextMenu = CMnuPPData
            End If

            gStatus = "clsPPDataTreeview.CMnuPPData_OpeningDisable Update Menus"
            'disable or enable menu upate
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
                Dim DataProps = DirectCast(_SelNode.Tag, DataNodeProps)
                ' Deleted and Detached rows are skipped, because reading fields of a deleted
                ' DataRow throws.
                If DataProps.ParentCategoryRow.RowState = DataRowState.Unchanged OrElse DataProps.ParentCategoryRow.RowState = DataRowState.Modified OrElse DataProps.ParentCategoryRow.RowState = DataRowState.Added Then
                    If DataProps.ParentCategoryRow.IsFolderNull = False AndAlso String.IsNullOrEmpty(DataProps.ParentCategoryRow.Folder) = False AndAlso ClsGlobal.DirectoryExists(DataProps.ParentCategoryRow.Folder) Then
                        gStatus = "clsPPDataTreeview.CMnuPPData_OpeningEnable Update Menus"
                        cmnuUpdatePicturesOnCheck.Checked = DataProps.ParentCategoryRow.UpdateFilesOnCheck
                        cmnuUpdatePicturesOnCheck.Enabled = True
                        cmnuAddPicturesOnCheck.Enabled = True
                        cmnuAddPicturesOnCheck.Checked = DataProps.ParentCategoryRow.AddFilesOnCheck
                        cmnuRemovePicturesOnCheck.Enabled = True
                        cmnuRemovePicturesOnCheck.Checked = DataProps.ParentCategoryRow.RemoveFilesOnCheck
                        ' Update needs add-on-check or remove-on-check to be set. Update-on-check
                        ' alone does not enable it.
                        If DataProps.ParentCategoryRow.AddFilesOnCheck OrElse DataProps.ParentCategoryRow.RemoveFilesOnCheck Then cmnuUpdate.Enabled = True
                        cmnuOpenFolderOnDisk.Enabled = True
                    End If
                End If

                gStatus = "clsPPDataTreeview.CMnuPPData_Opening Disable Paste Menus"
                cmnuPaste.Enabled = False
                cmnuPasteLink.Enabled = False

                gStatus = "clsPPDataTreeview.CMnuPPData_Opening Enable/disable Paste Menus"
                ' Paste is enabled for a TreeNode, a file drop list or a list-view item
                ' collection, and paste-link only for a TreeNode. These checks run only when a
                ' node is selected, so with no selection both items keep their earlier state.
                If Not (Clipboard.GetDataObject Is Nothing) AndAlso (Clipboard.GetDataObject.GetDataPresent(GetType(TreeNode)) OrElse Clipboard.ContainsFileDropList OrElse Clipboard.GetDataObject.GetDataPresent(GetType(clsPictureDataListview.clsColDataLVItems))) Then
                    gStatus = "clsPPDataTreeview.CMnuPPData_Opening Enable Paste Menus"
                    cmnuPaste.Enabled = True
                    gStatus = "clsPPDataTreeview.CMnuPPData_Opening Enable PasteLink Menu"
                    If Clipboard.GetDataObject.GetDataPresent(GetType(TreeNode)) Then
                        gStatus = "clsPPDataTreeview.CMnuPPData_Opening Enable PasteLink Menu set enabled"
                        cmnuPasteLink.Enabled = True
                    End If
                End If
            End If

            gStatus = "clsPPDataTreeview.CMnuPPData_Opening enable/disable SlideShow"
            ' The slide-show items are refreshed only for an Unchanged row. In any other row state
            ' they keep their last values. Remove-numbers is shown in both branches, but number
            ' only when the slide show is on.
            If _SelPCat IsNot Nothing AndAlso (_SelPCat.RowState = DataRowState.Unchanged) Then
                If _SelPCat.IsSlideShow Then
                    gStatus = "clsPPDataTreeview.CMnuPPData_Opening enable SlideShow"
                    cmnuSlideShow.Checked = True
                    cmnuSlideShowNumber.Visible = True
                    cmnuRemoveNumbers.Visible = True
                Else
                    gStatus = "clsPPDataTreeview.CMnuPPData_Opening Disable SlideShow"
                    cmnuSlideShow.Checked = False
                    cmnuSlideShowNumber.Visible = False
                    cmnuRemoveNumbers.Visible = True
                End If
            End If

        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "clsPPDataTreeview.CMnuPPData_Opening")
        End Try
    End Sub

    ''' <summary>
    ''' Asks Yes/No/Cancel with Cancel as the default button. Each list item's text is rebuilt by
    ''' ClsGlobal.Number from its position with False, and Yes also renames the file. Each picture
    ''' row is saved on its own, so a failed save is reported and the loop goes on with the next
    ''' item.
    ''' </summary>
    Private Sub cmnuSlideShowNumber_Click(sender As Object, e As EventArgs) Handles cmnuSlideShowNumber.Click
        Dim answ As DialogResult = MessageBox.Show(GetLang("ChangeFilename", "Möchten Sie auch den Dateinamen ändern?", Me), GetLang("Number", "Nummerieren", Me), MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3)
        If answ <> DialogResult.Cancel Then
            For Each lv As clsPictureDataListview.DataLVItem In _lvData.DataItems
                lv.Text = ClsGlobal.Number(lv.CatOPicsRow.Position, lv.Text, False)
                lv.PictureRow.Name = lv.Text
                If answ = DialogResult.Yes Then
                    Try
                        If File.Exists(lv.PictureRow.File) Then
                            ' RenameFile takes a bare name, so the file stays in its folder, and
                            ' the next line mirrors that in the row. If the rename throws, the
                            ' empty Catch skips that line, so the row keeps its old path while its
                            ' Name is already changed.
                            If Path.GetFileName(lv.PictureRow.File) <> lv.Text Then
                                My.Computer.FileSystem.RenameFile(lv.PictureRow.File, lv.Text) 'rename file
                            End If
                            lv.PictureRow.File = Path.Combine(Path.GetDirectoryName(lv.PictureRow.File), lv.Text)
                        End If

                    Catch
                    End Try
                End If
                Try
                    CType(lv.PictureRow.Table.DataSet, dsPP).UpdateDTPictures(lv.PictureRow, Nothing, True)
                Catch ex As Exception
                    clsErrorHandling.HandleError(ex, "clsPPDataTreeview.cmnuSlideShowNumber_Click")
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same flow as numbering, but it passes True to ClsGlobal.Number and applies that result to
    ''' names and, on Yes, to file names.
    ''' </summary>
    Private Sub cmnuRemoveNumbers_Click(sender As Object, e As EventArgs) Handles cmnuRemoveNumbers.Click
        Dim answ As DialogResult = MessageBox.Show(GetLang("ChangeFilename", "Möchten Sie auch den Dateinamen ändern?", Me), GetLang("Number", "Nummerieren", Me), MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3)
        If answ <> DialogResult.Cancel Then
            For Each lv As clsPictureDataListview.DataLVItem In _lvData.DataItems
                lv.Text = ClsGlobal.Number(lv.CatOPicsRow.Position, lv.Text, True)
                lv.PictureRow.Name = lv.Text
                If answ = DialogResult.Yes Then
                    Try
                        If File.Exists(lv.PictureRow.File) Then
                            If Path.GetFileName(lv.PictureRow.File) <> lv.Text Then
                                My.Computer.FileSystem.RenameFile(lv.PictureRow.File, lv.Text) 'rename file
                            End If
                            lv.PictureRow.File = Path.Combine(Path.GetDirectoryName(lv.PictureRow.File), lv.Text)
                        End If

                    Catch
                    End Try
                End If
                Try
                    CType(lv.PictureRow.Table.DataSet, dsPP).UpdateDTPictures(lv.PictureRow, Nothing, True)
                Catch ex As Exception
                    clsErrorHandling.HandleError(ex, "clsPPDataTreeview.cmnuSlideShowNumber_Click")
                End Try
            Next
        End If
    End Sub


    ''' <summary>
    ''' The dialog starts at the row's folder, or empty if there is none. When the row already has a
    ''' folder and the user agrees, ChangeFolderInDatabase replaces the old path with the new one
    ''' across the database and the list view reloads. The handler then exits without setting this
    ''' row's Folder itself. Otherwise, or with no prior folder, only this row is changed and saved.
    ''' </summary>
    Private Sub cmnuSelectFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuSelectFolder.Click
        If _SelNode IsNot Nothing Then
            Dim DataProps As DataNodeProps = CType(_SelNode.Tag, DataNodeProps)
            Using FBrowser As New FolderBrowserDialog
                FBrowser.SelectedPath = If(DataProps.ParentCategoryRow.IsFolderNull, "", DataProps.ParentCategoryRow.Folder)
                If FBrowser.ShowDialog = Windows.Forms.DialogResult.OK Then
                    If Not DataProps.ParentCategoryRow.IsFolderNull AndAlso String.IsNullOrEmpty(DataProps.ParentCategoryRow.Folder) = False AndAlso MessageBox.Show(ClsGlobal.GetLang("ChangeFolderInDatabase", "Soll der Ordner in der gesamten Datenbank geändert werden?", Me), "Folder", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        DBPP.ChangeFolderInDatabase(DataProps.ParentCategoryRow.Folder, FBrowser.SelectedPath, Nothing)
                        _lvData.LoadCategory(_SelPCat, False, 2)
                        Exit Sub
                    End If
                    DataProps.ParentCategoryRow.Folder = FBrowser.SelectedPath
                    DBPP.UpdateDTParentCat(Nothing, New dsPP.ParentCategoriesRow() {DataProps.ParentCategoryRow}, True)
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' The check flips even when no node is selected, but it is written to the row and saved only
    ''' when one is.
    ''' </summary>
    Private Sub cmnuAddPicturesOnCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuAddPicturesOnCheck.Click
        Dim b As Boolean = True
        cmnuAddPicturesOnCheck.Checked = cmnuAddPicturesOnCheck.Checked Xor b
        If _SelNode IsNot Nothing Then
            Dim DataProps As DataNodeProps = CType(_SelNode.Tag, DataNodeProps)
            DataProps.ParentCategoryRow.AddFilesOnCheck = cmnuAddPicturesOnCheck.Checked
            DBPP.UpdateDTParentCat(Nothing, New dsPP.ParentCategoriesRow() {DataProps.ParentCategoryRow}, True)
        End If
    End Sub

    ''' <summary>
    ''' Same toggle-and-save pattern, applied to RemoveFilesOnCheck.
    ''' </summary>
    Private Sub cmnuRemovePicturesOnCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuRemovePicturesOnCheck.Click
        Dim b As Boolean = True
        cmnuRemovePicturesOnCheck.Checked = cmnuRemovePicturesOnCheck.Checked Xor b
        If _SelNode IsNot Nothing Then
            Dim DataProps As DataNodeProps = CType(_SelNode.Tag, DataNodeProps)
            DataProps.ParentCategoryRow.RemoveFilesOnCheck = cmnuRemovePicturesOnCheck.Checked
            DBPP.UpdateDTParentCat(Nothing, New dsPP.ParentCategoriesRow() {DataProps.ParentCategoryRow}, True)
        End If
    End Sub

    ''' <summary>
    ''' The list is cleared and hidden inside BeginUpdate while UpdateFolder runs on the selected
    ''' node, then reloaded from its current parent category. gBLNEsc is set to False before the
    ''' run; KeyDown sets it to True on Escape.
    ''' </summary>
    Private Sub cmnuUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuUpdate.Click
        If _SelNode IsNot Nothing Then
            _lvData.Items.Clear()
            _lvData.BeginUpdate()
            _lvData.Visible = False
            gBLNEsc = False

            UpdateFolder(_SelNode, True, True, False, False, False, "", "", True, Nothing)

            _lvData.Visible = True
            _lvData.EndUpdate()
            _lvData.LoadCategory(_lvData.ParentCategory, False, 2)
        End If
    End Sub

    ''' <summary>
    ''' Same toggle-and-save pattern, applied to UpdateFilesOnCheck.
    ''' </summary>
    Private Sub cmnuUpdatePicturesOnCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuUpdatePicturesOnCheck.Click
        Dim b As Boolean = True
        cmnuUpdatePicturesOnCheck.Checked = cmnuUpdatePicturesOnCheck.Checked Xor b
        If _SelNode IsNot Nothing Then
            Dim DataProps As DataNodeProps = CType(_SelNode.Tag, DataNodeProps)
            DataProps.ParentCategoryRow.UpdateFilesOnCheck = cmnuUpdatePicturesOnCheck.Checked
            DBPP.UpdateDTParentCat(Nothing, New dsPP.ParentCategoriesRow() {DataProps.ParentCategoryRow}, True)
        End If
    End Sub

    ''' <summary>
    ''' Escape is marked handled and recorded in gBLNEsc. Delete calls the delete menu handler
    ''' directly, passing KeyEventArgs as its EventArgs.
    ''' </summary>
    Private Sub clsPPDataTreeview_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Escape
                gBLNEsc = True
                e.Handled = True
            Case Keys.Delete
                cMnuDelete_Click(sender, e)
        End Select
    End Sub

    Private Sub cmnuCopyClip_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuCopyClip.Click
        If SelectedNode IsNot Nothing Then
            ' The clipboard holds a node that bears the selected node's Name as its Text, without
            ' Tag: Mono serializes clipboard data even within the program, and the Tag's rows can't
            ' be serialized. Paste finds the cut or copied node by it.
            Dim dataObj As New DataObject(New TreeNode(SelectedNode.Name))
            Clipboard.SetDataObject(dataObj)
            ' Clearing gcutNode makes a later paste a copy instead of a move. After copy or cut,
            ' at most one of gcutNode and gcopiedNode is set.
            gcutNode = Nothing

            gcopiedNode = SelectedNode
        End If
    End Sub

    ''' <summary>
    ''' Puts the same Tag-less node on the clipboard as copy does. The source stays in place until
    ''' paste, which removes it only when gcutNode still matches.
    ''' </summary>
    Private Sub cmnuCut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuCut.Click
        If SelectedNode IsNot Nothing Then
            Dim dataObj As New DataObject(New TreeNode(SelectedNode.Name))
            Clipboard.SetDataObject(dataObj)
            gcutNode = SelectedNode
            gcopiedNode = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The paste target is the right-clicked node if there is one, then _SelNode, then
    ''' SelectedNode. Clipboard formats are tried in this order: TreeNode, file drop, list-view
    ''' items, and only the first match is pasted.
    ''' </summary>
    Private Sub cmnuPaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuPaste.Click
        Dim msg As String = "clsPPDataTreeview.cmnuPaste_Click"

        gStatus = msg & " Start"

        Dim SelNode As TreeNode
        If _RightClickedNode IsNot Nothing Then
            SelNode = _RightClickedNode
        Else
            SelNode = If(_SelNode IsNot Nothing, _SelNode, SelectedNode)
        End If

        If SelNode IsNot Nothing Then
            Dim DataProps = DirectCast(SelNode.Tag, DataNodeProps)
            Dim lSelPcat As dsPP.ParentCategoriesRow = DataProps.ParentCategoryRow
            If Clipboard.GetDataObject.GetDataPresent(GetType(TreeNode)) Then
                PasteTreeNode(SelNode, DataProps, lSelPcat)
            ElseIf Clipboard.GetDataObject.GetDataPresent(DataFormats.FileDrop, True) Then
                PasteFileDrop(SelNode, lSelPcat)
            ElseIf Clipboard.GetDataObject.GetDataPresent(GetType(clsPictureDataListview.clsColDataLVItems)) Then
                PasteColDataLVItems(SelNode, lSelPcat)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Copies the clipboard's parent category under the target through InsertAndCopyPCat. For a
    ''' copy nothing else happens here. For a cut, the source is also removed from the tree and the
    ''' database, and a node for the new row is added.
    ''' </summary>
    Private Sub PasteTreeNode(ByVal SelNode As TreeNode, ByVal selNodeProps As DataNodeProps, ByVal lSelPcat As dsPP.ParentCategoriesRow)
        Try
            Dim nds As TreeNode = Clipboard.GetDataObject.GetData(GetType(TreeNode))
            Dim CopiedDataProps As DataNodeProps = nds.Tag
            ' The TreeNode read back from the clipboard has no Tag. The data is recovered from the
            ' cut or copied node whose Name it bears as its Text.
            If CopiedDataProps Is Nothing Then
                ' The cut node is matched before the copied one. Since cut and copy each clear the
                ' other, only one of them can match.
                If gcutNode IsNot Nothing AndAlso nds.Text = gcutNode.Name Then
                    CopiedDataProps = gcutNode.Tag
                ElseIf gcopiedNode IsNot Nothing AndAlso nds.Text = gcopiedNode.Name Then
                    CopiedDataProps = gcopiedNode.Tag
                End If
            End If
            If CopiedDataProps IsNot Nothing AndAlso selNodeProps IsNot Nothing Then
                Dim Row As dsPP.ParentCategoriesRow = InsertAndCopyPCat(selNodeProps.ParentCategoryRow, CopiedDataProps.ParentCategoryRow, True, False, False, Nothing, False)
                If Row IsNot Nothing Then
                    ' Move order: remove the cut node, then every other node showing the old row,
                    ' then delete the old row, and only then add the new node. Clearing gcutNode
                    ' means a second paste of the same clipboard node matches nothing and does
                    ' nothing.
                    If gcutNode IsNot Nothing AndAlso nds.Text = gcutNode.Name Then
                        gcutNode.Remove()
                        RemoveNodesOfParentCategory(CopiedDataProps.ParentCategoryRow, False, False)
                        DBPP.DeleteParentCat(CopiedDataProps.ParentCategoryRow, Nothing, False, False)
                        gcutNode = Nothing
                        AddCategory(Row.CategoriesRowByParentCatCat_Cat, Row, selNodeProps.ParentCategoryRow, False, False)
                    End If
                End If
            End If
        Catch ex As dsPP.CategoryMayNotBeAddedToItselfException
            ' dsPP raises this exception when a category would be pasted into itself. The user
            ' sees a localized message with the exception's message as the caption.
            MessageBox.Show(ClsGlobal.GetLang("CategoryMayNotBeAddedToItself", "Eine Kategorie kann nicht zu sich selbst hinzugefügt werden!", Me), ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "clsPPDataTreeview.PasteTreeNode")
        End Try
    End Sub


#End Region

End Class
