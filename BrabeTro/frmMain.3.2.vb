' Reverses one recorded undo step against files on an FTP or WebDAV server, and keeps the picture
' list, folder tree, viewer window and redo history in step. SubUndo2FTP is the entry point. A
' grouped entry records a redo parent and hands its children back to SubUndo. A single entry does
' one of these: renames the current item aside and its backup into place, moves a WebDAV item
' back, or restores an image held in memory. Each change is paired with an AddToRedo call so redo
' can replay it, while CheckIfLVItemExists and SetLVItemToLastImage repoint and redraw the list
' item. Option Compare Text makes the path and key comparisons below case-insensitive.
Option Compare Text

Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsErrorHandling
Imports prjFTP
Imports PictureListView
Imports LibBrabeTro.clsFTPWebDav
Imports System.Threading
Imports clsFolderTreeview
Imports LibBrabeTro.clsGrafics
Imports LibBrabeTro.clsCol
Imports System.IO


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements LibBrabeTro.IFrmLang
#Region "Declarations"
#End Region
#Region "Undo"
    ''' <summary>
    ''' Undoes one entry. Parent is the redo group entry when called for a child of a grouped undo
    ''' and Nothing at top level, which decides whether the viewer reloads. Multithreaded list
    ''' loading is switched off for the whole call, and the previous setting is restored in Finally,
    ''' also when HandleError catches an exception.
    ''' </summary>
    Private Sub SubUndo2FTP(ByRef clsUndo As clsUndo, ByVal Parent As clsUndo)
        Dim blnNoOrig As Boolean
        ClsGlobal.gStatus = "frmMain.SubUndo2 Start"

        Dim ftpBackProps As FTPProps
        Dim blnMultiThread = Listview.MultiThread
        Try
            Listview.MultiThread = False
            ClsGlobal.blnMultiThread = False
            ' For a grouped entry, its redo parent is created first so each child's AddToRedo
            ' attaches beneath it, then SubUndo processes the children with that parent.
            If Not clsUndo.Subitems Is Nothing AndAlso clsUndo.Subitems.Count > 0 Then
                Dim blnFirst = Parent Is Nothing
                Parent = AddToRedo(clsUndo.ftpPropsOrig, Nothing, clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, clsUndo.SelPath, Parent, clsUndo.LastImage, "")
                SubUndo(clsUndo.Subitems, Parent)
                ' Only the outermost call reloads the viewer, and only when the selected path
                ' exists as a local file.
                If blnFirst AndAlso Not _frmViewer Is Nothing AndAlso Not String.IsNullOrEmpty(clsUndo.SelPath) AndAlso File.Exists(clsUndo.SelPath) Then
                    _frmViewer.GetImage(clsUndo.SelPath, Nothing, clsUndo.ftpProps)
                End If
            Else
                Listview.SelImagePath = clsUndo.OrigPath
                ' ImgCreated False means the step changed files on the server; True means only the
                ' image in memory changed, which is restored in the Else branch below.
                If clsUndo.ImgCreated = False Then
                    '-------------------- Rename Original
                    ClsGlobal.gStatus = "frmMain.SubUndo2 ImgCreated = false"
                    ' The current original is first renamed aside to a back path, so the redo
                    ' entry can later rename it back.
                    ftpBackProps = GetFTPBackPath(clsUndo.ftpPropsOrig)
                    Dim origFileInfo As ExtFileInfo = FileExistsExt(clsUndo.ftpPropsOrig, "")
                    ' Moves and folder renames are left out here, as they are reversed by the
                    ' backup rename or the WebDAV move further down.
                    If Not origFileInfo Is Nothing AndAlso origFileInfo.FileType = ExtFileInfo.ExtFileType.File AndAlso clsUndo.ActionType <> clsUndo.EnumActionType.RenameFolder AndAlso clsUndo.ActionType <> clsUndo.EnumActionType.Move Then
                        ClsGlobal.gStatus = "frmMain.SubUndo2 File.exists Origpath"
                        CheckIfLVItemExists(clsUndo)
                        Dim img = If(Not clsUndo.SelLVItem Is Nothing, CType(clsUndo.SelLVItem.Tag, LVItemProps).Img, Nothing)
                        ' Without a server backup, the in-memory LastImage is the only copy to
                        ' restore, so it goes onto the list item before the file is renamed away.
                        If clsUndo.ftpPropsBak Is Nothing Then
                            If clsUndo.LastImage IsNot Nothing Then
                                SetLVItemToLastImage(clsUndo, Parent)
                            End If
                        End If
                        ' Closes the viewer's stream when the viewer shows this file, so nothing
                        ' stays open on the entry that is renamed away.
                        If Not _frmViewer Is Nothing AndAlso _frmViewer.PicPath = clsUndo.ftpPropsOrig.FullUri.ToString AndAlso Not _frmViewer.UcpB.Stream Is Nothing Then
                            _frmViewer.UcpB.Stream.Close()
                            _frmViewer.UcpB.Stream = Nothing
                        End If
                        ClsGlobal.gStatus = "frmMain.SubUndo2 RenameFile " & clsUndo.ftpPropsOrig.FullUri.ToString & " To " & ftpBackProps.FullUri.ToString & " gDelete " & ClsGlobal.gDelete
                        clsFTPWebDav.RenameFile(clsUndo.ftpPropsOrig, ftpBackProps)

                        Listview.RemoveByKey(clsUndo.ftpPropsOrig.FullUri.ToString)

                        ' The redo entry pairs the original with the back path and keeps the old
                        ' image, so redo can rename the file back and show it again.
                        AddToRedo(clsUndo.ftpPropsOrig, ftpBackProps, clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, Listview.SelImagePath, Parent, img, clsUndo.OldName)

                        ' BakPath is empty when no backup follows; otherwise the viewer is
                        ' reloaded after the backup rename below.
                        If Parent Is Nothing AndAlso clsUndo.BakPath = "" AndAlso Not _frmViewer Is Nothing AndAlso Not String.IsNullOrEmpty(clsUndo.SelPath) Then
                            _frmViewer.GetImage(clsUndo.SelPath, Nothing, clsUndo.ftpProps)
                        End If
                    ElseIf Not origFileInfo Is Nothing AndAlso clsUndo.ActionType <> clsUndo.EnumActionType.RenameFolder AndAlso clsUndo.ActionType <> clsUndo.EnumActionType.Move Then
                        ClsGlobal.gStatus = "frmMain.SubUndo2 directory.exists Origpath"
                        Try
                            clsFTPWebDav.RenameFile(clsUndo.ftpPropsOrig, ftpBackProps)
                            AddToRedo(clsUndo.ftpPropsOrig, ftpBackProps, clsUndo.Action, clsUndo.ActionType, Nothing, Nothing, Parent, Nothing, "")
                            If Listview.ShowSubFolders Then
                                Listview.RemoveByKey(clsUndo.ftpPropsOrig.FullUri.ToString)
                            End If
                            clsTV.RemoveNodeByKey(clsUndo.OrigPath, False)
                        Catch ex As Exception
                            ' A failed folder rename ends the undo with a message; Finally still
                            ' restores the threading flags, but the Finished status is not set.
                            MsgBox(GetLang("UndoNotPossible", "Rückgängig nicht möglich!", "general"))
                            Return
                        End Try
                    Else
                        ' Nothing was renamed aside, so the backup branches below write the redo
                        ' entry themselves through AddToRedoIfNoOrig.
                        blnNoOrig = True
                    End If
                    If Not clsUndo.ftpPropsBak Is Nothing Then
                        '-------------------- Rename Backup
                        ftpBackProps = clsUndo.ftpPropsBak
                        ' The backup's type is taken from the first line of its directory listing;
                        ' an empty listing throws, and the exception reaches HandleError.
                        Dim dirs() As String = clsFTPWebDav.ListDirectoryDetails(ftpBackProps)
                        Dim bakFileInfo As ExtFileInfo
                        If Not dirs Is Nothing AndAlso dirs.Length > 0 Then
                            bakFileInfo = New ExtFileInfo(dirs(0))
                        Else
                            Throw New ApplicationException("File " & ftpBackProps.FullUri.ToString & "not found")
                        End If
                        If bakFileInfo.FileType = ExtFileInfo.ExtFileType.File Then
                            ' The item stops counting as unsaved once the saved backup becomes the
                            ' original again.
                            If Not clsUndo.SelLVItem Is Nothing AndAlso Listview.colUnsavedItems.Contains(clsUndo.SelLVItem.Name) Then Listview.colUnsavedItems.Remove(clsUndo.SelLVItem.Name)
                            AddToRedoIfNoOrig(blnNoOrig, clsUndo, Parent)
                            ClsGlobal.gStatus = "frmMain.SubUndo2 File.exists BakPath"
                            ClsGlobal.gStatus = " Rename File " & clsUndo.ftpPropsBak.FullUri.ToString & " To " & clsUndo.ftpPropsOrig.FullUri.ToString
                            ' The list item key is set to the original URI before the rename, so
                            ' the refreshed list and later lookups by key find it.
                            If Not clsUndo.SelLVItem Is Nothing AndAlso clsUndo.SelLVItem.Name <> clsUndo.ftpPropsOrig.FullUri.ToString Then clsUndo.SelLVItem.Name = clsUndo.ftpPropsOrig.FullUri.ToString
                            ' Files open on the backup path are closed before it is renamed.
                            RaiseCloseAllOpenFiles(Me, clsUndo.BakPath)

                            clsFTPWebDav.RenameFile(ftpBackProps, clsUndo.ftpPropsOrig)
                            If clsUndo.ActionType = clsUndo.EnumActionType.RenameFolder Then
                                Listview.RemoveByKey(ftpBackProps.FullUri.ToString)
                            End If
                            ' The restored file is inserted and the visible range refreshed, then
                            ' CheckIfLVItemExists repoints the undo entry to the item now shown.
                            Listview.InsertLVItem(clsUndo.ftpPropsOrig, False, True, False, Nothing, Nothing, False, True)
                            Listview.OnScrollFinished(False)
                            CheckIfLVItemExists(clsUndo)
                            If clsUndo.LastImage IsNot Nothing Then
                                SetLVItemToLastImage(clsUndo, Parent)
                            End If

                            If Parent Is Nothing AndAlso Not _frmViewer Is Nothing Then
                                ClsGlobal.gStatus = "frmMain.SubUndo2 Reload Image"
                                _frmViewer.GetImage(clsUndo.OrigPath, Nothing, clsUndo.ftpProps)
                            End If
                        ElseIf Not bakFileInfo Is Nothing Then
                            AddToRedoIfNoOrig(blnNoOrig, clsUndo, Parent)
                            ClsGlobal.gStatus = "frmMain.SubUndo2 Rename directory"
                            ' When the original was missing, AddToRedoIfNoOrig already wrote the
                            ' redo entry, so one is added here only if an original existed; a
                            ' folder rename records backup and original as a pair.
                            If Not blnNoOrig Then
                                If clsUndo.ActionType = clsUndo.EnumActionType.RenameFolder Then
                                    AddToRedo(clsUndo.ftpPropsBak, clsUndo.ftpPropsOrig, clsUndo.Action, clsUndo.ActionType, Nothing, Nothing, Parent, Nothing, clsUndo.OldName)
                                Else

                                    AddToRedo(clsUndo.ftpPropsOrig, Nothing, clsUndo.Action, clsUndo.ActionType, Nothing, Nothing, Parent, Nothing, clsUndo.OldName)
                                End If
                            End If
                            clsFTPWebDav.RenameFile(ftpBackProps, clsUndo.ftpPropsOrig)
                            If Listview.ShowSubFolders Then
                                If clsUndo.ActionType = clsUndo.EnumActionType.RenameFolder Then
                                    Listview.RemoveByKey(ftpBackProps.FullUri.ToString)
                                End If
                                Listview.InsertLVItem(clsUndo.ftpPropsOrig, False, True, False, Nothing, Nothing, True, False)
                                Listview.OnScrollFinished(False)
                            End If
                            ' For a folder rename, the node under the backup name is dropped
                            ' before the original folder is inserted into the tree.
                            If clsUndo.ActionType = clsUndo.EnumActionType.RenameFolder Then
                                clsTV.RemoveNodeByKey(ftpBackProps.FullUri.ToString, False)
                            End If
                            clsTV.InsertFTPDir(clsUndo.ftpPropsOrig)
                        ElseIf clsUndo.ActionType = clsUndo.EnumActionType.RenameFolder Then
                            'Rename Error
                            'Directory info not exists

                            CheckIfLVItemExists(clsUndo)
                            AddToRedo(clsUndo.ftpPropsBak, clsUndo.ftpPropsOrig, clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, Listview.SelImagePath, Parent, Nothing, clsUndo.OldName)
                            If Not clsUndo.SelLVItem Is Nothing AndAlso clsUndo.SelLVItem.Name = clsUndo.BakPath Then
                                If _frmViewer.PicPath = clsUndo.BakPath Then
                                    _frmViewer.SetfrmCaption(clsUndo.OrigPath)
                                End If
                                If Listview.colUnsavedItems.Contains(clsUndo.BakPath) Then
                                    Listview.colUnsavedItems(clsUndo.BakPath).FileName = clsUndo.OrigPath
                                End If
                                clsUndo.SelLVItem.Name = clsUndo.OrigPath
                                clsUndo.SelLVItem.Text = Path.GetFileName(clsUndo.OrigPath)
                            End If
                        End If
                    ElseIf clsUndo.ActionType = clsUndo.EnumActionType.Move Then
                        ' With no backup, a move is reversed by moving the item on the server back
                        ' to OldName, which holds its former URI. This uses the WebDAV client, so
                        ' an FTP scheme stops the undo through HandleError.
                        If clsUndo.ftpPropsOrig.ServerUri.Scheme = Uri.UriSchemeFtp Then
                            Throw New ApplicationException("Move not possible with FTP!")
                        End If
                        ' Builds properties for the former location from OldName with the same
                        ' credentials and flags; for a file, the value in Folder is moved into
                        ' File and Folder is cleared.
                        Dim ftpPropsBak As New FTPProps(New Uri(clsUndo.OldName), "", "", clsUndo.ftpProps.Credentials, clsUndo.ftpProps.Passive, clsUndo.ftpProps.ReadOnly, Nothing)
                        If Not String.IsNullOrEmpty(clsUndo.ftpPropsOrig.File) Then
                            ftpPropsBak.File = ftpPropsBak.Folder
                            ftpPropsBak.Folder = ""
                        End If
                        With clsUndo.ftpPropsOrig
                            Dim uriBasePath = New Uri(.GetDirectory)
                            Dim fullUri = .FullUri
                            ' The WebDAV client gets scheme plus "://" plus host as server, and
                            ' the local path part of the current directory URI as base path, such
                            ' as /a/b/ for a directory URI ending in /a/b/.
                            clsFTPWebDav.WebDavClient.Server = fullUri.Scheme & Uri.SchemeDelimiter & fullUri.Host
                            clsFTPWebDav.WebDavClient.BasePath = uriBasePath.LocalPath
                            clsFTPWebDav.WebDavClient.User = .Credentials.UserName
                            clsFTPWebDav.WebDavClient.Pass = .Credentials.Password
                            clsFTPWebDav.WebDavClient.Move(.GetFile, clsUndo.OldName, Nothing, True)
                        End With
                        ' For redo the roles swap: the former location becomes the original and
                        ' the current URI is stored as OldName, so redo moves the item there
                        ' again.
                        AddToRedo(ftpPropsBak, Nothing, clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, Listview.SelImagePath, Parent, Nothing, clsUndo.ftpPropsOrig.FullUri.ToString)
                        ' Errors while refreshing list and tree are swallowed; the server move and
                        ' the redo entry are already done at this point.
                        Try
                            ftpPropsBak.extFileInfo = FileExistsExt(ftpPropsBak, "")
                            ' An empty File means the moved item is a folder, so it goes back into
                            ' the tree.
                            If String.IsNullOrEmpty(clsUndo.ftpPropsOrig.File) Then
                                clsTV.InsertFTPDir(ftpPropsBak)
                            End If
                            ' The item is listed again only if the list currently shows its former
                            ' directory.
                            If Listview.path = ftpPropsBak.GetDirectory Then
                                Listview.InsertLVItem(ftpPropsBak, False, True, True, Nothing, Nothing, False, False)
                            End If
                            Listview.RemoveByKey(clsUndo.ftpPropsOrig.FullUri.ToString)
                            clsTV.RemoveNodeByKey(clsUndo.ftpPropsOrig.FullUri.ToString, False)
                        Catch
                        End Try
                    End If
                Else
                    ClsGlobal.gStatus = "frmMain.SubUndo2 SetLVItemToLastImage"
                    ' Undoing an Add whose list item lost its name or text creates a fresh item
                    ' keyed by OrigPath; the item then goes into the cache in virtual mode, or
                    ' into Items otherwise, if not already there.
                    If clsUndo.ActionType = clsUndo.EnumActionType.Add Then

                        If String.IsNullOrEmpty(clsUndo.SelLVItem.Name) OrElse String.IsNullOrEmpty(clsUndo.SelLVItem.Text) Then
                            clsUndo.SelLVItem = Listview.Items.Add(clsUndo.OrigPath)
                            clsGrafics.SetLVItemProps(clsUndo.SelLVItem, Nothing, New System.Drawing.Size, 0, clsUndo.SelLVItem.Name, -1, False, False)
                        End If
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
                    ' The current image is stored for redo before LastImage replaces it on the
                    ' item; with no item found, the undo fails through HandleError.
                    If Not clsUndo.SelLVItem Is Nothing Then
                        Dim img = CType(clsUndo.SelLVItem.Tag, LVItemProps).Img
                        AddToRedo(clsUndo.ftpPropsOrig, Nothing, clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, Listview.SelImagePath, Parent, img, clsUndo.OldName)
                        SetLVItemToLastImage(clsUndo, Parent)
                    Else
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
        ClsGlobal.gStatus = "frmMain.SubUndo2 Finished"
    End Sub
    ''' <summary>
    ''' Writes the redo entry when no original existed to rename aside, and does nothing when
    ''' blnNoOrig is False, as the caller has recorded redo already. Folder renames store backup and
    ''' original as a pair, other actions only the original. Local paths are used when ftpProps is
    ''' Nothing, server properties otherwise.
    ''' </summary>
    Private Sub AddToRedoIfNoOrig(ByVal blnNoOrig As Boolean, ByVal clsUndo As clsUndo, ByVal Parent As clsUndo)
        If blnNoOrig Then
            Dim img = If(Not clsUndo.SelLVItem Is Nothing, CType(clsUndo.SelLVItem.Tag, LVItemProps).Img, Nothing)
            If clsUndo.ActionType = clsUndo.EnumActionType.RenameFolder Then
                If clsUndo.ftpProps Is Nothing Then
                    AddToRedo(clsUndo.BakPath, clsUndo.OrigPath, clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, Listview.SelImagePath, Parent, img, clsUndo.OldName)
                Else
                    AddToRedo(clsUndo.ftpPropsBak, clsUndo.ftpPropsOrig, clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, Listview.SelImagePath, Parent, img, clsUndo.OldName)
                End If
            ElseIf clsUndo.ftpProps Is Nothing Then
                AddToRedo(clsUndo.OrigPath, "", clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, Listview.SelImagePath, Parent, img, clsUndo.OldName)

            Else
                AddToRedo(clsUndo.ftpPropsOrig, Nothing, clsUndo.Action, clsUndo.ActionType, clsUndo.SelLVItem, Listview.SelImagePath, Parent, img, clsUndo.OldName)
            End If
        End If
    End Sub
''' <summary>
''' Blocks until _blnIsRenaming is cleared or ms milliseconds pass, pumping messages so the handlers
''' that clear the flag can run. DateTime ticks are 100 ns, so ms * 10000 ticks equals ms
''' milliseconds; the default 5000 gives 50,000,000 ticks. The body runs at least once, and a
''' timeout returns silently without telling the caller.
''' </summary>
Public Sub WaitForRenameReady(Optional ByVal ms As Long = 5000)
        Dim dtStart = Now.Ticks
        Do
            Thread.Sleep(0)
            ClsGlobal.DoEvents(0)
            If Now.Ticks - dtStart > ms * 10000 Then Exit Sub
        Loop While _blnIsRenaming
    End Sub
    ''' <summary>
    ''' Repoints the undo entry to the list item that is actually shown. When the stored item is
    ''' Nothing or no longer listed (cache in virtual mode, Items otherwise), it looks up an item
    ''' keyed by OrigPath, then by OldName. A replacement found this way also replaces the stale
    ''' item in both undo and redo history, so later steps act on the live item. If the stored item
    ''' is still listed or no key matches, the entry stays unchanged.
    ''' </summary>
    Private Sub CheckIfLVItemExists(ByRef clsUndo As clsUndo)
        Dim SelLVItemOrig As ListViewItem
        Dim SelLVItemNew As ListViewItem = clsUndo.SelLVItem
        SelLVItemOrig = Nothing
        If Listview.VirtualMode Then
            If SelLVItemNew Is Nothing OrElse Not Listview.myCache.Contains(SelLVItemNew) Then
                If Listview.myCache.Contains(clsUndo.OrigPath) Then
                    SelLVItemOrig = Listview.myCache(clsUndo.OrigPath)
                ElseIf Listview.myCache.Contains(clsUndo.OldName) Then
                    SelLVItemOrig = Listview.myCache(clsUndo.OldName)
                End If
            End If
        ElseIf SelLVItemNew Is Nothing OrElse Not Listview.Items.Contains(SelLVItemNew) Then
            ' The string indexer returns Nothing for an unknown key, which triggers the fallback
            ' to OldName.
            SelLVItemOrig = Listview.Items.Item(clsUndo.OrigPath)
            If SelLVItemOrig Is Nothing Then
                SelLVItemOrig = Listview.Items.Item(clsUndo.OldName)
            End If
        End If
        If Not SelLVItemNew Is Nothing AndAlso Not SelLVItemOrig Is Nothing Then
            'Ersetzen Original mit dem neuen Selitem in Undo und Redo
            ClsGlobal.ReplaceLVItemInRedo(SelLVItemNew, SelLVItemOrig)
            ClsGlobal.ReplaceLVItemInUndo(SelLVItemNew, SelLVItemOrig)
            clsUndo.SelLVItem = SelLVItemOrig
        ElseIf Not SelLVItemOrig Is Nothing Then
            clsUndo.SelLVItem = SelLVItemOrig
        End If
    End Sub

    ''' <summary>
    ''' Puts the list item back to its pre-edit state: its name comes from OldName, or OrigPath when
    ''' OldName is empty, its text is the file name, and its picture is LastImage, with an empty
    ''' size when there is none. Throws when the entry has no list item.
    ''' </summary>
    Private Sub SetLVItemToLastImage(ByVal clsUndo As clsUndo, ByVal Parent As clsUndo)
        If Not clsUndo.SelLVItem Is Nothing Then
            clsUndo.SelLVItem.Name = If(String.IsNullOrEmpty(clsUndo.OldName), clsUndo.OrigPath, clsUndo.OldName)
            clsUndo.SelLVItem.Text = Path.GetFileName(clsUndo.SelLVItem.Name)
            clsGrafics.SetLVItemProps(clsUndo.SelLVItem, clsUndo.LastImage, If(clsUndo.LastImage Is Nothing, New Size, clsUndo.LastImage.Size), 0, clsUndo.SelLVItem.Name, -1, False, False)
            ' Unsaved tracking follows the image: no image means nothing unsaved; an image adds a
            ' CheckedItem, or marks an item already tracked in cyan.
            If clsUndo.LastImage Is Nothing Then
                If Listview.colUnsavedItems.Contains(clsUndo.SelLVItem.Name) Then Listview.colUnsavedItems.Remove(clsUndo.SelLVItem.Name)
            Else
                If Not Listview.colUnsavedItems.Contains(clsUndo.SelLVItem.Name) Then
                    If Not clsUndo.SelLVItem Is Nothing Then
                        Listview.colUnsavedItems.Add(New CheckedItem(clsUndo.SelLVItem, Nothing, Nothing))
                    End If
                Else
                    If Not clsUndo.SelLVItem Is Nothing Then
                        clsUndo.SelLVItem.BackColor = Color.Cyan
                    End If
                End If
            End If
            ' The viewer gets the item itself only when a key lookup returns this same object,
            ' otherwise Nothing.
            _frmViewer.GetImage(clsUndo.SelLVItem.Name, If(Listview.Items.Item(clsUndo.SelLVItem.Name) Is clsUndo.SelLVItem, clsUndo.SelLVItem, Nothing), Nothing)
            ' Image indexes above 1 are reset to -1 and the item is redrawn with the restored
            ' picture.
            If clsUndo.SelLVItem.ImageIndex > 1 Then
                clsUndo.SelLVItem.ImageIndex = -1
                Listview.DrawLVItem(clsUndo.SelLVItem, False, False)
            End If
        Else
            Throw New ApplicationException("SellvItem is nothing!")
        End If
    End Sub

#End Region

End Class
