' Implements file and folder delete, copy and move for the FTP/WebDAV picture list, keeping the
' server, the list view, the folder tree and the undo history in step. Copy and Move send file
' sources to their own path and directory sources to CopyDir and MoveDir. When both ends are HTTP
' or HTTPS on the same host, the work runs server-side through the shared WebDavClient or
' clsFTPWebDav.CopyDir; otherwise it is done as copy then Delete. Delete renames the target to a
' backup path, so each deletion can be recorded in the undo history. Items are keyed everywhere as
' user name, "@", then the full URI text.
Imports PictureListView
Imports LibBrabeTro
Partial Public Class clsPictureFTPListview
    Inherits PictureListView.ucPictureListview
    ''' <summary>
    ''' A file is renamed to the path from GetFTPBackPath and its thumbnail removed; a directory is
    ''' renamed the same way and its tree node dropped. Returns True whenever it does not throw, so
    ''' callers such as Move get True even when only the image was kept for undo.
    ''' </summary>
    Public Overloads Function Delete(ByVal ftpProps As clsFTPWebDav.FTPProps, Optional ByVal ParentUndo As clsUndo = Nothing) As Boolean
        If String.IsNullOrEmpty(ftpProps.File) = False Then
            Dim newFTPProps As clsFTPWebDav.FTPProps = clsFTPWebDav.GetFTPBackPath(ftpProps)
            Try
                clsFTPWebDav.RenameFile(ftpProps, newFTPProps)
                ' The undo entry holds both the original and the backup props, so undoing can
                ' rename the file back.
                ClsGlobal.AddToUndo(ftpProps, newFTPProps, ClsGlobal.GetLang("Delete", "Löschen", "general"), clsUndo.EnumActionType.Delete, SelLVItem, SelImagePath, ParentUndo, False, Nothing, "")
                Try
                    ' A failed thumbnail delete is only reported in a message box; the rename has
                    ' already succeeded, so the item is still removed below.
                    clsFTPWebDav.DeleteFile(clsFTPWebDav.GetThumbFileName(ftpProps), ftpProps.ServerUri, ftpProps.Folder, ftpProps.Credentials, ftpProps.Passive)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            Catch ex As Exception
                ' The rename failed, so the list item is looked up by its key, in myCache when
                ' VirtualMode is on and in Items otherwise, to see whether an image is loaded in
                ' memory.
                Dim Item As ListViewItem = If(VirtualMode, myCache(ftpProps.Credentials.UserName & "@" & ftpProps.FullUri.ToString), Me.Items.Item(ftpProps.Credentials.UserName & "@" & ftpProps.FullUri.ToString))
                Dim Props As LibBrabeTro.LVItemProps = If(Item Is Nothing, Nothing, Item.Tag)
                If Props IsNot Nothing AndAlso Not Props.Img Is Nothing Then
                    ' With an image in memory the deletion can still be undone from that image, so
                    ' a DeleteImg entry holding Props.Img is recorded instead of failing.
                    ClsGlobal.AddToUndo(ftpProps, Nothing, ClsGlobal.GetLang("Delete", "Löschen", "general"), clsUndo.EnumActionType.DeleteImg, SelLVItem, SelImagePath, ParentUndo, False, Props.Img, "")
                Else
                    ' With nothing to restore from, the rename failure is rethrown wrapped, and
                    ' none of the list clean-up below runs.
                    Throw New ApplicationException("Could not delete " & ftpProps.FullUri.ToString, ex)
                End If
            End Try
            ' The same key is removed from the list and from the unsaved, checked and selected
            ' collections, so no stale entry points at the old URI.
            RemoveByKey(ftpProps.Credentials.UserName & "@" & ftpProps.FullUri.ToString)
            If colUnsavedItems.Contains(ftpProps.Credentials.UserName & "@" & ftpProps.FullUri.ToString) Then
                colUnsavedItems.Remove(ftpProps.Credentials.UserName & "@" & ftpProps.FullUri.ToString)
            End If
            If ColChecked.Contains(ftpProps.Credentials.UserName & "@" & ftpProps.FullUri.ToString) Then
                ColChecked.Remove(ftpProps.Credentials.UserName & "@" & ftpProps.FullUri.ToString)
            End If
            If ColSelected.Contains(ftpProps.Credentials.UserName & "@" & ftpProps.FullUri.ToString) Then
                ColSelected.Remove(ftpProps.Credentials.UserName & "@" & ftpProps.FullUri.ToString)
            End If
        Else
            Dim newFTPProps As clsFTPWebDav.FTPProps = clsFTPWebDav.GetFTPBackPath(ftpProps)
            ' No Try here: a failed rename of a directory propagates to the caller before any undo
            ' entry or UI change is made.
            clsFTPWebDav.RenameFile(ftpProps, newFTPProps)
            ClsGlobal.AddToUndo(ftpProps, newFTPProps, ClsGlobal.GetLang("Delete", "Löschen", "general"), clsUndo.EnumActionType.Delete, SelLVItem, SelImagePath, ParentUndo, False, Nothing, "")
            Dim Node As TreeNode = Nothing
            Try
                ' Find searches all levels and returns an array; indexing element 0 of an empty
                ' result throws, which the Catch turns into "no node".
                Node = tvFTP.Nodes.Find(ftpProps.Credentials.UserName & "@" & ftpProps.FullUri.ToString, True)(0)
            Catch
                'no node with given key - maybe a full image
            End Try
            If Not Node Is Nothing Then
                Node.Remove()
            End If
            RemoveByKey(ftpProps.Credentials.UserName & "@" & ftpProps.FullUri.ToString)
        End If
        Return True
    End Function
    Public Function DeleteFTPLVItem(ByVal FTPLVItem As FTPLVItem, Optional ByVal ParentUndo As clsUndo = Nothing) As Boolean
        Return Delete(FTPLVItem.FTPProps, ParentUndo)
    End Function
    ''' <summary>
    ''' Source must be a directory (empty File). The new folder is named from Folder, or from
    ''' GetFile when Folder is empty, and placed under the destination URI. Returns the WebDAV
    ''' result or the result of deleting the source after copying.
    ''' </summary>
    Public Overloads Function MoveDir(ByVal SourceFTPProps As clsFTPWebDav.FTPProps, ByVal DestFTPProps As clsFTPWebDav.FTPProps, Optional ByVal recursive As Boolean = True, Optional ByVal clsUndoParent As clsUndo = Nothing, Optional ByVal DontAddToUndo As Boolean = False, Optional ByVal internalRecursive As Boolean = False) As Boolean
        If String.IsNullOrEmpty(SourceFTPProps.File) = False Then
            Throw New ApplicationException("Source is no directory")
        End If
        Dim newFTPProps As New clsFTPWebDav.FTPProps(DestFTPProps.FullUri, "", If(String.IsNullOrEmpty(SourceFTPProps.Folder) = False, SourceFTPProps.Folder, SourceFTPProps.GetFile), DestFTPProps.Credentials, DestFTPProps.Passive, False, Nothing)
        ' The server-side move is only used when both ends are HTTP or HTTPS and share a host; any
        ' other pairing, such as FTP to WebDAV, goes to the copy-then-delete branch.
        If SourceFTPProps.ServerUri.Scheme = Uri.UriSchemeHttp OrElse SourceFTPProps.ServerUri.Scheme = Uri.UriSchemeHttps Then
            If DestFTPProps.ServerUri.Scheme = Uri.UriSchemeHttp OrElse DestFTPProps.ServerUri.Scheme = Uri.UriSchemeHttps Then
                If SourceFTPProps.ServerUri.Host = DestFTPProps.ServerUri.Host Then
                    Dim DirPath As New Uri(SourceFTPProps.GetDirectory)
                    With SourceFTPProps.FullUri
                        ' WebDavClient is shared, so server, base path and credentials are all
                        ' reset from the source before every Move; skipping one would keep values
                        ' from the previous call.
                        clsFTPWebDav.WebDavClient.Server = .Scheme & Uri.SchemeDelimiter & .Host
                    End With
                    clsFTPWebDav.WebDavClient.BasePath = DirPath.LocalPath
                    clsFTPWebDav.WebDavClient.User = SourceFTPProps.Credentials.UserName
                    clsFTPWebDav.WebDavClient.Pass = SourceFTPProps.Credentials.Password
                    ' Only status 200 counts as success; any other code returns False before the
                    ' undo entry or any UI update.
                    MoveDir = clsFTPWebDav.WebDavClient.Move(SourceFTPProps.GetFile, newFTPProps.FullUri.ToString, Nothing, True) = 200
                    If MoveDir = False Then Return False
                    ' The source URI is kept as the last argument so the Move entry records where
                    ' the folder came from.
                    If DontAddToUndo = False Then ClsGlobal.AddToUndo(newFTPProps, Nothing, ClsGlobal.GetLang("Move", "Verschieben", "general"), clsUndo.EnumActionType.Move, SelLVItem, SelImagePath, clsUndoParent, False, Nothing, SourceFTPProps.FullUri.ToString)
                    GoTo success
                End If
            End If
        End If
        ' Copy-then-delete: CopyDir records the new folder for undo and Delete records the backup
        ' rename, so the move is undone as two steps.
        CopyDir(SourceFTPProps, DestFTPProps, True, Nothing, False)
        MoveDir = Delete(SourceFTPProps, Nothing)
' Both branches come here to refresh the UI; any failure in this block is swallowed, so the return
' value reflects only the server operation.
success:
        Try
            newFTPProps.extFileInfo = clsFTPWebDav.FileExistsExt(newFTPProps, "")
            tvFTP.InsertFTPDir(newFTPProps, True)
            ' The moved folder is added to the list only if the list currently shows its
            ' destination directory, compared in the same user@directory form as path.
            If path = newFTPProps.Credentials.UserName & "@" & newFTPProps.GetDirectory Then
                InsertLVItem(newFTPProps, False, True, True, Nothing, Nothing, True, False)
            End If
            RemoveByKey(SourceFTPProps.Credentials.UserName & "@" & SourceFTPProps.FullUri.ToString)
            tvFTP.RemoveNodeByKey(SourceFTPProps.Credentials.UserName & "@" & SourceFTPProps.FullUri.ToString, False)
        Catch
        End Try
        Return MoveDir
    End Function
    ''' <summary>
    ''' Creates the destination folder and copies the source's entries into it, recursing into
    ''' subfolders when recursive is True. internalRecursive marks nested calls so that only the
    ''' outermost call updates the tree and list.
    ''' </summary>
    Public Overloads Function CopyDir(ByVal SourceFTPProps As clsFTPWebDav.FTPProps, ByVal DestFTPProps As clsFTPWebDav.FTPProps, Optional ByVal recursive As Boolean = True, Optional ByVal clsUndoParent As clsUndo = Nothing, Optional ByVal DontAddToUndo As Boolean = False, Optional ByVal internalRecursive As Boolean = False) As Boolean
        Dim Success As Boolean = False
        If String.IsNullOrEmpty(SourceFTPProps.File) = False Then
            Throw New ApplicationException("Source is no directory")
        End If
        Dim newFTPProps As New clsFTPWebDav.FTPProps(DestFTPProps.FullUri, "", If(String.IsNullOrEmpty(SourceFTPProps.Folder) = False, SourceFTPProps.Folder, SourceFTPProps.GetFile), DestFTPProps.Credentials, DestFTPProps.Passive, False, Nothing)
        If SourceFTPProps.ServerUri.Scheme = Uri.UriSchemeHttp OrElse SourceFTPProps.ServerUri.Scheme = Uri.UriSchemeHttps Then
            If DestFTPProps.ServerUri.Scheme = Uri.UriSchemeHttp OrElse DestFTPProps.ServerUri.Scheme = Uri.UriSchemeHttps Then
                If SourceFTPProps.ServerUri.Host = DestFTPProps.ServerUri.Host Then
                    ' Server-side copy on the same WebDAV host; on False the method jumps to
                    ' Endeloop with Success still False, so it returns False without touching the
                    ' UI.
                    If clsFTPWebDav.CopyDir(SourceFTPProps, DestFTPProps, True) = False Then GoTo Endeloop
                    If DontAddToUndo = False Then
                        ' The copy is recorded as creating the new folder, so undoing it removes
                        ' that folder.
                        ClsGlobal.AddToUndo(newFTPProps, Nothing, ClsGlobal.GetLang("MKDir", "Verzeichnis erstellen", "general"), clsUndo.EnumActionType.Create, SelLVItem, SelImagePath, clsUndoParent, False, Nothing, "")
                    End If
                    newFTPProps.extFileInfo = clsFTPWebDav.FileExistsExt(newFTPProps, "")
                    Success = True
                    GoTo Endeloop
                End If
            End If
        End If
        clsFTPWebDav.MakeDir(newFTPProps)
        If DontAddToUndo = False Then
            ClsGlobal.AddToUndo(newFTPProps, Nothing, ClsGlobal.GetLang("MKDir", "Verzeichnis erstellen", "general"), clsUndo.EnumActionType.Create, SelLVItem, SelImagePath, clsUndoParent, False, Nothing, "")
        End If
        ' From here on DestFTPProps is the newly created folder, so every file and subfolder
        ' copied below lands inside it instead of beside it.
        DestFTPProps = newFTPProps
        newFTPProps.extFileInfo = clsFTPWebDav.FileExistsExt(newFTPProps, "")
        ' If the listing is Nothing the loop is skipped and an empty folder counts as a successful
        ' copy.
        Dim arrFiles As String() = clsFTPWebDav.ListDirectoryDetails(SourceFTPProps)
        If Not arrFiles Is Nothing Then
            ClsGlobal.gStatusProgressbar.Visible = True
            ClsGlobal.gStatusProgressbar.Value = 0
            ' The progress bar is global; a nested CopyDir re-initialises it with the subfolder's
            ' entry count and hides it when done.
            ClsGlobal.gStatusProgressbar.Maximum = arrFiles.Length
            For Each strFile As String In arrFiles
                ' Entries matched by ClsGlobal.RegExBak are skipped, though the progress bar still
                ' advances for them.
                If ClsGlobal.RegExBak.IsMatch(strFile) = False Then
                    Dim extFile As New clsFTPWebDav.ExtFileInfo(strFile)
                    Dim newFTPProps2 As clsFTPWebDav.FTPProps = SourceFTPProps.Clone
                    SetStatusLabel(ClsGlobal.GetLang("copy", "kopiert", "general") & " " & SourceFTPProps.FullUri.ToString & "/" & extFile.Name)
                    If extFile.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.Normal Then
                        newFTPProps2.File = extFile.Name
                        ' Files are copied with DontAddToUndo and InternalRecursive both True, so
                        ' the single Create entry above covers the whole copy and the list is not
                        ' refreshed per file.
                        Copy(newFTPProps2, DestFTPProps, True, clsUndoParent, True, True)
                    ElseIf extFile.Name.Substring(0, 1) <> "." Then
                        newFTPProps2.File = ""
                        ' The child is addressed as the parent's server URI plus "/" and the
                        ' parent folder, with the entry name as Folder, matching the form the
                        ' checks at the top expect.
                        newFTPProps2.ServerUri = clsFTPWebDav.CreateNewURI(SourceFTPProps.ServerUri, "/" & SourceFTPProps.Folder)
                        newFTPProps2.Folder = extFile.Name
                        If recursive = True Then
                            CopyDir(newFTPProps2, DestFTPProps, recursive, clsUndoParent, True, True)
                        End If
                    End If
                End If
                ' The cap is needed because a nested call may have reset Maximum to a smaller
                ' count; raising Value past Maximum would throw.
                If ClsGlobal.gStatusProgressbar.Value < ClsGlobal.gStatusProgressbar.Maximum Then
                    ClsGlobal.gStatusProgressbar.Value += 1
                End If
            Next
            ClsGlobal.gStatusProgressbar.Visible = False
        End If
        Success = True
Endeloop:
        ' Only the outermost successful call inserts the folder into the tree and list and runs
        ' OnScrollFinished, so a deep copy refreshes the view once.
        If Success = True AndAlso internalRecursive = False Then
            tvFTP.InsertFTPDir(newFTPProps, True)
            InsertLVItem(newFTPProps, False, True, False, Nothing, Nothing, False, False)
            OnScrollFinished(False)
        End If
        Return Success
    End Function
    ''' <summary>
    ''' Moves a single file, or hands a directory to MoveDir. On the same WebDAV host the file and
    ''' its thumbnail are moved server-side; otherwise it copies then deletes, returning Delete's
    ''' result.
    ''' </summary>
    Public Overloads Function Move(ByVal SourceFTPProps As clsFTPWebDav.FTPProps, ByVal DestFTPProps As clsFTPWebDav.FTPProps, Optional ByVal recursive As Boolean = True, Optional ByVal ParentUndo As clsUndo = Nothing, Optional ByVal DontAddToUndo As Boolean = False, Optional ByVal InternalRecursive As Boolean = False) As Boolean
        ClsGlobal.gStatus = "clsPictureFTPListview.Copy Start"
        ' The destination props reuse the source file name under the destination URI; for a file
        ' named a.jpg the target is the destination folder plus a.jpg.
        Dim newFTPProps As New clsFTPWebDav.FTPProps(DestFTPProps.FullUri, SourceFTPProps.File, "", DestFTPProps.Credentials, DestFTPProps.Passive, False, Nothing)
        If String.IsNullOrEmpty(SourceFTPProps.File) = False Then
            If SourceFTPProps.ServerUri.Scheme = Uri.UriSchemeHttp OrElse SourceFTPProps.ServerUri.Scheme = Uri.UriSchemeHttps Then
                If DestFTPProps.ServerUri.Scheme = Uri.UriSchemeHttp OrElse DestFTPProps.ServerUri.Scheme = Uri.UriSchemeHttps Then
                    If SourceFTPProps.ServerUri.Host = DestFTPProps.ServerUri.Host Then
                        Dim DirPath As New Uri(SourceFTPProps.GetDirectory)
                        With SourceFTPProps.FullUri
                            clsFTPWebDav.WebDavClient.Server = .Scheme & Uri.SchemeDelimiter & .Host
                        End With
                        clsFTPWebDav.WebDavClient.BasePath = DirPath.LocalPath
                        clsFTPWebDav.WebDavClient.User = SourceFTPProps.Credentials.UserName
                        clsFTPWebDav.WebDavClient.Pass = SourceFTPProps.Credentials.Password
                        Move = clsFTPWebDav.WebDavClient.Move(SourceFTPProps.GetFile, newFTPProps.FullUri.ToString, Nothing, True) = 200
                        ' Status other than 200 ends the move with False before the thumbnail
                        ' move, undo entry or collection clean-up.
                        If Move = False Then Return False
                        Dim ThumbFile As String = clsFTPWebDav.GetThumbFileName(SourceFTPProps)
                        Try
                            Dim ThumbFTPProps As clsFTPWebDav.FTPProps
                            ThumbFTPProps = newFTPProps.Clone
                            ThumbFTPProps.File = ThumbFile
                            ' The thumbnail is moved under its thumbnail name into the same
                            ' destination folder; any failure is ignored because the main file has
                            ' already moved.
                            clsFTPWebDav.WebDavClient.Move(ThumbFile, ThumbFTPProps.FullUri.ToString, Nothing, True)
                        Catch ex As Exception

                        End Try
                        ClsGlobal.AddToUndo(newFTPProps, Nothing, ClsGlobal.GetLang("Move", "Verschieben", "general"), clsUndo.EnumActionType.Move, SelLVItem, SelImagePath, Nothing, False, Nothing, SourceFTPProps.FullUri.ToString)
                        ' The old key is dropped from the unsaved, checked and selected
                        ' collections, since the file now lives under a different key.
                        If colUnsavedItems.Contains(SourceFTPProps.Credentials.UserName & "@" & SourceFTPProps.FullUri.ToString) Then
                            colUnsavedItems.Remove(SourceFTPProps.Credentials.UserName & "@" & SourceFTPProps.FullUri.ToString)
                        End If
                        If ColChecked.Contains(SourceFTPProps.Credentials.UserName & "@" & SourceFTPProps.FullUri.ToString) Then
                            ColChecked.Remove(SourceFTPProps.Credentials.UserName & "@" & SourceFTPProps.FullUri.ToString)
                        End If
                        If ColSelected.Contains(SourceFTPProps.Credentials.UserName & "@" & SourceFTPProps.FullUri.ToString) Then
                            ColSelected.Remove(SourceFTPProps.Credentials.UserName & "@" & SourceFTPProps.FullUri.ToString)
                        End If
                        ' List refresh errors are swallowed so a completed server move still
                        ' returns True.
                        Try
                            newFTPProps.extFileInfo = clsFTPWebDav.FileExistsExt(newFTPProps, "")
                            If path = newFTPProps.Credentials.UserName & "@" & newFTPProps.GetDirectory Then
                                InsertLVItem(newFTPProps, False, True, True, Nothing, Nothing, False, True)
                            End If
                            RemoveByKey(SourceFTPProps.Credentials.UserName & "@" & SourceFTPProps.FullUri.ToString)
                        Catch
                        End Try
                        GoTo Endeloop
                    End If
                End If
            End If
            Copy(SourceFTPProps, DestFTPProps, recursive, ParentUndo, DontAddToUndo, InternalRecursive)
            ' Copy does not clear the source's collection entries; Delete does that when it
            ' removes the source key.
            Move = Delete(SourceFTPProps, ParentUndo)
        Else
            Return MoveDir(SourceFTPProps, DestFTPProps, recursive, ParentUndo, DontAddToUndo, InternalRecursive)
        End If
Endeloop:
        Return Move
    End Function
    ''' <summary>
    ''' Copies one file with clsFTPWebDav.Copy, or hands a directory to CopyDir. For files it
    ''' returns True whenever no exception is thrown, since the copy result is not checked.
    ''' </summary>
    Public Overloads Function Copy(ByVal SourceFTPProps As clsFTPWebDav.FTPProps, ByVal DestFTPProps As clsFTPWebDav.FTPProps, Optional ByVal recursive As Boolean = True, Optional ByVal ParentUndo As clsUndo = Nothing, Optional ByVal DontAddToUndo As Boolean = False, Optional ByVal InternalRecursive As Boolean = False) As Boolean
        ClsGlobal.gStatus = "clsPictureFTPListview.Copy Start"
        DestFTPProps = DestFTPProps.Clone
        ' The cleared extFileInfo is filled again below from the server once File names the copied
        ' file.
        DestFTPProps.extFileInfo = Nothing
        If String.IsNullOrEmpty(SourceFTPProps.File) = False Then
            clsFTPWebDav.Copy(SourceFTPProps, DestFTPProps, recursive)
            DestFTPProps.File = SourceFTPProps.File
            DestFTPProps.extFileInfo = clsFTPWebDav.FileExistsExt(DestFTPProps, "")
            If InternalRecursive = False Then
                ' Trailing slashes are removed from both sides so a displayed folder URI ending in
                ' "/" still matches the destination directory.
                If clsFTPWebDav.RemoveLastSlash(DestFTPProps.GetDirectory) = clsFTPWebDav.RemoveLastSlash(_FTPProps.FullUri.ToString) Then
                    InsertLVItem(DestFTPProps, False, True, True, Nothing, Nothing, False, True)
                End If
            End If
            If DontAddToUndo = False Then
                ClsGlobal.AddToUndo(DestFTPProps, Nothing, ClsGlobal.GetLang("Copy", "Kopieren", "general"), clsUndo.EnumActionType.Copy, SelLVItem, SelImagePath, ParentUndo, False, Nothing, "")
            End If
        Else
            Return CopyDir(SourceFTPProps, DestFTPProps, recursive, ParentUndo, DontAddToUndo, InternalRecursive)
        End If
        Return True
    End Function
    ''' <summary>
    ''' While an FTP folder is shown, decides whether a drag may drop here, highlights folder-like
    ''' items under the cursor and starts or stops auto-scrolling. Otherwise defers to the base list
    ''' view.
    ''' </summary>
    Protected Overrides Sub Listview_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        If _FTPProps Is Nothing = False Then
            Dim p As Point = New Point(e.X, e.Y)
            ' DragEventArgs gives screen coordinates; they are converted so GetItemAt and the
            ' scroll margins use client coordinates.
            p = PointToClient(p)
            Dim ftpItem As FTPLVItem = TryCast(GetItemAt(p.X, p.Y), FTPLVItem)
            ' Only dropped files, bitmaps or FTPProps objects are handled; for other data the
            ' effect is not set here.
            If e.Data.GetDataPresent(DataFormats.FileDrop, True) OrElse e.Data.GetDataPresent(DataFormats.Bitmap, True) OrElse e.Data.GetDataPresent(GetType(clsFTPWebDav.FTPProps)) Then
                If e.Data.GetDataPresent(GetType(clsFTPWebDav.FTPProps)) Then
                    e.Effect = DragDropEffects.Copy Or DragDropEffects.Move
                ElseIf e.Data.GetDataPresent(DataFormats.FileDrop, True) Then
                    ' A file drop is accepted if at least one dropped path is not yet a key in the
                    ' list, in myCache for virtual mode and in Items otherwise.
                    Dim strFiles As String() = e.Data.GetData(DataFormats.FileDrop, True)
                    Dim NotIncluded As Boolean = False
                    For Each tmpFileName As String In strFiles
                        If VirtualMode = True Then
                            If myCache.Contains(tmpFileName) = True Then
                                'item included - maybe need redraw
                            Else
                                NotIncluded = True
                                Exit For
                            End If
                        Else
                            If Items.ContainsKey(tmpFileName) = False Then
                                NotIncluded = True
                                Exit For
                            End If
                        End If
                    Next
                    If NotIncluded = True Then
                        'at least one new item -> we can add it
                        e.Effect = DragDropEffects.Copy Or DragDropEffects.Move
                    Else
                        ' When every dropped file is already listed, the drop is allowed only over
                        ' an item that still exists on the server; this asks the server on each
                        ' such drag-over event.
                        If ftpItem Is Nothing OrElse clsFTPWebDav.FileExists(ftpItem.FTPProps, "") = False Then
                            e.Effect = DragDropEffects.None
                        Else
                            e.Effect = DragDropEffects.Copy Or DragDropEffects.Move
                        End If

                    End If
                Else
                    e.Effect = DragDropEffects.Copy Or DragDropEffects.Move
                End If
                ' Highlighting and the scroll check run only when the item under the cursor
                ' changes; while it stays the same they do not run again.
                If ftpItem Is mDragOverLVItem = False Then
                    If Not _HighlightedLVItem Is Nothing Then
                        ' The previous highlight is reset to white before a new item can be marked
                        ' red.
                        _HighlightedLVItem.BackColor = Color.White
                    End If
                    If Not ftpItem Is Nothing Then
                        With ftpItem.FTPProps
                            Dim tmpValid As Boolean
                            ' Only folder-like entries (any type but Normal, or an empty File
                            ' when there is no file info) are highlighted as drop targets.
                            If .extFileInfo Is Nothing = False Then
                                tmpValid = .extFileInfo.FileType <> clsFTPWebDav.ExtFileInfo.ExtFileType.Normal
                            Else
                                tmpValid = String.IsNullOrEmpty(.File)
                            End If
                            If tmpValid = True Then
                                ftpItem.BackColor = Color.Red
                                _HighlightedLVItem = ftpItem
                            End If
                        End With
                    End If
                    ' Within 20 pixels of the bottom or top edge the timer is started with the
                    ' scroll direction (1 down, -1 up); elsewhere a running scroll is stopped and
                    ' OnScrollFinished is called once.
                    If p.Y + 20 > Me.ClientRectangle.Height Then
                        ' Need to scroll down.
                        m_iScrollDir = 1
                        TimerLV.Enabled = True

                    ElseIf p.Y < Me.ClientRectangle.Top + 20 Then
                        ' Need to scroll up.
                        m_iScrollDir = -1
                        TimerLV.Enabled = True
                    Else
                        'no need to scroll
                        If TimerLV.Enabled = True OrElse m_iScrollDir <> 0 Then
                            m_iScrollDir = 0
                            TimerLV.Enabled = False
                            OnScrollFinished(False)
                        End If
                    End If
                    ClsGlobal.gStatus = "clsPictureFTPListview.Listview_Dragover GetNodeAt"
                    ' Remembering the hovered item makes later events over the same item skip the
                    ' highlight and scroll work above.
                    mDragOverLVItem = ftpItem
                End If
            End If
        Else
            MyBase.Listview_DragOver(sender, e)
        End If
    End Sub

End Class
