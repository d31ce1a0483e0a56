' Imports folders and copies category subtrees into the picture database, and keeps the tree
' view's selection, focus, context-menu and drag state in step with the list view. InsertFolder
' reads a directory listing through clsFTPWebDav, creates a category for it, hands each file to
' clsInsertOrUpdateItem (on worker threads when the list view is multithreaded) and recurses into
' subfolders. InsertAndCopyPCat duplicates a category, its picture links and, optionally, its
' child categories under another parent. Both open DBPP.ConPP if it is closed and start a SQLite
' transaction only when the caller passes none. Nested calls pass that transaction along, so only
' the outermost call commits or rolls back. Status text goes to gStatus and the label, and
' progress to the shared gStatusProgressbar.
Imports clsPPData.clsPPData
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports PictureListView
Imports PictureListView.ucPictureListview

Partial Public Class clsPPDataTreeview
    Inherits System.Windows.Forms.TreeView
    Implements LibBrabeTro.IFrmLang


    ''' <summary>
    ''' New category rows created by InsertAndCopyPCat during one top-level copy. It is reset only
    ''' when blnInternalRecurse is False, so nested calls add to the same list and can skip
    ''' categories they created themselves.
    ''' </summary>
    Private l As System.Collections.ObjectModel.Collection(Of dsPP.CategoriesRow)

    ''' <summary>
    ''' prompt and recurse are ByRef, so a choice made in the dialog of a nested folder flows back
    ''' to the caller and applies to the rest of the parent's entries. Passing DTrans makes this
    ''' call join the caller's transaction and leave commit and rollback to the caller.
    ''' </summary>
    Friend Sub InsertFolder(ByVal ftpProps As clsFTPWebDav.FTPProps, ByVal ParentCat As dsPP.ParentCategoriesRow, Optional ByRef recurse As Boolean = True, Optional ByRef prompt As Boolean = True, Optional ByVal blnCreateNewCategory As Boolean = True, Optional ByVal IsSlideShow As Boolean = False, Optional ByVal Comment As String = "", Optional ByVal Description As String = "", Optional ByVal blnThumbsFast As Boolean = True, Optional ByVal DTrans As SQLite.SQLiteTransaction = Nothing)
        '=== Insert extra Folder in kompletten Kategoriennamen.
        Dim blnDoCommit As Boolean
        ' Slideshow position of the last inserted file. It is local, so each recursive call starts
        ' counting again.
        Dim lngLastPosition As Long
        ' Set only when this call opened the connection, so the Finally block closes only a
        ' connection it opened.
        Dim blnConClosed As Boolean
        ' Counts 50 ms waits while worker threads finish. After 200 of them, about 10 seconds, the
        ' user is asked whether to keep waiting.
        Dim intWaitCounter As Integer
        gStatus = "clsPPDataTreeview.InsertFolderStart"
        gBLNEsc = False

        '===============================================================
        '=== Des Ordners aus KOmplettstring lesen
        Dim strCat As String = ftpProps.FullUri.ToString
        ' A whole folder whose URI matches RegExBak is skipped before any UI, connection or
        ' transaction work.
        If RegExBak.IsMatch(strCat) Then
            Exit Sub
        End If
        Me.Cursor = Cursors.WaitCursor
        Dim Cat As String
        Dim CatRow As dsPP.CategoriesRow
        Cat = System.IO.Path.GetFileName(strCat)
        ' The category that owns ParentCat is the default parent. It is also the "take existing"
        ' option shown in the dialog.
        CatRow = ParentCat.CategoriesRowByParentCatCat_Cat
        Dim clsThreadInsertOrUpdateItem As clsThreadInsertOrUpdateItem = Nothing
        ' One thread helper serves every file of this folder, so the throttle and wait loops below
        ' count its active threads.
        If _lvData.MultiThread Then
            clsThreadInsertOrUpdateItem = New clsThreadInsertOrUpdateItem
        End If

        If DBPP.ConPP.State = ConnectionState.Closed Then
            DBPP.ConPP.Open()
            blnConClosed = True
        End If


        Try
            DBPP.blnDontUpdate = True
            If DTrans Is Nothing Then
                DTrans = DBPP.ConPP.BeginTransaction
                blnDoCommit = True
            End If

            ' The dialog appears only for real folders while prompting is on. A single PDFFile
            ' target, or prompt turned off, always gets a new category (see the Else branch).
            If prompt AndAlso ftpProps.extFileInfo.FileType <> clsFTPWebDav.ExtFileInfo.ExtFileType.PDFFile Then
                Using frm = New frmInsertFolder
                    With frm
                        .chkUpdateExif.Checked = _blnUpdateExif
                        .Text = GetLang("InsertFolder", "Ordner ", Me) & " " & ftpProps.FullUri.ToString
                        .chkPrompt.Checked = prompt
                        .chkRecurse.Checked = recurse
                        .txtComment.Text = Comment
                        .txtDescription.Text = Description
                        .txtNewCat.Text = Cat
                        .txtExistingCat.Text = CatRow.Name & " " & GetLang("TakeExistingCat", "nehmen", Me)
                        .optCreateNewCat.Checked = True
                        .rbtnFast.Checked = blnThumbsFast
                        .rbtnSlow.Checked = Not blnThumbsFast
                        ' An empty Comment preselects the EXIF option, and choosing that option
                        ' empties Comment again. An empty string therefore carries the "take from
                        ' EXIF" choice both ways.
                        If Comment = "" Then
                            .optTakeExifComment.Checked = True
                        Else
                            .optComment.Checked = True
                        End If
                        If Description = "" Then
                            .optTakeExifDescription.Checked = True
                        Else
                            .optDescription.Checked = True
                        End If
                        If frm.ShowDialog = Windows.Forms.DialogResult.OK Then
                            prompt = .chkPrompt.Checked
                            recurse = .chkRecurse.Checked
                            blnCreateNewCategory = .optCreateNewCat.Checked
                            If blnCreateNewCategory Then Cat = .txtNewCat.Text
                            Comment = .txtComment.Text
                            Description = .txtDescription.Text
                            If .optTakeExifComment.Checked Then Comment = ""
                            If .optTakeExifDescription.Checked Then Description = ""
                            blnThumbsFast = .rbtnFast.Checked
                            _blnUpdateExif = .chkUpdateExif.Checked
                        Else
                            ' Cancelling leaves early. The Finally block still commits the
                            ' transaction if this call started it, and restores the cursor and
                            ' connection.
                            Exit Sub
                        End If
                    End With
                End Using
            Else
                blnCreateNewCategory = True
            End If

            SetStatusLabel(GetLang("InsertingFolder", "Füge ein Ordner ", Me) & strCat)

            If blnCreateNewCategory Then
                gStatus = "clsPPDataTreeview.InsertFolder AddCategory"
                ' The new category is written through DTrans first and then shown as a tree node.
                ' DoEvents lets the tree repaint before the long file loop.
                CatRow = DBPP.AddCategory(Cat, IsSlideShow, strCat, True, False, CatRow, ParentCat, DTrans)
                AddCategory(CatRow, False, False)
                DoEvents(0)
            End If

            '=== Neue durch Kategorienamen laufen und einfügen.
            Dim TmpRes() As String
            ' A single PDFFile target is treated as a one-entry listing holding its own name, so
            ' the same loop handles a folder and a single file.
            If ftpProps.extFileInfo.FileType <> clsFTPWebDav.ExtFileInfo.ExtFileType.PDFFile Then
                TmpRes = clsFTPWebDav.ListDirectoryDetails(ftpProps)
            Else
                ReDim TmpRes(0)
                TmpRes(0) = ftpProps.extFileInfo.Name
            End If
            If Not gStatusProgressbar Is Nothing Then
                ' The progress bar maximum is the number of entries. For example, 5 entries give
                ' an upper bound of 4 and a Maximum of 5.
                gStatusProgressbar.Maximum = TmpRes.GetUpperBound(0) + 1
                gStatusProgressbar.Value = 0
                gStatusProgressbar.Visible = True
            End If
            For Each myDirFrameFor As String In TmpRes
                Dim strFile As String
                Dim mystrFileArray As clsFTPWebDav.ExtFileInfo
                If ftpProps.extFileInfo.FileType <> clsFTPWebDav.ExtFileInfo.ExtFileType.PDFFile Then
                    mystrFileArray = New clsFTPWebDav.ExtFileInfo(myDirFrameFor)
                Else
                    mystrFileArray = ftpProps.extFileInfo
                End If
                ' Entries of type PDFFile are inserted as items. Any other entry is treated as a
                ' subfolder and followed only when recurse is set.
                If mystrFileArray.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.PDFFile Then
                    If RegExThumb.IsMatch(mystrFileArray.Name) Then
                        Continue For
                    End If
                    Dim ftpFileInfo As clsFTPWebDav.FTPProps
                    If ftpProps.extFileInfo.FileType <> clsFTPWebDav.ExtFileInfo.ExtFileType.PDFFile Then
                        ' A copy of the folder's FTPProps gets the entry's info and file name, so
                        ' FullUri points at the file and not the folder.
                        ftpFileInfo = New clsFTPWebDav.FTPProps(ftpProps)
                        ftpFileInfo.extFileInfo = mystrFileArray
                        ftpFileInfo.File = mystrFileArray.Name
                    Else
                        ftpFileInfo = ftpProps
                    End If
                    strFile = ftpFileInfo.FullUri.ToString

                    If Not (RegExBak.IsMatch(strFile) OrElse RegExThumb.IsMatch(strFile)) Then
                        ' Guarded so that extra items, such as those added by recursion, cannot
                        ' push Value past Maximum.
                        If Not gStatusProgressbar Is Nothing AndAlso gStatusProgressbar.Value < gStatusProgressbar.Maximum Then gStatusProgressbar.Value += 1
                        SetStatusLabel(GetLang("InsertingFiles", "Füge ein ", Me) & strFile)
                        gStatus = "clsPPDataTreeview.InsertFolder adding file: " & strFile


                        Dim lvItem As ListViewItem = If(_lvData Is Nothing, Nothing, _lvData.Items.Item(strFile))
                        Dim Thumb As dsPP.CategoriesOfPicturesRow = Nothing
                        ' Outside slideshows every item gets position 0. In a slideshow the first
                        ' file asks the database for the category's next free position and later
                        ' files add 1, e.g. 7, 8, 9.
                        If Not ParentCat.IsSlideShow Then
                            lngLastPosition = 0
                        Else
                            If lngLastPosition = 0 Then
                                lngLastPosition = DBPP.getNextPositionOfCat(CatRow.ID, DTrans)
                            Else
                                lngLastPosition += 1
                            End If
                        End If

                        If _lvData.MultiThread Then

                            ' Waits while the active count is at gmaxThreadCount + 1 or more. With
                            ' gmaxThreadCount = 4 at most 5 workers run. DoEvents keeps the UI
                            ' responsive meanwhile.
                            While clsThreadInsertOrUpdateItem.ActiveThreadCount >= gmaxThreadCount + 1
                                Threading.Thread.Sleep(100)
                                DoEvents(0)
                            End While

                            clsThreadInsertOrUpdateItem.Start(DBPP, _lvData, CatRow, ParentCat, strFile, True, False, True, True, blnThumbsFast, False, _blnUpdateExif, True,
                                                             Comment, Description, "", lvItem, Thumb, lngLastPosition, ftpFileInfo, DTrans)
                        Else
                            Dim Picture = clsInsertOrUpdateItem.InsertOrUpdateItem(ParentCat, strFile, True, False, True, True, blnThumbsFast, False, _blnUpdateExif, True,
                                                         Comment, Description, "", lvItem, Thumb, lngLastPosition, ftpFileInfo, DTrans)
                        End If
                    End If

                ElseIf recurse Then
                    ' The subfolder's FTPProps is built from the current folder URI plus the entry
                    ' name, keeping credentials, passive and read-only settings.
                    Dim ftpInfo As New clsFTPWebDav.FTPProps(ftpProps.FullUri, "", mystrFileArray.Name,
                        ftpProps.Credentials, ftpProps.Passive, ftpProps.ReadOnly, mystrFileArray)
                    ' Passes the same ParentCat and transaction. The nested call neither commits
                    ' nor closes the connection it did not open.
                    InsertFolder(ftpInfo, ParentCat, recurse, prompt, blnCreateNewCategory,
                       IsSlideShow, Comment, Description, blnThumbsFast, DTrans)
                    ' The nested call resets blnDontUpdate to False in its Finally block, so it is
                    ' set again before the loop goes on.
                    DBPP.blnDontUpdate = True
                End If
                ' gBLNEsc is cleared at the start of each call. Once it is set, the current folder
                ' stops after the entry in progress, and so do the callers after their recursive
                ' call returns.
                If gBLNEsc Then Exit For
            Next

            If _lvData.MultiThread Then
                ' Waits for all queued workers before UpdateAll runs, so every row they add is
                ' written in this transaction. The progress bar rises as threads finish.
                Do While clsThreadInsertOrUpdateItem.ActiveThreadCount > 0
                    Threading.Thread.Sleep(50)
                    DoEvents(0)
                    ' Rechecks the count after DoEvents, so the progress and timeout handling is
                    ' skipped once the last thread has finished.
                    If clsThreadInsertOrUpdateItem.ActiveThreadCount <= 0 Then Exit Do
                    If Not gStatusProgressbar Is Nothing Then
                        gStatusProgressbar.Value = gStatusProgressbar.Maximum - clsThreadInsertOrUpdateItem.ActiveThreadCount
                    End If
                    intWaitCounter += 1
                    If intWaitCounter > 200 Then
                        If MessageBox.Show(GetLang("WaitingForThreadsToFinishTimeOut", "Es wurde bereits mehr als 10 Sekunden auf das Beenden aller Threads gewartet, " & vbNewLine &
                                                   "möchten Sie noch länger warten?", ClassName),
                                       "Wait", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                            Exit Do
                        End If
                        ' Answering Yes resets the counter, so the question comes back after about
                        ' another 10 seconds.
                        intWaitCounter = 0
                    End If
                Loop
            End If

            ' Updates are allowed only for the UpdateAll call. Then the in-memory Thumbs,
            ' CategoriesOfPictures, Favorites and Pictures tables are emptied, and GC.Collect
            ' frees them after large imports.
            DBPP.blnDontUpdate = False

            '=== Aktualisierung der Datenbankensätze
            gStatus = "clsPPDataTreeview.InsertFolder UpdateAll"
            DBPP.UpdateAll(DTrans)
            DBPP.blnDontUpdate = True
            DBPP.Thumbs.Clear()
            DBPP.CategoriesOfPictures.Clear()
            DBPP.Favorites.Clear()
            DBPP.Pictures.Clear()

            If Not gStatusProgressbar Is Nothing Then gStatusProgressbar.Visible = False

            ' Only the call that began the transaction commits it. The flag is cleared so the
            ' Finally block does not commit twice.
            If blnDoCommit Then
                gStatus = "clsPPDataTreeview.InsertFolder CommitTransAction"
                DTrans.Commit()
                DTrans.Dispose()
                DTrans = Nothing
                blnDoCommit = False
            End If

            GC.Collect()

        Catch ex As Exception
            ' Rolls back only its own transaction and clears the flag so the Finally block skips
            ' its commit. The error is then rethrown wrapped, and the caller's transaction is left
            ' to the caller.
            If blnDoCommit Then
                DTrans.Rollback()
                DTrans.Dispose()
                DTrans = Nothing
                blnDoCommit = False
            End If
            Throw New ApplicationException("Error in clsPPDataTreeview.InsertFolder", ex)
        Finally

            ' Reached with the flag still set only on early exits such as a cancelled dialog. The
            ' transaction is then committed there.
            If blnDoCommit Then
                gStatus = "clsPPDataTreeview.InsertFolder CommitTransAction"
                DTrans.Commit()
                DTrans.Dispose()
                DTrans = Nothing
                blnDoCommit = False
            End If
            If blnConClosed Then
                DBPP.ConPP.Close()
            End If

            Me.Cursor = Cursors.Default
            DBPP.blnDontUpdate = False

        End Try

    End Sub


    ''' <summary>
    ''' Copies ParentCat's category as a new category under ParentParentCat, links every picture of
    ''' the source with its original position, and when recurse is set repeats this for the source's
    ''' child categories. The returned row is the ParentParentCat that the recursion ends with.
    ''' </summary>
    Friend Function InsertAndCopyPCat(ByVal ParentParentCat As dsPP.ParentCategoriesRow, ByVal ParentCat As dsPP.ParentCategoriesRow,
                               Optional ByRef recurse As Boolean = True, Optional ByVal IsSlideShow As Boolean = False,
                               Optional ByVal blnKeepFolderName As Boolean = False, Optional ByRef DTrans As SQLite.SQLiteTransaction = Nothing, Optional ByVal blnInternalRecurse As Boolean = False) As dsPP.ParentCategoriesRow


        Dim blnDoCommit As Boolean
        Dim blnConClosed As Boolean
        gStatus = "clsPPDataTreeview.InsertAndCopyPCat Start"


        Dim Folder As String
        ' With blnKeepFolderName the copy keeps the source folder. Otherwise its folder is empty.
        If blnKeepFolderName Then
            Folder = ParentCat.Folder
        Else
            Folder = ""
        End If

        Dim Cat As String
        Dim ParentCatRow As dsPP.CategoriesRow
        Dim CatRow As dsPP.CategoriesRow
        Dim MyPcat As dsPP.ParentCategoriesRow
        Dim CategoriesOfPicturesRow As dsPP.CategoriesOfPicturesRow
        Dim CoP As dsPP.CategoriesOfPicturesRow
        Cat = ParentCat.CategoriesRowByParentCatCat_Cat.Name
        ParentCatRow = ParentParentCat.CategoriesRowByParentCatCat_Cat
        ' Only the top-level call starts a fresh list. Recursive calls pass blnInternalRecurse =
        ' True and share it.
        If Not blnInternalRecurse Then
            l = New System.Collections.ObjectModel.Collection(Of dsPP.CategoriesRow)
        End If

        If DBPP.ConPP.State = ConnectionState.Closed Then
            DBPP.ConPP.Open()
            blnConClosed = True
        End If

        Try
            ' DTrans is ByRef, so a transaction begun here is disposed and set to Nothing in the
            ' Finally block and never handed back open.
            If DTrans Is Nothing Then
                DTrans = DBPP.ConPP.BeginTransaction
                blnDoCommit = True
            End If

            SetStatusLabel(GetLang("InsertingAndCopiingPCat", "Füge ein Kategorie ", Me) & ParentCat.CategoriesRowByParentCatCat_Cat.Name)

            gStatus = "clsPPDataTreeview.InsertAndCopyPCat Add Category"
            CatRow = DBPP.AddCategory(Cat, IsSlideShow, Folder, True, False, ParentCatRow, ParentParentCat, DTrans)
            MyPcat = ParentParentCat

            gStatusProgressbar.Maximum = ParentCat.CategoriesRowByParentCatCat_Cat.GetCategoriesOfPicturesRows.GetUpperBound(0) + 1
            gStatusProgressbar.Value = 0
            gStatusProgressbar.Visible = True
            gStatus = "clsPPDataTreeview.InsertAndCopyPCat Add Pictures Start"

            ' Loads the source's rows into the dataset through the same transaction before its
            ' picture links are read.
            DBPP.FilldsPPT(ParentCat.CategoriesRowByParentCatParentCat_Cat.ID, ParentCat, DTrans, False, False, False, False, False)
            For Each CoP In ParentCat.CategoriesRowByParentCatCat_Cat.GetCategoriesOfPicturesRows()
                If gStatusProgressbar.Value < gStatusProgressbar.Maximum Then
                    gStatusProgressbar.Value += 1
                End If
                ' Links whose picture row is not loaded are skipped and not copied.
                If CoP.PicturesRow IsNot Nothing Then
                    gStatus = "clsPPDataTreeview.InsertAndCopyPCat Add Picture: " & CoP.PicturesRow.Name
                    CategoriesOfPicturesRow = DBPP.AddPicture(CoP.PicturesRow, CatRow, CoP.Position, DTrans)

                End If
            Next
            gStatus = "clsPPDataTreeview.InsertAndCopyPCat Add Category"
            AddCategory(CatRow, False, False)
            ' Recording the new category lets the recursion below recognise it. If the target lies
            ' inside the source, the fresh copy appears among the source's children and is
            ' skipped, so the copy cannot copy itself without end.
            l.Add(CatRow)

            If recurse Then
                gStatus = "clsPPDataTreeview.InsertAndCopyPCat recurse"
                For Each pCat In ParentCat.CategoriesRowByParentCatCat_Cat.GetParentCategoriesRowsByParentCatParentCat_Cat
                    If Not l.Contains(pCat.CategoriesRowByParentCatCat_Cat) Then
                        gStatus = "clsPPDataTreeview.InsertAndCopyPCat recurse PCat: " & pCat.ID
                        DBPP.FilldsPPT(pCat.CategoriesRowByParentCatCat_Cat.ID, pCat, DTrans, False, False, False, False, False)
                        MyPcat = InsertAndCopyPCat(ParentParentCat, pCat, recurse, IsSlideShow, blnKeepFolderName, DTrans, True)
                        ParentParentCat = MyPcat
                    End If
                Next

            End If

            DoEvents(0)

            ' Only the outermost call hides the progress bar. Nested calls leave it visible for
            ' their caller.
            If Not blnInternalRecurse Then
                gStatusProgressbar.Visible = False
            End If

            If blnDoCommit Then
                DTrans.Commit()
            End If

        Catch ex As Exception
            ' Rollback happens only in the call that owns the transaction. Nested failures
            ' propagate as wrapped exceptions up to that call.
            If blnDoCommit Then
                DTrans.Rollback()
            End If
            Throw New ApplicationException("Error in clsPPDataTreeview.InsertAndCopyPCat", ex)
        Finally

            If blnDoCommit Then
                DTrans.Dispose()
                DTrans = Nothing
            End If

            If blnConClosed Then
                DBPP.ConPP.Close()
            End If

        End Try


        Return MyPcat


    End Function

    Private Sub clsPPDataTreeview_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        ' DBPP is disposed only when this control created it, so an instance supplied from outside
        ' stays alive.
        If _blnDBPPCreated Then DBPP.Dispose()
    End Sub


    ''' <summary>
    ''' Clicks outside a node change nothing. A left click on a data node selects it and clears the
    ''' right-click target. A right click on a data node other than the current _SelNode stores it
    ''' as _RightClickedNode. Any other click clears the target.
    ''' </summary>
    Private Sub clsPPDataTreeview_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        If gShutdown Then Exit Sub
        Dim node As TreeNode = GetNodeAt(e.Location)
        If Not node Is Nothing Then
            If e.Button = MouseButtons.Left AndAlso TypeOf node.Tag Is DataNodeProps Then
                If node IsNot SelectedNode Then
                    SelectedNode = node
                End If
                _RightClickedNode = Nothing
            ElseIf e.Button = MouseButtons.Right AndAlso TypeOf node.Tag Is DataNodeProps AndAlso node IsNot _SelNode Then
                _RightClickedNode = node
            Else
                _RightClickedNode = Nothing
            End If
        End If

    End Sub

    Private Sub CMnuAddPicture_Click(sender As Object, e As EventArgs) Handles CMnuAddPicture.Click
        Dim result As DialogResult

        ' Nothing happens without a selected category, because the chosen files are inserted into
        ' _SelPCat.
        If _SelNode Is Nothing Then
            Exit Sub
        End If

        Using myOpenFileDialoge As New OpenFileDialog
            myOpenFileDialoge.Multiselect = True
            result = myOpenFileDialoge.ShowDialog
            If result = Windows.Forms.DialogResult.OK Then
                For Each file As String In myOpenFileDialoge.FileNames
                    ' Each file is inserted outside any transaction and without a list view item.
                    ' The list view is refreshed once after all files.
                    clsInsertOrUpdateItem.InsertOrUpdateItem(_SelPCat, file, True, False, False, True, True, False, False, False, "", "", "", Nothing, Nothing, 0, Nothing, Nothing)
                Next
                If _lvData IsNot Nothing Then
                    _lvData.OnScrollFinished(False)
                End If
            End If
        End Using


    End Sub


    Private Sub clsPPDataTreeview_LostFocus(sender As System.Object, e As System.EventArgs) Handles Me.LostFocus
        _blnLostFocus = True
        _blnHasFocus = True
    End Sub

    ''' <summary>
    ''' Acts only on the first focus or after a LostFocus, and not while focus handling is
    ''' suppressed or drawing is in progress. If no category is selected, or the list view shows a
    ''' different one, the selection is cleared and TimerGotFocus continues the work.
    ''' </summary>
    Sub clsPPDataTreeview_GotFocus(sender As System.Object, e As System.EventArgs) Handles Me.GotFocus
        If gblnDontSelectFocus Then Exit Sub
        If _ignoreFocus Then Exit Sub
        If clsGrafics.IsDrawing > 0 Then Exit Sub
        If _blnLostFocus OrElse _blnFirstFocus Then
            _blnFirstFocus = False
            _blnLostFocus = False
            If _SelPCat Is Nothing OrElse (_lvData IsNot Nothing AndAlso
                        _lvData.Category IsNot _SelPCat.CategoriesRowByParentCatCat_Cat) Then
                _SelNode = Nothing
                _SelPCat = Nothing
                TimerGotFocus.Start()
            End If
        End If
    End Sub

    Private Sub cMnuDelete_Click(sender As Object, e As EventArgs) Handles cMnuDelete.Click
        If SelectedNode Is Nothing Then Exit Sub

        ' Stops the GotFocus handler from clearing the selection when focus returns from the
        ' confirmation box during the delete.
        _ignoreFocus = True
        Try
            If MessageBox.Show(String.Format(GetLang("reallyDelete", "Möchten Sie wirklich die Kategorie {0} löschen?", Me), SelectedNode.Text),
                               "Delete", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                Dim tnp As DataNodeProps = SelectedNode.Tag
                ' The tree nodes are removed before the database rows are deleted. Errors are
                ' reported through HandleError and not passed on.
                RemoveNodesOfParentCategory(tnp.ParentCategoryRow, False, False)
                gStatusProgressbar.Visible = True
                DBPP.DeleteParentCat(tnp.ParentCategoryRow, Nothing, False, False)
                gStatusProgressbar.Visible = False
            End If
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "")
        Finally
            _ignoreFocus = False
        End Try

    End Sub

    ''' <summary>
    ''' Ends the drag-scroll timer and direction, and sets the drop-target highlight back to white.
    ''' </summary>
    Private Sub clsPPDataTreeview_DragLeave(sender As Object, e As EventArgs) Handles Me.DragLeave
        m_iScrollDir = 0
        TimerTVScroll.Enabled = False
        If _HighlightedNode IsNot Nothing Then
            _HighlightedNode.BackColor = Color.White
        End If
    End Sub

End Class
