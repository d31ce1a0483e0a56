' Handles main-form menu commands for saving edited pictures, page setup and print proportions,
' rotating the selection, and undo. SaveChanges walks either the list view's items or, in virtual
' mode, its item cache, and either saves each edited item or drops it from the unsaved collection.
' Both rotate handlers group a multi-item rotation under one parent undo entry, which is pushed
' only if it gathered sub-entries. Undo pops the newest entry from the shared Undo collection and
' hands it to a local or FTP restore routine.
Imports System.IO
Imports System.Environment
Imports System.Security.Permissions
Imports System.Math
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro
Imports PictureListView
Imports System.Windows.Forms
Imports clsPPData
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports clsFolderTreeview

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Implements LibBrabeTro.IFrmLang

#Region "Helper Properties"
    Private n As ListViewItem

#End Region

#Region "Subs"
    ''' <summary>
    ''' Asks the user first only when more than one image is unsaved or only data is being saved; a
    ''' single unsaved image is saved without the dialog. After either outcome the scroll-finished
    ''' handler runs with False so the view can refresh.
    ''' </summary>
    Public Sub SaveChanges(Optional ByVal blnPrompt As Boolean = False, Optional ByVal blnOverwrite As Boolean = False, Optional ByVal Index As Integer = -1, Optional ByVal path As String = "", Optional ByVal blnShowItemInViewer As Boolean = False, Optional ByVal blnOnlyData As Boolean = False)
        gStatus = "frmMain.SaveChanges Start"
        Dim NumUnsaved As Integer
        ' With blnOnlyData only unsaved data items are counted, so the dialog text and the
        ' progress bar maximum match the items the loop will actually act on.
        If blnOnlyData Then
            NumUnsaved = Listview.UnsavedDataImages
        Else
            NumUnsaved = Listview.UnsavedImages
        End If
        If NumUnsaved > 0 Then
            Using diagSave As New dlgSave
                gStatus = "frmMain.SaveChanges NumUnsaved " & NumUnsaved & " Show dlgSav"
                Dim result As dlgSave.enumSave
                If NumUnsaved > 1 OrElse blnOnlyData Then
                    result = diagSave.Alert(String.Format(GetLang("Save n pictures", "{0} Bilder speichern?", Me), NumUnsaved), blnPrompt, blnOverwrite, blnShowItemInViewer)
                Else
                    result = dlgSave.enumSave.Save
                End If
                ' The loop also runs when only data is saved and the user declines; in that case
                ' each matching item is removed from colUnsavedItems instead of being saved.
                If result = dlgSave.enumSave.Save OrElse blnOnlyData Then
                    gStatusProgressbar.Maximum = NumUnsaved
                    gStatusProgressbar.Value = 0
                    gStatusProgressbar.Visible = True
                    ' Virtual mode keeps only cached items as ListViewItem objects, so the cache
                    ' is enumerated instead of Items; the two branches otherwise act the same.
                    If Not Listview.VirtualMode Then
                        For Each lv As ListViewItem In Listview.Items
                            ' Items with no image loaded in their LVItemProps tag have no edits in
                            ' memory and are skipped.
                            If CType(lv.Tag, LVItemProps).Img IsNot Nothing Then
                                If blnOnlyData Then
                                    If Not TypeOf lv Is clsPictureDataListview.DataLVItem Then Continue For
                                End If
                                If result = dlgSave.enumSave.Save Then
                                    If blnShowItemInViewer Then _frmViewer.GetImage(lv.Name, lv, Nothing)
                                    SetStatusLabel(GetLang("Saving", "Speichere ", Me) & lv.Name)
                                    gStatusProgressbar.Value += 1
                                    ' Pumps the message loop so the status label and progress bar
                                    ' repaint between saves.
                                    DoEvents(0)
                                    gStatus = "frmMain.SaveChanges Save LVItem " & lv.Name
                                    Listview.SaveLVItem(lv, blnPrompt, blnOverwrite, Index, path, blnOnlyData)
                                Else
                                    ' Declining discards the pending state by forgetting the
                                    ' item's name, so the next unsaved count no longer includes
                                    ' it.
                                    If Listview.colUnsavedItems.Contains(lv.Name) Then Listview.colUnsavedItems.Remove(lv.Name)
                                End If
                            End If
                        Next
                    Else
                        Using tenum As IEnumerator(Of ListViewItem) = Listview.myCache.GetEnumerator
                            Do While tenum.MoveNext
                                Dim lv As ListViewItem = tenum.Current
                                If CType(lv.Tag, LVItemProps).Img IsNot Nothing Then
                                    If blnOnlyData Then
                                        If Not TypeOf lv Is clsPictureDataListview.DataLVItem Then Continue Do
                                    End If
                                    If result = dlgSave.enumSave.Save Then
                                        If blnShowItemInViewer Then _frmViewer.GetImage(lv.Name, lv, Nothing)
                                        SetStatusLabel(GetLang("Saving", "Speichere ", Me) & lv.Name)
                                        gStatusProgressbar.Value += 1
                                        DoEvents(0)
                                        gStatus = "frmMain.SaveChanges Save LVItem " & lv.Name
                                        Listview.SaveLVItem(lv, blnPrompt, blnOverwrite, Index, path, blnOnlyData)
                                    Else
                                        If Listview.colUnsavedItems.Contains(lv.Name) Then Listview.colUnsavedItems.Remove(lv.Name)
                                    End If
                                End If
                            Loop
                        End Using
                    End If
                End If
            End Using
            gStatusProgressbar.Visible = False
            Listview.OnScrollFinished(False)
        End If
    End Sub

    Friend Sub mnuPageSetup_Click(ByVal sender As Object, ByVal e As EventArgs)
        'Show the page setup dialog
        If blnPrintingEnabled Then
            PageSetup()
        End If
    End Sub

    Friend Function PageSetup() As DialogResult
        Dim mc As New MarginsConverter
        ' Orientation is locked, so the user can change only paper, printer and margins.
        PageSetupDialog1.AllowOrientation = False
        PageSetupDialog1.AllowPaper = True
        PageSetupDialog1.AllowPrinter = True
        PageSetupDialog1.AllowMargins = True
        Dim OldMargins As Margins = PageSetupDialog1.PageSettings.Margins
        Dim result As DialogResult = PageSetupDialog1.ShowDialog()
        If result = DialogResult.OK Then
            ' The flag stays False only while the user has never confirmed changed margins; once
            ' set True by an OK with different margins, or by any earlier True state, later OK
            ' clicks keep it True. Cancel leaves it untouched.
            If Not _blnMarginSet AndAlso OldMargins = PageSetupDialog1.PageSettings.Margins Then
                _blnMarginSet = False
            Else
                _blnMarginSet = True
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the long-to-short side ratio of one picture cell, always at least 1, or 0 when
    ''' _picsPerPage is 0 because Exit Function returns the Double default.
    ''' </summary>
    Friend Function GetPrintRelation() As Double
        If Not Listview.VirtualMode Then
            If _picsPerPage = 0 Then Exit Function
        Else
            If _picsPerPage = 0 Then Exit Function
        End If
        ' GetNumPages(False) is called before _Columns and _Rows are read here.
        GetNumPages(False)
        Dim Columns As Integer = _Columns
        Dim Rows As Integer = _Rows
        Dim PicHeight, PicWidth As Single
        If _picsPerPage > 0 Then
            ' PrintableArea is in hundredths of an inch; for example 800 by 1100 with 2 columns
            ' and 3 rows gives 400 and CInt(366.67) = 367, so the ratio is 400 / 367, about 1.09.
            PicWidth = CInt(PageSetupDialog1.PageSettings.PrintableArea.Width / Columns)
            PicHeight = CInt(PageSetupDialog1.PageSettings.PrintableArea.Height / Rows)
        Else
            ' A negative _picsPerPage uses the fixed print width and height instead of dividing
            ' the page.
            PicHeight = _PrintHeight
            PicWidth = _PrintWidth
        End If
        If PicWidth > PicHeight Then Return PicWidth / PicHeight
        Return PicHeight / PicWidth
    End Function

    Friend Sub mnuRotateLeft_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRotateLeft.Click
        Dim li As ListViewItem
        gStatus = "frmMain.mnuRotateLeft_Click STart"
        Dim uparent As clsUndo
        ' Selection is read from ColSelected in virtual mode and from SelectedItems otherwise;
        ' only a multi-item selection gets a parent undo entry so one undo reverts the whole
        ' batch.
        If (Listview.VirtualMode AndAlso Listview.ColSelected.Count > 1) OrElse (Not Listview.VirtualMode AndAlso Listview.SelectedItems.Count > 1) Then
            uparent = AddToUndo("", "", GetLang("Rotate", "Drehen", "general"), clsUndo.EnumActionType.Rotate, Listview.SelLVItem, Listview.SelImagePath, Nothing, True, Nothing, "")
        Else
            uparent = Nothing
        End If
        If Listview.VirtualMode Then
            Dim i As Integer
            ' Items are checked for Selected before rotating, so stale entries in ColSelected are
            ' skipped, though they still count toward the progress maximum.
            For Each li In Listview.ColSelected
                If li.Selected Then
                    ' Rotate270FlipNone turns the picture 90 degrees counterclockwise; the parent,
                    ' when present, collects this item's undo record.
                    RotateFlipImage(li, RotateFlipType.Rotate270FlipNone, -1, uparent)
                    gStatusProgressbar.Visible = True
                    gStatusProgressbar.Maximum = Listview.ColSelected.Count
                    i += 1
                    gStatusProgressbar.Value = i
                End If
            Next

        Else
            Dim i As Integer
            For Each li In Listview.SelectedItems
                gStatus = "frmMain.mnuRotateLeft_Click Rotate Item " & li.Index & " of " & Listview.SelectedItems.Count
                SetStatusLabel(GetLang("Rotate", "Drehe", Me) & " " & li.Name)
                If li.Selected Then RotateFlipImage(li, RotateFlipType.Rotate270FlipNone, -1, uparent)
                gStatusProgressbar.Visible = True
                gStatusProgressbar.Maximum = Listview.SelectedItems.Count
                i += 1
                gStatusProgressbar.Value = i
            Next
        End If
        ' An empty parent means no rotation registered anything, so nothing is pushed onto the
        ' undo list.
        If uparent IsNot Nothing AndAlso uparent.Subitems.Count > 0 Then AddToUndo(uparent, Nothing)
        gStatusProgressbar.Visible = False
    End Sub

    Friend Sub mnuRotateRight_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRotateRight.Click
        Dim li As ListViewItem
        Dim uparent As clsUndo
        If (Listview.VirtualMode AndAlso Listview.ColSelected.Count > 1) OrElse (Not Listview.VirtualMode AndAlso Listview.SelectedItems.Count > 1) Then
            uparent = AddToUndo("", "", GetLang("Rotate", "Drehen", "general"), clsUndo.EnumActionType.RotateRight, Listview.SelLVItem, Listview.SelImagePath, Nothing, True, Nothing, "")
        Else
            uparent = Nothing
        End If
        If Listview.VirtualMode Then
            Dim i As Integer
            For Each li In Listview.ColSelected
                If li.Selected Then
                    ' Unlike the left rotation, each item is wrapped so one failing picture shows
                    ' a message and the rest of the selection is still rotated.
                    Try
                        ' Rotate90FlipNone turns the picture 90 degrees clockwise.
                        RotateFlipImage(li, RotateFlipType.Rotate90FlipNone, -1, uparent)
                    Catch ex As Exception
                        MsgBox(clsErrorHandling.MakeErrText(ex, "", False))
                    End Try
                End If
                gStatusProgressbar.Visible = True
                gStatusProgressbar.Maximum = Listview.ColSelected.Count
                i += 1
                gStatusProgressbar.Value = i
            Next
        Else
            Dim i As Integer
            For Each li In Listview.SelectedItems
                Try
                    RotateFlipImage(li, RotateFlipType.Rotate90FlipNone, -1, uparent)
                Catch ex As Exception
                    MsgBox(clsErrorHandling.MakeErrText(ex, "", False))
                End Try

                gStatusProgressbar.Visible = True
                gStatusProgressbar.Maximum = Listview.SelectedItems.Count
                i += 1
                gStatusProgressbar.Value = i
            Next
        End If
        If uparent IsNot Nothing AndAlso uparent.Subitems.Count > 0 Then AddToUndo(uparent, Nothing)
        gStatusProgressbar.Visible = False
    End Sub

    Public Sub UndoToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles UndoToolStripMenuItem.Click
        ' An empty list disables Undo in both the main form and the viewer instead of failing on
        ' the index below.
        If Undo.Count = 0 Then
            UndoToolStripMenuItem.Enabled = False
            If _frmViewer IsNot Nothing Then _frmViewer.UndoToolStripMenuItem.Enabled = False
        ElseIf _blnIsRenaming Then
            MessageBox.Show(GetLang("DontClickSoFast", "Bitte clicken Sie nicht so schnell", Me), "Attention!", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            SubUndo(Undo, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Two modes: with no Parent it pops and restores the newest top-level entry, ignoring colUndo;
    ''' with a Parent it restores every entry of colUndo, which serves grouped entries such as
    ''' multi-item rotations.
    ''' </summary>
    Private Sub SubUndo(ByRef colUndo As clsCol.clsColUndo, ByVal Parent As clsUndo)
        If Parent Is Nothing Then
            Dim lastitem As clsUndo = Undo(Undo.Count - 1)
            ' The entry is removed and the menu state refreshed before restoring, so the same
            ' entry cannot be undone twice.
            Undo.RemoveAt(Undo.Count - 1)
            UpdateUndo(Me, New EventArgs)
            ' Entries carrying FTP properties refer to remote files and need the FTP restore path.
            If lastitem.ftpProps Is Nothing Then
                SubUndo2(lastitem, Nothing)
            Else
                SubUndo2FTP(lastitem, Nothing)
            End If
        Else
            ' Each child is restored with the Parent passed along, in collection order.
            For Each itm As clsUndo In colUndo
                If itm.ftpProps Is Nothing Then
                    SubUndo2(itm, Parent)
                Else
                    SubUndo2FTP(itm, Parent)
                End If
            Next

        End If

    End Sub

#End Region

End Class
