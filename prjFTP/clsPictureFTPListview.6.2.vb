' Performs delete, move and copy on FTP or WebDAV locations for the picture list view, and keeps
' the list, the folder tree, the undo history and the unsaved, checked and selected collections in
' step with each change. Delete renames the target to a backup path and records an undo entry, so
' a deletion can be reversed. Move and Copy handle files themselves and pass folders on to MoveDir
' and CopyDir. When both ends are HTTP or HTTPS on the same host, a single WebDAV request on the
' server is used; otherwise the code copies entry by entry and then deletes the source. The
' drag-over handler chooses the allowed drop effect, highlights folder items under the cursor and
' starts or stops auto-scrolling near the top and bottom edges.
Imports PictureListView
Imports LibBrabeTro
Imports LibBrabeTro.clsFTPWebDav
Partial Public Class clsPictureFTPListview
    Inherits ucPictureListview



    ''' <summary>
    ''' An empty File marks a directory. Either way the item is renamed to a backup path, not
    ''' removed. The function returns True whenever it does not throw.
    ''' </summary>
    Public Function Delete(ByVal ftpProps As FTPProps, Optional ByVal ParentUndo As clsUndo = Nothing) As Boolean
        If Not String.IsNullOrEmpty(ftpProps.File) Then

            ' Renaming to the path from GetFTPBackPath keeps the data on the server, which is what
            ' the DeleteFile undo entry depends on.
            Dim newftpprops As FTPProps = clsFTPWebDav.GetFTPBackPath(ftpProps)
            Try
                clsFTPWebDav.RenameFile(ftpProps, newftpprops)
                AddToUndo(ftpProps, newftpprops, GetLang("Delete", "Löschen"), clsUndo.EnumActionType.DeleteFile, SelLVItem, SelImagePath, ParentUndo)
                Try
                    ' Failing to delete the thumbnail only shows a message, because the main file
                    ' is already renamed and its undo entry already recorded.
                    clsFTPWebDav.DeleteFile(clsFTPWebDav.GetThumbFileName(ftpProps), ftpProps.ServerUri, ftpProps.Folder, ftpProps.Credentials, ftpProps.Passive)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            Catch ex As Exception
                ' If the rename failed but the list item holds an in-memory image, the delete is
                ' recorded as DeleteImage with that image. Otherwise the failure is rethrown,
                ' wrapped with the URI.
                Dim t As LVItemProps = Nothing
                Try
                    ' Items are keyed by the full URI string, in myCache when the view is virtual
                    ' and in Items otherwise. A failed lookup is swallowed and leaves t as
                    ' Nothing.
                    t = If(VirtualMode, myCache.Item(ftpProps.FullUri.ToString), Items.Item(ftpProps.FullUri.ToString)).Tag
                Catch
                End Try
                If t IsNot Nothing AndAlso Not t.Img Is Nothing Then
                    AddToUndo(ftpProps, Nothing, GetLang("Delete", "Löschen"), clsUndo.EnumActionType.DeleteImage, SelLVItem, SelImagePath, ParentUndo, False, t.Img)
                Else
                    Throw New ApplicationException("Could not delete " & ftpProps.FullUri.ToString, ex)
                End If
            End Try
            ' The same URI key is removed from the view and from the three tracking collections,
            ' so no stale key remains after the delete.
            RemoveByKey(ftpProps.FullUri.ToString)
            If colUnsavedItems.Contains(ftpProps.FullUri.ToString) Then colUnsavedItems.Remove(ftpProps.FullUri.ToString)
            If ColChecked.Contains(ftpProps.FullUri.ToString) Then ColChecked.Remove(ftpProps.FullUri.ToString)
            If ColSelected.Contains(ftpProps.FullUri.ToString) Then ColSelected.Remove(ftpProps.FullUri.ToString)
        Else
            ' The directory branch has no Try, so a failed rename reaches the caller before any
            ' undo entry or view change.
            Dim newftpprops As FTPProps = clsFTPWebDav.GetFTPBackPath(ftpProps)
            clsFTPWebDav.RenameFile(ftpProps, newftpprops)
            AddToUndo(ftpProps, newftpprops, GetLang("Delete", "Löschen"), clsUndo.EnumActionType.DeleteFile, SelLVItem, SelImagePath, ParentUndo)
            Dim n As TreeNode = Nothing
            Try
                ' Find returns an array, and indexing an empty result throws. The Catch turns that
                ' into n staying Nothing, so a missing tree node is skipped.
                n = tvFTP.Nodes.Find(ftpProps.FullUri.ToString, True)(0)
            Catch
            End Try
            If Not n Is Nothing Then n.Remove()
            RemoveByKey(ftpProps.FullUri.ToString)
        End If

        Return True
    End Function
    ''' <summary>
    ''' Deletes the file or folder described by the item's own FTPProps.
    ''' </summary>
    Public Function DeleteFTPLVItem(ByVal FTPLVItem As FTPLVItem, Optional ByVal ParentUndo As clsUndo = Nothing) As Boolean
        Return Delete(FTPLVItem.FTPProps, ParentUndo)
    End Function

    ''' <summary>
    '''  FTP Verzeichnis verschieben
    '''  Ziel: Netzlaufwerk, LibBrabeTro.clsFTPWebDav: 
    ''' </summary>
    Public Function MoveDir(ByVal SourceFTPProps As FTPProps, ByVal DestFTPProps As FTPProps,
                            Optional ByVal recursive As Boolean = True,
                            Optional ByVal clsUndoParent As clsUndo = Nothing,
                            Optional ByVal DontAddToUndo As Boolean = False,
                            Optional ByVal internalRecursive As Boolean = False) As Boolean

        ' Only directories are accepted here. Files go through Move.
        If Not String.IsNullOrEmpty(SourceFTPProps.File) Then Throw New ApplicationException("Source is no directory")
        ' The target folder sits under the destination URI and keeps the source folder name, with
        ' GetFile used when Folder is empty. Moving folder "b" into ".../x" gives ".../x/b".
        Dim NewDestFTPProps As New FTPProps(DestFTPProps.FullUri, "", If(Not String.IsNullOrEmpty(SourceFTPProps.Folder), SourceFTPProps.Folder, SourceFTPProps.GetFile), DestFTPProps.Credentials, DestFTPProps.Passive)
        Dim bMovedOnServer As Boolean
        ' A server-side move is tried only when both URIs are HTTP or HTTPS and share the same
        ' host.
        If SourceFTPProps.ServerUri.Scheme = Uri.UriSchemeHttp OrElse SourceFTPProps.ServerUri.Scheme = Uri.UriSchemeHttps Then
            If DestFTPProps.ServerUri.Scheme = Uri.UriSchemeHttp OrElse DestFTPProps.ServerUri.Scheme = Uri.UriSchemeHttps Then

                If SourceFTPProps.ServerUri.Host = DestFTPProps.ServerUri.Host Then
                    Dim PathUri As New Uri(SourceFTPProps.GetDirectory)
                    Dim ParentUri As Uri = SourceFTPProps.FullUri
                    ' WebDavClient is shared and configured through properties, so server, base
                    ' path and credentials must be set just before each Move call.
                    clsFTPWebDav.WebDavClient.Server = ParentUri.Scheme & Uri.SchemeDelimiter & ParentUri.Host
                    clsFTPWebDav.WebDavClient.BasePath = PathUri.LocalPath
                    clsFTPWebDav.WebDavClient.User = SourceFTPProps.Credentials.UserName
                    clsFTPWebDav.WebDavClient.Pass = SourceFTPProps.Credentials.Password

                    ' Only status 200 counts as success. Any other code returns False at once,
                    ' with no copy fallback and no view update.
                    MoveDir = clsFTPWebDav.WebDavClient.Move(SourceFTPProps.GetFile, NewDestFTPProps.FullUri.ToString, overwrite:=True) = 200
                    If Not MoveDir Then Return False
                    ' The undo entry stores the new location and passes the source URI, so the
                    ' move can be traced back.
                    If Not DontAddToUndo Then AddToUndo(NewDestFTPProps, Nothing, GetLang("Move", "Verschieben"), clsUndo.EnumActionType.Move, SelLVItem, SelImagePath, clsUndoParent, , , SourceFTPProps.FullUri.ToString)
                    bMovedOnServer = True
                End If
            End If
        End If

        ' Fallback: copy the tree, then delete the source. The result is CopyDir's, and the result
        ' of Delete is ignored.
        If Not bMovedOnServer Then
            MoveDir = CopyDir(SourceFTPProps, DestFTPProps)
            Delete(SourceFTPProps)
        End If

        ' View updates run after the server work is done, so their errors are swallowed rather
        ' than reported as a failed move.
        Try
            NewDestFTPProps.extFileInfo = clsFTPWebDav.FileExistsExt(NewDestFTPProps)
            tvFTP.InsertFTPDir(NewDestFTPProps)
            ' The new folder is added to the list only when the list is currently showing its
            ' parent directory.
            If path = NewDestFTPProps.GetDirectory Then InsertLVItem(NewDestFTPProps, False, True, True, Nothing, Nothing, True, False)
            RemoveByKey(SourceFTPProps.FullUri.ToString)
            tvFTP.RemoveNodeByKey(SourceFTPProps.FullUri.ToString, False)
        Catch
        End Try

    End Function

    ''' <summary>
    '''  FTP Verzeichnis kopieren
    '''  Ziel: Netzlaufwerk, LibBrabeTro.clsFTPWebDav: http://msdn.microsoft.com/en-us/library/system.net.webclient.aspx
    ''' </summary>
    Public Function CopyDir(ByVal SourceFTPProps As FTPProps, ByVal DestFTPProps As FTPProps, _
                            Optional ByVal recursive As Boolean = True, _
                            Optional ByVal clsUndoParent As clsUndo = Nothing, _
                            Optional ByVal DontAddToUndo As Boolean = False, _
                            Optional ByVal internalRecursive As Boolean = False) As Boolean


        ' Files are handled by Copy, not here.
        If Not String.IsNullOrEmpty(SourceFTPProps.File) Then Throw New ApplicationException("Source is no directory")

        Dim NewDestFTPProps As New FTPProps(DestFTPProps.FullUri, "", If(Not String.IsNullOrEmpty(SourceFTPProps.Folder), SourceFTPProps.Folder, SourceFTPProps.GetFile), DestFTPProps.Credentials, DestFTPProps.Passive)
        ' Stays False unless one of the copy paths below succeeds.
        Dim functionReturnValue As Boolean
        Dim bCopiedOnServer As Boolean
        If SourceFTPProps.ServerUri.Scheme = Uri.UriSchemeHttp OrElse SourceFTPProps.ServerUri.Scheme = Uri.UriSchemeHttps Then
            If DestFTPProps.ServerUri.Scheme = Uri.UriSchemeHttp OrElse DestFTPProps.ServerUri.Scheme = Uri.UriSchemeHttps Then

                If SourceFTPProps.ServerUri.Host = DestFTPProps.ServerUri.Host Then
                    ' bCopiedOnServer is set even when this server copy fails, so a failure
                    ' returns False and does not fall back to copying item by item.
                    If clsFTPWebDav.CopyDir(SourceFTPProps, DestFTPProps, True) Then
                        If Not DontAddToUndo Then AddToUndo(NewDestFTPProps, Nothing, GetLang("MKDir", "Verzeichnis erstellen"), clsUndo.EnumActionType.MkDir, SelLVItem, SelImagePath, clsUndoParent)
                        NewDestFTPProps.extFileInfo = clsFTPWebDav.FileExistsExt(NewDestFTPProps)
                        functionReturnValue = True
                    End If
                    bCopiedOnServer = True
                End If
            End If
        End If

        If Not bCopiedOnServer Then
            ' Fallback: create the destination folder first and record it as a MkDir undo entry.
            ' Child copies below pass DontAddToUndo, so they add no entries of their own.
            clsFTPWebDav.MakeDir(NewDestFTPProps)
            If Not DontAddToUndo Then AddToUndo(NewDestFTPProps, Nothing, GetLang("MKDir", "Verzeichnis erstellen"), clsUndo.EnumActionType.MkDir, SelLVItem, SelImagePath, clsUndoParent)


            ' From here on, children are copied into the new folder rather than into the original
            ' destination.
            DestFTPProps = NewDestFTPProps
            NewDestFTPProps.extFileInfo = clsFTPWebDav.FileExistsExt(NewDestFTPProps)
            ' Each listing line is parsed by ExtFileInfo. A Nothing listing skips the loop but
            ' still counts as success.
            Dim c() = clsFTPWebDav.ListDirectoryDetails(SourceFTPProps)
            If Not c Is Nothing Then
                gStatusProgressbar.Visible = True
                gStatusProgressbar.Value = 0
                gStatusProgressbar.Maximum = c.Length
                For Each element As String In c
                    ' Entries that match RegExBak are skipped, so they are not copied.
                    If RegExBak.IsMatch(element) Then
                        'do nothing
                    Else
                        Dim fileInfo As New ExtFileInfo(element)
                        ' A clone per entry keeps SourceFTPProps unchanged for the next iteration.
                        Dim sFTPProps As FTPProps = SourceFTPProps.Clone
                        SetStatusLabel(GetLang("copy", "kopiert") & " " & SourceFTPProps.FullUri.ToString & "/" & fileInfo.Name)

                        If fileInfo.FileType = ExtFileInfo.ExtFileType.File Then
                            sFTPProps.File = fileInfo.Name
                            ' InternalRecursive True stops each child copy from inserting list
                            ' items. The top-level call refreshes the view once at the end.
                            Copy(sFTPProps, DestFTPProps, True, clsUndoParent, True, True)
                        Else
                            ' Names starting with "." are skipped, which covers the "." and ".."
                            ' listing entries.
                            If fileInfo.Name.Substring(0, 1) <> "." Then
                                sFTPProps.File = ""
                                ' A subfolder is addressed by appending the current folder to the
                                ' server URI and making the child its Folder. Server ".../a" with
                                ' Folder "b" and child "c" becomes server ".../a/b" with Folder
                                ' "c".
                                sFTPProps.ServerUri = CreateNewURI(SourceFTPProps.ServerUri, "/" & SourceFTPProps.Folder)
                                sFTPProps.Folder = fileInfo.Name
                                If recursive Then
                                    CopyDir(sFTPProps, DestFTPProps, recursive, clsUndoParent, True, True)
                                End If
                            End If
                        End If
                    End If
                    ' The guard keeps Value from going past Maximum, which would throw on a
                    ' ProgressBar.
                    If gStatusProgressbar.Value < gStatusProgressbar.Maximum Then gStatusProgressbar.Value += 1
                Next
                gStatusProgressbar.Visible = False
            End If 'Not FileList Is Nothing
            functionReturnValue = True
        End If
        ' Only the outermost call inserts the tree node and list item and refreshes, so nested
        ' calls do not repeat the work.
        If functionReturnValue AndAlso Not internalRecursive Then
            tvFTP.InsertFTPDir(NewDestFTPProps)
            InsertLVItem(NewDestFTPProps, False, True, False, Nothing, Nothing, False, False)
            OnScrollFinished(False)
        End If
        Return functionReturnValue
    End Function

    Public Function Move(ByVal SourceFTPProps As FTPProps, _
                         ByVal DestFTPProps As FTPProps, _
                         Optional ByVal recursive As Boolean = True, _
                         Optional ByVal ParentUndo As clsUndo = Nothing, _
                         Optional ByVal DontAddToUndo As Boolean = False, _
                         Optional ByVal InternalRecursive As Boolean = False) As Boolean

        gStatus = "clsPictureFTPListview.Copy Start"
        ' The destination keeps the source file name under the destination URI.
        Dim NewDestFTPProps As New FTPProps(DestFTPProps.FullUri, SourceFTPProps.File, "", DestFTPProps.Credentials, DestFTPProps.Passive)


        ' A non-empty File means a file. A directory goes to MoveDir.
        If Not String.IsNullOrEmpty(SourceFTPProps.File) Then
            If SourceFTPProps.ServerUri.Scheme = Uri.UriSchemeHttp OrElse SourceFTPProps.ServerUri.Scheme = Uri.UriSchemeHttps Then
                If DestFTPProps.ServerUri.Scheme = Uri.UriSchemeHttp OrElse DestFTPProps.ServerUri.Scheme = Uri.UriSchemeHttps Then

                    If SourceFTPProps.ServerUri.Host = DestFTPProps.ServerUri.Host Then
                        Dim PathUri As New Uri(SourceFTPProps.GetDirectory)
                        Dim ParentUri As Uri = SourceFTPProps.FullUri
                        clsFTPWebDav.WebDavClient.Server = ParentUri.Scheme & Uri.SchemeDelimiter & ParentUri.Host
                        clsFTPWebDav.WebDavClient.BasePath = PathUri.LocalPath
                        clsFTPWebDav.WebDavClient.User = SourceFTPProps.Credentials.UserName
                        clsFTPWebDav.WebDavClient.Pass = SourceFTPProps.Credentials.Password

                        ' A status other than 200 ends the function with Move False and no
                        ' fallback.
                        Move = clsFTPWebDav.WebDavClient.Move(SourceFTPProps.GetFile, NewDestFTPProps.FullUri.ToString, overwrite:=True) = 200
                        If Not Move Then Exit Function

                        ' The thumbnail is moved on a best-effort basis. Any failure is ignored,
                        ' since the image itself has already moved.
                        Dim thumb As String = clsFTPWebDav.GetThumbFileName(SourceFTPProps)
                        Try
                            Dim sThumbFTPProps As FTPProps = NewDestFTPProps.Clone
                            sThumbFTPProps.File = thumb
                            clsFTPWebDav.WebDavClient.Move(thumb, sThumbFTPProps.FullUri.ToString, overwrite:=True)
                        Catch
                        End Try
                        ' The undo entry records the new location and the source URI, without
                        ' ParentUndo.
                        AddToUndo(NewDestFTPProps, Nothing, GetLang("Move", "Verschieben"), clsUndo.EnumActionType.Move, SelLVItem, SelImagePath, , , , SourceFTPProps.FullUri.ToString)
                        ' The old URI key is dropped from the tracking collections because the
                        ' file no longer exists there.
                        If colUnsavedItems.Contains(SourceFTPProps.FullUri.ToString) Then colUnsavedItems.Remove(SourceFTPProps.FullUri.ToString)
                        If ColChecked.Contains(SourceFTPProps.FullUri.ToString) Then ColChecked.Remove(SourceFTPProps.FullUri.ToString)
                        If ColSelected.Contains(SourceFTPProps.FullUri.ToString) Then ColSelected.Remove(SourceFTPProps.FullUri.ToString)

                        Try
                            NewDestFTPProps.extFileInfo = clsFTPWebDav.FileExistsExt(NewDestFTPProps)
                            If path = NewDestFTPProps.GetDirectory Then InsertLVItem(NewDestFTPProps, False, True, True, Nothing, Nothing, False, True)
                            RemoveByKey(SourceFTPProps.FullUri.ToString)
                        Catch
                        End Try

                        ' Leaves with Move True and skips the copy-and-delete fallback below.
                        Exit Function
                    End If
                End If
            End If

            ' Fallback for other schemes or hosts: copy, then delete. The result is Delete's, and
            ' Copy's return value is ignored.
            Copy(SourceFTPProps, DestFTPProps, recursive, ParentUndo, DontAddToUndo, InternalRecursive)
            Move = Delete(SourceFTPProps, ParentUndo)
        Else
            Move = MoveDir(SourceFTPProps, DestFTPProps, recursive, ParentUndo, DontAddToUndo, InternalRecursive)
        End If
    End Function


    Public Function Copy(ByVal SourceFTPProps As FTPProps, _
                         ByVal DestFTPProps As FTPProps, _
                         Optional ByVal recursive As Boolean = True, _
                         Optional ByVal ParentUndo As clsUndo = Nothing, _
                         Optional ByVal DontAddToUndo As Boolean = False, _
                         Optional ByVal InternalRecursive As Boolean = False) _
                     As Boolean

        gStatus = "clsPictureFTPListview.Copy Start"
        ' Working on a clone leaves the caller's props untouched, and clearing extFileInfo drops
        ' stale metadata before the file name changes.
        DestFTPProps = DestFTPProps.Clone()
        DestFTPProps.extFileInfo = Nothing
        If Not String.IsNullOrEmpty(SourceFTPProps.File) Then
            'Externen Dateien werden dynamisch erstellt, wenn das Bild aufgerufen wird
            clsFTPWebDav.Copy(SourceFTPProps, DestFTPProps, recursive)
            ' The copy keeps the source file name, and its metadata is then read back from the
            ' server.
            DestFTPProps.File = SourceFTPProps.File
            DestFTPProps.extFileInfo = clsFTPWebDav.FileExistsExt(DestFTPProps)
            ' A list item is inserted only for a top-level copy into the folder currently shown,
            ' which is the directory of _FTPProps.
            If Not InternalRecursive AndAlso DestFTPProps.GetDirectory = _FTPProps.FullUri.ToString Then
                InsertLVItem(DestFTPProps, False, True, True, Nothing, Nothing, False, True)
            End If
            ' Recursive folder copies pass DontAddToUndo, so only the folder's MkDir entry is
            ' recorded for them.
            If Not DontAddToUndo Then AddToUndo(DestFTPProps, Nothing, GetLang("Copy", "Kopieren"), clsUndo.EnumActionType.Copy, SelLVItem, SelImagePath, ParentUndo)
            Copy = True
        Else
            Return CopyDir(SourceFTPProps, DestFTPProps, recursive, ParentUndo, DontAddToUndo, InternalRecursive)
        End If

    End Function


    ''' <summary>
    ''' Decides the drop effect and the feedback while something is dragged over the list.
    ''' </summary>
    Protected Overrides Sub Listview_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        ' With no current FTP location, the base list view handles the drag.
        If Not _FTPProps Is Nothing Then

            ' e.X and e.Y are screen coordinates, so they are converted before hit-testing.
            Dim p As Point = PointToClient(New Point(e.X, e.Y))
            Dim n As FTPLVItem = TryCast(GetItemAt(p.X, p.Y), FTPLVItem)

            If e.Data.GetDataPresent(DataFormats.FileDrop, True) _
                OrElse e.Data.GetDataPresent(DataFormats.Bitmap, True) _
                OrElse e.Data.GetDataPresent(GetType(FTPProps)) Then

                ' Items dragged from within the application as FTPProps are always accepted.
                If e.Data.GetDataPresent(GetType(FTPProps)) Then
                    e.Effect = DragDropEffects.Copy Or DragDropEffects.Move
                ElseIf e.Data.GetDataPresent(DataFormats.FileDrop, True) Then

                    Dim SomethingNew As Boolean
                    ' A drop is useful once any dropped path is not yet in the list, and the loop
                    ' stops at the first such path. Paths are compared directly against the list
                    ' keys.
                    For Each Datei As String In CType(e.Data.GetData(DataFormats.FileDrop, True), String())

                        If VirtualMode Then
                            If myCache.Contains(Datei) Then
                                'nix neues
                            Else
                                SomethingNew = True
                                Exit For
                            End If
                        Else
                            If Items.ContainsKey(Datei) Then
                                'nix neues
                            Else
                                SomethingNew = True
                                Exit For
                            End If
                        End If
                    Next
                    If SomethingNew Then
                        e.Effect = DragDropEffects.Copy Or DragDropEffects.Move
                    ElseIf n Is Nothing OrElse Not clsFTPWebDav.FileExists(n.FTPProps) Then
                        e.Effect = DragDropEffects.None
                    Else
                        e.Effect = DragDropEffects.Copy Or DragDropEffects.Move
                    End If
                Else
                    e.Effect = DragDropEffects.Copy Or DragDropEffects.Move
                End If
                ' Highlight and scroll handling run only when the item under the cursor changes,
                ' not on every drag event.
                If n IsNot mDragOverLVItem Then
                    ' The previous highlight is reset to white before a new one is chosen.
                    If Not _HighlightedLVItem Is Nothing Then _HighlightedLVItem.BackColor = Color.White
                    Dim bIsDir As Boolean
                    If Not n Is Nothing Then

                        With n.FTPProps
                            If Not .extFileInfo Is Nothing Then
                                bIsDir = (.extFileInfo.FileType = ExtFileInfo.ExtFileType.Folder _
                                    OrElse .extFileInfo.FileType = ExtFileInfo.ExtFileType.Root)
                            Else
                                ' Without server metadata, an empty File name is taken to mean a
                                ' folder.
                                bIsDir = String.IsNullOrEmpty(.File)
                            End If
                        End With
                        ' Only folders turn red as drop targets, and files are never highlighted.
                        If bIsDir Then
                            n.BackColor = Color.Red
                            _HighlightedLVItem = n
                        End If
                    End If

                    ' Within 20 pixels of the bottom or top edge, TimerLV starts with direction 1
                    ' or -1. Leaving that band stops the timer and calls OnScrollFinished.
                    If p.Y + 20 > ClientRectangle.Height Then
                        m_iScrollDir = 1
                        TimerLV.Enabled = True
                    ElseIf p.Y < ClientRectangle.Top + 20 Then
                        m_iScrollDir = -1
                        TimerLV.Enabled = True
                    ElseIf TimerLV.Enabled OrElse m_iScrollDir <> 0 Then
                        m_iScrollDir = 0
                        TimerLV.Enabled = False
                        OnScrollFinished(False)
                    End If
                    gStatus = "clsPictureFTPListview.Listview_Dragover GetNodeAt"
                    ' Saving the item lets the next event tell whether the cursor moved to a
                    ' different item.
                    mDragOverLVItem = n
                End If
            End If
        Else
            MyBase.Listview_DragOver(sender, e)
        End If

    End Sub
End Class
