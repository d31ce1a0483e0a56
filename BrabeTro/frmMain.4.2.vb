' Keeps every undo menu in step with the global undo stack and replays the newest redo entry
' against the disk, the list view and the viewer. A redo click pops the top entry, refreshes the
' redo menus and sends the entry to a local or FTP replay. Group entries are replayed recursively,
' with each child recorded under a fresh undo parent so it can be undone as one step. During a
' replay, multithreading is switched off on the list view and globally, and file watchers are
' paused around each rename so the program's own changes are fed straight to FSWatcher_Renamed.
' Option Compare Text makes the string = and <> path checks below case-insensitive.
Option Compare Text

#Region "Imports"

Imports LibBrabeTro
#End Region 'Imports

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements LibBrabeTro.IFrmLang

#Region "Fields"

#End Region 'Fields

#Region "Methods"

    ''' <summary>
    ''' Updates the undo.
    ''' </summary>
    Friend Sub UpdateUndo(ByVal sender As Object, ByVal e As System.EventArgs)
        ' When called from a worker thread, the method re-invokes itself on the UI thread with the
        ' same arguments, because the menu controls may only be changed by their owning thread.
        If Me.InvokeRequired Then
            Dim args As New UpdateUndoCallBack(AddressOf UpdateUndo)
            Me.Invoke(args, New Object() {sender, e})
        Else
            ' With an empty undo stack, every undo entry point is disabled: the main menu, the
            ' viewer menu, and the tree and list context menus.
            If ClsGlobal.Undo.Count < 1 Then
                Me.UndoToolStripMenuItem.Enabled = False
                If Me._frmViewer IsNot Nothing Then
                    Me._frmViewer.UndoToolStripMenuItem.Enabled = False
                End If

                Me.clsTV.cmnuUndo.Enabled = False
                Me.Listview.cmnuUndo.Enabled = False
                clsTV.cmnuUndo.Enabled = False
            Else
                ' The caption comes from the last entry, which is the top of the stack: the
                ' localized "Undo", its Action and its OrigPath. A child count is added only for
                ' group entries, so a group with 3 subitems ends in " 3 items".
                Me.UndoToolStripMenuItem.Text = ClsGlobal.GetLang("Undo", "Rückgängig", "general") & " " & ClsGlobal.Undo(ClsGlobal.Undo.Count - 1).Action & " " & ClsGlobal.Undo(ClsGlobal.Undo.Count - 1).OrigPath & If(ClsGlobal.Undo(ClsGlobal.Undo.Count - 1).Subitems IsNot Nothing AndAlso ClsGlobal.Undo(ClsGlobal.Undo.Count - 1).Subitems.Count > 0, " " & ClsGlobal.Undo(ClsGlobal.Undo.Count - 1).Subitems.Count & " " & ClsGlobal.GetLang("items", "Objekte", Me), "")
                If Me._frmViewer IsNot Nothing Then
                    Me._frmViewer.UndoToolStripMenuItem.Text = Me.UndoToolStripMenuItem.Text
                End If

                ' The other menus copy the main item's text so that all undo captions read the
                ' same.
                Me.Listview.cmnuUndo.Text = Me.UndoToolStripMenuItem.Text
                Me.clsTV.cmnuUndo.Text = Me.UndoToolStripMenuItem.Text
                Me.UndoToolStripMenuItem.Enabled = True
                If Me._frmViewer IsNot Nothing Then
                    Me._frmViewer.UndoToolStripMenuItem.Enabled = True
                End If

                Me.Listview.cmnuUndo.Enabled = True
                Me.clsTV.cmnuUndo.Enabled = True
            End If
        End If
    End Sub
#End Region 'Methods

#Region "Redo"

    ''' <summary>
    ''' Redoes the action.
    ''' </summary>
    Public Sub RedoToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RedoToolStripMenuItem.Click
        ' With nothing to redo, the menus are only disabled and nothing is replayed.
        If ClsGlobal.Redo.Count = 0 Then
            Me.RedoToolStripMenuItem.Enabled = False
            If Me._frmViewer IsNot Nothing Then
                Me._frmViewer.RedoToolStripMenuItem.Enabled = False
            End If
        Else
            ' A redo is refused while a rename is in progress, and the user is shown a message
            ' instead.
            If Me._blnIsRenaming Then
                MessageBox.Show(ClsGlobal.GetLang("DontClickSoFast", "Bitte clicken Sie nicht so schnell", Me), "Attention!", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                ' A Nothing parent asks SubRedo to pop and replay the newest top-level entry.
                SubRedo(ClsGlobal.Redo, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Redoes the action.
    ''' </summary>
    Private Sub SubRedo(ByRef colRedo As clsCol.clsColUndo, ByVal Parent As clsUndo)
        Dim clsRedo As clsUndo
        ' With no parent, the collection argument is not used and the last global redo entry is
        ' taken. With a parent, each entry in colRedo is replayed in order under that parent.
        If Parent Is Nothing Then
            clsRedo = ClsGlobal.Redo(ClsGlobal.Redo.Count - 1)
            ' The entry is removed before it is replayed, so the redo menus refreshed by
            ' UpdateRedo already show the next remaining entry.
            ClsGlobal.Redo.RemoveAt(ClsGlobal.Redo.Count - 1)

            UpdateRedo(Me, New System.EventArgs())

            ' Entries with ftpProps go to the FTP replay, and all others are handled on the local
            ' file system.
            If clsRedo.ftpProps Is Nothing Then
                Call SubRedo2(clsRedo, Parent)
            Else
                Call SubRedo2FTP(clsRedo, Parent)
            End If
        Else
            For Each clsRedo In colRedo
                If clsRedo.ftpProps Is Nothing Then
                    Call SubRedo2(clsRedo, Parent)
                Else
                    Call SubRedo2FTP(clsRedo, Parent)
                End If
            Next
        End If


    End Sub

    ''' <summary>
    ''' Redoes the action.
    ''' </summary>
    Private Sub SubRedo2(ByRef clsRedo As clsUndo, ByVal parent As clsUndo)
        Dim strBackPath As String
        Dim bytAddToUndo As Boolean
        ClsGlobal.gStatus = "frmMain.SubRedo2 Start"
        ' The current setting is saved so the Finally block can restore it on both the list view
        ' and the global flag, even after an error.
        Dim blnMultiThread = Me.Listview.MultiThread
        Try
            Me.Listview.MultiThread = False
            ClsGlobal.blnMultiThread = False
            ' A group entry records a new undo group with an empty backup path, then replays its
            ' children under it. Exit Sub still runs the Finally block.
            If clsRedo.Subitems IsNot Nothing AndAlso clsRedo.Subitems.Count > 0 Then

                'Add To Undo
                Dim blnTopLevel As Boolean = parent Is Nothing
                parent = ClsGlobal.AddToUndo(clsRedo.OrigPath, "", clsRedo.Action, clsRedo.ActionType, Nothing, Nothing, parent, False, Nothing, "")
                SubRedo(clsRedo.Subitems, parent)
                ' Only the outermost group reloads the viewer, and only if its selected file still
                ' exists.
                If blnTopLevel AndAlso Me._frmViewer IsNot Nothing AndAlso Not String.IsNullOrEmpty(clsRedo.SelPath) AndAlso IO.File.Exists(clsRedo.SelPath) Then
                    Me._frmViewer.GetImage(clsRedo.SelPath, Nothing, Nothing)
                End If
                Exit Sub
            End If
            'Select clsRedo Path
            Me.Listview.SelImagePath = clsRedo.OrigPath
            ' ImgCreated False means the entry works on files or directories on disk. The Else
            ' branch further down works only on the in-memory images of list items.
            If Not clsRedo.ImgCreated Then
                ClsGlobal.gStatus = "frmMain.SubRedo2 ImgCreated = false"
                ' The file now at OrigPath is moved to this backup path, which frees the name for
                ' the restore step and lets undo move it back.
                strBackPath = ClsGlobal.GetBackPath(clsRedo.OrigPath)
                'If clsUndo is a File then undo it
                If IO.File.Exists(clsRedo.OrigPath) AndAlso
                    clsRedo.ActionType <> 4 AndAlso
                     clsRedo.ActionType <> 20 Then
                    ' Types 4 and 20 skip this backup rename: 20 is moved below, and 4 is handled
                    ' in the backup-path branches.
                    ClsGlobal.gStatus = "frmMain.SubRedo2 File.exists Origpath"
                    Call CheckIfLVItemExists(clsRedo)
                    ' The item's current image is captured before anything changes, so the new
                    ' undo entry can restore it.
                    Dim Image As Image = If(clsRedo.SelLVItem IsNot Nothing, CType(clsRedo.SelLVItem.Tag, LVItemProps).Img, Nothing)
                    ' An empty BakPath means nothing will be restored into OrigPath. The delete
                    ' flag is then set, unless a LastImage exists for the item.
                    If clsRedo.BakPath = "" Then
                        If clsRedo.LastImage Is Nothing Then
                            ClsGlobal.gDelete = True
                        Else
                            Call SetLVItemToLastImageRedo(clsRedo, parent)
                        End If

                    End If
                    ' The viewer's open stream on this file is closed first, so it no longer holds
                    ' the file during the rename.
                    If Me._frmViewer IsNot Nothing AndAlso Me._frmViewer.PicPath = clsRedo.OrigPath AndAlso Me._frmViewer.UcpB.Stream IsNot Nothing Then
                        Me._frmViewer.UcpB.Stream.Close()
                        Me._frmViewer.UcpB.Stream = Nothing
                    End If
                    ' Watchers on the folder are paused, and the handler is called directly with
                    ' the new and old names. The Try/Finally turns the watchers back on even if
                    ' the rename throws.
                    ClsGlobal.DisableWatchers(IO.Path.GetDirectoryName(clsRedo.OrigPath), False)
                    Try
                        My.Computer.FileSystem.RenameFile(clsRedo.OrigPath, IO.Path.GetFileName(strBackPath))
                        FSWatcher_Renamed(Me, New IO.RenamedEventArgs(IO.WatcherChangeTypes.Renamed, IO.Path.GetDirectoryName(clsRedo.OrigPath), IO.Path.GetFileName(strBackPath), IO.Path.GetFileName(clsRedo.OrigPath)))
                    Finally
                        ClsGlobal.EnableWatchers(IO.Path.GetDirectoryName(clsRedo.OrigPath), False)
                    End Try
                    ' The undo entry records OrigPath and its backup path, so undoing reverses the
                    ' move.
                    ClsGlobal.AddToUndo(clsRedo.OrigPath, strBackPath, clsRedo.Action, clsRedo.ActionType, clsRedo.SelLVItem, Me.Listview.SelImagePath, parent, False, Image, clsRedo.OldName)
                    ' The viewer shows SelPath only at top level and only when no backup will
                    ' replace the file.
                    If parent Is Nothing AndAlso Me._frmViewer IsNot Nothing AndAlso Not String.IsNullOrEmpty(clsRedo.SelPath) AndAlso clsRedo.BakPath = "" AndAlso IO.File.Exists(clsRedo.SelPath) Then
                        Me._frmViewer.GetImage(clsRedo.SelPath, Nothing, Nothing)
                    End If

                ElseIf ClsGlobal.DirectoryExists(clsRedo.OrigPath) AndAlso clsRedo.ActionType <> 4 AndAlso clsRedo.ActionType <> 20 Then
                    'has to be path
                    ClsGlobal.gStatus = "frmMain.SubRedo2 directory.exists Origpath"
                    If clsRedo.BakPath = "" Then
                        ClsGlobal.gDelete = True
                    End If
                    ' For directories, watchers are paused recursively. After the rename,
                    ' WaitForRenameReady is called with 5000L, and the watchers are then repointed
                    ' from the old path to the new one.
                    ClsGlobal.DisableWatchers(clsRedo.OrigPath, True)
                    My.Computer.FileSystem.RenameDirectory(clsRedo.OrigPath, IO.Path.GetFileName(strBackPath))
                    Call WaitForRenameReady(5000L)
                    ClsGlobal.AddToUndo(clsRedo.OrigPath, strBackPath, clsRedo.Action, clsRedo.ActionType, Nothing, Nothing, parent, False, Nothing, "")
                    ClsGlobal.UpdateWatchers(clsRedo.OrigPath, strBackPath)
                ElseIf ClsGlobal.DirectoryExists(clsRedo.OrigPath) AndAlso clsRedo.ActionType = 20 Then
                    ' Type 20 moves the item back to OldName. The undo entry swaps the roles, with
                    ' OldName as the path and OrigPath as the old name, so undo moves it forward
                    ' again.
                    My.Computer.FileSystem.MoveDirectory(clsRedo.OrigPath, clsRedo.OldName)
                    ClsGlobal.AddToUndo(clsRedo.OldName, "", clsRedo.Action, clsRedo.ActionType, clsRedo.SelLVItem, Me.Listview.SelImagePath, parent, False, Nothing, clsRedo.OrigPath)
                ElseIf IO.File.Exists(clsRedo.OrigPath) AndAlso clsRedo.ActionType = 20 Then
                    My.Computer.FileSystem.MoveFile(clsRedo.OrigPath, clsRedo.OldName)
                    ClsGlobal.AddToUndo(clsRedo.OldName, "", clsRedo.Action, clsRedo.ActionType, clsRedo.SelLVItem, Me.Listview.SelImagePath, parent, False, Nothing, clsRedo.OrigPath)
                Else
                    ' The flag records that no undo entry was written in this phase, so the
                    ' restore branches below must add one.
                    bytAddToUndo = True
                End If


                ' This restore phase runs after the backup rename above, so OrigPath is free when
                ' the backup file is renamed onto it.
                If IO.File.Exists(clsRedo.BakPath) Then
                    ClsGlobal.gStatus = "frmMain.SubRedo2 File.exists BakPath"
                    Call AddToUndoIfNoOrig(bytAddToUndo, clsRedo, parent)

                    If clsRedo.SelLVItem IsNot Nothing Then

                        ' The restored file replaces any unsaved edit, so the item loses its
                        ' unsaved marker and takes back the OrigPath name.
                        If Me.Listview.colUnsavedItems.Contains(clsRedo.SelLVItem.Name) Then
                            Me.Listview.colUnsavedItems.Remove(clsRedo.SelLVItem.Name)
                        End If
                        If clsRedo.SelLVItem.Name <> clsRedo.OrigPath Then
                            clsRedo.SelLVItem.Name = clsRedo.OrigPath
                        End If

                    End If

                    ClsGlobal.gStatus = " Rename File " & clsRedo.BakPath & " To " & clsRedo.OrigPath
                    ' Open files on the backup path are closed before the rename.
                    ClsGlobal.RaiseCloseAllOpenFiles(Me, clsRedo.BakPath)
                    ClsGlobal.DisableWatchers(IO.Path.GetDirectoryName(clsRedo.BakPath), False)

                    My.Computer.FileSystem.RenameFile(clsRedo.BakPath, IO.Path.GetFileName(clsRedo.OrigPath))
                    ' The backup and the restored file share one folder, so both names are passed
                    ' relative to the backup's directory.
                    FSWatcher_Renamed(Me, New IO.RenamedEventArgs(IO.WatcherChangeTypes.Renamed, IO.Path.GetDirectoryName(clsRedo.BakPath), IO.Path.GetFileName(clsRedo.OrigPath), IO.Path.GetFileName(clsRedo.BakPath)))

                    ClsGlobal.EnableWatchers(IO.Path.GetDirectoryName(clsRedo.BakPath), False)

                    ' The list item is looked up again after the rename, before LastImage is
                    ' applied to it.
                    Call CheckIfLVItemExists(clsRedo)
                    If clsRedo.LastImage IsNot Nothing Then
                        Call SetLVItemToLastImage(clsRedo, parent)
                    End If
                    ' Only a top-level replay reloads the viewer with the restored file.
                    If parent Is Nothing AndAlso Me._frmViewer IsNot Nothing Then
                        ClsGlobal.gStatus = "frmMain.SubRedo2 Reload Image"
                        Me._frmViewer.GetImage(clsRedo.OrigPath, Nothing, Nothing)
                    End If

                ElseIf ClsGlobal.DirectoryExists(clsRedo.BakPath) Then
                    'has to be path
                    ClsGlobal.gStatus = "frmMain.SubRedo2 Rename directory"
                    ' Type 4 records the backup path and OrigPath in swapped roles, while the
                    ' other types record OrigPath with an empty backup.
                    If bytAddToUndo Then
                        If clsRedo.ActionType = 4 Then
                            ClsGlobal.AddToUndo(clsRedo.BakPath, clsRedo.OrigPath, clsRedo.Action, clsRedo.ActionType, Nothing, Nothing, parent, False, Nothing, clsRedo.OldName)
                        Else
                            ClsGlobal.AddToUndo(clsRedo.OrigPath, "", clsRedo.Action, clsRedo.ActionType, Nothing, Nothing, parent, False, Nothing, clsRedo.OldName)
                        End If

                    End If

                    ClsGlobal.DisableWatchers(clsRedo.BakPath, True)
                    My.Computer.FileSystem.RenameDirectory(clsRedo.BakPath, IO.Path.GetFileName(clsRedo.OrigPath))
                    Call WaitForRenameReady(5000L)
                    ClsGlobal.UpdateWatchers(clsRedo.BakPath, clsRedo.OrigPath)
                ElseIf clsRedo.ActionType = 4 Then
                    Call CheckIfLVItemExists(clsRedo)
                    'rotate
                    ClsGlobal.AddToUndo(clsRedo.BakPath, clsRedo.OrigPath, clsRedo.Action, clsRedo.ActionType, clsRedo.SelLVItem, Listview.SelImagePath, parent, False, Nothing, clsRedo.OldName)
                    If clsRedo.SelLVItem IsNot Nothing Then
                        If clsRedo.SelLVItem.Name = clsRedo.BakPath Then
                            If Me._frmViewer IsNot Nothing AndAlso Me._frmViewer.PicPath = clsRedo.BakPath Then
                                Me._frmViewer.SetfrmCaption(clsRedo.OrigPath)
                            End If

                            If Me.Listview.colUnsavedItems.Contains(clsRedo.BakPath) Then
                                Me.Listview.colUnsavedItems(clsRedo.BakPath).FileName = clsRedo.OrigPath
                            End If

                            clsRedo.SelLVItem.Name = clsRedo.OrigPath
                            clsRedo.SelLVItem.Text = IO.Path.GetFileName(clsRedo.OrigPath)
                        End If
                    End If

                End If
            Else
                ClsGlobal.gStatus = "frmMain.SubRedo2 SetLVItemToLastImage"
                ' Type 3 deletes the list item again, and DeleteLVItemAndAddToUndo records that
                ' deletion. The viewer's Index is then assigned its own value, which runs its
                ' setter again after the list has changed.
                If clsRedo.ActionType = 3 Then
                    Me.Listview.DeleteLVItemAndAddToUndo(clsRedo.SelLVItem, parent)
                    If Me._frmViewer IsNot Nothing Then Me._frmViewer.Index = Me._frmViewer.Index
                Else
                    Call CheckIfLVItemExists(clsRedo)
                    If clsRedo.SelLVItem IsNot Nothing Then
                        Dim objOrigBitmap As Image
                        ' The item's current image is captured before the change and stored as the
                        ' image that undo will restore.
                        objOrigBitmap = CType(clsRedo.SelLVItem.Tag, LVItemProps).Img
                        ClsGlobal.AddToUndo(clsRedo.OrigPath, "", clsRedo.Action, clsRedo.ActionType, clsRedo.SelLVItem, Listview.SelImagePath, parent, False, objOrigBitmap, clsRedo.OldName)
                        ' Insert and Paste add the item back. Outside virtual mode, a new item is
                        ' built from the image. In virtual mode, the stored item is added to the
                        ' cache.
                        If clsRedo.ActionType = clsUndo.EnumActionType.Insert OrElse clsRedo.ActionType = clsUndo.EnumActionType.Paste Then
                            If Not Me.Listview.VirtualMode Then
                                Me.Listview.InsertLVItem(objOrigBitmap, False, True, True, Nothing, Nothing, clsRedo.OrigPath, False)
                            Else
                                Me.Listview.myCache.Add(clsRedo.SelLVItem)
                            End If

                        Else
                            ' Every other action type sets the item back to its last image.
                            SetLVItemToLastImageRedo(clsRedo, parent)
                        End If

                    Else
                        ' This exception is caught below and reported through HandleError. By then
                        ' the entry has already been popped from the redo stack.
                        Throw New ApplicationException("SelLVItem " & clsRedo.OrigPath & " not Found!")
                    End If
                End If
            End If

        Catch ex As Exception
            LibBrabeTro.clsErrorHandling.HandleError(ex, "frmMain.SubRedo2")
        Finally
            ' Both multithread flags go back to the values they had when the replay started.
            Me.Listview.MultiThread = blnMultiThread
            ClsGlobal.blnMultiThread = blnMultiThread
        End Try
        ' gStatus marks each stage of the replay. It reaches Finished even when an error was
        ' handled above.
        ClsGlobal.gStatus = "frmMain.SubRedo2 Finished"
    End Sub
#End Region 'Redo

End Class
