' Keeps the picture database in step with folders on disk, from the tree view that shows each
' folder's category. UpdateFolder rescans the folder behind a node: it adds or refreshes files,
' drops pictures whose files are gone and inserts subfolders not yet linked to a category.
' InsertFolder imports a folder, and optionally its subfolders, as new categories. Both may first
' ask the user for options and then share one SQLite transaction down their recursion. They pass
' each file to a threaded or a direct item routine, call DBPP.UpdateAll and then empty the
' in-memory picture tables before recursing.
Option Strict On

Imports System.IO
Imports LibBrabeTro
Imports System.Threading

Partial Public Class clsPPDataTreeview
    Inherits TreeView
    Implements IFrmLang

#Region "Update"

    ''' <summary>
    ''' Rescans the folder of node n, whose Tag must hold a DataNodeProps with a parent-category row
    ''' and a category row. DTrans is Nothing on the top call, so that call owns the transaction.
    ''' Recursive calls pass it on, so a whole tree of folders is committed or rolled back as one.
    ''' </summary>
    Private Sub UpdateFolder(ByVal n As TreeNode, Optional ByVal recurse As Boolean = True, Optional ByVal prompt As Boolean = True, Optional ByVal blnCreateNewCategory As Boolean = False, Optional ByVal blnKeepThumbs As Boolean = False, Optional ByVal IsSlideShow As Boolean = False, Optional ByVal Comment As String = "", Optional ByVal Description As String = "", Optional ByVal ThumbsFast As Boolean = True, Optional ByVal DTrans As SQLite.SQLiteTransaction = Nothing)

        ' True only when this call began DTrans itself; only then does this call commit, roll back
        ' and dispose it, and a transaction passed in is left to the caller.
        Dim blnCommmitTransAction As Boolean
        Dim keepName As Boolean
        Dim pos As Long
        Dim j As Integer

        ' Each call gets its own thread helper, and its ActiveThreadCount is polled below to limit
        ' and then await this folder's workers.
        Dim clsThreadInsertOrUpdateItem As New clsThreadInsertOrUpdateItem

        Dim NodeProp As DataNodeProps = DirectCast(n.Tag, DataNodeProps)
        Dim PCat As dsPP.ParentCategoriesRow = NodeProp.ParentCategoryRow
        Dim cat As dsPP.CategoriesRow = NodeProp.CategoryRow

        Dim F As String = NodeProp.ParentCategoryRow.Folder
        ' Path.GetFileName returns an empty string for a path ending in a separator, such as
        ' "C:\Pics\", so the category name is used as the suggested name instead.
        Dim SubName As String = Path.GetFileName(F)
        Dim ConnectionOpened As Boolean
        If String.IsNullOrEmpty(SubName) Then SubName = cat.Name
        ' With no folder set, the method returns before any cursor, flag, connection or
        ' transaction change, so Finally has nothing to undo.
        If String.IsNullOrEmpty(F) Then
            Return
        End If
        Cursor = Cursors.WaitCursor
        DBPP.blnDontUpdate = True

        ' The connection is closed again in Finally only if it was opened here, so a connection
        ' already open for a caller stays open.
        If DBPP.ConPP.State = ConnectionState.Closed Then
            DBPP.ConPP.Open()
            ConnectionOpened = True
        End If
        Try

            If DTrans Is Nothing Then
                DTrans = DBPP.ConPP.BeginTransaction()
                blnCommmitTransAction = True
            End If


            clsGlobal.SetStatusLabel(clsGlobal.GetLang("Updating Folder", "Aktualisiere Ordner", Me) & " " & F)

            If prompt Then
                Using f1 As New frmUpdateFolder
                    With f1
                        .chkUpdateExif.Checked = Me._blnUpdateExif
                        .Text = clsGlobal.GetLang("UpdateFolder", "Ordner ", Me) & " " & F
                        .txtNewCat.Text = SubName
                        .optCreateNewCat.Checked = blnCreateNewCategory
                        .optTakeExistingCat.Checked = Not (blnCreateNewCategory)
                        .chkPrompt.Checked = prompt
                        .chkRecurse.Checked = recurse
                        .txtExistingCat.Text = cat.Name & " " & clsGlobal.GetLang("TakeExistingCat", "nehmen", Me)
                        .txtComment.Text = Comment
                        .txtDescription.Text = Description
                        ' An empty comment or description preselects keeping the existing value,
                        ' whereas InsertFolder preselects the EXIF option in that case.
                        If Comment = "" Then .optKeepComment.Checked = True Else .optComment.Checked = True
                        If Description = "" Then .optKeepDescription.Checked = True Else .optDescription.Checked = True
                        .optKeepPictureName.Checked = True

                        .rbtnFast.Checked = ThumbsFast
                        .rbtnSlow.Checked = Not (ThumbsFast)

                        If .ShowDialog() = DialogResult.OK Then
                            prompt = .chkPrompt.Checked
                            recurse = .chkRecurse.Checked
                            Comment = .txtComment.Text
                            Description = .txtDescription.Text
                            If .optTakeExifComment.Checked Then Comment = ""
                            If .optTakeExifDescription.Checked Then Description = ""
                            ' The take-EXIF option yields an empty string, so keeping the existing
                            ' text is encoded as a separate sentinel value, and that value is
                            ' passed unchanged to every item call.
                            If .optKeepDescription.Checked Then Description = vbNullChar & "**KEEP**"
                            If .optKeepComment.Checked Then Comment = vbNullChar & "**KEEP**"
                            ' keepName is set only here, so it stays False when the dialog is not
                            ' shown, including in every recursive call made with prompt False.
                            keepName = .optKeepPictureName.Checked
                            ThumbsFast = .rbtnFast.Checked
                            blnKeepThumbs = .optKeepThumbs.Checked
                            blnCreateNewCategory = .optCreateNewCat.Checked
                            If blnCreateNewCategory AndAlso Not String.IsNullOrEmpty(.txtNewCat.Text) Then SubName = .txtNewCat.Text
                            Me._blnUpdateExif = .chkUpdateExif.Checked
                        Else
                            ' Cancelling returns inside Try, so Finally still disposes an owned
                            ' transaction and restores the cursor and the flag.
                            Return
                        End If
                    End With
                End Using
            End If

            ' Renames both the database category and the tree node. Recursive calls pass
            ' blnCreateNewCategory on, so without a dialog each child category is renamed to its
            ' folder's name.
            If blnCreateNewCategory AndAlso Not String.IsNullOrEmpty(SubName) Then
                cat.Name = SubName
                DBPP.UpdateDTCat(cat, True, DTrans)
                n.Text = SubName
            End If


            ' Files are touched only when the parent category allows adding or updating files on a
            ' check. Otherwise the method goes straight to the removal check.
            If PCat.AddFilesOnCheck OrElse (PCat.UpdateFilesOnCheck) Then
                DBPP.FilldsPPT(cat, DTrans, False, False, True)

                If DirectoryExists(F) Then
                    ' Directory.GetFiles lists the top level only, and subfolders are handled by
                    ' the recursion and the insert step further down.
                    Dim Arr() As String = Directory.GetFiles(F)
                    If gStatusProgressbar IsNot Nothing Then
                        ' The maximum counts every file, including the backup and thumbnail files
                        ' skipped below, hence the bound check before each increment.
                        gStatusProgressbar.Maximum = Arr.GetUpperBound(0) + 1
                        gStatusProgressbar.Value = 0
                        gStatusProgressbar.Visible = True
                    End If
                    For Each fi As String In Arr
                        Dim lvi As ListViewItem
                        Dim PCOP As dsPP.CategoriesOfPicturesRow
                        If Not clsGlobal.RegExBak.IsMatch(fi) AndAlso Not clsGlobal.RegExThumb.IsMatch(fi) Then
                            If _lvData IsNot Nothing Then lvi = _lvData.Items(fi) Else lvi = Nothing
                            PCOP = Nothing
                            clsGlobal.SetStatusLabel(clsGlobal.GetLang("InsertingFiles", "Füge ein ", Me) & fi)
                            If gStatusProgressbar IsNot Nothing Then
                                If gStatusProgressbar.Value < gStatusProgressbar.Maximum Then
                                    gStatusProgressbar.Value += 1
                                End If
                            End If

                            ' For a slideshow, only files not yet in the category get a new
                            ' position. The first one asks the database for the next free position
                            ' and the rest count up from it. If that returns 7, three new files
                            ' get 7, 8 and 9. A file already present is passed whatever pos
                            ' currently holds.
                            If Not PCat.IsSlideShow Then
                                pos = 0
                            Else
                                ' Array.FindIndex takes a one-argument predicate, so the searched
                                ' path is handed over through this field.
                                Me._SearchedPictureFile = fi
                                If Array.FindIndex(Of dsPP.CategoriesOfPicturesRow)(cat.GetCategoriesOfPicturesRows, AddressOf Me.FindPictureInCatOPics) = -1 Then
                                    If pos = 0 Then
                                        pos = DBPP.getNextPositionOfCat(cat.ID, DTrans)
                                    Else
                                        pos += 1
                                    End If
                                End If
                            End If
                            If _lvData.MultiThread Then
                                ' A new worker is started only while at most gmaxThreadCount are
                                ' active. DoEvents keeps the UI responsive during the 100 ms
                                ' sleeps.
                                While clsThreadInsertOrUpdateItem.ActiveThreadCount >= clsGlobal.gmaxThreadCount + 1
                                    Thread.Sleep(100)
                                    clsGlobal.DoEvents(0)
                                End While
                                clsThreadInsertOrUpdateItem.Start(DBPP, _lvData, cat, PCat, fi, PCat.UpdateFilesOnCheck, Not PCat.AddFilesOnCheck, True, keepName, ThumbsFast, blnKeepThumbs, Me._blnUpdateExif, False,
                                                                  Comment, Description, "", lvi, PCOP, pos, Nothing, DTrans)
                            Else
                                clsInsertOrUpdateItem.InsertOrUpdateItem(PCat, fi, PCat.UpdateFilesOnCheck, Not PCat.AddFilesOnCheck, True, keepName, ThumbsFast, blnKeepThumbs, Me._blnUpdateExif, False, Comment, Description, "", lvi, PCOP, pos, Nothing, DTrans)
                            End If

                        End If
                        ' The global escape flag is checked after every file, so a cancel stops
                        ' the scan but keeps the files already sent.
                        If clsGlobal.gBLNEsc Then Exit For
                    Next
                    If _lvData.MultiThread Then
                        ' Waits for the workers, showing progress as the maximum minus the active
                        ' count. After 201 polls of 50 ms or more, about ten seconds, it asks
                        ' whether to keep waiting. Yes restarts the count, and No stops waiting
                        ' while workers may still be running.
                        While clsThreadInsertOrUpdateItem.ActiveThreadCount > 0
                            Thread.Sleep(50)
                            clsGlobal.DoEvents(0)
                            If clsThreadInsertOrUpdateItem.ActiveThreadCount <= 0 Then Exit While
                            If gStatusProgressbar IsNot Nothing Then gStatusProgressbar.Value = gStatusProgressbar.Maximum - clsThreadInsertOrUpdateItem.ActiveThreadCount
                            j += 1
                            If j > 200 Then
                                If MessageBox.Show(clsGlobal.GetLang("WaitingForThreadsToFinishTimeOut", "Es wurde bereits mehr als 10 Sekunden auf das Beenden aller Threads gewartet, " & vbCrLf & "möchten Sie noch länger warten?", ClassName), "Wait", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                                    Exit While
                                End If
                                j = 0
                            End If
                        End While
                    End If
                    If gStatusProgressbar IsNot Nothing Then gStatusProgressbar.Visible = False
                    If _lvData IsNot Nothing Then
                        _lvData.OnScrollFinished(False)
                    End If
                ElseIf PCat.RemoveFilesOnCheck Then
                    ' If the folder is missing and files may be removed on a check, the user can
                    ' delete the whole parent category. PCat then becomes Nothing, which skips the
                    ' removal, recursion and subfolder steps below. Declining clears Folder, which
                    ' still skips the subfolder insert.
                    If MessageBox.Show(String.Format(clsGlobal.GetLang("FolderOfCategoryDoesNotExist", "Der Ordner der Kategorie {0} existiert nicht!" & vbCrLf & "Möchten Sie die Kategorie {0} Entfernen?", Me), PCat.CategoriesRowByParentCatCat_Cat.Name), "Remove Category", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        RemoveNodesOfParentCategory(PCat, False, False)
                        DBPP.DeleteParentCat(PCat, DTrans, False, False)
                        PCat = Nothing
                    Else
                        PCat.Folder = ""
                    End If
                Else
                    PCat.Folder = ""
                End If
            End If
            If PCat IsNot Nothing AndAlso PCat.RemoveFilesOnCheck Then
                ' Every picture of the category whose file no longer exists is deleted from the
                ' database. If this category is shown in the list, the picture's entry is removed
                ' from the list first.
                For Each pco As dsPP.CategoriesOfPicturesRow In cat.GetCategoriesOfPicturesRows
                    If Not File.Exists(pco.PicturesRow.File) Then
                        If _lvData IsNot Nothing AndAlso cat Is Me._lvData.Category AndAlso Me._lvData.DataItems.ContainsKey(pco.PicturesRow.File) Then
                            Me._lvData.DataItems.RemoveByKey(pco.PicturesRow.File)
                        End If
                        DBPP.DeletePicture(pco.PicturesRow, pco, DTrans, True)
                    End If
                Next
            End If
            ' The flag is lowered only around UpdateAll, so that call sees it False while all
            ' other work here runs with it True.
            DBPP.blnDontUpdate = False

            DBPP.UpdateAll(DTrans)

            DBPP.blnDontUpdate = True

            ' Once the changes are saved, the picture-related tables are emptied and categories
            ' are kept, so memory does not grow across a large recursive run.
            DBPP.Thumbs.Clear()
            DBPP.CategoriesOfPictures.Clear()
            DBPP.Favorites.Clear()
            DBPP.Pictures.Clear()


            If recurse AndAlso PCat IsNot Nothing Then
                ' Child nodes are rebuilt from the database before recursing, so the loop sees
                ' categories as they are now stored.
                GetCategories(n, False, False)

                For Each n1 As TreeNode In n.Nodes
                    UpdateFolder(n1, recurse, prompt, blnCreateNewCategory, blnKeepThumbs, IsSlideShow, Comment, Description, ThumbsFast, DTrans)
                    If clsGlobal.gBLNEsc Then Exit For
                Next
            End If

            If PCat IsNot Nothing AndAlso Not String.IsNullOrEmpty(PCat.Folder) AndAlso PCat.AddFilesOnCheck Then
                If recurse Then
                    ' Subfolders that are not backups and have no child parent category yet are
                    ' imported as new categories with empty comment and description. recurse and
                    ' prompt go by reference, so choices made in that dialog carry over to the
                    ' later subfolders here.
                    Dim arrd() As String = Directory.GetDirectories(F)
                    For Each d As String In arrd
                        If clsGlobal.gBLNEsc Then Exit For
                        If clsGlobal.RegExBak.IsMatch(d) Then Continue For
                        If DBPP.NumChildFolderParentCats(PCat, d, Nothing) = 0 Then InsertFolder(d, PCat, recurse, prompt, True, False, "", "", ThumbsFast, DTrans)
                    Next
                End If
            End If
            ' Only the transaction's owner commits, and nested calls leave it open for the top
            ' call.
            If blnCommmitTransAction Then DTrans.Commit()

        Catch ex As Exception
            ' Rolls back only an owned transaction and wraps the error. Each recursion level adds
            ' its own ApplicationException around the inner one.
            If blnCommmitTransAction Then DTrans.Rollback()
            Throw New ApplicationException("Error in clsPPDataTreeview.UpdateFolder", ex)
        Finally
            If blnCommmitTransAction Then
                DTrans.Dispose()
                DTrans = Nothing
            End If
            If ConnectionOpened Then DBPP.ConPP.Close()
            Cursor = Cursors.Default
            DBPP.blnDontUpdate = False
        End Try
    End Sub


    ''' <summary>
    ''' Matches a picture row by exact, case-sensitive comparison of its file path with the path
    ''' saved in _SearchedPictureFile.
    ''' </summary>
    Private Function FindPictureInCatOPics(ByVal PCatOPicsRow As dsPP.CategoriesOfPicturesRow) As Boolean
        If PCatOPicsRow.PicturesRow.File = Me._SearchedPictureFile Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Imports folder F under ParentCat. recurse and prompt are ByRef, so a user who unticks either
    ''' in the dialog changes the caller's variable too, and later siblings then follow that choice.
    ''' </summary>
    Friend Sub InsertFolder(ByVal F As String, ByVal ParentCat As dsPP.ParentCategoriesRow, Optional ByRef recurse As Boolean = True, Optional ByRef prompt As Boolean = True, Optional ByVal blnCreateNewCategory As Boolean = True, Optional ByVal IsSlideShow As Boolean = False, Optional ByVal Comment As String = "", Optional ByVal Description As String = "", Optional ByVal blnThumbsFast As Boolean = True, Optional ByVal DTrans As SQLite.SQLiteTransaction = Nothing)

        Dim blnCommmitTransAction As Boolean
        Dim pos As Long
        Dim ConnectionOpened As Boolean

        Dim j As Integer

        clsGlobal.gStatus = "clsPPDataTreeview.InsertFolderStart"
        ' The cancel flag is cleared on every entry, including each recursive one, so an earlier
        ' cancel does not block a new insert.
        clsGlobal.gBLNEsc = False
        If clsGlobal.RegExBak.IsMatch(F) Then
            Exit Sub
        End If

        Cursor = Cursors.WaitCursor
        Dim SubName As String = Path.GetFileName(F)
        ' Starts as the parent's own category. It is shown in the dialog, becomes the parent of a
        ' new category, and receives the files when none is created.
        Dim cat As dsPP.CategoriesRow = ParentCat.CategoriesRowByParentCatCat_Cat

        Dim clsThreadInsertOrUpdateItem As clsThreadInsertOrUpdateItem = Nothing

        ' The thread helper exists only in multi-thread mode, and every use of it below sits
        ' behind the same check.
        If _lvData.MultiThread Then clsThreadInsertOrUpdateItem = New clsThreadInsertOrUpdateItem
        If DBPP.ConPP.State = ConnectionState.Closed Then
            DBPP.ConPP.Open()
            ConnectionOpened = True
        End If

        Try
            DBPP.blnDontUpdate = True

            If DTrans Is Nothing Then
                DTrans = DBPP.ConPP.BeginTransaction()
                blnCommmitTransAction = True
            End If

            If prompt Then
                Using f1 As New frmInsertFolder

                    With f1
                        .chkUpdateExif.Checked = Me._blnUpdateExif
                        .Text = clsGlobal.GetLang("InsertFolder", "Ordner ", Me) & " " & F
                        .chkPrompt.Checked = prompt
                        .chkRecurse.Checked = recurse
                        .txtComment.Text = Comment
                        .txtDescription.Text = Description
                        .txtNewCat.Text = SubName
                        .txtExistingCat.Text = cat.Name & " " & clsGlobal.GetLang("TakeExistingCat", "nehmen", Me)
                        .optCreateNewCat.Checked = True
                        .rbtnFast.Checked = blnThumbsFast
                        .rbtnSlow.Checked = Not (blnThumbsFast)
                        If Comment = "" Then .optTakeExifComment.Checked = True Else .optComment.Checked = True
                        If Description = "" Then .optTakeExifDescription.Checked = True Else .optDescription.Checked = True

                        If .ShowDialog() = DialogResult.OK Then
                            prompt = .chkPrompt.Checked
                            recurse = .chkRecurse.Checked
                            blnCreateNewCategory = .optCreateNewCat.Checked
                            If blnCreateNewCategory Then SubName = .txtNewCat.Text
                            Comment = .txtComment.Text
                            Description = .txtDescription.Text
                            If .optTakeExifComment.Checked Then Comment = ""
                            If .optTakeExifDescription.Checked Then Description = ""
                            blnThumbsFast = .rbtnFast.Checked
                            Me._blnUpdateExif = .chkUpdateExif.Checked
                        Else
                            ' On Cancel, Finally still commits the transaction this call began,
                            ' which holds no writes from this call at that point.
                            Return
                        End If

                    End With

                End Using
            Else
                ' Without a dialog, a folder always becomes a new category.
                blnCreateNewCategory = True
            End If


            clsGlobal.SetStatusLabel(clsGlobal.GetLang("InsertingFolder", "Füge ein Ordner ", Me) & F)

            If blnCreateNewCategory Then
                clsGlobal.gStatus = "clsPPDataTreeview.InsertFolder AddCategory"
                ' cat is replaced by the newly created row, so the files below go into the new
                ' category. AddCategory then adds its node to the tree.
                cat = DBPP.AddCategory(SubName, IsSlideShow, F, True, False, cat, ParentCat, DTrans)
                AddCategory(cat, False, False)
                clsGlobal.DoEvents(0)
            End If

            Dim Arr() As String = Directory.GetFiles(F)

            If gStatusProgressbar IsNot Nothing Then
                gStatusProgressbar.Maximum = Arr.GetUpperBound(0) + 1
                gStatusProgressbar.Value = 0
                gStatusProgressbar.Visible = True
            End If
            For Each fi As String In Arr
                If Not clsGlobal.RegExBak.IsMatch(fi) AndAlso Not clsGlobal.RegExThumb.IsMatch(fi) Then
                    If gStatusProgressbar IsNot Nothing Then gStatusProgressbar.Value += 1
                    SetStatusLabel(clsGlobal.GetLang("InsertingFiles", "Füge ein ", Me) & fi)
                    clsGlobal.gStatus = "clsPPDataTreeview.InsertFolder adding file: " & fi
                    Dim lvi As ListViewItem
                    If _lvData IsNot Nothing Then lvi = _lvData.Items(fi) Else lvi = Nothing
                    Dim PCOP As dsPP.CategoriesOfPicturesRow
                    PCOP = Nothing
                    ' Unlike UpdateFolder, every file counts as new here. In a slideshow they get
                    ' consecutive positions starting from the category's next free one.
                    If Not ParentCat.IsSlideShow Then
                        pos = 0
                    Else
                        If pos = 0 Then
                            pos = DBPP.getNextPositionOfCat(cat.ID, DTrans)
                        Else
                            pos += 1
                        End If
                    End If

                    If _lvData.MultiThread Then
                        While clsThreadInsertOrUpdateItem.ActiveThreadCount >= clsGlobal.gmaxThreadCount + 1
                            Thread.Sleep(100)
                            clsGlobal.DoEvents(0)
                        End While
                        clsThreadInsertOrUpdateItem.Start(DBPP, _lvData, cat, ParentCat, fi, True, False, True, True, blnThumbsFast, False, Me._blnUpdateExif, True, Comment, Description, "", lvi, PCOP, pos, Nothing, DTrans)
                    Else
                        clsInsertOrUpdateItem.InsertOrUpdateItem(ParentCat, fi, True, False, True, True, blnThumbsFast, False, Me._blnUpdateExif, True, Comment, Description, "", lvi, PCOP, pos, Nothing, DTrans)
                    End If
                End If
                If clsGlobal.gBLNEsc Then Exit For
            Next
            If _lvData.MultiThread Then
                While clsThreadInsertOrUpdateItem.ActiveThreadCount > 0
                    Thread.Sleep(50)
                    clsGlobal.DoEvents(0)
                    If clsThreadInsertOrUpdateItem.ActiveThreadCount <= 0 Then Exit While
                    If gStatusProgressbar IsNot Nothing Then gStatusProgressbar.Value = gStatusProgressbar.Maximum - clsThreadInsertOrUpdateItem.ActiveThreadCount
                    j += 1
                    If j > 200 Then
                        If MessageBox.Show(clsGlobal.GetLang("WaitingForThreadsToFinishTimeOut", "Es wurde bereits mehr als 10 Sekunden auf das Beenden aller Threads gewartet, " & vbCrLf & "möchten Sie noch länger warten?", ClassName), "Wait", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                            Exit While
                        End If
                        j = 0
                    End If
                End While
            End If
            ' As in UpdateFolder, the flag is dropped only for UpdateAll, and the in-memory
            ' picture tables are then emptied.
            DBPP.blnDontUpdate = False


            clsGlobal.gStatus = "clsPPDataTreeview.InsertFolder UpdateAll"
            DBPP.UpdateAll(DTrans)

            DBPP.blnDontUpdate = True

            DBPP.Thumbs.Clear()
            DBPP.CategoriesOfPictures.Clear()
            DBPP.Favorites.Clear()
            DBPP.Pictures.Clear()

            If gStatusProgressbar IsNot Nothing Then gStatusProgressbar.Visible = False

            ' An owned transaction is committed before recursing and set to Nothing, so each
            ' subfolder then opens and commits its own. A transaction passed in stays shared
            ' across the whole recursion.
            If blnCommmitTransAction Then
                clsGlobal.gStatus = "clsPPDataTreeview.InsertFolder CommitTransAction"
                DTrans.Commit()
                DTrans.Dispose()
                DTrans = Nothing
                blnCommmitTransAction = False
            End If
            GC.Collect()

            If recurse AndAlso Not clsGlobal.gBLNEsc Then
                Dim Arr2() As String = Directory.GetDirectories(F)
                For Each Fi As String In Arr2
                    If clsGlobal.gBLNEsc Then Exit For
                    clsGlobal.gStatus = "clsPPDataTreeview.InsertFolder Recursing dir: " & Fi
                    ' Each subfolder is inserted under the same ParentCat row that this folder
                    ' used.
                    InsertFolder(Fi, ParentCat, recurse, prompt, blnCreateNewCategory, IsSlideShow, Comment, Description, blnThumbsFast, DTrans)
                Next
            End If

        Catch ex As Exception
            ' The flag is cleared after the rollback, so Finally does not also commit.
            If blnCommmitTransAction Then
                DTrans.Rollback()
                DTrans.Dispose()
                blnCommmitTransAction = False
            End If
            Throw New ApplicationException("Error in clsPPDataTreeview.InsertFolder", ex)
        Finally
            ' Reached with the flag still set only after an early return such as a cancelled
            ' dialog, because both the normal path and Catch clear it.
            If blnCommmitTransAction Then
                clsGlobal.gStatus = "clsPPDataTreeview.InsertFolder CommitTransAction"
                DTrans.Commit()
                DTrans.Dispose()
                DTrans = Nothing
                blnCommmitTransAction = False
            End If
            If ConnectionOpened Then DBPP.ConPP.Close()
            Cursor = Cursors.Default
            DBPP.blnDontUpdate = False
        End Try
    End Sub
#End Region

End Class
