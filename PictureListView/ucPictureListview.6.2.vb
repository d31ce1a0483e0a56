' Extends ListView to show picture files and folders and to save, load, rename and open them,
' recording file changes through AddToUndo and RemoveFromRedo. LoadListView fills the list from a
' collection of paths, and SaveLVItem writes an item's in-memory image or copies its file, backing
' up any file it replaces and clearing the item from _colUnsavedItems. MouseDown stores the item
' under the cursor and its check state in shared fields. DoubleClick then uses them to restore the
' check box and to raise StartViewer or SelectFolder. Label edits rename the file, the folder or,
' for an item not yet on disk, only the list entry, after listeners are asked to close the
' affected files.
#Region "Imports"

Imports System.IO
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal

#End Region

#If 1 Then
Partial Public Class ucPictureListview
    Inherits ListView
    Implements IFrmLang

#Region "Members"
    ''' <summary>
    ''' Items whose image exists only in memory, looked up by full file path; SaveLVItem removes an
    ''' entry once the image is written under the item's own name, and a label edit renames the
    ''' entry for an unsaved item.
    ''' </summary>
    Protected _colUnsavedItems As clsCol.clsColCheckedItems
    ''' <summary>
    ''' In virtual mode, selection pruning keeps only selected items that this collection still
    ''' contains.
    ''' </summary>
    Protected _myCache As clsCol.clsColLVItems
    ''' <summary>
    ''' Set to stop the LoadListView loop early; it is only polled after DoEvents has let the UI
    ''' run, and is reset before and after each load.
    ''' </summary>
    Private _blnESC As Boolean
    ''' <summary>
    ''' Set for the duration of LoadListView so a second load started meanwhile (for example from a
    ''' DoEvents callback) is refused.
    ''' </summary>
    Protected _isLoading As Boolean
    ''' <summary>
    ''' When Nothing, LoadListView does not call DoEvents, so the UI cannot react during a load.
    ''' </summary>
    Protected _Application As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase


    Protected _SelImagePath As String
    Protected _SelLVItem As ListViewItem
    ''' <summary>
    ''' Check state at mouse-down; DoubleClick writes it back to undo the check toggle a ListView
    ''' double click makes.
    ''' </summary>
    Protected _SelLVItemChecked As Boolean


    Protected _Path As String
    Protected _LoadPicsOnScroll As Boolean
    Private _blnDrawRubberband As Boolean

    Protected _minCreateDate As Date
    Protected _maxCreateDate As Date

    ''' <summary>
    ''' When set, each left click on an item renames it with the next number from _NumberCount.
    ''' </summary>
    Private _blnNumber As Boolean
    Private _NumberCount As Integer

    Private d As String

    ''' <summary>
    ''' Save dialog used by SaveLVItem when it prompts; its overwrite prompt is turned off because
    ''' SaveLVItem asks itself.
    ''' </summary>
    Friend WithEvents cdlg2 As System.Windows.Forms.SaveFileDialog

#End Region

#Region "Events"


    Event StartViewer As StartViewerEventHandler

    Event SelectFolder As SelectFolderEventHandler
    ''' <summary>
    ''' Raised at the end of a SaveLVItem save attempt that did not throw, including branches that
    ''' wrote nothing.
    ''' </summary>
    Event FileSaved As FileSavedEventHandler
    Event FileLoaded As FileLoadedEventHandler
    ''' <summary>
    ''' Raised before a rename so listeners can release the listed files before they are moved.
    ''' </summary>
    Event CloseAllOpenFiles As CloseAllOpenFilesEventHandler

#End Region

#Region "Functions"

#Region "Save LVItem"
    ''' <summary>
    ''' Returns the target path on success, "" when the dialog is cancelled or saving fails, and
    ''' Nothing on the early exit below. Without a prompt, the item is saved over its own path
    ''' LVItem.Name.
    ''' </summary>
    Public Overridable Function SaveLVItem(ByRef LVItem As ListViewItem, Optional ByVal blnPrompt As Boolean = False, Optional ByVal blnOverWrite As Boolean = False, Optional ByVal Index As Integer = -1, Optional ByVal Path As String = "", Optional ByVal blnRemoveFromUnsaved As Boolean = False) As String

        Dim blnError As Boolean
        Dim FileName As String = ""
        Dim RedoFile As String = ""
        Dim strReturn As String = ""
        Dim blnSave As Boolean

        Dim msgReturn As DialogResult
        Dim OldName As String
        Dim NewName As String
        Dim dlgResult As DialogResult
        Dim blnFileExists As Boolean
        Dim MyLVItemProps As LVItemProps

        MyLVItemProps = CType(LVItem.Tag, LVItemProps)
        ' Without a prompt there is nothing to write unless an image is held in memory; the file
        ' on disk is already current.
        If Not blnPrompt AndAlso MyLVItemProps.Img Is Nothing Then
            gStatus = "ucPictureListview.SaveLVItem Exit Function"
            Exit Function
        End If
        gStatus = "ucPictureListview.SaveLVItemStart Saving " & LVItem.Name

        If String.IsNullOrEmpty(Path) Then
            ' LVItem.Name holds the full file path, so the default folder is the item's own
            ' folder.
            Path = IO.Path.GetDirectoryName(LVItem.Name)
        End If

        If blnPrompt Then

Restart:

            ' Restart is also the target when the user declines to overwrite, so the dialog
            ' reopens with the item highlighted again.
            Dim ColorBack As Color = LVItem.BackColor

            gStatus = "ucPictureListview.SaveLVItem Init cdlg2"
            LVItem.EnsureVisible()

            LVItem.BackColor = Color.Aqua
            ' Path may be a file path rather than a folder, in which case its parent folder is
            ' used.
            cdlg2.InitialDirectory = If(Directory.Exists(Path), Path, IO.Path.GetDirectoryName(Path))
            cdlg2.FileName = LVItem.Name
            cdlg2.AddExtension = True
            cdlg2.CheckFileExists = False
            cdlg2.ValidateNames = True
            cdlg2.OverwritePrompt = False
            cdlg2.CheckPathExists = False
            cdlg2.DefaultExt = IO.Path.GetExtension(MyLVItemProps.Path)
            gStatus = "ucPictureListview.SaveLVItemShow File-Dialog "
            dlgResult = cdlg2.ShowDialog()
            LVItem.BackColor = ColorBack
            If dlgResult = DialogResult.OK Then
                FileName = cdlg2.FileName
            Else
                ' A cancelled dialog leaves FileName empty, which skips saving and instead reaches
                ' the blnRemoveFromUnsaved branch at the end.
                FileName = ""
            End If

        Else
            FileName = LVItem.Name
        End If

        If FileName <> "" Then

            Try

                If File.Exists(FileName) Then

                    gStatus = "ucPictureListview.SaveLVItem File exists"

                    ' With blnOverWrite the question is skipped and msgReturn stays at its
                    ' default, so the Yes branch is reached through the OrElse test.
                    If Not blnOverWrite Then msgReturn = MessageBox.Show(String.Format(GetLang("FileExistsOverwrite", "Die Datei {0} existiert bereits! Überschreiben?", Me), FileName), "File exists", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

                    If msgReturn = DialogResult.No Then

                        ' This jumps into the prompt block even when blnPrompt was False, so
                        ' declining always leads to the save dialog.
                        GoTo Restart

                    ElseIf msgReturn = DialogResult.Yes OrElse blnOverWrite Then

                        Dim hUndo As clsUndo

                        ' The existing target is renamed to this backup name in its own folder
                        ' before being replaced, so undo can bring it back and the Catch block can
                        ' restore it.
                        RedoFile = ClsGlobal.GetBackPath(FileName)

                        If MyLVItemProps.Img IsNot Nothing Then

                            ' RenameFile takes only a new file name, so the backup stays next to
                            ' the original.
                            My.Computer.FileSystem.RenameFile(FileName, IO.Path.GetFileName(RedoFile))

                            gStatus = "ucPictureListview.SaveLVItem clsGrafics.SaveImg"

                            clsGrafics.SaveImg(MyLVItemProps.Img, FileName, -1)
                            blnSave = True
                            strReturn = FileName

                            If _colUnsavedItems.Contains(FileName) Then
                                gStatus = "ucPictureListview.SaveLVItem Remove OldName From Unsaved " & FileName
                                _colUnsavedItems.Remove(FileName)
                                LVItem.BackColor = Color.White
                            Else
                                gStatus = "ucPictureListview.SaveLVItemUnsavedItem " & FileName & " not found!"
                                gLog.WriteEntry(gStatus)

                            End If

                            AddToUndo(FileName, RedoFile, GetLang("Change", "Ändern", "general"), clsUndo.EnumActionType.UpdateImg, LVItem, Path, hUndo, False, MyLVItemProps.Img, "")

                            ' The image is released only when it was saved back over the item's
                            ' own file; a save to another path keeps it in memory.
                            If LVItem.Name = FileName Then MyLVItemProps.Img = Nothing

                        ElseIf FileName <> LVItem.Name Then

                            My.Computer.FileSystem.RenameFile(FileName, IO.Path.GetFileName(RedoFile))

                            gStatus = "ucPictureListview.SaveLVItem Copy File " & FileName

                            My.Computer.FileSystem.CopyFile(LVItem.Name, FileName)
                            blnSave = True
                            AddToUndo(FileName, RedoFile, GetLang("Change", "Ändern", "general"), clsUndo.EnumActionType.changed, LVItem, Path, hUndo, False, Nothing, "")

                            strReturn = FileName


                        End If

                    End If

                ElseIf MyLVItemProps.Img IsNot Nothing Then

                    gStatus = "ucPictureListview.SaveLVItem Only Image exists"

                    OldName = LVItem.Name
                    ' An item whose file does not exist yet is moved to the chosen name, so the
                    ' list entry now points to the new file.
                    If Not IO.File.Exists(OldName) Then
                        gStatus = "ucPictureListview.SaveLVItem Change LVItem.Name: " & FileName
                        LVItem.Name = FileName
                        LVItem.Text = IO.Path.GetFileName(FileName)


                        blnFileExists = False
                    Else
                        blnFileExists = True
                    End If

                    gStatus = "ucPictureListview.SaveLVItem clsgrafics.saveImg: " & FileName

                    clsGrafics.SaveImg(MyLVItemProps.Img, FileName, -1)
                    blnSave = True

                    Dim hUndo As clsUndo
                    ' The image is passed to undo only for a newly created file; for a copy of an
                    ' existing item Nothing is passed.
                    AddToUndo(FileName, "", GetLang("Create", "Erstellen", "general"), clsUndo.EnumActionType.Create, LVItem, Path, hUndo, False, If(blnFileExists, Nothing, MyLVItemProps.Img), OldName)
                    strReturn = FileName

                    If _colUnsavedItems.Contains(OldName) Then
                        gStatus = "ucPictureListview.SaveLVItem Remove OldName From Unsaved " & OldName
                        ' Only a newly created file clears the unsaved state; saving an item that
                        ' already has a file to a new path leaves it unsaved.
                        If Not blnFileExists Then
                            RemoveFromRedo(_colUnsavedItems(OldName))
                            _colUnsavedItems.Remove(OldName)
                            MyLVItemProps.Img = Nothing
                        End If
                    Else
                        ' The throw is caught below, so the user sees it as a save error and the
                        ' method returns "".
                        Throw New ApplicationException("UnsavedItem " & OldName & " not found!")
                    End If

                Else

                    gStatus = "ucPictureListview.SaveLVItem CopyFile LVitem.Name " & LVItem.Name & " FileName " & FileName

                    ' No image and no existing target: a plain copy, so RedoFile is still "" when
                    ' it is passed to undo.
                    My.Computer.FileSystem.CopyFile(LVItem.Name, FileName)
                    blnSave = True
                    Dim hUndo As clsUndo

                    AddToUndo(FileName, RedoFile, GetLang("Copy", "Kopieren", "general"), clsUndo.EnumActionType.changed, LVItem, Path, hUndo, False, Nothing, "")

                    strReturn = FileName

                End If

                RaiseEvent FileSaved(Me, New LVItemLoadSavedEventArgs(LVItem, FileName))

            Catch ex As Exception

                blnError = True

                MsgBox(GetLang("ErrorSavingPictureex", "Fehler beim abspeichern der Datei ", Me) & FileName & vbNewLine & ex.Message)


                ' blnSave is set only after SaveImg or CopyFile returns, so a failure in the write
                ' itself still restores the backup.
                Try

                    ' Puts the backup back under its old name if the failure came before the new
                    ' file was written. This is skipped when no backup file exists.
                    If Not blnSave AndAlso Not String.IsNullOrEmpty(RedoFile) AndAlso
                        File.Exists(RedoFile) Then My.Computer.FileSystem.RenameFile(RedoFile, IO.Path.GetFileName(FileName))

                Catch ex2 As Exception

                    MsgBox(ex2.Message)

                End Try


            End Try

        ElseIf blnRemoveFromUnsaved AndAlso colUnsavedItems.Contains(LVItem.Name) = True Then

            colUnsavedItems.Remove(LVItem.Name)

        End If

        SaveLVItem = strReturn


    End Function
#End Region

#Region "Load ListView"
    ''' <summary>
    ''' Replaces the whole list with the given paths; empty strings and paths already present by
    ''' name are skipped.
    ''' </summary>
    Public Overridable Sub LoadListView(ByVal ColFiles As Collections.Specialized.StringCollection)


        'loads files in ColFiles parameter

        Dim Summe As Integer

        gStatus = "ucPictureListview.LoadListview Start"


        ' Refused while a previous load is still running.
        If isLoading Then
            MsgBox(GetLang("DoubleLoad", "Die Ansicht wird bereits geladen!", Me))
            Exit Sub
        End If

        Try

            _isLoading = True
            d = path
            ' Clearing _Path happens after the previous value has been copied into d.
            _Path = Nothing

            Dim strFile As String

            ' Assigning Nothing resets the Boolean to False and the dates to Date.MinValue.
            _blnESC = Nothing
            _minCreateDate = Nothing
            _maxCreateDate = Nothing

            Cursor = Cursors.WaitCursor

            BeginUpdate()
            ' Hiding the control and BeginUpdate keep it from repainting after each inserted item;
            ' Finally undoes both even on error.
            Visible = False
            Items.Clear()
            VirtualMode = False
            ' Virtual mode is turned off, so this always runs and OwnerDraw follows
            ' _LoadPicsOnScroll.
            If VirtualMode = False Then OwnerDraw = _LoadPicsOnScroll

            Call InitImageLists()

            StatusProgressbar.Visible = True
            StatusProgressbar.Minimum = 0
            Summe += ColFiles.Count
            ' Summe starts at zero, so the bar's maximum equals the number of paths, including
            ' skipped empty ones.
            StatusProgressbar.Maximum = Summe
            StatusProgressbar.Value = 0

            Text = String.Format(GetLang("ImportPictures", "Importiere {0} Bilder", Me), CStr(ColFiles.Count))

            Dim LVItem As ListViewItem

            gStatus = "ucPictureListview.LoadListview Start Loading files count: " & ColFiles.Count
            For Each strFile In ColFiles

                If Not String.IsNullOrEmpty(strFile) Then
                    gStatus = "ucPictureListview.LoadListview Load File: " & strFile

                    ' Items are keyed by Name, so a path that appears twice in ColFiles is
                    ' inserted only once.
                    If Not Items.ContainsKey(strFile) Then
                        LVItem = InsertLVItem(strFile, False, True, False, Nothing, Nothing, False, False)
                        RaiseEvent FileLoaded(Me, New LVItemLoadSavedEventArgs(LVItem, strFile))
                    End If
                    ' DoEvents lets input such as ESC be handled mid-load, which is how _blnESC
                    ' can become True.
                    If Not _Application Is Nothing Then DoEvents(0)
                    If _blnESC Then Exit For
                    ' The value is capped at the maximum so the increment can never exceed it and
                    ' throw.
                    If StatusProgressbar.Value < StatusProgressbar.Maximum Then StatusProgressbar.Value += 1
                End If

            Next

            If VirtualMode Then VirtualListSize = _myCache.Count

            AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)

        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "ucPictureListview.LoadListView")
        Finally

            EndUpdate()
            Visible = True
            Cursor = Cursors.Default
            StatusProgressbar.Visible = False
            _blnESC = Nothing

            _isLoading = False

        End Try

        ' Runs after the Finally block even when loading failed, but not when a second load was
        ' refused above.
        OnScrollFinished(False)

        gStatus = "ucPictureListview.LoadListview Finished"

    End Sub
#End Region

#Region "Me.ItemSelectionChanged"
    ''' <summary>
    ''' Keeps ColSelected in step with the selected items, keyed by item Name.
    ''' </summary>
    Private Sub ucPictureListview_ItemSelectionChanged(sender As Object, e As ListViewItemSelectionChangedEventArgs) Handles Me.ItemSelectionChanged


        ' Both the event's flag and the item's current state must report selected; a stale
        ' selection event is not added.
        If e.IsSelected AndAlso e.Item.Selected Then
            _SelLVItem = e.Item
            If Not ColSelected.Contains(e.Item.Name) Then ColSelected.Add(e.Item)
        ElseIf ColSelected.Contains(e.Item.Name) Then
            If Not e.Item.Selected Then ColSelected.Remove(e.Item.Name)
        End If

        If VirtualMode AndAlso ColSelected.Count > 0 Then

            Dim t As Integer = 0
            ' Removes entries no longer in the cache or no longer selected; t -= 1 re-checks the
            ' index after a removal shifts the list. Example: [A,B,C] with B deselected: at t=1 B
            ' is removed, t becomes 0 then 1 and C is checked; the loop ends at t=2.
            Do

                If Not myCache.Contains(ColSelected.Item(t)) OrElse ColSelected.Item(t).Selected = False Then
                    ColSelected.Remove(ColSelected.Item(t))
                    t -= 1
                End If

                t += 1
            Loop While t < ColSelected.Count

        End If


    End Sub
#End Region

#Region "Me.MouseDown"
    Private Sub ucPictureListview_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown


        '1. Aktuelle Bildinfos speichern
        _SelLVItem = Me.GetItemAt(e.X, e.Y)

        If e.Button = Windows.Forms.MouseButtons.Left Then
            _blnDrawRubberband = True

            ' Numbering mode renames through the label-edit handler, so the rename, undo and
            ' unsaved handling are the same as for a typed label.
            If _blnNumber AndAlso Not _SelLVItem Is Nothing Then
                ucPictureListview_AfterLabelEdit(sender, New LabelEditEventArgs(_SelLVItem.Index, ClsGlobal.Number(_NumberCount, _SelLVItem.Text, False)))
                _NumberCount += 1
            End If

        End If

        If Not _SelLVItem Is Nothing Then
            _SelLVItemChecked = _SelLVItem.Checked

            _SelImagePath = _SelLVItem.Name
            ' Re-raises selection for an item that was already selected, so ColSelected and
            ' _SelLVItem are updated even though the selection did not change.
            If _SelLVItem.Selected Then OnItemSelectionChanged(New ListViewItemSelectionChangedEventArgs(_SelLVItem, _SelLVItem.Index, True))

        End If

    End Sub
#End Region

#Region "Me.AfterLabelEdit"
    Public Overridable Sub ucPictureListview_AfterLabelEdit(sender As Object, e As System.Windows.Forms.LabelEditEventArgs) Handles Me.AfterLabelEdit
        '1. Edit Label 
        'rename photos

        Dim NewName As String = e.Label

        ' A label of Nothing (edit cancelled) or "" and an invalid index both cancel the edit.
        If String.IsNullOrEmpty(NewName) OrElse e.Item = -1 Then

            e.CancelEdit = True

        Else

            _SelLVItem = Items(e.Item)

            If Not _SelLVItem Is Nothing Then

                If NewName = IO.Path.GetFileName(_SelLVItem.Name) Then

                    e.CancelEdit = True

                Else

                    If Not DirectoryExists(_SelLVItem.Name) Then

                        ' A True result cancels the rename before anything on disk changes.
                        If CheckChangeExtIfNot(_SelLVItem.Name, NewName, True) = True Then
                            e.CancelEdit = True
                        End If

                        If Not e.CancelEdit Then

                            ' Existing file: listeners close it, redo is cleared, then the file is
                            ' renamed; NewName is a bare file name, as RenameFile requires.
                            If IO.File.Exists(_SelLVItem.Name) Then

                                Try
                                    Dim ColFiles As New Collections.Specialized.StringCollection
                                    ColFiles.Add(_SelLVItem.Name)

                                    RaiseEvent CloseAllOpenFiles(Me, New CloseAllOpenFilesEventArgs(ColFiles))

                                    RemoveFromRedo(_SelLVItem)
                                    My.Computer.FileSystem.RenameFile(_SelLVItem.Name, NewName)
                                    ' _SelLVItem.Name still holds the old full path here, so undo
                                    ' receives the old path and the new path built from it.
                                    AddToUndo(_SelLVItem.Name, IO.Path.Combine(IO.Path.GetDirectoryName(_SelLVItem.Name), NewName), GetLang("Rename", "Umbenennen", Me), clsUndo.EnumActionType.Rename, _SelLVItem, _SelImagePath, Nothing, False, Nothing, "")

                                Catch ex As Exception

                                    e.CancelEdit = True

                                    Try
                                        gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
                                    Catch
                                    End Try

                                    MsgBox(ex.Message)

                                End Try
                            Else

                                ' No file on disk: only the list entry, its unsaved record, its
                                ' Tag path and its tooltip are renamed, and only if no file
                                ' already uses the new name.
                                Dim PreviousLabel As String = _SelLVItem.Name
                                Dim NewFullname As String = IO.Path.Combine(IO.Path.GetDirectoryName(_SelLVItem.Name), NewName)

                                If Not IO.File.Exists(NewFullname) Then

                                    If _colUnsavedItems.Contains(PreviousLabel) = True Then
                                        _colUnsavedItems(PreviousLabel).FileName = NewFullname
                                    End If

                                    AddToUndo(_SelLVItem.Name, IO.Path.Combine(IO.Path.GetDirectoryName(_SelLVItem.Name), NewName), GetLang("Rename", "Umbenennen", Me), clsUndo.EnumActionType.Rename, _SelLVItem, _SelImagePath, Nothing, False, Nothing, "")
                                    RemoveFromRedo(_SelLVItem)
                                    _SelLVItem.Name = NewFullname
                                    _SelLVItem.Text = NewName
                                    CType(_SelLVItem.Tag, LVItemProps).Path = _SelLVItem.Name
                                    SetLVToolTipText(_SelLVItem)
                                    If Not e.Label = NewName Then e.CancelEdit = True
                                Else
                                    e.CancelEdit = True
                                    MsgBox(GetLang("FileExists", "Diese Datei existiert schon!", "general"))

                                End If

                            End If
                        End If

                    Else

                        Try
                            Dim ColFiles As New Collections.Specialized.StringCollection
                            ' GetFiles lists only the folder's top level, so files in subfolders
                            ' are not passed to CloseAllOpenFiles.
                            ColFiles.AddRange(IO.Directory.GetFiles(_SelLVItem.Name))

                            RaiseEvent CloseAllOpenFiles(Me, New CloseAllOpenFilesEventArgs(ColFiles))

                            ' Watchers on the folder are disabled before renaming; on failure
                            ' UpdateWatchers is called with the unchanged path.
                            DisableWatchers(_SelLVItem.Name, True)
                            RemoveFromRedo(_SelLVItem.Name) ''remove from redo before rename so you can't redo past items and create a mess
                            My.Computer.FileSystem.RenameDirectory(_SelLVItem.Name, NewName)
                            AddToUndo(_SelLVItem.Name, IO.Path.Combine(IO.Path.GetDirectoryName(_SelLVItem.Name), NewName), GetLang("Rename", "Umbenennen", Me), clsUndo.EnumActionType.Rename, _SelLVItem, _SelImagePath, Nothing, False, Nothing, "")
                        Catch ex As Exception
                            UpdateWatchers(_SelLVItem.Name, _SelLVItem.Name)
                            e.CancelEdit = True
                            MsgBox(ex.Message)
                        End Try

                    End If
                End If
            End If


        End If


    End Sub
#End Region

    ''' <summary>
    ''' Folders and items with ImageIndex 0 or 1 raise SelectFolder; all other items raise
    ''' StartViewer with the full item list.
    ''' </summary>
    Protected Overridable Sub ucPictureListView_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick

        If Not SelLVItem Is Nothing Then
            SelLVItem.Checked = _SelLVItemChecked

            If Not (SelLVItem.ImageIndex = 0 OrElse SelLVItem.ImageIndex = 1) AndAlso Not DirectoryExists(SelLVItem.Name) Then
                RaiseEvent StartViewer(Me, New StartViewerEventArgs(Items, _SelLVItem))
            Else
                Dim obj As SelectFolderEventArgs
                ' For ImageIndex 1 the folder comes from the Tag's Path rather than from the item
                ' name.
                If SelLVItem.ImageIndex <> 1 Then
                    obj = New SelectFolderEventArgs(SelLVItem.Name)
                    RaiseEvent SelectFolder(Me, obj)
                Else
                    obj = New SelectFolderEventArgs(CType(SelLVItem.Tag, LVItemProps).Path)
                    RaiseEvent SelectFolder(Me, obj)

                End If
                ' A listener that sets Cancel makes the item deselected and cleared as the current
                ' item.
                If obj.Cancel Then
                    SelLVItem.Selected = False
                    _SelLVItem = Nothing
                End If
            End If
        End If

    End Sub
#End Region

End Class
#End If
