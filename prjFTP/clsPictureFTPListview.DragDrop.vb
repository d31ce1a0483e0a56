' Adds server-aware delete, drag, drop and double-click handling to the picture list view. It
' falls back to the base list view whenever the item or the view is not tied to a server. Dragging
' packs selected server items as a list of FTPProps and everything else as FileDrop names.
' Dropping reads those two formats back, asks Copy or Move through the cmnuCopyMove menu, and then
' copies, moves or uploads into the folder under the cursor or into the view's own folder. The
' drop handler resets the shared CopyMove value to undefined and polls it while pumping messages,
' and it uploads a dropped bitmap only when neither list format succeeded.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsErrorHandling
Imports LibBrabeTro.clsFTPWebDav

Partial Public Class clsPictureFTPListview
    Inherits PictureListView.ucPictureListview

    ''' <summary>
    ''' Asks for confirmation, then deletes every selected server item through DeleteFTPLVItem and
    ''' hands any other selected items to the host through DeleteLVItems. Menus are disabled for the
    ''' whole run and re-enabled in Finally even when an error occurs.
    ''' </summary>
    Private Sub cMnuDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cMnuDelete.Click
        Dim bNonFTPItems As Boolean

        If Not SelLVItem Is Nothing Then
            ' The count in the prompt comes from ColSelected in virtual mode and from
            ' SelectedItems otherwise, which are the same collections the loops below walk.
            If MessageBox.Show(String.Format(GetLang("reallyDeleteFTP", "Möchten Sie wirklich {0} Dateien löschen?", Me), CStr(If(VirtualMode, ColSelected.Count, SelectedItems.Count))), "Delete", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                Try
                    RaiseEvent EnableMenus(Me, New EnableMenusEventArgs(False))

                    Dim EarlierActionUndo As clsUndo = Nothing

                    ' A shared undo entry is made only for multi-item deletes; with a single item,
                    ' DeleteFTPLVItem receives Nothing as its undo entry.
                    If (VirtualMode AndAlso ColSelected.Count > 1) OrElse (Not VirtualMode) AndAlso SelectedItems.Count > 1 Then
                        EarlierActionUndo = ClsGlobal.AddToUndo(_FTPProps, Nothing, GetLang("Delete", "Löschen", "general"), clsUndo.EnumActionType.Delete, SelLVItem, SelImagePath, Nothing, False, Nothing, "")
                    End If


                    If VirtualMode Then

                        ' The For limit is fixed when the loop starts, so as deletions shrink
                        ' ColSelected, the Exit For check below is what stops the loop before it
                        ' reads past the end.
                        For i As Integer = 0 To ColSelected.Count - 1
                            Dim obj As ListViewItem = ColSelected(i)

                            If TypeOf obj Is FTPLVItem Then
                                Call DeleteFTPLVItem(obj, EarlierActionUndo)
                                ' Stepping i back makes the next pass read the same index again,
                                ' which is where the following item sits once the deleted one has
                                ' left the selection.
                                i -= 1
                            Else
                                bNonFTPItems = True
                            End If

                            ' Example with two server items, assuming each delete drops one item
                            ' from the selection: at i=0 the item is deleted, i becomes -1 and the
                            ' count is 1, so there is no exit. At i=0 again the item is deleted, i
                            ' becomes -1 and the count is 0, so -1 >= -1 exits. A kept non-FTP
                            ' item is not revisited because i is not stepped back for it.
                            If i >= ColSelected.Count - 1 Then
                                Exit For
                            End If
                        Next
                    Else
                        ' Same walk and same exit rule as the virtual branch, over SelectedItems.
                        For i As Integer = 0 To Me.SelectedItems.Count - 1
                            Dim obj As ListViewItem = Me.SelectedItems(i)

                            If TypeOf obj Is FTPLVItem Then
                                Call DeleteFTPLVItem(obj, EarlierActionUndo)
                                i -= 1
                            Else
                                bNonFTPItems = True
                            End If

                            If i >= Me.SelectedItems.Count - 1 Then
                                Exit For
                            End If
                        Next
                    End If

                    ' Non-server items are left for the host to delete through the event; when
                    ' there are none, only OnScrollFinished(False) runs.
                    If bNonFTPItems Then
                        RaiseEvent DeleteLVItems(Me, New System.EventArgs)
                    Else
                        OnScrollFinished(False)
                    End If

                Catch ex As Exception
                    Call HandleError(ex, "")
                Finally
                    RaiseEvent EnableMenus(Me, New EnableMenusEventArgs(True))
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Splits the selection into server items, packed as their FTPProps, and everything else,
    ''' packed as FileDrop names. A server item whose image is already loaded but whose file
    ''' FileExists cannot find on the server goes into the FileDrop names instead.
    ''' </summary>
    Protected Overrides Sub Listview_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs)
        Dim data As DataObject
        Dim DragDropEffect As DragDropEffects
        ' Stays Nothing when no item lands in the name list, which is why every later use checks
        ' it for Nothing first.
        Dim file() As String = Nothing
        ' After the loops this holds the image of the last item looped over, and that image is
        ' reused below as the drag image.
        Dim imgTemp As Image = Nothing
        Dim ilen As Integer

        Dim looplist As List(Of FTPProps) = New List(Of FTPProps)

        If Me.VirtualMode Then
            For Each lvItem As ListViewItem In ColSelected
                imgTemp = CType(lvItem.Tag, LVItemProps).Img
                If TypeOf lvItem Is FTPLVItem AndAlso (imgTemp Is Nothing OrElse clsFTPWebDav.FileExists(CType(lvItem, FTPLVItem).FTPProps, "")) Then
                    looplist.Add(CType(lvItem, FTPLVItem).FTPProps)
                Else
                    ' The array grows by one slot per item: ReDim to index ilen, then ilen counts
                    ' the new slot, so after three items ilen is 3 and the array has indexes 0 to
                    ' 2.
                    ReDim Preserve file(ilen)
                    ilen += 1
                    file(ilen - 1) = lvItem.Name
                End If

            Next
        Else
            For Each lvItemobj As Object In Me.SelectedItems
                Dim lvItem As ListViewItem = CType(lvItemobj, ListViewItem)
                imgTemp = CType(lvItem.Tag, LVItemProps).Img
                If TypeOf lvItem Is FTPLVItem AndAlso (imgTemp Is Nothing OrElse clsFTPWebDav.FileExists(CType(lvItem, FTPLVItem).FTPProps, "")) Then
                    looplist.Add(CType(lvItem, FTPLVItem).FTPProps)
                Else
                    ReDim Preserve file(ilen)
                    ilen += 1
                    file(ilen - 1) = lvItem.Name
                End If

            Next
        End If

        ' No drag starts when the selection yields neither names nor server items.
        If (Not file Is Nothing AndAlso file.Length > 0) OrElse looplist.Count > 0 Then
            'Erstelle einen neuen Dataobjekt:

            If Not file Is Nothing AndAlso file.Length > 0 Then
                ' When names are present they become the FileDrop payload and the server list
                ' rides along under the FTPProps type key. Otherwise the data object carries only
                ' that key, which Listview_DragDrop checks with GetDataPresent(GetType(FTPProps)).
                data = New DataObject(DataFormats.FileDrop, file)
                If looplist.Count > 0 Then
                    data.SetData(GetType(FTPProps), looplist)
                End If
            Else
                data = New DataObject
                data.SetData(GetType(FTPProps), looplist)
            End If


            ' An image is attached when either list holds exactly one entry, so one name plus
            ' three server items still qualifies, and the image is always that of the last
            ' selected item.
            If (Not file Is Nothing AndAlso file.Length = 1) OrElse looplist.Count = 1 Then
                If Not imgTemp Is Nothing Then data.SetImage(imgTemp)
            End If

            'Start drag and drop:

            DragDropEffect = Me.DoDragDrop(data, DragDropEffects.Copy Or DragDropEffects.Move)

            ' DoDragDrop blocks until the drop ends, so the highlight reset and OnScrollFinished
            ' run after the target has finished its work.
            If Not _HighlightedLVItem Is Nothing Then _HighlightedLVItem.BackColor = Color.White

            OnScrollFinished(False)

            ' Only the FileDrop names are passed on for deletion after a Move; server items
            ' dragged along are not in that array.
            If DragDropEffect = DragDropEffects.Move Then
                'data was moved, so you may remove the item from the list

                RaiseDeleteFiles(Me, New DeleteFilesEventArgs(file))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles drops onto a view bound to a server folder; a view without _FTPProps defers to the
    ''' base list view. The target folder is that of the FTPLVItem under the cursor, or the view's
    ''' own folder when the cursor is over empty space or a non-FTP item.
    ''' </summary>
    Protected Overrides Sub Listview_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Dim FileList() As String
        Dim ptTemp As System.Drawing.Point
        Dim dragitem As FTPLVItem
        Dim droppeditem As FTPLVItem
        Dim Coll As New System.Collections.Specialized.StringCollection
        Dim sPath As String = ""
        Dim DeleteAlways As LibBrabeTro.dlgYesNoAlways.enumYesNoAlways

        dragitem = Nothing

        ' e.X and e.Y are screen coordinates, so they are converted to client coordinates before
        ' GetItemAt.
        ptTemp = PointToClient(New System.Drawing.Point(e.X, e.Y))

        droppeditem = TryCast(GetItemAt(ptTemp.X, ptTemp.Y), FTPLVItem)

        ' Stops the drag auto-scroll so the list does not keep moving while the Copy/Move menu is
        ' open.
        If TimerLV.Enabled Then
            m_iScrollDir = 0
            TimerLV.Enabled = False
            OnScrollFinished(False)
        End If


        If _FTPProps IsNot Nothing Then


            If gShutdown Then Exit Sub

            Dim LVItemFTPProps As FTPProps = If(droppeditem Is Nothing, FTPProps, droppeditem.FTPProps)
            ' This is the start time for the Copy/Move waits below. Every wait loop measures from
            ' this same start, so together they get about ten seconds after the drop.
            Dim dStart As Double = DateAndTime.Timer
            Dim bSuccess As Boolean = False

            If TimerLV.Enabled Then
                m_iScrollDir = 0
                TimerLV.Enabled = False
                OnScrollFinished(False)
            End If


            If e.Data.GetDataPresent(DataFormats.FileDrop, True) Then
                FileList = CType(e.Data.GetData(DataFormats.FileDrop, True), String())

                ' The path is the user name, an @ and the full server URI of the view's folder. It
                ' is replaced below by the dropped item's name when that name contains it and is
                ' an existing directory.
                path = String.Concat(FTPProps.Credentials.UserName, "@", FTPProps.FullUri.ToString)

                CopyMove = enumCopyMove.undefined
                If FileList.Length > 0 Then
                    cmnuCopyMove.Show(Me, PointToClient(New System.Drawing.Point(e.X, e.Y)))
                    cmnuCopyMove.BringToFront()

                    ' Pumps messages with DoEvents until CopyMove leaves undefined, the
                    ' application shuts down, or ten seconds have passed. On timeout CopyMove
                    ' stays undefined and the Select below refuses the drop.
                    Do Until CopyMove <> enumCopyMove.undefined
                        DoEvents(0)
                        If gShutdown Then Exit Sub
                        If DateAndTime.Timer - dStart > 10 Then Exit Do
                    Loop

                    If Not droppeditem Is Nothing AndAlso droppeditem.Name.IndexOf(path) <> -1 AndAlso ClsGlobal.DirectoryExists(droppeditem.Name) Then path = droppeditem.Name

                    Select Case CopyMove
                        Case enumCopyMove.Copy
                            ' Each name is looked up as an item key in this view, which finds
                            ' items dragged out of this same list by Listview_ItemDrag. Names that
                            ' are not found are treated as local files and uploaded to the target
                            ' folder.
                            For Each f As String In FileList
                                If VirtualMode Then
                                    dragitem = TryCast(myCache(f), FTPLVItem)
                                Else
                                    dragitem = TryCast(Items.Item(f), FTPLVItem)
                                End If

                                If Not dragitem Is Nothing Then
                                    ' Works on a clone so LVItemFTPProps stays unchanged for the
                                    ' remaining names.
                                    Dim NewFtpProps As FTPProps = LVItemFTPProps.Clone
                                    Try
                                        Copy(dragitem.FTPProps, NewFtpProps, True, Nothing, False, False)

                                    Catch ex As System.Net.WebException
                                        ' When the server copy fails but the item's image is
                                        ' already in memory, a list item is inserted from that
                                        ' image under the original file name in the destination
                                        ' instead. Without an image, the user only gets a message.
                                        If CType(dragitem.Tag, LVItemProps).Img IsNot Nothing Then
                                            NewFtpProps.File = dragitem.FTPProps.File
                                            InsertLVItem(CType(dragitem.Tag, LVItemProps).Img, NewFtpProps, False, True, False, Nothing, Nothing, Nothing, False)
                                            e.Effect = DragDropEffects.Copy
                                        Else
                                            MsgBox(String.Format(GetLang("CantCopyItem", "Kann Datei {0} nicht kopieren!", "general"), dragitem.FTPProps.File))
                                        End If
                                    End Try
                                Else
                                    UploadFile(f, LVItemFTPProps.ServerUri, LVItemFTPProps.Folder, LVItemFTPProps.Credentials, LVItemFTPProps.Passive, True, False)

                                End If
                                ' bSuccess is set for every name whether or not the copy or upload
                                ' worked, so the bitmap fallback below is skipped whenever this
                                ' branch handles at least one name.
                                bSuccess = True
                            Next f

                        Case enumCopyMove.Move
                            For Each f As String In FileList
                                If VirtualMode Then
                                    dragitem = TryCast(myCache(f), FTPLVItem)
                                Else
                                    dragitem = TryCast(Items.Item(f), FTPLVItem)
                                End If

                                If Not dragitem Is Nothing Then
                                    Dim NewFtpProps As FTPProps = LVItemFTPProps.Clone
                                    Try
                                        Move(dragitem.FTPProps, NewFtpProps, True, Nothing, False, False)
                                    Catch ex As System.Net.WebException
                                        If CType(dragitem.Tag, LVItemProps).Img IsNot Nothing Then
                                            NewFtpProps.File = dragitem.FTPProps.File
                                            InsertLVItem(CType(dragitem.Tag, LVItemProps).Img, NewFtpProps, False, True, False, Nothing, Nothing, Nothing, False)
                                            e.Effect = DragDropEffects.Move
                                        End If
                                    End Try
                                Else
                                    UploadFile(f, LVItemFTPProps.ServerUri, LVItemFTPProps.Folder, LVItemFTPProps.Credentials, LVItemFTPProps.Passive, True, False)
                                    ' The delete prompt is skipped once the user has answered
                                    ' always yes or always no, and that answer then holds for the
                                    ' remaining files of this drop. DeleteAlways is not reset in
                                    ' this branch, so it starts from the enum's default value.
                                    If DeleteAlways <> dlgYesNoAlways.enumYesNoAlways.alwaysno AndAlso DeleteAlways <> dlgYesNoAlways.enumYesNoAlways.alwaysyes Then
                                        Dim dlgAlert As New LibBrabeTro.dlgYesNoAlways
                                        Using dlgAlert
                                            DeleteAlways = dlgAlert.Alert(String.Format(GetLang("ReallyDelete", "Möchten Sie wirklich die Datei {0} löschen?", Me), f))
                                        End Using
                                    End If

                                    If DeleteAlways = dlgYesNoAlways.enumYesNoAlways.alwaysyes OrElse DeleteAlways = dlgYesNoAlways.enumYesNoAlways.yes Then
                                        ' RaiseDeleteFiles takes an array, so the single file is
                                        ' wrapped in a one-element array.
                                        Dim gelöschteDaten() As String = New String(0) {}
                                        gelöschteDaten(0) = f
                                        Call RaiseDeleteFiles(Me, New DeleteFilesEventArgs(gelöschteDaten))
                                    End If
                                End If
                            Next
                            bSuccess = True
                        ' If no answer came before the timeout, CopyMove is still undefined and
                        ' the drop is refused.
                        Case Else
                            e.Effect = DragDropEffects.None
                    End Select
                End If


            ElseIf e.Data.GetDataPresent(GetType(FTPProps)) Then
                Dim DestFTPProps As FTPProps = If(droppeditem Is Nothing, _FTPProps, droppeditem.FTPProps)

                ' This is the list that Listview_ItemDrag stored under the FTPProps type key.
                Dim DroppedList As List(Of FTPProps) = CType(e.Data.GetData(GetType(FTPProps)), List(Of FTPProps))

                path = String.Concat(_FTPProps.Credentials.UserName, "@", _FTPProps.FullUri.ToString)

                CopyMove = enumCopyMove.undefined

                cmnuCopyMove.Show(Me, PointToClient(New System.Drawing.Point(e.X, e.Y)))

                Do Until CopyMove <> enumCopyMove.undefined
                    DoEvents(0)
                    If gShutdown Then Exit Sub
                    If DateAndTime.Timer - dStart > 10 Then Exit Do
                Loop
                ' The answer restarts at undefined for every drop of server items. Once the user
                ' answers Always or Never, the remaining items are not prompted.
                DeleteAlways = dlgYesNoAlways.enumYesNoAlways.undefined

                Select Case CopyMove
                    Case enumCopyMove.Copy, enumCopyMove.Move
                        For Each dFTP As FTPProps In DroppedList
                            Try
                                ' An empty File marks a folder, which is copied with CopyDir;
                                ' otherwise a single file is copied with Copy.
                                If dFTP.File <> "" Then
                                    Copy(dFTP, DestFTPProps, True, Nothing, False, False)
                                Else
                                    CopyDir(dFTP, DestFTPProps, True, Nothing, False, False)
                                End If

                                ' For Move, the copy above has already run, and the Move or
                                ' MoveDir call follows only when the user answers yes or always
                                ' yes for this item.
                                If CopyMove = enumCopyMove.Move Then
                                    'Delete file from folder:
                                    If DeleteAlways <> dlgYesNoAlways.enumYesNoAlways.alwaysno AndAlso DeleteAlways <> dlgYesNoAlways.enumYesNoAlways.alwaysyes Then
                                        Dim dlgAlert As New LibBrabeTro.dlgYesNoAlways
                                        Using dlgAlert
                                            Dim ReallyDeleteItemMsg As String
                                            If dFTP.File <> "" Then
                                                ReallyDeleteItemMsg = String.Format(GetLang("ReallyDelete", "Möchten Sie wirklich die Datei {0} löschen?", Me), dFTP.FullUri.ToString)
                                            Else
                                                ReallyDeleteItemMsg = String.Format(GetLang("ReallyDeleteFolder", "Möchten Sie wirklich den Ordner {0} löschen?", Me), dFTP.FullUri.ToString)
                                            End If

                                            DeleteAlways = dlgAlert.Alert(ReallyDeleteItemMsg)
                                        End Using

                                    End If

                                    If DeleteAlways = dlgYesNoAlways.enumYesNoAlways.alwaysyes OrElse DeleteAlways = dlgYesNoAlways.enumYesNoAlways.yes Then
                                        If dFTP.File <> "" Then
                                            Move(dFTP, DestFTPProps, True, Nothing, False, False)
                                        Else
                                            MoveDir(dFTP, DestFTPProps, True, Nothing, False, False)
                                        End If
                                    End If
                                End If

                                ' Reached only when the calls above raised nothing. A failing item
                                ' shows a message or goes to HandleError, and the loop goes on
                                ' with the next item.
                                bSuccess = True
                            Catch ex As System.Net.WebException
                                MsgBox(String.Format(GetLang("CantCopyItem", "Kann Datei {0} nicht kopieren!", "general"), dFTP.File))
                            Catch ex As Exception
                                HandleError(ex, "Listview_DragDrop")
                            End Try

                        Next
                End Select
            End If

            ' Reached when neither list format produced a success, including when the menu timed
            ' out or every server item failed; the bitmap path then asks Copy or Move again.
            If Not bSuccess Then
                If e.Data.GetDataPresent(DataFormats.Bitmap, True) Then
                    path = path
                    CopyMove = enumCopyMove.undefined
                    Dim bmp As System.Drawing.Bitmap = CType(e.Data.GetData(DataFormats.Bitmap, True), System.Drawing.Bitmap)

                    ' Missing or zero-sized bitmaps are ignored and leave the drop effect
                    ' untouched.
                    If bmp Is Nothing = False AndAlso bmp.Width > 0 AndAlso bmp.Height > 0 Then

                        cmnuCopyMove.Show(Me, PointToClient(New System.Drawing.Point(e.X, e.Y)))

                        ' This wait shares dStart with the earlier one, so if the first menu
                        ' already used up the ten seconds, the loop exits at once and Case Else
                        ' refuses the drop.
                        Do Until CopyMove <> enumCopyMove.undefined
                            DoEvents(0)
                            If gShutdown Then Exit Sub
                            If DateAndTime.Timer - dStart > 10 Then Exit Do
                        Loop

                        If Not droppeditem Is Nothing Then
                            If Not droppeditem Is Nothing AndAlso droppeditem.Name.IndexOf(path) <> -1 AndAlso ClsGlobal.DirectoryExists(droppeditem.Name) Then path = droppeditem.Name
                        End If
                        ' The new file name goes on a clone, so LVItemFTPProps stays
                        ' unchanged.
                        Dim ftpCopy As FTPProps = LVItemFTPProps.Clone
                        Select Case CopyMove
                            Case enumCopyMove.Copy
                                ' The new file's name comes from GetInsertPathFTP with
                                ' NewDragedImage.jpg as the base. Copy and Move run the same
                                ' upload and insert and differ only in the drop effect reported
                                ' back.
                                ftpCopy.File = GetInsertPathFTP(LVItemFTPProps, "NewDragedImage.jpg", True, True)

                                clsFTPWebDav.UploadImage(bmp, ftpCopy)
                                InsertLVItem(ftpCopy, False, True, False, Nothing, Nothing, False, False)
                                e.Effect = DragDropEffects.Copy
                            Case enumCopyMove.Move
                                ftpCopy.File = GetInsertPathFTP(LVItemFTPProps, "NewDragedImage.jpg", True, True)

                                clsFTPWebDav.UploadImage(bmp, ftpCopy)
                                InsertLVItem(ftpCopy, False, True, False, Nothing, Nothing, False, False)
                                e.Effect = DragDropEffects.Move
                            Case Else
                                e.Effect = DragDropEffects.None
                        End Select
                    End If
                End If
            End If
        Else
            MyBase.Listview_DragDrop(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Opens the viewer for a server file or navigates into a server folder; non-FTP items go to
    ''' the base double-click handling.
    ''' </summary>
    Protected Overrides Sub ucPictureListView_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)
        If SelLVItem Is Nothing Then Exit Sub

        If TypeOf SelLVItem Is FTPLVItem Then
            Dim SelFTPProps As FTPProps = CType(SelLVItem, FTPLVItem).FTPProps
            'Mach es gleich rückgangig:
            SelLVItem.Checked = _SelLVItemChecked
            ' An item counts as a viewable file only when its ImageIndex is neither 0 nor 1 and it
            ' is either marked Normal in extFileInfo or already has a loaded image. Everything
            ' else is taken as a folder.
            If SelLVItem.ImageIndex <> 0 AndAlso SelLVItem.ImageIndex <> 1 AndAlso ((Not SelFTPProps.extFileInfo Is Nothing AndAlso SelFTPProps.extFileInfo.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.Normal) OrElse CType(SelLVItem.Tag, LVItemProps).Img IsNot Nothing) Then
                raiseStartViewer(Me, New StartViewerEventArgs(Items, _SelLVItem))
            Else
                'Folder selected
                Dim FTPFolderSelectedEventArgs As New clsFTPFolderTreeview.FTPFolderSelectedEventArgs(SelFTPProps)
                ' The folder choice is raised through the tvFTP tree view. A handler that sets
                ' Cancel causes the item to be deselected and _SelLVItem to be cleared here.
                tvFTP.RaiseFTPFolderSelected(sender, FTPFolderSelectedEventArgs)
                If FTPFolderSelectedEventArgs.Cancel Then
                    SelLVItem.Selected = False
                    _SelLVItem = Nothing
                End If
            End If
        Else
            MyBase.ucPictureListView_DoubleClick(sender, e)
            Exit Sub
        End If
    End Sub
End Class
