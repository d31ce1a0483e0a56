' Saves, loads, renames and opens the pictures shown in a picture ListView, and records each
' change in the undo/redo history. SaveLVItem either writes an item's in-memory image or copies
' its file. Before overwriting a target it renames that target to a backup name, and it renames
' the backup back if the write fails. LoadListView rebuilds the whole list from a file collection.
' The selection, mouse and label-edit handlers keep _SelLVItem, ColSelected, _colUnsavedItems and
' the files on disk in step with the view. A double-click hands the item on through the
' StartViewer or SelectFolder event.
Option Strict On
Option Explicit On
Imports LibBrabeTro
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Collections.Specialized
Imports System.IO

Imports System.Drawing.Imaging

Partial Public Class ucPictureListview
    Inherits ListView
    Implements IFrmLang

    ''' <summary>
    ''' Set by LoadListView to the value of path just before _Path is cleared, so the folder shown
    ''' before a reload stays available.
    ''' </summary>
    Private _lastPath As String

#Region "ListView"


#End Region

    ''' <summary>
    ''' Save picture of the active listview, or automatically saves to the same place
    ''' </summary>
    ''' <param name="LVItem">ListViewItem to be saved</param>
    ''' <param name="blnPrompt">prompt a file-dialog</param>
    ''' <returns>new filename</returns>
    ''' <remarks></remarks>
    Public Overridable Function SaveLVItem(ByRef LVItem As ListViewItem,
                                            Optional ByVal blnPrompt As Boolean = False,
                                            Optional ByVal blnOverWrite As Boolean = False,
                                            Optional ByVal Index As Integer = -1,
                                            Optional ByVal Path As String = "",
                                            Optional ByVal blnRemoveFromUnsaved As Boolean = False) As String

        Dim blnSaved As Boolean
        Dim blnError As Boolean
        Dim strNewFile As String = ""
        Dim blnExists As Boolean
        Dim strOldFile As String = ""
        Dim props As LVItemProps
        Dim Answer As DialogResult
        ' Only assigned by the overwrite question; when blnOverWrite is true it keeps its default
        ' value and the overwrite branch is entered through blnOverWrite alone.
        Dim Result As DialogResult


        Dim strReturnvalue As String = ""

        ' The Tag must hold an LVItemProps; a non-null Img means the item carries an edited
        ' picture not yet written to disk.
        props = DirectCast(LVItem.Tag, LVItemProps)
        ' Without a dialog and without an in-memory image there is nothing to write, so the result
        ' is an empty string.
        If blnPrompt = False AndAlso props.Img Is Nothing Then

            gStatus = "ucPictureListview.SaveLVItem Exit Function"
            Return strReturnvalue
        Else
            gStatus = "ucPictureListview.SaveLVItemStart Saving " & LVItem.Name
        End If

        ' A missing Path defaults to the item's own folder, e.g. "C:\a" for an item named
        ' "C:\a\b.jpg"; it seeds the dialog and is stored with the undo entry.
        If String.IsNullOrEmpty(Path) Then
            Path = System.IO.Path.GetDirectoryName(LVItem.Name)
        End If

        If blnPrompt Then
' Also the target of the GoTo taken when the user declines an overwrite, so a "No" shows the
' dialog again even when blnPrompt was false.
SavePrompt:

            Dim oldBackColor As Color = LVItem.BackColor
            gStatus = "ucPictureListview.SaveLVItem Init cdlg2"
            'Direkt zur zu verändernden Bilddatei wechseln
            LVItem.EnsureVisible()
            ' The temporary highlight marks which picture the dialog is about; the old colour is
            ' restored as soon as the dialog closes.
            LVItem.BackColor = Color.Aqua
            ' Path may name a file rather than a folder, in which case its directory is used as
            ' the start folder.
            cdlg2.InitialDirectory = If(IO.Directory.Exists(Path), Path, IO.Path.GetDirectoryName(Path))
            cdlg2.FileName = LVItem.Name
            cdlg2.AddExtension = True
            cdlg2.CheckFileExists = False
            cdlg2.ValidateNames = True
            cdlg2.OverwritePrompt = False
            cdlg2.CheckPathExists = False
            ' The default extension comes from the item's stored path, so a name typed without
            ' extension keeps the picture's file type.
            cdlg2.DefaultExt = IO.Path.GetExtension(props.Path)

            gStatus = "ucPictureListview.SaveLVItemShow File-Dialog "

            Result = cdlg2.ShowDialog
            LVItem.BackColor = oldBackColor
            If Result = DialogResult.OK Then

                strNewFile = cdlg2.FileName
            Else
                'Diesen Löschen?
                strNewFile = ""
            End If

        Else
            ' Without a prompt the picture is saved over its own file, the item's Name being its
            ' full path.
            strNewFile = LVItem.Name
        End If
        ' An empty name means the dialog was cancelled; nothing is written and only the optional
        ' unsaved cleanup runs.
        If strNewFile <> "" Then
            Try

                If IO.File.Exists(strNewFile) Then
                    gStatus = "ucPictureListview.SaveLVItem File exists"
                    If blnOverWrite = False Then


                        Answer = MessageBox.Show(String.Format(GetLang("FileExistsOverwrite", "Die Datei {0} existiert bereits! Überschreiben?",
                           Me), strNewFile), "File exists",
                        MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    End If

                    If Answer = DialogResult.No Then

                        GoTo SavePrompt

                    ElseIf Answer = DialogResult.Yes OrElse blnOverWrite Then
                        ' The existing target is moved aside under the name GetBackPath returns;
                        ' RenameFile takes only a file name, so the backup stays in the target's
                        ' folder. The catch block renames it back if nothing was saved.
                        strOldFile = GetBackPath(strNewFile)

                        If Not props.Img Is Nothing Then
                            My.Computer.FileSystem.RenameFile(strNewFile, System.IO.Path.GetFileName(strOldFile))


                            gStatus = "ucPictureListview.SaveLVItem clsGrafics.SaveImg"
                            ' Quality argument -1 is passed through to clsGrafics.SaveImg
                            ' unchanged.
                            clsGrafics.SaveImg(props.Img, strNewFile, -1)
                            blnSaved = True
                            strReturnvalue = strNewFile

                            ' Unsaved entries are keyed by full path; once saved, the entry is
                            ' dropped and the unsaved highlight is reset to white.
                            If _colUnsavedItems.Contains(strNewFile) Then
                                gStatus = "ucPictureListview.SaveLVItem Remove OldName From Unsaved " & strNewFile
                                _colUnsavedItems.Remove(strNewFile)

                                LVItem.BackColor = Color.White
                            Else
                                gStatus = "ucPictureListview.SaveLVItemUnsavedItem " & strNewFile & " not found!"
                                gLog.WriteEntry(gStatus)
                            End If


                            ' The undo entry keeps the backup path and the image, so the change
                            ' can be reversed to the previous file.
                            AddToUndo(strNewFile, strOldFile, GetLang("Change", "Ändern", "general"),
                                  clsUndo.EnumActionType.Change, LVItem, Path, Nothing, False, props.Img, "")
                            ' The in-memory image is released only when the item itself was saved
                            ' in place; saving to another name leaves the item still carrying its
                            ' edit.
                            If LVItem.Name = strNewFile Then
                                props.Img = Nothing

                            End If

                        Else
                            ' A file-only item saved onto its own existing file needs no copy, so
                            ' nothing happens and the return value stays empty.
                            If strNewFile <> LVItem.Name Then
                                My.Computer.FileSystem.RenameFile(strNewFile, System.IO.Path.GetFileName(strOldFile))

                                gStatus = "ucPictureListview.SaveLVItem Copy File " & strNewFile
                                ' The item's file is copied over the now vacant target name; the
                                ' old target survives as the backup.
                                My.Computer.FileSystem.CopyFile(LVItem.Name, strNewFile)
                                blnSaved = True

                                AddToUndo(strNewFile, strOldFile, GetLang("Change", "Ändern", "general"),
                                          clsUndo.EnumActionType.Change, LVItem, Path, Nothing, False, Nothing, "")
                                strReturnvalue = strNewFile

                            End If
                        End If
                    End If
                Else
                    'neue Datei Anlegen!
                    If Not props.Img Is Nothing Then
                        gStatus = "ucPictureListview.SaveLVItem Only Image exists"

                        Dim strCurrentFile As String
                        strCurrentFile = LVItem.Name
                        ' An item whose Name is not yet a file on disk exists only in memory; it
                        ' is renamed to the chosen file, e.g. an unsaved "C:\a\new.png" saved as
                        ' "C:\a\pic.png" becomes that item.
                        If Not IO.File.Exists(strCurrentFile) Then
                            gStatus = "ucPictureListview.SaveLVItem Change LVItem.Name: " & strNewFile
                            LVItem.Name = strNewFile
                            LVItem.Text = System.IO.Path.GetFileName(strNewFile)

                            blnExists = False
                        Else
                            blnExists = True
                        End If
                        gStatus = "ucPictureListview.SaveLVItem clsgrafics.saveImg: " & strNewFile
                        clsGrafics.SaveImg(props.Img, strNewFile, -1)
                        blnSaved = True


                        ' Only a never-saved item hands its image to the undo entry; for a copy of
                        ' an existing file the image stays with the item.
                        AddToUndo(strNewFile, "", GetLang("Create", "Erstellen", "general"),
                        clsUndo.EnumActionType.Create, LVItem, Path, Nothing, False, If(blnExists, Nothing, props.Img), strCurrentFile)


                        strReturnvalue = strNewFile

                        ' Every item that carries an image is expected in _colUnsavedItems; if it
                        ' is missing, the exception below is raised after the file was already
                        ' written, so the catch reports it without restoring anything.
                        If _colUnsavedItems.Contains(strCurrentFile) Then
                            gStatus = "ucPictureListview.SaveLVItem Remove OldName From Unsaved " & strCurrentFile

                            'Remove and append Image to undo
                            If Not blnExists Then
                                ' The unsaved entry is still keyed by the old name, so
                                ' strCurrentFile is used even though the item now has the new
                                ' Name.
                                RemoveFromRedo(_colUnsavedItems(strCurrentFile))
                                _colUnsavedItems.Remove(strCurrentFile)
                                props.Img = Nothing
                            End If

                        Else
                            Throw New ApplicationException("UnsavedItem " & strCurrentFile & " not found!")

                        End If
                    Else
                        ' No image and no existing target: the item's file is simply duplicated
                        ' under the new name and logged as a copy.
                        gStatus = "ucPictureListview.SaveLVItem CopyFile LVitem.Name " & LVItem.Name & " FileName " & strNewFile
                        My.Computer.FileSystem.CopyFile(LVItem.Name, strNewFile)
                        blnSaved = True

                        AddToUndo(strNewFile, strOldFile, GetLang("Copy", "Kopieren", "general"),
                                     clsUndo.EnumActionType.Copy, LVItem, Path, Nothing, False, Nothing, "")
                        strReturnvalue = strNewFile

                    End If
                End If

                ' Raised only when no exception occurred, including the case where nothing was
                ' copied.
                RaiseEvent FileSaved(Me,
                                     New LVItemLoadSavedEventArgs(LVItem, strNewFile))
            Catch ex As Exception
                blnError = True
                MsgBox(GetLang("ErrorSavingPictureex", "Fehler beim abspeichern der Datei ", Me) & strNewFile & vbNewLine & ex.Message)
                Try

                    ' Undo of a failed overwrite: the backup goes back to the target name, but
                    ' only while no write has happened yet.
                    If blnSaved = False Then
                        If Not String.IsNullOrEmpty(strOldFile) Then

                            If IO.File.Exists(strOldFile) Then
                                My.Computer.FileSystem.RenameFile(strOldFile, System.IO.Path.GetFileName(strNewFile))
                            End If

                        End If
                    End If
                Catch ex2 As Exception
                    MsgBox(ex2.Message)
                End Try

            End Try
        Else
            ' With a cancelled dialog the caller can still ask to forget the item's unsaved state,
            ' e.g. when discarding edits.
            If blnRemoveFromUnsaved Then
                If colUnsavedItems.Contains(LVItem.Name) Then
                    colUnsavedItems.Remove(LVItem.Name)
                End If
            End If
        End If

        ' Holds the written path; it stays empty on the early exit, on cancel, when no copy was
        ' needed, or when an error came before the write.
        Return strReturnvalue
    End Function

    ''' <summary>
    ''' Load the pictures into the listview
    ''' </summary>
    ''' <param name="ColFiles">Files to Load the pictures from</param>
    ''' <remarks></remarks>
    Public Overridable Sub LoadListView(ByVal ColFiles As StringCollection)
        gStatus = "ucPictureListview.LoadListview Start"
        Dim File As String
        Dim LVItem As ListViewItem
        ' A second load while the loop is still pumping messages would clear Items under the
        ' running loop, so it is refused.
        If isLoading Then
            MsgBox(GetLang("DoubleLoad", "Die Ansicht wird bereits geladen!", Me))
            Return
        End If

        Try
            ' _isLoading and _blnESC are reset in the Finally block, so an exception cannot leave
            ' the control locked.
            _isLoading = True
            _lastPath = path
            _Path = Nothing

            _blnESC = False

            Dim intcounter As Integer
            _minCreateDate = Nothing
            _maxCreateDate = Nothing
            Cursor = Cursors.WaitCursor
            ' BeginUpdate and hiding the control avoid a repaint per inserted item; both are
            ' undone in Finally.
            BeginUpdate()
            Visible = False

            Items.Clear()
            VirtualMode = False
            If VirtualMode = False Then
                ' With _LoadPicsOnScroll the control draws its items itself.
                OwnerDraw = Me._LoadPicsOnScroll
            End If

            InitImageLists()
            StatusProgressbar.Visible = True
            StatusProgressbar.Minimum = 0
            intcounter += ColFiles.Count
            ' One progress step per entry, empty and duplicate names included, although those are
            ' skipped below.
            StatusProgressbar.Maximum = intcounter
            StatusProgressbar.Value = 0
            Text = String.Format(GetLang("ImportPictures", "Importiere {0} Bilder", Me), CStr(ColFiles.Count))
            gStatus = "ucPictureListview.LoadListview Start Loading files count: " & CStr(ColFiles.Count)

            For Each File In ColFiles
                If Not String.IsNullOrEmpty(File) Then

                    gStatus = "ucPictureListview.LoadListview Load File: " & File
                    ' Items are keyed by full path, so a file listed twice is inserted once.
                    If Not Items.ContainsKey(File) Then
                        LVItem = InsertLVItem(File, False, True, False, Nothing, Nothing, False, False)

                        RaiseEvent FileLoaded(Me, New LVItemLoadSavedEventArgs(LVItem, File))
                    End If
                    ' Lets queued UI messages run during a long load; _blnESC is checked right
                    ' after, so a cancel set by them stops the loop.
                    If Not _Application Is Nothing Then DoEvents(0)

                    If _blnESC Then
                        Exit For
                    Else
                        ' The cap keeps Value within Maximum.
                        If StatusProgressbar.Value < StatusProgressbar.Maximum Then StatusProgressbar.Value += 1
                    End If
                End If

            Next

            If VirtualMode Then
                VirtualListSize = _myCache.Count
            End If
            AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)


        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "ucPictureListview.LoadListView")


        Finally
            ' Always runs, so the list becomes visible and updatable again even after an error or
            ' an ESC abort.
            EndUpdate()
            Visible = True
            Cursor = Cursors.Default
            StatusProgressbar.Visible = False
            _blnESC = False
            _isLoading = False
        End Try

        ' Called after the list is visible again.
        OnScrollFinished(False)
        gStatus = "ucPictureListview.LoadListview Finished"
    End Sub

    Private Sub ucPictureListview_ItemSelectionChanged(ByVal sender As Object, ByVal e As ListViewItemSelectionChangedEventArgs) Handles Me.ItemSelectionChanged

        ' ColSelected is compared by Name but filled with the ListViewItem itself; the Contains
        ' check prevents duplicate entries.
        If e.IsSelected AndAlso e.Item.Selected = True Then
            _SelLVItem = e.Item
            If Not ColSelected.Contains(e.Item.Name) Then
                ColSelected.Add(e.Item)

            End If
        ElseIf ColSelected.Contains(e.Item.Name) AndAlso Not e.Item.Selected Then
            ColSelected.Remove(e.Item.Name)
        End If

        ' In virtual mode, entries that have left the cache or lost their selection are pruned; i
        ' -= 1 re-examines the slot a removal shifted down, e.g. removing B from [A,B,C] at i = 1
        ' makes C the next item checked at i = 1.
        If VirtualMode AndAlso ColSelected.Count > 0 Then
            Dim i As Int32 = 0
            Do
                If myCache.Contains(ColSelected(i)) = False OrElse
                    ColSelected(i).Selected = False Then
                    ColSelected.Remove(ColSelected(i))
                    i -= 1
                End If
                i += 1
            Loop While i < ColSelected.Count

        End If
    End Sub


#Region "Events handled to Set the Selected Item"


    Private Sub ucPictureListview_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown

        ' Recorded before any other handling; it is Nothing when the press is on an empty spot.
        _SelLVItem = Me.GetItemAt(e.X, e.Y)

        If e.Button = Windows.Forms.MouseButtons.Left Then

            ' A click that ends a label edit has its release handled before this press (Mono's end of
            ' the edit pumps messages), so the rubber band Mono opens for it on an empty spot is never
            ' closed and selects every item the mouse crosses later. Such a press opens none.
            If _SelLVItem Is Nothing AndAlso (Control.MouseButtons And Windows.Forms.MouseButtons.Left) = 0 AndAlso MultiSelect Then
                MultiSelect = False
                ' BeginInvoke restores MultiSelect only after the pending messages of this press
                ' are processed.
                BeginInvoke(New MethodInvoker(Sub() MultiSelect = True))
            End If

            _blnDrawRubberband = True

            ' In numbering mode each left click renames the clicked item through the label-edit
            ' path, using and then advancing the running counter _NumberCount.
            If _blnNumber AndAlso Not _SelLVItem Is Nothing Then
                ucPictureListview_AfterLabelEdit(sender, New LabelEditEventArgs(_SelLVItem.Index, ClsGlobal.Number(_NumberCount, _SelLVItem.Text, False)))
                _NumberCount += 1

            End If

        End If

        If Not _SelLVItem Is Nothing Then
            ' The checked state at the press is kept so DoubleClick can undo the toggle a
            ' double-click causes.
            _SelLVItemChecked = _SelLVItem.Checked
            _SelImagePath = _SelLVItem.Name
            ' Re-raising selection for an already selected item updates _SelLVItem and ColSelected
            ' even when the ListView raises no change event.
            If _SelLVItem.Selected Then
                Me.OnItemSelectionChanged(New ListViewItemSelectionChangedEventArgs(_SelLVItem, _SelLVItem.Index, True))
            End If
        End If
    End Sub


    Public Overridable Sub ucPictureListview_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.LabelEditEventArgs) Handles Me.AfterLabelEdit
        Dim strFile As String
        Dim blnCancel As Boolean


        ' Mono's ListView hands over a label ended with Return with the line break it typed.
        Dim strNewName As String = Replace(e.Label, vbLf, "")
        Dim strNewPath As String
        Dim ColIgnore As StringCollection
        ' An empty label or no edited item (e.Item = -1) cannot be a rename, so the edit is
        ' discarded.
        If String.IsNullOrEmpty(strNewName) OrElse e.Item = -1 Then
            e.CancelEdit = True
            Return
        End If

        'Wenn es kein Ordner ist:
        _SelLVItem = Items(e.Item)
        If Not _SelLVItem Is Nothing Then

            ' Compares with the file name only, because Name holds the full path.
            If strNewName = IO.Path.GetFileName(_SelLVItem.Name) Then
                e.CancelEdit = True
                Exit Sub
            End If

            If DirectoryExists(_SelLVItem.Name) = False Then
                ' A true result from CheckChangeExtIfNot cancels the edit.
                blnCancel = CheckChangeExtIfNot(_SelLVItem.Name, strNewName, True)

                If blnCancel Then
                    blnCancel = True
                    e.CancelEdit = True
                End If
                If Not blnCancel Then

                    ' A file present on disk is renamed there; an item that only exists in memory
                    ' takes the other branch and is renamed just in the list.
                    If System.IO.File.Exists(_SelLVItem.Name) Then
                        Try
                            ColIgnore = New StringCollection
                            ColIgnore.Add(_SelLVItem.Name)

                            ' Listeners are asked to close open handles on the file first.
                            RaiseEvent CloseAllOpenFiles(Me, New CloseAllOpenFilesEventArgs(ColIgnore))


                            ' Only the disk and the history change here; the item's Name is not
                            ' updated in this branch, the label takes the new text because the
                            ' edit is not cancelled.
                            My.Computer.FileSystem.RenameFile(_SelLVItem.Name, strNewName)
                            ' Redo is cleared and the undo entry recorded once the rename on disk
                            ' succeeded.
                            RemoveFromRedo(_SelLVItem)
                            AddToUndo(_SelLVItem.Name, IO.Path.Combine(IO.Path.GetDirectoryName(_SelLVItem.Name), strNewName),
                                      GetLang("Rename", "Umbenennen", Me),
                                   clsUndo.EnumActionType.Rename, _SelLVItem, _SelImagePath, Nothing, False, Nothing, "")

                        Catch ex As Exception
                            e.CancelEdit = True
                            Try

                                gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
                            Catch

                            End Try
                            MsgBox(ex.Message)
                        End Try

                    Else
                        strFile = _SelLVItem.Name
                        ' The new name is placed in the item's current folder, e.g. "C:\a\x.jpg"
                        ' renamed to "y.jpg" gives "C:\a\y.jpg".
                        strNewPath = IO.Path.Combine(IO.Path.GetDirectoryName(_SelLVItem.Name), strNewName)
                        If Not IO.File.Exists(strNewPath) Then
                            ' The unsaved entry keeps its old key but now points to the new file
                            ' name, so a later save writes to it.
                            If _colUnsavedItems.Contains(strFile) Then
                                _colUnsavedItems(strFile).FileName = strNewPath

                            End If


                            AddToUndo(_SelLVItem.Name, IO.Path.Combine(IO.Path.GetDirectoryName(_SelLVItem.Name), strNewName),
                                      GetLang("Rename", "Umbenennen", Me),
                                      clsUndo.EnumActionType.Rename, _SelLVItem, _SelImagePath, Nothing, False, Nothing, "")
                            RemoveFromRedo(_SelLVItem)


                            ' Name, Text and the Tag's Path must all change together, since
                            ' saving, lookup by key and the tooltip each read one of them.
                            _SelLVItem.Name = strNewPath

                            _SelLVItem.Text = strNewName

                            DirectCast(_SelLVItem.Tag, LVItemProps).Path = _SelLVItem.Name
                            SetLVToolTipText(_SelLVItem)

                            ' When a line break was stripped, the edit is cancelled so the control
                            ' does not replace the Text set above with the raw label.
                            If e.Label <> strNewName Then
                                e.CancelEdit = True
                            End If
                        Else
                            e.CancelEdit = True
                            MsgBox(GetLang("FileExists", "Diese Datei existiert schon!", "general"))
                        End If
                    End If

                End If

            Else
                Try
                    ColIgnore = New StringCollection
                    ' Every file directly inside the folder is offered for closing, and watching
                    ' is switched off before the folder is moved.
                    ColIgnore.AddRange(Directory.GetFiles(_SelLVItem.Name))

                    RaiseEvent CloseAllOpenFiles(Me, New CloseAllOpenFilesEventArgs(ColIgnore))
                    DisableWatchers(_SelLVItem.Name, True)
                    My.Computer.FileSystem.RenameDirectory(_SelLVItem.Name, strNewName)
                    RemoveFromRedo(_SelLVItem.Name)
                    AddToUndo(_SelLVItem.Name, IO.Path.Combine(IO.Path.GetDirectoryName(_SelLVItem.Name), strNewName),
                              GetLang("Rename", "Umbenennen", Me),
                               clsUndo.EnumActionType.Rename, _SelLVItem, _SelImagePath, Nothing, False, Nothing, "")


                Catch ex As Exception
                    ' On failure the watchers are set back to the unchanged folder path and the
                    ' label edit is discarded.
                    UpdateWatchers(_SelLVItem.Name, _SelLVItem.Name)
                    e.CancelEdit = True
                    MsgBox(ex.Message)
                End Try


            End If
        End If

    End Sub


    Protected Overridable Sub ucPictureListView_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
        gStatus = "ucPictureListview.ucPictureListView_DoubleClick Start"
        Dim args As SelectFolderEventArgs
        If SelLVItem Is Nothing = False Then


            ' Puts back the checked state captured on mouse-down, undoing the toggle caused by the
            ' double-click.
            SelLVItem.Checked = _SelLVItemChecked
            ' Image indexes 0 and 1 and real directories lead to folder navigation; every other
            ' item opens the viewer with the whole item list.
            If Not SelLVItem.ImageIndex = 0 AndAlso
                Not SelLVItem.ImageIndex = 1 AndAlso
                Not DirectoryExists(SelLVItem.Name) Then

                RaiseEvent StartViewer(Me, New StartViewerEventArgs(Items, _SelLVItem))

            Else

                If Not SelLVItem.ImageIndex = 1 Then

                    args = New SelectFolderEventArgs(SelLVItem.Name)
                    RaiseEvent SelectFolder(Me, args)
                Else
                    ' For index 1 the folder is taken from the Tag's Path instead of the item's
                    ' Name.
                    args = New SelectFolderEventArgs(DirectCast(SelLVItem.Tag, LVItemProps).Path)

                    RaiseEvent SelectFolder(Me, args)
                End If
                ' A handler that cancels the folder change also drops the current selection, so
                ' later actions do not act on it.
                If args.Cancel Then
                    SelLVItem.Selected = False
                    _SelLVItem = Nothing
                End If
            End If

        End If
        gStatus = "ucPictureListview.ucPictureListView_DoubleClick Finished"
    End Sub

#End Region




End Class
