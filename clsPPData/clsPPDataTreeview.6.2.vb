' Scans picture folders on disk and brings their files into the category database behind the tree
' view, either re-checking a folder that already belongs to a category (UpdateFolder) or adding a
' new folder as a category (InsertFolder). Both methods follow the same path: open the connection
' if needed, start a transaction only when the caller passed none, optionally ask for settings in
' a dialog, then hand each file to clsInsertOrUpdateItem, either directly or through worker
' threads. Both then call DBPP.UpdateAll and clear the cached tables. Recursive calls receive the
' caller's transaction, so whichever call started it is the one that commits or rolls it back.
' UpdateFolder hands subfolders not yet known to the database to InsertFolder, and both share the
' gBLNEsc cancel flag, DBPP.blnDontUpdate and the _blnUpdateExif setting.
Imports System.Data.SQLite
Imports System.IO
Imports System.Threading

Imports LibBrabeTro.ClsGlobal
Imports PictureListView

Partial Public Class clsPPDataTreeview
    Inherits System.Windows.Forms.TreeView

#Region "Update_Folder"

    ''' <summary>
    ''' When a folder is updated, Categories are searched that are related to the folder in which
    ''' pictures should be inserted and the folder is updated or inserted if prompt is disabled. 
    ''' </summary>
    ''' <param name="n">
    ''' Treenode, where the calling recursion started and is used to find the category in which
    ''' folder has to be inserted.
    ''' </param>
    ''' <param name="recurse">
    ''' Used for updating of sub folders
    ''' </param>
    ''' <param name="prompt">
    ''' Set to false to put in a mode without confirmation.
    ''' </param>
    ''' <param name="blnCreateNewCategory">
    ''' When prompt is set to false it could aslo be set to overwrite the default category 
    ''' </param>
    Private Overloads Sub UpdateFolder(ByVal n As TreeNode, _
                            Optional ByVal recurse As Boolean = True, _
                            Optional ByVal prompt As Boolean = True, _
                            Optional ByVal blnCreateNewCategory As Boolean = False, _
                            Optional ByVal blnKeepThumbs As Boolean = False, _
                            Optional ByVal IsSlideShow As Boolean = False, _
                            Optional ByVal Comment As String = "", _
                            Optional ByVal Description As String = "", _
                            Optional ByVal ThumbsFast As Boolean = True, _
                            Optional ByVal DTrans As SQLiteTransaction = Nothing)
        Dim blnKeepPictureName As Boolean
        Dim clsThreadMngt As New clsThreadInsertOrUpdateItem
        ' The node's Tag must hold a DataNodeProps; its parent category row supplies the folder
        ' and its category row is the one that receives the pictures.
        Dim dNP As DataNodeProps = n.Tag
        Dim PCatRow = dNP.ParentCategoryRow
        Dim CatRow = dNP.CategoryRow

        Dim strFolder As String = dNP.ParentCategoryRow.Folder
        ' The category name proposed in the dialog is the last path segment, e.g. "D:\Fotos\Beach"
        ' gives "Beach"; a path ending in a separator yields an empty name, so the current
        ' category name is used instead.
        Dim strCatFromFolder As String = IO.Path.GetFileName(strFolder)
        If String.IsNullOrEmpty(strCatFromFolder) Then strCatFromFolder = CatRow.Name
        Dim CloseConn As Boolean
        Dim StartTrans As Boolean
        Cursor = Cursors.WaitCursor

        ' An empty folder means nothing on disk is linked to this category, so the method returns
        ' before touching the connection or the update flag.
        If String.IsNullOrEmpty(strFolder) Then
            Cursor = Cursors.Default
            Exit Sub
        End If
        'Diese Variable steuert das Updaten der Pictures/CatToPicDatasets 
        DBPP.blnDontUpdate = True

        ' The connection is closed again in Finally only when this call opened it, so nested calls
        ' leave an outer caller's open connection alone.
        If DBPP.ConPP.State = ConnectionState.Closed Then
            DBPP.ConPP.Open()
            CloseConn = True
        End If

        Try
            Dim lngNextPos As Long
            ' A transaction passed in by a recursive caller is reused; StartTrans records
            ' ownership, so only the call that began the transaction commits, rolls back or
            ' disposes it.
            If DTrans Is Nothing Then
                DTrans = DBPP.ConPP.BeginTransaction
                StartTrans = True
            End If
            SetStatusLabel(GetLang("Updating Folder", "Aktualisiere Ordner", Me) & " " & strFolder)
            If prompt Then    'nachfragen, welche Kategorien verwendet werden sollen
                Using Upd As New frmUpdateFolder
                    With Upd
                        .chkUpdateExif.Checked = _blnUpdateExif
                        .Text = GetLang("UpdateFolder", "Ordner ", Me) & " " & strFolder
                        .txtNewCat.Text = strCatFromFolder
                        .optCreateNewCat.Checked = blnCreateNewCategory
                        .optTakeExistingCat.Checked = Not blnCreateNewCategory
                        .chkPrompt.Checked = prompt
                        .chkRecurse.Checked = recurse
                        .txtExistingCat.Text = CatRow.Name & " " & GetLang("TakeExistingCat", "nehmen", Me)
                        .txtComment.Text = Comment
                        .txtDescription.Text = Description
                        If Comment = "" Then .optKeepComment.Checked = True Else .optComment.Checked = True
                        If Description = "" Then .optKeepDescription.Checked = True Else .optDescription.Checked = True
                        .optKeepPictureName.Checked = True
                        .rbtnFast.Checked = ThumbsFast
                        .rbtnSlow.Checked = Not ThumbsFast
                        ' Cancelling leaves through Exit Sub inside the Try, so Finally still
                        ' disposes the uncommitted transaction this call started, closes the
                        ' connection and resets the cursor and the update flag.
                        If Upd.ShowDialog = DialogResult.OK Then
                            prompt = .chkPrompt.Checked
                            recurse = .chkRecurse.Checked
                            Comment = .txtComment.Text
                            Description = .txtDescription.Text

                            ' An empty Comment or Description means "take it from Exif". The keep
                            ' checks below run afterwards, so a keep choice replaces the text with
                            ' the null-character marker that the insert routine receives.
                            If .optTakeExifComment.Checked Then Comment = ""
                            If .optTakeExifDESCRIPTION.Checked Then Description = ""

                            If .optKeepDescription.Checked Then Description = vbNullChar & "**KEEP**"
                            If .optKeepComment.Checked Then Comment = vbNullChar & "**KEEP**"
                            blnKeepPictureName = .optKeepPictureName.Checked
                            ThumbsFast = .rbtnFast.Checked
                            blnKeepThumbs = .optKeepThumbs.Checked
                            blnCreateNewCategory = .optCreateNewCat.Checked
                            ' A new name is taken from the text box only when it is non-empty;
                            ' otherwise the folder-derived name stays.
                            If blnCreateNewCategory AndAlso Not String.IsNullOrEmpty(.txtNewCat.Text) Then strCatFromFolder = .txtNewCat.Text
                            _blnUpdateExif = .chkUpdateExif.Checked
                        Else
                            Exit Sub
                        End If
                    End With
                End Using
            End If
            ' Choosing a new category here renames the existing category row and its tree node to
            ' the chosen name rather than adding a second category.
            If blnCreateNewCategory AndAlso Not String.IsNullOrEmpty(strCatFromFolder) Then
                'Category is renamed
                CatRow.Name = strCatFromFolder
                DBPP.UpdateDTCat(CatRow, True, DTrans)
                n.Text = strCatFromFolder
            End If
            ' Files are read only when the parent category adds or updates files on check;
            ' otherwise only the removal pass below can act.
            If PCatRow.AddFilesOnCheck OrElse PCatRow.UpdateFilesOnCheck Then
                DBPP.FilldsPPT(CatRow, DTrans, False, False, True)
                Dim Pictures() As String
                If DirectoryExists(strFolder) Then
                    Pictures = Directory.GetFiles(strFolder)
                    'Insert new Pictures
                    If gStatusProgressbar IsNot Nothing Then
                        ' GetUpperBound(0) + 1 equals the file count, and an empty folder gives -1
                        ' + 1 = 0.
                        gStatusProgressbar.Maximum = Pictures.GetUpperBound(0) + 1
                        gStatusProgressbar.Value = 0
                        gStatusProgressbar.Visible = True
                    End If

                    'Checking, which files were already inserted before
                    For Each Picture As String In Pictures
                        ' Files matching RegExBak or RegExThumb are never inserted, but the cancel
                        ' check at the end of the loop still runs for them.
                        If Not RegExBak.IsMatch(Picture) _
                                AndAlso Not RegExThumb.IsMatch(Picture) Then
                            Dim LVItem = If(_lvData Is Nothing, Nothing, _lvData.Items(Picture))
                            Dim CatOPicRow As dsPP.CategoriesOfPicturesRow = Nothing
                            Dim PICRow As dsPP.PicturesRow
                            SetStatusLabel(GetLang("InsertingFiles", "Füge ein ", Me) & Picture)
                            ' The guard keeps Value within Maximum, since assigning a value above
                            ' Maximum to a ProgressBar throws.
                            If gStatusProgressbar IsNot Nothing AndAlso gStatusProgressbar.Value < gStatusProgressbar.Maximum Then gStatusProgressbar.Value += 1
                            Dim NextPos As Long
                            ' Outside a slide show every file gets position 0. In a slide show,
                            ' lngNextPos stays 0 until the first file not yet in the category,
                            ' which fetches the next free position from the database; each later
                            ' new file adds one. For example, a fetched 7 gives new files 7, 8 and
                            ' 9. A file already in the category is passed the latest value.
                            If Not PCatRow.IsSlideShow Then
                                NextPos = 0
                            Else
                                ' Array.FindIndex passes only the row to its predicate, so the
                                ' searched path travels through the _SearchedPictureFile field,
                                ' which must be set just before the call.
                                _SearchedPictureFile = Picture
                                If Array.FindIndex(CatRow.GetCategoriesOfPicturesRows, AddressOf FindPictureInCatOPics) = -1 Then
                                    If lngNextPos = 0 Then
                                        lngNextPos = DBPP.getNextPositionOfCat(CatRow.ID, DTrans)
                                    Else
                                        lngNextPos += 1
                                    End If
                                End If
                                NextPos = lngNextPos
                            End If
                            If _lvData IsNot Nothing AndAlso _lvData.MultiThread Then
                                ' New work waits while gmaxThreadCount + 1 or more threads are
                                ' active, so at most gmaxThreadCount + 1 run at once. DoEvents
                                ' between sleeps keeps the window responding while it waits.
                                While clsThreadMngt.ActiveThreadCount >= gmaxThreadCount + 1
                                    Thread.Sleep(100)
                                    DoEvents(0)
                                End While
                                ' The worker receives the same flags as the single-threaded call
                                ' below, plus the shared transaction and the list view to update.
                                clsThreadMngt.Start(DBPP, _lvData, CatRow, PCatRow, Picture, PCatRow.UpdateFilesOnCheck, Not PCatRow.AddFilesOnCheck,
                                                    True, blnKeepPictureName, ThumbsFast, blnKeepThumbs, _blnUpdateExif, False, Comment, Description, "", LVItem, CatOPicRow, NextPos, Nothing, DTrans)
                            Else
                                PICRow = clsInsertOrUpdateItem.InsertOrUpdateItem(PCatRow, Picture, PCatRow.UpdateFilesOnCheck, Not PCatRow.AddFilesOnCheck, True, blnKeepPictureName, ThumbsFast, blnKeepThumbs, _blnUpdateExif, False, Comment, Description, "", LVItem, CatOPicRow, NextPos, Nothing, DTrans)
                            End If
                        End If
                        If gBLNEsc Then Exit For

                    Next
                    ' After the file loop, the method waits for outstanding workers before
                    ' UpdateAll runs.
                    If _lvData IsNot Nothing AndAlso _lvData.MultiThread Then
                        Dim progTries As Integer
                        While clsThreadMngt.ActiveThreadCount > 0
                            Thread.Sleep(50)
                            DoEvents(0)
                            'cancel loop if thread count is empty
                            If clsThreadMngt.ActiveThreadCount <= 0 Then Exit While
                            ' Progress counts finished work as Maximum minus active threads, e.g.
                            ' 40 files with 3 still running shows 37.
                            If gStatusProgressbar IsNot Nothing Then gStatusProgressbar.Value = gStatusProgressbar.Maximum - clsThreadMngt.ActiveThreadCount
                            progTries += 1
                            ' Each pass sleeps 50 ms, so 200 passes are roughly the ten seconds
                            ' named in the message; answering No leaves the wait while threads may
                            ' still be active.
                            If progTries > 200 Then
                                If MessageBox.Show(GetLang("WaitingForThreadsToFinishTimeOut", "Es wurde bereits mehr als 10 Sekunden auf das Beenden aller Threads gewartet, " & vbCrLf _
                                                   & "möchten Sie noch länger warten?", ClassName), "Wait", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then Exit While
                                progTries = 0
                            End If
                        End While
                    End If

                    If gStatusProgressbar IsNot Nothing Then gStatusProgressbar.Visible = False
                    If _lvData IsNot Nothing Then _lvData.OnScrollFinished(False)
                ElseIf PCatRow.RemoveFilesOnCheck Then
                    ' When the folder is gone and files are removed on check, the user may delete
                    ' the whole parent category. PCatRow is then set to Nothing, which skips the
                    ' removal pass, the recursion and the subfolder insertion below.
                    If MessageBox.Show(String.Format(GetLang("FolderOfCategoryDoesNotExist", "Der Ordner der Kategorie {0} existiert nicht!" + vbCrLf + "Möchten Sie die Kategorie {0} Entfernen?", Me), PCatRow.CategoriesRowByParentCatCat_Cat.Name), "Remove Category",
                     MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        RemoveNodesOfParentCategory(PCatRow, False, False)
                        DBPP.DeleteParentCat(PCatRow, DTrans, False, False)
                        PCatRow = Nothing
                    Else
                        ' Clearing the folder, in either branch, makes the subfolder insertion
                        ' after the label skip this category.
                        PCatRow.Folder = ""
                    End If

                Else
                    PCatRow.Folder = ""
                End If
            End If

            'Lösche evtl. Pictures aus der Datenbank die nicht mehr vorhanden sind
            If PCatRow IsNot Nothing AndAlso PCatRow.RemoveFilesOnCheck Then
                'Tabellen checken ob file noch existiert
                For Each CatOPicsRow As dsPP.CategoriesOfPicturesRow In CatRow.GetCategoriesOfPicturesRows
                    If Not File.Exists(CatOPicsRow.PicturesRow.File) Then

                        ' Items are removed from the list view only when it currently shows this
                        ' category, so other categories' views are left alone.
                        If _lvData IsNot Nothing AndAlso CatRow Is _lvData.Category Then
                            If _lvData.DataItems.ContainsKey(CatOPicsRow.PicturesRow.File) Then
                                _lvData.DataItems.RemoveByKey(CatOPicsRow.PicturesRow.File)
                            End If
                        End If
                        DBPP.DeletePicture(CatOPicsRow.PicturesRow, CatOPicsRow, DTrans, True)
                    End If
                Next
            End If
            ' The update flag is lifted only around UpdateAll, so the collected changes are
            ' written in one pass within the transaction.
            DBPP.blnDontUpdate = False
            DBPP.UpdateAll(DTrans)
            DBPP.blnDontUpdate = True

            ' Clearing the cached tables frees the rows loaded for this folder; each following
            ' folder loads its own through FilldsPPT.
            DBPP.Thumbs.Clear()
            DBPP.CategoriesOfPictures.Clear()
            DBPP.Favorites.Clear()
            DBPP.Pictures.Clear()
            ' Child nodes are updated with the settings chosen in the dialog, so unchecking prompt
            ' once stops all further dialogs in this run. They also get the shared transaction, so
            ' they never commit on their own.
            If recurse AndAlso PCatRow IsNot Nothing Then
                GetCategories(n, False)
                For Each node As TreeNode In n.Nodes
                    UpdateFolder(node, recurse, prompt, blnCreateNewCategory, blnKeepThumbs, IsSlideShow, Comment, Description, ThumbsFast, DTrans)
                    ' Cancelling jumps past the remaining children but still reaches the commit at
                    ' the end of the Try.
                    If gBLNEsc Then GoTo UpdateFolderRet
                Next

            End If
UpdateFolderRet:
            'Ja kein elseif
            If PCatRow IsNot Nothing AndAlso Not String.IsNullOrEmpty(PCatRow.Folder) _
                AndAlso PCatRow.AddFilesOnCheck Then
                ' Only subfolders on disk that no child parent category of PCatRow already points
                ' at are inserted. prompt and recurse are passed ByRef, so choices made in
                ' InsertFolder's dialog carry back into this loop.
                If recurse Then
                    Dim Folders() As String
                    Folders = Directory.GetDirectories(strFolder)
                    For Each Folder As String In Folders
                        If gBLNEsc Then Exit For
                        If Not RegExBak.IsMatch(Folder) Then
                            If DBPP.NumChildFolderParentCats(PCatRow, Folder, Nothing) = 0 Then
                                InsertFolder(Folder, PCatRow, recurse, prompt, , False, , , ThumbsFast, DTrans)
                            End If
                        End If
                    Next
                End If
            End If
            ' The commit comes after all recursion and insertion, so a failure anywhere in the
            ' tree rolls back everything this call started.
            If StartTrans Then DTrans.Commit()
        Catch ex As Exception
            If StartTrans Then DTrans.Rollback()
            ' The original exception is wrapped with the class and method name, and callers
            ' receive it as an ApplicationException.
            Throw New ApplicationException("Error in " & ClassName & ".UpdateFolder", ex)
        Finally
            If StartTrans Then
                DTrans.Dispose()
                DTrans = Nothing
            End If
            If CloseConn Then DBPP.ConPP.Close()
            Cursor = Cursors.Default
            ' The update flag is always reset on exit, including after a cancel or an error.
            DBPP.blnDontUpdate = False
        End Try
    End Sub
    ''' <summary>
    ''' Predicate for Array.FindIndex in UpdateFolder: matches a category row whose picture file
    ''' equals the path stored in _SearchedPictureFile.
    ''' </summary>
    Private Function FindPictureInCatOPics(ByVal PCatOPicsRow As dsPP.CategoriesOfPicturesRow) As Boolean
        If PCatOPicsRow.PicturesRow.File = _SearchedPictureFile Then Return True
        Return False
    End Function
    ''' <summary>
    ''' all Pictures of strFolder and its SubFolders are inserted into the ParentCat Category. 
    ''' SubFolders take the sub category of ParentCat as well.
    ''' </summary>
    ''' <param name="F">Folder of Pictures to be inserted</param>
    ''' <param name="ParentCat">ParentCategory in which Pictures are inserted</param>
    Friend Sub InsertFolder(ByVal F As String, _
                            ByVal ParentCat As dsPP.ParentCategoriesRow, _
                            Optional ByRef recurse As Boolean = True, _
                            Optional ByRef prompt As Boolean = True, _
                            Optional ByVal blnCreateNewCategory As Boolean = True,
                            Optional ByVal IsSlideShow As Boolean = False, _
                            Optional ByVal Comment As String = "", _
                            Optional ByVal Description As String = "", _
                            Optional blnThumbsFast As Boolean = True, _
                            Optional ByVal DTrans As SQLiteTransaction = Nothing)
        ' gStatus is overwritten at each stage with the current step, and for the loops with the
        ' file or folder being worked on.
        gStatus = "clsPPDataTreeview.InsertFolderStart"
        ' The cancel flag is cleared on every call, including recursive ones, so a cancel stops
        ' only the loop that checks it.
        gBLNEsc = False
        ' Folders matching RegExBak are skipped before any cursor, connection or transaction
        ' change.
        If RegExBak.IsMatch(F) Then Exit Sub
        Dim CloseConn As Boolean
        Dim StartTrans As Boolean
        Cursor = Cursors.WaitCursor
        Dim strCat As String = Path.GetFileName(F)
        ' By default pictures go into the parent category's own category; StartCat is replaced
        ' when a new category is created below.
        Dim StartCat As dsPP.CategoriesRow = ParentCat.CategoriesRowByParentCatCat_Cat
        Dim clsThreadMngt As clsThreadInsertOrUpdateItem = Nothing
        ' The thread manager exists only in multi-threaded list view mode, the only case in which
        ' it is used.
        If _lvData IsNot Nothing AndAlso _lvData.MultiThread Then
            clsThreadMngt = New clsThreadInsertOrUpdateItem
        End If
        If DBPP.ConPP.State = ConnectionState.Closed Then
            DBPP.ConPP.Open()
            CloseConn = True
        End If
        Try
            'Diese Variable steuert das Updaten der Pictures/CatToPicDatasets 
            DBPP.blnDontUpdate = True
            If DTrans Is Nothing Then
                DTrans = DBPP.ConPP.BeginTransaction
                StartTrans = True
            End If

            ' Changes to prompt and recurse are written back through ByRef, so callers and later
            ' recursive calls see them.
            If prompt Then    'nachfragen, welche Kategorien verwendet werden sollen
                Using Ins As New frmInsertFolder
                    With Ins
                        .chkUpdateExif.Checked = _blnUpdateExif
                        .Text = GetLang("InsertFolder", "Ordner ", Me) & " " & F
                        .chkPrompt.Checked = prompt
                        .chkRecurse.Checked = recurse
                        .txtComment.Text = Comment
                        .txtDescription.Text = Description
                        .txtNewCat.Text = strCat
                        .txtExistingCat.Text = StartCat.Name & " " & GetLang("TakeExistingCat", "nehmen", Me)
                        .optCreateNewCat.Checked = True
                        .rbtnFast.Checked = blnThumbsFast
                        .rbtnSlow.Checked = Not blnThumbsFast

                        If Comment = "" Then .optTakeExifComment.Checked = True Else .optComment.Checked = True
                        If Description = "" Then .optTakeExifDescription.Checked = True Else .optDescription.Checked = True

                        If Ins.ShowDialog = DialogResult.OK Then
                            prompt = .chkPrompt.Checked
                            recurse = .chkRecurse.Checked
                            blnCreateNewCategory = .optCreateNewCat.Checked
                            If blnCreateNewCategory Then strCat = .txtNewCat.Text
                            Comment = .txtComment.Text
                            Description = .txtDescription.Text
                            If .optTakeExifComment.Checked Then Comment = ""
                            If .optTakeExifDescription.Checked Then Description = ""

                            blnThumbsFast = .rbtnFast.Checked
                            _blnUpdateExif = .chkUpdateExif.Checked
                        Else
                            ' On cancel the method leaves through Exit Sub while StartTrans is
                            ' still True, so Finally commits the transaction this call began.
                            Exit Sub
                        End If
                    End With
                End Using
            Else
                ' Without a dialog a new category is always created, whatever the caller passed.
                blnCreateNewCategory = True
            End If
            SetStatusLabel(GetLang("InsertingFolder", "Füge ein Ordner ", Me) & F)
            If blnCreateNewCategory Then
                gStatus = "clsPPDataTreeview.InsertFolder AddCategory"
                'Insert
                StartCat = DBPP.AddCategory(strCat, IsSlideShow, F, True, False, StartCat, ParentCat, DTrans)
                AddCategory(StartCat, False, False)
                DoEvents(0)        'handle KeyDowns
            End If

            Dim Pictures() As String
            ' Only files directly in F are read here; subfolders are handled by the recursion at
            ' the end.
            Pictures = Directory.GetFiles(F)
            If gStatusProgressbar IsNot Nothing Then
                gStatusProgressbar.Maximum = Pictures.GetUpperBound(0) + 1
                gStatusProgressbar.Value = 0
                gStatusProgressbar.Visible = True
            End If
            Dim lngNextPos As Long
            For Each Picture As String In Pictures
                If Not RegExBak.IsMatch(Picture) AndAlso Not RegExThumb.IsMatch(Picture) Then
                    If gStatusProgressbar IsNot Nothing Then gStatusProgressbar.Value += 1
                    SetStatusLabel(GetLang("InsertingFiles", "Füge ein ", Me) & Picture)
                    gStatus = "clsPPDataTreeview.InsertFolder adding file: " & Picture
                    Dim LVItem = If(_lvData Is Nothing, Nothing, _lvData.Items(Picture))
                    Dim CatOPicRow As dsPP.CategoriesOfPicturesRow = Nothing
                    Dim PICRow As dsPP.PicturesRow
                    Dim NextPos As Long
                    ' Unlike UpdateFolder, every file in a slide show gets the next consecutive
                    ' position, with no check for files already in the category. The choice
                    ' follows ParentCat.IsSlideShow, not the IsSlideShow parameter.
                    If Not ParentCat.IsSlideShow Then
                        NextPos = 0
                    Else
                        If lngNextPos = 0 Then
                            lngNextPos = DBPP.getNextPositionOfCat(StartCat.ID, DTrans)
                        Else
                            lngNextPos += 1
                        End If
                        NextPos = lngNextPos
                    End If
                    If _lvData IsNot Nothing AndAlso _lvData.MultiThread Then
                        While clsThreadMngt.ActiveThreadCount >= gmaxThreadCount + 1
                            Thread.Sleep(100)
                            DoEvents(0)
                        End While
                        ' Insertion here always adds files and keeps picture names, and never
                        ' keeps existing thumbnails; only the thumbnail speed, Exif setting,
                        ' comment and description come from the caller or the dialog.
                        clsThreadMngt.Start(DBPP, _lvData, StartCat, ParentCat, Picture, True, False,
                                            True, True, blnThumbsFast, False, _blnUpdateExif, True, Comment, Description, "", LVItem, CatOPicRow, NextPos, Nothing, DTrans)
                    Else
                        PICRow = clsInsertOrUpdateItem.InsertOrUpdateItem(ParentCat, Picture, True, False, True, True, blnThumbsFast, False, _blnUpdateExif, True, Comment, Description, "", LVItem, CatOPicRow, NextPos, Nothing, DTrans)
                    End If
                End If
                If gBLNEsc Then Exit For
            Next
            If _lvData IsNot Nothing AndAlso _lvData.MultiThread Then
                Dim progTries As Integer
                While clsThreadMngt.ActiveThreadCount > 0
                    Thread.Sleep(50)
                    DoEvents(0)
                    'cancel loop if thread count is empty
                    If clsThreadMngt.ActiveThreadCount <= 0 Then Exit While
                    If gStatusProgressbar IsNot Nothing Then gStatusProgressbar.Value = gStatusProgressbar.Maximum - clsThreadMngt.ActiveThreadCount
                    progTries += 1
                    If progTries > 200 Then
                        If MessageBox.Show(GetLang("WaitingForThreadsToFinishTimeOut", "Es wurde bereits mehr als 10 Sekunden auf das Beenden aller Threads gewartet, " & vbCrLf _
                                           & "möchten Sie noch länger warten?", ClassName), "Wait", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then Exit While
                        progTries = 0
                    End If
                End While
            End If
            ' As in UpdateFolder, UpdateAll runs once with the flag lifted, after all files and
            ' workers are done, before the cached tables are cleared.
            DBPP.blnDontUpdate = False
            gStatus = "clsPPDataTreeview.InsertFolder UpdateAll"
            DBPP.UpdateAll(DTrans)
            DBPP.blnDontUpdate = True
            DBPP.Thumbs.Clear()
            DBPP.CategoriesOfPictures.Clear()
            DBPP.Favorites.Clear()
            DBPP.Pictures.Clear()
            If gStatusProgressbar IsNot Nothing Then gStatusProgressbar.Visible = False
            ' A transaction this call owns is committed before subfolders are visited. DTrans then
            ' becomes Nothing, so each recursive call starts and commits its own; a transaction
            ' passed in by the caller is kept and shared instead.
            If StartTrans Then
                gStatus = "clsPPDataTreeview.InsertFolder CommitTransAction"
                DTrans.Commit()
                DTrans.Dispose()
                DTrans = Nothing
                StartTrans = False
            End If
            GC.Collect()
            ' Each subfolder is inserted with the same ParentCat, so its new category hangs under
            ' the parent category's own category, not under the category just created for F.
            If recurse AndAlso Not gBLNEsc Then
                Dim Folders() As String
                Folders = Directory.GetDirectories(F)
                For Each Folder As String In Folders
                    If gBLNEsc Then Exit For
                    gStatus = "clsPPDataTreeview.InsertFolder Recursing dir: " & Folder
                    InsertFolder(Folder, ParentCat, recurse, prompt, blnCreateNewCategory, IsSlideShow, Comment, Description, blnThumbsFast, DTrans)
                Next
            End If
        Catch ex As Exception
            ' StartTrans is set False after the rollback so Finally does not try to commit the
            ' rolled-back transaction.
            If StartTrans Then
                DTrans.Rollback()
                DTrans.Dispose()
                DTrans = Nothing
                StartTrans = False
            End If
            Throw New ApplicationException("Error in " & ClassName & ".InsertFolder", ex)
        Finally
            ' StartTrans is still True here only on the cancel path, because the normal path and
            ' the Catch both clear it.
            If StartTrans Then
                gStatus = "clsPPDataTreeview.InsertFolder CommitTransAction"
                DTrans.Commit()
                DTrans.Dispose()
                DTrans = Nothing
                StartTrans = False
            End If
            If CloseConn Then DBPP.ConPP.Close()
            Cursor = Cursors.Default
            DBPP.blnDontUpdate = False
        End Try
    End Sub
#End Region

End Class
