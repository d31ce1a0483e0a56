Option Compare Text

Imports System.Data.SQLite
Imports System.IO
Imports clsFolderTreeview
Imports PictureListView
Imports prjFTP
Imports clsPPData
Imports LibBrabeTro

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements LibBrabeTro.IFrmLang

#Region "Members"
    'Declare the MouseEventArgs, used to keep track of the mouse button state
    'on the doubleclick event.

    'Indicates which treeview has focus last.
    'True = Folders
    'False = Picturedata

    Dim _BlnSplitterJustMoved As Boolean

#End Region

#Region "Form Clipboard"
    ''' <summary>
    ''' Takes every entry in fdl in order and sends it to path, or to _curPath when path is empty.
    ''' blnCut or CopyOrMove = Move selects moving. CopySuccessful is set per entry, so after the
    ''' loop it holds the outcome of the last entry that set it.
    ''' </summary>
    Private Sub CopyOrMoveFiles(ByVal fdl As Specialized.StringCollection, ByVal blnCut As Boolean, Optional ByVal path As String = vbNullString, Optional ByRef CopySuccessful As Boolean = False, Optional ByVal CopyOrMove As ClsGlobal.enumCopyMove = ClsGlobal.enumCopyMove.Copy)
        ClsGlobal.gStatus = "frmMain CopyOrMoveFiles Start"
        Dim strAction As String
        Dim strNewFilename As String
        Dim enActionType As clsUndo.EnumActionType
        Dim strFile As String
        Dim colFile As Specialized.StringEnumerator
        Dim cUndo As clsUndo
        If String.IsNullOrEmpty(path) Then
            path = _curPath
        End If
        ' This is thrown before the Try, so it reaches the caller instead of HandleError, and the
        ' cursor and progress bar are left as they were.
        If String.IsNullOrEmpty(path) Then
            Throw New ApplicationException("path is empty or null!")
        End If
        Try
            ' Only a list of two or more entries gets a group undo entry, which is passed to each
            ' later AddToUndo call. With a single entry cUndo stays Nothing and its record stands
            ' alone.
            If fdl.Count > 1 Then
                ' A True blnCut means move even when CopyOrMove is Copy.
                If blnCut OrElse CopyOrMove = ClsGlobal.enumCopyMove.Move Then
                    strAction = GetLang("Move", "Verschieben", "general")
                    enActionType = clsUndo.EnumActionType.Move
                Else
                    strAction = GetLang("Copy", "Kopieren", "general")
                    enActionType = clsUndo.EnumActionType.Copy
                End If
                ClsGlobal.gStatus = "frmMain CopyOrMoveFiles " & strAction

                cUndo = AddToUndo("", "", strAction, enActionType, Listview.SelLVItem, Listview.SelImagePath, Nothing, True, Nothing, "")
            Else
                cUndo = Nothing
            End If
            Cursor = Cursors.WaitCursor

            gStatusProgressbar.Visible = True
            ' The bar counts entries. Only successful folder and disk-file operations advance it,
            ' guarded so Value never passes Maximum; skipped, failed or in-memory entries leave it
            ' short.
            gStatusProgressbar.Maximum = fdl.Count
            gStatusProgressbar.Value = gStatusProgressbar.Minimum
            colFile = fdl.GetEnumerator
            While colFile.MoveNext
                strFile = colFile.Current
                ' Folders are finished here. Both the success and failure paths use Continue
                ' While, so a folder never reaches the list view logic below.
                If ClsGlobal.DirectoryExists(strFile) Then
                    strNewFilename = IO.Path.Combine(path, IO.Path.GetFileName(strFile))

                    ' Copying "C:\a\Trip" into "D:\pics" first targets "D:\pics\Trip". Only if
                    ' that folder already exists does GetcopyDir choose the destination name.
                    If ClsGlobal.DirectoryExists(strNewFilename) Then
                        strNewFilename = ClsGlobal.GetcopyDir(path, IO.Path.GetFileName(strFile))
                    End If
                    Try
                        ClsGlobal.gStatus = "frmMain CopyOrMoveFiles CopyDirectory " & strFile
                        If blnCut OrElse CopyOrMove = ClsGlobal.enumCopyMove.Move Then
                            ' The False argument means an existing destination is not overwritten,
                            ' so a clash raises an exception that the Catch below reports.
                            My.Computer.FileSystem.MoveDirectory(strFile, strNewFilename, False)
                        Else
                            My.Computer.FileSystem.CopyDirectory(strFile, strNewFilename, False)
                        End If
                        If gStatusProgressbar.Value < gStatusProgressbar.Maximum Then
                            gStatusProgressbar.Value += 1
                        End If

                        CopySuccessful = True
                        If blnCut OrElse CopyOrMove = ClsGlobal.enumCopyMove.Move Then
                            strAction = GetLang("Move", "Verschieben", "general")
                            enActionType = clsUndo.EnumActionType.Move
                        Else
                            strAction = GetLang("Copy", "Kopieren", "general")
                            enActionType = clsUndo.EnumActionType.Copy
                        End If

                        ' A folder's undo record holds the new and the source path but no list
                        ' view item or selected image path.
                        AddToUndo(strNewFilename, "", strAction, enActionType, Nothing, Nothing, cUndo, False, Nothing, strFile)
                        Continue While

                    Catch ex As Exception
                        ' A failed folder only shows its message; the loop goes on with the next
                        ' entry.
                        CopySuccessful = False
                        MsgBox(ex.Message)
                        Continue While
                    End Try
                End If
                Dim LVItem As ListViewItem

                ' The list view collection is looked up by key, which here is the full source
                ' path; an entry with no matching item gives Nothing.
                LVItem = Listview.Items.Item(strFile)
                Dim LVItemProps As LVItemProps
                If LVItem IsNot Nothing Then
                    LVItemProps = CType(LVItem.Tag, LVItemProps)
                Else
                    LVItemProps = Nothing
                End If

                ' True for an image that has no file on disk but an image object in its list view
                ' tag. Such entries are handled only in the list view, and strFile is cleared so
                ' the disk step below is skipped; they add no undo record and do not advance the
                ' bar.
                If Not File.Exists(strFile) AndAlso LVItemProps IsNot Nothing AndAlso LVItemProps.Img IsNot Nothing Then
                    ' Only blnCut chooses renaming here. A call with CopyOrMove = Move but blnCut
                    ' False takes the insert branch.
                    If blnCut Then
                        ClsGlobal.gStatus = "frmMain CopyOrMoveFiles InsertLVItem by renaming"
                        LVItem.Name = Listview.GetInsertPath(path, IO.Path.GetFileName(strFile), False, False)
                        LVItemProps.Path = LVItem.Name
                        ' Entries filed under the old path in the unsaved and checked collections
                        ' get their FileName pointed at the new name.
                        If Listview.colUnsavedItems.Contains(strFile) Then
                            Listview.colUnsavedItems(strFile).FileName = LVItem.Name
                        End If
                        If Listview.ColChecked.Contains(strFile) Then
                            Listview.ColChecked(strFile).FileName = LVItem.Name
                        End If
                        Listview.SetLVToolTipText(LVItem)
                        LVItem.Tag = LVItemProps
                        strFile = ""
                        CopySuccessful = True
                    Else
                        ClsGlobal.gStatus = "frmMain CopyOrMoveFiles InserLVItem"
                        ' The two GetInsertPath flags are True only when CopyOrMove is Copy.
                        Listview.InsertLVItem(LVItemProps.Img, False, True, True, Nothing, Nothing,
                                                        Listview.GetInsertPath(path, IO.Path.GetFileName(strFile), CopyOrMove = ClsGlobal.enumCopyMove.Copy, CopyOrMove = ClsGlobal.enumCopyMove.Copy),
                                                        False)
                        strFile = ""
                        CopySuccessful = True
                    End If

                Else
                    ' Reached with an in-memory image only when the file also exists on disk,
                    ' since the branch above took the other case. Answering No keeps strFile, so
                    ' the on-disk version is copied without the unsaved changes.
                    If LVItemProps IsNot Nothing AndAlso LVItemProps.Img IsNot Nothing Then
                        If Windows.Forms.MessageBox.Show(String.Format(GetLang("ImageNotSaved", "Die Datei {0} hat ungespeicherte Änderungen! " & vbCrLf & "Möchten Sie das Bild abspeichern!", Me), strFile), "Image not saved!", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                            strFile = Listview.SaveLVItem(LVItem, True, False, -1, "", False)
                        End If
                    Else
                        ' An entry with neither a file nor an in-memory image is dropped without a
                        ' message.
                        If Not File.Exists(strFile) Then
                            strFile = ""
                        End If
                    End If
                End If

                ' VB treats Nothing as equal to "", so a Nothing returned by SaveLVItem also skips
                ' the disk step.
                If strFile <> "" Then

                    strNewFilename = IO.Path.Combine(path, IO.Path.GetFileName(strFile))

                    ' A name clash in the target folder is resolved by GetcopyPath before the
                    ' operation, since File.Move and File.Copy with overwrite False both throw if
                    ' the destination exists.
                    If File.Exists(strNewFilename) Then
                        strNewFilename = ClsGlobal.GetcopyPath(path, IO.Path.GetFileName(strFile), True)
                    End If
                    Try
                        ' The selected image path is read before the file operation and handed to
                        ' AddToUndo together with the list view selection read after it.
                        Dim index As Integer = Listview.SelLVItemIndex
                        Dim SelImagePath As String = Listview.SelImagePath
                        ClsGlobal.gStatus = "frmMain CopyOrMoveFiles File.Copy " & strFile
                        If blnCut OrElse CopyOrMove = ClsGlobal.enumCopyMove.Move Then
                            File.Move(strFile, strNewFilename)
                        Else
                            File.Copy(strFile, strNewFilename, False)
                        End If
                        If gStatusProgressbar.Maximum > gStatusProgressbar.Value Then
                            gStatusProgressbar.Value += 1
                        End If

                        CopySuccessful = True
                        If blnCut OrElse CopyOrMove = ClsGlobal.enumCopyMove.Move Then
                            strAction = GetLang("Move", "Verschieben", "general")
                            enActionType = clsUndo.EnumActionType.Move
                        Else
                            strAction = GetLang("Copy", "Kopieren", "general")
                            enActionType = clsUndo.EnumActionType.Copy
                        End If

                        AddToUndo(strNewFilename, "", strAction, enActionType, Listview.SelLVItem, SelImagePath, cUndo, False, Nothing, strFile)
                        ClsGlobal.SetStatusLabel(strFile & " " & GetLang("copied", "kopiert", Me))
                        ' Processes pending window messages between files, so the status label and
                        ' progress bar can repaint during a long list.
                        ClsGlobal.DoEvents(0)
                    Catch ex As Exception
                        MsgBox(ex.Message)
                        CopySuccessful = False
                    End Try
                End If
            End While

            ' The group undo entry is submitted only when its Subitems count is above zero, so a
            ' run where nothing was recorded leaves no empty entry.
            If cUndo IsNot Nothing AndAlso cUndo.Subitems.Count > 0 Then
                AddToUndo(cUndo, Nothing)
            End If
        Catch ex As Exception
            ' Errors from a single disk operation are caught per entry above; this handler gets
            ' the rest, such as failures in the list view steps, and ends the loop.
            clsErrorHandling.HandleError(ex, "frmMain CopyOrMoveFiles")
        Finally
            gStatusProgressbar.Visible = False
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Wraps a plain string array in a StringCollection and passes every argument through
    ''' unchanged.
    ''' </summary>
    Private Sub CopyOrMoveFiles(ByVal fdl As String(), ByVal blnCut As Boolean, Optional ByVal path As String = vbNullString, Optional ByRef CopySuccessful As Boolean = False, Optional ByVal CopyOrMove As ClsGlobal.enumCopyMove = ClsGlobal.enumCopyMove.Copy)
        Dim filedroplist As New Specialized.StringCollection
        filedroplist.AddRange(fdl)
        CopyOrMoveFiles(filedroplist, blnCut, path, CopySuccessful, CopyOrMove)
    End Sub

    ''' <summary>
    ''' In virtual mode only the items in myCache are selected. The flag _blnDontCallEnableMenus is
    ''' True only while items are being selected; afterwards one synthetic event for index 0 goes to
    ''' ListView_ItemSelectionChanged with the flag cleared.
    ''' </summary>
    Private Sub SelectAllToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SelectAllToolStripMenuItem.Click

        If Listview.VirtualMode = False Then
            If Listview.Items.Count > 0 Then
                _blnDontCallEnableMenus = True
                For Each LVI As ListViewItem In Listview.Items
                    LVI.Selected = True
                Next
                _blnDontCallEnableMenus = False
                Dim itm As New ListViewItemSelectionChangedEventArgs(Listview.Items.Item(0), 0, True)
                ListView_ItemSelectionChanged(sender, itm)
            End If
        Else
            If Listview.myCache.Count > 0 Then
                _blnDontCallEnableMenus = True
                For Each LVI As ListViewItem In Listview.myCache
                    LVI.Selected = True

                Next
                _blnDontCallEnableMenus = False
                Dim itm As New ListViewItemSelectionChangedEventArgs(Listview.myCache(0), 0, True)
                ListView_ItemSelectionChanged(sender, itm)

            End If
        End If
    End Sub

    Private Sub btnDirUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDirUp.Click
        If Listview.FTPProps Is Nothing AndAlso Listview.Category Is Nothing Then
            ' For a drive root such as "C:\", GetDirectoryName returns Nothing, which equals ""
            ' here, so nothing is loaded.
            If System.IO.Path.GetDirectoryName(_curPath) <> "" Then
                LoadListView(System.IO.Path.GetDirectoryName(_curPath))
            End If
        Else
            If Listview.FTPProps IsNot Nothing Then
                ' The clone lets the folder and server be changed without touching the list view's
                ' own FTPProps.
                Dim FTPProps As clsFTPWebDav.FTPProps = Listview.FTPProps.Clone()
                ' Expects PathAndQuery to end in "/" and to sit below the root. Example:
                ' "/pics/trip/" loses its last character to give "/pics/trip", the last "/" is at
                ' index 5, and Substring(0, 5) yields "/pics". The server root "/" has no parent.
                If FTPProps.FullUri.PathAndQuery.Length <= 1 Then Exit Sub
                Dim ParentFolder As String = FTPProps.FullUri.PathAndQuery.Substring(0, FTPProps.FullUri.PathAndQuery.Substring(0, FTPProps.FullUri.PathAndQuery.Length - 1).LastIndexOf("/"))

                FTPProps.ServerUri = New Uri(FTPProps.ServerUri.Scheme + Uri.SchemeDelimiter + FTPProps.ServerUri.Host)

                FTPProps.Folder = ParentFolder

                ' The parent folder is loaded by raising the tree's FTP folder-selected event, not
                ' by loading the list view directly.
                clsTV.RaiseFTPFolderSelected(sender, New clsFTPFolderTreeview.FTPFolderSelectedEventArgs(FTPProps))
            End If
        End If
    End Sub

    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        mnuDelete_Click(sender, e)
    End Sub

    Private Sub frmClip_ClipboardChanged(ByVal Sender As Object, ByVal e As ClipBoardEventArgs) Handles frmClip.ClipboardChanged
        ClsGlobal.gStatus = "frmMainfrmClip_ClipBoardChanged Start"
        ' During shutdown the Paste item is left as it is.
        If gShutdown Then Exit Sub

        Try
            If ClipboardHasPasteData() Then
                ClsGlobal.gStatus = "frmMainfrmClip_ClipBoardChanged SetPasteTrue"
                PasteToolStripMenuItem.Enabled = True
            Else
                ClsGlobal.gStatus = "frmMainfrmClip_ClipBoardChanged SetPasteFalse"
                PasteToolStripMenuItem.Enabled = False
            End If
        Catch ex As Exception
            ' A clipboard that cannot be read (what another program offers, under Mono) holds nothing to paste.
            ClsGlobal.gLog.WriteException(ex, Diagnostics.TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
            PasteToolStripMenuItem.Enabled = False
        End Try
        ClsGlobal.gStatus = "frmMainfrmClip_ClipBoardChanged Exit"
    End Sub
#End Region

    ''' <summary>
    ''' Works only in non-virtual mode. With checked items present, each is unchecked while
    ''' blnDontCallItemChecked is True and is removed from ColChecked by name. Listview_ItemChecked
    ''' then runs once, for the last item handled. With nothing checked, the selected items are
    ''' unchecked without that flag.
    ''' </summary>
    Private Sub mnuUncheck_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuUncheck.Click
        Dim LVI As ListViewItem = Nothing
        ClsGlobal.gStatus = "frmMain.mnuUncheck_Click Start"
        If Listview.VirtualMode = False Then
            Try
                _blnDontCallEnableMenus = True
                If Listview.CheckedItems.Count > 0 Then
                    Try
                        Listview.blnDontCallItemChecked = True
                        For Each LVI In Listview.CheckedItems
                            Dim blnChecked As Boolean = LVI.Checked
                            LVI.Checked = False
                            If blnChecked Then
                                ClsGlobal.gStatus = "frmMain.mnuUncheck_Click RemoveItemFromColChecked"

                                Listview.ColChecked.Remove(LVI.Name)
                                ' Recoloring needs a non-empty list path; otherwise BackColor is
                                ' left alone.
                                If Not String.IsNullOrEmpty(Listview.path) Then
                                    ' An item whose name contains the list path turns White, and
                                    ' any other turns YellowGreen. Unsaved items turn Cyan in both
                                    ' cases. IndexOf here is not affected by Option Compare Text.
                                    If LVI.Name.IndexOf(Listview.path) <> -1 Then
                                        If Listview.colUnsavedItems.Contains(LVI.Name) Then
                                            LVI.BackColor = Color.Cyan
                                        Else
                                            LVI.BackColor = Color.White
                                        End If
                                    Else
                                        If Listview.colUnsavedItems.Contains(LVI.Name) Then
                                            LVI.BackColor = Color.Cyan
                                        Else
                                            LVI.BackColor = Color.YellowGreen
                                        End If
                                    End If
                                End If

                            End If
                        Next
                    Finally
                        Listview.blnDontCallItemChecked = False
                        Listview_ItemChecked(Nothing, New System.Windows.Forms.ItemCheckedEventArgs(LVI))
                    End Try
                Else
                    For Each LVI In Listview.SelectedItems
                        LVI.Checked = False
                    Next
                End If
            Finally
                _blnDontCallEnableMenus = False
            End Try
            enableMenus()
        End If

    End Sub

    ''' <summary>
    ''' Only a right click changes anything; any click is kept in _lastMouseEvent. Xor with True
    ''' flips Checked.
    ''' </summary>
    Private Sub mnuDefaultApp_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles mnuDefaultApp.MouseDown

        Dim dontClose As Boolean = True
        _lastMouseEvent = e

        If (e.Button = System.Windows.Forms.MouseButtons.Right) Then
            ' Before this item is checked, every open-with item is unchecked, so at most this one
            ' stays checked.
            If mnuDefaultApp.Checked = False Then
                SetOpenWithMenuItemsUnchecked()
            End If
            mnuDefaultApp.Checked = mnuDefaultApp.Checked Xor dontClose

            If mnuDefaultApp.Checked = True Then
                ' Checking records "Default" and this item's name; unchecking clears both fields.
                _OpenWithDefaultApp = "Default"
                _OpenWithAutoMenu = mnuDefaultApp.Name
            Else
                _OpenWithDefaultApp = ""
                _OpenWithAutoMenu = ""
            End If
        End If

    End Sub

    Private Sub mnuOpenWithDefaultAutoStart_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuOpenWithDefaultAutoStart.Click
        Dim senderItem As ToolStripItem = CType(sender, ToolStripMenuItem).OwnerItem
        ' A click on the sub-item is replayed as a right click on its owner, which toggles the
        ' owner's check state.
        mnuDefaultApp_MouseDown(senderItem, New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.Right, 1, 1, 1, 0))
    End Sub

    Private Sub mnuOpenWithAutoStart_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim senderItem As ToolStripItem = CType(sender, ToolStripMenuItem).OwnerItem
        mnuOpenWithApp_MouseDown(senderItem, New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.Right, 1, 1, 1, 0))
    End Sub

    ''' <summary>
    ''' Separators are skipped because the cast to ToolStripMenuItem would fail on them.
    ''' </summary>
    Private Sub SetOpenWithMenuItemsUnchecked()
        Dim i As Integer
        Dim ToCheck As ToolStripMenuItem

        For i = 0 To mnuOpenWith.DropDownItems.Count - 1
            If Not TypeOf mnuOpenWith.DropDownItems.Item(i) Is ToolStripSeparator Then
                ToCheck = CType(mnuOpenWith.DropDownItems.Item(i), ToolStripMenuItem)
                ToCheck.Checked = False
            End If
        Next i

    End Sub

    Private Sub NewToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NewToolStripMenuItem.Click
        ' Acts only when the data tree was not the last one selected.
        If _blnDataTreeviewSelected = False Then
            Dim myUri As New System.Uri(clsTV.InitialDir)
            ' FTP, HTTP and HTTPS locations are passed to the tree's own add-folder handler, and
            ' the input box is not shown.
            If myUri.Scheme = System.Uri.UriSchemeFtp OrElse myUri.Scheme = System.Uri.UriSchemeHttp OrElse myUri.Scheme = System.Uri.UriSchemeHttps Then
                clsTV.CMnuAddFolder_Click(sender, e)
                Exit Sub
            End If
            Dim strNew As String = InputBox(ClsGlobal.GetLang("NewFolder", "Neuer Ordner", Me))
            ' A cancelled or empty input box does nothing, and a name that already exists is
            ' ignored without a message.
            If Not String.IsNullOrEmpty(strNew) Then
                If ClsGlobal.DirectoryExists(IO.Path.Combine(clsTV.InitialDir, strNew)) = False Then
                    Try
                        IO.Directory.CreateDirectory(IO.Path.Combine(clsTV.InitialDir, strNew))
                        ' Only a folder that was actually created gets a Create undo record; a
                        ' failure shows the exception message instead.
                        ClsGlobal.AddToUndo(IO.Path.Combine(clsTV.InitialDir, strNew), "", ClsGlobal.GetLang("Create", "Erstellen", "general"), clsUndo.EnumActionType.Create, Nothing, Nothing, Nothing, False, Nothing, "")
                    Catch ex As Exception
                        Windows.Forms.MessageBox.Show(ex.Message, "Error!", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
                    End Try

                End If
            End If
        End If
    End Sub

    Private Sub mnuVirtual_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuVirtual.CheckedChanged
        If mnuVirtual.Checked = True Then
            MsgBox(ClsGlobal.GetLang("VirtualExperimental", "Der virtuelle Modus ist experimentell!", "general"))
        End If

        ' Reloads the current view in the new mode. A local folder is reloaded with its selected
        ' image path read before LoadListView("") and written back after messages are processed.
        ' Categories and FTP folders are reloaded with CSByte(mnuVirtual.Checked), which is -1 for
        ' True and 0 for False.
        If Listview.Category Is Nothing AndAlso Listview.FTPProps Is Nothing Then
            Dim path As String = Listview.SelImagePath
            LoadListView("")
            ClsGlobal.DoEvents(0)
            Listview.SelImagePath = path
        Else
            If Not Listview.Category Is Nothing Then
                Dim parentcat As dsPP.ParentCategoriesRow = Listview.ParentCategory
                Listview.LoadCategory(parentcat, False, CSByte(mnuVirtual.Checked))
            Else
                Listview.LoadFTPDir(Listview.FTPProps, Listview.ShowSubFolders, CSByte(mnuVirtual.Checked))
            End If
        End If

    End Sub

    Private Sub SplitContainer_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles SplitContainer.MouseDown

    End Sub

    Private Sub SplitContainer_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles SplitContainer.MouseMove
        ' Shrinking and restoring SplitterWidth leaves the width as it was while still assigning
        ' the property twice, on the first mouse move after a splitter move.
        If _BlnSplitterJustMoved Then
            SplitContainer.SplitterWidth -= 1
            SplitContainer.SplitterWidth += 1
            _BlnSplitterJustMoved = False
        End If
    End Sub

    Private Sub SplitContainer_SplitterMoving(ByVal sender As Object, ByVal e As System.Windows.Forms.SplitterCancelEventArgs) Handles SplitContainer.SplitterMoving
        ' NoMoveHoriz is shown while dragging and replaced by the default cursor in SplitterMoved.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.NoMoveHoriz
    End Sub

    Private Sub SplitContainer_SplitterMoved(ByVal sender As Object, ByVal e As System.Windows.Forms.SplitterEventArgs) Handles SplitContainer.SplitterMoved
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        _BlnSplitterJustMoved = True
    End Sub

    Private Sub Listview_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Listview.GotFocus
        ' Focus on the list view marks neither tree as focused before the menus are refreshed.
        _tvIsSelected = False
        clsTVData.HasFocus = False
        enableMenus()
    End Sub

    Private Sub clsTVMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles clsTV.MouseDown
        If gShutdown Then Exit Sub
        ' Menus are disabled and re-enabled before _tvIsSelected is set, so that refresh still
        ' sees the previous selection state.
        DisableMenus(False, False)
        enableMenus()
        _tvIsSelected = True

        If (e.Button = Windows.Forms.MouseButtons.Right) Then
            ClsGlobal.DoEvents(0)
            Try
                If TypeOf clsTV.GetNodeAt(e.Location).Tag Is clsFTPWebDav.FTPProps Then
                    clsTV.ContextMenuStrip = clsTV.CMnuPPFTPFolder
                    Exit Sub
                ElseIf CStr(clsTV.GetNodeAt(e.Location).Tag) <> "ftp://" Then
                    clsTV.ContextMenuStrip = cmnuB
                Else
                    clsTV.ContextMenuStrip = Nothing
                End If
                Exit Sub
            Catch
            End Try
        End If
    End Sub

End Class
