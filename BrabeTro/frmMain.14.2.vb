' Implements forward navigation through the folder history, cut and paste, and the copy-or-move
' routine that paste relies on. Forward advances the history index and reselects the matching node
' in the folder tree, the data tree or an FTP listing, with _blnDontAddFolder held while the
' selection changes. Cut stores the selected names in cutFileList and on the clipboard and sets
' _blnCut. Paste compares the clipboard with that list to choose between move and copy before
' calling CopyOrMoveFiles, while pasted images and FTP items go into the list view instead. Each
' change is recorded with AddToUndo, and Option Compare Text makes the = and <> string tests
' case-insensitive.
Option Compare Text
Imports System.Collections.Specialized
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsErrorHandling
Imports prjFTP
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Sub ForwardToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ForwardToolStripButton.Click
        ' Runs only when a later history entry exists; with Folders.Count = 3 and iFolder = 1 the
        ' index moves to 2.
        If iFolder < Folders.Count - 1 Then
            Try
                ' The flag stays set while the tree selection changes, and the Finally block
                ' clears it again even when the entry turns out to be invalid.
                _blnDontAddFolder = True
                iFolder += 1
                If iFolder > 0 Then BackToolStripButton.Enabled = True
                Dim s As String = Folders(iFolder).Path
                Dim _ftpProps As clsFTPWebDav.FTPProps = Folders(iFolder).ftpProps
                If Not String.IsNullOrEmpty(s) Then
                    ' An entry containing the "#PCat#" marker belongs to the data tree rather than
                    ' the folder tree.
                    If s.IndexOf("#PCat#") = -1 Then
                        Dim tn() As TreeNode = clsTV.Nodes.Find(s, True)
                        If tn.GetUpperBound(0) <> -1 Then
                            Dim TV As TreeNode = tn(0)
                            clsTV.Select()
                            clsTV.SelectedNode = TV
                            ' Lets pending UI messages from the selection change be processed
                            ' before the selected image path is restored below.
                            DoEvents(0)
                        End If
                    Else
                        ' Substring(6) drops six characters, the marker's length when it leads the
                        ' string, so "#PCat#12" is looked up as key "Node12".
                        Dim tn() As TreeNode = clsTVData.Nodes.Find("Node" & s.Substring(6), True)
                        If tn.GetUpperBound(0) <> -1 Then
                            Dim tv As TreeNode = tn(0)
                            clsTVData.Select()
                            clsTVData.SelectedNode = tv
                            DoEvents(0)
                        End If
                    End If
                ElseIf _ftpProps IsNot Nothing Then
                    ' An FTP entry is looked up in the folder tree by its URI with the trailing
                    ' slash removed, matching how such nodes are keyed.
                    Dim tn() As TreeNode = clsTV.Nodes.Find(LibBrabeTro.clsFTPWebDav.RemoveLastSlash(_ftpProps.FullUri.ToString), True)
                    If tn.GetUpperBound(0) <> -1 Then
                        Dim tv As TreeNode = tn(0)
                        clsTV.Select()
                        clsTV.SelectedNode = tv
                    Else
                        ' With no tree node for the URI, the listing is loaded straight into the
                        ' list view and the form title shows the URI.
                        Me.Text = _ftpProps.FullUri.ToString
                        Listview.LoadFTPDir(_ftpProps, Listview.ShowSubFolders, 2)
                    End If
                Else
                    ' An entry with neither a path nor FTP properties cannot be shown; the
                    ' exception leaves this handler after the Finally block has run.
                    Throw New ApplicationException("Invalid Folder")
                End If
                ' Restores the image that was selected when this folder was recorded, so the same
                ' item is reselected.
                If Not String.IsNullOrEmpty(Folders(iFolder).selImagePath) Then
                    Listview.SelImagePath = Folders(iFolder).selImagePath
                End If
            Finally
                _blnDontAddFolder = False
            End Try
        End If
        LastFolder = ""
        ' Disables Forward once the last entry is reached; with Folders.Count = 3 this happens
        ' when iFolder reaches 2.
        If iFolder >= Folders.Count - 1 Then ForwardToolStripButton.Enabled = False
    End Sub
    ''' <summary>
    ''' Cuts either the selected list items or, when the tree has focus, the selected tree node,
    ''' marking the names for a later move.
    ''' </summary>
    Private Sub CutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CutToolStripMenuItem.Click
        Dim FileListStringCollection As New StringCollection
        If Not _tvIsSelected Then
            Dim li As ListViewItem
            ' In virtual mode the selection is read from the list's own ColSelected collection
            ' instead of SelectedItems.
            If Listview.VirtualMode Then
                For Each li In Listview.ColSelected
                    FileListStringCollection.Add(li.Name)
                Next
            Else
                For Each li In Listview.SelectedItems
                    FileListStringCollection.Add(li.Name)
                Next
            End If
            If FileListStringCollection.Count > 0 Then
                ' Cut and copy are exclusive, so the copy list is emptied and the list view is
                ' given the same collection objects.
                copyFileList.Clear()
                cutFileList = FileListStringCollection
                Listview.copyFileList = copyFileList
                Listview.cutFileList = cutFileList
                gStatus = "frmMain.CutToolStripMenuItem_Click SetFileDropList"
                Clipboard.SetFileDropList(FileListStringCollection)
                ' With exactly one item selected and an image held in its tag, the image is placed
                ' on the clipboard as well.
                If FileListStringCollection.Count = 1 AndAlso Me.Listview.SelLVItem IsNot Nothing Then
                    Dim LVIP As LVItemProps = Me.Listview.SelLVItem.Tag
                    If LVIP.Img IsNot Nothing Then
                        Clipboard.SetImage(LVIP.Img)
                    End If
                End If
                _blnCut = True
                Listview.blnCut = True
                PasteToolStripMenuItem.Enabled = True
            End If
        Else
            ' In the tree branch the node's Name serves as the path placed in the drop list.
            If clsTV.SelectedNode IsNot Nothing Then
                FileListStringCollection.Add(clsTV.SelectedNode.Name)
                copyFileList.Clear()
                cutFileList = FileListStringCollection
                gStatus = "frmMain.CutToolStripMenuItem_Click SetFileDropList TV"
                Clipboard.SetFileDropList(FileListStringCollection)
                _blnCut = True
                PasteToolStripMenuItem.Enabled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Pastes one of three clipboard formats: a file drop list, a bitmap, or FTP data placed there
    ''' by this program.
    ''' </summary>
    Private Sub PasteToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PasteToolStripMenuItem.Click
        gStatus = "frmMain.PasteToolStripMenuItem_Click Start"
        Try
            Me.Cursor = Cursors.WaitCursor
            If Clipboard.ContainsFileDropList Then
                gStatus = "frmMain.PasteToolStripMenuItem_Click GetFileDropList"
                Dim p As StringCollection = Clipboard.GetFileDropList
                ' A pending cut stays a move only if the clipboard still holds exactly the cut
                ' list; if the clipboard was replaced elsewhere, the paste becomes a copy.
                If _blnCut Then _blnCut = StringCollectionEquals(p, cutFileList)
                gStatus = "frmMain.PasteToolStripMenuItem_Click CopyOrMoveFiles"
                ' No target path is passed, so CopyOrMoveFiles falls back to the current folder
                ' _curPath.
                CopyOrMoveFiles(p, _blnCut, Nothing, False, enumCopyMove.Copy)
                cutFileList.Clear()
                copyFileList.Clear()
                ' After a move the source files no longer exist, so the clipboard is cleared to
                ' prevent a second paste of them.
                If _blnCut Then Clipboard.Clear()
            ElseIf Clipboard.ContainsImage Then
                gStatus = "frmMain.PasteToolStripMenuItem_Click GetImage"
                Dim img As Image = Clipboard.GetImage
                ' Only an image with a positive width and height is inserted.
                If img IsNot Nothing AndAlso img.Width > 0 AndAlso img.Height > 0 Then
                    gStatus = "frmMain.PasteToolStripMenuItem_Click InsertLVItem"
                    ' Selection state is captured before the insert changes it, so the undo entry
                    ' can restore the previous selection.
                    Dim SelImagePath As String = Listview.SelImagePath
                    Dim SelLVItem As ListViewItem = Listview.SelLVItem
                    Dim _li As ListViewItem = Listview.InsertLVItem(img, False, True, True, Nothing, Nothing, Listview.GetInsertPath("", "PasteImage.jpg", False, True), False)
                    AddToUndo(_li.Name, "", GetLang("Create", "Erstellen", "general"), clsUndo.EnumActionType.CreateNewImage, SelLVItem, SelImagePath, Nothing, False, Nothing, "")
                End If
            Else
                If Clipboard.GetDataObject.GetDataPresent(GetType(clsFTPWebDav.FTPProps)) Then
                    ' FTP folder data goes to the tree, which moves it if the list view last
                    ' performed a cut and copies it otherwise.
                    clsTV.InsertDataObject(Clipboard.GetDataObject, If(Listview.blnCut, enumCopyMove.Move, enumCopyMove.Copy), Listview.path)
                ElseIf Clipboard.GetDataObject.GetDataPresent(GetType(clsPictureFTPListview.clsColFTPLVItems)) Then
                    Dim f As clsPictureFTPListview.clsColFTPLVItems
                    f = Clipboard.GetDataObject.GetData(GetType(clsPictureFTPListview.clsColFTPLVItems))
                    ' If the clipboard object cannot be read back, the list view's own collection
                    ' of copied FTP items is used in its place.
                    If f Is Nothing Then
                        gStatus = "frmMain.PasteToolStripMenuItem_Click Clipboard empty!"
                        f = Listview.colCopyFTP
                    End If

                    Dim fit As clsPictureFTPListview.FTPLVItem
                    For Each fit In f

                        ' A non-empty File marks a single remote file; an empty one marks a
                        ' directory, handled in the Else branch.
                        If fit.FTPProps.File <> "" Then
                            Try
                                clsFTPWebDav.Download(IO.Path.Combine(Listview.path, fit.FTPProps.GetFile), fit.FTPProps)
                                AddToUndo(IO.Path.Combine(Listview.path, fit.FTPProps.GetFile), "", GetLang("Create", "Erstellen", "general"), clsUndo.EnumActionType.Rename, Listview.SelLVItem, Listview.SelImagePath, Nothing, False, Nothing, "")
                            Catch _ex As Net.WebException
                                Try
                                    Dim LVIP As LVItemProps = fit.Tag
                                    If LVIP.Img IsNot Nothing Then
                                        Try
                                            ' The undo entry is added before the insert; if the
                                            ' insert throws, the entry is removed again and the
                                            ' rethrown error reaches the outer Catch, which shows
                                            ' it and moves to the next item.
                                            AddToUndo(IO.Path.Combine(Listview.path, fit.FTPProps.File), "", GetLang("Create", "Erstellen", "general"), clsUndo.EnumActionType.CreateNewImage, Listview.SelLVItem, Listview.SelImagePath, Nothing, False, Nothing, "")
                                            Listview.InsertLVItem(LVIP.Img, False, True, True, Nothing, Nothing, IO.Path.Combine(Listview.path, fit.FTPProps.GetFile), False).EnsureVisible()
                                        Catch ex As Exception
                                            Undo.RemoveAt(Undo.Count - 1)
                                            Throw ex
                                        End Try
                                    Else
                                        MsgBox(_ex.Message)
                                        ' Continue For skips the deletion below, so an item that
                                        ' failed to paste is not removed from its source even on a
                                        ' cut.
                                        Continue For
                                    End If
                                Catch _ex2 As Exception
                                    MsgBox(_ex2.Message)
                                    Continue For
                                End Try
                            End Try
                        Else
                            clsFTPWebDav.DownloadDirectory(Listview.path, fit.FTPProps, True)
                            AddToUndo(IO.Path.Combine(Listview.path, fit.FTPProps.GetFile), "", GetLang("Create", "Erstellen", "general"), clsUndo.EnumActionType.Rename, Listview.SelLVItem, Listview.SelImagePath, Nothing, False, Nothing, "")
                        End If
                        ' On a cut, each remote item that was pasted is deleted from the FTP list
                        ' afterwards.
                        If f.blnCut Then
                            Listview.DeleteFTPLVItem(fit, Nothing)
                        End If
                    Next
                    ' Refreshes the list view after all items are pasted, and paste is disabled
                    ' until the next cut or copy.
                    Listview.OnScrollFinished(False)
                    PasteToolStripMenuItem.Enabled = False
                End If
            End If
        Catch ex As Exception
            HandleError(ex, "frmMain.PasteToolStripMenuItem_Click")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub
    ''' <summary>
    ''' Copies or moves each file and directory in fdl into path. With more than one entry, the
    ''' individual undo entries are grouped under a single parent. CopySuccessful reflects the
    ''' outcome of the last entry that was processed.
    ''' </summary>
    Private Sub CopyOrMoveFiles(ByVal fdl As StringCollection,
                                ByVal blnCut As Boolean,
                                Optional ByVal path As String = Nothing,
                                Optional ByRef CopySuccessful As Boolean = False,
                                Optional ByVal CopyOrMove As enumCopyMove = enumCopyMove.Copy)
        gStatus = "frmMain CopyOrMoveFiles Start"
        ' A null or empty target falls back to _curPath; if that is empty too, the exception is
        ' thrown before the Try block, so the caller must handle it.
        If String.IsNullOrEmpty(path) Then path = _curPath
        If String.IsNullOrEmpty(path) Then Throw New ApplicationException("path is empty or null!")
        Try
            Dim strDesc As String, ActionType As clsUndo.EnumActionType
            Dim strPath As String
            Dim _UndoMain As clsUndo
            ' For several entries a parent undo item is created first, and each per-file entry
            ' below is attached to it through _UndoMain.
            If fdl.Count > 1 Then
                If blnCut OrElse CopyOrMove = enumCopyMove.Move Then
                    strDesc = GetLang("Move", "Verschieben", "general")
                    ActionType = clsUndo.EnumActionType.MoveImage
                Else
                    strDesc = GetLang("Copy", "Kopieren", "general")
                    ActionType = clsUndo.EnumActionType.CopyImage
                End If
                gStatus = "frmMain CopyOrMoveFiles " & strDesc
                _UndoMain = AddToUndo("", "", strDesc, ActionType, Listview.SelLVItem, Listview.SelImagePath, Nothing, True, Nothing, "")
            Else
                _UndoMain = Nothing
            End If
            Me.Cursor = Cursors.WaitCursor
            gStatusProgressbar.Visible = True
            ' One progress step per entry; the increments below are guarded so Value never exceeds
            ' Maximum, and entries that fail or are skipped add no step.
            gStatusProgressbar.Maximum = fdl.Count
            gStatusProgressbar.Value = gStatusProgressbar.Minimum
            For Each strFile As String In fdl
                If DirectoryExists(strFile) Then
                    strPath = IO.Path.Combine(path, IO.Path.GetFileName(strFile))
                    ' If a folder with the same name already exists in the target, GetcopyDir
                    ' supplies another name rather than merging into it.
                    If DirectoryExists(strPath) Then strPath = GetcopyDir(path, IO.Path.GetFileName(strFile))
                    Try
                        gStatus = "frmMain CopyOrMoveFiles CopyDirectory " & strFile
                        If blnCut OrElse CopyOrMove = enumCopyMove.Move Then
                            ' The False argument means existing files are not overwritten; any
                            ' failure is reported and the loop goes on with the next entry.
                            My.Computer.FileSystem.MoveDirectory(strFile, strPath, False)
                        Else
                            My.Computer.FileSystem.CopyDirectory(strFile, strPath, False)
                        End If
                        If gStatusProgressbar.Value < gStatusProgressbar.Maximum Then gStatusProgressbar.Value += 1
                        CopySuccessful = True
                        If blnCut OrElse CopyOrMove = enumCopyMove.Move Then
                            strDesc = GetLang("Move", "Verschieben", "general")
                            ActionType = clsUndo.EnumActionType.MoveImage
                        Else
                            strDesc = GetLang("Copy", "Kopieren", "general")
                            ActionType = clsUndo.EnumActionType.CopyImage
                        End If
                        ' The source path is passed as the last argument alongside the new path,
                        ' which gives undo both ends of the operation.
                        AddToUndo(strPath, "", strDesc, ActionType, Nothing, Nothing, _UndoMain, False, Nothing, strFile)
                        Continue For
                    Catch ex As Exception
                        CopySuccessful = False
                        MsgBox(ex.Message)
                        Continue For
                    End Try
                End If
                ' The list item is looked up by using the full path as its key; a file with no
                ' list item gets LVI = Nothing.
                Dim li As ListViewItem = Listview.Items.Item(strFile)
                Dim LVI As LVItemProps
                If li IsNot Nothing Then
                    LVI = li.Tag
                Else
                    LVI = Nothing
                End If
                ' An image held only in memory, with no file on disk yet, cannot be copied by the
                ' file system and is handled inside the list view.
                If Not IO.File.Exists(strFile) AndAlso LVI IsNot Nothing AndAlso LVI.Img IsNot Nothing Then 'Not saved check
                    If blnCut Then
                        gStatus = "frmMain CopyOrMoveFiles InsertLVItem by renaming"
                        ' A cut of an unsaved image just renames the item to the target path and
                        ' updates the unsaved and checked collections, which are keyed by the old
                        ' name.
                        li.Name = Listview.GetInsertPath(path, IO.Path.GetFileName(strFile), False, False)
                        LVI.Path = li.Name
                        If Listview.colUnsavedItems.Contains(strFile) Then
                            Listview.colUnsavedItems(strFile).FileName = li.Name
                        End If
                        If Listview.ColChecked.Contains(strFile) Then
                            Listview.ColChecked(strFile).FileName = li.Name
                        End If
                        Listview.SetLVToolTipText(li)
                        li.Tag = LVI
                        ' Clearing strFile skips the disk copy below, because nothing exists on
                        ' disk to copy.
                        strFile = ""
                        CopySuccessful = True
                    Else
                        gStatus = "frmMain CopyOrMoveFiles InserLVItem"
                        ' A copy inserts a new item from the in-memory image; both GetInsertPath
                        ' flags are True only when CopyOrMove is Copy.
                        Listview.InsertLVItem(LVI.Img,
                                              False,
                                              True,
                                              True,
                                              Nothing,
                                              Nothing,
                                              Listview.GetInsertPath(path,
                                                                     IO.Path.GetFileName(strFile),
                                                                     If(CopyOrMove = enumCopyMove.Copy, True, False),
                                                                     If(CopyOrMove = enumCopyMove.Copy, True, False)),
                                              False)
                        strFile = ""
                        CopySuccessful = True
                    End If
                ElseIf LVI IsNot Nothing AndAlso LVI.Img IsNot Nothing AndAlso MessageBox.Show(String.Format(GetLang("ImageNotSaved", "Die Datei {0} hat ungespeicherte Änderungen! " & vbCrLf & "Möchten Sie das Bild abspeichern!", Me), strFile),
                                                              "Image not saved!",
                                                              MessageBoxButtons.YesNo,
                                                              MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                    strFile = Listview.SaveLVItem(li, True, False, -1, "", False)
                ElseIf Not IO.File.Exists(strFile) Then
                    ' A path that is neither on disk nor an in-memory image is skipped.
                    strFile = ""
                End If
                If strFile <> "" Then
                    strPath = IO.Path.Combine(path, IO.Path.GetFileName(strFile))
                    ' A name collision in the target gets another file name from GetcopyPath
                    ' instead of overwriting; File.Copy also uses overwrite False.
                    If IO.File.Exists(strPath) Then strPath = GetcopyPath(path, IO.Path.GetFileName(strFile), True)
                    Try
                        ' The selected image path is captured before the move or copy, so the undo
                        ' entry holds the selection as it was before the change.
                        Dim SelLVItemIndex As Integer = Listview.SelLVItemIndex
                        Dim SelImagePath As String = Listview.SelImagePath
                        gStatus = "frmMain CopyOrMoveFiles File.Copy " & strFile
                        If blnCut OrElse CopyOrMove = enumCopyMove.Move Then
                            IO.File.Move(strFile, strPath)
                        Else
                            IO.File.Copy(strFile, strPath, False)
                        End If
                        If gStatusProgressbar.Maximum > gStatusProgressbar.Value Then gStatusProgressbar.Value += 1

                        CopySuccessful = True
                        If blnCut OrElse CopyOrMove = enumCopyMove.Move Then
                            strDesc = GetLang("Move", "Verschieben", "general")
                            ActionType = clsUndo.EnumActionType.MoveImage
                        Else
                            strDesc = GetLang("Copy", "Kopieren", "general")
                            ActionType = clsUndo.EnumActionType.CopyImage
                        End If
                        AddToUndo(strPath, "", strDesc, ActionType, Listview.SelLVItem, SelImagePath, _UndoMain, False, Nothing, strFile)
                        SetStatusLabel(strFile & " " & GetLang("copied", "kopiert", Me))
                        ' Processes UI messages between files so the status label and progress bar
                        ' repaint during long batches.
                        DoEvents(0)
                    Catch ex As Exception
                        MsgBox(ex.Message)
                        CopySuccessful = False
                    End Try
                End If
            Next
            ' The grouped parent is registered only when at least one child entry was attached, so
            ' a batch where everything failed leaves no empty undo step.
            If _UndoMain IsNot Nothing AndAlso _UndoMain.Subitems.Count > 0 Then AddToUndo(_UndoMain, Nothing)
        Catch ex As Exception
            HandleError(ex, "frmMain CopyOrMoveFiles")
        Finally
            ' The progress bar is hidden and the cursor reset on every exit path, including errors
            ' passed to HandleError.
            gStatusProgressbar.Visible = False
            Me.Cursor = Cursors.Default
        End Try
    End Sub
    ''' <summary>
    ''' Overload for a string array: copies the paths into a StringCollection and forwards every
    ''' argument, including the ByRef CopySuccessful.
    ''' </summary>
    Private Sub CopyOrMoveFiles(ByVal fdl() As String,
                                ByVal blnCut As Boolean,
                                Optional ByVal path As String = Nothing,
                                Optional ByRef CopySuccessful As Boolean = False,
                                Optional ByVal CopyOrMove As enumCopyMove = enumCopyMove.Copy)
        Dim _tmp As New StringCollection
        _tmp.AddRange(fdl)
        CopyOrMoveFiles(_tmp, blnCut, path, CopySuccessful, CopyOrMove)
    End Sub

End Class
