' Handles renames reported by the tree's folder watcher, deletes from the list or tree, copies the
' selection to the clipboard, refreshes the current view and steps back through folder history.
' Deleting never removes a file outright: DeleteDirOrFile records an undo entry, sets gDelete and
' renames the item to the name from GetBackPath. FSWatcher_Renamed, on a rename to a
' RegExBak-matching path while gDelete is set, clears the flag and drops the old tree node, list
' item and viewer image. Option Compare Text makes every = and <> string comparison here
' case-insensitive, including the path comparisons against Listview.path and the viewer's PicPath.
Option Compare Text

Imports System.IO
Imports LibBrabeTro
Imports LibBrabeTro.clsCol
Imports System.ComponentModel
Imports LibBrabeTro.dlgYesNoAlways

Imports LibBrabeTro.clsFTPWebDav
Imports PictureListView
Imports prjFTP
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements LibBrabeTro.IFrmLang

    ''' <summary>
    ''' Sorts each rename into one of three cases: a folder renamed to a normal name, a file renamed
    ''' to a normal name, or anything renamed to a RegExBak-matching name, which counts as a
    ''' deletion only when gDelete is set.
    ''' </summary>
    Private Sub FSWatcher_Renamed(ByVal sender As Object, ByVal e As RenamedEventArgs) _
    Handles clsTV.ONFSWatcher_Renamed

        ' Events arriving during shutdown are ignored so no controls are touched while the form is
        ' closing.
        If gShutdown Then
            Exit Sub
        End If
        ' The flag stays set for the whole handler; the outer Finally clears it again, including
        ' on each of the early Exit Sub paths.
        _blnIsRenaming = True
        Try
            Dim lv As ListViewItem
            Try
                lv = Nothing


                gStatus = "frmMain.FSWatcher_Renamed Path: " & Path.GetDirectoryName(e.OldFullPath) & _
                " Fullpath: " & e.FullPath & " OldFullPath " & e.OldFullPath
                ' The new name does not match RegExBak, so this is an ordinary rename or a restore
                ' from a back name.
                If RegExBak.IsMatch(e.FullPath) = False Then 'Path Hinzufügen
                    gStatus = "frmMain.FSWatcher_Renamed not Bak"
                    If DirectoryExists(e.FullPath) Then

                        ' The old name was also normal, so the existing tree node is renamed from
                        ' the old path to the new one.
                        If RegExBak.IsMatch(e.OldFullPath) = False Then
                            clsTV.UpdateTreeview(e.FullPath, e.OldFullPath, False)

                            If _frmViewer IsNot Nothing AndAlso _
                            String.IsNullOrEmpty(_frmViewer.UcpB.path) = False Then
                                ' The trailing separator keeps a sibling such as C:\AB from
                                ' matching an old path C:\A. With old C:\A, new C:\B and viewer
                                ' path C:\A\x.jpg, Substring(4) gives \x.jpg and the viewer
                                ' reloads C:\B\x.jpg.
                                If _frmViewer.UcpB.path.StartsWith(e.OldFullPath & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                                    Dim lvi As ListViewItem = Nothing
                                    _frmViewer.GetImage(e.FullPath & _frmViewer.UcpB.path.Substring(e.OldFullPath.Length), lvi, Nothing)
                                End If
                            End If
                            ' A folder only shows as a list item when subfolders are shown and its
                            ' parent is the listed folder; either way the handler ends here.
                            If mnuShowSubfolders.Checked = True Then
                                If Path.GetDirectoryName(e.FullPath) = Listview.path Then
                                    Listview.UpdateLVItem(e.FullPath, e.OldFullPath, True, False)
                                End If
                                Exit Sub
                            End If
                        Else
                            ' The old name matched RegExBak, so there is no node to rename and the
                            ' tree gets the new path with an empty old path.
                            clsTV.UpdateTreeview(e.FullPath, "", False)


                            ' Folder items are only added for plain folder listings, never for
                            ' category or FTP views.
                            If Listview.Category Is Nothing AndAlso Listview.FTPProps Is Nothing Then
                                If mnuShowSubfolders.Checked = True Then
                                    If Path.GetDirectoryName(e.FullPath) = Listview.path Then
                                        Listview.UpdateLVItem(e.FullPath, "", True, False)
                                    End If
                                End If
                            End If


                        End If
                        Exit Sub

                    ElseIf File.Exists(e.FullPath) = True Then
                        ' A file was renamed; its current list item, if any, is looked up first so
                        ' it can also be passed to the viewer.
                        lv = Listview.GetItems(e.FullPath)
                        ' The empty branch lets plain folder listings go on to the checks below;
                        ' in category or FTP views an absent item or a data item skips the list
                        ' update but still reaches the viewer refresh.
                        If Listview.Category Is Nothing AndAlso Listview.FTPProps Is Nothing Then

                        ElseIf lv Is Nothing OrElse TypeOf (lv) Is clsPPData.clsPictureDataListview.DataLVItem Then
                            GoTo SkipAdd
                        End If
                        ' Outside the tree's initial folder, a rename is only applied when the
                        ' list already holds the new or old key, so renames of unlisted files add
                        ' no items.
                        If Path.GetDirectoryName(e.FullPath) <> clsTV.InitialDir Then
                            If Listview.ListViewContainsKey(e.FullPath) = False Then
                                If Listview.ListViewContainsKey(e.OldFullPath) = False Then
                                    GoTo SkipAdd
                                End If
                            End If

                        End If
                        ' The old path is passed only when it was a normal name; after a restore
                        ' from a back name an empty old path is passed instead.
                        If RegExBak.IsMatch(e.OldFullPath) = False Then
                            lv = Listview.UpdateLVItem(e.FullPath, e.OldFullPath, False, True)
                        Else
                            lv = Listview.UpdateLVItem(e.FullPath, "", False, True)
                        End If
SkipAdd:
                        If _frmViewer IsNot Nothing Then
                            ' The viewer reloads when it shows either the old or the new path, so
                            ' it follows the file under its new name.
                            If e.FullPath = _frmViewer.PicPath OrElse e.OldFullPath = _frmViewer.PicPath Then
                                _frmViewer.GetImage(e.FullPath, lv, Nothing)
                            End If
                        End If
                        Exit Sub
                    End If
                Else
                    ' The new name matches RegExBak, which this handler only acts on as a
                    ' deletion.
                    gStatus = "frmMain.FSWatcher_Renamed Bak"
                    If gDelete = True Then
                        gStatus = "frmMain.FSWatcher_Renamed Bak gdelete"
                        ' The flag is consumed here, so one DeleteDirOrFile call turns only one
                        ' back-name rename into a removal.
                        gDelete = False
                        ' After the rename the new path is the renamed folder, so it still exists;
                        ' its tree node goes, and its list item only when subfolders are listed.
                        If DirectoryExists(e.FullPath) Then
                            clsTV.DeleteTVItem(e.OldFullPath)
                            If Listview.Category Is Nothing AndAlso mnuShowSubfolders.Checked = True Then
                                DeleteLVItem(e.OldFullPath)
                            End If
                        Else
                            If Listview.Category Is Nothing Then
                                DeleteLVItem(e.OldFullPath)
                            End If
                        End If
                        ' When the deleted file was on display the image is cleared and the viewer
                        ' moves to the same index, or to the last item if the list shrank. With
                        ' Index 5 and 5 items left it calls SetIndex(4).
                        If _frmViewer IsNot Nothing AndAlso e.OldFullPath = _frmViewer.PicPath Then
                            _frmViewer.UcpB.Image = Nothing
                            If (_frmViewer IsNot Nothing) AndAlso _frmViewer.Visible Then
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
                ' Errors are reported and swallowed so a watcher event cannot take down the form.
                clsErrorHandling.HandleError(ex, "frmMain.FSWatcher_Renamed")
            End Try
        Finally
            _blnIsRenaming = False

        End Try
    End Sub

    Private Sub DeleteLVItem(ByVal Path As String)
        Listview.DeleteLVItem(Path)
    End Sub

    ''' <summary>
    ''' Deletes the selected list items, or the selected tree folder, after asking. A for-all answer
    ''' suppresses later prompts, and No or No-for-all stops at that item and keeps the rest. With
    ''' more than one item selected, each deletion becomes a child of one group undo entry.
    ''' </summary>
    Private Sub mnuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles mnuDelete.Click
        Dim Result As DialogResult
        Dim lvi As ListViewItem
        Dim i As Integer
        Dim strFileName As String
        Dim iResult As dlgYesNoAlways.enumYesNoAlways
        Dim U As clsUndo
        iResult = 0
        U = Nothing
        gStatus = "frmMain.mnuDelete_Click Start"
        ' Menu re-enabling and scroll-triggered picture loading are paused during the batch and
        ' resumed at the end, followed by one OnScrollFinished call.
        _blnDontCallEnableMenus = True
        Listview.DontGetPicturesOnScroll = True
        If _tvIsSelected = False Then
            ' In virtual mode the selection is kept in ColSelected rather than SelectedItems.
            If Listview.VirtualMode Then
                If Listview.ColSelected.Count > 0 Then
                    If Listview.ColSelected.Count > 1 Then
                        U = ClsGlobal.AddToUndo("", "", GetLang("Delete", "Löschen", "general"), clsUndo.EnumActionType.Löschen, Listview.SelLVItem, Listview.SelImagePath, Nothing, True, Nothing, "")

                    Else
                        ' A single item gets no group entry, so DeleteDirOrFile registers its own
                        ' top-level undo entry.
                        U = Nothing
                    End If
                    i = 0
                    ' The Do...Loop Until runs the body before testing, which is fine because
                    ' ColSelected is known to be non-empty here.
                    Do

                        lvi = Listview.ColSelected(i)
                        ' Data items are left alone; only file and folder items are offered for
                        ' deletion.
                        If TypeOf (lvi) Is clsPPData.clsPictureDataListview.DataLVItem Then

                        Else
                            ' The prompt is skipped once a for-all answer has been given, and that
                            ' answer is reused for every remaining item.
                            If iResult <> _
                            dlgYesNoAlways.enumYesNoAlways.YesforAlltoMoveCopy _
                            AndAlso iResult <> _
                            dlgYesNoAlways.enumYesNoAlways.NoForAllToMoveCopy Then
                                iResult = _dlgYesNoAlways.Alert(String.Format(GetLang( _
                                            "ReallyDelete", _
                                            "Möchten Sie die Datei " & _
                                            "{0} wirlich löschen?", "general"), _
                                                                    lvi.Name))
                            End If

                            If iResult = _
                            dlgYesNoAlways.enumYesNoAlways.Yes OrElse _
                            iResult = _
                            dlgYesNoAlways.enumYesNoAlways.YesforAlltoMoveCopy Then
                                strFileName = lvi.Name
                                ' When the name no longer exists on disk, only the list entry is
                                ' removed, with an undo record.
                                If File.Exists(strFileName) = False AndAlso _
                                DirectoryExists(strFileName) = False Then
                                    gStatus = "frmMain.mnuDelete_Click Remove LVItem"
                                    ' Removing the item shifts later items down one place, so i is
                                    ' decremented and the i += 1 below revisits the same index.
                                    ' Deleting index 0 of 3 sets i to -1, then 0, and the count is
                                    ' now 2.
                                    Listview.ColSelected.Remove(lvi)
                                    i += -1
                                    Listview.DeleteLVItemAndAddToUndo(lvi, U)
                                Else
                                    gStatus = "frmMain.mnuDelete_Click call DeleteDirOrFile"
                                    Listview.ColSelected.Remove(lvi)
                                    i += -1
                                    DeleteDirOrFile(strFileName, U)
                                End If

                                ' Pending window messages are processed between items so the form
                                ' keeps updating during long deletions.
                                DoEvents(0)
                            ElseIf iResult = _
                        dlgYesNoAlways.enumYesNoAlways.No OrElse _
                        iResult = _
                        dlgYesNoAlways.enumYesNoAlways. _
                        NoForAllToMoveCopy Then
                                Exit Do
                            End If
                        End If
                        i += 1
                    Loop Until i >= Listview.ColSelected.Count


                End If
            Else 'Not Virtual Mode
                ' Without virtual mode the same prompt and group-undo logic runs over
                ' SelectedItems.
                If Listview.SelectedItems.Count > 1 Then
                    U = ClsGlobal.AddToUndo("", "", GetLang("Delete", "Löschen", "general"), clsUndo.EnumActionType.Löschen, Listview.SelLVItem, Listview.SelImagePath, Nothing, True, Nothing, "")
                Else
                    U = Nothing
                End If

                For Each lvi In Listview.SelectedItems
                    If TypeOf (lvi) Is clsPPData.clsPictureDataListview.DataLVItem Then

                    Else


                        If iResult <> _
                        dlgYesNoAlways.enumYesNoAlways.YesforAlltoMoveCopy _
                        AndAlso iResult <> _
                        dlgYesNoAlways.enumYesNoAlways.NoForAllToMoveCopy Then

                            iResult = _dlgYesNoAlways.Alert(String.Format(GetLang( _
                                                                            "ReallyDelete", _
                                                                            "Möchten Sie die Datei " & _
                                                                            "{0} wirlich löschen?", "general"), _
                                                                    lvi.Name))
                        End If

                        If iResult = _
                            dlgYesNoAlways.enumYesNoAlways.Yes OrElse _
                            iResult = _
                            dlgYesNoAlways.enumYesNoAlways.YesforAlltoMoveCopy Then

                            strFileName = lvi.Name
                            If File.Exists(strFileName) = False AndAlso _
                            DirectoryExists(strFileName) = False Then
                                Listview.DeleteLVItemAndAddToUndo(lvi, U)
                            Else
                                DeleteDirOrFile(strFileName, U)
                            End If

                            DoEvents(0)
                        ElseIf iResult = _
                        dlgYesNoAlways.enumYesNoAlways.No OrElse _
                        iResult = _
                        dlgYesNoAlways.enumYesNoAlways. _
                        NoForAllToMoveCopy Then
                            Exit For
                        End If

                    End If
                Next
            End If

            ' The group entry is only registered when at least one child was added to it.
            If U IsNot Nothing AndAlso U.Subitems.Count > 0 Then
                ClsGlobal.AddToUndo(U, Nothing)
            End If
            DoEvents(0)
        Else 'Treeview is selected
            ' A folder in the tree is confirmed with a standard message box; only Yes deletes, and
            ' no group undo entry is involved.
            strFileName = clsTV.SelectedNode.Name
            Result = MessageBox.Show(
            String.Format(GetLang("ReallyDeleteFolder", _
                                  "Möchten Sie den Ordner {0} wirlich" & _
                                  " löschen?", "general"), _
                   strFileName), _
                "Really delete", MessageBoxButtons.YesNoCancel, _
                MessageBoxIcon.Question)
            If Result = Windows.Forms.DialogResult.Yes Then
                DeleteDirOrFile(strFileName)
            End If
        End If
        _blnDontCallEnableMenus = False
        Listview.DontGetPicturesOnScroll = False
        Listview.OnScrollFinished(False)
    End Sub


    ''' <summary>
    ''' Deletes by renaming the file or folder to the name from GetBackPath and recording an undo
    ''' entry that holds both paths; ParentUndo, when given, collects the entry as a child.
    ''' </summary>
    Private Sub DeleteDirOrFile(ByVal strPath As String, Optional ByRef ParentUndo As clsUndo = Nothing)
        Dim strBackPath As String = GetBackPath(strPath)
        gStatus = "frmMain DeleteDirOrFile Start"
        ' Paths that already match RegExBak are refused with a message and left untouched.
        If RegExBak.IsMatch(strPath) Then
            MsgBox(GetLang("CantDeleteFileAlreadyDeleted",
                           "Datei kann nicht gelöscht werden!", Me))
            Exit Sub
        End If

        If DirectoryExists(strPath) = False Then
            If File.Exists(strPath) Then
                gStatus = "frmMain DeleteDirOrFile AddToUndo"
                ' The undo entry is built before the rename but only registered in the Finally
                ' block, and only if the rename did not throw, because the Catch sets U to
                ' Nothing.
                Dim U As clsUndo = AddToUndo(strPath, strBackPath, GetLang(
                                            "Delete", "Löschen", "general"),
                                            clsUndo.EnumActionType.Löschen,
                                            Listview.SelLVItem, Listview.SelImagePath,
                                            ParentUndo, True, Nothing, "")

                ' A raw file's saved thumbnail sits in the same folder: for photo plus the raw
                ' extension with ThumbSize 160 it is photo_Thumb160.jpg. It is deleted outright
                ' and has no undo entry.
                If Path.GetExtension(strPath).ToLower = _RawExt AndAlso _SaveRawThumbs Then
                    Dim thumbpath As String = Path.Combine(Path.GetDirectoryName(strPath), Path.GetFileNameWithoutExtension(strPath) & "_Thumb" & Listview.ThumbSize & ".jpg")
                    If File.Exists(thumbpath) Then
                        gStatus = "frmMain DeleteDirOrFile DeleteThumb"
                        File.Delete(thumbpath)
                    End If
                End If
                Try
                    gStatus = "frmMain DeleteDirOrFile RenameFile to " & strBackPath
                    ' gDelete is set before the rename so FSWatcher_Renamed treats the resulting
                    ' back-name rename as a deletion, and it is reset if the rename fails.
                    gDelete = True
                    ' The viewer's stream on this file is closed first so the viewer does not keep
                    ' the file open during the rename.
                    If _frmViewer IsNot Nothing AndAlso _frmViewer.PicPath = strPath Then
                        If _frmViewer.UcpB.Stream IsNot Nothing Then
                            _frmViewer.UcpB.Stream.Close()
                            _frmViewer.UcpB.Stream = Nothing
                        End If
                    End If
                    ' RenameFile takes only a new file name, so just the name part of the back
                    ' path is used and the file stays in its folder.
                    My.Computer.FileSystem.RenameFile(strPath, Path.GetFileName(strBackPath))
                    WaitForRenameReady(5000)
                Catch ex As Exception
                    MsgBox(ex.Message, , Nothing)
                    gDelete = False
                    U = Nothing
                Finally
                    If U IsNot Nothing Then
                        ClsGlobal.AddToUndo(U, ParentUndo)
                    End If
                End Try
            ElseIf Listview.Items.ContainsKey(strPath) Then
                ' The path is neither a folder nor an existing file, so only the list item is
                ' dropped, together with its entries in the selection, unsaved and checked
                ' collections.
                gStatus = "frmMain DeleteDirOrFile Remove LVItem"
                Dim lvi As ListViewItem = Listview.Items(strPath)
                If Listview.ColSelected.Contains(lvi) Then
                    Listview.ColSelected.Remove(lvi)
                End If
                If Listview.colUnsavedItems.Contains(lvi.Name) Then
                    Listview.colUnsavedItems.Remove(lvi.Name)
                End If
                If Listview.ColChecked.Contains(lvi.Name) Then
                    Listview.ColChecked.Remove(lvi.Name)
                End If
                lvi.Remove()

            End If
        Else
            Try

                ' Watchers on the folder are switched off before the rename and moved to the back
                ' path by UpdateWatchers only after it succeeds; a failed rename skips both the
                ' undo entry and UpdateWatchers.
                DisableWatchers(strPath, True)
                Dim NewName As String = Path.GetFileName(strBackPath)
                gStatus = "frmMain DeleteDirOrFile Rename Directory"
                gDelete = True
                My.Computer.FileSystem.RenameDirectory(strPath, NewName)

                ClsGlobal.AddToUndo(strPath, strBackPath, GetLang("Delete", "Löschen", "general"), clsUndo.EnumActionType.Löschen, Nothing, Nothing, ParentUndo, False, Nothing, "")
                UpdateWatchers(strPath, strBackPath)
            Catch ex As Exception
                gDelete = False
                MsgBox(ex.Message, , Nothing)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Replaces copyFileList with the selected names, clears cutFileList and places the names on
    ''' the clipboard as a file drop list. It also clears the cut flag and enables Paste.
    ''' </summary>
    Private Sub CopyToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles CopyToolStripMenuItem.Click
        gStatus = "frmMain.CopyToolStripMenuItem_Click Start"
        Dim strList As New System.Collections.Specialized.StringCollection()
        If _tvIsSelected = False Then
            If Listview.VirtualMode Then
                For Each lvi As ListViewItem In Listview.ColSelected
                    strList.Add(lvi.Name)
                Next
            Else
                For Each lvi As ListViewItem In Listview.SelectedItems
                    strList.Add(lvi.Name)
                Next
            End If
            If strList.Count > 0 Then
                cutFileList.Clear()
                copyFileList = strList
                ' The list view keeps its own references to both lists and the cut flag, so they
                ' are reassigned after every change.
                Listview.cutFileList = cutFileList
                Listview.copyFileList = copyFileList

                gStatus = "frmMain.CopyToolStripMenuItem_Click SetFileDropList"
                Clipboard.SetFileDropList(strList)
                ' With exactly one item selected and its image loaded, the image is also put on
                ' the clipboard.
                If strList.Count = 1 Then

                    If Listview.SelLVItem IsNot Nothing Then
                        Dim lvp As LibBrabeTro.LVItemProps
                        lvp = CType(Listview.SelLVItem.Tag, LibBrabeTro.LVItemProps)
                        If lvp.Img IsNot Nothing Then
                            gStatus = "frmMain.CopyToolStripMenuItem_Click SetImage"
                            Clipboard.SetImage(lvp.Img)
                        End If
                    End If
                End If
                _blnCut = False
                Listview.blnCut = _blnCut
                PasteToolStripMenuItem.Enabled = True
            End If
        Else
            ' The tree branch copies only the selected node's path and does not reassign the list
            ' view's references.
            If clsTV.SelectedNode Is Nothing = False Then
                strList.Add(clsTV.SelectedNode.Name)
                copyFileList = strList
                cutFileList.Clear()
                gStatus = "frmMain.CopyToolStripMenuItem_Click SetFileDropList TV"
                Clipboard.SetFileDropList(strList)
                _blnCut = False
                PasteToolStripMenuItem.Enabled = True
            End If

        End If
    End Sub


    Private Sub mnuLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        frmLog.ShowDialog()
    End Sub

    ''' <summary>
    ''' Reloads whichever view has focus: the data tree, the folder tree rooted at the listed path,
    ''' or the list from its folder, FTP source or category. The list selection is restored
    ''' afterwards.
    ''' </summary>
    Private Sub mnuRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim strtmp As String = Listview.SelImagePath()
        If clsTVData.HasFocus Then
            clsTVData.SelSearch = False
            clsTVData.LoadData(Listview, 0, clsTVData.SelectedNode.FullPath, "", False, False, False, False, False)
        ElseIf _tvIsSelected Then
            clsTV.InitialDir = Listview.path()
            clsTV.LoadTree()
        Else
            If Listview.Category Is Nothing Then
                If Listview.FTPProps Is Nothing Then
                    LoadListView("")
                Else
                    ' Item drawing for FTP and WebDav is allowed during the reload, and the
                    ' previous setting is restored afterwards.
                    Dim blnDontFTP As Boolean = Listview.blnDontDrawItemFTPWebDav
                    Listview.blnDontDrawItemFTPWebDav = False
                    Listview.LoadFTPDir(Listview.FTPProps, Listview.ShowSubFolders, 2)
                    Listview.blnDontDrawItemFTPWebDav = blnDontFTP
                End If
            Else

                Listview.LoadCategory(Listview.ParentCategory, False, 2)
            End If
            Listview.SelImagePath = strtmp
        End If
    End Sub


    ''' <summary>
    ''' Loads pictures for the visible items; virtual mode is left out.
    ''' </summary>
    Private Sub mnuLoadImages_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Listview.VirtualMode = False Then
            Listview.OnScrollFinished(True)
        End If
    End Sub

    ''' <summary>
    ''' Moves one step back in the Folders history at iFolder and reselects that entry's tree node
    ''' or FTP folder. _blnDontAddFolder stays raised during the move and is cleared in Finally,
    ''' even when an invalid entry throws.
    ''' </summary>
    Private Sub BackToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BackToolStripButton.Click
        If iFolder > 0 Then
            Try
                _blnDontAddFolder = True
                iFolder = iFolder - 1
                Dim strPath As String = Folders(iFolder).Path
                Dim objFTP As LibBrabeTro.clsFTPWebDav.FTPProps = Folders(iFolder).ftpProps
                If String.IsNullOrEmpty(strPath) = False Then
                    ' Category entries begin with the six-character marker #PCat#, which is
                    ' replaced by Node to find the data tree node: #PCat#12 becomes Node12.
                    If strPath.IndexOf("#PCat#") = -1 Then
                        Dim tvns() As TreeNode = clsTV.Nodes.Find(strPath, True)
                        ' Nodes.Find returns an empty array when nothing matches, and its upper
                        ' bound is then -1, so the selection is left unchanged.
                        If tvns.GetUpperBound(0) <> -1 Then
                            Dim tvn As TreeNode = tvns(0)
                            clsTV.Select()
                            clsTV.SelectedNode = tvn
                        End If
                    Else
                        Dim tvns() As TreeNode = clsTVData.Nodes.Find("Node" & strPath.Substring(6), True)
                        If tvns.GetUpperBound(0) <> -1 Then
                            Dim tvn As TreeNode = tvns(0)
                            clsTVData.Select()
                            clsTVData.SelectedNode = tvn
                        End If

                    End If
                ElseIf objFTP IsNot Nothing Then
                    ' FTP nodes are keyed by the URI without a trailing slash; when no node
                    ' matches, the folder is loaded straight into the list and its URI becomes the
                    ' form title.
                    Dim tvns() As TreeNode = clsTV.Nodes.Find(LibBrabeTro.clsFTPWebDav.RemoveLastSlash(objFTP.FullUri.ToString), True)
                    If tvns.GetUpperBound(0) <> -1 Then
                        Dim tvn As TreeNode = tvns(0)
                        clsTV.Select()
                        clsTV.SelectedNode = tvn
                    Else
                        Text = objFTP.FullUri.ToString
                        Listview.LoadFTPDir(objFTP, Listview.ShowSubFolders, 2)
                    End If
                Else
                    ' An entry with neither a path nor FTP data is rejected with an exception;
                    ' iFolder has already been decremented by then.
                    Throw New ApplicationException("Invalid Folder")
                End If
                LastFolder = ""
                If String.IsNullOrEmpty(Folders(iFolder).selImagePath) = False Then
                    Listview.SelImagePath = Folders(iFolder).selImagePath
                End If
            Finally
                _blnDontAddFolder = False
            End Try
        End If
        ' Back is disabled at the start of the history, and Forward is enabled only while later
        ' entries remain.
        If iFolder <= 0 Then
            BackToolStripButton.Enabled = False
        End If
        If iFolder < Folders.Count - 1 Then
            ForwardToolStripButton.Enabled = True
        Else
            ForwardToolStripButton.Enabled = False
        End If
    End Sub

End Class
