' Menu and event handlers of the main form, acting on the picture list view, the folder tree, the
' viewer window and helper forms. The list view is the shared hub: most handlers read its
' selection, checked items and current path, then pass them on to helper forms or to routines on
' this form. In VirtualMode the list keeps checked and selected items in its own ColChecked and
' ColSelected collections, so several handlers branch on VirtualMode. The _tvIsSelected flag
' decides whether the tree node or the list item is the target. Handlers that reload the list
' first check clsGrafics.IsDrawing and Listview.isLoading. Option Compare Text makes string = and
' <> in this file case-insensitive.
Option Compare Text
Imports System.IO
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.ClsWinAPI
Imports LibBrabeTro.clsDB
Imports System.Drawing.Printing
Imports System.Threading
Imports prjFTP.clsFTPFolderTreeview
Imports TWAIN.TwainLib
Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions
Imports PictureListView

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Implements IFrmLang

#Region "Declarations"
    ''' <summary>
    ''' Created on first use by either the import or the edit language command and then reused by
    ''' both.
    ''' </summary>
    Private _frmImportLang As frmImportLang
    Private d As Regex

#End Region


#Region "Listview Events"
    ''' <summary>
    ''' Runs when the list view asks to switch folders; setting e.Cancel refuses the switch while an
    ''' image is being drawn or the list is still loading.
    ''' </summary>
    Private Sub Listview_SelectFolder(ByVal Sender As Object, ByVal e As PictureListView.ucPictureListview.SelectFolderEventArgs) Handles Listview.SelectFolder
        If clsGrafics.IsDrawing > 0 OrElse Listview.isLoading Then
            e.Cancel = True
        Else
            Dim pPath As String = e.Folder
            Try
                gStatus = "frmMain.Listview_SelectFolder loading path " & pPath
                ' A path that no longer exists is ignored without a message.
                If DirectoryExists(pPath) Then
                    If Not _blnDontAddFolder Then
                        ' Stores the selected item's name on the current folder entry, read before
                        ' LoadListView replaces the list contents.
                        If Folders.Count > 0 AndAlso Not Listview.SelLVItem Is Nothing Then
                            Folders(iFolder).selImagePath = Listview.SelLVItem.Name
                        End If
                    End If

                    ' The two flags let other code suppress the reload and the history entry
                    ' independently of each other.
                    If Not _blnDontLoadLV Then LoadListView(pPath)
                    If Not _blnDontAddFolder Then AddPathToFolders(pPath, Nothing)
                End If
            Catch ex As UnauthorizedAccessException
                MsgBox(ex.Message)
            Catch ex As Exception
                ' Access-denied errors wrapped in another exception still show as a plain message;
                ' any other error goes to the central handler.
                If Not ex.InnerException Is Nothing AndAlso ex.InnerException.GetType Is GetType(UnauthorizedAccessException) Then
                    MsgBox(ex.InnerException.Message)
                Else
                    clsErrorHandling.HandleError(ex, "")
                End If
            End Try
        End If
    End Sub
#End Region


#Region "Started Viewer"
    Private Sub mnuStartViewer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStartViewer.Click
        ' The viewer is created on first use and created again after it has been closed and
        ' disposed. The same instance is handed to frmResizePictures and modGrafics so all of them
        ' work on one window.
        If _frmViewer Is Nothing OrElse _frmViewer.IsDisposed Then
            _frmViewer = New frmViewer
            _frmViewer.lFrmMain = Me
            frmResizePictures._frmViewer = _frmViewer
            modGrafics._frmViewer = _frmViewer
        End If
        If Listview.SelLVItem IsNot Nothing Then
            ' RAW files are not opened in the built-in viewer; the user may instead open the file
            ' with the program Windows associates with it.
            If Path.GetExtension(Listview.SelLVItem.Name).ToLower = _RawExt Then
                If MessageBox.Show(GetLang("OpenRawWithViewerNotPossible", "Öffnen von RAW-Dateien mit dem eingebauten Viewer nicht möglich!" & vbNewLine & "Möchten sie stattdessen das registrierte Programm verwenden?", Me), "Open RAW not possible", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                    Try
                        Me.Cursor = Cursors.WaitCursor
                        ' Process.Start with a file path opens it through the shell association,
                        ' not as an executable.
                        Dim ProcessStart As Process = System.Diagnostics.Process.Start(Listview.SelLVItem.Name)
                        Me.Cursor = Cursors.Default
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                End If
            Else
                ' The stored FitToPrint setting is applied on each open, with the current check
                ' state as the default when nothing is stored.
                _frmViewer.mnuFitToPrint.Checked = GetSetting("PhotoPrinter", "Settings", "FitToPrint", _frmViewer.mnuFitToPrint.Checked, "")
                _frmViewer.Show()
                _frmViewer.BringToFront()
                ' The image is loaded by list index after the window is shown.
                _frmViewer.LoadImage(Listview.SelLVItemIndex)
            End If
        End If
    End Sub
#End Region


#Region "Send Images"
    ''' <summary>
    ''' Collects the checked items from wherever the list keeps them. Nothing is sent when no item
    ''' is checked.
    ''' </summary>
    Private Sub mnuSendChecked_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSendChecked.Click
        Dim tmpColCheckedItems As New clsCol.clsColLVItems
        If Not Listview.VirtualMode Then
            For Each lvItem As ListViewItem In Listview.CheckedItems
                tmpColCheckedItems.Add(lvItem)
            Next
        Else
            ' In virtual mode the checked entries are CheckedItem wrappers, so the ListViewItem is
            ' taken from lvItem.
            For Each chkItem As clsCol.CheckedItem In Listview.ColChecked
                tmpColCheckedItems.Add(chkItem.lvItem)
            Next
        End If

        If tmpColCheckedItems.Count > 0 Then
            frmSendPictures.SendImages(tmpColCheckedItems, _blnSimpleMapi, SendToPathThunderBird)
        End If
    End Sub

    ''' <summary>
    ''' Same as sending the checked items, but uses the selection; ColSelected already holds
    ''' ListViewItems.
    ''' </summary>
    Private Sub mnuSendSelection_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSendSelection.Click
        Dim tmpColSelectedItems As New clsCol.clsColLVItems
        If Not Listview.VirtualMode Then
            For Each lvItem As ListViewItem In Listview.SelectedItems
                tmpColSelectedItems.Add(lvItem)
            Next
        Else
            For Each selItem As ListViewItem In Listview.ColSelected
                tmpColSelectedItems.Add(selItem)
            Next
        End If

        If tmpColSelectedItems.Count > 0 Then frmSendPictures.SendImages(tmpColSelectedItems, _blnSimpleMapi, SendToPathThunderBird)
    End Sub
#End Region

#Region "Hide Contextmenu"
    Private Sub cmnuBHide_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles cmnuBHide.Click
        cmnuB.Hide()
    End Sub
#End Region

#Region "Rename"
    ''' <summary>
    ''' Starts in-place label editing on the tree node when the tree is the active control,
    ''' otherwise on the selected list item.
    ''' </summary>
    Private Sub mnuRename_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRename.Click
        If _tvIsSelected Then
            If clsTV.SelectedNode IsNot Nothing Then clsTV.SelectedNode.BeginEdit()
        Else
            If Not Listview.SelLVItem Is Nothing Then Listview.SelLVItem.BeginEdit()
        End If
    End Sub
#End Region

#Region "Help About"
    Private Sub AboutToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AboutToolStripMenuItem.Click
        ' The flags are set before the modal ShowDialog. The reset below runs only after the
        ' dialog closes.
        frmInfo.blnCallInitLang = True
        frmInfo.blnAboutClicked = True
        frmInfo.ShowDialog()
        frmInfo.blnAboutClicked = False
    End Sub
#End Region

#Region "Language"
    ''' <summary>
    ''' Shared by both language menu items; each item's Tag holds the language code it selects.
    ''' </summary>
    Private Sub LanguageToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLangDeutsch.Click, mnuLangEnglish.Click

        Dim LangItem As ToolStripMenuItem = CType(sender, ToolStripMenuItem)

        ' All language items are unchecked first, so only the clicked one stays checked.
        ResetLangMenu()
        LangItem.Checked = True

        ' Texts are reloaded only when the language really changes; clicking the current language
        ' only refreshes the check marks.
        If LangItem.Tag <> Language Then
            Language = CType(LangItem.Tag, String)
            Initlang("")
        End If
    End Sub
#End Region


#Region "Get Pictures From Camera"
    ''' <summary>
    ''' Imports from a camera. Removable drives with a DCIM folder are tried first, and the WIA
    ''' device dialog is used only if none of them imported successfully.
    ''' </summary>
    Private Sub mnuGetPicturesFromCamera_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGetPicturesFromCamera.Click

        Dim blnSuccess As Boolean, DCIMFolder As String, dcimFolderLower As String
        Dim wiaCMND As WIA.CommonDialog, wiaDev As WIA.Device
        Dim pPath As String = Listview.path

        ' With On Error Resume Next a failing drive, import or WIA call does not stop the handler;
        ' execution continues at the next statement.
        On Error Resume Next

        If clsGrafics.IsDrawing > 0 OrElse Listview.isLoading Then Exit Sub


        ' blnSuccess is overwritten for each matching drive, so with several camera drives the
        ' last one's result decides whether WIA is offered.
        For Each drive As DriveInfo In DriveInfo.GetDrives
            If drive.DriveType = DriveType.Removable Then
                DCIMFolder = Path.Combine(drive.RootDirectory.Name, "DCIM")
                dcimFolderLower = Path.Combine(drive.RootDirectory.Name, "dcim")

                ' Both spellings are checked for the folder, but DCIMFolder is what gets passed to
                ' the import in either case.
                If DirectoryExists(DCIMFolder) OrElse DirectoryExists(dcimFolderLower) Then blnSuccess = frmImport.ImportPicturesFromCamera(DCIMFolder, pPath, Me)
            End If

        Next

        If Not blnSuccess Then
            wiaCMND = New WIA.CommonDialog
            wiaDev = wiaCMND.ShowSelectDevice(WIA.WiaDeviceType.UnspecifiedDeviceType)
            If Not wiaDev Is Nothing Then
                ' Success is set as soon as a device is chosen, before the transfer runs, so the
                ' list is reloaded even if the transfer fails.
                blnSuccess = True
                clsWIA.TransferImages(wiaDev, pPath, False)

            Else
                MsgBox(GetLang("NoCamFound", "Keine Kamera gefunden!", Me))
            End If
        End If


        If blnSuccess Then
            DoEvents(100000)
            ' pPath was read at the start, so the list reloads the folder that was current when
            ' the command began.
            LoadListView(pPath)
        End If

    End Sub
#End Region

#Region "Import Lang"
    Private Sub mnuImportLang_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuImportLang.Click
        If _frmImportLang Is Nothing Then _frmImportLang = New frmImportLang(My.Application)
        _frmImportLang.ImportLang()
    End Sub
#End Region

#Region "Edit Lang"
    Private Sub mnuEditLang_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditLang.Click
        If _frmImportLang Is Nothing Then _frmImportLang = New frmImportLang(My.Application)
        _frmImportLang.EditLang(LangSettings)
    End Sub
#End Region

#Region "Set Margins to Hard Margin"
    Private Sub mnuSetMarginsToHardMargin_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSetMarginsToHardMargin.Click
        ' Margins are changed only while printing is enabled.
        If blnPrintingEnabled Then
            SetMarginsToHardMargin()
        End If
    End Sub

#End Region

#Region "Resize Pictures"
    Private Sub mnuResize_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuResize.Click
        Dim colSelectedLVItems As New clsCol.clsColLVItems, strPath As String

        ' Builds the list of files to resize. In the list these are the selected items and the
        ' list's folder; in the tree it is the selected node.
        If Not _tvIsSelected Then
            'Get selected Files
            If Listview.VirtualMode Then
                For Each lvItem As ListViewItem In Listview.ColSelected
                    colSelectedLVItems.Add(lvItem)
                Next
            Else
                For Each lvitem As ListViewItem In Listview.SelectedItems
                    colSelectedLVItems.Add(lvitem)
                Next
            End If
            strPath = Listview.path
        Else
            ' The tree node's full path is wrapped in a new ListViewItem, with the file name as
            ' text and the full path as Name. This gives ResizeImages the same item shape the list
            ' provides.
            colSelectedLVItems.Add(New ListViewItem(Path.GetFileName(clsTV.SelectedNode.Name)))
            colSelectedLVItems(0).Name = clsTV.SelectedNode.Name
            strPath = Path.GetDirectoryName(clsTV.SelectedNode.Name)
            ' GetDirectoryName returns Nothing for a drive root, which equals "" here. Example:
            ' node "D:\Photos" gives "D:\", while node "D:\" falls back to "D:\" itself.
            If strPath = "" Then strPath = clsTV.SelectedNode.Name
        End If

        If colSelectedLVItems.Count > 0 Then
            ' Both trees are disabled while resizing runs, so the folder cannot be changed under
            ' it, and they are enabled again afterwards.
            clsTVData.Enabled = False : clsTV.Enabled = False
            frmResizePictures.ResizeImages(colSelectedLVItems, strPath)
            clsTVData.Enabled = True : clsTV.Enabled = True
        End If
    End Sub
#End Region


#Region "Select Checked"
    Private Sub mnuSelectChecked_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSelectChecked.Click
        ' Adds the checked items to the current selection; items already selected stay selected.
        If Listview.VirtualMode Then
            For Each checkedItem As clsCol.CheckedItem In Listview.ColChecked
                checkedItem.lvItem.Selected = True
            Next
        Else
            For Each lvItem As ListViewItem In Listview.CheckedItems
                lvItem.Selected = True
            Next
        End If

    End Sub
#End Region

#Region "Help"
    Private Sub ContentsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ContentsToolStripMenuItem.Click
        ' The three help commands open the same help file at its table of contents, index or
        ' search page.
        System.Windows.Forms.Help.ShowHelp(Me, Help.HelpNamespace, HelpNavigator.TableOfContents)
    End Sub

    Private Sub IndexToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles IndexToolStripMenuItem.Click
        System.Windows.Forms.Help.ShowHelp(Me, Help.HelpNamespace, HelpNavigator.Index)
    End Sub

    Private Sub SearchToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SearchToolStripMenuItem.Click
        System.Windows.Forms.Help.ShowHelp(Me, Help.HelpNamespace, HelpNavigator.Find)
    End Sub

#End Region

#Region "CopyOrMoveFiles"
    ''' <summary>
    ''' Copy and move requests from the tree and from the list go to the same CopyOrMoveFiles.
    ''' Because e is ByRef, the success flag set there reaches the control that raised the event.
    ''' </summary>
    Private Sub clsTV_CopyOrMoveFiles(ByVal Sender As Object, ByRef e As clsFolderTreeview.ClsFolderTreeview.CopyOrMoveFilesEventArgs) Handles clsTV.CopyOrMoveFiles
        CopyOrMoveFiles(e.fdl, False, e.Path, e.CopySuccessful, e.CopyOrMove)
    End Sub

    Private Sub Listview_CopyOrMoveFiles(ByVal Sender As Object, ByRef e As LibBrabeTro.CopyOrMoveFilesEventArgs) Handles Listview.CopyOrMoveFiles
        CopyOrMoveFiles(e.fdl, False, e.Path, e.CopySuccessful, e.CopyOrMove)
    End Sub
#End Region

#Region "Delete Files"
    Private Sub clsTV_DeleteFiles(ByVal Sender As Object, ByRef e As LibBrabeTro.DeleteFilesEventArgs) Handles clsTV.DeleteFiles
        Dim colundo As clsUndo = Nothing

        ' For more than one path a group undo entry is created, and each deletion below adds to
        ' it. A single deletion passes Nothing instead.
        If e.fdl.Length > 1 Then colundo = AddToUndo("", "", GetLang("Delete", "Löschen"), clsUndo.EnumActionType.Delete, Listview.SelLVItem, Listview.SelImagePath, , True)

        For Each s As String In e.fdl
            DeleteDirOrFile(s, colundo)
        Next

        ' The group is registered in the undo history only if at least one deletion added to it.
        If Not colundo Is Nothing AndAlso colundo.Subitems.Count > 0 Then AddToUndo(colundo, Nothing)

        ' Success is reported to the tree after the loop, whatever the individual deletions did.
        e.DeleteSuccessful = True
    End Sub
#End Region

#Region "Twain"

    ''' <summary>
    ''' Set to True by both scan events; nothing in this file reads it.
    ''' </summary>
    Private TWFinished As Boolean

    Private Sub mnuTwainSelectSource_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuTwainSelectSource.Click
        Tw.SelectSource()
    End Sub

    Private Delegate Sub TWAcquireDelegate()
    ''' <summary>
    ''' Runs Acquire on a thread-pool thread through the delegate's BeginInvoke and keeps the UI
    ''' responsive by pumping messages while it waits.
    ''' </summary>
    Private Sub TWAcquireAsync()
        Dim TR As IAsyncResult, TWD As New TWAcquireDelegate(AddressOf TWAcquire), TimeStamp As Double
        TimeStamp = DateAndTime.Timer
        TR = TWD.BeginInvoke(Nothing, Nothing)

        Do While Not TR.IsCompleted
            System.Threading.Thread.Sleep(0)
            My.Application.DoEvents()
            ' DateAndTime.Timer counts seconds, so after each 60 seconds of waiting the user is
            ' asked whether to stop. Answering Yes only leaves the wait loop; it does not stop the
            ' scan, and the timer restarts otherwise.
            If DateAndTime.Timer - TimeStamp > 60 Then
                If MessageBox.Show(GetLang("TimoutScan", "Der Scanvorgang dauert ungetwöhnlich lange. Möchten sie abbrechen?"), "Timeout", MessageBoxButtons.YesNo, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then Exit Do
                TimeStamp = DateAndTime.Timer
            End If
        Loop

    End Sub

    Private Sub TWAcquire()
        Tw.Acquire()
    End Sub

    Private Sub mnuTwainAcquire_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuTwainAcquire.Click
        gStatus = "frmMain.mnuTwainAcquire_Click Start"

        ' The menu calls TWAcquire directly on the UI thread, not through TWAcquireAsync.
        TWAcquire()
    End Sub

    Private Sub Tw_EndingScan(ByVal Sender As Object, ByVal e As EventArgs) Handles Tw.EndingScan
        ' After a scan the form is brought back to the front, except during shutdown.
        If gShutdown Then Exit Sub
        Me.BringToFront()
        Me.Show()
        TWFinished = True
    End Sub

    Private Sub Tw_ImgScanned(ByVal Sender As Object, ByVal e As TWAIN.TwainLib.Twain.ScanEventArgs) Handles Tw.ImgScanned
        ' The target folder and the current selection are read at entry, before the scanned image
        ' is inserted, and go into the undo entry.
        Dim DestPath As String = Listview.SelImagePath, objSelectedItem As ListViewItem = Listview.SelLVItem, lvItem As ListViewItem, FTPProps As clsFTPWebDav.FTPProps

        ' A local list inserts the image directly. An FTP list gets a clone of its FTP properties
        ' with a free file name based on "New_ScannedImage.jpg", so the list's own properties stay
        ' unchanged.
        If Listview.FTPProps Is Nothing Then
            lvItem = Listview.InsertLVItem(e.img, False, True, True, Nothing, Nothing, Nothing, True)
        Else
            FTPProps = Listview.FTPProps.Clone
            FTPProps.File = Listview.GetInsertPathFTP(Listview.FTPProps, "New_ScannedImage.jpg", False, True)
            ' The cast is needed to reach the FTP list's InsertLVItem overload that takes FTP
            ' properties.
            lvItem = CType(Listview, prjFTP.clsPictureFTPListview).InsertLVItem(e.img, FTPProps, False, True, True, Nothing, Nothing, Nothing, True)
        End If


        AddToUndo(lvItem.Name, "", GetLang("Create", "Erstellen"), clsUndo.EnumActionType.Create, objSelectedItem, DestPath)

        ' The new item is scrolled into view, and OnScrollFinished is called as after a user
        ' scroll.
        lvItem.EnsureVisible()
        Listview.OnScrollFinished()
        TWFinished = True

    End Sub

#End Region

#Region "Save"
    Private Sub mnuSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSave.Click
        If Listview.SelLVItem Is Nothing Then Exit Sub

        Dim strFile As String = Listview.SelLVItem.Name

        ' The item's LVItemProps.Img is Nothing when there is no edited image in memory, so there
        ' is nothing to save.
        If CType(Listview.SelLVItem.Tag, LVItemProps).Img Is Nothing Then
            MsgBox(GetLang("ImgAlreadySaved", "Das Bild wurde nicht geändert!", Me))
            Exit Sub
        End If

        ' Save writes back to the item's own file; Save As below passes True and the list's folder
        ' instead.
        Listview.SaveLVItem(Listview.SelLVItem, False, False, Listview.SelLVItem.Index, strFile)

    End Sub

    Private Sub mnuSaveAs_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSaveAs.Click
        If Listview.SelLVItem Is Nothing Then Exit Sub
        Listview.SaveLVItem(Listview.SelLVItem, True, False, Listview.SelLVItem.Index, Listview.path)
    End Sub

    Private Sub mnuSaveAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSaveAll.Click
        ' Asks only when prompting is enabled and the list has unsaved images; answering No saves
        ' nothing.
        If PromptToSaveChanges Then
            If Listview.HasUnsavedImages Then
                Select Case MessageBox.Show(GetLang("SaveAllChanges", "Möchten sie alle Änderungen abspeichern?", Me), "Save Changes", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                    Case Windows.Forms.DialogResult.Yes
                        SaveChanges(True, False, Listview.SelLVItemIndex, "", False, False)
                End Select
            End If
        End If
    End Sub
#End Region

#Region "Save Event"

    Private Sub Listview_FileSaved(ByVal sender As Object, ByVal e As PictureListView.ucPictureListview.LVItemLoadSavedEventArgs) Handles Listview.FileSaved
        ' When the saved file is the one the viewer shows (compared case-insensitively), the
        ' viewer reloads it from disk.
        If e.FileName = _frmViewer.UcpB.path Then
            _frmViewer.GetImage(_frmViewer.UcpB.path)
        End If
    End Sub

#End Region


#Region "Search"


    Private Sub mnuSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSearch.Click
        ' One search form serves both search and search-and-replace, and its events below feed
        ' results back into the list.
        If _frmSR Is Nothing Then _frmSR = New frmSRFiles(My.Application)
        _frmSR.Search(Listview.path)
    End Sub

    Private Sub mnuSearchReplace_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSearchReplace.Click
        If _frmSR Is Nothing Then _frmSR = New frmSRFiles(My.Application)
        _frmSR.Search_Replace(Listview.path)
    End Sub

    Private Sub _frmSR_FolderSelected(ByVal Sender As Object, ByVal e As frmSRFiles.FolderSelectedEventArgs) Handles _frmSR.FolderSelected
        ' A chosen folder loads only if it still exists; the main form is then shown in front.
        If DirectoryExists(e.Folder) Then
            LoadListView(e.Folder)
            Show()
            BringToFront()
        End If
    End Sub

    Private Sub _frmSR_LoadFiles(ByVal sender As Object, ByVal e As frmSRFiles.LoadFilesEventArgs) Handles _frmSR.LoadFiles
        ' A non-empty result list is loaded into the list view as a file list rather than a
        ' folder.
        If e.FileList.Count > 0 Then
            Listview.LoadListView(e.FileList)
            Show()
            BringToFront()
        End If
    End Sub

#End Region


#Region "Listview Loaded Image"
    Private Sub Listview_FileLoaded(ByVal sender As Object, ByVal e As PictureListView.ucPictureListview.LVItemLoadSavedEventArgs) Handles Listview.FileLoaded
        ' TreeNodeCollection.ContainsKey checks only the top-level nodes, keyed by full path. When
        ' the loaded file's folder is not among them, a watcher is added for that folder.
        If Not clsTV.Nodes.ContainsKey(Path.GetDirectoryName(e.FileName)) Then
            clsTV.AddWatcher(Path.GetDirectoryName(e.FileName))
        End If
    End Sub
#End Region

#Region "Drop Image"
    Private Sub clsTV_DropImage(ByVal Sender As Object, ByRef e As clsFolderTreeview.ClsFolderTreeview.ImgDroppedEventArgs) Handles clsTV.DropImage
        ' Only a real image of non-zero size is inserted. The tree learns of the insert through
        ' InsertSuccessful, which stays False otherwise.
        If Not e.img Is Nothing AndAlso e.img.Width > 0 AndAlso e.img.Height > 0 Then

            ' The file name for the drop target folder comes from GetInsertPath, based on
            ' "DropImage.jpg".
            Listview.InsertLVItem(e.img, False, True, True, Nothing, Nothing, Listview.GetInsertPath(e.Path, "DropImage.jpg", False, True), False)

            e.InsertSuccessful = True
        End If
    End Sub

#End Region

#Region "Number"
    Private Sub mnuNumber_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuNumber.Click
        Dim strNumber As String, intNumber As Integer
        ' Xor True toggles the check mark, and the list's numbering flag follows it before the
        ' start number is asked for.
        mnuNumber.Checked = mnuNumber.Checked Xor True
        Listview.Number = mnuNumber.Checked
        If mnuNumber.Checked Then
            strNumber = InputBox(GetLang("EnterStartNumber", "Bitte geben sie den Anfang für die Nummerierung ein!", Me), "NumberCount", "1")
            ' InputBox returns an empty string on Cancel, which switches numbering back off, as
            ' does input that is not a whole number. "1" starts counting at 1.
            If Not String.IsNullOrEmpty(strNumber) AndAlso Integer.TryParse(strNumber, intNumber) Then
                ' A valid entry becomes the list's starting number; for example, "5" makes
                ' NumberCount 5.
                Listview.NumberCount = intNumber
            Else
                mnuNumber.Checked = False
                Listview.Number = False
            End If
        End If

    End Sub
#End Region

End Class
