' Loads a folder's subfolders, shortcuts and pictures into the picture list view and removes
' entries from it, keeping the list, the virtual-mode cache and the selected, checked, unsaved and
' redo collections in step. LoadListView resets the view and switches between virtual and normal
' mode. It sizes the progress bar, then inserts subfolders and shortcuts, then unsaved and checked
' items restored from their collections, then the directory's files, skipping any already present,
' and finally sorts once. The delete and rename routines re-run themselves on the control's thread
' with Invoke before touching items. The isLoading flag and the two ESC flags are shared state:
' the ESC flags stop the loops early and are cleared when a load ends.
Option Explicit On
Option Strict On
Option Infer Off
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro
Imports System.Runtime.InteropServices
Imports System.ComponentModel.Design
Imports LibBrabeTro.clsCol
Imports System.IO

Partial Public Class ucPictureListview
    Inherits ListView
    Implements IFrmLang


    ''' <summary>
    ''' Removes the entry for a file path reported as deleted, re-running itself on the control's
    ''' thread when called from another thread. When Items has no entry under that key, the key
    ''' indexer returns Nothing and the overload below only logs it.
    ''' </summary>
    Public Sub DeleteLVItem(ByVal Path As String)

        gStatus = "ucPictureListview.DeleteLVItem Start"
        If Me.InvokeRequired Then
            Dim d As New SetTextCallback(AddressOf DeleteLVItem)
            Me.Invoke(d, New Object() {Path})
        Else
            ' Mono reports the save's rename of a picture to its backup as a deletion, which can
            ' reach the list after the picture is written again: a file on disk stays listed.
            If File.Exists(Path) Then Exit Sub
            DeleteLVItem(Items(Path))
        End If
    End Sub
    ''' <summary>
    ''' Records the deletion in the undo history first, with the item and the image from its
    ''' LVItemProps tag, so it can be restored later; ParentUndo, when given, is passed on with it.
    ''' Only then is the item removed.
    ''' </summary>
    Public Sub DeleteLVItemAndAddToUndo(ByVal LVItem As ListViewItem, Optional ParentUndo As clsUndo = Nothing)
        AddToUndo(LVItem.Name, "", GetLang("Delete", "Löschen", "general"), clsUndo.EnumActionType.Delete, LVItem, LVItem.Name, _
                  ParentUndo, False, DirectCast(LVItem.Tag, LVItemProps).Img, "")
        DeleteLVItem(LVItem)
    End Sub
    Public Sub DeleteLVItem(ByVal LVItem As ListViewItem)
        gStatus = "ucPictureListview.DeleteLVItem Start"
        If Me.InvokeRequired Then
            Dim d As New LVItemCallback(AddressOf DeleteLVItem)
            Me.Invoke(d, New Object() {LVItem})
        Else

            If Not LVItem Is Nothing Then
                gStatus = "ucPictureListview.DeleteLVItem Deleting LVitem " & LVItem.Name
                ' If the deleted item is the selected picture, the selection moves to the previous
                ' item, or to the next one when it is the first. Example: with A, B, C, deleting B
                ' selects A and deleting A selects B; deleting the only item leaves SelImagePath
                ' unchanged.
                If SelImagePath = LVItem.Name Then
                    If LVItem.Index > 0 Then
                        SelImagePath = (Items.Item(LVItem.Index - 1)).Name
                    ElseIf LVItem.Index < (Items.Count - 1) Then
                        SelImagePath = (Items.Item(LVItem.Index + 1)).Name
                    End If
                End If
                ' In virtual mode the cache is the item source, so the item is removed there and
                ' VirtualListSize shrinks to the new cache count; the list reads its rows from
                ' that size.
                If VirtualMode Then
                    myCache.Remove(LVItem)
                    If ColSelected.Contains(LVItem.Name) Then
                        ColSelected.Remove(LVItem.Name)
                    End If
                    VirtualListSize = myCache.Count

                Else
                    Items.Remove(LVItem)
                    OnScrollFinished(False)
                End If

                ' The checked and unsaved collections are keyed by the full path held in Name, so
                ' the entry is removed from each in either mode, followed by any redo entry for
                ' the item.
                If ColChecked.Contains(LVItem.Name) Then
                    ColChecked.Remove(LVItem.Name)
                End If

                If colUnsavedItems.Contains(LVItem.Name) Then
                    colUnsavedItems.Remove(LVItem.Name)
                End If
                RemoveFromRedo(New CheckedItem(LVItem, Nothing, Nothing))

            Else
                gStatus = "ucPictureListview.DeleteLVItem LVITEM " & path & " not found!"
                gLog.WriteEntry(gStatus)



            End If
        End If
    End Sub
    Public Sub SetUpListViewColumns()
        Dim blnAddColumns As Boolean
        ' Exactly six columns are reused and only relabelled; any other count clears them and adds
        ' all six anew. Either way, index 0 to 5 always means name, size, modified, created, last
        ' access and picture size.
        If Me.Columns.Count <> 6 Then
            Me.Columns.Clear()
            blnAddColumns = True
        End If
        Dim clm As ColumnHeader
        If blnAddColumns Then
            clm = Me.Columns.Add(GetLang("FileName", "Name", Me))
        Else
            clm = Me.Columns.Item(0)
            clm.Text = GetLang("FileName", "Name", Me)
        End If
        clm.Width = 100
        If blnAddColumns Then
            clm = Me.Columns.Add(GetLang("Size", "Größe", Me))
        Else
            clm = Me.Columns.Item(1)
            clm.Text = GetLang("Size", "Größe", Me)
        End If
        clm.Width = 70
        If blnAddColumns Then
            clm = Me.Columns.Add(GetLang("DateModified", "Geändert am", Me))
        Else
            clm = Me.Columns.Item(2)
            clm.Text = GetLang("DateModified", "Geändert am", Me)
        End If
        clm.Width = 70
        If blnAddColumns Then
            clm = Me.Columns.Add(GetLang("DateCreated", "Erstellungsdatum", Me))
        Else
            clm = Me.Columns.Item(3)
            clm.Text = GetLang("DateCreated", "Erstellungsdatum", Me)
        End If
        clm.Width = 70
        If blnAddColumns Then
            clm = Me.Columns.Add(GetLang("DateLastAccess", "Letzter Zugriff", Me))
        Else
            clm = Me.Columns.Item(4)
            clm.Text = GetLang("DateLastAccess", "Letzter Zugriff", Me)
        End If
        clm.Width = 70
        If blnAddColumns Then
            clm = Me.Columns.Add(GetLang("PictureSize", "Bildgröße", Me))
        Else
            clm = Me.Columns.Item(5)
            clm.Text = GetLang("PictureSize", "Bildgröße", Me)
        End If
        clm.Width = 70
        ' LastSort holds one entry per column; Preserve keeps existing entries when the count
        ' stays the same.
        ReDim Preserve LastSort(Columns.Count - 1)



    End Sub

    Public Overridable Sub LoadListView(ByVal path As String, ByVal VirtualMode As Boolean, ByVal ShowSubFolders As Boolean)
        ' Static keeps the last loaded path for this control between calls; an empty path argument
        ' reloads it.
        Static strLastPath As String
        gStatus = "ucPictureListview.LoadListView Loading Path " & path

        ' While a load runs, a request for another folder shows a message and does nothing; a
        ' repeated request for the same folder is ignored silently.
        If isLoading Then

            If strLastPath <> path Then
                MsgBox(String.Format(GetLang("isLoading", "Laden von {0} nicht möglich,weil gerade ein anderes Verzeichnis geladen wird." & vbNewLine & _
                                             "Bitte drücken Sie ESC!", "general"), path), MsgBoxStyle.Critical)
            End If
        Else
            If String.IsNullOrEmpty(path) Then
                path = strLastPath
            End If
            ' A folder already loaded as _Path is not reloaded. _Path is set before the files are
            ' read, so a load cut short by ESC is not repeated for the same path.
            If path <> _Path Then

                Try

                    Cursor = Cursors.WaitCursor
                    gStatus = "ucPictureListview.LoadListView Initializing"
                    _blnDontCallOnScrollFinished = True
                    _isLoading = True
                    _minCreateDate = Nothing
                    _maxCreateDate = Nothing
                    If path = "" Then path = strLastPath
                    ' Exit Sub inside Try still runs Finally, which restores visibility, flags and
                    ' cursor, but skips the OnScrollFinished call after it.
                    If path = "" Then Exit Sub
                    If Not DirectoryExists(path) Then
                        Exit Sub
                    End If
                    strLastPath = path
                    _Path = path
                    gBLNEsc = False
                    _blnESC = False
                    _ShowSubfolders = ShowSubFolders
                    Me.BeginUpdate()
                    Me.Visible = False
                    ' Items are emptied through the mode still active (Items in normal mode, the
                    ' cache and VirtualListSize in virtual mode) before the new mode is set.
                    ColSelected.Clear()
                    If Not Me.VirtualMode Then
                        Items.Clear()
                    Else
                        VirtualListSize = 0
                        myCache.Clear()

                    End If
                    ' Sorting is off while items are inserted; the list is sorted once by
                    ' LastSortColumn after all of them are in.
                    Me.Sorting = Windows.Forms.SortOrder.None
                    Me.ListViewItemSorter = Nothing
                    Try
                        Me.VirtualMode = VirtualMode

                    Catch ex As ArgumentOutOfRangeException
                        'Muss man machen, wenn ich das Virtual-Flag ändere, obwohl noch Items da sind.
                        'Dann Fehler System.ArgumentOutOfRangeException wird ausgelöst von Microsoft.VisualBasic dll.
                        'Trace: VirtualListSize' must be zero to disable virtual mode.
                        Items.Clear()
                        Me.VirtualMode = VirtualMode
                    End Try
                    If Not Me.VirtualMode Then
                        OwnerDraw = _LoadPicsOnScroll
                    Else
                        VirtualListSize = 0
                    End If

                    InitImageLists()


                    If StatusProgressbar IsNot Nothing Then
                        StatusProgressbar.Visible = True
                        StatusProgressbar.Minimum = 0
                    End If

                    Dim subFolders() As String = Nothing
                    Dim Pics() As String
                    Dim TotalItems As Integer
                    If ShowSubFolders Then
                        subFolders = IO.Directory.GetDirectories(path)
                        TotalItems = subFolders.GetUpperBound(0) + 1
                    End If

                    ' The bar's maximum counts subfolders, unsaved, checked and all files.
                    ' Example: 3 subfolders, 2 unsaved, 1 checked and 10 files give 16. Shortcuts
                    ' are counted among the files yet also step the bar in their own loop, so
                    ' every increment checks Value < Maximum to stay in range.
                    TotalItems += _colUnsavedItems.Count
                    TotalItems += ColChecked.Count
                    Pics = IO.Directory.GetFiles(path)
                    TotalItems += Pics.GetUpperBound(0) + 1

                    If StatusProgressbar IsNot Nothing Then
                        StatusProgressbar.Maximum = TotalItems
                        StatusProgressbar.Value = 0
                    End If

                    Me.Text = path

                    If ShowSubFolders Then

                        gStatus = "ucPictureListview.LoadListView Loading Subfolders"
                        For Each Directoryname As String In subFolders

                            ' Either the control's own ESC flag or the global one stops the loop;
                            ' both are cleared at the start of a load and again in Finally.
                            If _blnESC Then
                                Exit For
                            End If
                            If gBLNEsc Then
                                Exit For
                            End If

                            ' Hidden, system and temporary folders are always skipped, unlike
                            ' shortcuts and files, which _blnLoadSystemHiddenTemporary can let
                            ' through.
                            If (File.GetAttributes(Directoryname) And (FileAttributes.Hidden Or FileAttributes.System Or FileAttributes.Temporary)) <> 0 Then
                            Else
                                If Directoryname <> path Then
                                    InsertLVItem(Directoryname, False, True, False, Nothing, Nothing, True, False)
                                End If
                            End If
                            If StatusProgressbar IsNot Nothing AndAlso StatusProgressbar.Value < StatusProgressbar.Maximum Then
                                StatusProgressbar.Value += 1
                            End If

                        Next

                        ' Shortcuts are inserted here only when subfolders are shown, with the
                        ' same arguments as a folder except the seventh.
                        For Each strLnk As String In IO.Directory.GetFiles(path, "*.lnk")
                            If _blnESC Then
                                Exit For
                            End If
                            If gBLNEsc Then
                                Exit For
                            End If
                            If _blnLoadSystemHiddenTemporary OrElse
                               (File.GetAttributes(strLnk) And (FileAttributes.Hidden Or FileAttributes.System Or FileAttributes.Temporary)) = 0 Then

                                If strLnk <> path Then
                                    InsertLVItem(strLnk, False, True, False, Nothing, Nothing, False, False)

                                End If

                            End If
                            If StatusProgressbar IsNot Nothing AndAlso StatusProgressbar.Value < StatusProgressbar.Maximum Then
                                StatusProgressbar.Value += 1
                            End If

                        Next

                    End If

                    ' Unsaved items load before checked ones, and both load before the files. The
                    ' duplicate check in the file loop therefore finds them by path (in normal
                    ' mode, Items.ContainsKey matches their Name) and does not insert the file a
                    ' second time.
                    gStatus = "ucPictureListview.LoadListView Loading UnsavedItems"
                    LoadUnsaved()

                    gStatus = "ucPictureListview.LoadListView Loading CheckedItems"
                    LoadChecked()

                    gStatus = "ucPictureListview.LoadListView Loading Files"
                    '--------------------------------------------------------------------------------------------------
                    'Hier wurden die Fotos eingelesen
                    '-----------------------------------------------------------------------------------------------------
                    For Each fileName As String In Pics


                        If _blnESC Then
                            Exit For
                        End If
                        If gBLNEsc Then
                            Exit For
                        End If

Retry:
                        Try

                            If _blnLoadSystemHiddenTemporary OrElse
                               (File.GetAttributes(fileName) And (FileAttributes.Hidden Or FileAttributes.System Or FileAttributes.Temporary)) = 0 Then

                                ' Each mode looks the path up in its own store: the cache in
                                ' virtual mode, the Items keys in normal mode.
                                If (Me.VirtualMode = True AndAlso myCache.Contains(fileName) = False) OrElse _
                                    (Me.VirtualMode = False AndAlso Items.ContainsKey(fileName) = False) Then

                                    InsertLVItem(fileName, False, True, False, Nothing, Nothing, False, True)

                                End If
                            End If

                        Catch ex As PathTooLongException
                            If MsgBox(ex.Message & vbNewLine & _
                            GetLang("rename", "umbenennen?", Me), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                Try
                                    Dim newFn As String = fileName
                                    newFn = InputBox(GetLang("EnterNewFileName", "Neuer Dateiname: ", Me), "New Filename", newFn)
                                    File.Move(fileName, newFn)
                                    fileName = newFn
                                Catch ex2 As Exception
                                    MsgBox(ex2.Message)
                                End Try
                                ' The file is tried again, under its new name once the move
                                ' succeeded. The loop ends only when the user answers No or the
                                ' attempt stops throwing PathTooLongException.
                                GoTo Retry
                            End If
                        Catch ex As Exception


                            ' Any other error on one file is shown, and the loop goes on with the
                            ' next file.
                            MsgBox(ex.Message)


                        End Try
                        If StatusProgressbar IsNot Nothing AndAlso StatusProgressbar.Value < StatusProgressbar.Maximum Then
                            StatusProgressbar.Value += 1
                        End If

                    Next
                    AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)
                    Sort(LastSortColumn, True)


                Catch ex As UnauthorizedAccessException
                    ' Access denied to the folder itself ends the load with a plain message; other
                    ' errors go to the shared handler.
                    MsgBox(ex.Message)
                Catch ex As Exception
                    clsErrorHandling.HandleError(ex, "ucPictureListview.LoadListView")
                Finally
                    gStatus = "ucPictureListview.LoadListView Finally"

                    ' In virtual mode the list size is set from the cache whatever point the load
                    ' reached, so items inserted before an ESC or an error are shown.
                    If Me.VirtualMode Then VirtualListSize = _myCache.Count
                    Visible = True
                    EndUpdate()
                    If StatusProgressbar IsNot Nothing Then StatusProgressbar.Visible = False

                    _blnESC = False
                    gBLNEsc = False
                    _isLoading = False
                    _blnDontCallOnScrollFinished = False
                    Cursor = Cursors.Default


                End Try
                gStatus = "ucPictureListview.LoadListView Call OnScroll..."
                ' Runs after Finally has cleared _blnDontCallOnScrollFinished, which was set for
                ' the whole load.
                OnScrollFinished(False)
                gStatus = "ucPictureListview.LoadListView Finished"


            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds both image lists, the large one at ThumbSize square and the small one at 32x32,
    ''' both 32-bit. Three fixed images take indices 0, 1 and 2 (folder, folder link, edit); each is
    ''' scaled for the large list and added unscaled to the small list, so both lists share an index
    ''' for the same picture. Thumbnails added later follow these three.
    ''' </summary>
    Protected Sub InitImageLists()
        Me.LargeImageList.Images.Clear()
        Me.SmallImageList.Images.Clear()
        Me.LargeImageList.ImageSize = New Size(ThumbSize, ThumbSize)
        Me.SmallImageList.ImageSize = New Size(32, 32)
        Me.LargeImageList.ColorDepth = ColorDepth.Depth32Bit
        Me.SmallImageList.ColorDepth = ColorDepth.Depth32Bit
        Me.CheckBoxes = True
        Dim img As Image = Me.TreeNodeImageList.Images.Item(0)
        img = clsGrafics.GetIcon(_ThumbSize, img, 4)

        Me.LargeImageList.Images.Add(img)
        Me.SmallImageList.Images.Add(Me.TreeNodeImageList.Images.Item(0))
        img = My.Resources.folder_link
        img = clsGrafics.GetIcon(_ThumbSize, img, 4)
        Me.SmallImageList.Images.Add(My.Resources.folder_link)
        Me.LargeImageList.Images.Add(img)

        img = My.Resources.Edit
        img = clsGrafics.GetIcon(_ThumbSize, img, 4)
        Me.SmallImageList.Images.Add(My.Resources.Edit)
        Me.LargeImageList.Images.Add(img)
    End Sub
    ''' <summary>
    ''' After a folder rename, repoints entries lying directly inside oldPath to NewPath, keeping
    ''' each file name and replacing the directory. Example: oldPath C:\A and NewPath C:\B turn
    ''' C:\A\x.jpg into C:\B\x.jpg, while C:\A\sub\y.jpg is left as it is. The directory test is an
    ''' exact string comparison.
    ''' </summary>
    Private Sub ChangePath(ByVal oldPath As String, ByVal NewPath As String)
        If Me.InvokeRequired Then
            Dim d As New RenameLVItemCallBack(AddressOf ChangePath)
            Me.Invoke(d, New Object() {oldPath, NewPath})
        Else
            If Not VirtualMode Then
                For Each lvi As ListViewItem In Items
                    If IO.Path.GetDirectoryName(lvi.Name) = oldPath Then
                        lvi.Name = IO.Path.Combine(NewPath, System.IO.Path.GetFileName(lvi.Name))
                        SetLVToolTipText(lvi)
                    End If
                Next
            Else
                For Each lvi As ListViewItem In myCache
                    If IO.Path.GetDirectoryName(lvi.Name) = oldPath Then
                        lvi.Name = IO.Path.Combine(NewPath, System.IO.Path.GetFileName(lvi.Name))
                        SetLVToolTipText(lvi)
                    End If
                Next
            End If
            ' Unsaved items carry their path twice, in FileName and in the list item's Name, so
            ' both are changed; a failure on one item is logged and the rest continue.
            For Each item As CheckedItem In colUnsavedItems
                If IO.Path.GetDirectoryName(item.FileName) = oldPath Then
                    Try
                        item.FileName = IO.Path.Combine(NewPath, System.IO.Path.GetFileName(item.FileName))
                        item.lvItem.Name = item.FileName
                    Catch ex As Exception
                        gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
                    End Try
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Puts each unsaved item back into the list, coloured cyan so it stands apart from saved
    ''' files.
    ''' </summary>
    Private Sub LoadUnsaved()
        For Each c As CheckedItem In _colUnsavedItems

            ' Both ESC flags end the work here; since nothing follows the loop, Exit For and Exit
            ' Sub have the same effect.
            If _blnESC Then Exit For
            If gBLNEsc Then
                Exit Sub
            End If

            Dim lvi As ListViewItem = c.lvItem

            Dim blnNew As Boolean = False
            ' An item with no Name or Text is rebuilt from the stored path. In normal mode
            ' RestoreLVItemFromChecked already adds it to Items, which is why blnNew skips the add
            ' below.
            If String.IsNullOrEmpty(lvi.Name) OrElse String.IsNullOrEmpty(lvi.Text) Then
                blnNew = True
                lvi = RestoreLVItemFromChecked(c, False)
            End If

            ' The stored thumbnails go into both lists together, so the last index is the same in
            ' each; without both images the item shows none (-1).
            If Not c.largeImage Is Nothing AndAlso Not c.smallImage Is Nothing Then

                LargeImageList.Images.Add(c.largeImage)
                SmallImageList.Images.Add(c.smallImage)
                lvi.ImageIndex = LargeImageList.Images.Count - 1

            Else
                lvi.ImageIndex = -1
            End If
            If VirtualMode = False Then
                If blnNew = False AndAlso Items.Contains(lvi) = False Then
                    Me.Items.Add(lvi)
                End If
            Else
                If myCache.Contains(lvi) = False Then
                    _myCache.Add(lvi)
                End If
            End If
            lvi.BackColor = Color.Cyan
            If StatusProgressbar IsNot Nothing AndAlso StatusProgressbar.Value < StatusProgressbar.Maximum Then StatusProgressbar.Value += 1
        Next
    End Sub
    ''' <summary>
    ''' Builds a list item from a CheckedItem's stored path and props, then stores it back into
    ''' item.lvItem so later passes reuse this item.
    ''' </summary>
    Public Function RestoreLVItemFromChecked(ByVal item As CheckedItem, Optional ByVal blnAddSubItems As Boolean = False) As ListViewItem
        ' The visible text is the file name only. Name holds the full path and is the key used for
        ' lookups and renames.
        ' In virtual mode Items cannot be added to; the callers put the item in the cache.
        Dim lvi As ListViewItem = If(VirtualMode, New ListViewItem(System.IO.Path.GetFileName(item.FileName)), Items.Add(System.IO.Path.GetFileName(item.FileName)))
        lvi.Tag = item.lvItemProps

        lvi.Name = item.FileName
        If blnAddSubItems Then
            AddLVSubItems(lvi, Nothing)
        End If
        SetLVToolTipText(lvi)
        item.lvItem = lvi

        Return lvi
    End Function
    ''' <summary>
    ''' Puts checked items back into the list, coloured violet.
    ''' </summary>
    Private Sub LoadChecked()
        gStatus = "ucPictureListview.LoadChecked Start"

        For Each citem As clsCol.CheckedItem In ColChecked

            If _blnESC Then
                Exit For
            End If
            If gBLNEsc Then
                Exit Sub
            End If
            Try

                ' Items that are also unsaved were already shown by LoadUnsaved, which runs first,
                ' so they keep its cyan colour and are not added twice.
                If _colUnsavedItems.Contains(citem.lvItem.Name) Then
                    Continue For
                End If


                Dim lvi As ListViewItem = citem.lvItem

                Dim blnNew As Boolean = False
                If String.IsNullOrEmpty(lvi.Name) OrElse String.IsNullOrEmpty(lvi.Text) Then
                    blnNew = True
                    ' A rebuilt item gets its subitems and is marked checked, so it is always
                    ' added below. An existing item is added only when it is still checked, though
                    ' its images are appended either way.
                    lvi = RestoreLVItemFromChecked(citem, True)
                    lvi.Checked = True

                End If

                If Not citem.largeImage Is Nothing AndAlso Not citem.smallImage Is Nothing Then

                    LargeImageList.Images.Add(citem.largeImage)
                    SmallImageList.Images.Add(citem.smallImage)
                    lvi.ImageIndex = LargeImageList.Images.Count - 1
                Else
                    lvi.ImageIndex = -1
                End If

                If lvi.Checked Then
                    If Not VirtualMode Then
                        If Not blnNew AndAlso Not Items.Contains(lvi) Then
                            Me.Items.Add(lvi)
                        End If
                    Else
                        If myCache.Contains(lvi) = False Then
                            _myCache.Add(lvi)
                        End If
                    End If

                    lvi.BackColor = Color.Violet
                End If
                If StatusProgressbar IsNot Nothing AndAlso StatusProgressbar.Value < StatusProgressbar.Maximum Then StatusProgressbar.Value += 1
            Catch ex As Exception
                clsErrorHandling.HandleError(ex, "ucPictureListview.LoadChecked")
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Xor with True inverts every box: checked items become unchecked and unchecked ones checked.
    ''' Only normal mode is handled; in virtual mode nothing changes.
    ''' </summary>
    Public Sub CheckAll()
        Dim blnCheck As Boolean = True

        If Not VirtualMode Then
            For Each lvi As ListViewItem In Items
                lvi.Checked = lvi.Checked Xor blnCheck
            Next
        End If


    End Sub


End Class
