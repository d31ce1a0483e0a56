' Replays one redo entry against a remote (FTP or WebDAV) location and records a matching entry
' back on the undo stack through ClsGlobal.AddToUndo, keeping the list view, folder tree and
' viewer in step. Entries with subitems are replayed through SubRedo under one new undo parent.
' Single entries are either file-system operations (the original is moved aside, a backup is
' restored or a WebDAV move is made) or, when ImgCreated is set, in-memory image changes put back
' on the list item. UpdateRedo refreshes every redo menu from the top of ClsGlobal.Redo, and
' mnuDefaultApp_Click opens the selected local file with its associated program.
Option Compare Text
Imports System.Deployment.Application
Imports LibBrabeTro.cls
Imports TWAINWorkingGroup
Imports System.Runtime.InteropServices.Marshal
Imports WIA
Imports Helper
Imports System.ComponentModel
Imports CollectionsGALVAZO
Imports Namespace_Bueld_Multi_Image_Tiff
Imports FreeImageAPI
Imports System.IO
Imports PictureListView
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports LibBrabeTro
Imports prjFTP
Imports clsPPData

Partial Public Class frmMain
    Inherits Form
    Implements IFrmLang

#Region "Undo"

#Region "Redo"

    ''' <summary>
    ''' Replays clsRedo. parent is Nothing for a top-level redo; only then is the viewer reloaded,
    ''' and it is passed on to every AddToUndo call so nested redos group their undo entries under
    ''' it.
    ''' </summary>
    Private Sub SubRedo2FTP(ByRef clsRedo As clsUndo, parent As clsUndo)
        ClsGlobal.gStatus = "frmMain.SubRedo2 Start"
        Dim ftpPrevious As clsFTPWebDav.FTPProps
        ' The current threading setting is saved so the Finally block can put it back even when an
        ' exception occurs.
        Dim MThread As Boolean = Listview.MultiThread
        ' ftpOrig is a copy with File and Folder cleared and its ServerUri pointed at SelPath. It
        ' is used only to check that the selected image still exists before the viewer reloads it.
        Dim ftpOrig As New clsFTPWebDav.FTPProps(clsRedo.ftpProps)
        ftpOrig.File = ""
        ftpOrig.Folder = ""
        If Not String.IsNullOrEmpty(clsRedo.SelPath) Then
            ftpOrig.ServerUri = New Uri(clsRedo.SelPath)
        End If
        Dim fInfoOrig As clsFTPWebDav.ExtFileInfo = Nothing
        Dim blnNoOrigFile As Boolean
        Try
            Listview.MultiThread = False
            ClsGlobal.blnMultiThread = False
            ' For a group entry, AddToUndo creates one new undo entry with no back path, and its
            ' return value becomes the parent for every replayed subitem. Exit Sub skips the
            ' single-item path, but Finally still runs.
            If clsRedo.Subitems IsNot Nothing AndAlso clsRedo.Subitems.Count > 0 Then
                SubRedo(clsRedo.Subitems, ClsGlobal.AddToUndo(clsRedo.ftpPropsOrig, Nothing, clsRedo.Action, clsRedo.ActionType,
                                       Nothing, Nothing, parent, False, Nothing, ""))
                If parent Is Nothing AndAlso _frmViewer IsNot Nothing Then
                    If Not String.IsNullOrEmpty(clsRedo.SelPath) Then
                        If clsFTPWebDav.FileExists(ftpOrig, "") Then
                            _frmViewer.GetImage(clsRedo.SelPath, Nothing, ftpOrig)
                        End If
                    End If
                End If
                Exit Sub
            End If
            ' SelImagePath is set before any AddToUndo call below, because those calls read it.
            Listview.SelImagePath = clsRedo.ftpPropsOrig.FullUri.ToString
            ' When ImgCreated is False, the redo is a file-system operation. ftpPrevious is the
            ' back path derived from the original, and fInfoOrig tells whether the original exists
            ' as a file or a directory.
            If Not clsRedo.ImgCreated Then
                ClsGlobal.gStatus = "frmMain.SubRedo2 ImgCreated = false"
                ftpPrevious = clsFTPWebDav.GetFTPBackPath(clsRedo.ftpPropsOrig)
                fInfoOrig = clsFTPWebDav.FileExistsExt(clsRedo.ftpPropsOrig, "")
                ' The original is an existing file and the action is neither Rename nor Move, so
                ' it is renamed to its back path to make room for the backup that is restored
                ' further down.
                If Not fInfoOrig Is Nothing AndAlso fInfoOrig.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.File AndAlso clsRedo.ActionType <> clsUndo.EnumActionType.Rename AndAlso clsRedo.ActionType <> clsUndo.EnumActionType.Move Then 'Redo Rename successful
                    ClsGlobal.gStatus = "frmMain.SubRedo2 File.exists Origpath"
                    ' is rename Image
                    CheckIfLVItemExists(clsRedo)
                    ' The thumbnail is captured before the item changes so the undo entry can
                    ' restore it. The item's Tag must be an LVItemProps, or CType throws.
                    Dim Img As Image = If(clsRedo.SelLVItem IsNot Nothing, CType(clsRedo.SelLVItem.Tag, LVItemProps).Img, Nothing)
                    '--- restore Rename
                    If clsRedo.ftpPropsBak Is Nothing Then
                        If clsRedo.LastImage Is Nothing Then
                            ClsGlobal.gDelete = True
                        Else
                            SetLVItemToLastImageRedo(clsRedo, parent)
                        End If
                    End If
                    clsFTPWebDav.RenameFile(clsRedo.ftpPropsOrig, ftpPrevious)
                    Listview.RemoveByKey(clsRedo.OrigPath)
                    ClsGlobal.AddToUndo(clsRedo.ftpPropsOrig, ftpPrevious, clsRedo.Action, clsRedo.ActionType,
                                       clsRedo.SelLVItem, Listview.SelImagePath, parent, False, Img, clsRedo.OldName)
                    If parent Is Nothing AndAlso _frmViewer IsNot Nothing Then
                        If Not String.IsNullOrEmpty(clsRedo.SelPath) Then
                            If clsRedo.ftpPropsBak Is Nothing AndAlso clsFTPWebDav.FileExists(ftpOrig, "") Then
                                _frmViewer.GetImage(clsRedo.SelPath, Nothing, ftpOrig)
                            End If
                        End If
                    End If
                ElseIf Not fInfoOrig Is Nothing AndAlso clsRedo.ActionType <> clsUndo.EnumActionType.Rename AndAlso clsRedo.ActionType <> clsUndo.EnumActionType.Move Then 'Redo Rename successful
                    ' The original exists but is not a file, so it is treated as a directory. It
                    ' is moved aside, and its tree node is removed; its list entry is removed only
                    ' when the list shows subfolders.
                    ClsGlobal.gStatus = "frmMain.SubRedo2 directory.exists Origpath"
                    clsFTPWebDav.RenameFile(clsRedo.ftpPropsOrig, ftpPrevious)
                    clsTV.RemoveNodeByKey(clsRedo.OrigPath, False)
                    If Listview.ShowSubFolders Then
                        Listview.RemoveByKey(clsRedo.OrigPath)
                    End If
                    ClsGlobal.AddToUndo(clsRedo.ftpPropsOrig, ftpPrevious, clsRedo.Action, clsRedo.ActionType,
                                               Nothing, Nothing, parent, False, Nothing, "")
                ElseIf Not fInfoOrig Is Nothing AndAlso clsRedo.ActionType = clsUndo.EnumActionType.Move Then
                    ' Plain FTP cannot move. The exception lands in the outer Catch and is
                    ' reported through HandleError.
                    If clsRedo.ftpPropsOrig.ServerUri.Scheme = Uri.UriSchemeFtp Then
                        Throw New ApplicationException("Move not possible with FTP!")
                    Else
                        Dim ftpOriginal As clsFTPWebDav.FTPProps = clsRedo.ftpPropsOrig
                        ' The destination is built from OldName with the source's credentials.
                        ' When the source is a file, the last segment parsed into Folder is moved
                        ' into File.
                        Dim ftpNew As New clsFTPWebDav.FTPProps(New Uri(clsRedo.OldName), "", "", clsRedo.ftpProps.Credentials,
                                    clsRedo.ftpProps.Passive, clsRedo.ftpProps.ReadOnly, Nothing)
                        If Not String.IsNullOrEmpty(ftpOriginal.File) Then
                            ftpNew.File = ftpNew.Folder
                            ftpNew.Folder = ""
                        End If
                        Dim uriDir As New Uri(ftpOriginal.GetDirectory)
                        clsFTPWebDav.WebDavClient.Server = ftpOriginal.FullUri.Scheme & Uri.SchemeDelimiter & ftpOriginal.FullUri.Host
                        clsFTPWebDav.WebDavClient.BasePath = uriDir.LocalPath
                        clsFTPWebDav.WebDavClient.User = ftpOriginal.Credentials.UserName
                        clsFTPWebDav.WebDavClient.Pass = ftpOriginal.Credentials.Password
                        clsFTPWebDav.WebDavClient.Move(ftpOriginal.GetFile, clsRedo.OldName, Nothing, True)
                        ' The undo entry holds the new location and, in its last argument, the
                        ' original URI, so undoing moves the item back.
                        ClsGlobal.AddToUndo(ftpNew, Nothing, clsRedo.Action, clsRedo.ActionType,
                                           clsRedo.SelLVItem, Listview.SelImagePath, parent, False, Nothing, ftpOriginal.FullUri.ToString)
                        ' The move has already happened here, so failures while refreshing the
                        ' tree and list are caught and ignored.
                        Try
                            ftpNew.extFileInfo = clsFTPWebDav.FileExistsExt(ftpNew, "")
                            If String.IsNullOrEmpty(ftpOriginal.File) Then
                                clsTV.InsertFTPDir(ftpNew)
                            End If
                            ' A list item is inserted only when the list currently shows the
                            ' destination directory.
                            If Listview.path = ftpNew.GetDirectory Then
                                Listview.InsertLVItem(ftpNew, False, True, True, Nothing, Nothing, False, False)
                            End If
                            Listview.RemoveByKey(ftpOriginal.FullUri.ToString)
                            clsTV.RemoveNodeByKey(ftpOriginal.FullUri.ToString, False)
                        Catch
                        End Try
                    End If
                Else
                    ' This flag is also set for a Rename whose original exists, because the
                    ' branches above skip Rename. In each case it means no undo entry has been
                    ' recorded yet.
                    blnNoOrigFile = True
                End If
                If clsRedo.ftpPropsBak Is Nothing Then
                Else
                    ' A backup exists, so it is renamed back onto the original path, either as a
                    ' file or as a directory.
                    Dim fInfoBak As clsFTPWebDav.ExtFileInfo = clsFTPWebDav.FileExistsExt(clsRedo.ftpPropsBak, "")
                    If Not fInfoBak Is Nothing AndAlso fInfoBak.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.File Then
                        ClsGlobal.gStatus = "frmMain.SubRedo2 File.exists BakPath"
                        ftpPrevious = clsRedo.ftpPropsBak
                        ' Records the undo entry only if none of the branches above did.
                        AddToUndoIfNoOrig(blnNoOrigFile, clsRedo, parent)
                        If clsRedo.SelLVItem IsNot Nothing Then
                            ' The restored file on disk replaces any unsaved in-memory edit, so
                            ' the item leaves the unsaved collection and takes the original path
                            ' as its key.
                            If Listview.colUnsavedItems.Contains(clsRedo.SelLVItem.Name) Then
                                Listview.colUnsavedItems.Remove(clsRedo.SelLVItem.Name)
                            End If
                            If clsRedo.SelLVItem.Name <> clsRedo.OrigPath Then
                                clsRedo.SelLVItem.Name = clsRedo.OrigPath
                            End If
                        End If
                        ClsGlobal.gStatus = " Rename File " & clsRedo.BakPath & " To " & clsRedo.OrigPath
                        ' Other open handles on the backup are closed before it is renamed.
                        ClsGlobal.RaiseCloseAllOpenFiles(Me, clsRedo.BakPath)

                        clsFTPWebDav.RenameFile(clsRedo.ftpPropsBak, clsRedo.ftpPropsOrig)
                        If clsRedo.ActionType = clsUndo.EnumActionType.Rename Then
                            Listview.RemoveByKey(clsRedo.ftpPropsBak.FullUri.ToString)
                        End If
                        ' The restored file is inserted and CheckIfLVItemExists runs again so
                        ' SelLVItem refers to an item that is in the list.
                        Listview.InsertLVItem(clsRedo.ftpPropsOrig, False, True, False, Nothing, Nothing, False, False)
                        Listview.OnScrollFinished(False)
                        CheckIfLVItemExists(clsRedo)
                        If clsRedo.LastImage IsNot Nothing Then
                            SetLVItemToLastImage(clsRedo, parent)
                        End If
                        If parent Is Nothing AndAlso _frmViewer IsNot Nothing Then
                            ClsGlobal.gStatus = "frmMain.SubRedo2 Reload Image"
                            _frmViewer.GetImage(clsRedo.OrigPath, Nothing, clsRedo.ftpPropsOrig)
                        End If
                    ElseIf Not fInfoBak Is Nothing Then
                        ClsGlobal.gStatus = "frmMain.SubRedo2 Rename directory"
                        AddToUndoIfNoOrig(blnNoOrigFile, clsRedo, parent)
                        clsFTPWebDav.RenameFile(clsRedo.ftpPropsBak, clsRedo.ftpPropsOrig)
                        If clsRedo.ActionType = clsUndo.EnumActionType.Rename Then
                            clsTV.RemoveNodeByKey(clsRedo.ftpPropsBak.FullUri.ToString, False)
                        End If
                        clsTV.InsertFTPDir(clsRedo.ftpPropsOrig)
                        If Listview.ShowSubFolders Then
                            If clsRedo.ActionType = clsUndo.EnumActionType.Rename Then
                                Listview.RemoveByKey(clsRedo.ftpPropsBak.FullUri.ToString)
                            End If
                            Listview.InsertLVItem(clsRedo.ftpPropsOrig, False, True, False, Nothing, Nothing, False, False)
                            Listview.OnScrollFinished(False)
                        End If
                    Else
                        ' The backup is gone but the action is a Rename. The undo entry is
                        ' recorded from backup to original, and the existing item, viewer caption
                        ' and unsaved entry are renamed in place instead of being reloaded.
                        If clsRedo.ActionType = clsUndo.EnumActionType.Rename Then
                            CheckIfLVItemExists(clsRedo)
                            ClsGlobal.AddToUndo(clsRedo.ftpPropsBak, clsRedo.ftpPropsOrig, clsRedo.Action, clsRedo.ActionType,
                                               clsRedo.SelLVItem, Listview.SelImagePath, parent, False,
                                               Nothing, clsRedo.OldName)
                            If clsRedo.SelLVItem IsNot Nothing AndAlso clsRedo.SelLVItem.Name = clsRedo.BakPath Then
                                If _frmViewer IsNot Nothing AndAlso _frmViewer.PicPath = clsRedo.BakPath Then
                                    _frmViewer.SetfrmCaption(clsRedo.OrigPath)
                                End If
                                If Listview.colUnsavedItems.Contains(clsRedo.BakPath) Then
                                    Listview.colUnsavedItems(clsRedo.BakPath).FileName = clsRedo.OrigPath
                                End If
                                clsRedo.SelLVItem.Name = clsRedo.OrigPath
                                clsRedo.SelLVItem.Text = Path.GetFileName(clsRedo.ftpPropsOrig.GetFile)
                            End If
                        End If
                    End If
                End If
            Else
                ' ImgCreated is True, so the change was made to an image in memory and is replayed
                ' on the list item rather than on the server.
                ClsGlobal.gStatus = "frmMain.SubRedo2 SetLVItemToLastImage"
                If clsRedo.ActionType = clsUndo.EnumActionType.NewFile Then
                    ' Redoing a new file deletes its list item. Assigning the viewer's Index to
                    ' itself re-runs that property's setter.
                    Listview.DeleteLVItemAndAddToUndo(clsRedo.SelLVItem, parent)
                    If _frmViewer IsNot Nothing Then _frmViewer.Index = _frmViewer.Index
                Else
                    CheckIfLVItemExists(clsRedo)
                    If clsRedo.SelLVItem IsNot Nothing Then
                        Dim Img As Image = CType(clsRedo.SelLVItem.Tag, LVItemProps).Img
                        ClsGlobal.AddToUndo(clsRedo.ftpPropsOrig, Nothing, clsRedo.Action, clsRedo.ActionType,
                                          clsRedo.SelLVItem, Listview.SelImagePath, parent, False, Img, clsRedo.OldName)
                        SetLVItemToLastImageRedo(clsRedo, parent)
                    Else
                        ' The exception is caught below and reported, so the redo simply stops.
                        Throw New ApplicationException("SelLVItem " & clsRedo.OrigPath & " not Found!")
                    End If
                End If
            End If
        Catch mexc As Exception
            clsErrorHandling.HandleError(mexc, "frmMain.SubRedo2")
        Finally
            Listview.MultiThread = MThread
            ClsGlobal.blnMultiThread = MThread
        End Try
        ClsGlobal.gStatus = "frmMain.SubRedo2 Finished"
    End Sub

    ''' <summary>
    ''' Records the undo entry that SubRedo2FTP skipped. It does nothing unless blnNoOrig is True. A
    ''' Rename records backup and original paths; any other action records the original alone. Local
    ''' string paths are used when ftpProps is Nothing, otherwise the FTPProps overload. The list
    ''' item comes from Listview.SelLVItem, not from the entry.
    ''' </summary>
    Private Sub AddToUndoIfNoOrig(blnNoOrig As Boolean, clsRedo As clsUndo, Parent As clsUndo)
        If blnNoOrig Then
            Dim Img As Image = If(clsRedo.SelLVItem IsNot Nothing, CType(clsRedo.SelLVItem.Tag, LVItemProps).Img, Nothing)
            If clsRedo.ActionType = clsUndo.EnumActionType.Rename Then
                If clsRedo.ftpProps Is Nothing Then
                    ClsGlobal.AddToUndo(clsRedo.BakPath, clsRedo.OrigPath, clsRedo.Action, clsRedo.ActionType,
                                        Listview.SelLVItem, Listview.SelImagePath, Parent, False, Img, clsRedo.OldName)
                Else
                    ClsGlobal.AddToUndo(clsRedo.ftpPropsBak, clsRedo.ftpPropsOrig, clsRedo.Action, clsRedo.ActionType,
                                        Listview.SelLVItem, Listview.SelImagePath, Parent, False, Img, clsRedo.OldName)
                End If
            Else
                If clsRedo.ftpProps Is Nothing Then
                    ClsGlobal.AddToUndo(clsRedo.OrigPath, "", clsRedo.Action, clsRedo.ActionType,
                                        Listview.SelLVItem, Listview.SelImagePath, Parent, False, Img, clsRedo.OldName)
                Else
                    ClsGlobal.AddToUndo(clsRedo.ftpPropsOrig, Nothing, clsRedo.Action, clsRedo.ActionType,
                                        Listview.SelLVItem, Listview.SelImagePath, Parent, False, Img, clsRedo.OldName)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Puts LastImage back on the entry's list item (size 0,0 when there is none), renames the item
    ''' to OrigPath, marks it unsaved and reloads the viewer. SelLVItem and _frmViewer are
    ''' dereferenced without checks, so both must be set.
    ''' </summary>
    Private Sub SetLVItemToLastImageRedo(clsRedo As clsUndo, Parent As clsUndo)
        clsGrafics.SetLVItemProps(clsRedo.SelLVItem, clsRedo.LastImage, If(clsRedo.LastImage Is Nothing, New Size(0, 0),
                             clsRedo.LastImage.Size), 0, clsRedo.OrigPath, -1, False, False)
        clsRedo.SelLVItem.Name = clsRedo.OrigPath
        clsRedo.SelLVItem.Text = System.IO.Path.GetFileName(clsRedo.OrigPath)
        If clsRedo.LastImage IsNot Nothing Then
            If Not Listview.colUnsavedItems.Contains(clsRedo.OrigPath) Then
                Listview.colUnsavedItems.Add(New clsCol.CheckedItem(clsRedo.SelLVItem, Nothing, Nothing))
            End If
        Else
            If Not Listview.colUnsavedItems.Contains(clsRedo.OrigPath) AndAlso clsRedo.SelLVItem IsNot Nothing Then
                Listview.colUnsavedItems.Add(New clsCol.CheckedItem(clsRedo.SelLVItem, Nothing, Nothing))
            End If
        End If
        ' The list item is handed to the viewer only when the lookup by OrigPath returns that same
        ' instance.
        _frmViewer.GetImage(clsRedo.OrigPath, If(Listview.Items(clsRedo.OrigPath) Is clsRedo.SelLVItem, clsRedo.SelLVItem, Nothing), Nothing)
        ' An item showing an image index above 1 is reset to -1 and its picture is fetched again.
        If clsRedo.SelLVItem.ImageIndex > 1 Then
            clsRedo.SelLVItem.ImageIndex = -1
            Listview.GetPicsForLVItem(clsRedo.SelLVItem, False)
        End If
    End Sub

    ''' <summary>
    ''' May be called from worker threads, so it re-invokes itself on the UI thread before touching
    ''' any menu.
    ''' </summary>
    Friend Sub UpdateRedo(sender As Object, e As EventArgs)
        If Me.InvokeRequired Then
            Dim d As New UpdateUndoCallBack(AddressOf UpdateRedo)
            Me.Invoke(d, New Object() {sender,
                                       e})
        Else
            ' An empty redo stack disables the main, list, tree and viewer redo menus together.
            If ClsGlobal.Redo.Count <= 0 Then
                RedoToolStripMenuItem.Enabled = False
                Listview.cmnuRedo.Enabled = False
                clsTV.cmnuRedo.Enabled = False
                If _frmViewer IsNot Nothing Then
                    _frmViewer.RedoToolStripMenuItem.Enabled = False
                End If
            Else
                If _frmViewer IsNot Nothing Then
                    _frmViewer.RedoToolStripMenuItem.Enabled = True
                End If
                RedoToolStripMenuItem.Text = ClsGlobal.GetLang("Redo", "Wiederholen", "general") & " " & ClsGlobal.Redo(ClsGlobal.Redo.Count - 1).Action & " " & ClsGlobal.Redo(ClsGlobal.Redo.Count - 1).OrigPath & " " & If(ClsGlobal.Redo(ClsGlobal.Redo.Count -
    1).Subitems Is Nothing OrElse ClsGlobal.Redo(ClsGlobal.Redo.Count - 1).Subitems.Count <=
    0, "", " " & ClsGlobal.Redo(ClsGlobal.Redo.Count - 1).Subitems.Count & " " & ClsGlobal.GetLang("items", "Objekte", Me))
                If _frmViewer IsNot Nothing Then
                    _frmViewer.RedoToolStripMenuItem.Text = RedoToolStripMenuItem.Text
                End If
                Listview.cmnuRedo.Text = RedoToolStripMenuItem.Text
                clsTV.cmnuRedo.Text = RedoToolStripMenuItem.Text
                Listview.cmnuRedo.Enabled = True
                clsTV.cmnuRedo.Enabled = True
                RedoToolStripMenuItem.Enabled = True
                If _frmViewer IsNot Nothing Then
                    _frmViewer.RedoToolStripMenuItem.Enabled = True
                End If
            End If
        End If
    End Sub

#End Region

#End Region

#Region "File"

    ''' <summary>
    ''' Runs only after a left click with an item selected. A file that exists locally is opened by
    ''' the shell with its associated program; otherwise the user is asked to save the image first.
    ''' </summary>
    Friend Sub mnuDefaultApp_Click(sender As System.Object, e As System.EventArgs) Handles mnuDefaultApp.Click
        If _lastMouseEvent IsNot Nothing AndAlso _lastMouseEvent.Button = MouseButtons.Left AndAlso Listview.SelLVItem IsNot Nothing Then
            Me.Cursor = Cursors.WaitCursor
            If IO.File.Exists(Listview.SelLVItem.Name) Then
                Dim myproc As Process = Process.Start(Listview.SelLVItem.Name)
            Else
                MessageBox.Show(ClsGlobal.GetLang("PleaseSaveFileBefore", "Bitte speichern Sie erst das Bild!", Me), "Please save",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Me.Cursor = Cursors.Default
        End If
    End Sub
#End Region

End Class
