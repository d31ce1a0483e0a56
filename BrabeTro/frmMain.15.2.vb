' Event handlers of the main form wire the menus, toolbar buttons, splitter, folder tree and
' picture list view to list loading, checking, folder creation and image viewing. Bulk operations
' raise _blnDontCallEnableMenus, and for checking also Listview.blnDontCallItemChecked, while they
' loop over items, then lower them and make one synthetic selection or check call followed by
' enableMenus. A right-click on an open-with menu entry stores the choice in _OpenWithDefaultApp
' and _OpenWithAutoMenu, and Listview_StartViewer reads those fields to decide how an item is
' opened. Option Compare Text makes the = and <> string comparisons here case-insensitive, though
' IndexOf calls are unaffected.
Option Compare Text
#Region "Option Statements"
Option Strict Off
Option Explicit On
#End Region

Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.IO
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports PictureListView
Imports prjFTP
Imports System.Drawing
Imports LibBrabeTro.clsFTPWebDav

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements LibBrabeTro.IFrmLang


    ''' <summary>
    ''' Selects every item, then makes one ItemSelectionChanged call for item 0 with the menu flag
    ''' already lowered, instead of relying on the events raised per item.
    ''' </summary>
    Private Sub SelectAllToolStripMenuItem_Click( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles SelectAllToolStripMenuItem.Click
        Dim lvItem As ListViewItem
        ' A ListView in virtual mode does not allow its Items collection to be enumerated, so the
        ' items kept in the control's myCache are selected instead.
        If Listview.VirtualMode = True Then
            If Listview.myCache.Count > 0 Then
                _blnDontCallEnableMenus = True
                For Each lvItem In Listview.myCache
                    lvItem.Selected = True
                Next
                _blnDontCallEnableMenus = False
                ListView_ItemSelectionChanged(sender, New ListViewItemSelectionChangedEventArgs(Listview.myCache.Item(0), 0, True))
            End If
        Else
            If Listview.Items.Count > 0 Then
                _blnDontCallEnableMenus = True
                For Each lvItem In Listview.Items
                    lvItem.Selected = True
                Next
                _blnDontCallEnableMenus = False
                ListView_ItemSelectionChanged(sender, New ListViewItemSelectionChangedEventArgs(Listview.Items.Item(0), 0, True))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves one folder up in whichever source the list view shows. If FTPProps and Category are
    ''' both Nothing, the local parent folder is loaded. If FTPProps is set, the parent folder is
    ''' selected through the tree. If only Category is set, nothing happens.
    ''' </summary>
    Private Sub btnDirUp_Click( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles btnDirUp.Click
        If Listview.FTPProps Is Nothing AndAlso Listview.Category Is Nothing Then
            ' At a drive root such as "C:\", GetDirectoryName returns Nothing, which VB treats as
            ' equal to "", so the list stays put. "C:\Pics\2010" loads "C:\Pics".
            If Path.GetDirectoryName(_curPath) <> "" Then
                LoadListView(Path.GetDirectoryName(_curPath))
            End If
        ElseIf (Not Listview.FTPProps Is Nothing) Then
            Dim newFTPPs As FTPProps = Listview.FTPProps.Clone
            ' The last character is dropped before searching so a trailing slash is not found.
            ' "/pics/2010/" becomes "/pics/2010", lastSlash is 5 and the target is "/pics". For
            ' the root "/", the substring is empty, the result is -1 and the handler exits.
            Dim lastSlash As Integer = newFTPPs.FullUri.PathAndQuery.Substring(0, newFTPPs.FullUri.PathAndQuery.Length - 1).LastIndexOf("/")
            If lastSlash = -1 Then Exit Sub
            Dim ftpDir As String = newFTPPs.FullUri.PathAndQuery.Substring(0, lastSlash)
            ' The server URI is rebuilt from the scheme and host only, so any port, user info or
            ' path in the old ServerUri is not carried into the new one.
            newFTPPs.ServerUri = New Uri(newFTPPs.ServerUri.Scheme & Uri.SchemeDelimiter & newFTPPs.ServerUri.Host)
            newFTPPs.Folder = ftpDir
            clsTV.RaiseFTPFolderSelected(sender, New clsFTPFolderTreeview.FTPFolderSelectedEventArgs(newFTPPs))
        End If
    End Sub


    Private Sub btnDelete_Click( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles btnDelete.Click
        ' The toolbar button and the menu entry share one delete routine.
        mnuDelete_Click(sender, e)

    End Sub


    ''' <summary>
    ''' Paste is enabled only when the clipboard holds files, an image, an FTPProps object or a
    ''' collection of FTP list view items. The gStatus strings trace how far the handler got, and
    ''' nothing is touched once shutdown has started.
    ''' </summary>
    Private Sub frmClip_ClipboardChanged( _
        ByVal Sender As System.Object, _
        ByVal e As LibBrabeTro.ClipBoardEventArgs) Handles frmClip.ClipboardChanged
        gStatus = "frmMainfrmClip_ClipBoardChanged Start"
        If gShutdown = True Then Return
        If Clipboard.ContainsFileDropList OrElse Clipboard.ContainsImage() OrElse _
           Clipboard.GetDataObject.GetDataPresent(GetType(FTPProps)) OrElse _
           Clipboard.GetDataObject.GetDataPresent(GetType(clsPictureFTPListview.clsColFTPLVItems)) Then
            gStatus = "frmMainfrmClip_ClipBoardChanged SetPasteTrue"
            PasteToolStripMenuItem.Enabled = True
        Else
            gStatus = "frmMainfrmClip_ClipBoardChanged SetPasteFalse"
            PasteToolStripMenuItem.Enabled = False
        End If
        gStatus = "frmMainfrmClip_ClipBoardChanged Exit"
    End Sub

    ''' <summary>
    ''' Unchecks every checked item, not just the selected ones, removes each from ColChecked by
    ''' name and resets its colour. Nothing is done in virtual mode.
    ''' </summary>
    Private Sub mnuUncheck_Click( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles mnuUncheck.Click
        Dim LVItem As ListViewItem = Nothing
        Dim wasChecked As Boolean
        gStatus = "frmMain.mnuUncheck_Click Start"
        If Listview.VirtualMode = True Then
            Exit Sub
        End If
        Try
            _blnDontCallEnableMenus = True

            If Listview.CheckedItems.Count > 0 Then
                Try
                    ' Per-item ItemChecked handling is switched off for the loop. The Finally
                    ' block turns it back on and raises ItemChecked once, even if the loop throws.
                    Listview.blnDontCallItemChecked = True
                    For Each LVItem In Listview.CheckedItems
                        wasChecked = LVItem.Checked
                        LVItem.Checked = False

                        If wasChecked Then
                            gStatus = "frmMain.mnuUncheck_Click RemoveItemFromColChecked"
                            Listview.ColChecked.Remove(LVItem.Name)
                            If Not String.IsNullOrEmpty(Listview.Path) Then
                                ' Items that are still unsaved turn Cyan. Otherwise an item whose
                                ' name contains the list's Path turns White, and any other item
                                ' turns YellowGreen.
                                If LVItem.Name.IndexOf(Listview.Path) <> -1 Then
                                    If Listview.colUnsavedItems.Contains(LVItem.Name) Then
                                        LVItem.BackColor = Color.Cyan
                                    Else
                                        LVItem.BackColor = Color.White
                                    End If
                                Else
                                    If Listview.colUnsavedItems.Contains(LVItem.Name) Then
                                        LVItem.BackColor = Color.Cyan
                                    Else
                                        LVItem.BackColor = Color.YellowGreen
                                    End If

                                End If
                            End If
                        End If
                    Next
                Finally
                    Listview.blnDontCallItemChecked = False
                    ' LVItem still holds the last item enumerated, so the single synthetic event
                    ' reports that item.
                    Listview_ItemChecked(Nothing, New ItemCheckedEventArgs(LVItem))
                End Try
            Else
                ' When nothing is checked, the selected items are unchecked one by one, with the
                ' normal ItemChecked events left active.
                For Each LVItem In Listview.SelectedItems
                    LVItem.Checked = False

                Next
            End If
        Finally
            _blnDontCallEnableMenus = False
        End Try
        enableMenus()
    End Sub

    ''' <summary>
    ''' A right-click toggles the default-application choice. Because newState is always True, the
    ''' Xor simply inverts Checked. When the entry was unchecked, all open-with entries are cleared
    ''' first, so at most this one ends up checked.
    ''' </summary>
    Private Sub mnuDefaultApp_MouseDown( _
        ByVal sender As System.Object, _
        ByVal e As System.Windows.Forms.MouseEventArgs) Handles mnuDefaultApp.MouseDown

        _lastMouseEvent = e
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Dim newState As Boolean
            newState = True
            If mnuDefaultApp.Checked = False Then
                SetOpenWithMenuItemsUnchecked()
            End If
            mnuDefaultApp.Checked = mnuDefaultApp.Checked Xor newState
            If mnuDefaultApp.Checked Then
                ' "Default" makes Listview_StartViewer go through mnuDefaultApp_Click, and an
                ' empty string sends it to its own handling of raw files and the internal viewer.
                _OpenWithDefaultApp = "Default"
                _OpenWithAutoMenu = mnuDefaultApp.Name
            Else
                _OpenWithDefaultApp = ""
                _OpenWithAutoMenu = ""
            End If
        End If
    End Sub

    Private Sub mnuOpenWithDefaultAutoStart_Click( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles mnuOpenWithDefaultAutoStart.Click
        ' Runs the same toggle path for the parent menu entry by passing OwnerItem as the sender
        ' and a synthetic right-button MouseEventArgs.
        mnuDefaultApp_MouseDown(CType(sender, ToolStripMenuItem).OwnerItem, New MouseEventArgs(System.Windows.Forms.MouseButtons.Right, 1, 1, 1, 0))
    End Sub

    ''' <summary>
    ''' This has no Handles clause, so it runs only when attached with AddHandler. It toggles the
    ''' owning open-with entry the same way.
    ''' </summary>
    Private Sub mnuOpenWithAutoStart_Click( _
      ByVal sender As System.Object, _
      ByVal e As System.EventArgs)
        mnuOpenWithApp_MouseDown(CType(sender, ToolStripMenuItem).OwnerItem, New MouseEventArgs(System.Windows.Forms.MouseButtons.Right, 1, 1, 1, 0))
    End Sub

    ''' <summary>
    ''' Clears the check mark on every open-with entry except separators. Under Option Strict Off,
    ''' each remaining entry is cast implicitly to ToolStripMenuItem, so any other item type there
    ''' would throw at runtime.
    ''' </summary>
    Private Sub SetOpenWithMenuItemsUnchecked()
        Dim iCounter As Integer
        Dim ctlMnu As ToolStripMenuItem

        For iCounter = 0 To mnuOpenWith.DropDownItems.Count - 1
            If Not TypeOf (mnuOpenWith.DropDownItems.Item(iCounter)) Is ToolStripSeparator Then
                ctlMnu = mnuOpenWith.DropDownItems.Item(iCounter)
                ctlMnu.Checked = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Acts only while the data tree view is not selected. For FTP, HTTP and HTTPS roots, folder
    ''' creation is delegated to the tree. Otherwise the user is asked for a name and the folder is
    ''' created under InitialDir.
    ''' </summary>
    Private Sub NewToolStripMenuItem_Click( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles NewToolStripMenuItem.Click
        Dim scheme As String
        Dim strFolder As String
        If _blnDataTreeviewSelected = False Then
            ' A local path such as "C:\Pics" parses to the "file" scheme, and an InitialDir that
            ' is not an absolute URI makes the Uri constructor throw.
            scheme = New Uri(clsTV.InitialDir).Scheme
            If scheme = Uri.UriSchemeFtp OrElse scheme = Uri.UriSchemeHttp OrElse scheme = Uri.UriSchemeHttps Then
                clsTV.CMnuAddFolder_Click(sender, e)
            Else
                strFolder = InputBox(GetLang("NewFolder", "Neuer Ordner", Me), , "")
                ' A cancelled or empty prompt, or a folder that already exists, ends the handler
                ' without a message. Only a successful creation is recorded for undo.
                If Not String.IsNullOrEmpty(strFolder) Then
                    If Not DirectoryExists(Path.Combine(clsTV.InitialDir, strFolder)) Then
                        Try
                            Directory.CreateDirectory(Path.Combine(clsTV.InitialDir, strFolder))
                            AddToUndo(Path.Combine(clsTV.InitialDir, strFolder), "", GetLang("Create", "Erstellen", "general"), clsUndo.EnumActionType.CreatedFolder)
                        Catch ex As Exception
                            MessageBox.Show(ex.Message, "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' This has no Handles clause. A normal folder view is reloaded while its selected image path
    ''' is kept. A category view is reloaded from its parent category, with mnuVirtual.Checked
    ''' passed as CSByte, which gives -1 for True and 0 for False.
    ''' </summary>
    Private Sub mnuVirtual_CheckedChanged( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs)
        Dim selImg As String
        Dim cat As clsPPData.dsPP.ParentCategoriesRow
        If Listview.Category Is Nothing = True Then
            selImg = Listview.SelImagePath
            loadListView("")
            ' Pending messages are processed before the saved selection is set back on the
            ' reloaded list.
            DoEvents()
            Listview.SelImagePath = selImg
        Else
            cat = Listview.ParentCategory
            Listview.LoadCategory(cat, , CSByte(mnuVirtual.Checked))
        End If

    End Sub

    Private Sub SplitContainer_MouseDown( _
        ByVal sender As System.Object, _
        ByVal e As System.Windows.Forms.MouseEventArgs) Handles SplitContainer.MouseDown

        Debug.Print("SplitterMouseDown")

    End Sub

    Private Sub SplitContainer_MouseMove( _
        ByVal sender As System.Object, _
        ByVal e As System.Windows.Forms.MouseEventArgs) Handles SplitContainer.MouseMove

        ' Once per splitter move, the first mouse move shrinks SplitterWidth by one and restores
        ' it. The width ends unchanged but is assigned twice, and then the flag is cleared.
        If _BlnSplitterJustMoved Then
            SplitContainer.SplitterWidth -= 1
            SplitContainer.SplitterWidth += 1
            _BlnSplitterJustMoved = False
        End If

    End Sub

    Private Sub SplitContainer_SplitterMoving( _
        ByVal sender As System.Object, _
        ByVal e As System.Windows.Forms.SplitterCancelEventArgs) Handles SplitContainer.SplitterMoving

        ' The drag cursor set here is put back to the default cursor in SplitterMoved, which also
        ' arms the flag that MouseMove reads.
        Cursor.Current = Cursors.NoMoveHoriz

    End Sub

    Private Sub SplitContainer_SplitterMoved( _
        ByVal sender As System.Object, _
        ByVal e As System.Windows.Forms.SplitterEventArgs) Handles SplitContainer.SplitterMoved

        Debug.Print(e.X & " " & e.Y)
        Cursor.Current = Cursors.Default
        _BlnSplitterJustMoved = True

    End Sub

    ''' <summary>
    ''' Focus moving to the list marks both trees as not active, so the menu state is rebuilt for
    ''' list operations.
    ''' </summary>
    Private Sub Listview_GotFocus( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles Listview.GotFocus
        _tvIsSelected = False
        clsTVData.HasFocus = False
        enableMenus()

    End Sub

    Private Sub clsTVMouseDown( _
        ByVal sender As System.Object, _
        ByVal e As System.Windows.Forms.MouseEventArgs) Handles clsTV.MouseDown
        ' Menus are disabled and then enabled again before the tree is marked as selected.
        If gShutdown Then Return
        DisableMenus()
        enableMenus()
        _tvIsSelected = True
        If e.Button = Windows.Forms.MouseButtons.Right Then
            DoEvents()
            Try
                If TypeOf (clsTV.GetNodeAt(e.Location).Tag) Is FTPProps Then
                    clsTV.ContextMenuStrip = clsTV.CMnuPPFTPFolder
                Else
                    If CStr(clsTV.GetNodeAt(e.Location).Tag) = "ftp://" Then
                        clsTV.ContextMenuStrip = Nothing
                    Else
                        clsTV.ContextMenuStrip = cmnuB
                    End If
                End If
            Catch
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Checks the selected items. With more than five selected, the work is done in one batch with
    ''' events suppressed. With five or fewer, each item is checked directly and the normal events
    ''' do the work. Nothing is done in virtual mode.
    ''' </summary>
    Private Sub mnuCheckSelected_Click( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles mnuCheckSelected.Click
        Dim LVItem As ListViewItem = Nothing
        Dim wasChecked As Boolean
        gStatus = "frmMain.mnuCheckSelected_Click Start"
        If Listview.VirtualMode = True Then
            Exit Sub
        End If
        Try
            _blnDontCallEnableMenus = True
            If Listview.SelectedItems.Count > 5 Then
                Try
                    Listview.blnDontCallItemChecked = True
                    For Each LVItem In Listview.SelectedItems
                        wasChecked = LVItem.Checked
                        ' Only items whose ImageIndex is not 0 and that are files, or are not
                        ' folders and have no matching directory, are checked, and only if they
                        ' have a listed picture extension or the raw extension while raw checking
                        ' is on.
                        If LVItem.ImageIndex <> 0 Then
                            If DirectCast(LVItem.Tag, LVItemProps).isFile OrElse _
                            (Not DirectCast(LVItem.Tag, LVItemProps).isFolder AndAlso _
                            Not DirectoryExists(LVItem.Name)) Then
                                ' The extension is lower-cased and given a trailing dot before the
                                ' search. "Foo.JPG" becomes ".jpg.", which is found. ".jp." is not
                                ' found, so a partial match is rejected. An empty extension is
                                ' excluded first.
                                If (System.IO.Path.GetExtension(LVItem.Name) <> "" AndAlso ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(System.IO.Path.GetExtension(LVItem.Name).ToLower() & ".") <> -1) OrElse _
                                (Listview.blnCheckRawItems AndAlso System.IO.Path.GetExtension(LVItem.Name).ToLower() = Listview.RawExtension) Then
                                    LVItem.Checked = True
                                End If
                            End If
                        End If
                        If Not wasChecked AndAlso LVItem.Checked Then
                            gStatus = "frmMain.mnuCheckSelected_Click AddItemToColChecked " & LVItem.Name
                            Dim lvItemChecked As New clsCol.CheckedItem
                            lvItemChecked.lvItem = LVItem
                            ' An item whose name is already in ColChecked is not added again and
                            ' keeps its colour.
                            If Not Listview.ColChecked.Contains(lvItemChecked.lvItem.Name) Then
                                ' Thumbnails are copied only when ImageIndex is above 1. If an
                                ' image lookup fails, the error is logged and the item is still
                                ' added without that image.
                                If lvItemChecked.lvItem.ImageIndex > 1 Then
                                    Try
                                        lvItemChecked.smallImage = Listview.SmallImageList.Images.Item(lvItemChecked.lvItem.ImageIndex)
                                        lvItemChecked.largeImage = Listview.LargeImageList.Images.Item(lvItemChecked.lvItem.ImageIndex)
                                    Catch ex As Exception
                                        gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "frmMain.mnuCheckSelected_Click"))
                                    End Try
                                End If
                                lvItemChecked.lvItemProps = DirectCast(lvItemChecked.lvItem.Tag, LVItemProps)
                                lvItemChecked.FileName = lvItemChecked.lvItem.Name
                                Listview.ColChecked.Add(lvItemChecked)
                                If Not String.IsNullOrEmpty(Listview.Path) Then
                                    ' A name containing the list's Path turns Yellow, and any
                                    ' other name turns Violet. When Path is empty, the colour is
                                    ' left alone.
                                    If LVItem.Name.IndexOf(Listview.Path) <> -1 Then
                                        LVItem.BackColor = Color.Yellow
                                    Else
                                        LVItem.BackColor = Color.Violet
                                    End If
                                End If
                            End If
                        End If
                    Next

                Finally
                    Listview.blnDontCallItemChecked = False
                    Listview_ItemChecked(Nothing, New ItemCheckedEventArgs(LVItem))

                End Try
            Else
                For Each LVItem In Listview.SelectedItems
                    LVItem.Checked = True
                Next
            End If
        Finally
            _blnDontCallEnableMenus = False
        End Try
        enableMenus()

    End Sub


    ''' <summary>
    ''' Opens the item the user activated. A stored open-with choice wins: "Default" goes through
    ''' mnuDefaultApp_Click, and any other value is treated as the path of a program. With no choice
    ''' stored, raw files go to their shell association and everything else goes to the internal
    ''' viewer.
    ''' </summary>
    Private Sub Listview_StartViewer( _
        ByVal Sender As System.Object, _
        ByRef e As PictureListView.ucPictureListview.StartViewerEventArgs) Handles Listview.StartViewer
        Dim ProcIncrease As System.Diagnostics.Process
        Dim myException As Exception

        If _OpenWithDefaultApp <> "" Then
            If _OpenWithDefaultApp = "Default" Then
                mnuDefaultApp_Click(Me, New EventArgs)
            Else
                If Not File.Exists(_OpenWithDefaultApp) Then
                    MessageBox.Show(GetLang("AppNotFound", "Die Anwendung wurde nicht gefunden!", Me), "File Error!", MessageBoxButtons.OK, MessageBoxIcon.Information)

                Else
                    If Not Listview.SelLVItem Is Nothing Then
                        Me.Cursor = Cursors.WaitCursor
                        Try
                            ' The external program receives the list's SelLVItem rather than
                            ' e.LVItem. The name is wrapped in quotes so paths with spaces arrive
                            ' as one argument.
                            ProcIncrease = System.Diagnostics.Process.Start(_OpenWithDefaultApp, """" & Listview.SelLVItem.Name & """")
                            Me.Cursor = Cursors.Default
                        Catch ex As Exception
                            myException = ex
                            MsgBox(myException.Message)
                        Finally
                            Me.Cursor = Cursors.Default
                        End Try
                    End If
                End If
            End If
        Else
            ' Starting the file name itself through the shell opens a raw file with whatever
            ' program is registered for its extension.
            If Path.GetExtension(e.LVItem.Name).ToLower = _RawExt Then
                Try
                    Me.Cursor = Cursors.WaitCursor
                    ProcIncrease = System.Diagnostics.Process.Start(e.LVItem.Name)
                    Me.Cursor = Cursors.Default
                Catch ex As Exception
                    myException = ex
                    MsgBox(myException.Message)
                Finally
                    Me.Cursor = Cursors.Default
                End Try
            Else
                ' A viewer is created when there is none or when the old one is being disposed.
                ' The new instance is handed to frmResizePictures and modGrafics, so all three use
                ' the same window.
                If _frmViewer Is Nothing OrElse _frmViewer.Disposing Then
                    _frmViewer = New frmViewer
                    _frmViewer.lFrmMain = Me
                    My.Forms.frmResizePictures._frmViewer = _frmViewer
                    modGrafics._frmViewer = _frmViewer

                End If
                _frmViewer.UcpB.Pbox.Dock = System.Windows.Forms.DockStyle.None
                _frmViewer.AutoScroll = False
                _frmViewer.UcpB.AutoScroll = True

                ' The FitToPrint setting is read back, falling back to the current check state.
                ' The string result is converted implicitly because Option Strict is Off.
                _frmViewer.mnuFitToPrint.Checked = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "FitToPrint", _frmViewer.mnuFitToPrint.Checked)
                _frmViewer.Show()
                _frmViewer.BringToFront()
                ' TopMost is held only while the image loads, which lifts the viewer above other
                ' windows without pinning it on top afterwards.
                _frmViewer.TopMost = True
                Application.DoEvents()
                _frmViewer.LoadImage(e.LVItem.Index)
                _frmViewer.TopMost = False
            End If
        End If

    End Sub

    Private Sub cmnuCopy_Click( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles cmnuCopy.Click
        ' These three handlers only record the chosen action in CopyMove, and none of them copies
        ' or moves anything itself.
        CopyMove = ClsGlobal.enumCopyMove.copy
    End Sub

    Private Sub cmnuMove_Click( _
    ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles cmnuMove.Click
        CopyMove = ClsGlobal.enumCopyMove.move
    End Sub

    Private Sub cmnuCopyMoveCancel_Click( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles cmnuCopyMoveCancel.Click
        CopyMove = ClsGlobal.enumCopyMove.cancel
    End Sub

    ''' <summary>
    ''' This has no Handles clause. The user is warned first, then the multitasking form is shown
    ''' modally.
    ''' </summary>
    Private Sub mnuMultiTask_Click( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs)

        MessageBox.Show(GetLang("MultiTaskingMayNotWork", "Achtung! Das Multitasking funktioniert nicht auf allen Rechnern!", "general"), "Multitasking", MessageBoxButtons.OK, MessageBoxIcon.Information)
        My.Forms.frmMultitask.ShowDialog()

    End Sub


End Class
