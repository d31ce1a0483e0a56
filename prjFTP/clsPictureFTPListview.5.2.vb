' Extends the picture list view so that items backed by FTP (FTPLVItem with its FTPProps) can be
' deleted, dragged out, dropped onto and opened, while other items fall back to events or to the
' base class handlers. Every handler reads the selection from ColSelected in virtual mode and from
' SelectedItems otherwise. Drop handling shows the cmnuCopyMove menu and pumps DoEvents until the
' shared CopyMove field leaves enum_NONE, giving up after 10 seconds. The shared path field is
' reset and sometimes redirected to a folder item during drops. Menus are disabled only for the
' span of a delete.
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.LibGALVAZOLangResources
Imports LibBrabeTro.clsErrorHandling
Imports LibBrabeTro.clsFTPWebDav
Imports System
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Windows.Forms
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports PictureListView

Partial Public Class clsPictureFTPListview
    Inherits PictureListView.ucPictureListview

    ''' <summary>
    ''' Asks for confirmation, deletes FTP items one by one through DeleteFTPLVItem, and hands any
    ''' non-FTP items to listeners through a single DeleteLVItems event.
    ''' </summary>
    Private Sub cMnuDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cMnuDelete.Click
        If Me.SelLVItem Is Nothing Then Return
        ' The count shown in the prompt comes from the same collection the loops below walk.
        ' Declining exits before the Try, so menus are never disabled in that case.
        If MessageBox.Show(String.Format(GetLang("reallyDeleteFTP", "Möchten Sie wirklich {0} Dateien löschen?", Me), CStr(If(Me.VirtualMode, Me.ColSelected.Count, Me.SelectedItems.Count))), "Delete", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) <> Windows.Forms.DialogResult.Yes Then Exit Sub
        Dim bMustCallDeleteEvent As Boolean
        Dim ui As clsUndo = Nothing
        Try
            RaiseEvent EnableMenus(Me, New EnableMenusEventArgs(False))
            ' An undo entry is created only when more than one item is selected. With a single
            ' item, ui stays Nothing and Nothing is what DeleteFTPLVItem receives.
            If (Me.VirtualMode AndAlso Me.ColSelected.Count > 1) OrElse (Not Me.VirtualMode AndAlso Me.SelectedItems.Count > 1) Then
                ui = ClsGlobal.AddToUndo(_FTPProps, Nothing, GetLang("Delete", "Löschen"), clsUndo.EnumActionType.eDelete, SelLVItem, SelImagePath)
            End If
            If Me.VirtualMode Then
                For Each lvi As ListViewItem In Me.ColSelected
                    If TypeOf lvi Is FTPLVItem Then
                        DeleteFTPLVItem(CType(lvi, FTPLVItem), ui)
                    Else
                        ' Non-FTP items are not deleted here. The flag makes the event below fire
                        ' once for all of them.
                        bMustCallDeleteEvent = True
                    End If
                Next
            Else
                For Each lvi As ListViewItem In Me.SelectedItems
                    If TypeOf lvi Is FTPLVItem Then
                        DeleteFTPLVItem(CType(lvi, FTPLVItem), ui)
                    Else
                        bMustCallDeleteEvent = True
                    End If
                Next
            End If
            ' When the selection holds both kinds of item, FTP ones are deleted above and the
            ' event covers the rest, so OnScrollFinished is skipped.
            If bMustCallDeleteEvent Then
                RaiseEvent DeleteLVItems(Me, New EventArgs)
            Else
                Me.OnScrollFinished(False)
            End If
        Catch ex As Exception
            HandleError(ex)
        Finally
            ' Runs on success and on error, so menus are always re-enabled after the disable
            ' above.
            RaiseEvent EnableMenus(Me, New EnableMenusEventArgs(True))
        End Try
    End Sub

    ''' <summary>
    ''' Splits the selection into FTPProps entries, sent as a list under the FTPProps type key, and
    ''' plain names, sent as a FileDrop array, then starts a drag carrying both.
    ''' </summary>
    Protected Overrides Sub Listview_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs)
        Dim strArr() As String = Nothing
        Dim l As Integer
        Dim img As Image = Nothing
        Dim ftpLi As New List(Of FTPProps)
        If Me.VirtualMode Then
            For Each li As ListViewItem In Me.ColSelected
                ' img is overwritten on each pass, so after the loop it holds the image of the
                ' last selected item.
                img = CType(li.Tag, LVItemProps).Img
                ' An FTP item goes into the FTP list when it has no image or when FileExists
                ' succeeds. An FTP item with an image whose check fails is sent by its Name, like
                ' a local file.
                If TypeOf li Is FTPLVItem AndAlso (img Is Nothing OrElse clsFTPWebDav.FileExists(CType(li, FTPLVItem).FTPProps)) Then
                    ftpLi.Add(CType(li, FTPLVItem).FTPProps)
                Else
                    ' Grows the array by one slot per name. After two names, l is 2 and indices 0
                    ' and 1 are filled.
                    ReDim Preserve strArr(l)
                    l += 1
                    strArr(l - 1) = li.Name
                End If
            Next
        Else
            For Each li As ListViewItem In Me.SelectedItems
                img = CType(li.Tag, LVItemProps).Img
                If TypeOf li Is FTPLVItem AndAlso (img Is Nothing OrElse clsFTPWebDav.FileExists(CType(li, FTPLVItem).FTPProps)) Then
                    ftpLi.Add(CType(li, FTPLVItem).FTPProps)
                Else
                    ReDim Preserve strArr(l)
                    l += 1
                    strArr(l - 1) = li.Name
                End If
            Next
        End If

        If (Not strArr Is Nothing AndAlso strArr.Length > 0) OrElse ftpLi.Count > 0 Then
            Dim eRet As DragDropEffects
            Dim da As DataObject
            If Not strArr Is Nothing AndAlso strArr.Length > 0 Then
                da = New DataObject(DataFormats.FileDrop, strArr)
                If ftpLi.Count > 0 Then da.SetData(GetType(FTPProps), ftpLi)
            Else
                da = New DataObject
                da.SetData(GetType(FTPProps), ftpLi)
            End If
            ' A drag image is attached when either group holds exactly one entry. The image used
            ' is the one from the last item iterated.
            If (Not strArr Is Nothing AndAlso strArr.Length = 1) OrElse ftpLi.Count = 1 Then
                If Not img Is Nothing Then da.SetImage(img)
            End If
            ' DoDragDrop blocks until the drop completes, so the cleanup below runs after the
            ' target has handled it.
            eRet = Me.DoDragDrop(da, DragDropEffects.Move Or DragDropEffects.Copy)
            If Not _HighlightedLVItem Is Nothing Then _HighlightedLVItem.BackColor = Color.White
            Me.OnScrollFinished(False)
            ' A Move result raises RaiseDeleteFiles with only the plain-name array. FTP entries
            ' are not part of it.
            If eRet = DragDropEffects.Move Then
                Me.RaiseDeleteFiles(Me, New DeleteFilesEventArgs(strArr))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles three kinds of payload in order: a FileDrop list, an FTPProps list from this
    ''' control, and a bitmap fallback that runs only if neither set mDone. Without _FTPProps the
    ''' base handler is used.
    ''' </summary>
    Protected Overrides Sub Listview_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Dim a() As String
        Dim mDone As Boolean
        Dim mouse_loc As Point
        mouse_loc = Me.PointToClient(New Point(e.X, e.Y))
        ' This is the FTP item under the cursor, or Nothing when the cursor is over empty space or
        ' a non-FTP item.
        Dim tiz As FTPLVItem = TryCast(Me.GetItemAt(mouse_loc.X, mouse_loc.Y), FTPLVItem)
        ' Stops auto-scrolling that may have started while dragging near an edge.
        If TimerLV.Enabled Then
            Me.m_iScrollDir = 0
            TimerLV.Enabled = False
            Me.OnScrollFinished(False)
        End If
        If Not _FTPProps Is Nothing Then
            If ClsGlobal.gShutdown = True Then Exit Sub
            ' Dropping onto an item targets that item's location. Otherwise the drop targets the
            ' view's own location.
            Dim cProps As FTPProps = If(tiz Is Nothing, Me.FTPProps, tiz.FTPProps)
            ' Start time for the 10-second wait loops below.
            Dim t As Double = DateAndTime.Timer
            mDone = False
            If TimerLV.Enabled Then
                Me.m_iScrollDir = 0
                TimerLV.Enabled = False
                Me.OnScrollFinished(False)
            End If
            If e.Data.GetDataPresent(DataFormats.FileDrop, True) Then
                a = CType(e.Data.GetData(DataFormats.FileDrop, True), String())

                path = FTPProps.FullUri.ToString
                ' CopyMove must be reset before the menu opens. The wait loop relies on the menu's
                ' handler changing it.
                CopyMove = enumCopyMove.enum_NONE
                If a.Length > 0 Then
                    Me.cmnuCopyMove.Show(Me, Me.PointToClient(New Point(e.X, e.Y)))
                    Me.cmnuCopyMove.BringToFront()
                    ' DoEvents lets the menu click be processed. After more than 10 seconds
                    ' without a choice, CopyMove stays enum_NONE and Case Else sets the effect to
                    ' None.
                    Do While CopyMove = enumCopyMove.enum_NONE
                        ClsGlobal.DoEvents()
                        If ClsGlobal.gShutdown = True Then Exit Sub
                        If DateAndTime.Timer - t > 10 Then Exit Do
                    Loop
                    ' Redirects the shared path field to the hovered item when its name contains
                    ' path and DirectoryExists confirms it.
                    If Not tiz Is Nothing AndAlso tiz.Name.IndexOf(path) <> -1 Then
                        If ClsGlobal.DirectoryExists(tiz.Name) Then
                            path = tiz.Name
                        End If
                    End If


                    Select Case CopyMove
                        Case enumCopyMove.enumCopy
                            Dim tizC As FTPLVItem
                            ' Each dropped name is looked up by key in MyCache or Items. A miss
                            ' means the file came from outside and is uploaded. A hit means the
                            ' item came from this list and is copied to a clone of the target.
                            For Each s As String In a
                                If Me.VirtualMode Then
                                    tizC = TryCast(MyCache(s), FTPLVItem)
                                Else
                                    tizC = TryCast(Me.Items(s), FTPLVItem)
                                End If
                                If tizC Is Nothing Then
                                    UploadFile(s, cProps.ServerUri, cProps.Folder, cProps.Credentials, cProps.Passive, True)
                                Else
                                    ' Cloning keeps cProps unchanged across iterations.
                                    Dim fp As FTPProps = cProps.Clone
                                    Try
                                        Copy(tizC.FTPProps, fp)
                                    Catch ex As WebException
                                        If CType(tizC.Tag, LVItemProps).Img IsNot Nothing Then
                                            fp.File = tizC.FTPProps.File
                                            InsertLVItem(CType(tizC.Tag, LVItemProps).Img, fp, False, True)
                                            e.Effect = DragDropEffects.Copy
                                        Else
                                            MsgBox(String.Format(GetLang("CantCopyItem", "Kann Datei {0} nicht kopieren!"), tizC.FTPProps.File))
                                        End If
                                    End Try
                                End If
                                ' Set on every pass, even after a failure, so the bitmap fallback
                                ' never runs once a name was handled.
                                mDone = True
                            Next
                        Case enumCopyMove.enumMove
                            Dim tizM As FTPLVItem
                            ' Starts at the enum's default value. The prompt is shown for each
                            ' file until the user picks eYesAll or eNoAll, which then hold for the
                            ' rest of the loop.
                            Dim retYNA As dlgYesNoAlways.enumYesNoAlways
                            For Each s As String In a
                                If Me.VirtualMode Then
                                    tizM = TryCast(MyCache(s), FTPLVItem)
                                Else
                                    tizM = TryCast(Me.Items(s), FTPLVItem)
                                End If
                                If tizM Is Nothing Then
                                    UploadFile(s, cProps.ServerUri, cProps.Folder, cProps.Credentials, cProps.Passive, True)
                                    If retYNA <> dlgYesNoAlways.enumYesNoAlways.eYesAll AndAlso retYNA <> dlgYesNoAlways.enumYesNoAlways.eNoAll Then
                                        Using dlgYNA As New dlgYesNoAlways
                                            retYNA = dlgYNA.Alert(String.Format(GetLang("ReallyDelete", "Möchten Sie wirklich die Datei {0} löschen?", Me), s))
                                        End Using
                                    End If
                                    If retYNA = dlgYesNoAlways.enumYesNoAlways.eYesAll OrElse retYNA = dlgYesNoAlways.enumYesNoAlways.eYes Then
                                        ' The outside source is removed only after its upload and
                                        ' only on a yes answer.
                                        RaiseDeleteFiles(Me, New DeleteFilesEventArgs(New String() {s}))
                                    End If
                                Else
                                    Dim fp As FTPProps = cProps.Clone
                                    Try
                                        ' On failure the image fallback matches the copy case, but
                                        ' no message is shown when there is no image.
                                        Move(tizM.FTPProps, fp)
                                    Catch ex As WebException
                                        If CType(tizM.Tag, LVItemProps).Img IsNot Nothing Then
                                            fp.File = tizM.FTPProps.File
                                            InsertLVItem(CType(tizM.Tag, LVItemProps).Img, fp, False, True)
                                            e.Effect = DragDropEffects.Move
                                        End If
                                    End Try
                                End If
                                mDone = True
                            Next
                        Case Else
                            e.Effect = DragDropEffects.None
                    End Select
                End If
            ElseIf e.Data.GetDataPresent(GetType(FTPProps)) Then
                Dim tocp As FTPProps = If(tiz Is Nothing, _FTPProps, tiz.FTPProps)
                ' This is the list that Listview_ItemDrag stores under the FTPProps type key.
                Dim fc As List(Of FTPProps) = CType(e.Data.GetData(GetType(FTPProps)), Generic.List(Of FTPProps))
                path = _FTPProps.FullUri.ToString
                CopyMove = enumCopyMove.enum_NONE
                Me.cmnuCopyMove.Show(Me, Me.PointToClient(New Point(e.X, e.Y)))
                Do While CopyMove = enumCopyMove.enum_NONE
                    ClsGlobal.DoEvents()
                    If ClsGlobal.gShutdown = True Then Exit Sub
                    If DateAndTime.Timer - t > 10 Then Exit Do
                Loop
                ' Assigning Nothing gives the enum's default, so the first Move entry always
                ' prompts.
                Dim uiYNA As dlgYesNoAlways.enumYesNoAlways = Nothing
                Select Case CopyMove
                    Case enumCopyMove.enumCopy, enumCopyMove.enumMove
                        For Each cp As FTPProps In fc
                            Try
                                ' For Move, each entry is first copied (CopyDir when File is
                                ' empty, meaning a folder entry), and Move or MoveDir runs only
                                ' after a yes answer.
                                If CopyMove = enumCopyMove.enumMove Then
                                    If cp.File <> "" Then
                                        Copy(cp, tocp)
                                    Else
                                        CopyDir(cp, tocp)
                                    End If
                                End If
                                If CopyMove = enumCopyMove.enumMove Then
                                    If uiYNA <> dlgYesNoAlways.enumYesNoAlways.eYesAll AndAlso uiYNA <> dlgYesNoAlways.enumYesNoAlways.eNoAll Then
                                        Using dlgYNA As New dlgYesNoAlways
                                            uiYNA = dlgYNA.Alert(String.Format(GetLang("ReallyDelete", "Möchten Sie wirklich die Datei {0} löschen?", Me), cp.FullUri.ToString))
                                        End Using
                                    End If
                                    If uiYNA = dlgYesNoAlways.enumYesNoAlways.eYesAll OrElse uiYNA = dlgYesNoAlways.enumYesNoAlways.eYes Then
                                        If cp.File <> "" Then
                                            Move(cp, tocp)
                                        Else
                                            MoveDir(cp, tocp)
                                        End If
                                    End If
                                Else
                                    If cp.File <> "" Then
                                        Copy(cp, tocp)
                                    Else
                                        CopyDir(cp, tocp)
                                    End If
                                End If
                                mDone = True
                            Catch ex As WebException
                                MsgBox(String.Format(GetLang("CantCopyItem", "Kann Datei {0} nicht kopieren!"), cp.File))
                            Catch ex As Exception
                                clsErrorHandling.HandleError(ex, "Listview_DragDrop")
                            End Try
                        Next
                End Select
            End If
            ' Runs when no file or FTP entry was handled. For example, a FileDrop with an empty
            ' array leaves mDone False.
            If mDone = False AndAlso e.Data.GetDataPresent(DataFormats.Bitmap, True) Then
                path = path
                CopyMove = enumCopyMove.enum_NONE
                Dim bm As Bitmap = CType(e.Data.GetData(DataFormats.Bitmap, True), Bitmap)
                ' Rejects a missing or zero-sized bitmap before any menu is shown.
                If bm IsNot Nothing AndAlso bm.Width > 0 AndAlso bm.Height > 0 Then
                    Me.cmnuCopyMove.Show(Me, Me.PointToClient(New Point(e.X, e.Y)))
                    Do While CopyMove = enumCopyMove.enum_NONE
                        ClsGlobal.DoEvents()
                        If ClsGlobal.gShutdown = True Then Exit Sub
                        If DateAndTime.Timer - t > 10 Then Exit Do
                    Loop
                    If Not tiz Is Nothing AndAlso tiz.Name.IndexOf(path) <> -1 Then
                        If ClsGlobal.DirectoryExists(tiz.Name) Then
                            path = tiz.Name
                        End If
                    End If
                    ' Copy and Move do the same thing here: GetInsertPathFTP picks a file name for
                    ' "NewDragedImage.jpg" under the target, the bitmap is uploaded there, and an
                    ' item is inserted. Only the reported effect differs.
                    Dim tiz2x As FTPProps = cProps.Clone
                    Select Case CopyMove
                        Case enumCopyMove.enumCopy
                            tiz2x.File = GetInsertPathFTP(cProps, "NewDragedImage.jpg")
                            clsFTPWebDav.UploadImage(bm, tiz2x)
                            InsertLVItem(tiz2x, False, True, False)
                            e.Effect = DragDropEffects.Copy
                        Case enumCopyMove.enumMove
                            tiz2x.File = GetInsertPathFTP(cProps, "NewDragedImage.jpg")
                            clsFTPWebDav.UploadImage(bm, tiz2x)
                            InsertLVItem(tiz2x, False, True, False)
                            e.Effect = DragDropEffects.Move
                        Case Else
                            e.Effect = DragDropEffects.None
                    End Select
                End If
            End If
        Else
            MyBase.Listview_DragDrop(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' For an FTP item, opens the viewer for file entries or raises folder selection on tvFTP for
    ''' everything else. Non-FTP items use the base behaviour.
    ''' </summary>
    Protected Overrides Sub ucPictureListView_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)
        If Me.SelLVItem Is Nothing Then Return
        If TypeOf Me.SelLVItem Is FTPLVItem Then
            Dim fp As FTPProps = CType(Me.SelLVItem, FTPLVItem).FTPProps
            ' Restores the stored check state, undoing the toggle that a double-click causes on a
            ' list view with check boxes.
            Me.SelLVItem.Checked = Me._SelLVItemChecked
            ' Items with image index 0 or 1 never open the viewer. Other items open it when their
            ' extFileInfo type is FTP or when they carry an in-memory image.
            If (Me.SelLVItem.ImageIndex <> 0 AndAlso Me.SelLVItem.ImageIndex <> 1) AndAlso ((Not fp.extFileInfo Is Nothing AndAlso fp.extFileInfo.FileType = ExtFileInfo.ExtFileType.FTP) OrElse Not CType(Me.SelLVItem.Tag, LVItemProps).Img Is Nothing) Then
                raiseStartViewer(Me, New StartViewerEventArgs(Me.Items, _SelLVItem))
            Else
                Dim npaea As New clsFTPFolderTreeview.FTPFolderSelectedEventArgs(fp)
                Me.tvFTP.RaiseFTPFolderSelected(sender, npaea)
                ' A handler can cancel the folder change, in which case the selection is cleared
                ' so the item is not treated as selected afterwards.
                If npaea.Cancel = True Then
                    Me.SelLVItem.Selected = False
                    Me._SelLVItem = Nothing
                End If
            End If
        Else
            MyBase.ucPictureListView_DoubleClick(sender, e)
        End If
    End Sub
End Class
