' Reverses one recorded undo entry for the image list and records the matching redo entry through
' ClsGlobal.AddToRedo. A grouped entry creates a redo group and passes its children to SubUndo
' with that group as their Parent. A leaf entry does one of three things: it swaps files or
' folders on disk with their backups, it moves a renamed or moved path back, or, when its image
' was made in memory, it restores only the list item. Folder watchers are paused around most disk
' renames, and FSWatcher_Renamed is called by hand so the list follows the change. Multithreaded
' list handling is off for the whole call and is reset in a Finally block.
Option Compare Text

Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Imports LibBrabeTro

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Classes"
#Region "clsPPData"

#End Region '#Region "clsPPData"
#Region "Functions"
#Region "Common"

    ''' <summary>
    ''' Parent is Nothing only for a top-level call; nested calls pass the redo group, and the
    ''' viewer reloads only at top level. Errors, including the not-found exception thrown below, go
    ''' to clsErrorHandling.HandleError and are not rethrown to the caller.
    ''' </summary>
    Private Sub SubUndo2(ByRef clsUndo As clsUndo, ByVal Parent As clsUndo)
        ' Set when neither a file nor a folder exists at OrigPath. The backup branches then add
        ' the redo entry themselves through AddToRedoIfNoOrig.
        Dim isNoOrig As Boolean = False
        ClsGlobal.gStatus = "frmMain.SubUndo2 Start"
        ' The list flag and ClsGlobal.blnMultiThread are both restored from this one saved value
        ' in the Finally block.
        Dim prevMultiThread As Boolean = Listview.MultiThread
        Try
            Dim isTopLevel As Boolean = False
            Listview.MultiThread = False
            ClsGlobal.blnMultiThread = False
            If Not clsUndo.Subitems Is Nothing AndAlso clsUndo.Subitems.Count > 0 Then
                ' Read before Parent is replaced by the new group, so it reflects what the caller
                ' passed.
                isTopLevel = Parent Is Nothing
                ' The returned group entry is handed to SubUndo as the Parent for the children's
                ' redo entries.
                Parent = ClsGlobal.AddToRedo(clsUndo.OrigPath, "", clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, clsUndo.SelPath, Parent, clsUndo.LastImage, "")
                SubUndo(clsUndo.Subitems, Parent)
                If isTopLevel AndAlso _frmViewer IsNot Nothing AndAlso Not String.IsNullOrEmpty(clsUndo.SelPath) AndAlso File.Exists(clsUndo.SelPath) Then _frmViewer.GetImage(clsUndo.SelPath, Nothing, Nothing)
            Else
                ' This value is stored as the selected path in the leaf's redo entries below.
                Listview.SelImagePath = clsUndo.OrigPath
                Dim tmpBackPath = ""
                Dim tmpImage As Image = Nothing
                If Not clsUndo.ImgCreated() Then
                    ClsGlobal.gStatus = "frmMain.SubUndo2 ImgCreated = false"
                    ' A free name that the current OrigPath content is parked under. Only its file
                    ' name is used by the renames, so the parked item stays in OrigPath's folder.
                    tmpBackPath = ClsGlobal.GetBackPath(clsUndo.OrigPath)
                    ' Move and Rename are excluded here and handled by the OldName or
                    ' BakPath branches.
                    If File.Exists(clsUndo.OrigPath) AndAlso clsUndo.ActionType <> LibBrabeTro.clsUndo.EnumActionType.Move AndAlso clsUndo.ActionType <> LibBrabeTro.clsUndo.EnumActionType.Rename Then
                        ClsGlobal.gStatus = "frmMain.SubUndo2 File.exists Origpath"
                        CheckIfLVItemExists(clsUndo)
                        ' Captures the thumbnail before the item may be reset below, so the redo
                        ' entry can carry it.
                        tmpImage = If(clsUndo.SelLVItem Is Nothing, Nothing, (DirectCast(clsUndo.SelLVItem.Tag, LVItemProps)).Img)
                        If clsUndo.BakPath = "" Then
                            If clsUndo.LastImage Is Nothing Then
                                ' With no backup and no earlier image, the item is treated as one
                                ' the action created. The global delete flag is set before the
                                ' rename and its hand-raised event below.
                                ClsGlobal.gDelete = True
                            Else
                                SetLVItemToLastImage(clsUndo, Parent)
                            End If
                        End If
                        ' The viewer's open stream on this file is closed first; an open handle
                        ' could make the rename fail.
                        If _frmViewer IsNot Nothing AndAlso _frmViewer.PicPath = clsUndo.OrigPath AndAlso _frmViewer.UcpB.Stream IsNot Nothing Then
                            _frmViewer.UcpB.Stream.Close()
                            _frmViewer.UcpB.Stream = Nothing
                        End If
                        ClsGlobal.gStatus = "frmMain.SubUndo2 RenameFile " & clsUndo.OrigPath & " To " & tmpBackPath & " gDelete " & ClsGlobal.gDelete
                        ' The folder's watchers are paused so the rename is handled once, through
                        ' the direct FSWatcher_Renamed call with the new and old names. The
                        ' Finally turns them back on even if the rename throws.
                        ClsGlobal.DisableWatchers(IO.Path.GetDirectoryName(clsUndo.OrigPath), False)
                        Try
                            My.Computer.FileSystem.RenameFile(clsUndo.OrigPath, Path.GetFileName(tmpBackPath))
                            FSWatcher_Renamed(Me, New System.IO.RenamedEventArgs(IO.WatcherChangeTypes.Renamed, Path.GetDirectoryName(clsUndo.OrigPath), Path.GetFileName(tmpBackPath), Path.GetFileName(clsUndo.OrigPath)))
                        Finally
                            ClsGlobal.EnableWatchers(IO.Path.GetDirectoryName(clsUndo.OrigPath), False)
                        End Try
                        ' The redo entry pairs OrigPath with the back name that now holds the
                        ' file, so redo can swap it back in.
                        ClsGlobal.AddToRedo(clsUndo.OrigPath, tmpBackPath, clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, Listview.SelImagePath, Parent, tmpImage, clsUndo.OldName)
                        ' Only a top-level call with no backup to restore reloads the viewer here;
                        ' with a backup, the reload happens after the restore below.
                        If Parent Is Nothing AndAlso clsUndo.BakPath = "" Then
                            If _frmViewer IsNot Nothing AndAlso Not String.IsNullOrEmpty(clsUndo.SelPath) AndAlso File.Exists(clsUndo.SelPath) Then _frmViewer.GetImage(clsUndo.SelPath, Nothing, Nothing)
                        End If
                    ElseIf ClsGlobal.DirectoryExists(clsUndo.OrigPath) AndAlso clsUndo.ActionType <> LibBrabeTro.clsUndo.EnumActionType.Move AndAlso clsUndo.ActionType <> LibBrabeTro.clsUndo.EnumActionType.Rename Then
                        ClsGlobal.gStatus = "frmMain.SubUndo2 directory.exists Origpath"
                        If clsUndo.BakPath = "" Then
                            ClsGlobal.gDelete = True
                        End If
                        ' If the folder rename fails, the user is told, watchers are re-enabled
                        ' and the method returns early. The Finally still resets the multithread
                        ' flags, but the finished status is not written.
                        Try
                            ClsGlobal.DisableWatchers(clsUndo.OrigPath, True)
                            My.Computer.FileSystem.RenameDirectory(clsUndo.OrigPath, Path.GetFileName(tmpBackPath))
                            WaitForRenameReady(5000)
                            ClsGlobal.AddToRedo(clsUndo.OrigPath, tmpBackPath, clsUndo.Action, clsUndo.ActionType, Nothing, Nothing, Parent, Nothing, "")
                            ClsGlobal.UpdateWatchers(clsUndo.OrigPath, tmpBackPath)
                        Catch
                            MsgBox(ClsGlobal.GetLang("UndoNotPossible", "Rückgängig nicht möglich!", "general"))
                            ClsGlobal.EnableWatchers(clsUndo.OrigPath, True)
                            Return
                        End Try
                    Else
                        isNoOrig = True
                    End If
                    ' Restores the backup into OrigPath's name. Order matters: OrigPath was parked
                    ' above, so the name is free. Example: an edit of a.jpg kept backup b; undo
                    ' first renames a.jpg to the back name, then renames b to a.jpg.
                    If clsUndo.BakPath <> "" Then
                        If File.Exists(clsUndo.BakPath) Then
                            ' A restored file is no longer unsaved, so its path is dropped from
                            ' the unsaved list.
                            If clsUndo.SelLVItem IsNot Nothing AndAlso Listview.colUnsavedItems.Contains(clsUndo.SelLVItem.Name) Then
                                Listview.colUnsavedItems.Remove(clsUndo.SelLVItem.Name)
                            End If
                            AddToRedoIfNoOrig(isNoOrig, clsUndo, Parent)
                            ClsGlobal.gStatus = "frmMain.SubUndo2 File.exists BakPath"
                            ClsGlobal.gStatus = " Rename File " & clsUndo.BakPath & " To " & clsUndo.OrigPath
                            ' The item is keyed by path, so it is renamed to OrigPath to match the
                            ' restored file.
                            If clsUndo.SelLVItem IsNot Nothing AndAlso clsUndo.SelLVItem.Name <> clsUndo.OrigPath Then
                                clsUndo.SelLVItem.Name = clsUndo.OrigPath
                            End If
                            ' Requests that handles open on the backup be closed, so the rename
                            ' below can proceed.
                            ClsGlobal.RaiseCloseAllOpenFiles(Me, clsUndo.BakPath)
                            ClsGlobal.DisableWatchers(IO.Path.GetDirectoryName(clsUndo.BakPath), False)
                            ' The restored file takes OrigPath's file name inside BakPath's
                            ' folder.
                            My.Computer.FileSystem.RenameFile(clsUndo.BakPath, Path.GetFileName(clsUndo.OrigPath))
                            FSWatcher_Renamed(Me, New System.IO.RenamedEventArgs(IO.WatcherChangeTypes.Renamed, Path.GetDirectoryName(clsUndo.BakPath), Path.GetFileName(clsUndo.OrigPath), Path.GetFileName(clsUndo.BakPath)))
                            ClsGlobal.EnableWatchers(IO.Path.GetDirectoryName(clsUndo.BakPath), False)
                            CheckIfLVItemExists(clsUndo)
                            If clsUndo.LastImage IsNot Nothing Then
                                SetLVItemToLastImage(clsUndo, Parent)
                            End If
                            ' Only a top-level call reloads the viewer, here with the restored
                            ' OrigPath.
                            If Parent Is Nothing Then
                                If _frmViewer IsNot Nothing Then
                                    ClsGlobal.gStatus = "frmMain.SubUndo2 Reload Image"
                                    _frmViewer.GetImage(clsUndo.OrigPath, Nothing, Nothing)
                                End If
                            End If
                        ElseIf ClsGlobal.DirectoryExists(clsUndo.BakPath) Then
                            ' Folder backups are restored the same way; no redo entry is added
                            ' here unless OrigPath was missing.
                            AddToRedoIfNoOrig(isNoOrig, clsUndo, Parent)
                            ClsGlobal.gStatus = "frmMain.SubUndo2 Rename directory"
                            ClsGlobal.DisableWatchers(clsUndo.BakPath, True)
                            My.Computer.FileSystem.RenameDirectory(clsUndo.BakPath, Path.GetFileName(clsUndo.OrigPath))
                            WaitForRenameReady(5000)
                            ClsGlobal.UpdateWatchers(clsUndo.BakPath, clsUndo.OrigPath)
                        Else
                            ' With neither a backup file nor a backup folder, a Move undo
                            ' touches no disk. It only renames the list item, the viewer caption
                            ' and the unsaved entry from BakPath back to OrigPath. Its redo entry
                            ' swaps the two paths.
                            If clsUndo.ActionType = LibBrabeTro.clsUndo.EnumActionType.Move Then
                                CheckIfLVItemExists(clsUndo)
                                ClsGlobal.AddToRedo(clsUndo.BakPath, clsUndo.OrigPath, clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, Listview.SelImagePath, Parent, Nothing, clsUndo.OldName)
                                If clsUndo.SelLVItem IsNot Nothing AndAlso clsUndo.SelLVItem.Name = clsUndo.BakPath Then
                                    If _frmViewer IsNot Nothing AndAlso _frmViewer.PicPath = clsUndo.BakPath Then
                                        _frmViewer.SetfrmCaption(clsUndo.OrigPath)
                                    End If
                                    If Listview.colUnsavedItems.Contains(clsUndo.BakPath) Then
                                        Listview.colUnsavedItems(clsUndo.BakPath).FileName = clsUndo.OrigPath
                                    End If
                                    clsUndo.SelLVItem.Name = clsUndo.OrigPath
                                    clsUndo.SelLVItem.Text = Path.GetFileName(clsUndo.OrigPath)
                                End If
                            End If
                        End If
                    Else
                        ' For Rename and Move, OrigPath holds the current name and OldName the
                        ' previous one. After the move back, the redo entry swaps them.
                        If ClsGlobal.DirectoryExists(clsUndo.OrigPath) AndAlso (clsUndo.ActionType = LibBrabeTro.clsUndo.EnumActionType.Rename OrElse clsUndo.ActionType = LibBrabeTro.clsUndo.EnumActionType.Move) Then
                            ' MoveDirectory and File.Move take full paths, so OldName may lie in
                            ' another folder. Watchers are not paused on this branch. File.Move
                            ' throws if a file already exists at OldName, and that error goes to
                            ' HandleError.
                            My.Computer.FileSystem.MoveDirectory(clsUndo.OrigPath, clsUndo.OldName)
                            ClsGlobal.AddToRedo(clsUndo.OldName, "", clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, Listview.SelImagePath, Parent, Nothing, clsUndo.OrigPath)
                        ElseIf File.Exists(clsUndo.OrigPath) AndAlso (clsUndo.ActionType = LibBrabeTro.clsUndo.EnumActionType.Rename OrElse clsUndo.ActionType = LibBrabeTro.clsUndo.EnumActionType.Move) Then
                            File.Move(clsUndo.OrigPath, clsUndo.OldName)
                            ClsGlobal.AddToRedo(clsUndo.OldName, "", clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, Listview.SelImagePath, Parent, Nothing, clsUndo.OrigPath)
                        End If
                    End If
                Else
                    ClsGlobal.gStatus = "frmMain.SubUndo2 SetLVItemToLastImage"
                    ' Entries whose image was made in memory touch no disk. For Delete, the item
                    ' is recreated with empty properties when it has lost its name or text.
                    If clsUndo.ActionType = LibBrabeTro.clsUndo.EnumActionType.Delete Then
                        If String.IsNullOrEmpty(clsUndo.SelLVItem.Name) OrElse String.IsNullOrEmpty(clsUndo.SelLVItem.Text) Then
                            clsUndo.SelLVItem = Listview.Items.Add(clsUndo.OrigPath)
                            clsUndo.SelLVItem.Name = clsUndo.OrigPath
                            clsGrafics.SetLVItemProps(clsUndo.SelLVItem, Nothing, New Size(0, 0), 0, clsUndo.SelLVItem.Name, -1, False, False)
                        End If
                        ' In virtual mode, items live in myCache rather than Items. Either way,
                        ' the item is added only if it is not already present, so a freshly
                        ' recreated item is not added twice.
                        If Listview.VirtualMode Then
                            If Not Listview.myCache.Contains(clsUndo.SelLVItem) Then
                                Listview.myCache.Add(clsUndo.SelLVItem)
                            End If
                        ElseIf Not Listview.Items.Contains(clsUndo.SelLVItem) Then
                            Listview.Items.Add(clsUndo.SelLVItem)
                        End If
                    Else
                        CheckIfLVItemExists(clsUndo)
                    End If
                    If clsUndo.SelLVItem IsNot Nothing Then
                        ' The item's current image becomes the redo image, so redo can reapply it.
                        Dim lastImage As Image = (DirectCast(clsUndo.SelLVItem.Tag, LVItemProps)).Img
                        ClsGlobal.AddToRedo(clsUndo.OrigPath, "", clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, Listview.SelImagePath, Parent, lastImage, clsUndo.OldName)
                        ' Undoing a Copy removes the item and clears its path from the unsaved,
                        ' checked and selected collections. Other actions reset the item to the
                        ' image saved in the entry.
                        If clsUndo.ActionType = LibBrabeTro.clsUndo.EnumActionType.Copy OrElse clsUndo.ActionType = LibBrabeTro.clsUndo.EnumActionType.Copy Then
                            clsUndo.SelLVItem.Remove()
                            If Listview.colUnsavedItems.Contains(clsUndo.SelLVItem.Name) Then
                                Listview.colUnsavedItems.Remove(clsUndo.SelLVItem.Name)
                            End If
                            If Listview.ColChecked.Contains(clsUndo.SelLVItem.Name) Then
                                Listview.ColChecked.Remove(clsUndo.SelLVItem.Name)
                            End If
                            If Listview.ColSelected.Contains(clsUndo.SelLVItem.Name) Then
                                Listview.ColSelected.Remove(clsUndo.SelLVItem.Name)
                            End If
                        Else
                            SetLVItemToLastImage(clsUndo, Parent)
                        End If
                    Else
                        ' The outer handler catches this, so the caller sees no exception, and no
                        ' redo entry is added for this entry.
                        Throw New ApplicationException("SelLVItem " & clsUndo.OrigPath & " not Found!")
                    End If
                End If
            End If

        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "frmMain.SubUndo2")
        Finally
            ' Runs on success and after a handled error, including the early Return after a failed
            ' folder rename.
            Listview.MultiThread = prevMultiThread
            ClsGlobal.blnMultiThread = prevMultiThread
        End Try
        ' Skipped by the early Return after a failed folder rename, so the status there stays at
        ' the last step reached.
        ClsGlobal.gStatus = "frmMain.SubUndo2 Finished"
    End Sub
#End Region
#End Region
#End Region
End Class
