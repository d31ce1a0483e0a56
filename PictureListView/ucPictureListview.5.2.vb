' Lists a directory's folders, shortcut files and files as items of a ListView-derived control. It
' works either directly on Items or, in virtual mode, on a backing cache whose count drives
' VirtualListSize. LoadListView resets state and rebuilds the image lists. It then inserts
' subfolders and .lnk files when requested, merges the unsaved and checked items that persist
' across loads, adds the directory's files and sorts. DeleteLVItem and ChangePath keep the cache,
' selection, checked, unsaved and redo collections in step with item removals and directory
' renames, re-invoking themselves on the UI thread when needed. A local and a global escape flag
' let a load stop between items.
Imports System.IO

Imports System.Runtime.InteropServices
Imports LibBrabeTro
Imports System.Collections.ObjectModel
Imports System.Environment

Partial Public Class ucPictureListview
    Inherits ListView

#Region "Member"

    ''' <summary>
    ''' Last directory accepted by LoadListView. It is the fallback when an empty path is passed,
    ''' and it decides whether a load request arriving during another load shows a warning.
    ''' </summary>
    Private _UserselectedPath As String

#End Region

#Region "Functions une Subs"

    ''' <summary>
    ''' Removes an item from the view and from every collection keyed by its Name. When called off
    ''' the UI thread it re-invokes itself through Invoke and returns, so the rest always runs on
    ''' the control's thread.
    ''' </summary>
    Public Sub DeleteLVItem(ByVal LVItem As ListViewItem)
        ClsGlobal.gStatus = "ucPictureListview.DeleteLVItem Start"

        If Me.InvokeRequired Then
            Dim d As New LVItemCallback(AddressOf DeleteLVItem)
            Me.Invoke(d, New Object() {LVItem})
            Exit Sub
        End If

        ' A null item is only logged; no collection is touched.
        If LVItem Is Nothing Then
            ClsGlobal.gStatus = "ucPictureListview.DeleteLVItem LVITEM " & path & " not found!"
            ClsGlobal.gLog.WriteEntry(ClsGlobal.gStatus)
            Exit Sub
        End If

        ClsGlobal.gStatus = "ucPictureListview.DeleteLVItem Deleting LVitem " & LVItem.Name

        ' When the deleted item is the selected image, selection moves to the previous item, or to
        ' the next one when it is the first. For example, deleting index 0 of 3 items selects
        ' index 1. For a lone item SelImagePath is left unchanged.
        If SelImagePath = LVItem.Name Then
            If LVItem.Index > 0 Then
                SelImagePath = Items(LVItem.Index - 1).Name
            ElseIf LVItem.Index < Items.Count - 1 Then
                SelImagePath = Items(LVItem.Index + 1).Name
            End If
        End If

        ' In virtual mode rows come from myCache, so the row disappears by removing it from the
        ' cache and shrinking VirtualListSize to the cache count. In normal mode the item leaves
        ' Items and OnScrollFinished(False) runs afterwards.
        If VirtualMode Then
            ' can not really delete ...
            myCache.Remove(LVItem)
            If ColSelected.Contains(LVItem.Name) Then ColSelected.Remove(LVItem.Name)
            VirtualListSize = myCache.Count
        Else
            Items.Remove(LVItem)
            OnScrollFinished(False)
        End If

        ' Checked and unsaved entries are dropped in both modes. The redo list is then cleaned
        ' using a CheckedItem built from this item.
        If ColChecked.Contains(LVItem.Name) Then ColChecked.Remove(LVItem.Name)
        If colUnsavedItems.Contains(LVItem.Name) Then colUnsavedItems.Remove(LVItem.Name)

        ClsGlobal.RemoveFromRedo(New clsCol.CheckedItem(LVItem, Nothing, Nothing))
    End Sub


    ''' <summary>
    ''' Makes sure there are six columns (name, size, modified, created, last access, picture size)
    ''' with localized titles and fixed widths. Any other column count clears and recreates all six.
    ''' With exactly six present, only text and width are refreshed, so the existing column objects
    ''' and their order are kept.
    ''' </summary>
    Public Sub SetUpListViewColumns()
        Dim blnNewColumns As Boolean

        If Columns.Count <> 6 Then
            Columns.Clear()
            blnNewColumns = True
        End If

        Dim cil As ColumnHeader

        If blnNewColumns Then
            cil = Columns.Add(ClsGlobal.GetLang("FileName", "Name", Me))
        Else
            cil = Columns(0)
            cil.Text = ClsGlobal.GetLang("FileName", "Name", Me)
        End If

        cil.Width = 100

        If blnNewColumns Then
            cil = Columns.Add(ClsGlobal.GetLang("Size", "Größe", Me))
        Else
            cil = Columns(1)
            cil.Text = ClsGlobal.GetLang("Size", "Größe", Me)
        End If
        cil.Width = 70

        If blnNewColumns Then
            cil = Columns.Add(ClsGlobal.GetLang("DateModified", "Geändert am", Me))
        Else
            cil = Columns(2)
            cil.Text = ClsGlobal.GetLang("DateModified", "Geändert am", Me)
        End If
        cil.Width = 70

        If blnNewColumns Then
            cil = Columns.Add(ClsGlobal.GetLang("DateCreated", "Erstellungsdatum", Me))
        Else
            cil = Columns(3)
            cil.Text = ClsGlobal.GetLang("DateCreated", "Erstellungsdatum", Me)
        End If
        cil.Width = 70

        If blnNewColumns Then
            cil = Columns.Add(ClsGlobal.GetLang("DateLastAccess", "Letzter Zugriff", Me))
        Else
            cil = Columns(4)
            cil.Text = ClsGlobal.GetLang("DateLastAccess", "Letzter Zugriff", Me)
        End If
        cil.Width = 70


        If blnNewColumns Then
            cil = Columns.Add(ClsGlobal.GetLang("PictureSize", "Bildgröße", Me))
        Else
            cil = Columns(5)
            cil.Text = ClsGlobal.GetLang("PictureSize", "Bildgröße", Me)
        End If
        cil.Width = 70

        ' Resizes LastSort to one entry per column while keeping earlier entries, so sort state
        ' can be indexed by column index.
        ReDim Preserve LastSort(0 To Columns.Count - 1)
    End Sub

    ''' <summary>
    ''' Refuses to start while another load runs; a message appears only when a different path than
    ''' the last accepted one is requested.
    ''' </summary>
    Public Overridable Sub LoadListView(ByVal path As String, ByVal VirtualMode As Boolean, ByVal ShowSubFolders As Boolean)
        ClsGlobal.gStatus = "ucPictureListview.LoadListView Loading Path " & path
        If isLoading Then
            If _UserselectedPath <> path Then

                Dim strText As String = String.Format(ClsGlobal.GetLang("isLoading", "Laden von {0} nicht möglich,weil gerade ein anderes Verzeichnis geladen wird." & vbCrLf & "Bitte drücken Sie ESC!", "general"), path)

                MsgBox(strText, MsgBoxStyle.Critical)
            End If

            Exit Sub

        End If
        ' An empty path falls back to the last accepted path. Asking for the path already shown
        ' returns at once, so a reload needs _Path to differ.
        If String.IsNullOrEmpty(path) Then path = _UserselectedPath

        If path = _Path Then Exit Sub

        Try
            Me.Cursor = Cursors.WaitCursor
            ClsGlobal.gStatus = "ucPictureListview.LoadListView Initializing"
            ' These flags suppress scroll handling during the bulk insert and block reentrant
            ' loads. Finally resets them, including when one of the Exit Sub checks below leaves
            ' the Try.
            _blnDontCallOnScrollFinished = True

            _isLoading = True

            _minCreateDate = Nothing
            _maxCreateDate = Nothing

            ' _UserselectedPath and _Path are only updated after the path is non-empty and the
            ' directory exists.
            If path = "" Then path = _UserselectedPath

            If path = "" Then Exit Sub
            If Not ClsGlobal.DirectoryExists(path) Then Exit Sub
            _UserselectedPath = path
            _Path = path
            ClsGlobal.gBLNEsc = False
            _blnESC = False
            _ShowSubfolders = ShowSubFolders


            Dim imgPathfiles As String()

            ' Drawing is suspended and the control hidden while items change; Finally restores
            ' both.
            Me.BeginUpdate()
            Me.Visible = False

            ColSelected.Clear()

            ' Items is cleared in both branches. Virtual mode also resets the size and cache so
            ' the mode switch below starts from an empty list.
            If Not Me.VirtualMode Then
                Items.Clear()
            Else
                Items.Clear()
                VirtualListSize = 0
                myCache.Clear()
            End If

            Sorting = SortOrder.None
            ListViewItemSorter = Nothing

            ' Switching VirtualMode can throw ArgumentOutOfRangeException; Items is cleared again
            ' and the switch retried once.
            Try
                Me.VirtualMode = VirtualMode
            Catch ex As ArgumentOutOfRangeException
                Items.Clear()
                Me.VirtualMode = VirtualMode
            End Try

            ' In normal mode OwnerDraw follows _LoadPicsOnScroll; in virtual mode the list size is
            ' reset to 0 instead.
            If Not Me.VirtualMode Then OwnerDraw = _LoadPicsOnScroll Else VirtualListSize = 0
            InitImageLists()

            If StatusProgressbar IsNot Nothing Then
                StatusProgressbar.Visible = True
                StatusProgressbar.Minimum = 0
            End If

            ' intMax sizes the progress bar as subfolders + unsaved + checked + files.
            ' GetUpperBound(0)+1 equals the array length, 0 for an empty array. For example, 3
            ' subfolders, 2 unsaved, 1 checked and 10 files gives 16. Every increment is capped at
            ' Maximum.
            Dim intMax As Integer
            Dim imgPathDirectories As String()
            imgPathDirectories = Nothing

            If ShowSubFolders Then
                imgPathDirectories = Directory.GetDirectories(path)
                intMax = imgPathDirectories.GetUpperBound(0) + 1
            End If

            intMax += _colUnsavedItems.Count
            intMax += ColChecked.Count

            imgPathfiles = Directory.GetFiles(path)


            intMax += imgPathfiles.GetUpperBound(0) + 1

            If StatusProgressbar IsNot Nothing Then
                StatusProgressbar.Maximum = intMax
                StatusProgressbar.Value = 0
            End If


            Me.Text = path

            If ShowSubFolders Then
                ClsGlobal.gStatus = "ucPictureListview.LoadListView Loading Subfolders"

                ' Subfolders are skipped when hidden, system or temporary, with no override flag,
                ' and are inserted with the argument marking a directory.
                For Each imgPathDirectory In imgPathDirectories
                    If _blnESC Then Exit For
                    If ClsGlobal.gBLNEsc Then Exit For

                    If (File.GetAttributes(imgPathDirectory) And (FileAttributes.Hidden Or FileAttributes.System Or FileAttributes.Temporary)) = 0 Then
                        If imgPathDirectory <> path Then
                            InsertLVItem(imgPathDirectory, False, True, False, Nothing, Nothing, True, False)
                        End If
                    End If
                    If StatusProgressbar Is Nothing Then
                    ElseIf StatusProgressbar.Value < StatusProgressbar.Maximum Then
                        StatusProgressbar.Value += 1
                    End If
                Next

                ' Shortcut files are listed only with subfolders. Hidden, system or temporary ones
                ' are allowed when _blnLoadSystemHiddenTemporary is set.
                For Each vbFile In Directory.GetFiles(path, "*.lnk")
                    If _blnESC Then Exit For
                    If ClsGlobal.gBLNEsc Then Exit For

                    If _blnLoadSystemHiddenTemporary OrElse (File.GetAttributes(vbFile) And (FileAttributes.Hidden Or FileAttributes.System Or FileAttributes.Temporary)) = 0 Then


                        If vbFile <> path Then
                            InsertLVItem(vbFile, False, True, False, Nothing, Nothing, False, False)
                        End If

                    End If
                    If StatusProgressbar Is Nothing Then
                    ElseIf StatusProgressbar.Value < StatusProgressbar.Maximum Then
                        StatusProgressbar.Value += 1
                    End If
                Next
            End If

            ClsGlobal.gStatus = "ucPictureListview.LoadListView Loading UnsavedItems"
            ' Unsaved and checked items are merged before the directory files, so the existence
            ' check in the file loop skips paths those collections already added.
            LoadUnsaved()
            ClsGlobal.gStatus = "ucPictureListview.LoadListView Loading CheckedItems"
            LoadChecked()

            ClsGlobal.gStatus = "ucPictureListview.LoadListView Loading Files"

            For Each vbFile In imgPathfiles
                If _blnESC Then Exit For
                If ClsGlobal.gBLNEsc Then Exit For

                ' Duplicates are detected by full path: myCache.Contains in virtual mode,
                ' Items.ContainsKey in normal mode.
                If _blnLoadSystemHiddenTemporary OrElse (File.GetAttributes(vbFile) And (FileAttributes.Hidden Or FileAttributes.System Or FileAttributes.Temporary)) = 0 Then
                    'Corresponding do not call Insert() if listitem allready exists

                    If Me.VirtualMode AndAlso myCache.Contains(vbFile) Then
                        'do not add
                    ElseIf Not Me.VirtualMode AndAlso Items.ContainsKey(vbFile) Then
                        'do not add
                    Else
                        InsertLVItem(vbFile, False, True, False, Nothing, Nothing, False, True)
                    End If

                End If
                'status bar
                If StatusProgressbar Is Nothing Then
                ElseIf StatusProgressbar.Value < StatusProgressbar.Maximum Then
                    StatusProgressbar.Value += 1
                End If
            Next


            Me.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)

            ' Reapplies the last used sort column after all items are present.
            Sort(LastSortColumn, True)

        Catch ex As UnauthorizedAccessException
            MsgBox(ex.Message)
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "ucPictureListview.LoadListView")
        Finally
            ClsGlobal.gStatus = "ucPictureListview.LoadListView Finally"

            ' In virtual mode the visible size is synced to the cache even when the load stopped
            ' early. Both escape flags are cleared so a stale ESC does not cancel the next load.
            If Me.VirtualMode Then VirtualListSize = _myCache.Count
            Me.Visible = True
            EndUpdate()
            If StatusProgressbar IsNot Nothing Then
                StatusProgressbar.Visible = False
            End If

            _blnESC = False
            ClsGlobal.gBLNEsc = False
            _isLoading = False
            _blnDontCallOnScrollFinished = False

            Me.Cursor = Cursors.Default
        End Try
        ClsGlobal.gStatus = "ucPictureListview.LoadListView Call OnScroll..."
        ' Runs after the flags are reset. It is reached when the Try completes or an exception is
        ' caught, not after the early Exit Sub paths.
        Me.OnScrollFinished(False)

        ClsGlobal.gStatus = "ucPictureListview.LoadListView Finished"
    End Sub

    ''' <summary>
    ''' Empties both image lists and seeds indexes 0, 1 and 2 with the first tree-node image, the
    ''' folder link resource and the Edit resource. The large list is ThumbSize square and gets
    ''' images processed by clsGrafics.GetIcon; the small list is 32x32 and gets the raw images.
    ''' Both lists always grow in pairs, so any index later assigned from
    ''' LargeImageList.Images.Count - 1 is also valid in the small list.
    ''' </summary>
    Protected Sub InitImageLists()
        Me.LargeImageList.Images.Clear()
        Me.SmallImageList.Images.Clear()

        Me.LargeImageList.ImageSize = New System.Drawing.Size(ThumbSize, ThumbSize)
        Me.SmallImageList.ImageSize = New System.Drawing.Size(32, 32)

        Me.LargeImageList.ColorDepth = ColorDepth.Depth32Bit
        Me.SmallImageList.ColorDepth = ColorDepth.Depth32Bit

        Me.CheckBoxes = True

        Dim img As Image

        'add file/directory picture (first picture in treenode collection
        img = Me.TreeNodeImageList.Images(0)

        img = clsGrafics.GetIcon(_ThumbSize, img, 4)
        Me.LargeImageList.Images.Add(img)

        Me.SmallImageList.Images.Add(TreeNodeImageList.Images(0))

        ' add link picture
        img = My.Resources.folder_link
        img = clsGrafics.GetIcon(_ThumbSize, img, 4)
        Me.SmallImageList.Images.Add(My.Resources.folder_link)
        Me.LargeImageList.Images.Add(img)

        ' add folder picture
        img = My.Resources.Edit
        img = clsGrafics.GetIcon(_ThumbSize, img, 4)
        Me.SmallImageList.Images.Add(My.Resources.Edit)
        Me.LargeImageList.Images.Add(img)

    End Sub

    ''' <summary>
    ''' After a directory rename, rewrites Name for every item whose immediate parent directory
    ''' equals oldPath, keeping the file name, and refreshes its tooltip. Deeper descendants do not
    ''' match, because GetDirectoryName returns only the direct parent. Unsaved entries are updated
    ''' the same way; each failure is logged and the loop continues.
    ''' </summary>
    Private Sub ChangePath(ByVal oldPath As String, ByVal NewPath As String)
        If InvokeRequired Then
            Dim d As New RenameLVItemCallBack(AddressOf ChangePath)
            Invoke(d, New Object() {oldPath, NewPath})
        Else
            If VirtualMode = False Then
                For Each it As ListViewItem In Items
                    If System.IO.Path.GetDirectoryName(it.Name) = oldPath Then
                        it.Name = System.IO.Path.Combine(NewPath, System.IO.Path.GetFileName(it.Name))
                        SetLVToolTipText(it)
                    End If
                Next
            Else
                For Each it As ListViewItem In myCache
                    If System.IO.Path.GetDirectoryName(it.Name) = oldPath Then
                        it.Name = System.IO.Path.Combine(NewPath, System.IO.Path.GetFileName(it.Name))
                        SetLVToolTipText(it)
                    End If
                Next

            End If


            For Each av As clsCol.CheckedItem In colUnsavedItems
                If System.IO.Path.GetDirectoryName(av.FileName) = oldPath Then
                    Try
                        av.FileName = System.IO.Path.Combine(NewPath, System.IO.Path.GetFileName(av.FileName))
                        av.lvItem.Name = av.FileName

                    Catch ex As Exception
                        ClsGlobal.gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
                    End Try
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Adds every unsaved entry to the view, colored cyan. When an entry has stored images, both
    ''' are appended and the item points at the new last index; otherwise it gets no image (-1).
    ''' </summary>
    Private Sub LoadUnsaved()
        Dim blnNotExists As Boolean

        For Each av As clsCol.CheckedItem In _colUnsavedItems
            If _blnESC Then Exit For
            ' The local flag only ends the loop, while the global flag leaves the method; either
            ' way no further entries are added.
            If ClsGlobal.gBLNEsc Then Exit Sub

            blnNotExists = False
            Dim lvItem As ListViewItem = av.lvItem
            'initialitem validate: this occurs if the item was not loaded as temporary, but permanently
            If String.IsNullOrEmpty(lvItem.Name) OrElse String.IsNullOrEmpty(lvItem.Text) Then
                blnNotExists = True
                lvItem = RestoreLVItemFromChecked(av)

            End If
            If av.largeImage IsNot Nothing AndAlso av.smallImage IsNot Nothing Then
                Me.LargeImageList.Images.Add(av.largeImage)
                Me.SmallImageList.Images.Add(av.smallImage)
                lvItem.ImageIndex = LargeImageList.Images.Count - 1
            Else
                lvItem.ImageIndex = -1
            End If

            'add item
            If Not VirtualMode Then
                If blnNotExists OrElse Items.Contains(lvItem) Then
                Else
                    Items.Add(lvItem)
                End If
            Else
                If Not myCache.Contains(lvItem) Then
                    _myCache.Add(lvItem)
                End If
            End If
            lvItem.BackColor = Color.Cyan

            If StatusProgressbar IsNot Nothing AndAlso StatusProgressbar.Value < StatusProgressbar.Maximum Then StatusProgressbar.Value += 1
        Next
    End Sub

    ''' <summary>
    ''' Builds a fresh item with the file name as text, the full path as Name and the stored
    ''' properties in Tag, optionally with subitems. It writes the item back into the CheckedItem so
    ''' later loads find a valid item there.
    ''' </summary>
    Public Function RestoreLVItemFromChecked(ByVal item As clsCol.CheckedItem, Optional ByVal blnAddSubItems As Boolean = False) As ListViewItem
        'initialitem validate: this occurs if the item was not loaded as temporary, but permanently
        Dim NewLVItem As ListViewItem
        ' In non-virtual mode the restored item is added to Items here, so callers skip their own
        ' Items.Add when the item was restored.
        If VirtualMode Then
            NewLVItem = New ListViewItem(System.IO.Path.GetFileName(item.FileName))
        Else
            NewLVItem = Items.Add(System.IO.Path.GetFileName(item.FileName))
        End If
        NewLVItem.Tag = item.lvItemProps
        NewLVItem.Name = item.FileName
        If blnAddSubItems Then AddLVSubItems(NewLVItem)
        SetLVToolTipText(NewLVItem)
        item.lvItem = NewLVItem

        Return NewLVItem
    End Function

    ''' <summary>
    ''' Like LoadUnsaved, but entries that are also unsaved are skipped because they were already
    ''' added in cyan. Rebuilt entries are forced checked, and only checked items are added, colored
    ''' violet. Progress advances only for entries not skipped. An exception on one entry is
    ''' handled, and the loop moves on.
    ''' </summary>
    Private Sub LoadChecked()
        ClsGlobal.gStatus = "ucPictureListview.LoadChecked Start"

        Dim blnNotExists As Boolean
        For Each av As clsCol.CheckedItem In ColChecked
            If _blnESC Then Exit For
            If ClsGlobal.gBLNEsc Then Exit Sub
            Try
                If Not _colUnsavedItems.Contains(av.lvItem.Name) Then
                    blnNotExists = False
                    Dim lvItem As ListViewItem = av.lvItem
                    'initialitem validate: this occurs if the item was not loaded as temporary, but permanently
                    If String.IsNullOrEmpty(lvItem.Name) OrElse String.IsNullOrEmpty(lvItem.Text) Then
                        blnNotExists = True
                        lvItem = RestoreLVItemFromChecked(av, True)
                        lvItem.Checked = True
                    End If
                    If av.largeImage IsNot Nothing AndAlso av.smallImage IsNot Nothing Then
                        Me.LargeImageList.Images.Add(av.largeImage)
                        Me.SmallImageList.Images.Add(av.smallImage)
                        lvItem.ImageIndex = LargeImageList.Images.Count - 1
                    Else
                        lvItem.ImageIndex = -1
                    End If

                    If lvItem.Checked Then

                        If Not VirtualMode Then
                            If blnNotExists OrElse Items.Contains(lvItem) Then
                            Else
                                Items.Add(lvItem)
                            End If
                        Else
                            If Not myCache.Contains(lvItem) Then
                                _myCache.Add(lvItem)
                            End If
                        End If
                        lvItem.BackColor = Color.Violet


                    End If

                    If StatusProgressbar IsNot Nothing AndAlso StatusProgressbar.Value < StatusProgressbar.Maximum Then StatusProgressbar.Value += 1
                End If
            Catch ex As Exception
                clsErrorHandling.HandleError(ex, "ucPictureListview.LoadChecked")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Xor with True inverts each item's Checked state; for example, a checked item becomes
    ''' unchecked. In virtual mode nothing changes.
    ''' </summary>
    Public Sub CheckAll()
        Dim blnChecked As Boolean = True

        If Not VirtualMode Then
            For Each it As ListViewItem In Items
                it.Checked = it.Checked Xor blnChecked
            Next
        End If

    End Sub

#End Region

End Class
