' Re-applies a recorded clsUndo entry against a remote FTP or WebDAV location and keeps the list
' view, tree view and viewer window in step, with helpers for the redo menus and for opening the
' selected file. SubRedo2FTP either recurses into the subitems of a grouped entry or moves a path
' on the server between its original and back location, and after each change it passes a new
' entry to AddToUndo under the same parent, so the step can be reversed again. UpdateRedo builds
' its menu text from the last element of Redo. Because of Option Compare Text, each = and <>
' string comparison here, key comparisons included, ignores case.
Option Compare Text

Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsErrorHandling

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements LibBrabeTro.IFrmLang

    ''' <summary>
    ''' Read by mnuDefaultApp_Click to accept only left-button clicks; while it is Nothing, only
    ''' calls with the form itself as sender act.
    ''' </summary>
    Private _lastMouseEvent As System.Windows.Forms.MouseEventArgs

    ''' <summary>
    ''' parent is Nothing for a top-level redo, and only then is the viewer reloaded. Exceptions,
    ''' including the ones thrown on purpose below, go to HandleError and never reach the caller.
    ''' Keys for list items, tree nodes and unsaved items are always built as the user name, "@" and
    ''' the full URI.
    ''' </summary>
    Private Sub SubRedo2FTP(ByRef clsRedo As clsUndo, ByVal parent As clsUndo)
        gStatus = "frmMain.SubRedo2 Start"
        Dim ftpProps As clsFTPWebDav.FTPProps
        Dim MultiThread As Boolean = Listview.MultiThread
        ' A copy of the entry's connection with File and Folder cleared; it is used only to ask
        ' the server whether the selected path still exists before the viewer reloads it.
        Dim ftpPropsTemp As clsFTPWebDav.FTPProps = New clsFTPWebDav.FTPProps(clsRedo.ftpProps)
        ftpPropsTemp.File = ""
        ftpPropsTemp.Folder = ""

        ' SelPath holds a key of the form user name, "@", URI; the text after the last "@" becomes
        ' the server URI of the temporary copy.
        If Not String.IsNullOrEmpty(clsRedo.SelPath) Then
            Dim Arr() As String = clsRedo.SelPath.Split("@"c)
            ftpPropsTemp.ServerUri = New Uri(Arr(Arr.Length - 1))
        End If
        Dim blnNoOrig As Boolean = False

        Try
            ' Multithreading is switched off for the whole redo; Finally restores the saved value
            ' even after the Exit Sub in the group branch or after an error.
            Listview.MultiThread = False
            blnMultiThread = False
            ' Grouped entry: an empty group entry is recorded first so that every subitem redone
            ' by SubRedo is attached to it as parent; the viewer is refreshed once, after all
            ' subitems.
            If clsRedo.Subitems IsNot Nothing AndAlso clsRedo.Subitems.Count > 0 Then
                Dim groupEntry As clsUndo = AddToUndo(clsRedo.ftpPropsOrig, Nothing, clsRedo.Action, clsRedo.ActionType, Nothing, Nothing, parent, False, Nothing, "")
                SubRedo(clsRedo.Subitems, groupEntry)
                If parent Is Nothing Then
                    If Not _frmViewer Is Nothing Then
                        If Not String.IsNullOrEmpty(clsRedo.SelPath) Then
                            If clsFTPWebDav.FileExists(ftpPropsTemp, "") Then _frmViewer.GetImage(clsRedo.SelPath, Nothing, ftpPropsTemp)
                        End If
                    End If

                End If
                Exit Sub
            Else
                ' Points the list selection at the original path's key before the file-level
                ' steps, so the entries recorded below carry that key as their selected image
                ' path.
                Listview.SelImagePath = clsRedo.ftpPropsOrig.Credentials.UserName & "@" & clsRedo.ftpPropsOrig.FullUri.ToString
                ' ImgCreated False means the entry is about a file or folder on the server; True
                ' takes the in-memory image branch at the end.
                If Not clsRedo.ImgCreated Then
                    gStatus = "frmMain.SubRedo2 ImgCreated = false"
                    ' Destination used when the original is moved aside to its back path.
                    Dim ftpPropsTo As clsFTPWebDav.FTPProps = clsFTPWebDav.GetFTPBackPath(clsRedo.ftpPropsOrig)
                    Dim origFileInfo As clsFTPWebDav.ExtFileInfo = clsFTPWebDav.FileExistsExt(clsRedo.ftpPropsOrig, "")
                    ' The original still exists as a file and the action is neither Rename nor
                    ' Move: the file is moved to the back path.
                    If origFileInfo IsNot Nothing AndAlso origFileInfo.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.File AndAlso clsRedo.ActionType <> clsUndo.EnumActionType.Rename AndAlso clsRedo.ActionType <> clsUndo.EnumActionType.Move Then
                        gStatus = "frmMain.SubRedo2 File.exists Origpath"
                        CheckIfLVItemExists(clsRedo)
                        Dim img As Image

                        ' The thumbnail is taken before the rename and list removal so that it can
                        ' be stored with the new entry.
                        If Not clsRedo.SelLVItem Is Nothing Then
                            img = CType(clsRedo.SelLVItem.Tag, LVItemProps).Img
                        Else
                            img = Nothing
                        End If
                        ' Without a recorded back path, either gDelete is set (no last image) or
                        ' the list item is restored to the last image before the file is moved
                        ' away.
                        If clsRedo.ftpPropsBak Is Nothing Then
                            If clsRedo.LastImage Is Nothing Then
                                gDelete = True
                            Else
                                SetLVItemToLastImageRedo(clsRedo, parent)
                            End If
                        End If
                        ' Renaming first and removing the list item afterwards; the entry recorded
                        ' next names the original as source and the back path as target.
                        clsFTPWebDav.RenameFile(clsRedo.ftpPropsOrig, ftpPropsTo)

                        Listview.RemoveByKey(clsRedo.ftpPropsOrig.Credentials.UserName & "@" & clsRedo.ftpPropsOrig.FullUri.ToString)

                        AddToUndo(clsRedo.ftpPropsOrig, ftpPropsTo, clsRedo.Action, clsRedo.ActionType, clsRedo.SelLVItem, Listview.SelImagePath, parent, False, img, clsRedo.OldName)

                        If parent Is Nothing Then
                            If Not _frmViewer Is Nothing Then
                                If Not String.IsNullOrEmpty(clsRedo.SelPath) Then
                                    If clsRedo.ftpPropsBak Is Nothing Then
                                        ' The viewer reloads the selected path only if it still
                                        ' exists on the server, which the FileExists check with
                                        ' the temporary copy decides.
                                        If clsFTPWebDav.FileExists(ftpPropsTemp, "") Then _frmViewer.GetImage(clsRedo.SelPath, Nothing, ftpPropsTemp)
                                    End If
                                End If
                            End If

                        End If

                    Else

                        ' Here the original exists but is not a file, so it is handled as a
                        ' folder: its tree node goes, and its list item only when subfolders are
                        ' shown in the list.
                        If origFileInfo IsNot Nothing AndAlso clsRedo.ActionType <> clsUndo.EnumActionType.Rename AndAlso clsRedo.ActionType <> clsUndo.EnumActionType.Move Then
                            gStatus = "frmMain.SubRedo2 directory.exists Origpath"
                            clsFTPWebDav.RenameFile(clsRedo.ftpPropsOrig, ftpPropsTo)
                            clsTV.RemoveNodeByKey(clsRedo.ftpPropsOrig.Credentials.UserName & "@" & clsRedo.ftpPropsOrig.FullUri.ToString, False)
                            If Listview.ShowSubFolders Then Listview.RemoveByKey(clsRedo.ftpPropsOrig.Credentials.UserName & "@" & clsRedo.ftpPropsOrig.FullUri.ToString)

                            AddToUndo(clsRedo.ftpPropsOrig, ftpPropsTo, clsRedo.Action, clsRedo.ActionType, Nothing, Nothing, parent, False, Nothing, "")
                        ElseIf origFileInfo IsNot Nothing AndAlso clsRedo.ActionType = clsUndo.EnumActionType.Move Then

                            ' Move is only carried out over WebDAV; an FTP original throws before
                            ' anything changes on the server.
                            If clsRedo.ftpPropsOrig.ServerUri.Scheme = Uri.UriSchemeFtp Then
                                Throw New ApplicationException("Move not possible with FTP!")
                            End If
                            Dim orig As clsFTPWebDav.FTPProps = clsRedo.ftpPropsOrig
                            ' Props for the location named by OldName, reusing the credentials,
                            ' passive and read-only settings of the entry's connection.
                            Dim ftpPropsFrom As clsFTPWebDav.FTPProps = New clsFTPWebDav.FTPProps(New Uri(clsRedo.OldName), "", "", clsRedo.ftpProps.Credentials, clsRedo.ftpProps.Passive, clsRedo.ftpProps.ReadOnly, Nothing)
                            ' When the original is a file, the value the constructor put into
                            ' Folder is moved to File so the props describe a file, not a folder.
                            If Not String.IsNullOrEmpty(orig.File) Then
                                ftpPropsFrom.File = ftpPropsFrom.Folder
                                ftpPropsFrom.Folder = ""
                            End If
                            Dim uriDir As New Uri(orig.GetDirectory)
                            Dim uriSrv As Uri = orig.FullUri
                            ' The WebDAV client is configured through shared members: Server gets
                            ' only scheme and host of the original, BasePath the local path of its
                            ' directory. These settings remain for any later call on the client.
                            clsFTPWebDav.WebDavClient.Server = uriSrv.Scheme & Uri.SchemeDelimiter & uriSrv.Host
                            clsFTPWebDav.WebDavClient.BasePath = uriDir.LocalPath
                            clsFTPWebDav.WebDavClient.User = orig.Credentials.UserName
                            clsFTPWebDav.WebDavClient.Pass = orig.Credentials.Password
                            clsFTPWebDav.WebDavClient.Move(orig.GetFile, clsRedo.OldName, Nothing, True)

                            ' Recorded with the OldName location as source and the original's full
                            ' URI as OldName, the reverse of the move just made.
                            AddToUndo(ftpPropsFrom, Nothing, clsRedo.Action, clsRedo.ActionType, clsRedo.SelLVItem, Listview.SelImagePath, parent, False, Nothing, orig.FullUri.ToString)

                            ' The move has already happened; any failure while updating the views
                            ' here is swallowed so the redo still counts as done.
                            Try
                                ftpPropsFrom.extFileInfo = clsFTPWebDav.FileExistsExt(ftpPropsFrom, "")
                                ' Only folders get a tree node; the list gets an item only when it
                                ' currently shows the destination directory.
                                If String.IsNullOrEmpty(orig.File) Then clsTV.InsertFTPDir(ftpPropsFrom, True)
                                If Listview.path = ftpPropsFrom.Credentials.UserName & "@" & ftpPropsFrom.GetDirectory Then
                                    Listview.InsertLVItem(ftpPropsFrom, False, True, True, Nothing, Nothing, False, False)
                                End If

                                Listview.RemoveByKey(orig.Credentials.UserName & "@" & orig.FullUri.ToString)
                                clsTV.RemoveNodeByKey(orig.Credentials.UserName & "@" & orig.FullUri.ToString, False)
                            Catch
                            End Try

                        Else
                            ' Reached when the original path does not exist or the action is
                            ' Rename. The undo entry is then written later by
                            ' AddToUndoIfNoOrig, once the back path has been checked.
                            blnNoOrig = True
                        End If
                        ' The back-path steps run for every file-level entry that has a back path,
                        ' whichever original branch ran above; with no back path nothing more is
                        ' done.
                        If clsRedo.ftpPropsBak Is Nothing Then
                        Else
                            Dim bakFileInfo As clsFTPWebDav.ExtFileInfo = clsFTPWebDav.FileExistsExt(clsRedo.ftpPropsBak, "")
                            ' The back path exists as a file: it is renamed back to the original
                            ' and the list item is re-keyed to the original's key.
                            If bakFileInfo IsNot Nothing AndAlso bakFileInfo.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.File Then
                                gStatus = "frmMain.SubRedo2 File.exists BakPath"
                                ftpProps = clsRedo.ftpPropsBak
                                ' Called before the rename; it records an entry only when neither
                                ' original branch above recorded one.
                                AddToUndoIfNoOrig(blnNoOrig, clsRedo, parent)

                                If Not clsRedo.SelLVItem Is Nothing Then
                                    ' The item's old name is dropped from the unsaved items before
                                    ' the item is renamed.
                                    If Listview.colUnsavedItems.Contains(clsRedo.SelLVItem.Name) Then
                                        Listview.colUnsavedItems.Remove(clsRedo.SelLVItem.Name)
                                    End If
                                    If clsRedo.SelLVItem.Name <> clsRedo.ftpPropsOrig.Credentials.UserName & "@" & clsRedo.ftpPropsOrig.FullUri.ToString Then
                                        clsRedo.SelLVItem.Name = clsRedo.ftpPropsOrig.Credentials.UserName & "@" & clsRedo.ftpPropsOrig.FullUri.ToString
                                    End If
                                End If
                                gStatus = " Rename File " & clsRedo.BakPath & " To " & clsRedo.OrigPath
                                RaiseCloseAllOpenFiles(Me, clsRedo.ftpPropsBak.Credentials.UserName & "@" & clsRedo.ftpPropsBak.FullUri.ToString)
                                clsFTPWebDav.RenameFile(clsRedo.ftpPropsBak, clsRedo.ftpPropsOrig)
                                ' For Rename the back path no longer exists after the rename, so
                                ' its list item is removed before the original is inserted.
                                If clsRedo.ActionType = clsUndo.EnumActionType.Rename Then
                                    Listview.RemoveByKey(clsRedo.ftpPropsBak.Credentials.UserName & "@" & clsRedo.ftpPropsBak.FullUri.ToString)
                                End If
                                Listview.InsertLVItem(clsRedo.ftpPropsOrig, False, True, False, Nothing, Nothing, False, False)
                                Listview.OnScrollFinished(False)
                                ' After InsertLVItem the entry's item reference is checked again
                                ' so that the last image, if any, is applied to the item now in
                                ' the list.
                                CheckIfLVItemExists(clsRedo)
                                If Not clsRedo.LastImage Is Nothing Then
                                    SetLVItemToLastImage(clsRedo, parent)
                                End If

                                If parent Is Nothing Then
                                    If Not _frmViewer Is Nothing Then
                                        gStatus = "frmMain.SubRedo2 Reload Image"
                                        _frmViewer.GetImage(clsRedo.ftpPropsOrig.Credentials.UserName & "@" & clsRedo.ftpPropsOrig.FullUri.ToString, Nothing, clsRedo.ftpPropsOrig)
                                    End If
                                End If

                            ElseIf Not bakFileInfo Is Nothing Then

                                ' The back path exists but is not a file: it is treated as a
                                ' folder and renamed back, and the tree gets the original's node.
                                gStatus = "frmMain.SubRedo2 Rename directory"
                                AddToUndoIfNoOrig(blnNoOrig, clsRedo, parent)
                                clsFTPWebDav.RenameFile(clsRedo.ftpPropsBak, clsRedo.ftpPropsOrig)
                                If clsRedo.ActionType = clsUndo.EnumActionType.Rename Then

                                    clsTV.RemoveNodeByKey(clsRedo.ftpPropsBak.Credentials.UserName & "@" & clsRedo.ftpPropsBak.FullUri.ToString, False)
                                End If
                                clsTV.InsertFTPDir(clsRedo.ftpPropsOrig, True)
                                If Listview.ShowSubFolders Then

                                    If clsRedo.ActionType = clsUndo.EnumActionType.Rename Then Listview.RemoveByKey(clsRedo.ftpPropsBak.Credentials.UserName & "@" & clsRedo.ftpPropsBak.FullUri.ToString)
                                    Listview.InsertLVItem(clsRedo.ftpPropsOrig, False, True, False, Nothing, Nothing, False, False)
                                    Listview.OnScrollFinished(False)
                                End If
                            ElseIf clsRedo.ActionType = clsUndo.EnumActionType.Rename Then
                                ' Rename where the back path does not exist on the server: no
                                ' server call is made; only an entry is recorded and the in-memory
                                ' item, viewer caption and unsaved entry are moved from the back
                                ' key to the original key.
                                CheckIfLVItemExists(clsRedo)
                                AddToUndo(clsRedo.ftpPropsBak, clsRedo.ftpPropsOrig, clsRedo.Action, clsRedo.ActionType, clsRedo.SelLVItem, Listview.SelImagePath, parent, False, Nothing, clsRedo.OldName)
                                ' These updates only run when the entry's item still carries the
                                ' back path's key.
                                If Not clsRedo.SelLVItem Is Nothing AndAlso clsRedo.SelLVItem.Name = clsRedo.ftpPropsBak.Credentials.UserName & "@" & clsRedo.ftpPropsBak.FullUri.ToString Then
                                    If Not _frmViewer Is Nothing AndAlso _frmViewer.PicPath = clsRedo.ftpPropsBak.Credentials.UserName & "@" & clsRedo.ftpPropsBak.FullUri.ToString Then
                                        _frmViewer.SetfrmCaption(clsRedo.ftpPropsOrig.Credentials.UserName & "@" & clsRedo.ftpPropsOrig.FullUri.ToString)
                                    End If
                                    If Listview.colUnsavedItems.Contains(clsRedo.ftpPropsBak.Credentials.UserName & "@" & clsRedo.ftpPropsBak.FullUri.ToString) Then
                                        Listview.colUnsavedItems.Item(clsRedo.ftpPropsBak.Credentials.UserName & "@" & clsRedo.ftpPropsBak.FullUri.ToString).FileName = clsRedo.ftpPropsOrig.Credentials.UserName & "@" & clsRedo.ftpPropsOrig.FullUri.ToString
                                    End If
                                    clsRedo.SelLVItem.Name = clsRedo.ftpPropsOrig.Credentials.UserName & "@" & clsRedo.ftpPropsOrig.FullUri.ToString
                                    clsRedo.SelLVItem.Text = IO.Path.GetFileName(clsRedo.ftpPropsOrig.GetFile)
                                End If

                            End If


                        End If
                    End If
                Else
                    ' Image-level entry: no server call is made; a Create entry deletes its list
                    ' item, any other entry restores the item to its last image.
                    gStatus = "frmMain.SubRedo2 SetLVItemToLastImage"
                    If clsRedo.ActionType = clsUndo.EnumActionType.Create Then
                        ' DeleteLVItemAndAddToUndo receives the parent, so the deletion is
                        ' recorded in the same group.
                        Listview.DeleteLVItemAndAddToUndo(clsRedo.SelLVItem, parent)
                        If Not _frmViewer Is Nothing Then _frmViewer.Index = _frmViewer.Index
                    Else
                        ' Other image actions require the list item; if it cannot be found the
                        ' exception ends the redo through HandleError.
                        CheckIfLVItemExists(clsRedo)
                        If Not clsRedo.SelLVItem Is Nothing Then
                            Dim img As Image = CType(clsRedo.SelLVItem.Tag, LVItemProps).Img
                            AddToUndo(clsRedo.ftpPropsOrig, Nothing, clsRedo.Action, clsRedo.ActionType, clsRedo.SelLVItem, Listview.SelImagePath, parent, False, img, clsRedo.OldName)
                            SetLVItemToLastImageRedo(clsRedo, parent)

                        Else
                            Throw New ApplicationException("SelLVItem " & clsRedo.OrigPath & " not Found!")
                        End If

                    End If
                End If
            End If
        Catch ex As Exception
            HandleError(ex, "frmMain.SubRedo2")
        Finally
            Listview.MultiThread = MultiThread
            blnMultiThread = MultiThread
        End Try
        gStatus = "frmMain.SubRedo2 Finished"
    End Sub
    ''' <summary>
    ''' Records the entry the original branches skipped, only when blnNoOrig is True. Rename entries
    ''' go from back path to original, others name only the original. Plain string paths are used
    ''' when the entry has no FTP connection, otherwise the FTP props. The image comes from the
    ''' entry's item, the selected item from the list.
    ''' </summary>
    Private Sub AddToUndoIfNoOrig(ByVal blnNoOrig As Boolean, ByVal clsRedo As clsUndo, ByVal Parent As clsUndo)
        If blnNoOrig Then
            Dim img As Image
            If Not clsRedo.SelLVItem Is Nothing Then
                img = CType(clsRedo.SelLVItem.Tag, LVItemProps).Img
            Else
                img = Nothing
            End If
            If clsRedo.ActionType = clsUndo.EnumActionType.Rename Then
                If clsRedo.ftpProps Is Nothing Then
                    AddToUndo(clsRedo.BakPath, clsRedo.OrigPath, clsRedo.Action, clsRedo.ActionType, Listview.SelLVItem, Listview.SelImagePath, Parent, False, img, clsRedo.OldName)
                Else
                    AddToUndo(clsRedo.ftpPropsBak, clsRedo.ftpPropsOrig, clsRedo.Action, clsRedo.ActionType, Listview.SelLVItem, Listview.SelImagePath, Parent, False, img, clsRedo.OldName)
                End If
            Else
                If clsRedo.ftpProps Is Nothing Then
                    AddToUndo(clsRedo.OrigPath, "", clsRedo.Action, clsRedo.ActionType, Listview.SelLVItem, Listview.SelImagePath, Parent, False, img, clsRedo.OldName)
                Else
                    AddToUndo(clsRedo.ftpPropsOrig, Nothing, clsRedo.Action, clsRedo.ActionType, Listview.SelLVItem, Listview.SelImagePath, Parent, False, img, clsRedo.OldName)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Expects clsRedo.SelLVItem and _frmViewer to be set, as both are used without a check. Gives
    ''' the item the last image, or no image with size 0 by 0, renames it to the original path and
    ''' marks it unsaved.
    ''' </summary>
    Private Sub SetLVItemToLastImageRedo(ByVal clsRedo As clsUndo, ByVal Parent As clsUndo)
        clsGrafics.SetLVItemProps(clsRedo.SelLVItem, clsRedo.LastImage, If(clsRedo.LastImage Is Nothing, New Size(0, 0), clsRedo.LastImage.Size), 0, clsRedo.OrigPath, -1, False, False)

        clsRedo.SelLVItem.Name = clsRedo.OrigPath
        clsRedo.SelLVItem.Text = IO.Path.GetFileName(clsRedo.OrigPath)
        If Not clsRedo.LastImage Is Nothing Then
            ' Both branches add the item to the unsaved items only if its original path is not
            ' there yet; the second also needs an item.
            If Not Listview.colUnsavedItems.Contains(clsRedo.OrigPath) Then Listview.colUnsavedItems.Add(New clsCol.CheckedItem(clsRedo.SelLVItem, Nothing, Nothing))
        Else
            If Not Listview.colUnsavedItems.Contains(clsRedo.OrigPath) AndAlso Not clsRedo.SelLVItem Is Nothing Then Listview.colUnsavedItems.Add(New clsCol.CheckedItem(clsRedo.SelLVItem, Nothing, Nothing))
        End If
        ' The viewer receives the item only when the list holds this same object under the
        ' original path; otherwise it gets Nothing and the path alone.
        _frmViewer.GetImage(clsRedo.OrigPath, If(Listview.Items(clsRedo.OrigPath) Is clsRedo.SelLVItem, clsRedo.SelLVItem, Nothing), Nothing)
        ' An image index above 1 is reset to -1 and the thumbnail requested again.
        If clsRedo.SelLVItem.ImageIndex > 1 Then
            clsRedo.SelLVItem.ImageIndex = -1
            Listview.GetPicsForLVItem(clsRedo.SelLVItem, False)
        End If

    End Sub
    ''' <summary>
    ''' Called from any thread; Invoke runs it again on the UI thread and waits. With an empty Redo
    ''' all redo menus are disabled.
    ''' </summary>
    Friend Sub UpdateRedo(ByVal sender As Object, ByVal e As EventArgs)
        If Me.InvokeRequired Then
            Dim d As New UpdateUndoCallBack(AddressOf UpdateRedo)
            Me.Invoke(d, New Object() {sender, e})
        Else
            If Redo.Count <= 0 Then
                RedoToolStripMenuItem.Enabled = False
                Listview.cmnuRedo.Enabled = False
                clsTV.cmnuRedo.Enabled = False
                If Not _frmViewer Is Nothing Then _frmViewer.RedoToolStripMenuItem.Enabled = False
                Exit Sub
            End If
            If Not _frmViewer Is Nothing Then _frmViewer.RedoToolStripMenuItem.Enabled = True
            ' Text is the localized "Redo", the last entry's action and path, and for a group its
            ' item count: a Delete of x with 3 subitems gives "Redo Delete x  3 items", with two
            ' spaces before the count.
            RedoToolStripMenuItem.Text = GetLang("Redo", "Wiederholen", "general") & " " & Redo(Redo.Count - 1).Action & " " & Redo(Redo.Count - 1).OrigPath & " " & If(Redo(Redo.Count - 1).Subitems Is Nothing OrElse Redo(Redo.Count - 1).Subitems.Count <= 0, "", " " & (Redo(Redo.Count - 1).Subitems.Count) & " " & GetLang("items", "Objekte", Me))
            If Not _frmViewer Is Nothing Then _frmViewer.RedoToolStripMenuItem.Text = RedoToolStripMenuItem.Text
            ' The list, tree and viewer menus share the main menu's text.
            Listview.cmnuRedo.Text = RedoToolStripMenuItem.Text
            clsTV.cmnuRedo.Text = RedoToolStripMenuItem.Text

            Listview.cmnuRedo.Enabled = True
            clsTV.cmnuRedo.Enabled = True

            RedoToolStripMenuItem.Enabled = True
            If Not _frmViewer Is Nothing Then _frmViewer.RedoToolStripMenuItem.Enabled = True

        End If
    End Sub
    ''' <summary>
    ''' Opens the selected file with the program the shell associates with it.
    ''' </summary>
    Friend Sub mnuDefaultApp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDefaultApp.Click
        ' A click on the item acts only when the last recorded mouse event was the left button; a call
        ' from the form itself (auto-start on a double click in the list) always acts.
        If sender Is Me OrElse (_lastMouseEvent IsNot Nothing AndAlso _lastMouseEvent.Button = Windows.Forms.MouseButtons.Left) Then
            If Listview.SelLVItem Is Nothing Then Exit Sub
            Cursor = Cursors.WaitCursor
            ' The item name is tried as a local path; names of remote items or unsaved images fail
            ' File.Exists and show a request to save first.
            If IO.File.Exists(Listview.SelLVItem.Name) Then
                System.Diagnostics.Process.Start(Listview.SelLVItem.Name)
            Else
                MessageBox.Show(GetLang("PleaseSaveFileBefore", "Bitte speichern Sie erst das Bild!", Me), "Please save", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Cursor = Cursors.Default
        End If
    End Sub
End Class
