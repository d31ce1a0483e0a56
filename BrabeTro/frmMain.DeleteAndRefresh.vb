' Keeps the main window's folder tree, file list and picture viewer in step with renames reported
' by the tree's file watcher, and implements the delete, copy, refresh and load-images menu
' commands. Delete does not remove anything directly: DeleteDirOrFile renames the item to the path
' from GetBackPath, records an undo entry and raises the shared gDelete flag. The rename event
' that follows has a new path matching RegExBak, so FSWatcher_Renamed clears gDelete and removes
' the tree node or list item. Other renames update entries in place and reload the viewer when its
' picture moved. Option Compare Text makes the = and <> path comparisons below case-insensitive.
Option Compare Text

Imports LibBrabeTro
Imports System.IO
Imports System.IO.Path

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements LibBrabeTro.IFrmLang

    ''' <summary>
    ''' Copy clears this and mirrors it into Listview.blnCut, so both sides agree the clipboard
    ''' holds a copy.
    ''' </summary>
    Private _blnCut As Boolean
    ''' <summary>
    ''' True only while mnuDelete_Click runs its delete loop, and lowered again at its end.
    ''' </summary>
    Private _blnDontCallEnableMenus As Boolean

    ''' <summary>
    ''' Handles three cases: a directory renamed outside the backup area, a file renamed outside it,
    ''' and a rename into it, which counts only when gDelete marks it as a pending delete.
    ''' _blnIsRenaming stays set for the whole handler and is cleared in Finally, even after an
    ''' error.
    ''' </summary>
    Private Sub FSWatcher_Renamed(ByVal sender As Object, ByVal e As RenamedEventArgs) Handles clsTV.ONFSWatcher_Renamed
        If gShutdown Then Exit Sub
        _blnIsRenaming = True

        Try
            Dim item As ListViewItem = Nothing

            gStatus = "frmMain.FSWatcher_Renamed Path: " & Path.GetDirectoryName(e.OldFullPath) & " Fullpath: " & e.FullPath & " OldFullPath " & e.OldFullPath

            ' RegExBak decides whether the new path lies in a _bak backup directory; renames into
            ' backup go to the Else branch below.
            If Not RegExBak.IsMatch(e.FullPath) Then 'nicht rename in _bak dir
                gStatus = "frmMain.FSWatcher_Renamed not Bak"

                ' Example of the viewer remap: viewer on C:\A\old\x.jpg, folder renamed to
                ' C:\A\new; StartsWith("C:\A\old\") matches, Substring(8) gives "\x.jpg", so
                ' C:\A\new\x.jpg is loaded. The appended separator keeps C:\A\older from matching.
                If DirectoryExists(e.FullPath) Then
                    If Not RegExBak.IsMatch(e.OldFullPath) Then 'alte pfad nicht in _bak dir
                        clsTV.UpdateTreeview(e.FullPath, e.OldFullPath, False)
                        If Not _frmViewer Is Nothing Then
                            If Not String.IsNullOrEmpty(_frmViewer.UcpB.path) Then
                                If _frmViewer.UcpB.path.StartsWith(e.OldFullPath & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                                    _frmViewer.GetImage(e.FullPath & _frmViewer.UcpB.path.Substring(e.OldFullPath.Length), Nothing, Nothing)
                                End If
                            End If
                        End If

                        ' The list shows folders only with subfolders switched on, and only when
                        ' the renamed folder's parent is the listed path.
                        If mnuShowSubfolders.Checked Then
                            If Path.GetDirectoryName(e.FullPath) = Listview.path Then
                                Listview.UpdateLVItem(e.FullPath, e.OldFullPath, True, False)
                            End If
                        End If
                    Else 'old path contained _bak
                        ' The old location was a backup path, so an empty old path is passed
                        ' instead of e.OldFullPath.
                        clsTV.UpdateTreeview(e.FullPath, "", False)
                        ' Only a plain folder listing (no category, no FTP source) can hold this
                        ' folder as an item.
                        If Listview.Category Is Nothing AndAlso Listview.FTPProps Is Nothing AndAlso mnuShowSubfolders.Checked Then
                            If Path.GetDirectoryName(e.FullPath) = Listview.path Then
                                Listview.UpdateLVItem(e.FullPath, "", True, False)
                            End If
                        End If
                    End If
                    ' Directory handled; leaving here keeps the file branch below from running.
                    Exit Sub
                End If

                If File.Exists(e.FullPath) Then
                    item = Listview.GetItems(e.FullPath)
                    ' In category or FTP listings the list is updated only for an ordinary item; a
                    ' missing item or a DataLVItem jumps to Ende, which refreshes just the viewer.
                    If Not (Listview.Category Is Nothing AndAlso Listview.FTPProps Is Nothing) Then
                        If item Is Nothing OrElse TypeOf item Is clsPPData.clsPictureDataListview.DataLVItem Then
                            GoTo Ende
                        End If
                    End If

                    ' Files directly inside the tree's InitialDir are always updated; elsewhere
                    ' only if the list already holds the new or old path as a key.
                    If Path.GetDirectoryName(e.FullPath) <> clsTV.InitialDir Then
                        If Listview.ListViewContainsKey(e.FullPath) = False AndAlso Listview.ListViewContainsKey(e.OldFullPath) = False Then
                            GoTo Ende
                        End If
                    End If

                    ' A file coming out of a backup directory has no old list entry to rename, so
                    ' an empty old path is passed.
                    If Not RegExBak.IsMatch(e.OldFullPath) Then
                        item = Listview.UpdateLVItem(e.FullPath, e.OldFullPath, False, True)
                    Else
                        item = Listview.UpdateLVItem(e.FullPath, "", False, True)
                    End If

' Reached by fall-through or by GoTo; item may be Nothing then, and GetImage receives it as is.
' Either path matching PicPath reloads the viewer under the new name.
Ende:               If Not _frmViewer Is Nothing Then
                        If e.FullPath = _frmViewer.PicPath OrElse e.OldFullPath = _frmViewer.PicPath Then
                            _frmViewer.GetImage(e.FullPath, item, Nothing)
                        End If
                    End If
                ' If the new path is neither a directory nor a file, nothing is updated.
                Exit Sub
                End If
            Else
                gStatus = "frmMain.FSWatcher_Renamed Bak"
                ' Renames into backup count only when DeleteDirOrFile raised gDelete; resetting it
                ' here lets each delete consume exactly one event.
                If gDelete Then
                    gStatus = "frmMain.FSWatcher_Renamed Bak gdelete"
                    gDelete = False
                    ' A deleted directory always loses its tree node, but its list item only when
                    ' subfolders are listed; a file's list item is dropped whenever no category is
                    ' shown.
                    If DirectoryExists(e.FullPath) Then
                        clsTV.DeleteTVItem(e.OldFullPath)
                        If Listview.Category Is Nothing AndAlso mnuShowSubfolders.Checked Then
                            DeleteLVItem(e.OldFullPath)
                        End If
                    Else
                        If Listview.Category Is Nothing Then
                            DeleteLVItem(e.OldFullPath)
                        End If
                    End If
                    ' The viewer's picture was deleted: clear it, then clamp the index to the
                    ' list. Example: index 5 with 5 items left gives SetIndex(4).
                    If Not _frmViewer Is Nothing AndAlso e.OldFullPath = _frmViewer.PicPath Then
                        _frmViewer.UcpB.Image = Nothing
                        If Not _frmViewer Is Nothing AndAlso _frmViewer.Visible Then
                            If _frmViewer.Index < Listview.Items.Count Then
                                _frmViewer.SetIndex(_frmViewer.Index)
                            Else
                                _frmViewer.SetIndex(Listview.Items.Count - 1)
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors are reported, not rethrown; the Finally still clears _blnIsRenaming.
            clsErrorHandling.HandleError(ex, "frmMain.FSWatcher_Renamed")
        Finally
            _blnIsRenaming = False
        End Try
    End Sub

    Private Sub DeleteLVItem(ByVal Path As String)
        Listview.DeleteLVItem(Path)
    End Sub

    ''' <summary>
    ''' Asks per item until the user picks always-yes or always-no; Cancel and always-no both end
    ''' the loop, no skips one item. With more than one item selected, a parent undo entry collects
    ''' each deletion so they can be undone together.
    ''' </summary>
    Private Sub mnuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDelete.Click
        Dim resp As dlgYesNoAlways.enumYesNoAlways
        Dim Item As ListViewItem
        Dim strFile As String
        Dim i As Integer
        Dim undoP As clsUndo = Nothing
        Dim res As DialogResult
        Dim u As clsUndo

        gStatus = "frmMain.mnuDelete_Click Start"
        _blnDontCallEnableMenus = True
        ' Picture loading on scroll is paused during deletion and resumed with
        ' OnScrollFinished(False) at the end.
        Listview.DontGetPicturesOnScroll = True
        If Not _tvIsSelected Then
            ' Virtual mode keeps its selection in ColSelected. Deleted items are removed from it,
            ' and i is stepped back so the i + 1 below lands on the next one. Example: [a, b, c],
            ' a deleted at i = 0, i becomes -1 then 0, which is now b.
            If Listview.VirtualMode Then
                If Listview.ColSelected.Count > 0 Then
                    If Listview.ColSelected.Count > 1 Then
                        undoP = AddToUndo("", "", GetLang("Delete", "Löschen", "general"), clsUndo.EnumActionType.delete, Listview.SelLVItem, Listview.SelImagePath, Nothing, True, Nothing, "")
                    Else
                        undoP = Nothing
                    End If

                    i = 0
                    Do
                        Item = Listview.ColSelected(i)
                        ' DataLVItem entries are skipped without a prompt and stay selected.
                        If Not TypeOf Item Is clsPPData.clsPictureDataListview.DataLVItem Then
                            If resp <> dlgYesNoAlways.enumYesNoAlways.alwaysno AndAlso resp <> dlgYesNoAlways.enumYesNoAlways.alwaysyes Then
                                resp = _dlgYesNoAlways.alert(String.Format(GetLang("ReallyDelete", "Möchten Sie die Datei {0} wirlich löschen?", "general"), Item.Name))
                            End If
                            If resp = dlgYesNoAlways.enumYesNoAlways.yes OrElse resp = dlgYesNoAlways.enumYesNoAlways.alwaysyes Then
                                strFile = Item.Name

                                ' Items still on disk go through DeleteDirOrFile (rename to
                                ' backup); entries whose file is gone only lose their list item,
                                ' with an undo record.
                                If File.Exists(strFile) OrElse DirectoryExists(strFile) Then
                                    gStatus = "frmMain.mnuDelete_Click call DeleteDirOrFile"
                                    Listview.ColSelected.Remove(Item)
                                    i = i - 1
                                    Call DeleteDirOrFile(strFile, undoP)
                                Else
                                    gStatus = "frmMain.mnuDelete_Click Remove LVItem"
                                    Listview.ColSelected.Remove(Item)
                                    i = i - 1
                                    Listview.DeleteLVItemAndAddToUndo(Item, undoP)
                                End If
                                DoEvents(0)


                            ElseIf resp = dlgYesNoAlways.enumYesNoAlways.no Then
                            ElseIf resp = dlgYesNoAlways.enumYesNoAlways.Cancel Then
                                Exit Do
                            ElseIf resp = dlgYesNoAlways.enumYesNoAlways.alwaysno Then
                                Exit Do
                            End If
                        End If
                        i = i + 1
                    Loop While i < Listview.ColSelected.Count
                End If
            Else
                If Listview.SelectedItems.Count > 1 Then
                    undoP = AddToUndo("", "", GetLang("Delete", "Löschen", "general"), clsUndo.EnumActionType.delete, Listview.SelLVItem, Listview.SelImagePath, Nothing, True, Nothing, "")
                Else
                    undoP = Nothing
                End If

                ' Non-virtual mode walks SelectedItems directly; entries are not removed from that
                ' collection here.
                For Each Item In Listview.SelectedItems
                    If Not TypeOf Item Is clsPPData.clsPictureDataListview.DataLVItem Then
                        If resp <> dlgYesNoAlways.enumYesNoAlways.alwaysno AndAlso resp <> dlgYesNoAlways.enumYesNoAlways.alwaysyes Then
                            resp = _dlgYesNoAlways.alert(String.Format(GetLang("ReallyDelete", "Möchten Sie die Datei {0} wirlich löschen?", "general"), Item.Name))
                        End If
                        If resp = dlgYesNoAlways.enumYesNoAlways.yes OrElse resp = dlgYesNoAlways.enumYesNoAlways.alwaysyes Then
                            strFile = Item.Name

                            If File.Exists(strFile) OrElse DirectoryExists(strFile) Then
                                Call DeleteDirOrFile(strFile, undoP)
                            Else
                                Listview.DeleteLVItemAndAddToUndo(Item, undoP)
                            End If
                            DoEvents(0)


                        ElseIf resp = dlgYesNoAlways.enumYesNoAlways.no Then
                        ElseIf resp = dlgYesNoAlways.enumYesNoAlways.Cancel Then
                            Exit For
                        ElseIf resp = dlgYesNoAlways.enumYesNoAlways.alwaysno Then
                            Exit For
                        End If
                    End If
                Next
            End If
            ' The grouped undo entry is committed only if at least one deletion was recorded in
            ' it, with an empty parent.
            If Not undoP Is Nothing AndAlso undoP.Subitems.Count > 0 Then
                u = Nothing
                AddToUndo(undoP, u)
            End If
            DoEvents(0)
        Else
            ' With the tree focused, the selected folder is deleted after a Yes/No/Cancel prompt;
            ' only Yes proceeds, and no parent undo entry is used.
            strFile = clsTV.SelectedNode.Name
            res = MessageBox.Show(String.Format(GetLang("ReallyDeleteFolder", "Möchten Sie den Ordner {0} wirlich löschen?", "general"), strFile), "Really delete", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If res = Windows.Forms.DialogResult.Yes Then
                DeleteDirOrFile(strFile)
            End If
        End If
        _blnDontCallEnableMenus = False
        Listview.DontGetPicturesOnScroll = False
        Listview.OnScrollFinished(False)
    End Sub

    ''' <summary>
    ''' Moves a file or directory into backup instead of deleting it, sets gDelete for
    ''' FSWatcher_Renamed and records an undo entry under ParentUndo when given. Paths already
    ''' inside backup are refused.
    ''' </summary>
    Public Sub DeleteDirOrFile(ByVal path As String, Optional ByRef ParentUndo As clsUndo = Nothing)
        Dim BakPath As String
        Dim undoP As clsUndo
        Dim thumb As String
        Dim ex As Exception
        Dim strBakName As String
        Dim item As ListViewItem

        BakPath = GetBackPath(path)
        gStatus = "frmMain DeleteDirOrFile Start"
        If RegExBak.IsMatch(path) Then
            MsgBox(GetLang("CantDeleteFileAlreadyDeleted", "Datei kann nicht gelöscht werden!", Me))
            Exit Sub
        End If

        If Not DirectoryExists(path) Then
            If File.Exists(path) Then
                gStatus = "frmMain DeleteDirOrFile AddToUndo"
                ' The file's undo entry is built before the rename but committed only in the
                ' Finally block, and only if the rename did not fail.
                undoP = AddToUndo(path, BakPath, GetLang("Delete", "Löschen", "general"), clsUndo.EnumActionType.delete, Listview.SelLVItem, Listview.SelImagePath, ParentUndo, True, Nothing, "")
                If GetExtension(path).ToLower = _RawExt AndAlso _SaveRawThumbs Then
                    ' For RAW files the cached thumbnail beside it is deleted outright, not backed
                    ' up; e.g. IMG_1.cr2 with ThumbSize 160 removes IMG_1_Thumb160.jpg.
                    thumb = Combine(GetDirectoryName(path), GetFileNameWithoutExtension(path) & "_Thumb" & Listview.ThumbSize & ".jpg")
                    If File.Exists(thumb) Then
                        gStatus = "frmMain DeleteDirOrFile DeleteThumb"
                        File.Delete(thumb)
                    End If
                End If
                Try
                    gStatus = "frmMain DeleteDirOrFile RenameFile to " & BakPath
                    ' Raised before the rename so the watcher event it causes is treated as a
                    ' delete; lowered again if the rename throws.
                    gDelete = True
                    ' The viewer's open stream on this file is closed so the viewer does not hold
                    ' the file open during the rename.
                    If Not _frmViewer Is Nothing AndAlso _frmViewer.PicPath = path AndAlso Not _frmViewer.UcpB.Stream Is Nothing Then
                        _frmViewer.UcpB.Stream.Close()
                        _frmViewer.UcpB.Stream = Nothing
                    End If

                    ' RenameFile takes only a new name, so the file stays in its folder under the
                    ' file-name part of BakPath.
                    My.Computer.FileSystem.RenameFile(path, GetFileName(BakPath))
                    WaitForRenameReady(5000)
                Catch ex
                    MsgBox(ex.Message)
                    gDelete = False
                    undoP = Nothing
                Finally
                    If Not undoP Is Nothing Then
                        AddToUndo(undoP, ParentUndo)
                    End If
                End Try


            Else
                ' The path is no longer on disk: only the stale list item is removed, after
                ' dropping it from the selected, unsaved and checked collections (the last two
                ' keyed by item name).
                If Listview.Items.ContainsKey(path) Then
                    gStatus = "frmMain DeleteDirOrFile Remove LVItem"
                    item = Listview.Items(path)
                    If Listview.ColSelected.Contains(item) Then
                        Listview.ColSelected.Remove(item)
                    End If
                    If Listview.colUnsavedItems.Contains(item.Name) Then
                        Listview.colUnsavedItems.Remove(item.Name)
                    End If
                    If Listview.ColChecked.Contains(item.Name) Then
                        Listview.ColChecked.Remove(item.Name)
                    End If
                    item.Remove()
                End If
            End If
        Else
            Try
                ' Watchers below the folder are disabled before renaming and then pointed at the
                ' backup path; the undo entry follows the rename, so a failed rename records
                ' nothing.
                DisableWatchers(path, True)
                strBakName = GetFileName(BakPath)
                gStatus = "frmMain DeleteDirOrFile Rename Directory"
                gDelete = True
                My.Computer.FileSystem.RenameDirectory(path, strBakName)
                AddToUndo(path, BakPath, GetLang("Delete", "Löschen", "general"), clsUndo.EnumActionType.delete, Nothing, Nothing, ParentUndo, False, Nothing, "")
                UpdateWatchers(path, BakPath)
            Catch ex
                gDelete = False
                MsgBox(ex.Message)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Puts the selected list paths, or the selected tree folder, on the clipboard as a file drop
    ''' list and remembers them in copyFileList, emptying the cut list. Only the first entry's
    ''' scheme is checked: for non-file URIs each name is cut to the text after its last "@" (e.g.
    ''' "a@b" gives "b").
    ''' </summary>
    Private Sub CopyToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyToolStripMenuItem.Click
        gStatus = "frmMain.CopyToolStripMenuItem_Click Start"
        Dim sFiles As New Specialized.StringCollection()
        Dim sNames As New Specialized.StringCollection()
        Dim itm As ListViewItem
        Dim tmp() As String
        Dim uri As System.Uri
        Dim P As String
        Dim lvProps As LVItemProps

        If Not _tvIsSelected Then
            If Listview.VirtualMode Then

                For Each itm In Listview.ColSelected
                    sFiles.Add(itm.Name)
                Next
            Else

                For Each itm In Listview.SelectedItems
                    sFiles.Add(itm.Name)
                Next
            End If

            If sFiles.Count > 0 Then
                cutFileList.Clear()
                copyFileList = sFiles
                Listview.cutFileList = cutFileList
                Listview.copyFileList = copyFileList
                gStatus = "frmMain.CopyToolStripMenuItem_Click SetFileDropList"
                tmp = sFiles(0).Split("@")
                uri = New System.Uri(tmp(tmp.GetUpperBound(0)))
                If uri.Scheme = System.Uri.UriSchemeFile Then
                    Clipboard.SetFileDropList(sFiles)
                Else

                    For Each P In sFiles
                        tmp = P.Split("@")
                        sNames.Add(tmp(tmp.GetUpperBound(0)))
                    Next
                    Clipboard.SetFileDropList(sNames)
                End If


                ' With exactly one item selected whose thumbnail image is loaded, that image is
                ' also sent to the clipboard.
                If sFiles.Count = 1 AndAlso Not Listview.SelLVItem Is Nothing Then
                    lvProps = Listview.SelLVItem.Tag
                    If Not lvProps.Img Is Nothing Then
                        gStatus = "frmMain.CopyToolStripMenuItem_Click SetImage"
                        Clipboard.SetImage(lvProps.Img)
                    End If
                End If

                _blnCut = False
                Listview.blnCut = _blnCut
                PasteToolStripMenuItem.Enabled = True
            End If
        Else
            If Not clsTV.SelectedNode Is Nothing Then
                sFiles.Add(clsTV.SelectedNode.Name)
                copyFileList = sFiles
                cutFileList.Clear()
                gStatus = "frmMain.CopyToolStripMenuItem_Click SetFileDropList TV"
                Clipboard.SetFileDropList(sFiles)
                _blnCut = False
                PasteToolStripMenuItem.Enabled = True
            End If
        End If
    End Sub

    Private Sub mnuLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLog.Click
        frmLog.ShowDialog()
    End Sub

    Private Sub mnuRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRefresh.Click
        ' Focus on the data tree reloads the data for its selected node; otherwise the folder tree
        ' or the list is refreshed, whichever is active.
        If clsTVData.HasFocus Then
            clsTVData.SelSearch = False
            clsTVData.LoadData(Listview, 0, clsTVData.SelectedNode.FullPath, "", False, False, False, False, False)
            Exit Sub
        End If
        If _tvIsSelected Then
            ' The tree is rebuilt rooted at the folder the list currently shows.
            clsTV.InitialDir = Listview.path
            clsTV.LoadTree()
        Else
            refreshListview()
        End If
    End Sub

    ''' <summary>
    ''' Reloads the list from its current source (folder, FTP or category) and restores the selected
    ''' image path afterwards.
    ''' </summary>
    Private Sub refreshListview()
        Dim tmp As String
        tmp = Listview.SelImagePath
        If Listview.Category Is Nothing Then
            If Listview.FTPProps Is Nothing Then
                LoadListView("")
            Else
                ' The FTP/WebDAV draw flag is cleared only for this load and then restored to its
                ' previous value.
                Dim blnDontDrawItemFTPWebDav As Boolean = Listview.blnDontDrawItemFTPWebDav
                Listview.blnDontDrawItemFTPWebDav = False

                Listview.LoadFTPDir(Listview.FTPProps, Listview.ShowSubFolders, mnuVirtual.Checked)
                Listview.blnDontDrawItemFTPWebDav = blnDontDrawItemFTPWebDav
            End If
        Else
            Listview.LoadCategory(Listview.ParentCategory, False, mnuVirtual.Checked)
        End If
        Listview.SelImagePath = tmp
    End Sub

    Private Sub mnuLoadImages_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLoadImages.Click
        ' Forces picture loading for the visible items; virtual mode is left out.
        If Not Listview.VirtualMode Then
            Listview.OnScrollFinished(True)
        End If
    End Sub

End Class
