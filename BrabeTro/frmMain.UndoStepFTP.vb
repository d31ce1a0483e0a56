Option Compare Text
Option Strict Off
Option Explicit On

Imports System.IO
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsGrafics
Imports LibBrabeTro.clsFTPWebDav
Imports LibBrabeTro.clsUndo
Imports LibBrabeTro.clsUndo.EnumActionType
Imports prjFTP
Imports clsPPData
Imports clsFolderTreeview
Imports LibBrabeTro.clsErrorHandling
Imports LibBrabeTro.clsXML
Imports LibBrabeTro.clsCol
Imports System.ComponentModel
Imports System.ComponentModel.Container
Imports PictureListView
Imports clsZoomPictureBox
Imports LibBrabeTro

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IFrmLang

#Region " Process Undo Parts "
    Private Sub SubUndo2FTP(ByRef clsUndo As clsUndo, ByVal Parent As clsUndo)
        Dim blnNoOrig As Boolean
        gStatus = "frmMain.SubUndo2 Start"
        Dim ftpPropsBak As FTPProps
        Dim blnMultiThread As Boolean
        Dim fileinfo As ExtFileInfo
        Dim PicUndo As Image
        ' The current multi-thread setting is kept so the Finally block can put it back after any
        ' path out of the Try, including errors and the early Return on a failed folder rename.
        ' Threading stays off while the undo runs.
        blnMultiThread = Listview.MultiThread
        Try
            Listview.MultiThread = False
            ClsGlobal.blnMultiThread = False
            If clsUndo.Subitems IsNot Nothing AndAlso clsUndo.Subitems.Count > 0 Then
                ' This is checked before Parent is reassigned on the next line, because after that
                ' Parent is never Nothing.
                Dim blnTop As Boolean = Parent Is Nothing
                ' AddToRedo returns the new redo entry, and it becomes the parent of every
                ' sub-entry undone next. That way a single redo replays the whole group.
                Parent = AddToRedo(clsUndo.ftpPropsOrig, Nothing, clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, clsUndo.SelPath, Parent, (clsUndo.LastImage), "")
                SubUndo(clsUndo.Subitems, Parent)
                ' SelPath is a UserName@FullUri key; when it is empty the viewer is not reloaded.
                If Not blnTop OrElse _frmViewer Is Nothing OrElse String.IsNullOrEmpty(clsUndo.SelPath) Then Exit Try
                _frmViewer.GetImage(clsUndo.SelPath, Nothing, clsUndo.ftpProps)
            Else
                ' Every AddToRedo call below that passes Listview.SelImagePath records this
                ' original key as the selection to restore.
                Listview.SelImagePath = clsUndo.ftpPropsOrig.Credentials.UserName & "@" & clsUndo.ftpPropsOrig.FullUri.ToString
                If Not clsUndo.ImgCreated Then
                    gStatus = "frmMain.SubUndo2 ImgCreated = false"
                    ' The backup location is worked out here, before checking whether the original
                    ' exists, and is used by both the file branch and the directory branch.
                    ftpPropsBak = GetFTPBackPath(clsUndo.ftpPropsOrig)
                    fileinfo = FileExistsExt(clsUndo.ftpPropsOrig, "")
                    ' Rename and Move never move the original aside; their undo
                    ' only brings the stored path back.
                    If fileinfo IsNot Nothing AndAlso fileinfo.FileType = ExtFileInfo.ExtFileType.File AndAlso clsUndo.ActionType <> EnumActionType.Rename AndAlso clsUndo.ActionType <> EnumActionType.Move Then
                        'The file still exists at its original path
                        gStatus = ("frmMain.SubUndo2 File.exists Origpath")

                        ' The stored item may be stale after a list rebuild, so it is re-resolved
                        ' before its image is read.
                        CheckIfLVItemExists(clsUndo)
                        If Not clsUndo.SelLVItem Is Nothing Then
                            PicUndo = CType(clsUndo.SelLVItem.Tag, LVItemProps).Img
                        Else
                            PicUndo = Nothing
                        End If

                        ' With no backup to restore later, the item is set back to its stored
                        ' image now, before the current version is moved aside.
                        If clsUndo.ftpPropsBak Is Nothing AndAlso Not clsUndo.LastImage Is Nothing Then
                            SetLVItemToLastImage(clsUndo, Parent)
                        End If

                        ' If the viewer still has this exact file open, its stream is closed first
                        ' so the viewer no longer holds the file being renamed.
                        If _frmViewer IsNot Nothing AndAlso _frmViewer.PicPath = clsUndo.ftpPropsOrig.Credentials.UserName & "@" & clsUndo.ftpPropsOrig.FullUri.ToString AndAlso _frmViewer.UcpB.Stream IsNot Nothing Then
                            _frmViewer.UcpB.Stream.Close()
                            _frmViewer.UcpB.Stream = Nothing
                        End If

                        gStatus = ("frmMain.SubUndo2 RenameFile " & clsUndo.ftpPropsOrig.FullUri.ToString & " To " & ftpPropsBak.FullUri.ToString _
                    & " gDelete " & gDelete)

                        ' The current version is parked at the backup path, and the redo entry
                        ' below records orig→backup so redo can bring it back.
                        RenameFile(clsUndo.ftpPropsOrig, ftpPropsBak)

                        Listview.RemoveByKey(clsUndo.ftpPropsOrig.Credentials.UserName & "@" & clsUndo.ftpPropsOrig.FullUri.ToString)

                        AddToRedo(clsUndo.ftpPropsOrig, ftpPropsBak, clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, Listview.SelImagePath, Parent, PicUndo, clsUndo.OldName)

                        ' The viewer is reloaded only for a top-level step. Nested steps leave the
                        ' reload to the group handling in the first branch.
                        If Parent Is Nothing AndAlso clsUndo.BakPath = "" AndAlso _frmViewer IsNot Nothing AndAlso Not String.IsNullOrEmpty(clsUndo.SelPath) Then
                            _frmViewer.GetImage(clsUndo.SelPath, Nothing, clsUndo.ftpProps)
                        End If

                    Else
                        ' A result that is not a File is taken to be a directory. If the
                        ' rename fails, a message is shown and the backup restore below is
                        ' skipped.
                        If fileinfo IsNot Nothing AndAlso clsUndo.ActionType <> EnumActionType.Rename AndAlso clsUndo.ActionType <> EnumActionType.Move Then
                            ' The item exists but is not a File, so it is handled as a folder. Its
                            ' list item is only present when subfolders are shown, but its tree
                            ' node is always removed.
                            gStatus = ("frmMain.SubUndo2 directory.exists Origpath")
                            Try
                                RenameFile(clsUndo.ftpPropsOrig, ftpPropsBak)
                                AddToRedo(clsUndo.ftpPropsOrig, ftpPropsBak, clsUndo.Action, clsUndo.ActionType, Nothing, Nothing, Parent, Nothing, "")
                                If Listview.ShowSubFolders = True Then
                                    Listview.RemoveByKey(clsUndo.ftpPropsOrig.Credentials.UserName & "@" & clsUndo.ftpPropsOrig.FullUri.ToString)
                                End If
                                clsTV.RemoveNodeByKey(clsUndo.ftpPropsOrig.Credentials.UserName & "@" & clsUndo.ftpPropsOrig.FullUri.ToString, False)
                            Catch
                                ' The message text is looked up by key, with the German text as
                                ' fallback. Returning skips every restore step below, and also the
                                ' "Finished" status at the end.
                                MsgBox(GetLang("UndoNotPossible", "Rückgängig nicht möglich!", "general"))
                                Return
                            End Try
                        Else
                            ' Nothing was at the original path, so no redo entry has been added
                            ' yet. AddToRedoIfNoOrig adds one once a backup is found.
                            blnNoOrig = True
                        End If
                    End If

                    ' A stored backup means the earlier action moved the original aside, so it is
                    ' renamed back here.
                    If clsUndo.ftpPropsBak IsNot Nothing Then
                        'File is moving back
                        ftpPropsBak = clsUndo.ftpPropsBak
                        Dim BakFileInfo = FileExistsExt(ftpPropsBak, "")
                        If BakFileInfo IsNot Nothing AndAlso BakFileInfo.FileType = ExtFileInfo.ExtFileType.File Then
                            ' The restored version replaces any unsaved edit, so the item is
                            ' dropped from the unsaved list.
                            If clsUndo.SelLVItem IsNot Nothing AndAlso Listview.colUnsavedItems.Contains(clsUndo.SelLVItem.Name) Then
                                Listview.colUnsavedItems.Remove(clsUndo.SelLVItem.Name)
                            End If
                            AddToRedoIfNoOrig(blnNoOrig, clsUndo, Parent)

                            gStatus = ("frmMain.SubUndo2 File.exists BakPath")
                            gStatus = (" Rename File " & clsUndo.ftpPropsBak.FullUri.ToString & " To " & clsUndo.ftpPropsOrig.FullUri.ToString)
                            ' The item is given the original key before the rename, so the insert
                            ' and lookup that follow find it under that key.
                            If clsUndo.SelLVItem IsNot Nothing AndAlso clsUndo.SelLVItem.Name <> (clsUndo.ftpPropsOrig.Credentials.UserName & "@" & clsUndo.ftpPropsOrig.FullUri.ToString) Then
                                clsUndo.SelLVItem.Name = clsUndo.ftpPropsOrig.Credentials.UserName & "@" & clsUndo.ftpPropsOrig.FullUri.ToString
                            End If

                            ' Files open under the backup key are closed first, so the rename does
                            ' not run while they are still open.
                            RaiseCloseAllOpenFiles(Me, clsUndo.ftpPropsBak.Credentials.UserName & "@" & clsUndo.ftpPropsBak.FullUri.ToString)
                            RenameFile(ftpPropsBak, clsUndo.ftpPropsOrig)
                            'Must be removed before new versions of the Images will be created

                            If clsUndo.ActionType = EnumActionType.Rename Then
                                ' Only a Rename leaves a list entry under the backup key. For
                                ' other actions the backup path was never listed.
                                Listview.RemoveByKey(ftpPropsBak.Credentials.UserName & "@" & ftpPropsBak.FullUri.ToString)
                            End If
                            Listview.InsertLVItem(clsUndo.ftpPropsOrig, False, True, False, Nothing, Nothing, False, True)
                            Listview.OnScrollFinished(False) 'Repaints Items

                            ' The insert above may have swapped the item, so the reference in the
                            ' undo entry is refreshed before its image is set.
                            CheckIfLVItemExists(clsUndo)

                            If Not clsUndo.LastImage Is Nothing Then
                                SetLVItemToLastImage(clsUndo, Parent)
                            End If

                            If Parent Is Nothing AndAlso Not _frmViewer Is Nothing Then
                                'Need to load the older version of the picture into frmViewer
                                gStatus = ("frmMain.SubUndo2 Reload Image")
                                _frmViewer.GetImage(clsUndo.ftpPropsOrig.Credentials.UserName & "@" & clsUndo.ftpPropsOrig.FullUri.ToString, Nothing, clsUndo.ftpProps)
                            End If

                        ElseIf BakFileInfo IsNot Nothing Then 'Rename Directory

                            AddToRedoIfNoOrig(blnNoOrig, clsUndo, Parent)
                            gStatus = ("frmMain.SubUndo2 Rename directory")

                            ' Folder branch: the backup exists but is not a file. After the
                            ' rename, the list is updated only when subfolders are shown, but the
                            ' tree always gets the original folder back.
                            RenameFile(ftpPropsBak, clsUndo.ftpPropsOrig)

                            If Listview.ShowSubFolders = True Then
                                If clsUndo.ActionType = EnumActionType.Rename Then
                                    Listview.RemoveByKey(ftpPropsBak.Credentials.UserName & "@" & ftpPropsBak.FullUri.ToString)
                                End If

                                Listview.InsertLVItem(clsUndo.ftpPropsOrig, False, True, False, Nothing, Nothing, True, False)
                                Listview.OnScrollFinished(False)
                            End If
                            If clsUndo.ActionType = EnumActionType.Rename Then
                                ' Only a Rename leaves a tree node under the backup key.
                                clsTV.RemoveNodeByKey(ftpPropsBak.Credentials.UserName & "@" & ftpPropsBak.FullUri.ToString, False)
                            End If
                            clsTV.InsertFTPDir(clsUndo.ftpPropsOrig, True)
                        Else
                            'Create a new FTP Folder
                            If clsUndo.ActionType = EnumActionType.Rename Then
                                'Neuer FTP Folder
                                CheckIfLVItemExists(clsUndo)
                                ' Neither path exists on the server. For a Rename, only the redo
                                ' entry and the displayed names are changed back, and nothing on
                                ' the server is touched.
                                AddToRedo(clsUndo.ftpPropsBak, clsUndo.ftpPropsOrig, clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, Listview.SelImagePath, Parent, Nothing, clsUndo.OldName)
                                ' Relabelling happens only when the selected item still carries
                                ' the backup key.
                                If Not clsUndo.SelLVItem Is Nothing AndAlso clsUndo.SelLVItem.Name = clsUndo.ftpPropsBak.Credentials.UserName & "@" & clsUndo.ftpPropsBak.FullUri.ToString Then
                                    If _frmViewer IsNot Nothing AndAlso _frmViewer.PicPath = clsUndo.ftpPropsBak.Credentials.UserName & "@" & clsUndo.ftpPropsBak.FullUri.ToString Then
                                        _frmViewer.SetfrmCaption(clsUndo.ftpPropsOrig.Credentials.UserName & "@" & clsUndo.ftpPropsOrig.FullUri.ToString)
                                    End If
                                    If Listview.colUnsavedItems.Contains(clsUndo.ftpPropsBak.Credentials.UserName & "@" & clsUndo.ftpPropsBak.FullUri.ToString) Then
                                        ' The pending save of this item is redirected to the
                                        ' original path.
                                        Listview.colUnsavedItems(clsUndo.ftpPropsBak.Credentials.UserName & "@" & clsUndo.ftpPropsBak.FullUri.ToString).FileName = clsUndo.OrigPath
                                    End If

                                    clsUndo.SelLVItem.Name = clsUndo.ftpPropsOrig.Credentials.UserName & "@" & clsUndo.ftpPropsOrig.FullUri.ToString
                                    clsUndo.SelLVItem.Text = Path.GetFileName(clsUndo.OrigPath)
                                End If
                            End If
                        End If
                    ElseIf clsUndo.ActionType = EnumActionType.Move Then
                        'Move a WebDAV folder or file back

                        If clsUndo.ftpPropsOrig.ServerUri.Scheme = Uri.UriSchemeFtp Then
                            Throw New ApplicationException("Move not possible with FTP!")
                        Else
                            ' OldName holds the full URI where the item was before the move, so
                            ' the restored item's props are built from it with the same
                            ' credentials and modes.
                            Dim newProps As New FTPProps(New Uri(clsUndo.OldName), "", "", clsUndo.ftpProps.Credentials, clsUndo.ftpProps.Passive, clsUndo.ftpProps.ReadOnly, Nothing)
                            ' When the original was a file, the constructor's Folder value is
                            ' taken as the file name.
                            If Not String.IsNullOrEmpty(clsUndo.ftpPropsOrig.File) Then
                                newProps.File = newProps.Folder
                                newProps.Folder = ""
                            End If
                            Dim OrigFtpPropsDir As New Uri(clsUndo.ftpPropsOrig.GetDirectory())
                            Dim origUri As Uri = clsUndo.ftpPropsOrig.FullUri

                            ' The shared WebDAV client is pointed at the moved item's server, its
                            ' parent directory and the original credentials before Move is called.
                            WebDavClient.Server = origUri.Scheme & Uri.SchemeDelimiter & origUri.Host
                            WebDavClient.BasePath = OrigFtpPropsDir.LocalPath
                            WebDavClient.User = clsUndo.ftpPropsOrig.Credentials.UserName
                            WebDavClient.Pass = clsUndo.ftpPropsOrig.Credentials.Password

                            WebDavClient.Move(clsUndo.ftpPropsOrig.GetFile(), clsUndo.OldName, Nothing, True)
                            ' Redo gets the restored location, with the moved-to URI passed as
                            ' OldName, so redo can move the item there again.
                            AddToRedo(newProps, Nothing, clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, Listview.SelImagePath, Parent, Nothing, clsUndo.ftpPropsOrig.FullUri.ToString)
                            Try
                                ' Refresh errors here are swallowed, so a move that already
                                ' succeeded on the server is not reported as a failure.
                                newProps.extFileInfo = FileExistsExt(newProps, "")
                                ' Only folders get a tree node.
                                If String.IsNullOrEmpty(clsUndo.ftpPropsOrig.File) Then
                                    clsTV.InsertFTPDir(newProps, True)
                                End If

                                ' The item is listed only if the list is currently showing its
                                ' restored directory.
                                If Listview.path = newProps.Credentials.UserName & "@" & newProps.GetDirectory Then
                                    Listview.InsertLVItem(newProps, False, True, True, Nothing, Nothing, False, False)
                                End If
                                Listview.RemoveByKey(clsUndo.ftpPropsOrig.Credentials.UserName & "@" & clsUndo.ftpPropsOrig.FullUri.ToString)
                                clsTV.RemoveNodeByKey(clsUndo.ftpPropsOrig.Credentials.UserName & "@" & clsUndo.ftpPropsOrig.FullUri.ToString, False)
                            Catch
                            End Try

                        End If

                    End If
                Else
                    ' ImgCreated entries skip all server renames and only restore the list item
                    ' and its image.
                    gStatus = "frmMain.SubUndo2 SetLVItemToLastImage"
                    If clsUndo.ActionType = EnumActionType.Delete Then
                        ' A deleted item whose name or text was cleared is rebuilt as a new list
                        ' item under the original key, with empty properties.
                        If String.IsNullOrEmpty(clsUndo.SelLVItem.Name) OrElse String.IsNullOrEmpty(clsUndo.SelLVItem.Text) Then
                            clsUndo.SelLVItem = Listview.Items.Add(clsUndo.ftpPropsOrig.Credentials.UserName & "@" & clsUndo.ftpPropsOrig.FullUri.ToString)
                            clsUndo.SelLVItem.Name = clsUndo.ftpPropsOrig.Credentials.UserName & "@" & clsUndo.ftpPropsOrig.FullUri.ToString
                            SetLVItemProps(clsUndo.SelLVItem, Nothing, New Size(0, 0), 0, clsUndo.SelLVItem.Name, -1, False, False)
                        End If

                        ' In virtual mode items live in myCache, not in Items, so the item is
                        ' added back there.
                        If Listview.VirtualMode Then
                            If Not Listview.myCache.Contains(clsUndo.SelLVItem) Then Listview.myCache.Add(clsUndo.SelLVItem)
                        Else
                            If Not Listview.Items.Contains(clsUndo.SelLVItem) Then Listview.Items.Add(clsUndo.SelLVItem)
                        End If
                    Else
                        CheckIfLVItemExists(clsUndo)

                    End If


                    If Not clsUndo.SelLVItem Is Nothing Then
                        ' The item's current image goes into the redo entry so redo can put it
                        ' back, and then the stored last image is shown.
                        Dim LastImage As Image = CType(clsUndo.SelLVItem.Tag, LVItemProps).Img

                        'If the File is deleted we should show the last image
                        AddToRedo(clsUndo.ftpPropsOrig, Nothing, clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, Listview.SelImagePath, Parent, LastImage, clsUndo.OldName)
                        SetLVItemToLastImage(clsUndo, Parent)
                    Else
                        ' The item can no longer be found, so the error is passed to HandleError.
                        Throw New ApplicationException("SelLVItem " & clsUndo.OrigPath & " not Found!")
                    End If
                End If
            End If

        Catch ex As Exception
            HandleError(ex, "frmMain.SubUndo2")
        Finally
            Listview.MultiThread = blnMultiThread
            ClsGlobal.blnMultiThread = blnMultiThread

        End Try
        ' Not reached after the early Return in the folder-rename Catch.
        gStatus = "frmMain.SubUndo2 Finished"

    End Sub

    ''' <summary>
    ''' Adds the redo entry that the main undo skipped when nothing existed at the original path. It
    ''' is a no-op when blnNoOrig is False. A Rename records backup→original so redo can rename
    ''' again, and other actions record only the original. A null ftpProps selects the local-path
    ''' overload with BakPath and OrigPath, and otherwise the FTP props are used. The item's current
    ''' image is stored when the item is known.
    ''' </summary>
    Private Sub AddToRedoIfNoOrig(ByVal blnNoOrig As Boolean, ByVal clsUndo As clsUndo, ByVal Parent As clsUndo)
        If blnNoOrig = True Then
            Dim LastImage As Image
            If Not clsUndo.SelLVItem Is Nothing Then
                LastImage = CType(clsUndo.SelLVItem.Tag, LVItemProps).Img
            Else
                LastImage = Nothing
            End If
            If clsUndo.ActionType = EnumActionType.Rename Then
                If clsUndo.ftpProps Is Nothing Then
                    AddToRedo(clsUndo.BakPath, clsUndo.OrigPath, clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, Listview.SelImagePath, Parent, LastImage, clsUndo.OldName)
                Else
                    AddToRedo(clsUndo.ftpPropsBak, clsUndo.ftpPropsOrig, clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, Listview.SelImagePath, Parent, LastImage, clsUndo.OldName)
                End If
            Else
                If clsUndo.ftpProps Is Nothing Then
                    AddToRedo(clsUndo.OrigPath, "", clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, Listview.SelImagePath, Parent, LastImage, clsUndo.OldName)
                Else
                    AddToRedo(clsUndo.ftpPropsOrig, Nothing, clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, Listview.SelImagePath, Parent, LastImage, clsUndo.OldName)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Waits while a rename is running, until _blnIsRenaming turns False or ms milliseconds pass.
    ''' The loop body runs at least once. Ticks are 100 ns, so ms is multiplied by 10000: the
    ''' default 5000 ms becomes 50,000,000 ticks. Each pass yields the thread and calls DoEvents so
    ''' the UI stays responsive while waiting.
    ''' </summary>
    Public Sub WaitForRenameReady(Optional ByVal ms As Long = 5000)
        Dim startTicks As Long = Now.Ticks
        Do ' wait for the rename to finish
            System.Threading.Thread.Sleep(0)
            DoEvents(0)
        Loop While Now.Ticks - startTicks <= (ms * 10000) AndAlso _blnIsRenaming
    End Sub

    ''' <summary>
    ''' Re-resolves clsUndo.SelLVItem, because a stored ListViewItem can be dropped or replaced when
    ''' the list reloads. Entries with FTP props go to CheckIfLVItemExistsFTP. Otherwise the item is
    ''' looked up by OrigPath, then by OldName. A still-present item is kept as it is, and if
    ''' nothing is found the reference is left unchanged.
    ''' </summary>
    Private Sub CheckIfLVItemExists(ByRef clsUndo As clsUndo)
        Dim oldItem As ListViewItem = clsUndo.SelLVItem
        Dim newItem As ListViewItem = Nothing
        If Not clsUndo.ftpProps Is Nothing OrElse Not clsUndo.ftpPropsOrig Is Nothing Then
            CheckIfLVItemExistsFTP(clsUndo)
        Else
            If Listview.VirtualMode Then
                'In virtualmode LVItems are not deleted from the ListView if they are not visible
                If Not oldItem Is Nothing AndAlso Listview.myCache.Contains(oldItem) Then
                    'Listview is ok validation not necessary
                Else
                    ' myCache holds every item in virtual mode, so the lookup uses it instead of
                    ' the visible Items.
                    If Listview.myCache.Contains(clsUndo.OrigPath) Then
                        newItem = Listview.myCache(clsUndo.OrigPath)
                    ElseIf Listview.myCache.Contains(clsUndo.OldName) Then
                        newItem = Listview.myCache(clsUndo.OldName)
                    End If
                End If
            Else
                If oldItem Is Nothing OrElse Not Listview.Items.Contains(oldItem) Then
                    ' The code treats a Nothing result as not found and then tries the pre-rename
                    ' name.
                    newItem = Listview.Items(clsUndo.OrigPath)
                    If newItem Is Nothing Then
                        newItem = Listview.Items(clsUndo.OldName)
                    End If
                End If
            End If

            ' Swapping the reference in both stacks keeps other undo and redo entries from
            ' pointing at the dead item.
            If Not oldItem Is Nothing AndAlso Not newItem Is Nothing Then
                ReplaceLVItemInRedo(oldItem, newItem)
                ReplaceLVItemInUndo(oldItem, newItem)
                clsUndo.SelLVItem = newItem
            ElseIf Not newItem Is Nothing Then
                clsUndo.SelLVItem = newItem
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does the same as CheckIfLVItemExists, but with UserName@FullUri keys. The fallback key joins
    ''' ftpProps' user name with OldName. Both ftpPropsOrig and ftpProps are dereferenced once a
    ''' lookup is needed.
    ''' </summary>
    Private Sub CheckIfLVItemExistsFTP(ByRef clsUndo As clsUndo)
        Dim oldItem As ListViewItem = clsUndo.SelLVItem
        Dim newItem As ListViewItem = Nothing
        If Listview.VirtualMode Then
            'In virtualmode LVItems are not deleted from the ListView if they are not visible
            If Not oldItem Is Nothing AndAlso Listview.myCache.Contains(oldItem) Then
                'Listview is ok validation not necessary
            Else
                If Listview.myCache.Contains(clsUndo.ftpPropsOrig.Credentials.UserName & "@" & clsUndo.ftpPropsOrig.FullUri.ToString) Then
                    newItem = Listview.myCache(clsUndo.ftpPropsOrig.Credentials.UserName & "@" & clsUndo.ftpPropsOrig.FullUri.ToString)
                ElseIf Listview.myCache.Contains(clsUndo.ftpProps.Credentials.UserName & "@" & clsUndo.OldName) Then
                    newItem = Listview.myCache(clsUndo.ftpProps.Credentials.UserName & "@" & clsUndo.OldName)
                End If
            End If
        Else
            If oldItem Is Nothing OrElse Not Listview.Items.Contains(oldItem) Then
                newItem = Listview.Items(clsUndo.ftpPropsOrig.Credentials.UserName & "@" & clsUndo.ftpPropsOrig.FullUri.ToString)
                If newItem Is Nothing Then
                    newItem = Listview.Items(clsUndo.ftpProps.Credentials.UserName & "@" & clsUndo.OldName)
                End If
            End If
        End If

        ' When an item is found, the stale one is replaced in the redo and undo stacks as well, so
        ' every entry shares the live item.
        If Not oldItem Is Nothing AndAlso Not newItem Is Nothing Then
            ReplaceLVItemInRedo(oldItem, newItem)
            ReplaceLVItemInUndo(oldItem, newItem)
            clsUndo.SelLVItem = newItem
        ElseIf Not newItem Is Nothing Then
            clsUndo.SelLVItem = newItem
        End If
    End Sub

#End Region

End Class
