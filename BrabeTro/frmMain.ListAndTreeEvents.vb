' Connects the main window's picture list and its two trees (the folder tree clsTV and the
' database tree clsTVData) to the rest of the form. Choosing a folder or category in a tree loads
' it into the list. Checking or selecting list items updates the status label and restarts the
' TEnableMenus timer, which refreshes the menu states. The Edit menu and the cmnuB context menu
' share one set of items, which InitCMenu moves to whichever of the two is opened or entered.
' Other handlers open, create and search the picture database, scan an image through WIA, trim
' undo entries and wire split data trees to these same handlers.
Option Compare Text
Imports LibBrabeTro.clsApi
Imports LibBrabeTro.ClsGlobal
Imports System.IO
Imports LibBrabeTro.clsErrorHandling
Imports LibBrabeTro
Imports System.ComponentModel
Imports LibBrabeTro.clsGrafics
Imports System.Deployment.Application
Imports clsPPData
Imports Microsoft.Win32
Imports LibBrabeTro.clsFTPWebDav
Imports System.Threading
Imports prjFTP
Imports LibBrabeTro.clsCol
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IFrmLang


    ''' <summary>
    ''' Returns at once while the list is loading or has set blnDontCallItemChecked, so bulk check
    ''' changes do not refresh the menus for every single item.
    ''' </summary>
    Private Sub Listview_ItemChecked(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckedEventArgs) Handles Listview.ItemChecked
        If Listview.isLoading Then
            Exit Sub
        End If
        If Listview.blnDontCallItemChecked Then
            Exit Sub
        End If

        ' In virtual mode the checked set is kept in ColChecked and CheckedItems is not used; the
        ' print menus are toggled only in non-virtual mode.
        If Listview.VirtualMode Then
            If Listview.ColChecked.Count > 0 Then
                mnuUncheck.Enabled = True
            Else
                mnuUncheck.Enabled = False
            End If
        Else
            If Listview.CheckedItems.Count > 0 Then
                mnuUncheck.Enabled = True

                ' The viewer window's print preview item follows the same state as the main print
                ' menus.
                PrintPreviewToolStripMenuItem.Enabled = True
                PrintToolStripMenuItem.Enabled = True
                _frmViewer.mnuPrintPreview.Enabled = True
            Else
                mnuUncheck.Enabled = False
                PrintPreviewToolStripMenuItem.Enabled = False
                PrintToolStripMenuItem.Enabled = False
                _frmViewer.mnuPrintPreview.Enabled = False
            End If
        End If
        ' A checked item that is not selected only restarts the menu timer. A selected one goes
        ' through the selection handler, which also restarts the timer. Unchecking always goes
        ' through the selection handler with IsSelected False.
        If e.Item.Checked Then
            If Not e.Item.Selected Then
                Me.TEnableMenus.Stop()
                TEnableMenus.Start()
            Else
                Call ListView_ItemSelectionChanged(sender, New System.Windows.Forms.ListViewItemSelectionChangedEventArgs(e.Item, e.Item.Index, True))
            End If
        Else
            Call ListView_ItemSelectionChanged(sender, New System.Windows.Forms.ListViewItemSelectionChangedEventArgs(e.Item, e.Item.Index, False))
        End If
        ' Runs last, so it replaces the "selected" text the selection handler may just have
        ' written. Example: checking a selected item while 3 items are checked ends with the label
        ' showing 3 checked.
        SetStatusLabel(String.Format(GetLang("altogetherChecked", "Insgesamt {0} Bilder abgehakt", Me), If(Listview.VirtualMode, Listview.ColChecked.Count, Listview.CheckedItems.Count)))
    End Sub


    ''' <summary>
    ''' Skipped while the list has asked, through EnableMenus, for menus to stay disabled.
    ''' </summary>
    Private Sub ListView_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles Listview.ItemSelectionChanged
        If _blnDontCallEnableMenus Then
            Exit Sub
        End If
        SetStatusLabel(String.Format(GetLang("altogetherSelected", "Insgesamt {0} Bilder ausgewählt", Me), If(Listview.VirtualMode, Listview.ColSelected.Count, Listview.SelectedItems.Count)))
        ' Stop followed by Start restarts the interval, so a burst of selection changes produces a
        ' single menu refresh once the changes stop.
        TEnableMenus.Stop()
        TEnableMenus.Start()

    End Sub

    ''' <summary>
    ''' Loads the new folder with the list's current VirtualMode and ShowSubFolders settings, then
    ''' records it as the list path and shows it as the window title.
    ''' </summary>
    Private Sub clsTV_PathChanged(ByVal Sender As Object, ByVal e As ClsGlobal.FolderSelectedEventArgs) Handles clsTV.PathChanged
        Call Listview.LoadListView(e.Folder, Listview.VirtualMode, Listview.ShowSubFolders)

        Listview.path = e.Folder
        Me.Text = e.Folder
    End Sub

    ''' <summary>
    ''' Releases the viewer's open stream when the shown picture lies under the given folder. The
    ''' match is a case-insensitive substring search, so "C:\Pics" matches "c:\pics\a.jpg" at index
    ''' 0. When called off the viewer's UI thread, it re-invokes itself on that thread with the same
    ''' arguments.
    ''' </summary>
    Private Sub CloseAllOpenFiles(ByVal Sender As Object, ByVal e As ClsGlobal.FolderSelectedEventArgs)
        If _frmViewer.PicPath.IndexOf(e.Folder, StringComparison.CurrentCultureIgnoreCase) <> -1 Then
            If _frmViewer.InvokeRequired Then
                Dim x As New CloseAllOpenFilesCallBack(AddressOf CloseAllOpenFiles)
                _frmViewer.Invoke(x, Sender, e)
            Else
                If Not _frmViewer.UcpB.Stream Is Nothing Then
                    _frmViewer.UcpB.Stream.Close()
                    _frmViewer.UcpB.Stream = Nothing
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the Edit menu from the active context menu only while the Edit menu is empty, which
    ''' means its items are currently held by the context menu.
    ''' </summary>
    Private Sub EditToolStripMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles EditToolStripMenuItem.DropDownOpening
        gStatus = "frmMain.EditToolStripMenuItem_DropDownOpening Start"
        If SelectedContextMenu Is Nothing OrElse EditToolStripMenuItem.DropDownItems.Count > 0 Then
            Exit Sub
        End If
        ' Clears the right-clicked node on the focused data tree and on the main one, so commands
        ' run from the Edit menu act on the selection and not on an earlier right-click.
        If _SelDataTreeView IsNot Nothing Then
            _SelDataTreeView.RightClickedNode = Nothing
        End If

        clsTVData.RightClickedNode = Nothing

        InitCMenu(SelectedContextMenu.Items, EditToolStripMenuItem.DropDownItems)
    End Sub

    ''' <summary>
    ''' Brings the shared items back from the Edit menu into the context menu before it shows, then
    ''' records cmnuB as their owner.
    ''' </summary>
    Private Sub cmnuB_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles cmnuB.Opening
        gStatus = "frmMain.cmnuB_Opening Start"
        If Not EditToolStripMenuItem Is Nothing AndAlso Not SelectedContextMenu Is Nothing Then
            InitCMenu(EditToolStripMenuItem.DropDownItems, SelectedContextMenu.Items)
        End If
        SelectedContextMenu = cmnuB
        gStatus = "frmMain.cmnuB_Opening Finished"
    End Sub

    ''' <summary>
    ''' Entering the folder tree gathers the shared items into cmnuB, the same way as opening that
    ''' menu does.
    ''' </summary>
    Private Sub clsTV_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles clsTV.Enter
        If Not EditToolStripMenuItem Is Nothing Then
            If Not SelectedContextMenu Is Nothing Then
                InitCMenu(EditToolStripMenuItem.DropDownItems, SelectedContextMenu.Items)
            End If
            SelectedContextMenu = cmnuB
        End If
    End Sub


    ''' <summary>
    ''' Marks the folder tree as the active tree; creating new items is allowed only there.
    ''' </summary>
    Private Sub clsTV_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles clsTV.GotFocus
        _blnDataTreeviewSelected = False
        NewToolStripMenuItem.Enabled = True
        clsTVData.HasFocus = False
    End Sub

    ''' <summary>
    ''' The data tree that last got focus: either clsTVData or a split tree, whose GotFocus is wired
    ''' to the same handler when the split tree is added.
    ''' </summary>
    Private _SelDataTreeView As clsPPData.clsPPDataTreeview
    ''' <summary>
    ''' The sender tells which data tree got focus, because split trees share this handler.
    ''' </summary>
    Private Sub clsTVData_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles clsTVData.GotFocus
        _blnDataTreeviewSelected = True
        NewToolStripMenuItem.Enabled = False
        _SelDataTreeView = CType(sender, clsPPDataTreeview)
    End Sub

    ''' <summary>
    ''' Shows the loading category's name as the window title.
    ''' </summary>
    Private Sub Listview_LoadingCategory(ByVal sender As Object, ByVal e As clsPictureDataListview.CategoryLoadingEventArgs) Handles Listview.LoadingCategory
        Me.Text = GetLang("Category", "Kategorie ", Me) & " " & e.Cat.Name
        If clsTV.Nodes.Count > 0 Then
        End If
    End Sub



    ''' <summary>
    ''' Shows the FTP folder as user@URI in the title.
    ''' </summary>
    Private Sub Listview_LoadingFTPFolder(ByVal sender As Object, ByVal e As clsPictureFTPListview.FTPLoadingEventArgs) Handles Listview.LoadingFTPFolder
        Me.Text = e.FTPProps.Credentials.UserName & "@" & e.FTPProps.FullUri.ToString()
    End Sub

    ''' <summary>
    ''' Loads the folder through the form's own LoadListView and not the list's method directly.
    ''' </summary>
    Private Sub clsTVData_LoadFolder(ByVal sender As Object, ByVal e As clsPPData.clsPPDataTreeview.LoadFolderEventArgs) Handles clsTVData.LoadFolder
        Call LoadListView(e.Folder)
    End Sub

    ''' <summary>
    ''' Copies the viewer's favorites into this menu only the first time it opens, while it is still
    ''' empty.
    ''' </summary>
    Private Sub mnuFavorites_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuFavorites.DropDownOpening
        If mnuFavorites.DropDownItems.Count = 0 Then
            InitCMenu(_frmViewer.mnuFavorites.DropDownItems, mnuFavorites.DropDownItems)
        End If
    End Sub

    ''' <summary>
    ''' The outer Catch handles any failure the inner handlers do not catch, such as creating the
    ''' WIA dialog when the WIA COM library is not registered, and then reports the library as
    ''' missing.
    ''' </summary>
    Friend Sub mnuWIAScan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWIAScan.Click
        Try
            gStatus = "frmMain.mnuWIAScan_Click Start"
            Dim dlg As New WIA.CommonDialog

            Try
                ' Lets the user pick a device and scan. With CancelError False, cancelling returns
                ' Nothing instead of raising an error, and nothing is saved.
                Dim item As WIA.ImageFile = dlg.ShowAcquireImage(WIA.WiaDeviceType.UnspecifiedDeviceType, WIA.WiaImageIntent.ColorIntent, WIA.WiaImageBias.MaximizeQuality, "{B96B3CAE-0728-11D3-9D7B-0000F81EF32E}", False, True, False)

                Dim sFilename As String


                If Not item Is Nothing Then
                    ' With no current folder, the user chooses a file name, starting in the
                    ' application directory. Cancelling leaves sFilename empty, which ends in the
                    ' "could not be saved" message.
                    If String.IsNullOrEmpty(Listview.path) = True Then
                        Using dl As New SaveFileDialog
                            dl.FileName = Listview.GetInsertPath(My.Application.Info.DirectoryPath, "New_ScannedImage.jpg", False, True)
                            dl.DefaultExt = ".jpg"
                            dl.Filter = GetLang("jpgFiles", "JPG-Dateien (*.JPG)|*.JPG", "general")

                            If dl.ShowDialog() = DialogResult.OK Then
                                sFilename = dl.FileName
                            Else
                                sFilename = ""
                            End If
                        End Using
                    Else
                        ' For a local folder the scan is written straight into it under a free
                        ' name from GetInsertPath. For an FTP folder it goes to a temporary file
                        ' first.
                        If Listview.FTPProps Is Nothing Then
                            sFilename = Listview.GetInsertPath(Listview.path, "New_ScannedImage.jpg", False, True)
                        Else

                            sFilename = ClsGlobal.getTmpFile("New_ScannedImage.jpg", "", "", False)
                        End If
                    End If
                    If Not String.IsNullOrEmpty(sFilename) Then
                        item.SaveFile(sFilename)
                        ' For FTP, the temporary file is read back as an image and handed to
                        ' InsertLVItem together with a server file name, then deleted. A failed
                        ' delete only shows a message.
                        If Listview.FTPProps IsNot Nothing Then
                            Using Str As New FileStream(sFilename, FileMode.Open)
                                ' Works on a clone, so setting File does not change the list's own
                                ' FTPProps.
                                Dim ftp = Listview.FTPProps.Clone
                                ftp.File = Listview.GetInsertPathFTP(Listview.FTPProps, "New_ScannedImage.jpg", False, True)
                                Listview.InsertLVItem(System.Drawing.Image.FromStream(Str), ftp, False, True, True, Nothing, Nothing, Nothing, True)
                                Str.Close()
                            End Using
                            Try
                                File.Delete(sFilename)
                            Catch ex As Exception
                                MsgBox(ex.Message)
                            End Try
                        End If
                    Else
                        MessageBox.Show(GetLang("FileCouldNotBeSaved", "Die Datei konnte nicht gespeichert werden!", Me), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If

            Catch ex As System.Runtime.InteropServices.COMException
                ' Known WIA error codes are shown by their WIAErrors name, through GetLang. If
                ' that display fails, the exception is logged and its raw message is shown.
                Select Case ex.ErrorCode

                    Case WIAErrors.WIA_S_NO_DEVICE_AVAILABLE
                        MessageBox.Show(GetLang("NoDeviceAbailable", "Kein Gerät verfügbar!", Me), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Case Else
                        Try
                            MessageBox.Show(GetLang([Enum].GetName(GetType(WIAErrors), ex.ErrorCode), [Enum].GetName(GetType(WIAErrors), ex.ErrorCode), Me), "COM Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)

                        Catch ex2 As Exception
                            Try
                                gLog.WriteException(ex, TraceEventType.Critical, clsErrorHandling.MakeErrText(ex, "frmMain.mnuWIAScan_Click", False))
                            Catch
                            End Try
                            MessageBox.Show(ex.Message)
                        End Try

                End Select
            Catch ex As Exception
                Try
                    gLog.WriteException(ex)
                Catch
                End Try
                MsgBox("Error!", MsgBoxStyle.OkOnly, Nothing)
            End Try
        Catch ex As Exception
            MsgBox(GetLang("WiaautMissing", "Die Com-Datei wiaut.dll ist nicht installiert!" & vbNewLine & "Sie könnten sie bei Microsoft herunterladen (http://www.microsoft.com/downloads/details.aspx?FamilyID=a332a77a-01b8-4de6-91c2-b7ea32537e29&DisplayLang=en)", Me))
        End Try
    End Sub


    ''' <summary>
    ''' Opens another database: it builds a dsPP bound to the data tree and the list, then switches
    ''' the form over to it.
    ''' </summary>
    Private Sub mnuOpenDatabase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpenDatabase.Click
        Try
            Dim sResult As String = Me.SelectDatabase("", False, True)
            If Not String.IsNullOrEmpty(sResult) Then
                Dim td As New clsPPData.dsPP(sResult, clsTVData, Listview)
                Dim i As Integer

                ' Removes checked entries that come from the old database. The index moves on only
                ' when nothing was removed, because RemoveAt shifts the later entries down.
                ' Example: [Data, File, Data] at i=0 removes Data to give [File, Data], moves past
                ' File to i=1, then removes Data, leaving [File].
                While i < Listview.ColChecked.Count
                    Dim obj = Listview.ColChecked.Item(i)
                    If TypeOf (obj.lvItem) Is clsPPData.clsPictureDataListview.DataLVItem Then
                        Listview.ColChecked.RemoveAt(i)
                    Else
                        i += 1
                    End If
                End While
                ' Runs before InitData replaces the data set.
                Call SaveChanges(True, False, -1, "", False, True)
                Call InitData(td)
                Call InitFav()
                ' A shown category belongs to the old database, so its items are cleared from the
                ' list.
                If Not Listview.Category Is Nothing Then Listview.Items.Clear()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Try
                gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Fills the search results in DBPP from the query dialog, switches the data tree into search
    ''' mode and reloads it. Then it selects the first result, or the root when there are none.
    ''' </summary>
    Private Sub mnuSearchDatabase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSearchDatabase.Click
        With frmQuery
            If .ShowDialog = DialogResult.OK Then
                DBPP.FilldsPPTSearch(.txtCategory.Text, .txtName.Text, .txtComment.Text, .txtDescription.Text, .dtCreatedFrom.Value, .dtCreatedTo.Value, .dtModifiedFrom.Value, .dtModifiedTo.Value, .dtCompare, False, .chkWholeWord.Checked, Nothing)
                clsTVData.SelSearch = True
                clsTVData.LoadData(Listview, 0L, "", "", True, False, False, False, False)
                If clsTVData.Nodes(0).Nodes.Count > 0 Then clsTVData.SelectedNode = clsTVData.Nodes(0).Nodes(0) Else If clsTVData.Nodes.Count > 0 Then clsTVData.SelectedNode = clsTVData.Nodes(0)
                ' Without results the root loads nothing, so the previous result leaves the list and the title.
                If clsTVData.Nodes(0).Nodes.Count = 0 Then Listview.Items.Clear() : Me.Text = GetLang("Category", "Kategorie ", Me) & " " & clsTVData.Nodes(0).Text

            End If

        End With
    End Sub

    ''' <summary>
    ''' Sets the flag that makes the selection handler return early while the list reports its menus
    ''' as disabled.
    ''' </summary>
    Private Sub Listview_EnableMenus(ByVal Sender As Object, ByVal e As clsPictureFTPListview.EnableMenusEventArgs) Handles Listview.EnableMenus
        _blnDontCallEnableMenus = Not e.enable
    End Sub

    ''' <summary>
    ''' Drops undo entries for unsaved items that belong neither to the shown category nor to the
    ''' current folder, and removes those items from the list view.
    ''' </summary>
    Private Sub mnuClearUndo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClearUndo.Click

        For i As Integer = 0 To Listview.colUnsavedItems.Count - 1
            ' The For bound is evaluated once, while RemoveAt below shrinks the collection, so
            ' this check ends the loop when the index runs past the end.
            If i > Listview.colUnsavedItems.Count - 1 Then

                Exit For
            End If

            Dim lvI = Listview.colUnsavedItems(i)
            Dim cat As clsPPData.dsPP.CategoriesRow = Nothing
            If TypeOf lvI.lvItem Is clsPPData.clsPictureDataListview.DataLVItem Then
                cat = CType(lvI.lvItem, clsPPData.clsPictureDataListview.DataLVItem).CatOPicsRow.CategoriesRow
            End If
            If cat Is Nothing OrElse Not cat Is Listview.Category Then
                ' Because of Option Compare Text, this path comparison ignores case.
                If IO.Path.GetDirectoryName(lvI.lvItem.Name) <> Listview.path Then
                    Dim b As Boolean = RemoveFromUndoRedo(lvI)
                    If b Then
                        Listview.colUnsavedItems.RemoveAt(i)
                        ' Steps back so the entry that moved into slot i after RemoveAt is not
                        ' skipped.
                        i -= 1
                        If Listview.VirtualMode Then
                            ' Removes the cache entry only when the slot at the item's index holds
                            ' this very item. VirtualListSize is then synced to the cache size.
                            If lvI.lvItem.Index >= 0 AndAlso lvI.lvItem.Index < Listview.myCache.Count AndAlso Listview.myCache(lvI.lvItem.Index) Is lvI.lvItem Then
                                Listview.myCache.RemoveAt(lvI.lvItem.Index)
                            End If
                            If Listview.ColSelected.Contains(lvI.lvItem.Name) Then
                                Listview.ColSelected.Remove(lvI.lvItem.Name)
                            End If
                            Listview.VirtualListSize = Listview.myCache.Count
                        ElseIf lvI.lvItem.ListView Is Listview Then
                            Listview.Items.RemoveAt(lvI.lvItem.Index)
                        End If
                    End If
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds the chosen parent category to the navigation history.
    ''' </summary>
    Private Sub clsTVData_ParentCategorySelected(ByVal sender As Object, ByVal e As clsPPData.clsPPDataTreeview.ParentCategorySelectEventArgs) Handles clsTVData.ParentCategorySelected
        gStatus = "frmMain.clsTV_FolderSelected Start"
        ' While the list is drawing or loading, messages are pumped once. If it is still busy
        ' afterwards, the selection is cancelled so the tree keeps its previous node.
        If IsDrawing > 0 OrElse (Listview.isLoading AndAlso Not clsTVData.SelPCat Is Nothing) Then
            DoEvents(0)
            If Listview.isLoading OrElse IsDrawing > 0 Then
                e.Cancel = True
                Exit Sub
            End If
        End If
        Try
            If Not _blnDontAddFolder Then
                ' Stores the selected image in the current history entry before the new entry is
                ' added, so going back can reselect it.
                If Folders.Count > 0 Then
                    If Not Listview.SelLVItem Is Nothing Then
                        Folders.Item(iFolder).selImagePath = Listview.SelLVItem.Name
                    End If
                End If
                gStatus = "frmMain.clsTV_FolderSelected addPathToFolders"
                ' History entries for parent categories are marked with a prefix plus the row ID,
                ' for example "#PCat#7" for ID 7.
                Call AddPathToFolders("#PCat#" & e.rowPCat.ID, Nothing)

            End If
        Catch ex As UnauthorizedAccessException
            MsgBox(ex.Message)
        Catch ex As Exception
            ' An access error wrapped as an inner exception is shown as a plain message, like a
            ' direct UnauthorizedAccessException. All other errors go to HandleError.
            If ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType Is GetType(UnauthorizedAccessException) Then
                MsgBox(ex.InnerException.Message)
            Else
                clsErrorHandling.HandleError(ex, "frmMain.clsTV_FolderSelected")
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Throws on purpose. gStatus is set first, so the recorded status names this handler.
    ''' </summary>
    Private Sub mnuThrowEx_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuThrowEx.Click
        gStatus = "frmMain.mnuThrowEx_Click Start"
        Throw New ApplicationException("Test Exception")
    End Sub

    ''' <summary>
    ''' A delete request from the list reuses the Delete menu handler.
    ''' </summary>
    Private Sub Listview_DeleteLVItems(ByVal Sender As Object, ByVal e As System.EventArgs) Handles Listview.DeleteLVItems
        mnuDelete_Click(Sender, e)
    End Sub

    ''' <summary>
    ''' Opens the donation page with the shell's default handler.
    ''' </summary>
    Private Sub mnuDonate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDonate.Click
        Process.Start("http://donate.example/project")
    End Sub

    Private Sub clsTV_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles clsTV.ParentChanged

    End Sub

    ''' <summary>
    ''' Creates a database by copying the EmptyDB template to the chosen file. File.Copy without
    ''' overwrite fails if that file exists; the message box then shows the error and no database is
    ''' opened.
    ''' </summary>
    Private Sub mnuNewDB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNewDB.Click
        Using dlg As New SaveFileDialog
            With dlg
                .DefaultExt = "sqlite"
                .CheckFileExists = False
                .CheckPathExists = True
                .Filter = GetLang("OpenDatabaseFilter", "SQLITE-Dateien (*.sqlite)|*.sqlite", Me)
            End With
            If dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
                Try
                    System.IO.File.Copy(EmptyDB, dlg.FileName)
                    Dim Td As New clsPPData.dsPP(dlg.FileName, clsTVData, Listview)
                    Call InitData(Td)
                    ' Stores the new path with SaveSetting only after the database has loaded
                    ' without error.
                    SaveSetting("PhotoPrinter", "Settings", "DBPath", dlg.FileName)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

            End If
        End Using
    End Sub

    ''' <summary>
    ''' Subscribes a new split tree to the same handlers as clsTVData. SplitTreeAdded and
    ''' SplitTreeRemoved are included, so trees split from the split tree are wired the same way.
    ''' </summary>
    Private Sub clsTVData_SplitTreeAdded(ByVal sender As Object, ByVal e As clsPPData.clsPPDataTreeview.SplitTreeAddedEventArgs) Handles clsTVData.SplitTreeAdded

        AddHandler e.NewTree.LoadFolder, AddressOf clsTVData_LoadFolder
        AddHandler e.NewTree.ParentCategorySelected, AddressOf clsTVData_ParentCategorySelected
        AddHandler e.NewTree.SplitTreeAdded, AddressOf clsTVData_SplitTreeAdded
        AddHandler e.NewTree.SplitTreeRemoved, AddressOf clsTVData_SplitTreeRemoved
        AddHandler e.NewTree.GotFocus, AddressOf clsTVData_GotFocus
    End Sub

    ''' <summary>
    ''' Removes exactly the handlers added for that tree, so a removed split tree no longer calls
    ''' into the form.
    ''' </summary>
    Private Sub clsTVData_SplitTreeRemoved(ByVal sender As Object, ByVal e As clsPPData.clsPPDataTreeview.SplitTreeAddedEventArgs) Handles clsTVData.SplitTreeRemoved
        RemoveHandler e.NewTree.LoadFolder, AddressOf clsTVData_LoadFolder
        RemoveHandler e.NewTree.ParentCategorySelected, AddressOf clsTVData_ParentCategorySelected
        RemoveHandler e.NewTree.SplitTreeAdded, AddressOf clsTVData_SplitTreeAdded
        RemoveHandler e.NewTree.SplitTreeRemoved, AddressOf clsTVData_SplitTreeRemoved
        RemoveHandler e.NewTree.GotFocus, AddressOf clsTVData_GotFocus
    End Sub
End Class
