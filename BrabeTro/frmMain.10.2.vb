' Handles deleting files from the picture list view as one grouped undo step, and recomputes which
' menu and toolbar items are enabled from the current list or tree selection. It also toggles the
' toolbar, status bar and folder pane, switches the list view mode, and keeps a back/forward
' history of visited folders. enableMenus sorts the selection into raw, picture, folder, data and
' FTP flags, then calls EnableMenusForPicture, DisableMenus or EnableCutCopy and applies later
' overrides in a fixed order. Option Compare Text makes the string "=" tests below
' case-insensitive, including the folder and path comparisons.
Option Compare Text

#Region "Imports"

Imports System.Drawing
Imports System.IO

Imports GALVAZO.Utilities.File

Imports LibBrabeTro.ClsGlobal
Imports GALVAZO.Utilities.File.ClsDir
Imports LibBrabeTro
Imports PictureListView

#End Region

Partial Public Class frmMain
    Inherits Form

#Region "Delete Files"

    ''' <summary>
    ''' A group undo entry is created only when more than one path is deleted; each path then goes
    ''' through DeleteDirOrFile with that entry, or with Nothing for a single path. DeleteSuccessful
    ''' is set to True whatever the individual deletions did.
    ''' </summary>
    Private Sub Listview_DeleteFiles(ByVal sender As Object, ByRef e As DeleteFilesEventArgs) Handles Listview.DeleteFiles

        ' Add undo entry
        Dim undo As clsUndo
        Dim undo1 As clsUndo
        ' For a single file no parent entry exists, so undo stays Nothing and the commit step
        ' below is skipped.
        If e.fdl.Length > 1 Then
            undo1 = Nothing
            undo = ClsGlobal.AddToUndo("", "", ClsGlobal.GetLang("Delete", "Löschen", "general"), clsUndo.EnumActionType.DeleteFile, Listview.SelLVItem, Listview.SelImagePath, undo1, True, Nothing, "")
        Else
            undo = Nothing
        End If

        Dim f As String
        For Each f In e.fdl
            DeleteDirOrFile(f, undo)
        Next

        ' Add undo entry
        If undo IsNot Nothing AndAlso undo.Subitems.Count > 0 Then
            ' The second AddToUndo overload runs only when the group collected at least one
            ' sub-entry.
            undo1 = Nothing
            ClsGlobal.AddToUndo(undo, undo1)
        End If

        e.DeleteSuccessful = True

    End Sub

#End Region

#Region "Enable Menu"

    ''' <summary>
    ''' Aborts without changes while _blnDontCallEnableMenus is set or the list is sorting. Virtual
    ''' mode reads ColSelected and ColChecked, and normal mode reads SelectedItems and CheckedItems.
    ''' Both branches set the five flags, and the shared tail then adjusts the menus for data,
    ''' category and FTP views. Any exception is logged and swallowed, which can leave the menus
    ''' partly updated. gStatus records each stage.
    ''' </summary>
    Private Sub enableMenus()

        gStatus = "frmMain.enableMenus Start"

        'Return if Menues not enabled
        If _blnDontCallEnableMenus Then Exit Sub

        'Exit if sorting is active
        If Listview.isSorting Then Exit Sub

        ' Send starts enabled here, and only the FTP branch near the end turns it off again.
        mnuSend.Enabled = True

        Try

            Dim blnPicture As Boolean
            Dim blnFolder As Boolean
            Dim blnData As Boolean
            Dim blnFTP As Boolean
            Dim blnRaw As Boolean

            If Listview.VirtualMode Then

                gStatus = "frmMain.enableMenus Virtual Mode"

                mnuCheckSelected.Enabled = False

                'Get info if a file/folder represents a picture
                If Listview.ColSelected.Count > 0 Then
                    ' A list selection takes precedence over a tree selection, so the tree flag is
                    ' cleared.
                    _tvIsSelected = False

                    blnPicture = False

                    gStatus = "frmMain.enableMenus CheckForPictures and RAW-Pictures"


                    For Each lvItem As ListViewItem In Listview.ColSelected
                        Dim lvp As LVItemProps = lvItem.Tag
                        ' ColSelected can hold items that are no longer cached or selected, so
                        ' only cached items that are still selected count.
                        If Listview.myCache.Contains(lvItem) AndAlso lvItem.Selected Then

                            If TypeOf lvItem Is clsPPData.clsPictureDataListview.DataLVItem Then
                                blnData = True
                            ElseIf TypeOf lvItem Is prjFTP.clsPictureFTPListview.FTPLVItem Then
                                blnFTP = True
                            End If

                            ' An entry counts as a file when it is not flagged as a folder and is
                            ' either flagged as a file or exists on disk. Only entries with
                            ' ImageIndex above 0 are then tested for raw or picture extensions.
                            If Not lvp.isFolder AndAlso (lvp.isFile OrElse File.Exists(lvItem.Name)) Then
                                If lvItem.ImageIndex > 0 Then

                                    ' The raw extension is checked before the picture list, so a
                                    ' raw file never also counts as a plain picture.
                                    If Path.GetExtension(lvItem.Name).ToLower = _RawExt Then
                                        blnRaw = True
                                    ElseIf Path.GetExtension(lvItem.Name).Length > 0 AndAlso ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf((Path.GetExtension(lvItem.Name) + ".").ToLower) <> -1 Then
                                        blnPicture = True
                                    End If

                                End If
                            ElseIf lvp.isFolder OrElse ClsGlobal.DirectoryExists(lvItem.Name) Then
                                blnFolder = True

                            ElseIf lvp.Img IsNot Nothing Then
                                ' An entry that is neither a file nor a folder but holds an
                                ' in-memory image still counts as a picture.
                                blnPicture = True
                            End If

                            If blnRaw AndAlso blnPicture Then
                                ' The loop stops once both raw and picture are found, so the
                                ' folder, data and FTP flags reflect only the items visited so
                                ' far.
                                Exit For
                            End If
                        End If
                    Next

                    ' Raw wins over picture. DisableMenus(True, True) keeps Open With, Cut, Copy,
                    ' Delete and Convert Raw enabled for raw files.
                    If blnRaw Then
                        gStatus = "frmMain.enableMenus RAW found"

                        DisableMenus(True, True)

                    ElseIf blnPicture Then
                        gStatus = "frmMain.enableMenus Pictures found"
                        EnableMenusForPicture()
                    Else
                        gStatus = "frmMain.enableMenus nothing found!"
                        DisableMenus(True)
                    End If

                    If blnRaw OrElse blnPicture Then
                        ' Send Selection ends up enabled in both cases, while Resize depends on
                        ' pictures here and is re-enabled for folders at the end of the method.
                        mnuResize.Enabled = True
                        mnuSendSelection.Enabled = True
                    Else
                        mnuResize.Enabled = False
                        mnuSendSelection.Enabled = True
                    End If

                    'CUT
                    If blnRaw OrElse blnPicture OrElse blnFolder Then
                        EnableCutCopy()
                    End If


                    'Printing
                    If Not blnRaw AndAlso blnPicture Then
                        ' In virtual mode printing requires at least one picture and no raw file.
                        ' This overrides the print state set by EnableMenusForPicture or
                        ' DisableMenus just above.
                        PrintPreviewToolStripMenuItem.Enabled = True
                        PrintToolStripMenuItem.Enabled = True
                        _frmViewer.mnuPrintPreview.Enabled = True
                    Else
                        PrintPreviewToolStripMenuItem.Enabled = False
                        PrintToolStripMenuItem.Enabled = False
                        _frmViewer.mnuPrintPreview.Enabled = False
                    End If

                ElseIf _tvIsSelected AndAlso clsTV.SelectedNode IsNot Nothing Then
                    ' Tree node with no list selection: Select All is disabled, but cut, copy,
                    ' delete and rename apply to the folder, and blnFolder later enables Resize.
                    DisableMenus(False)
                    EnableCutCopy()
                    blnFolder = True
                Else
                    DisableMenus(True)
                End If

                ' Only Send Checked and Select Checked follow checked items in virtual mode,
                ' whereas normal mode below also ties printing to them.
                If Listview.ColChecked.Count > 0 Then
                    mnuSendChecked.Enabled = True
                    mnuSelectChecked.Enabled = True
                Else
                    mnuSelectChecked.Enabled = False
                    mnuSendChecked.Enabled = False
                End If

            Else

                gStatus = "frmMain.enableMenus NOrmal Mode Items selected" & Listview.SelectedItems.Count

                ' Unlike virtual mode, every item in SelectedItems is examined with no cache
                ' filter, and Check Selected is enabled.
                If Listview.SelectedItems.Count > 0 Then
                    _tvIsSelected = False

                    blnPicture = False

                    blnRaw = False

                    mnuCheckSelected.Enabled = True

                    gStatus = "frmMain.enableMenus Search for Raw And Picture"

                    For Each LVItem As ListViewItem In Listview.SelectedItems
                        Dim lvp As LVItemProps = LVItem.Tag

                        If TypeOf LVItem Is clsPPData.clsPictureDataListview.DataLVItem Then
                            blnData = True
                        ElseIf TypeOf LVItem Is prjFTP.clsPictureFTPListview.FTPLVItem Then
                            blnFTP = True
                        End If

                        gStatus = "frmMain.enableMenus FileExists: " & LVItem.Name

                        If Not lvp.isFolder AndAlso (lvp.isFile OrElse File.Exists(LVItem.Name)) Then
                            If LVItem.ImageIndex > 0 Then

                                If Path.GetExtension(LVItem.Name).ToLower = _RawExt Then
                                    blnRaw = True
                                ElseIf Path.GetExtension(LVItem.Name).Length > 0 AndAlso ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf((Path.GetExtension(LVItem.Name) + ".").ToLower) <> -1 Then
                                    blnPicture = True
                                End If
                            End If
                        ElseIf lvp.isFolder OrElse ClsGlobal.DirectoryExists(LVItem.Name) Then
                            blnFolder = True

                        ElseIf lvp.Img IsNot Nothing Then
                            blnPicture = True

                        End If

                        If blnRaw AndAlso blnPicture Then Exit For
                    Next

                    If blnRaw Then
                        gStatus = "frmMain.enableMenus Found Raw"
                        DisableMenus(True, True)

                    ElseIf blnPicture Then
                        gStatus = "frmMain.enableMenus Found Picture"
                        EnableMenusForPicture()
                    Else
                        DisableMenus(True)
                    End If

                    gStatus = "frmMain.enableMenus Resize/Send"
                    If blnRaw OrElse blnPicture Then
                        mnuResize.Enabled = True
                        mnuSendSelection.Enabled = True
                    Else
                        mnuResize.Enabled = False
                        mnuSendSelection.Enabled = True
                    End If

                    If blnRaw OrElse blnPicture OrElse blnFolder Then
                        EnableCutCopy()
                    End If

                Else
                    gStatus = "frmMain.enableMenus 0 items selected"
                    mnuCheckSelected.Enabled = False

                    gStatus = "frmMain.enableMenus clsTV selected"
                    If _tvIsSelected AndAlso clsTV.SelectedNode IsNot Nothing Then
                        DisableMenus(False)
                        EnableCutCopy()
                        blnFolder = True
                    Else
                        DisableMenus(True)
                    End If
                End If

                gStatus = "frmMain.enableMenus Checked Items"

                ' In normal mode printing follows the checked items, overriding whatever the
                ' selection branches set. For example, two checked items with a folder selected
                ' still enable Print.
                If Listview.CheckedItems.Count > 0 Then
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


            ' Data items or an active category disable New and Cut, even if EnableCutCopy enabled
            ' Cut above.
            If blnData OrElse Listview.Category IsNot Nothing Then

                gStatus = "frmMain.enableMenusData NewToolStripMenuItem"
                NewToolStripMenuItem.Enabled = False
                cmnuNewT.Enabled = False

                CutToolStripMenuItem.Enabled = False

                gStatus = "frmMain.enableMenus Paste Data"
                Try
                    ' Paste is offered for a file drop list, an image, or either FTP clipboard
                    ' type. If the clipboard cannot be read, the error is logged and Paste keeps
                    ' its previous state.
                    If (Clipboard.ContainsFileDropList OrElse Clipboard.ContainsImage OrElse Clipboard.GetDataObject.GetDataPresent(GetType(clsFTPWebDav.FTPProps)) OrElse Clipboard.GetDataObject.GetDataPresent(GetType(prjFTP.clsPictureFTPListview.clsColFTPLVItems))) Then
                        PasteToolStripMenuItem.Enabled = True
                    Else
                        PasteToolStripMenuItem.Enabled = False
                    End If
                Catch ex As Exception
                    ClsGlobal.gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
                End Try

            ElseIf blnFTP Then

                ' FTP items disable Resize and Send but leave New and Paste as they were.
                mnuResize.Enabled = False
                mnuSend.Enabled = False

            Else

                gStatus = "frmMain.enableMenus New"
                ' Plain file view: New is always available, and Paste depends on the clipboard as
                ' in the data branch.
                NewToolStripMenuItem.Enabled = True
                cmnuNewT.Enabled = True

                gStatus = "frmMain.enableMenus Paste File or Image"
                Try
                    If (Clipboard.ContainsFileDropList OrElse Clipboard.ContainsImage OrElse Clipboard.GetDataObject.GetDataPresent(GetType(clsFTPWebDav.FTPProps)) OrElse Clipboard.GetDataObject.GetDataPresent(GetType(prjFTP.clsPictureFTPListview.clsColFTPLVItems))) Then
                        PasteToolStripMenuItem.Enabled = True
                    Else
                        PasteToolStripMenuItem.Enabled = False

                    End If
                Catch ex As Exception
                    ClsGlobal.gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
                End Try
            End If

            If blnFolder Then
                ' This is applied last, so a folder in the selection enables Resize even after the
                ' FTP branch or DisableMenus cleared it.
                mnuResize.Enabled = True

            End If

        Catch ex As Exception
            gStatus = "frmMain.enableMenus Error: " & clsErrorHandling.MakeErrText(ex, "", False)
            ClsGlobal.gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
        End Try

        gStatus = "frmMain.enableMenus Finished"

    End Sub

    ''' <summary>
    ''' Enables only the actions that apply to files and folders alike. Paste is left to the
    ''' clipboard checks in enableMenus.
    ''' </summary>
    Private Sub EnableCutCopy()

        gStatus = "frmMain.enableCutCopy Start"

        CutToolStripMenuItem.Enabled = True

        CopyToolStripMenuItem.Enabled = True

        mnuDelete.Enabled = True

        mnuRename.Enabled = True

    End Sub

    ''' <summary>
    ''' Enables the picture actions and mirrors the selected item's Number in the pictures-per-print
    ''' submenu. Number is used directly as the drop-down index, with 0 treated as 1: Number 2
    ''' checks DropDownItems(2), and index 0 is never checked here.
    ''' </summary>
    Private Sub EnableMenusForPicture()

        gStatus = "frmMain.EnableMenusForPicture Start"

        mnuRotateLeft.Enabled = True
        mnuRotateRight.Enabled = True
        mnuOpenWith.Enabled = True
        SelectAllToolStripMenuItem.Enabled = True
        mnuProperties.Enabled = True
        mnuAutoRotate.Enabled = True

        If Listview.SelLVItem IsNot Nothing Then
            'Selected and Checked
            If Listview.SelLVItem.Checked OrElse (Listview.VirtualMode AndAlso Listview.SelLVItem.Selected) Then
                Dim number As Integer = DirectCast(Listview.SelLVItem.Tag, LVItemProps).Number

                If number = 0 Then
                    number = 1
                End If
                mnuPicturesPerPrint.Enabled = True
                UncheckmnuPicturePerPrint()
                DirectCast(mnuPicturesPerPrint.DropDownItems(number), ToolStripMenuItem).Checked = True
            Else
                UncheckmnuPicturePerPrint()
                mnuPicturesPerPrint.Enabled = True
            End If
        Else
            UncheckmnuPicturePerPrint()
            mnuPicturesPerPrint.Enabled = True
        End If

        ' Only virtual mode enables printing here. In normal mode enableMenus sets it afterwards
        ' from the checked items.
        If Listview.VirtualMode Then
            PrintToolStripMenuItem.Enabled = True
            PrintPreviewToolStripMenuItem.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Disables the picture-specific menus. enableSelectAll controls Select All, and
    ''' enableOpenWith, which is passed as True for raw selections, also keeps Cut, Copy, Delete and
    ''' Convert Raw enabled. Printing: in virtual mode it is off. In normal mode with raw it is on
    ''' only if items are checked, and in normal mode without raw it is on.
    ''' </summary>
    Private Sub DisableMenus(Optional enableSelectAll As Boolean = True,
                             Optional ByVal enableOpenWith As Boolean = False)


        gStatus = "frmMain.Disable Menus Start"

        'Exit Sub if shutdowm has already begun
        If gShutdown Then Exit Sub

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

        gStatus = "frmMain.Disable Menus Disable/enable Print"

        If Listview.VirtualMode OrElse enableOpenWith Then
            If Not Listview.VirtualMode AndAlso Listview.CheckedItems.Count > 0 Then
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

        gStatus = "frmMain.Disable Menus Finished"

    End Sub

#End Region

#Region "View"

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) 'File
        ' Closing the form goes through the normal form-closing sequence.
        Me.Close()
    End Sub

#Region "ToolBars"

    Private Sub ToolBarToolStripMenuItem_Click(sender As Object, e As EventArgs) 'View
        ' Passes the inverse of the current check state, so each click toggles the toolbar and the
        ' menu check together.
        SetToolbarVisible(Not ToolBarToolStripMenuItem.Checked)
    End Sub

    Private Sub SetToolbarVisible(value As Boolean)
        ToolBarToolStripMenuItem.Checked = value
        ToolStrip.Visible = value
    End Sub 'ToolbarVisible


    Private Sub StatusBarToolStripMenuItem_Click(sender As Object, e As EventArgs)
        SetStatusBarVisible(Not StatusBarToolStripMenuItem.Checked)
    End Sub

    Private Sub SetStatusBarVisible(Value As Boolean)
        StatusBarToolStripMenuItem.Checked = Value
        ' Visibility is read back from the check state just set, so both always match the value
        ' passed in.
        StatusStrip.Visible = StatusBarToolStripMenuItem.Checked
    End Sub 'SetStatusBarVisible
#End Region

#Region "Toggle Folders"
    Private Sub ToggleFoldersVisible()
        SetFoldersVisible(Not FoldersToolStripMenuItem.Checked)
    End Sub

    ''' <summary>
    ''' Keeps the menu item and the toolbar button in step, and collapses the tree panel when
    ''' hidden.
    ''' </summary>
    Private Sub SetFoldersVisible(Value As Boolean)
        FoldersToolStripMenuItem.Checked = Value
        FoldersToolStripButton.Checked = Value

        ' Dont change focus.
        gblnDontSelectFocus = True
        SplitContainer.Panel1Collapsed = Not Value
        ClsGlobal.DoEvents(0)

        gblnDontSelectFocus = False
    End Sub

    Private Sub FoldersToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ToggleFoldersVisible()
    End Sub

    Private Sub FoldersToolStripButton_Click(sender As Object, e As EventArgs) Handles FoldersToolStripButton.Click
        ToggleFoldersVisible()
    End Sub
#End Region

#Region "View Menu / Liste / Ausführlich"
    ''' <summary>
    ''' Maps the requested view to the drop-down item to check. SmallIcon and List leave DesiredMenu
    ''' as Nothing, so every item is unchecked. Tile is shown as Details, but no item is checked.
    ''' Any other value falls back to Details with its menu checked and triggers Debug.Fail in debug
    ''' builds.
    ''' </summary>
    Private Sub SetView(View As View)
        Dim DesiredMenu As ToolStripMenuItem = Nothing
        Select Case View

            Case View.Details

                DesiredMenu = DetailsToolStripMenuItem

            Case View.LargeIcon

                DesiredMenu = LargeIconsToolStripMenuItem

            Case View.SmallIcon

            Case View.List

            Case View.Tile
                View = View.Details

            Case Else
                Debug.Fail("Unexpected View")
                View = View.Details
                DesiredMenu = DetailsToolStripMenuItem

        End Select

        Dim aMenu As ToolStripMenuItem
        ' The loop variable is a ToolStripMenuItem, so every entry in this drop-down must be one
        ' for the loop to work.
        For Each aMenu In ListViewToolStripButton.DropDownItems
            If aMenu Is DesiredMenu Then
                aMenu.Checked = True
            Else
                aMenu.Checked = False
            End If
        Next

        Listview.View = View

        'Spaltenbreite neu ermitteln
        Listview.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)

    End Sub

    Private Sub DetailsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DetailsToolStripMenuItem.Click
        SetView(View.Details)
    End Sub

    Private Sub LargeIconsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LargeIconsToolStripMenuItem.Click
        SetView(View.LargeIcon)
    End Sub
#End Region

#End Region

#Region "Folders"

    ''' <summary>
    ''' Starts the browser at the tree's initial folder and reloads the list only when a different
    ''' folder is chosen. The comparison ignores case.
    ''' </summary>
    Private Sub OpenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenToolStripMenuItem.Click

        Dim ofrmNewFolder As New FolderBrowserDialog

        ofrmNewFolder.SelectedPath = clsTV.InitialDir

        Dim dres As DialogResult = ofrmNewFolder.ShowDialog(Me)

        If dres = DialogResult.OK Then
            Dim fldr As String
            fldr = ofrmNewFolder.SelectedPath
            If fldr = clsTV.InitialDir Then Exit Sub
            Me.LoadListView(fldr)
        End If

    End Sub

    Private Sub AddFolderEvent(ByVal Sender As Object, ByVal e As ClsGlobal.FolderSelectedEventArgs)
        AddFolder(e.Folder)
    End Sub

    ''' <summary>
    ''' Calls from another thread are re-dispatched to the UI thread through the SetTextCallback
    ''' delegate. The tree is always updated. A list entry is inserted only in plain file view with
    ''' Show Subfolders checked and when the new folder's parent is the current folder. For example,
    ''' with _curPath "C:\Pics", the path "C:\Pics\New" has parent "C:\Pics" and is inserted.
    ''' </summary>
    Friend Sub AddFolder(ByVal path As String)

        ' Make sure Listview is not accessed from the wrong thread
        If clsTV.InvokeRequired Then
            Dim d As New SetTextCallback(AddressOf AddFolder)
            Me.Invoke(d, path)
        Else
            If Listview.Category Is Nothing AndAlso Listview.FTPProps Is Nothing AndAlso mnuShowSubfolders.Checked AndAlso IO.Path.GetDirectoryName(path) = _curPath Then
				Listview.InsertLVItem(path, False, True, True, Nothing, Nothing, False, False)
			End If
            clsTV.UpdateTreeview(path, "", blnGetAllOnAddFolder)
        End If

    End Sub

    ''' <summary>
    ''' Maintains the folder history in Folders, with iFolder as the cursor. Nothing is recorded
    ''' while _blnDontAddFolder is set, and a path equal to LastFolder is not added twice. If the
    ''' cursor is not at the end, the path is inserted after it and the later entries are kept. For
    ''' example, [A,B,C] at cursor 0, then visiting D, gives [A,D,B,C] at cursor 1.
    ''' </summary>
    Private Sub AddPathToFolders(ByVal path As String, ByVal SelImagePath As String)

        gStatus = "frmMain AddPathToFolders Start"

        If Not _blnDontAddFolder Then
            If Not (path = LastFolder) Then
                If iFolder < Folders.Count - 1 Then

                    gStatus = "frmMain AddPathToFolders InsertFolder: " & iFolder

                    Folders.Insert(iFolder + 1, path, SelImagePath)
                    iFolder = iFolder + 1
                    ForwardToolStripButton.Enabled = True
                    If iFolder > 0 Then BackToolStripButton.Enabled = True

                Else

                    gStatus = "frmMain AddPathToFolders AddFolder: " & iFolder

                    ' At the end of the history the path is appended and the cursor moves onto it.
                    ' Back becomes available once there are two or more entries.
                    Folders.Add(path, SelImagePath)
                    iFolder = Folders.Count - 1

                    If Folders.Count > 1 Then BackToolStripButton.Enabled = True

                End If

            End If
            ' LastFolder is updated even when the path was a repeat and nothing was added.
            LastFolder = path
        End If

        gStatus = "frmMain AddPathToFolders Finished"

    End Sub

    ''' <summary>
    ''' Same history logic for FTP locations, keyed on the full URI string. This lets FTP and local
    ''' paths share LastFolder and the same back/forward list.
    ''' </summary>
    Private Sub AddPathToFolders(ByVal ftpProps As clsFTPWebDav.FTPProps, ByVal SelImagePath As String)

        gStatus = "frmMain AddPathToFolders Start"

        If Not _blnDontAddFolder Then
            If Not (ftpProps.FullUri.ToString = LastFolder) Then
                If iFolder < Folders.Count - 1 Then

                    gStatus = "frmMain AddPathToFolders InsertFolder: " & iFolder

                    Folders.Insert(iFolder + 1, ftpProps, SelImagePath)
                    iFolder = iFolder + 1
                    ForwardToolStripButton.Enabled = True
                    If iFolder > 0 Then BackToolStripButton.Enabled = True

                Else

                    gStatus = "frmMain AddPathToFolders AddFolder: " & iFolder

                    Folders.Add(ftpProps, SelImagePath)
                    iFolder = Folders.Count - 1

                    If Folders.Count > 1 Then BackToolStripButton.Enabled = True

                End If

            End If
            LastFolder = ftpProps.FullUri.ToString
        End If

        gStatus = "frmMain AddPathToFolders Finished"

    End Sub

#Region "Functions"
    ''' <summary>
    ''' Sums the print counts of all checked items, counting 0 as 1. For example, Numbers 0, 2 and 3
    ''' give 1 + 2 + 3 = 6. Each item's Tag must be an LVItemProps for the DirectCast.
    ''' </summary>
    Private Function GetPrintsColChecked() As Integer
        Dim sum As Integer
        For Each LVItem As ListViewItem In Listview.CheckedItems
            Dim number As Integer = DirectCast(LVItem.Tag, LVItemProps).Number

            If number = 0 Then
                number = 1
            End If

            sum += number
        Next
        Return sum

    End Function

    ''' <summary>
    ''' Same sum over ColSelected. Unlike enableMenus, it does not filter out items that are
    ''' uncached or no longer selected.
    ''' </summary>
    Private Function GetPrintsColSelected() As Integer

        Dim sum As Integer

        For Each LVItem As ListViewItem In Listview.ColSelected
            Dim number As Integer = DirectCast(LVItem.Tag, LVItemProps).Number

            If number = 0 Then
                number = 1
            End If

            sum += number
        Next
        Return sum

    End Function
#End Region



#End Region

End Class
