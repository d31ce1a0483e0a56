' Keeps the main window's menus and toolbar in step with what is selected, and handles the View
' menu, the folder-history list and multi-file deletes. enableMenus is the central routine: it
' classifies the selected list items as RAW files, pictures, folders, data items or FTP items,
' then calls DisableMenus, EnableMenusForPicture and EnableCutCopy in that order, so later calls
' override earlier ones. Many steps write ClsGlobal.gStatus, so the last step reached is recorded.
' Option Compare Text makes every = and <> on strings here case-insensitive, including the path
' comparisons in AddFolder, OpenToolStripMenuItem_Click and AddPathToFolders.
Option Compare Text
Option Explicit On
Option Strict On
Imports System.IO
Imports LibBrabeTro
Imports clsPPData
Imports prjFTP

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Menu"

#Region "File"

#Region "New Folder"
    ''' <summary>
    ''' Deleting several files at once builds one grouping undo entry, and each DeleteDirOrFile call
    ''' adds its own item to it. A single file passes Nothing, so no grouping entry exists.
    ''' DeleteSuccessful is set to True whatever happened to each file.
    ''' </summary>
    Private Sub Listview_DeleteFiles(ByVal sender As Object, ByRef e As DeleteFilesEventArgs) Handles Listview.DeleteFiles
        Dim undoAction As clsUndo = Nothing

        If e.fdl.Length > 1 Then
            undoAction = ClsGlobal.AddToUndo("", "", ClsGlobal.GetLang("Delete", "Löschen", "general"), clsUndo.EnumActionType.Delete,
                CType(Listview, PictureListView.ucPictureListview).SelLVItem, Listview.SelImagePath, Nothing, True, Nothing, "")
        End If

        For Each Filename As String In e.fdl
            Me.DeleteDirOrFile(Filename, undoAction)
        Next

        ' The grouping entry is passed to AddToUndo again only if at least one deletion added a
        ' subitem, so an empty group never reaches the undo list.
        If undoAction IsNot Nothing Then
            If undoAction.Subitems.Count > 0 Then
                ClsGlobal.AddToUndo(undoAction, Nothing)
            End If
        End If
        e.DeleteSuccessful = True
    End Sub

#End Region

#End Region

#Region "Files"

    Private Sub enableMenus()
        ClsGlobal.gStatus = "frmMain.enableMenus Start"
        ' Both guards leave the menus exactly as they were. The same applies while the list is
        ' initializing or sorting.
        If _blnDontCallEnableMenus Then Exit Sub
        Dim blnIsData As Boolean = False
        Dim blnIsFolder As Boolean = False
        Dim blnIsPicture As Boolean = False
        Dim blnIsRaw As Boolean = False
        Dim blnFTP As Boolean = False
        If _blnInitializing Then Exit Sub
        If Listview.isSorting Then Exit Sub
        ' Send is switched on before any checks. Only an FTP selection turns it off again further
        ' down.
        mnuSend.Enabled = True
        Try
            If Listview.VirtualMode Then
                ClsGlobal.gStatus = "frmMain.enableMenus Virtual Mode"
                mnuCheckSelected.Enabled = False
                ' In virtual mode the selection comes from ColSelected. An item counts only while
                ' it is still in myCache and still selected.
                If Listview.ColSelected.Count > 0 Then
                    _tvIsSelected = False
                    ClsGlobal.gStatus = "frmMain.enableMenus CheckForPictures and RAW-Pictures"
                    For Each li As ListViewItem In Listview.ColSelected
                        Dim props As LVItemProps = CType(li.Tag, LVItemProps)
                        If Listview.myCache.Contains(li) AndAlso li.Selected Then
                            If TypeOf (li) Is clsPictureDataListview.DataLVItem Then
                                blnIsData = True
                            ElseIf TypeOf (li) Is clsPictureFTPListview.FTPLVItem Then
                                blnFTP = True
                            End If
                            ' A file with ImageIndex 0 is neither RAW nor picture. An item that is
                            ' no file and no folder still counts as a picture when it carries an
                            ' in-memory image in props.Img.
                            If props.isFolder = False AndAlso (props.isFile OrElse System.IO.File.Exists(li.Name)) Then
                                If li.ImageIndex > 0 Then
                                    If System.IO.Path.GetExtension(li.Name).ToLower() = _RawExt Then
                                        blnIsRaw = True
                                    ElseIf Path.GetExtension(li.Name).Length > 0 AndAlso ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf((Path.GetExtension(li.Name) & ".").ToLower()) <> -1 Then
                                        blnIsPicture = True
                                    End If
                                End If
                            ElseIf props.isFolder OrElse ClsGlobal.DirectoryExists(li.Name) Then
                                blnIsFolder = True
                            ElseIf props.Img IsNot Nothing Then
                                blnIsPicture = True
                            End If
                            ' Once both a RAW file and a picture have been seen, the choice
                            ' between the RAW and picture branches below can no longer change.
                            If blnIsRaw AndAlso blnIsPicture Then Exit For
                        End If
                    Next
                    ' RAW wins over pictures. A mixed selection of one RAW and one JPG goes to
                    ' DisableMenus with enableOpenWith True, which also leaves Cut, Copy, Delete
                    ' and Convert RAW enabled.
                    If blnIsRaw Then
                        ClsGlobal.gStatus = "frmMain.enableMenus RAW found"
                        DisableMenus(enableOpenWith:=True)
                    ElseIf blnIsPicture Then
                        ClsGlobal.gStatus = "frmMain.enableMenus Pictures found"
                        EnableMenusForPicture()
                    Else
                        ClsGlobal.gStatus = "frmMain.enableMenus nothing found!"
                        DisableMenus(enableSelectAll:=True, enableOpenWith:=False)
                    End If
                    ' DisableMenus has just disabled Send Selection, so it is re-enabled here for
                    ' any selection. Resize is only enabled for images.
                    If blnIsRaw OrElse blnIsPicture Then
                        mnuResize.Enabled = True
                        mnuSendSelection.Enabled = True
                    Else
                        mnuResize.Enabled = False
                        mnuSendSelection.Enabled = True
                    End If
                    ' EnableCutCopy runs after DisableMenus so that its enabled states override
                    ' the disabled ones.
                    If blnIsRaw OrElse blnIsPicture OrElse blnIsFolder Then EnableCutCopy()
                    ' In virtual mode, printing follows the selection. It is allowed only for pure
                    ' picture selections, and the viewer's print preview is switched in step.
                    If blnIsRaw = False AndAlso blnIsPicture Then
                        PrintPreviewToolStripMenuItem.Enabled = True
                        PrintToolStripMenuItem.Enabled = True
                        _frmViewer.mnuPrintPreview.Enabled = True
                    Else
                        PrintPreviewToolStripMenuItem.Enabled = False
                        PrintToolStripMenuItem.Enabled = False
                        _frmViewer.mnuPrintPreview.Enabled = False
                    End If
                ElseIf _tvIsSelected AndAlso clsTV.SelectedNode IsNot Nothing Then
                    DisableMenus(enableSelectAll:=False, enableOpenWith:=False)
                    EnableCutCopy()
                    blnIsFolder = True
                Else
                    DisableMenus(enableSelectAll:=True, enableOpenWith:=False)
                End If
                ' Checked items are read from ColChecked in virtual mode. The checked-items menus
                ' are set independently of the selection.
                If Listview.ColChecked.Count > 0 Then
                    mnuSendChecked.Enabled = True
                    mnuSelectChecked.Enabled = True
                Else
                    mnuSelectChecked.Enabled = False
                    mnuSendChecked.Enabled = False
                End If
            Else

                ClsGlobal.gStatus = "frmMain.enableMenus NOrmal Mode Items selected" & Listview.SelectedItems.Count
                If Listview.SelectedItems.Count > 0 Then
                    _tvIsSelected = False
                    blnIsPicture = False
                    blnIsRaw = False
                    mnuCheckSelected.Enabled = True
                    ClsGlobal.gStatus = "frmMain.enableMenus Search for Raw And Picture"
                    For Each li As ListViewItem In Listview.SelectedItems
                        Dim props As LVItemProps = CType(li.Tag, LVItemProps)
                        If TypeOf (li) Is clsPictureDataListview.DataLVItem Then
                            blnIsData = True
                        ElseIf TypeOf (li) Is clsPictureFTPListview.FTPLVItem Then
                            blnFTP = True
                        End If
                        ClsGlobal.gStatus = "frmMain.enableMenus FileExists: " & li.Name
                        If props.isFolder = False AndAlso (props.isFile OrElse System.IO.File.Exists(li.Name)) Then
                            If li.ImageIndex > 0 Then
                                If System.IO.Path.GetExtension(li.Name).ToLower() = _RawExt Then
                                    blnIsRaw = True
                                ElseIf Path.GetExtension(li.Name).Length > 0 AndAlso ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf((Path.GetExtension(li.Name) & ".").ToLower()) <> -1 Then
                                    blnIsPicture = True
                                End If
                            End If
                        ElseIf props.isFolder OrElse ClsGlobal.DirectoryExists(li.Name) Then
                            blnIsFolder = True
                        ElseIf props.Img IsNot Nothing Then
                            blnIsPicture = True
                        End If
                        If blnIsRaw And blnIsPicture Then Exit For
                    Next

                    If blnIsRaw Then
                        ClsGlobal.gStatus = "frmMain.enableMenus Found Raw"
                        DisableMenus(enableSelectAll:=True, enableOpenWith:=True)
                    ElseIf blnIsPicture Then
                        ClsGlobal.gStatus = "frmMain.enableMenus Found Picture"
                        EnableMenusForPicture()
                    Else
                        DisableMenus(enableSelectAll:=True, enableOpenWith:=False)
                    End If
                    ClsGlobal.gStatus = "frmMain.enableMenus Resize/Send"
                    If blnIsRaw OrElse blnIsPicture Then
                        mnuResize.Enabled = True
                        mnuSendSelection.Enabled = True
                    Else

                        mnuResize.Enabled = False
                        mnuSendSelection.Enabled = True
                    End If

                    If blnIsRaw OrElse blnIsPicture OrElse blnIsFolder Then
                        EnableCutCopy()
                    End If
                Else
                    ClsGlobal.gStatus = "frmMain.enableMenus 0 items selected"
                    mnuCheckSelected.Enabled = False
                    ClsGlobal.gStatus = "frmMain.enableMenus clsTV selected"
                    If _tvIsSelected AndAlso clsTV.SelectedNode IsNot Nothing Then
                        DisableMenus(enableSelectAll:=False, enableOpenWith:=False)
                        EnableCutCopy()
                        blnIsFolder = True
                    Else
                        DisableMenus(enableSelectAll:=True, enableOpenWith:=False)
                    End If
                End If
                ClsGlobal.gStatus = "frmMain.enableMenus Checked Items"
                ' In normal mode, printing follows the checked items rather than the selection. It
                ' overrides what DisableMenus or EnableMenusForPicture set, but only when the list
                ' shows check boxes.
                If Listview.CheckBoxes AndAlso Listview.CheckedItems IsNot Nothing Then
                    If Listview.CheckedItems.Count > 0 Then
                        ClsGlobal.gStatus = "frmMain.enableMenus Checked Items2"
                        mnuSelectChecked.Enabled = True
                        mnuSendChecked.Enabled = True
                        PrintPreviewToolStripMenuItem.Enabled = True
                        PrintToolStripMenuItem.Enabled = True
                        _frmViewer.mnuPrintPreview.Enabled = True
                    Else
                        mnuSelectChecked.Enabled = False
                        mnuSendChecked.Enabled = False
                        PrintPreviewToolStripMenuItem.Enabled = False
                        PrintToolStripMenuItem.Enabled = False
                        _frmViewer.mnuPrintPreview.Enabled = False
                    End If
                End If
            End If
            ' Data items or a category view cannot take New or Cut. Paste depends only on what the
            ' clipboard holds.
            If blnIsData OrElse Listview.Category IsNot Nothing Then
                ClsGlobal.gStatus = "frmMain.enableMenusData NewToolStripMenuItem"
                NewToolStripMenuItem.Enabled = False
                cmnuNewT.Enabled = False
                CutToolStripMenuItem.Enabled = False
                ClsGlobal.gStatus = "frmMain.enableMenus Paste Data"
                Try
                    ' Clipboard access can throw. The exception is logged and Paste keeps its
                    ' previous state.
                    If ClipboardHasPasteData() Then
                        PasteToolStripMenuItem.Enabled = True
                    Else
                        PasteToolStripMenuItem.Enabled = False
                    End If
                Catch ex As Exception
                    ClsGlobal.gLog.WriteException(ex, Diagnostics.TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
                End Try
            Else
                ' FTP items cannot be resized or sent. New and Paste keep the states set earlier.
                If blnFTP Then
                    mnuResize.Enabled = False
                    mnuSend.Enabled = False
                Else
                    ClsGlobal.gStatus = "frmMain.enableMenus New"
                    Try
                        NewToolStripMenuItem.Enabled = True
                        cmnuNewT.Enabled = True
                        ClsGlobal.gStatus = "frmMain.enableMenus Paste File or Image"
                        If ClipboardHasPasteData() Then
                            PasteToolStripMenuItem.Enabled = True
                        Else
                            PasteToolStripMenuItem.Enabled = False
                        End If
                    Catch ex As Exception
                        ClsGlobal.gLog.WriteException(ex, Diagnostics.TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
                    End Try
                End If
            End If
            ' A folder in the selection, or a selected tree node, enables Resize last, overriding
            ' the FTP and non-picture cases above.
            If blnIsFolder Then mnuResize.Enabled = True
        Catch ex As Exception
            ClsGlobal.gStatus = "frmMain.enableMenus Error: " & clsErrorHandling.MakeErrText(ex, "", False)
            ClsGlobal.gLog.WriteException(ex, Diagnostics.TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
        End Try
        ClsGlobal.gStatus = "frmMain.enableMenus Finished"
    End Sub

    ''' <summary>
    ''' Enables Cut, Copy, Delete and Rename together. Callers run it after DisableMenus to
    ''' re-enable them for files and folders.
    ''' </summary>
    Private Sub EnableCutCopy()
        ClsGlobal.gStatus = "frmMain.enableCutCopy Start"

        CutToolStripMenuItem.Enabled = True
        CopyToolStripMenuItem.Enabled = True
        mnuDelete.Enabled = True
        mnuRename.Enabled = True
    End Sub

    ''' <summary>
    ''' Enables the picture operations and prepares the pictures-per-print submenu for the focused
    ''' item. In normal mode it leaves Print alone, so enableMenus can set it from the checked
    ''' items.
    ''' </summary>
    Private Sub EnableMenusForPicture()
        ClsGlobal.gStatus = "frmMain.EnableMenusForPicture Start"

        mnuRotateLeft.Enabled = True
        mnuRotateRight.Enabled = True
        mnuOpenWith.Enabled = True
        SelectAllToolStripMenuItem.Enabled = True
        mnuProperties.Enabled = True
        mnuAutoRotate.Enabled = True
        If Listview.SelLVItem IsNot Nothing Then
            ' The submenu shows a count only for a focused item that is checked, or selected in
            ' virtual mode. Otherwise every entry is unchecked but the menu stays usable.
            If Listview.SelLVItem.Checked OrElse (Listview.VirtualMode AndAlso Listview.SelLVItem.Selected) Then
                Dim Count As Integer = CType(Listview.SelLVItem.Tag, LVItemProps).Number
                ' A stored Number of 0 means one print. For example, Number 0 checks
                ' DropDownItems(1) and Number 3 checks DropDownItems(3), so index 0 is never
                ' checked here.
                If Count = 0 Then Count = 1
                mnuPicturesPerPrint.Enabled = True
                UncheckmnuPicturePerPrint()
                CType(mnuPicturesPerPrint.DropDownItems.Item(Count), ToolStripMenuItem).Checked = True
            Else
                UncheckmnuPicturePerPrint()
                mnuPicturesPerPrint.Enabled = True
            End If
        Else
            UncheckmnuPicturePerPrint()
            mnuPicturesPerPrint.Enabled = True
        End If
        If Listview.VirtualMode Then
            PrintToolStripMenuItem.Enabled = True
            PrintPreviewToolStripMenuItem.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Resets the selection-dependent menus to disabled. enableOpenWith also controls Cut, Copy,
    ''' Delete and Convert RAW, so the RAW branch keeps those available.
    ''' </summary>
    Private Sub DisableMenus(Optional ByVal enableSelectAll As Boolean = True, Optional ByVal enableOpenWith As Boolean = False)
        'Menu-Items disablen
        ClsGlobal.gStatus = "frmMain.Disable Menus Start"
        ' Once gShutdown is set, no menu is touched.
        If ClsGlobal.gShutdown Then Exit Sub

        mnuRotateLeft.Enabled = False
        mnuRotateRight.Enabled = False
        mnuOpenWith.Enabled = enableOpenWith
        SelectAllToolStripMenuItem.Enabled = enableSelectAll
        CutToolStripMenuItem.Enabled = enableOpenWith
        CopyToolStripMenuItem.Enabled = enableOpenWith
        mnuDelete.Enabled = enableOpenWith
        mnuConvertRaw.Enabled = enableOpenWith
        mnuProperties.Enabled = False
        mnuAutoRotate.Enabled = False
        mnuPicturesPerPrint.Enabled = False
        mnuRename.Enabled = False
        mnuCheckSelected.Enabled = False
        mnuSelectChecked.Enabled = False
        mnuSendChecked.Enabled = False
        mnuSendSelection.Enabled = False
        mnuResize.Enabled = False
        ClsGlobal.gStatus = "frmMain.Disable Menus Disable/enable Print"
        ' In virtual mode Print is always disabled here. For a RAW selection in normal mode, Print
        ' is enabled only if items are checked; two checked items enable it and none disables it.
        ' In every other normal-mode case it is enabled, and enableMenus may adjust it afterwards.
        If Listview.VirtualMode OrElse enableOpenWith Then
            If Listview.VirtualMode = False AndAlso Listview.CheckedItems.Count > 0 Then
                PrintToolStripMenuItem.Enabled = True
                PrintPreviewToolStripMenuItem.Enabled = True
            Else
                PrintToolStripMenuItem.Enabled = False
                PrintPreviewToolStripMenuItem.Enabled = False
            End If
        Else
            PrintToolStripMenuItem.Enabled = True
            PrintPreviewToolStripMenuItem.Enabled = True
        End If
        ClsGlobal.gStatus = "frmMain.Disable Menus Finished"
    End Sub

#End Region

#Region "View"

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub ToolBarToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolBarToolStripMenuItem.Click
        ' Inverts the current check mark, so the menu item and the toolbar visibility stay the
        ' same value.
        SetToolbarVisible(Not ToolBarToolStripMenuItem.Checked)
    End Sub

    Private Sub SetToolbarVisible(ByVal value As Boolean)
        ToolBarToolStripMenuItem.Checked = value
        ToolStrip.Visible = value
    End Sub

    Private Sub StatusBarToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles StatusBarToolStripMenuItem.Click
        SetStatusBarVisible(Not StatusBarToolStripMenuItem.Checked)
    End Sub

    Private Sub SetStatusBarVisible(ByVal Value As Boolean)
        StatusBarToolStripMenuItem.Checked = Value
        ' Visibility is read back from the check mark, so both always agree.
        StatusStrip.Visible = StatusBarToolStripMenuItem.Checked
    End Sub

    Private Sub ToggleFoldersVisible()
        SetFoldersVisible(Not FoldersToolStripMenuItem.Checked)
    End Sub

    ''' <summary>
    ''' The menu item and the toolbar button are set together, so either one can toggle the folder
    ''' pane.
    ''' </summary>
    Private Sub SetFoldersVisible(ByVal Value As Boolean)
        FoldersToolStripMenuItem.Checked = Value
        FoldersToolStripButton.Checked = Value
        ' The flag stays set while the panel collapses and DoEvents(0) processes the resulting
        ' messages. Handlers running in that window therefore see it; it is cleared afterwards.
        ClsGlobal.gblnDontSelectFocus = True
        SplitContainer.Panel1Collapsed = Not Value
        ClsGlobal.DoEvents(0)
        ClsGlobal.gblnDontSelectFocus = False
    End Sub

    Private Sub FoldersToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FoldersToolStripMenuItem.Click
        ToggleFoldersVisible()
    End Sub

    Private Sub FoldersToolStripButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FoldersToolStripButton.Click
        ToggleFoldersVisible()
    End Sub

    ''' <summary>
    ''' Details and LargeIcon check their own dropdown item. List and SmallIcon are applied with no
    ''' item checked. Tile is shown as Details, also with no item checked. Any other value becomes
    ''' Details with the Details item checked.
    ''' </summary>
    Private Sub SetView(ByVal View As System.Windows.Forms.View)
        Dim SelectedToolStripMenuItem As ToolStripMenuItem = Nothing

        Select Case View
            Case System.Windows.Forms.View.Details
                SelectedToolStripMenuItem = DetailsToolStripMenuItem
            Case System.Windows.Forms.View.LargeIcon
                SelectedToolStripMenuItem = LargeIconsToolStripMenuItem
            Case System.Windows.Forms.View.List
            Case System.Windows.Forms.View.SmallIcon
            Case System.Windows.Forms.View.Tile
                View = System.Windows.Forms.View.Details
            Case Else
                View = System.Windows.Forms.View.Details
                SelectedToolStripMenuItem = DetailsToolStripMenuItem
        End Select

        ' The loop converts each dropdown entry to ToolStripMenuItem, so every entry of
        ' ListViewToolStripButton must be one.
        For Each dropdownitem As ToolStripMenuItem In ListViewToolStripButton.DropDownItems
            If dropdownitem Is SelectedToolStripMenuItem Then
                dropdownitem.Checked = True
            Else
                dropdownitem.Checked = False
            End If
        Next

        Listview.View = View
        ' Columns are resized to their content after each view change.
        Listview.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)
    End Sub

    Private Sub DetailsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DetailsToolStripMenuItem.Click
        SetView(System.Windows.Forms.View.Details)
    End Sub

    Private Sub LargeIconsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LargeIconsToolStripMenuItem.Click
        SetView(System.Windows.Forms.View.LargeIcon)
    End Sub

    Private Sub OpenToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OpenToolStripMenuItem.Click
        Dim fldDlg As New FolderBrowserDialog()
        ' The dialog opens at the tree's current start folder. The list is reloaded only when a
        ' different folder is picked, compared case-insensitively.
        fldDlg.SelectedPath = clsTV.InitialDir

        Dim result As DialogResult = fldDlg.ShowDialog(Me)

        If result = Windows.Forms.DialogResult.OK Then

            Dim folderName As String = fldDlg.SelectedPath

            If folderName <> clsTV.InitialDir Then
                LoadListView(folderName)
            End If
        End If
    End Sub

    Private Sub AddFolderEvent(ByVal Sender As Object, ByVal e As ClsGlobal.FolderSelectedEventArgs)
        AddFolder(e.Folder)
    End Sub

    ''' <summary>
    ''' May be called from a worker thread. In that case it re-invokes itself through
    ''' SetTextCallback on the UI thread with the same path and returns.
    ''' </summary>
    Friend Sub AddFolder(ByVal path As String)
        If clsTV.InvokeRequired Then
            Dim d As New SetTextCallback(AddressOf AddFolder)
            Me.Invoke(d, New Object() {path})
        Else
            ' A list item is inserted only for a plain folder view, with no category and no FTP
            ' properties. Subfolders must be shown, and the new folder's parent must equal
            ' _curPath. The tree is updated in every case, and Listview must convert to
            ' clsPictureFTPListview.
            If Listview.Category Is Nothing AndAlso CType(Listview, clsPictureFTPListview).FTPProps Is Nothing AndAlso mnuShowSubfolders.Checked AndAlso System.IO.Path.GetDirectoryName(path) = _curPath Then
                Listview.InsertLVItem(path, False, True, True, Nothing, Nothing, True, False)
            End If
            clsTV.UpdateTreeview(path, "", ClsGlobal.blnGetAllOnAddFolder)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Records a visited folder in the back/forward history held in ClsGlobal.Folders, with
    ''' ClsGlobal.iFolder as the current position. When _blnDontAddFolder is set, nothing is
    ''' recorded, not even LastFolder.
    ''' </summary>
    Private Sub AddPathToFolders(ByVal path As String, ByVal SelImagePath As String)
        ClsGlobal.gStatus = "frmMain AddPathToFolders Start"
        If _blnDontAddFolder Then Exit Sub
        ' Revisiting LastFolder adds no entry. With Option Compare Text, "C:\Pics" and "c:\pics"
        ' count as the same folder.
        If path <> LastFolder Then

            ' After going back, the new path is inserted after the current position and the
            ' forward entries are kept. For example, history A,B,C at index 0 plus D gives A,D,B,C
            ' at index 1, with Back and Forward both enabled.
            If ClsGlobal.iFolder < (ClsGlobal.Folders.Count - 1) Then
                ClsGlobal.gStatus = "frmMain AddPathToFolders InsertFolder: " & CStr(ClsGlobal.iFolder)
                ClsGlobal.Folders.Insert(ClsGlobal.iFolder + 1, path, SelImagePath)
                ClsGlobal.iFolder += 1
                ForwardToolStripButton.Enabled = True
                If ClsGlobal.iFolder > 0 Then BackToolStripButton.Enabled = True
            Else
                ClsGlobal.gStatus = "frmMain AddPathToFolders AddFolder: " & CStr(ClsGlobal.iFolder)
                ' At the end of the history, the path is appended and the index moves to the last
                ' entry. Back becomes available from the second entry on.
                ClsGlobal.Folders.Add(path, SelImagePath)
                ClsGlobal.iFolder = ClsGlobal.Folders.Count - 1
                If ClsGlobal.Folders.Count > 1 Then BackToolStripButton.Enabled = True
            End If
        End If
        LastFolder = path
        ClsGlobal.gStatus = "frmMain AddPathToFolders Finished"
    End Sub

    ''' <summary>
    ''' FTP counterpart of the path overload. It uses the same history and index, and keys
    ''' LastFolder by the full URI string, so local paths and FTP locations share one duplicate
    ''' check.
    ''' </summary>
    Private Sub AddPathToFolders(ByVal ftpProps As clsFTPWebDav.FTPProps, ByVal SelImagePath As String)
        ClsGlobal.gStatus = "frmMain AddPathToFolders Start"
        If _blnDontAddFolder Then Exit Sub
        If ftpProps.FullUri.ToString <> LastFolder Then


            ' Same insert-after-current rule as for local paths.
            If ClsGlobal.iFolder < (ClsGlobal.Folders.Count - 1) Then
                ClsGlobal.gStatus = "frmMain AddPathToFolders InsertFolder: " & CStr(ClsGlobal.iFolder)
                ClsGlobal.Folders.Insert(ClsGlobal.iFolder + 1, ftpProps, SelImagePath)
                ClsGlobal.iFolder += 1
                ForwardToolStripButton.Enabled = True
                If ClsGlobal.iFolder > 0 Then BackToolStripButton.Enabled = True
            Else
                ClsGlobal.gStatus = "frmMain AddPathToFolders AddFolder: " & CStr(ClsGlobal.iFolder)
                ClsGlobal.Folders.Add(ftpProps, SelImagePath)
                ClsGlobal.iFolder = ClsGlobal.Folders.Count - 1
                If ClsGlobal.Folders.Count > 1 Then BackToolStripButton.Enabled = True
            End If
        End If
        LastFolder = ftpProps.FullUri.ToString
        ClsGlobal.gStatus = "frmMain AddPathToFolders Finished"
    End Sub

    ''' <summary>File lists, images and the two FTP data types can be pasted. Looked up in the clipboard's data, as
    ''' Paste reads it (under Mono, Clipboard.ContainsFileDropList and ContainsImage pass for text that xclip offers).</summary>
    Private Function ClipboardHasPasteData() As Boolean
        Dim ClipData As IDataObject = Clipboard.GetDataObject()
        ' A null data object means nothing can be pasted. The two FTP formats are looked up by
        ' their .NET type, as they were placed on the clipboard.
        Return ClipData IsNot Nothing AndAlso (ClipData.GetDataPresent(DataFormats.FileDrop) OrElse ClipData.GetDataPresent(DataFormats.Bitmap) OrElse ClipData.GetDataPresent(GetType(clsFTPWebDav.FTPProps)) OrElse ClipData.GetDataPresent(GetType(clsPictureFTPListview.clsColFTPLVItems)))
    End Function

    ''' <summary>
    ''' Total number of prints for all checked items, with a stored Number of 0 counted as one. For
    ''' example, Numbers 0, 2 and 3 give 1+2+3 = 6, and no checked items give 0.
    ''' </summary>
    Private Function GetPrintsColChecked() As Integer
        Dim Sum As Integer = 0
        Dim Count As Integer

        For Each itm As ListViewItem In Listview.CheckedItems

            Count = CType(itm.Tag, LVItemProps).Number
            If Count = 0 Then
                Count = 1
            End If
            Sum += Count
        Next
        Return Sum
    End Function

    ''' <summary>
    ''' Same total as GetPrintsColChecked, but taken over ColSelected, the selection collection used
    ''' in virtual mode.
    ''' </summary>
    Private Function GetPrintsColSelected() As Integer
        Dim Sum As Integer = 0
        Dim Count As Integer

        For Each itm As ListViewItem In Listview.ColSelected

            Count = CType(itm.Tag, LVItemProps).Number
            If Count = 0 Then
                Count = 1
            End If
            Sum += Count
        Next
        Return Sum
    End Function

#End Region

End Class
