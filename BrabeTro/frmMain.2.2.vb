' Reverses one recorded undo entry for the main form's image list by changing files, folders and
' list-view items, and records each reversal as a redo entry through AddToRedo. A grouped entry
' creates a redo group and passes its children to SubUndo with that group as parent, so only the
' outermost call (Parent Nothing) reloads the viewer. A leaf entry either moves the current file
' or folder aside to a backup path and renames the earlier backup back into place, or, for
' in-memory image changes, restores the list item's last image or removes an added item. Watchers
' are turned off around each rename and the rename event is raised by hand, and the list view's
' multi-thread flag is switched off for the whole call and restored at the end.
Option Compare Text
Imports LibBrabeTro
Imports LibBrabeTro.clsGrafics
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsErrorHandling
Imports System.Windows.Forms
Imports System.IO

Partial Public Class frmMain
    Inherits Form
    Implements IFrmLang

#Region "Globals"
#Region "Undo"

    ''' <summary>
    ''' Undoes clsUndo and files the matching redo entry under Parent. Errors are passed to
    ''' HandleError rather than thrown to the caller, and gStatus is updated as each step is
    ''' reached.
    ''' </summary>
    Private Sub SubUndo2(ByRef clsUndo As clsUndo, ByVal Parent As clsUndo)
        gStatus = "frmMain.SubUndo2 Start"

        ' The caller's multi-thread setting is saved so the Finally block can restore it, even
        ' after an error.
        Dim oldMultiThread As Boolean = Listview.MultiThread
        Try
            Listview.MultiThread = False
            blnMultiThread = False
            Dim FirstParent As Boolean
            If clsUndo.Subitems IsNot Nothing AndAlso clsUndo.Subitems.Count > 0 Then
                ' Only the outermost group reloads the viewer; nested groups reach here with a
                ' non-null Parent.
                FirstParent = Parent Is Nothing
                ' The group's redo entry is created first so the children's redo entries can be
                ' attached to it as their parent.
                Dim NewUndo As clsUndo = AddToRedo(clsUndo.OrigPath, "", clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, clsUndo.SelPath, Parent, clsUndo.LastImage)
                SubUndo(clsUndo.Subitems, NewUndo)
                If FirstParent Then
                    If Not _frmViewer Is Nothing AndAlso _
                     Not String.IsNullOrEmpty(clsUndo.SelPath) AndAlso _
                     File.Exists(clsUndo.SelPath) Then
                        _frmViewer.GetImage(clsUndo.SelPath, Nothing, Nothing)
                    End If
                End If
            Else

                ' The list's selected path is set before any redo entry is recorded, because
                ' several AddToRedo calls below store ListView.SelImagePath.
                ListView.SelImagePath = clsUndo.OrigPath
                Dim oldfile As Boolean
                Dim oldimage As Image
                If Not clsUndo.ImgCreated Then
                    Dim newFile As String
                    gStatus = "frmMain.SubUndo2 ImgCreated = false"
                    ' The current file or folder is moved to this path, so redo can swap it back
                    ' later.
                    newFile = GetBackPath(clsUndo.OrigPath)
                    ' For Move and CreateDirectory entries the current path is not moved aside;
                    ' they are handled further down.
                    If File.Exists(clsUndo.OrigPath) AndAlso clsUndo.ActionType <> clsUndo.EnumActionType.Move _
                    AndAlso clsUndo.ActionType <> clsUndo.EnumActionType.CreateDirectory Then
                        gStatus = "frmMain.SubUndo2 File.exists Origpath"
                        ' This call may replace clsUndo.SelLVItem, so the image is read from the
                        ' item only after it runs.
                        CheckIfLVItemExists(clsUndo)
                        If clsUndo.SelLVItem IsNot Nothing Then
                            oldimage = CType(clsUndo.SelLVItem.Tag, LVItemProps).Img
                        End If
                        ' With no backup to restore, undo removes the current state. gDelete is
                        ' set when there is no last image; otherwise the item gets its last image
                        ' back.
                        If clsUndo.BakPath = "" Then
                            If clsUndo.LastImage Is Nothing Then
                                gDelete = True
                            Else
                                SetLVItemToLastImage(clsUndo, Parent)
                            End If
                        End If
                        ' The viewer keeps a stream open on the file it shows; closing it first
                        ' allows the rename to succeed.
                        If _frmViewer IsNot Nothing AndAlso _frmViewer.PicPath = clsUndo.OrigPath Then
                            If _frmViewer.UcpB.Stream IsNot Nothing Then
                                _frmViewer.UcpB.Stream.Close()
                                _frmViewer.UcpB.Stream = Nothing
                            End If
                        End If
                        gStatus = "frmMain.SubUndo2 RenameFile " & clsUndo.OrigPath & " To " & newFile & " gDelete " & gDelete
                        DisableWatchers(IO.Path.GetDirectoryName(clsUndo.OrigPath), False)
                        Try
                            My.Computer.FileSystem.RenameFile(clsUndo.OrigPath, IO.Path.GetFileName(newFile))
                            FSWatcher_Renamed(Me, New IO.RenamedEventArgs(IO.WatcherChangeTypes.Renamed, IO.Path.GetDirectoryName(clsUndo.OrigPath), IO.Path.GetFileName(newFile), IO.Path.GetFileName(clsUndo.OrigPath)))
                        Finally
                            ' Runs in Finally so the watchers come back on even if the rename
                            ' throws.
                            EnableWatchers(IO.Path.GetDirectoryName(clsUndo.OrigPath), False)
                        End Try
                        ' The redo entry pairs the original path with the backup path just
                        ' created, plus the image the item had before.
                        AddToRedo(clsUndo.OrigPath, newFile, clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, ListView.SelImagePath, Parent, oldimage, clsUndo.OldName)
                        ' Reloads the selected image only for a top-level entry that had nothing
                        ' to restore, since the restore branch below reloads on its own.
                        If Parent Is Nothing AndAlso clsUndo.BakPath = "" AndAlso Not _frmViewer Is Nothing AndAlso Not String.IsNullOrEmpty(clsUndo.SelPath) AndAlso File.Exists(clsUndo.SelPath) Then
                            _frmViewer.GetImage(clsUndo.SelPath, Nothing, Nothing)
                        End If
                    Else
                        ' Same move-aside step for a folder. WaitForRenameReady is called before
                        ' the redo entry and the watcher paths are updated.
                        If DirectoryExists(clsUndo.OrigPath) AndAlso clsUndo.ActionType <> clsUndo.EnumActionType.Move AndAlso clsUndo.ActionType <> clsUndo.EnumActionType.CreateDirectory Then
                            gStatus = "frmMain.SubUndo2 directory.exists Origpath"
                            If clsUndo.BakPath = "" Then
                                gDelete = True
                            End If
                            Try

                                DisableWatchers(clsUndo.OrigPath, True)
                                My.Computer.FileSystem.RenameDirectory(clsUndo.OrigPath, IO.Path.GetFileName(newFile))
                                WaitForRenameReady(5000)
                                AddToRedo(clsUndo.OrigPath, newFile, clsUndo.Action, clsUndo.ActionType, Nothing, Nothing, Parent, Nothing)
                                UpdateWatchers(clsUndo.OrigPath, newFile)
                            Catch
                                ' A failed folder rename shows a message, turns the watchers back
                                ' on and skips the backup step below.
                                MsgBox(GetLang("UndoNotPossible", "Rückgängig nicht möglich!", "general"))
                                EnableWatchers(clsUndo.OrigPath, True)
                                Return
                            End Try
                        Else
                            ' oldfile means nothing was moved aside: the original path is missing,
                            ' or the action is Move or CreateDirectory. It tells the restore steps
                            ' below that no redo entry has been made yet.
                            oldfile = True
                        End If
                    End If

                    ' A non-empty BakPath means an earlier state was saved and can be renamed back
                    ' to OrigPath.
                    If clsUndo.BakPath <> "" Then

                        If File.Exists(clsUndo.BakPath) Then
                            If clsUndo.SelLVItem IsNot Nothing Then
                                ' The restored file replaces any unsaved edit, so the item is no
                                ' longer kept as unsaved.
                                If Listview.colUnsavedItems.Contains(clsUndo.SelLVItem.Name) Then
                                    Listview.colUnsavedItems.Remove(clsUndo.SelLVItem.Name)
                                End If
                            End If
                            AddToRedoIfNoOrig(oldfile, clsUndo, Parent)

                            gStatus = "frmMain.SubUndo2 File.exists BakPath"
                            gStatus = " Rename File " & clsUndo.BakPath & " To " & clsUndo.OrigPath

                            ' The item is renamed to OrigPath before the file rename, so the
                            ' rename event finds the item under its final name.
                            If clsUndo.SelLVItem IsNot Nothing AndAlso clsUndo.SelLVItem.Name <> clsUndo.OrigPath Then
                                clsUndo.SelLVItem.Name = clsUndo.OrigPath
                            End If


                            ' Open handles on the backup file are closed first, so the rename is
                            ' not blocked.
                            RaiseCloseAllOpenFiles(Me, clsUndo.BakPath)

                            DisableWatchers(IO.Path.GetDirectoryName(clsUndo.BakPath), False)
                            My.Computer.FileSystem.RenameFile(clsUndo.BakPath, IO.Path.GetFileName(clsUndo.OrigPath))
                            FSWatcher_Renamed(Me, New IO.RenamedEventArgs(IO.WatcherChangeTypes.Renamed, IO.Path.GetDirectoryName(clsUndo.BakPath), IO.Path.GetFileName(clsUndo.OrigPath), IO.Path.GetFileName(clsUndo.BakPath)))
                            ' Unlike the move-aside step above, this call is not in a Finally, so
                            ' it is skipped if the rename throws.
                            EnableWatchers(IO.Path.GetDirectoryName(clsUndo.BakPath), False)
                            ' The item is looked up again after the rename event, and its last
                            ' image is reapplied if one was recorded.
                            CheckIfLVItemExists(clsUndo)
                            If clsUndo.LastImage IsNot Nothing Then
                                SetLVItemToLastImage(clsUndo, Parent)
                            End If
                            If Parent Is Nothing Then
                                If Not _frmViewer Is Nothing Then
                                    gStatus = "frmMain.SubUndo2 Reload Image"
                                    _frmViewer.GetImage(clsUndo.OrigPath, Nothing, Nothing)
                                End If
                            End If
                        ElseIf DirectoryExists(clsUndo.BakPath) Then
                            AddToRedoIfNoOrig(oldfile, clsUndo, Parent)
                            gStatus = "frmMain.SubUndo2 Rename directory"
                            If oldfile Then
                                If clsUndo.ActionType = clsUndo.EnumActionType.Move Then
                                    AddToRedo(clsUndo.BakPath, clsUndo.OrigPath, clsUndo.Action, clsUndo.ActionType, Nothing, Nothing, Parent, Nothing, clsUndo.OldName)
                                Else
                                    AddToRedo(clsUndo.OrigPath, "", clsUndo.Action, clsUndo.ActionType, Nothing, Nothing, Parent, Nothing, clsUndo.OldName)
                                End If
                            End If
                            DisableWatchers(clsUndo.BakPath, True)
                            My.Computer.FileSystem.RenameDirectory(clsUndo.BakPath, IO.Path.GetFileName(clsUndo.OrigPath))
                            WaitForRenameReady(5000)
                            UpdateWatchers(clsUndo.BakPath, clsUndo.OrigPath)
                        Else
                            If clsUndo.ActionType = clsUndo.EnumActionType.Move Then
                                CheckIfLVItemExists(clsUndo)
                                AddToRedo(clsUndo.BakPath, clsUndo.OrigPath, clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, ListView.SelImagePath, Parent, Nothing, clsUndo.OldName)
                                If clsUndo.SelLVItem IsNot Nothing AndAlso clsUndo.SelLVItem.Name = clsUndo.BakPath Then
                                    If _frmViewer IsNot Nothing AndAlso _frmViewer.PicPath = clsUndo.BakPath Then
                                        _frmViewer.SetfrmCaption(clsUndo.OrigPath)
                                    End If
                                    If Listview.colUnsavedItems.Contains(clsUndo.BakPath) Then
                                        Listview.colUnsavedItems.Item(clsUndo.BakPath).FileName = clsUndo.OrigPath
                                    End If
                                    clsUndo.SelLVItem.Name = clsUndo.OrigPath
                                    clsUndo.SelLVItem.Text = IO.Path.GetFileName(clsUndo.OrigPath)
                                End If
                            End If
                        End If


                    Else
                        ' Undo of CreateDirectory moves the item at OrigPath back to OldName. The
                        ' redo entry swaps the two, so OldName becomes the path and OrigPath the
                        ' old name.
                        If DirectoryExists(clsUndo.OrigPath) AndAlso clsUndo.ActionType = clsUndo.EnumActionType.CreateDirectory Then
                            My.Computer.FileSystem.MoveDirectory(clsUndo.OrigPath, clsUndo.OldName)
                            AddToRedo(clsUndo.OldName, "", clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, ListView.SelImagePath, Parent, Nothing, clsUndo.OrigPath)

                        ElseIf File.Exists(clsUndo.OrigPath) AndAlso clsUndo.ActionType = clsUndo.EnumActionType.CreateDirectory Then
                            File.Move(clsUndo.OrigPath, clsUndo.OldName)
                            AddToRedo(clsUndo.OldName, "", clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, ListView.SelImagePath, Parent, Nothing, clsUndo.OrigPath)
                        End If
                    End If
                Else
                    ' ImgCreated entries only change list-view state: nothing is renamed on disk.
                    gStatus = "frmMain.SubUndo2 SetLVItemToLastImage"

                    ' Undoing a delete needs the item back in the list. If the stored item has no
                    ' name or text, a new item is built for OrigPath with empty properties.
                    If clsUndo.ActionType = clsUndo.EnumActionType.Delete Then
                        If String.IsNullOrEmpty(clsUndo.SelLVItem.Name) OrElse String.IsNullOrEmpty(clsUndo.SelLVItem.Text) Then
                            clsUndo.SelLVItem = ListView.Items.Add(clsUndo.OrigPath)
                            clsUndo.SelLVItem.Name = clsUndo.OrigPath
                            SetLVItemProps(clsUndo.SelLVItem, Nothing, New Size(0, 0), 0, clsUndo.SelLVItem.Name, -1, False, False)
                        End If
                        ' In virtual mode the list reads items from myCache, so the item is added
                        ' there instead of to Items.
                        If ListView.VirtualMode Then
                            If Not Listview.myCache.Contains(clsUndo.SelLVItem) Then
                                Listview.myCache.Add(clsUndo.SelLVItem)
                            End If
                        ElseIf Not ListView.Items.Contains(clsUndo.SelLVItem) Then
                            ListView.Items.Add(clsUndo.SelLVItem)
                        End If
                    Else
                        CheckIfLVItemExists(clsUndo)

                    End If
                    If clsUndo.SelLVItem IsNot Nothing Then
                        ' The item's current image is kept in the redo entry so redo can apply it
                        ' again.
                        Dim lastImage As Image = CType(clsUndo.SelLVItem.Tag, LVItemProps).Img
                        AddToRedo(clsUndo.OrigPath, "", clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, ListView.SelImagePath, Parent, lastImage, clsUndo.OldName)

                        ' Undoing an add removes the item and its keys from the unsaved, checked
                        ' and selected collections. The keys are read from the item's Name, which
                        ' is still set after Remove.
                        If clsUndo.ActionType = clsUndo.EnumActionType.Add OrElse clsUndo.ActionType = clsUndo.EnumActionType.Add Then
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
                            ' Every other action puts back the image stored in the undo entry.
                            SetLVItemToLastImage(clsUndo, Parent)
                        End If
                    Else
                        ' The exception goes to the Catch below, which passes it to HandleError
                        ' instead of to the caller.
                        Throw New ApplicationException("SelLVItem " & clsUndo.OrigPath & " not Found!")
                    End If
                End If
            End If
        Catch ex As Exception
            HandleError(ex, "frmMain.SubUndo2")
        Finally
            ' Both the list view's flag and the form's blnMultiThread are restored to the saved
            ' value, not to their values when the Try began.
            Listview.MultiThread = oldMultiThread
            blnMultiThread = oldMultiThread
        End Try
        gStatus = "frmMain.SubUndo2 Finished"
    End Sub


#End Region
#End Region
End Class
