' Replays entries from the redo stack against the file system and the list view, and records each
' replayed step back on the undo stack so it can be undone again. The Redo menu handler checks the
' stack and the rename flag. SubRedo then pops the newest entry, or walks a group's subitems, and
' sends each entry to SubRedo2, or to the FTP variant when ftpProps is set. SubRedo2 swaps files
' or directories between their original and backup paths, suspending the folder watchers around
' renames, and then brings the list item, the unsaved-items collection and the viewer in line.
' UpdateUndo keeps the undo menu captions and enabled states in step with the Undo collection on
' the UI thread.
Option Compare Text

Imports System.IO
Imports Microsoft.Win32
Imports prjFTP
Imports clsFolderTreeview
Imports clsZoomPictureBox
Imports LibBrabeTro.clsCol
Imports LibBrabeTro.clsGrafics
Imports LibBrabeTro.ClsGlobal
Imports clsPPData
Imports LibBrabeTro.clsErrorHandling
Imports LibBrabeTro
Imports System.Collections.Concurrent

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IFrmLang

#Region "Undo/Redo"


    ''' <summary>
    ''' Restores a list item to the image stored in the undo entry. The item's name falls back to
    ''' OrigPath when OldName is empty: with OldName "" and OrigPath "C:\p\b.jpg", Name becomes
    ''' "C:\p\b.jpg" and Text becomes "b.jpg". Unsaved-item tracking then follows whether an image
    ''' was kept.
    ''' </summary>
    Private Sub SetLVItemToLastImage(ByVal clsUndo As clsUndo, ByVal Parent As clsUndo)
        If clsUndo.SelLVItem IsNot Nothing Then
            clsUndo.SelLVItem.Name = If(String.IsNullOrEmpty(clsUndo.OldName), clsUndo.OrigPath, clsUndo.OldName)
            clsUndo.SelLVItem.Text = Path.GetFileName(clsUndo.SelLVItem.Name)
            ' A 0x0 size is passed when there is no LastImage, so the Size property is only read
            ' on a real image.
            SetLVItemProps(clsUndo.SelLVItem, clsUndo.LastImage, If(clsUndo.LastImage Is Nothing, New Size(0, 0), clsUndo.LastImage.Size), 0, clsUndo.SelLVItem.Name, -1, False, False)
            ' With no stored image the item shows the file on disk again, so it no longer counts
            ' as unsaved.
            If clsUndo.LastImage Is Nothing Then
                If Listview.colUnsavedItems.Contains(clsUndo.SelLVItem.Name) = True Then
                    Listview.colUnsavedItems.Remove(clsUndo.SelLVItem.Name)
                End If
            Else
                ' An item that is already tracked is not added twice; instead it is marked cyan at
                ' the next step.
                If Listview.colUnsavedItems.Contains(clsUndo.SelLVItem.Name) = False Then
                    If clsUndo.SelLVItem IsNot Nothing Then Listview.colUnsavedItems.Add(New CheckedItem(clsUndo.SelLVItem))
                Else
                    If clsUndo.SelLVItem IsNot Nothing Then clsUndo.SelLVItem.BackColor = Color.Cyan
                End If
            End If
            ' The viewer only gets the item object when the list's lookup by this name returns
            ' this same instance; otherwise it gets Nothing.
            _frmViewer.GetImage(clsUndo.SelLVItem.Name, If(Listview.Items(clsUndo.SelLVItem.Name) Is clsUndo.SelLVItem, clsUndo.SelLVItem, Nothing))
            ' Image indexes above 1 are reset to -1 and the item is redrawn.
            If clsUndo.SelLVItem.ImageIndex > 1 Then
                clsUndo.SelLVItem.ImageIndex = -1
                Listview.DrawLVItem(clsUndo.SelLVItem, False)
            End If
        Else
            ' Callers must supply an entry with a resolved list item; SubRedo2 catches this
            ' exception and hands it to HandleError.
            Throw New ApplicationException("SellvItem is nothing!")
        End If

    End Sub

    ''' <summary>
    ''' Invoke is synchronous, so a background caller waits until the menus are updated on the UI
    ''' thread.
    ''' </summary>
    Friend Sub UpdateUndo(ByVal sender As Object, ByVal e As System.EventArgs)
        If InvokeRequired Then
            ' Obtain the delegate for the UpdateUndo method. 
            Dim UpdateUndoDelegate As New UpdateUndoCallBack(AddressOf UpdateUndo)
            ' Invoke the delegate on the main thread. 
            Invoke(UpdateUndoDelegate, New Object() {sender, e})
        Else
            ' With an empty stack, the undo entries in the main menu, the viewer, the tree and the
            ' list context menus are all disabled.
            If Undo.Count < 1 Then
                UndoToolStripMenuItem.Enabled = False
                If _frmViewer IsNot Nothing Then _frmViewer.UndoToolStripMenuItem.Enabled = False
                clsTV.cmnuUndo.Enabled = False
                Listview.cmnuUndo.Enabled = False
                clsTV.cmnuUndo.Enabled = False
            Else
                ' The caption describes the newest entry. With Action "Rotate", OrigPath
                ' "C:\p\x.jpg" and 3 subitems it reads "<undo text> Rotate C:\p\x.jpg 3 <items
                ' text>". The count part is left out when there are no subitems.
                UndoToolStripMenuItem.Text = GetLang("Undo", "Rückgängig") & " " & Undo.Item(Undo.Count - 1).Action & " " & Undo.Item(Undo.Count - 1).OrigPath & If(Undo.Item(Undo.Count - 1).Subitems IsNot Nothing AndAlso Undo.Item(Undo.Count - 1).Subitems.Count > 0, " " & Undo.Item(Undo.Count - 1).Subitems.Count & " " & GetLang("items", "Objekte", Me), "")

                ' The other menus copy the main caption, so all of them name the same pending
                ' undo.
                If _frmViewer IsNot Nothing Then _frmViewer.UndoToolStripMenuItem.Text = UndoToolStripMenuItem.Text
                Listview.cmnuUndo.Text = UndoToolStripMenuItem.Text
                clsTV.cmnuUndo.Text = UndoToolStripMenuItem.Text
                UndoToolStripMenuItem.Enabled = True
                If _frmViewer IsNot Nothing Then _frmViewer.UndoToolStripMenuItem.Enabled = True
                Listview.cmnuUndo.Enabled = True
                clsTV.cmnuUndo.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' An empty stack only disables the redo items. While a rename is in progress the click is
    ''' refused with a message, so a redo cannot start in the middle of a rename.
    ''' </summary>
    Public Sub RedoToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RedoToolStripMenuItem.Click
        If Redo.Count = 0 Then
            RedoToolStripMenuItem.Enabled = False
            If _frmViewer IsNot Nothing Then _frmViewer.RedoToolStripMenuItem.Enabled = False
            Exit Sub
        Else
            If _blnIsRenaming = True Then
                MessageBox.Show(GetLang("DontClickSoFast", "Bitte clicken Sie nicht so schnell", Me), "Attention!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
        End If

        ' Passing Parent Nothing makes SubRedo take the newest entry from the Redo stack.
        SubRedo(Redo, Nothing)
    End Sub
    ''' <summary>
    ''' Top level (Parent Nothing): reads the Redo field directly, takes its last entry in LIFO
    ''' order and ignores colRedo. Group level: replays every entry of colRedo in collection order
    ''' under the given parent.
    ''' </summary>
    Private Sub SubRedo(ByRef colRedo As clsColUndo, ByVal Parent As clsUndo)
        Dim RedoItem As clsUndo
        If Parent Is Nothing Then
            RedoItem = Redo.Item(Redo.Count - 1) 'get last item of colRedo
            Redo.RemoveAt(Redo.Count - 1)
            ' The entry is removed and the redo menu refreshed before the replay, so the entry
            ' leaves the stack whether or not the replay succeeds.
            UpdateRedo(Me, New System.EventArgs)
            If RedoItem.ftpProps Is Nothing Then
                SubRedo2(RedoItem, Parent)
            Else
                SubRedo2FTP(RedoItem, Parent)
            End If
        Else
            ' Each child is replayed with the same Parent, so AddToUndo records them all under one
            ' undo group.
            For Each RedoItem In colRedo
                If RedoItem.ftpProps Is Nothing Then
                    SubRedo2(RedoItem, Parent)
                Else
                    SubRedo2FTP(RedoItem, Parent)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Performs one redo entry. Multithreaded list handling is switched off for the whole
    ''' operation, and the previous setting is restored in Finally on every exit path, including the
    ''' early Exit Sub for groups.
    ''' </summary>
    Private Sub SubRedo2(ByRef clsRedo As clsUndo, ByVal parent As clsUndo)
        Dim tmpBackPath As String
        Dim deleted As Boolean
        gStatus = "frmMain.SubRedo2 Start"
        Dim prevMultiThread As Boolean = Listview.MultiThread
        Try
            Dim Pic As Image
            Listview.MultiThread = False
            blnMultiThread = False
            ' A group entry creates a fresh undo parent, with an empty backup path, and replays
            ' its children under it. The per-entry file logic below is then skipped.
            If clsRedo.Subitems IsNot Nothing AndAlso clsRedo.Subitems.Count > 0 Then
                'Undo für Modifizierungen keinesfals nach Redo aufnehmen!
                SubRedo(clsRedo.Subitems, AddToUndo(clsRedo.OrigPath, "", clsRedo.Action, clsRedo.ActionType, Nothing, Nothing, parent, False, Nothing))
                ' Only a top-level redo reloads the viewer, so a nested group does not reload it
                ' once per child.
                If parent Is Nothing AndAlso _frmViewer IsNot Nothing AndAlso Not String.IsNullOrEmpty(clsRedo.SelPath) AndAlso File.Exists(clsRedo.SelPath) Then
                    _frmViewer.GetImage(clsRedo.SelPath, Nothing)
                End If
                Exit Sub
            End If
            ' SelImagePath is set first because the AddToUndo calls below pass it as the selected
            ' path.
            Listview.SelImagePath = clsRedo.OrigPath
            ' When ImgCreated is False, the entry's OrigPath is moved aside or relocated and
            ' BakPath is restored. When ImgCreated is True, the file for the entry no longer
            ' exists and only the list and undo state are rebuilt.
            If clsRedo.ImgCreated = False Then
                'sollte niemals auftreten!
                gStatus = "frmMain.SubRedo2 ImgCreated = false"
                ' tmpBackPath is the backup path. The current file or folder is renamed to it, so the
                ' redo can be undone again.
                tmpBackPath = GetBackPath(clsRedo.OrigPath)
                ' For actions other than rename or move, the current file is renamed to the backup
                ' name, so undoing the redo can bring it back.
                If File.Exists(clsRedo.OrigPath) AndAlso Not clsRedo.ActionType = clsUndo.EnumActionType.Rename AndAlso Not clsRedo.ActionType = clsUndo.EnumActionType.Move Then
                    gStatus = "frmMain.SubRedo2 File.exists Origpath"
                    CheckIfLVItemExists(clsRedo)
                    ' The item's current image is taken before the rename and handed to AddToUndo,
                    ' so the undo entry can show it.
                    Pic = If(clsRedo.SelLVItem IsNot Nothing, CType(clsRedo.SelLVItem.Tag, LVItemProps).Img, Nothing)
                    ' An empty BakPath means there is no backup to restore. Without a LastImage
                    ' only gDelete is set; otherwise the item is reset to the stored image.
                    If clsRedo.BakPath = "" Then
                        'anscheinend wurde das Bild verändert, jetzt rückgängig und dann original löschen.
                        If clsRedo.LastImage Is Nothing Then
                            gDelete = True
                        Else
                            SetLVItemToLastImageRedo(clsRedo, parent)
                        End If
                    End If
                    ' The viewer's stream on this file is closed first; otherwise the open handle
                    ' would make the rename fail.
                    If _frmViewer IsNot Nothing AndAlso _frmViewer.PicPath = clsRedo.OrigPath AndAlso _frmViewer.UcpB.Stream IsNot Nothing Then
                        _frmViewer.UcpB.Stream.Close()
                        _frmViewer.UcpB.Stream = Nothing
                    End If
                    ' Watchers are off during the rename so they do not react to it.
                    ' FSWatcher_Renamed is then called by hand, with the directory, the new name
                    ' and the old name, so the UI sees the change. Finally turns the watchers back
                    ' on even if the rename throws.
                    DisableWatchers(Path.GetDirectoryName(clsRedo.OrigPath))
                    Try
                        My.Computer.FileSystem.RenameFile(clsRedo.OrigPath, Path.GetFileName(tmpBackPath))
                        FSWatcher_Renamed(Me, New RenamedEventArgs(IO.WatcherChangeTypes.Renamed, Path.GetDirectoryName(clsRedo.OrigPath), Path.GetFileName(tmpBackPath), Path.GetFileName(clsRedo.OrigPath)))
                    Finally
                        EnableWatchers(Path.GetDirectoryName(clsRedo.OrigPath))
                    End Try
                    ' The undo entry maps OrigPath to the backup path and keeps OldName, so the
                    ' next undo can reverse this step.
                    AddToUndo(clsRedo.OrigPath, tmpBackPath, clsRedo.Action, clsRedo.ActionType, clsRedo.SelLVItem, Listview.SelImagePath, parent, False, Pic, clsRedo.OldName)
                    ' The viewer reloads SelPath only for a top-level entry that has no backup,
                    ' because the restore branch below reloads OrigPath itself.
                    If parent Is Nothing AndAlso _frmViewer IsNot Nothing AndAlso Not String.IsNullOrEmpty(clsRedo.SelPath) AndAlso clsRedo.BakPath = "" AndAlso File.Exists(clsRedo.SelPath) Then
                        _frmViewer.GetImage(clsRedo.SelPath, Nothing)
                    End If
                ElseIf DirectoryExists(clsRedo.OrigPath) AndAlso Not clsRedo.ActionType = clsUndo.EnumActionType.Rename AndAlso Not clsRedo.ActionType = clsUndo.EnumActionType.Move Then
                    ' Directory version of the same swap. Watchers are disabled on the directory
                    ' itself, and after WaitForRenameReady they are re-pointed from OrigPath to
                    ' the backup path.
                    gStatus = "frmMain.SubRedo2 directory.exists Origpath"
                    If clsRedo.BakPath = "" Then
                        'anscheinend wurde das Bild verändert, jetzt rückgängig und dann original löschen.
                        gDelete = True
                    End If

                    DisableWatchers(clsRedo.OrigPath, True)
                    My.Computer.FileSystem.RenameDirectory(clsRedo.OrigPath, Path.GetFileName(tmpBackPath))
                    WaitForRenameReady()
                    AddToUndo(clsRedo.OrigPath, tmpBackPath, clsRedo.Action, clsRedo.ActionType, Nothing, Nothing, parent, False, Nothing)
                    UpdateWatchers(clsRedo.OrigPath, tmpBackPath)
                ElseIf DirectoryExists(clsRedo.OrigPath) AndAlso clsRedo.ActionType = clsUndo.EnumActionType.Move Then
                    'kann bei RedoFunction nicht mehr rückgäng gemacht werden sondern nur remove from list
                    My.Computer.FileSystem.MoveDirectory(clsRedo.OrigPath, clsRedo.OldName)
                    'Restore directories after remove from list
                    AddToUndo(clsRedo.OldName, "", clsRedo.Action, clsRedo.ActionType, clsRedo.SelLVItem, Listview.SelImagePath, parent, False, Nothing, clsRedo.OrigPath)
                ElseIf File.Exists(clsRedo.OrigPath) AndAlso clsRedo.ActionType = clsUndo.EnumActionType.Move Then
                    'kann bei RedoFunction nicht mehr rückgäng gemacht werden sondern nur remove from list
                    My.Computer.FileSystem.MoveFile(clsRedo.OrigPath, clsRedo.OldName)
                    'Restore files after remove from list
                    AddToUndo(clsRedo.OldName, "", clsRedo.Action, clsRedo.ActionType, clsRedo.SelLVItem, Listview.SelImagePath, parent, False, Nothing, clsRedo.OrigPath)
                Else
                    'kann geschehen wenn addfilestovideo contextmenuitems in multiselection verwendet werden und die datei oder das verzeichnis bereits weg sind!
                    deleted = True
                End If
                ' OrigPath is now free. When the backup is a file, it is renamed back to OrigPath.
                ' AddToUndoIfNoOrig receives the deleted flag because no undo entry was recorded
                ' above when OrigPath was missing.
                If File.Exists(clsRedo.BakPath) Then
                    'current deleted
                    gStatus = "frmMain.SubRedo2 File.exists BakPath"
                    AddToUndoIfNoOrig(deleted, clsRedo, parent)
                    If clsRedo.SelLVItem IsNot Nothing Then
                        ' The restored file replaces any edits, so the item leaves the unsaved
                        ' collection, and its name is realigned to OrigPath before the rename.
                        If Listview.colUnsavedItems.Contains(clsRedo.SelLVItem.Name) Then Listview.colUnsavedItems.Remove(clsRedo.SelLVItem.Name)
                        If clsRedo.SelLVItem.Name <> clsRedo.OrigPath Then clsRedo.SelLVItem.Name = clsRedo.OrigPath
                    End If

                    gStatus = " Rename File " & clsRedo.BakPath & " To " & clsRedo.OrigPath
                    ' Other open handles on the backup are closed so the rename can proceed.
                    RaiseCloseAllOpenFiles(Me, clsRedo.BakPath)
                    DisableWatchers(Path.GetDirectoryName(clsRedo.BakPath))
                    My.Computer.FileSystem.RenameFile(clsRedo.BakPath, Path.GetFileName(clsRedo.OrigPath))
                    ' Same manual rename notification as above: the new name is OrigPath and the
                    ' old name is BakPath.
                    FSWatcher_Renamed(Me, New RenamedEventArgs(IO.WatcherChangeTypes.Renamed, Path.GetDirectoryName(clsRedo.BakPath), Path.GetFileName(clsRedo.OrigPath), Path.GetFileName(clsRedo.BakPath)))
                    EnableWatchers(Path.GetDirectoryName(clsRedo.BakPath))
                    ' The list item is resolved again after the rename, since its name has
                    ' changed.
                    CheckIfLVItemExists(clsRedo)
                    If clsRedo.LastImage IsNot Nothing Then SetLVItemToLastImage(clsRedo, parent)
                    If parent Is Nothing AndAlso _frmViewer IsNot Nothing Then
                        gStatus = "frmMain.SubRedo2 Reload Image"
                        _frmViewer.GetImage(clsRedo.OrigPath, Nothing)
                    End If
                ElseIf DirectoryExists(clsRedo.BakPath) Then
                    gStatus = "frmMain.SubRedo2 Rename directory"
                    ' When OrigPath was missing, nothing has been recorded yet. A rename records a
                    ' BakPath-to-OrigPath entry; any other action records OrigPath with no backup.
                    If deleted Then
                        If clsRedo.ActionType = clsUndo.EnumActionType.Rename Then
                            AddToUndo(clsRedo.BakPath, clsRedo.OrigPath, clsRedo.Action, clsRedo.ActionType, Nothing, Nothing, parent, False, Nothing, clsRedo.OldName) 'old name ergänzt
                        Else
                            AddToUndo(clsRedo.OrigPath, "", clsRedo.Action, clsRedo.ActionType, Nothing, Nothing, parent, False, Nothing, clsRedo.OldName) 'old name ergänzt
                        End If
                    End If
                    ' The backup directory is renamed back to OrigPath with its watchers
                    ' suspended, then the watchers are re-pointed to the restored path.
                    DisableWatchers(clsRedo.BakPath, True)
                    My.Computer.FileSystem.RenameDirectory(clsRedo.BakPath, Path.GetFileName(clsRedo.OrigPath))
                    WaitForRenameReady()
                    UpdateWatchers(clsRedo.BakPath, clsRedo.OrigPath)
                Else
                    'file has been deleted so don't add it to undo list
                    If clsRedo.ActionType = clsUndo.EnumActionType.Rename Then
                        ' A rename with no backup on disk is still recorded, so it stays undoable,
                        ' and the list item is renamed in place.
                        CheckIfLVItemExists(clsRedo)
                        AddToUndo(clsRedo.BakPath, clsRedo.OrigPath, clsRedo.Action, clsRedo.ActionType, clsRedo.SelLVItem, Listview.SelImagePath, parent, False, Nothing, clsRedo.OldName) 'old name ergänzt
                        ' If the item still carries BakPath, the list has not caught up yet. With
                        ' BakPath "C:\p\old.jpg" and OrigPath "C:\p\new.jpg", the viewer caption,
                        ' the unsaved entry's FileName, the item Name and the Text "new.jpg" are
                        ' all moved over.
                        If clsRedo.SelLVItem IsNot Nothing AndAlso clsRedo.SelLVItem.Name = clsRedo.BakPath Then
                            'list item has not changed icon yet, but name has changed.
                            If _frmViewer IsNot Nothing AndAlso _frmViewer.PicPath = clsRedo.BakPath Then _frmViewer.SetfrmCaption(clsRedo.OrigPath)
                            If Listview.colUnsavedItems.Contains(clsRedo.BakPath) = True Then Listview.colUnsavedItems(clsRedo.BakPath).FileName = clsRedo.OrigPath
                            clsRedo.SelLVItem.Name = clsRedo.OrigPath
                            clsRedo.SelLVItem.Text = Path.GetFileName(clsRedo.OrigPath)
                            'lvitem is found in next pass
                        End If
                    End If
                End If
            Else
                'File already added to redo: does not exist anymoe
                gStatus = "frmMain.SubRedo2 SetLVItemToLastImage"
                ' A redone delete removes the list item and records its own undo. Reassigning the
                ' viewer's Index to itself makes it load the image now at that position.
                If clsRedo.ActionType = clsUndo.EnumActionType.Delete Then
                    Listview.DeleteLVItemAndAddToUndo(clsRedo.SelLVItem, parent) 'don't draw preview
                    If _frmViewer IsNot Nothing Then _frmViewer.Index = _frmViewer.Index 'load next image
                Else
                    ' For other actions the item's image is recorded for undo. Copy and move then
                    ' add the item back, either by insertion in normal mode or through the cache
                    ' in virtual mode. All other actions restore the stored image.
                    CheckIfLVItemExists(clsRedo)
                    If clsRedo.SelLVItem IsNot Nothing Then
                        Pic = CType(clsRedo.SelLVItem.Tag, LVItemProps).Img
                        AddToUndo(clsRedo.OrigPath, "", clsRedo.Action, clsRedo.ActionType, clsRedo.SelLVItem, Listview.SelImagePath, parent, False, Pic, clsRedo.OldName) 'add new file to undo
                        If clsRedo.ActionType = clsUndo.EnumActionType.Copy OrElse clsRedo.ActionType = clsUndo.EnumActionType.Move Then
                            If Listview.VirtualMode = False Then
                                Listview.InsertLVItem(Pic, False, True, True, Nothing, Nothing, clsRedo.OrigPath, False)
                            Else
                                Listview.myCache.Add(clsRedo.SelLVItem)
                            End If


                        Else
                            SetLVItemToLastImageRedo(clsRedo, parent)
                        End If
                    Else
                        ' A missing item aborts the redo; the Catch below reports it.
                        Throw New ApplicationException("SelLVItem " & clsRedo.OrigPath & " not Found!")
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors are reported and not rethrown, so callers such as SubRedo carry on with the
            ' next entry.
            HandleError(ex, "frmMain.SubRedo2")
        Finally
            Listview.MultiThread = prevMultiThread
            blnMultiThread = prevMultiThread
        End Try
        ' gStatus is overwritten at each stage, so it holds the last step reached.
        gStatus = "frmMain.SubRedo2 Finished"
    End Sub
#End Region

End Class
