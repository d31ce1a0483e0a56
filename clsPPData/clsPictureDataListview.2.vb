Imports System.Text.RegularExpressions
Imports System.IO
Imports PictureListView
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsErrorHandling
Imports LibBrabeTro.clsFTPWebDav
Imports clsPPData.clsPPDataTreeview
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Threading
Imports prjFTP
Imports System.Data.SQLite

Partial Public Class clsPictureDataListview

    ''' <summary>
    ''' Runs the designer initialisation first, then creates the DataLVItemCol over this control
    ''' unless one exists; DataItems repeats the same lazy creation, so both paths share a single
    ''' collection instance.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        If _DataLVItemCol Is Nothing Then
            _DataLVItemCol = New DataLVItemCol(Me)
        End If
    End Sub
    ''' <summary>
    ''' Counts the DataLVItems whose LVItemProps already hold an Img. Plain mode walks Items;
    ''' virtual mode walks myCache, the list that holds the items when the ListView is virtual.
    ''' </summary>
    Public ReadOnly Property UnsavedDataImages As Integer
        Get
            Dim VCount As Integer = 0
            If Not VirtualMode Then
                For Each LVItem As ListViewItem In Items
                    ' The Tag cast and the Img test are evaluated before the type test, so every
                    ' item in the list must carry an LVItemProps Tag for this count to work.
                    If CType(LVItem.Tag, LVItemProps).Img IsNot Nothing AndAlso TypeOf LVItem Is DataLVItem Then
                        VCount += 1
                    End If
                Next
            Else
                For Each LVItem As ListViewItem In myCache
                    If CType(LVItem.Tag, LVItemProps).Img IsNot Nothing AndAlso TypeOf LVItem Is DataLVItem Then
                        VCount += 1
                    End If
                Next
            End If
            Return VCount
        End Get
    End Property

    ''' <summary>
    ''' Holds the collection from the last copy or cut; CMnuPaste_Click falls back on it when the
    ''' clipboard does not give back a clsColDataLVItems object.
    ''' </summary>
    Public ReadOnly Property colCopy As clsColDataLVItems
        Get
            Return _colCopy
        End Get
    End Property
    ''' <summary>
    ''' Treeview zum lesen der Daten, damit wir den FTP-Loader nicht doppelt implementieren müssen
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property tvData() As clsPPDataTreeview
        'Set the value of a property
        Set(ByVal Value As clsPPDataTreeview)
            ' The treeview supplies DBPP (connection, UpdateAll, AddThumb), InsertFolder and
            ' clsInsertOrUpdateItem to the loading, drawing, paste and update code, which use it
            ' without a null check, so it must be set before a category is loaded or edited.
            _DataTreeview = Value
        End Set
        'Return the value of a property
        Get
            Return _DataTreeview
        End Get
    End Property
    ''' <summary>
    ''' Set together with Category by LoadCategory and cleared by every LoadFTPDir and LoadListView
    ''' override; a non-Nothing value means the list shows a catalogue category, and Sort, drag-over
    ''' and paste branch on its IsSlideShow flag.
    ''' </summary>
    Public ReadOnly Property ParentCategory As dsPP.ParentCategoriesRow
        Get
            Return _ParentCategory
        End Get
    End Property
    Public ReadOnly Property Category As dsPP.CategoriesRow
        Get
            Return _Category
        End Get
    End Property
    ''' <summary>
    ''' Creates the collection on first use if the constructor has not already done so.
    ''' </summary>
    Public ReadOnly Property DataItems() As DataLVItemCol
        Get
            If _DataLVItemCol Is Nothing Then
                _DataLVItemCol = New DataLVItemCol(Me)
            End If
            Return _DataLVItemCol
        End Get
    End Property
    ''' <summary>
    ''' External menu item whose drop-down is refilled from the selected context menu by InitCMenu
    ''' in Enter, in the category menu's Opening handler and in LoadCategory.
    ''' </summary>
    Public Property EditMenuData As ToolStripMenuItem
        Set(ByVal value As ToolStripMenuItem)
            _EditMenu = value
        End Set
        Get
            Return _EditMenu
        End Get
    End Property
    ''' <summary>
    ''' Before loading an FTP folder the base way, leaves category mode: when the category menu is
    ''' active and an earlier menu was saved, InitCMenu moves between the file submenu and that menu
    ''' and the earlier menu is restored, then both category rows are cleared so the rest of the
    ''' class treats the list as a folder view.
    ''' </summary>
    Public Overrides Sub LoadFTPDir(ByVal ftpProps As clsFTPWebDav.FTPProps, ByVal ShowSubFolders As Boolean, Optional ByVal VirtualMode As SByte = 2)
        If ContextMenuStrip Is CMnuPPDataListview AndAlso _lastContextMenu IsNot Nothing Then
            InitCMenu(cmnuFile.DropDownItems, _lastContextMenu.Items)
            ContextMenuStrip = _lastContextMenu
        End If
        _Category = Nothing
        _ParentCategory = Nothing
        MyBase.LoadFTPDir(ftpProps, ShowSubFolders, VirtualMode)
    End Sub
    ''' <summary>
    ''' A non-empty language is stored globally first, so both context menus and the base class pick
    ''' up the new texts in the same call.
    ''' </summary>
    Public Overrides Sub Initlang(Optional ByVal Language As String = "")
        ' gloLang setzen, falls Sprache vorgegeben wurde.
        If (Language <> "") Then
            ClsGlobal.Language(True) = Language
        End If
        InitCmnu(CMnuPPDataListview, Name)
        InitCmnu(cMnuInsert, Name)
        MyBase.Initlang(Language)

    End Sub
    ''' <summary>
    ''' Same category-mode exit as LoadFTPDir, done before the base class lists the local folder.
    ''' </summary>
    Public Overrides Sub LoadListView(ByVal path As String, ByVal VirtualMode As Boolean, ByVal ShowSubFolders As Boolean)
        If ContextMenuStrip Is CMnuPPDataListview AndAlso _lastContextMenu IsNot Nothing Then
            InitCMenu(cmnuFile.DropDownItems, _lastContextMenu.Items)
            ContextMenuStrip = _lastContextMenu
        End If
        _Category = Nothing
        _ParentCategory = Nothing
        MyBase.LoadListView(path, VirtualMode, ShowSubFolders)
    End Sub
    ''' <summary>
    ''' Same category-mode exit for an explicit list of files; clearing the rows before or after the
    ''' menu swap gives the same result.
    ''' </summary>
    Public Overrides Sub LoadListView(ByVal ColFiles As System.Collections.Specialized.StringCollection)
        _Category = Nothing
        _ParentCategory = Nothing
        If ContextMenuStrip Is CMnuPPDataListview AndAlso _lastContextMenu IsNot Nothing Then
            InitCMenu(cmnuFile.DropDownItems, _lastContextMenu.Items)
            ContextMenuStrip = _lastContextMenu
        End If
        MyBase.LoadListView(ColFiles)
    End Sub
    ''' <summary>
    ''' Draws thumbnails for the items visible in the client area once scrolling or loading has
    ''' finished. The first DataLVItem met opens the shared connection if it is closed and begins
    ''' _Dtrans, so thumbnails that DrawLVItem generates for missing sizes are all written under one
    ''' transaction, flushed by UpdateAll and committed at the end.
    ''' </summary>
    Public Overrides Sub OnScrollFinished(Optional ByVal Refresh As Boolean = False)
        gStatus = "clsPictureDataListview.OnScrollFinished Start"
        Dim blnDoUpdateAll As Boolean
        Dim blnAllUpdatesDone As Boolean
        ' LoadCategory sets this flag while it rebuilds the list and calls this method itself once
        ' the flag is cleared, so no pass runs on a half-filled list.
        If _blnDontCallOnScrollFinished Then
            gStatus = "clsPictureDataListview.OnScrollFinished Exit"
            Exit Sub
        End If
        ' Skips the pass in virtual mode, when LoadPicsOnScroll is set, on an empty list, during
        ' shutdown or sorting, and when picture loading on scroll is switched off.
        If VirtualMode OrElse LoadPicsOnScroll OrElse Items.Count < 1 OrElse _
            gShutdown OrElse blnIsSorting OrElse blnDontGetPicturesOnScroll Then
            gStatus = "clsPictureDataListview.OnScrollFinished Exit"
            Exit Sub
        End If
        Try
            Me.Cursor = Cursors.WaitCursor

            ' Virtual = True ist wichtig, da MouseScroll und geziehnene Scrollbar ein Listview.Scroll-Event auslöst!!!
            If Me.Visible AndAlso Not isLoading Then
                gStatus = "clsPictureDataListview.OnScrollFinished Enumerating Items"
                gStatusProgressbar.Minimum = 0
                ' One progress step per item, visible or not: a list of 500 items advances 500
                ' steps even when only 20 are drawn.
                gStatusProgressbar.Maximum = Items.Count
                gStatusProgressbar.Value = 0
                gStatusProgressbar.Visible = True
                If Items IsNot Nothing Then
                    ' Auszuführender Code: alle DataLVItems als Element aufnehmen

                    For Each LVItem As ListViewItem In Items
                        ' Exit Sub inside the Try still runs the Finally block, so the connection
                        ' is closed and the transaction disposed, but Commit is not reached.
                        If gShutdown Then
                            Exit Sub
                        End If
                        ' ESC ends the walk early; thumbnails drawn so far are still committed
                        ' below.
                        If blnESC Then
                            Exit For
                        End If
                        If LVItem IsNot Nothing Then
                            If TypeOf LVItem Is DataLVItem Then
                                ' blnAllUpdatesDone records that this call opened the connection,
                                ' so the Finally block closes it; a connection already open by a
                                ' caller is left open.
                                If Not blnAllUpdatesDone AndAlso _DataTreeview.DBPP.ConPP.State = ConnectionState.Closed Then
                                    _DataTreeview.DBPP.ConPP.Open()
                                    _DataTreeview.DBPP.blnDontUpdate = True
                                    blnAllUpdatesDone = True
                                End If
                                ' _Dtrans is a field: when a transaction already exists it is
                                ' reused and not committed here, and blnDoUpdateAll marks that
                                ' this call owns the one it began.
                                If Not blnDoUpdateAll AndAlso _Dtrans Is Nothing Then
                                    _Dtrans = _DataTreeview.DBPP.ConPP.BeginTransaction
                                    blnDoUpdateAll = True
                                End If
                            End If
                            ' Index -1 means the item is no longer part of the list, so it is
                            ' neither tested nor drawn.
                            If LVItem.Index > -1 Then
                                Try
                                    ' Only items whose bounds intersect the client rectangle are
                                    ' drawn, so loading cost follows what is on screen rather than
                                    ' list length.
                                    If ClientRectangle.IntersectsWith(LVItem.Bounds) Then
                                        Scroll = -1
                                        SetStatusLabel(GetLang("DrawItem", "Zeichne Bild ", Me) & LVItem.Name)
                                        gStatus = "clsPictureDataListview.OnScrollFinished Drawitem: " & LVItem.Name
                                        DrawLVItem(LVItem, Refresh)
                                        ' DoEvents lets the control repaint each new thumbnail and
                                        ' lets ESC set blnESC before the next item is checked.
                                        ClsGlobal.DoEvents(0)
                                    End If
                                Catch Ex As Exception
                                    ' A drawing failure is logged and jumps to the label past the
                                    ' loop, so the pass ends but the progress bar is still hidden
                                    ' and thumbnails written so far are committed.
                                    Try
                                        gLog.WriteException(Ex)
                                    Catch
                                    End Try
                                    GoTo BeenderOnScrollFinished
                                End Try
                            End If
                        End If
                        gStatusProgressbar.Value += 1
                    Next

BeenderOnScrollFinished:
                End If
                gStatusProgressbar.Visible = False
            End If
            ' The flag is cleared before UpdateAll runs with the pass transaction; Commit then
            ' stores every thumbnail row created in this pass at once.
            If blnAllUpdatesDone Then
                _DataTreeview.DBPP.blnDontUpdate = False
            End If
            If blnDoUpdateAll Then
                _DataTreeview.DBPP.UpdateAll(_Dtrans)
                _Dtrans.Commit()
            End If
        Catch Ex As Exception
            ' Rolls back only a transaction this call began; a reused transaction is left to its
            ' owner.
            If blnDoUpdateAll Then
                _Dtrans.Rollback()
            End If
            gLog.WriteException(Ex, TraceEventType.Error, MakeErrText(Ex))
        Finally
            ' Closes only a connection this call opened and clears the _Dtrans field, so the next
            ' pass or DrawLVItem never sees a finished transaction.
            If blnAllUpdatesDone Then
                _DataTreeview.DBPP.ConPP.Close()
                _DataTreeview.DBPP.blnDontUpdate = False
            End If
            If blnDoUpdateAll Then
                _Dtrans.Dispose()
                _Dtrans = Nothing
            End If
            Me.Cursor = Cursors.Default
        End Try
        gStatus = "clsPictureDataListview.OnScrollFinished Finished"
    End Sub
    ''' <summary>
    ''' An empty label or a missing item cancels the edit. FTP items are renamed on the server and
    ''' recorded for undo; catalogue items are renamed only in their PictureRow and saved through
    ''' UpdateDataLVItem; every other item goes to the base handler.
    ''' </summary>
    Public Overrides Sub ucPictureListview_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.LabelEditEventArgs)
        Dim FTPItem As clsPictureFTPListview.FTPLVItem
        Dim strLabel As String = e.Label
        If String.IsNullOrEmpty(strLabel) OrElse e.Item = -1 Then
            e.CancelEdit = True
            Exit Sub
        End If
        _SelLVItem = Items(e.Item)
        If _SelLVItem IsNot Nothing AndAlso TypeOf _SelLVItem Is clsPictureFTPListview.FTPLVItem Then
            FTPItem = CType(_SelLVItem, clsPictureFTPListview.FTPLVItem)
            ' Works on a clone so the item's own FTPProps stay the source side of RenameFile and
            ' of the undo entry.
            Dim newFTPProps As clsFTPWebDav.FTPProps = FTPItem.FTPProps.Clone()
            newFTPProps.File = strLabel
            Try
                clsFTPWebDav.RenameFile(FTPItem.FTPProps, newFTPProps)
                AddToUndo(FTPItem.FTPProps, newFTPProps, GetLang("Rename", "umbenennen", "general"), clsUndo.EnumActionType.Rename, SelLVItem, SelImagePath, Nothing, False, Nothing, "")
            Catch Ex As Exception
                e.CancelEdit = True
                HandleError(Ex, "clsPictureDataListview.ucPictureListview_AfterLabelEdit")
            End Try
        ElseIf _SelLVItem IsNot Nothing AndAlso TypeOf _SelLVItem Is DataLVItem Then
            ' A picture of a category is renamed in the catalogue, not on disk.
            Dim DLVItem As DataLVItem = CType(_SelLVItem, DataLVItem)
            ' The old name is kept so a failed save puts the row back in step with the label that
            ' CancelEdit restores.
            Dim formerName As String = DLVItem.PictureRow.Name
            DLVItem.PictureRow.Name = strLabel
            Try
                UpdateDataLVItem(DLVItem, True)
            Catch Ex As Exception
                e.CancelEdit = True
                DLVItem.PictureRow.Name = formerName
                HandleError(Ex, "clsPictureDataListview.ucPictureListview_AfterLabelEdit")
            End Try
        Else
            MyBase.ucPictureListview_AfterLabelEdit(sender, e)
        End If
    End Sub
    ''' <summary>
    ''' For a DataLVItem without an Img and without an image yet (or when Refresh is set), reads
    ''' both thumbnail sizes from the dataset, appends them to the image lists and returns without
    ''' calling the base drawing. Every other case, including a DataLVItem that already has an
    ''' image, falls through to the base DrawLVItem.
    ''' </summary>
    Public Overrides Sub DrawLVItem(ByRef Item As ListViewItem, Optional ByVal Refresh As Boolean = False, Optional ByVal blnNoMultiTask As Boolean = False)
        Dim Props As LVItemProps = CType(Item.Tag, LVItemProps)
        If TypeOf Item Is DataLVItem AndAlso Props IsNot Nothing AndAlso Props.Img Is Nothing Then
            If Item.ImageIndex = -1 OrElse Refresh Then
                gStatus = "clsPictureDataListview.DrawLVItem LoadImages DataLVItem: " & Item.Name
                Dim ThumbLarge As Image
                Dim drPics As dsPP.PicturesRow = CType(Item, DataLVItem).PictureRow
                Try
                    Me.Cursor = Cursors.WaitCursor
                    clsGrafics.INCIsDrawing()
                    ThumbLarge = Nothing
                    Dim ThumbSmall As Image = Nothing
                    If drPics IsNot Nothing Then
                        ' Passing _Dtrans lets a thumbnail created for a missing size join the
                        ' transaction of a running OnScrollFinished pass; outside a pass the field
                        ' is Nothing.
                        GetThumbsOfPictureRow(drPics, ThumbLarge, ThumbSmall, _Dtrans)
                        If ThumbLarge IsNot Nothing Then
                            Try
                                ' Large and small thumbnails are appended as a pair so one
                                ' ImageIndex is valid in both lists; with 10 images already
                                ' present, the new pair lands at index 10, which is Count - 1.
                                LargeImageList.Images.Add(ThumbLarge)
                                SmallImageList.Images.Add(ThumbSmall)
                                Item.ImageIndex = LargeImageList.Images.Count - 1
                                ' Refreshes the item's unsaved or checked state now that it has an
                                ' image.
                                UpdateUnsavedChecked(Item)
                            Catch Ex As Exception
                                Try
                                    gLog.WriteException(Ex, TraceEventType.Error, "clsPictureDataListview.DrawLVItem")
                                Catch
                                End Try
                            End Try
                        End If
                    End If
                    ' Leaving inside the Try still restores the cursor and decrements the drawing
                    ' counter in Finally; the base drawing is skipped even when the row had no
                    ' usable thumbnail.
                    Exit Sub
                Catch Ex As Exception
                    HandleError(Ex, "clsPictureDataListview.DrawLVItem")
                    Exit Sub
                Finally
                    Me.Cursor = Cursors.Default
                    clsGrafics.DECIsDrawing()
                End Try
            End If
        End If
        gStatus = "clsPictureDataListview.DrawLVItem LoadImages LVItem: " & Item.Name
        Try
            ' The drawing counter is raised only for single-threaded drawing or when
            ' blnNoMultiTask is set, and the Finally block lowers it under the same test, so the
            ' two calls stay balanced even if the base throws.
            If Not _blnMultiThread OrElse blnNoMultiTask Then
                clsGrafics.INCIsDrawing()
            End If
            MyBase.DrawLVItem(Item, Refresh, blnNoMultiTask)
        Finally
            Me.Cursor = Cursors.Default
            If Not _blnMultiThread OrElse blnNoMultiTask Then
                clsGrafics.DECIsDrawing()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Shows one category: disables menus, hides and empties the list, switches to the category
    ''' context menu, refills the dataset unless blnSearch is set, restores unsaved and checked
    ''' items, inserts one item per link row, re-sorts, and finally shows the list and runs one
    ''' scroll pass. VirtualMode 2 keeps the current mode; any other value is assigned, 0 turning
    ''' virtual mode off and any non-zero value turning it on.
    ''' </summary>
    Public Sub LoadCategory(ByVal drParentCat As dsPP.ParentCategoriesRow, Optional ByVal blnSearch As Boolean = False, Optional ByVal VirtualMode As SByte = 2)
        Dim VCount As Integer
        ' Clears the global ESC flag so a cancel from an earlier operation does not stop this
        ' load.
        gblnDontSelectFocus = True
        gBLNEsc = False
        gStatus = "clsPictureDataListview LoadCategory Start"
        Dim drCat As dsPP.CategoriesRow
        ' A missing parent category returns before any state is touched, so menus, visibility and
        ' the list stay as they were.
        If drParentCat Is Nothing Then Exit Sub
        drCat = drParentCat.CategoriesRowByParentCatCat_Cat
        Dim drPics As dsPP.PicturesRow
        Dim drCatOPics As dsPP.CategoriesOfPicturesRow
        Try
            RaiseEnableMenus(Me, New EnableMenusEventArgs(False))

            ' Suppresses scroll passes during the rebuild; the Finally block clears the flag and
            ' the call after it draws once.
            _blnDontCallOnScrollFinished = True
            BeginUpdate()
            ' Hiding the control also blocks drawing in OnScrollFinished, which only works while
            ' the list is visible.
            Me.Visible = False
            ColSelected.Clear()
            ' Both modes clear Items; virtual mode also zeroes VirtualListSize and empties
            ' myCache, the list virtual items are served from.
            If Not Me.VirtualMode Then
                Items.Clear()
            Else
                Items.Clear()
                VirtualListSize = 0
                myCache.Clear()
            End If
            If VirtualMode <> 2 Then

                Me.VirtualMode = VirtualMode
            End If
            If drCat IsNot Nothing Then
                ' A deleted or detached category ends the load here; the Finally block still shows
                ' the now empty list and re-enables the menus.
                If drCat.RowState = DataRowState.Deleted OrElse drCat.RowState = DataRowState.Detached Then
                    Exit Sub
                End If

                ' Entering category mode saves the current menu once in _lastContextMenu, makes
                ' the file submenu visible and copies between the saved menu and that submenu; the
                ' load overrides call InitCMenu with the two collections in the opposite order
                ' when they switch back.
                If ContextMenuStrip Is Nothing OrElse Not ContextMenuStrip Is CMnuPPDataListview Then
                    If _lastContextMenu Is Nothing Then
                        _lastContextMenu = ContextMenuStrip
                    End If
                    Me.cmnuFile.Visible = True
                    If Not _EditMenu Is Nothing Then
                        If Not SelectedContextMenu Is Nothing Then
                            gStatus = "clsPictureDataListview LoadCategory InitCMenu"
                            InitCMenu(_EditMenu.DropDownItems, SelectedContextMenu.Items)
                        End If
                        SelectedContextMenu = CMnuPPDataListview
                    End If
                    If _lastContextMenu IsNot Nothing AndAlso _lastContextMenu.Items.Count > 0 Then
                        __cmnuFile = cmnuFile
                        InitCMenu(_lastContextMenu.Items, cmnuFile.DropDownItems)
                    End If
                    ContextMenuStrip = CMnuPPDataListview
                End If
                ' Handlers receive the category before the dataset tables are cleared and
                ' refilled.
                RaiseEvent LoadingCategory(drParentCat, New CategoryLoadingEventArgs(drCat))
                ' A search keeps the rows already in the dataset. Otherwise Thumbs and
                ' CategoriesOfPictures, whose rows hang off Pictures rows, are cleared before
                ' Pictures itself, and then the tables are refilled for this category.
                If Not blnSearch Then
                    With CType(drParentCat.Table.DataSet, dsPP)
                        gStatus = "clsPictureDataListview LoadCategory Clear"
                        .Thumbs.Clear()
                        .CategoriesOfPictures.Clear()
                        .Favorites.Clear()
                        .Pictures.Clear()
                        Try
                            gStatus = "clsPictureDataListview LoadCategory EnforceConstraints"
                            .EnforceConstraints = True
                            gStatus = "clsPictureDataListview LoadCategory FillDSPPT"
                            ' A fill failure is reported but loading continues with whatever rows
                            ' the dataset now holds.
                            .FilldsPPT(drCat, Nothing, True, False, True)
                        Catch Ex As Exception
                            HandleError(Ex, "clsPictureDataListview LoadCategory")
                        End Try
                    End With
                End If

                ' Sortierung löschen
                InitImageLists()
                ' Sorting is switched off while items are appended and applied once after the
                ' loop.
                Sorting = SortOrder.None

                ' iscategory-Eigenschaft und Kategorieinhalt löschen
                _isLoading = True
                ' From here the list is bound to the category and no longer to a folder path or
                ' its sub folders.
                ListViewItemSorter = Nothing
                _Category = drCat
                _ParentCategory = drParentCat
                _Path = ""
                ShowSubFolders = False
                gStatus = "clsPictureDataListview LoadCategoryNumber of ChildCategories: " & drCat.GetCategoriesOfPicturesRows.Length

                ' ProgressBar Maximum Speichern und ProgressBar.Maximum auf die anzahl der Einträge setzen

                If Not StatusProgressbar Is Nothing Then
                    ' The progress maximum counts unsaved entries, checked entries and link rows,
                    ' because each of the three loops steps once per entry: 2 unsaved, 3 checked
                    ' and 40 pictures give 45.
                    VCount += colUnsavedItems.Count
                    VCount += ColChecked.Count
                    StatusProgressbar.Maximum = VCount + drCat.GetCategoriesOfPicturesRows.Length
                    StatusProgressbar.Value = 0
                    StatusProgressbar.Visible = True
                End If
                ' Unsaved and checked items are restored before the category's pictures;
                ' InsertDataLVItem skips any path already in either collection, so a restored item
                ' is not added twice.
                LoadUnsaved()
                LoadChecked()
                ' Dateien aus der DB in die ListView laden
                gStatus = "clsPictureDataListview LoadCategory Loading Pictures"
                ' Each link row is appended unsorted with no immediate drawing; thumbnails come
                ' from the single scroll pass after the Finally block.
                For Each drCatOPics In drCat.GetCategoriesOfPicturesRows
                    If Not StatusProgressbar Is Nothing Then StatusProgressbar.Value += 1
                    drPics = drCatOPics.PicturesRow
                    InsertLVItem(drPics, drCatOPics, drParentCat, False, True, False)
                    ' ESC stops after the current picture; items inserted so far stay in the list.
                    If gBLNEsc Then
                        gBLNEsc = False
                        Exit For
                    End If
                Next
                If Not StatusProgressbar Is Nothing Then StatusProgressbar.Visible = False
                _isLoading = False
                ' Colum Header vergrößern
                AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)

                ' Applies the last sort column, which for slide-show categories orders by stored
                ' position.
                Sort(LastSortColumn, True)
                ClsGlobal.DoEvents(0)
                ' Restores _Category from drCat if it was cleared while items were being inserted.
                If _Category Is Nothing Then
                    If drCat Is Nothing Then
                        Throw New ApplicationException("Category is nothing!")
                    Else
                        _Category = drCat
                    End If
                End If
            End If
        Catch Ex As UnauthorizedAccessException
            ' Access errors are shown directly to the user; every other error goes through
            ' HandleError.
            MsgBox(Ex.Message)
        Catch Ex As Exception
            HandleError(Ex, "ucPictureListview.LoadListView")
        Finally
            gStatus = "clsPictureDataListview LoadCategory Finally"
            ' In virtual mode the displayed size is set once from myCache, since unsorted inserts
            ' only add to the cache.
            If Me.VirtualMode Then
                VirtualListSize = myCache.Count
            End If
            Me.Visible = True
            EndUpdate()
            Me.Cursor = Cursors.Default
            If Not StatusProgressbar Is Nothing Then StatusProgressbar.Visible = False
            RaiseEnableMenus(Me, New EnableMenusEventArgs(True))
            blnESC = False
            gBLNEsc = False
            _isLoading = False
            gblnDontSelectFocus = False
            _blnDontCallOnScrollFinished = False
        End Try
        ' Runs after the Finally block, when the list is visible and the suppress flag is cleared,
        ' so visible thumbnails are drawn once.
        OnScrollFinished()
    End Sub
    ''' <summary>
    ''' Puts each entry of colUnsavedItems back into the list. An item with an empty Name or Text is
    ''' rebuilt from its stored entry and is not added to Items here; DataLVItems get their rows
    ''' re-bound; stored images are re-added as a pair; each item is marked cyan.
    ''' </summary>
    Private Sub LoadUnsaved()
        gStatus = "clsPictureDataListview LoadUnsaved Start"
        Dim blnUpdate As Boolean
        For Each chkItem As clsCol.CheckedItem In colUnsavedItems
            Dim LVItem As ListViewItem
            blnUpdate = False
            ' blnESC only leaves the loop, gBLNEsc leaves the method; either way later entries are
            ' not restored.
            If blnESC Then Exit For
            If gBLNEsc Then Exit Sub
            LVItem = chkItem.lvItem
            If String.IsNullOrEmpty(LVItem.Name) OrElse String.IsNullOrEmpty(LVItem.Text) Then
                blnUpdate = True
                LVItem = RestoreLVItemFromChecked(chkItem, False)
            End If
            If TypeOf LVItem Is DataLVItem Then
                RestoreDLVItem(CType(LVItem, DataLVItem))
            End If
            ' Both stored images must be present to be added, so the large and small lists keep
            ' one shared index; otherwise the item shows no image.
            If chkItem.largeImage IsNot Nothing AndAlso chkItem.smallImage IsNot Nothing Then
                LargeImageList.Images.Add(chkItem.largeImage)
                SmallImageList.Images.Add(chkItem.smallImage)
                LVItem.ImageIndex = LargeImageList.Images.Count - 1
            Else
                LVItem.ImageIndex = -1
            End If
            If Not VirtualMode Then
                If Not blnUpdate Then
                    If Not Items.Contains(LVItem) Then
                        Items.Add(LVItem)
                    End If
                End If
            Else
                ' In virtual mode every entry, rebuilt or not, goes into myCache unless it is
                ' already there.
                If Not myCache.Contains(LVItem) Then
                    myCache.Add(LVItem)
                End If

            End If
            LVItem.BackColor = Color.Cyan
            StatusProgressbar.Value += 1
        Next
    End Sub
    ''' <summary>
    ''' Re-binds a DataLVItem that has no link row or is linked to a category other than the one
    ''' shown. When its PictureRow was detached (for example after LoadCategory cleared Pictures),
    ''' the row is fetched again by the stored PictureID, and the link row is looked up by the
    ''' stored CatOPicsID when it too is missing or detached.
    ''' </summary>
    Private Sub RestoreDLVItem(ByRef dLVItem As DataLVItem)
        Dim blnOpened As Boolean

        Dim dsPP As dsPP
        If dLVItem.CatOPicsRow Is Nothing OrElse dLVItem.CatOPicsRow.CategoriesRow IsNot Category Then
            dsPP = dLVItem.PictureRow.Table.DataSet
            ' The connection is opened only when closed and closed in Finally only when this call
            ' opened it.
            If dsPP.ConPP.State = ConnectionState.Closed Then
                dsPP.ConPP.Open()
                blnOpened = True
            End If
        Else
            Exit Sub
        End If
        Try
            Dim Pos As Long
            If _ParentCategory IsNot Nothing AndAlso Not _ParentCategory.IsSlideShow Then
                Pos = 0
            Else
                Pos = dsPP.getNextPositionOfCat(_Category.ID)
            End If
            If dLVItem.PictureRow.RowState = DataRowState.Detached Then
                dLVItem.PictureRow = dsPP.FilldsPPTBYPictureID(dLVItem.PictureID, False, Nothing)
                If dLVItem.CatOPicsRow Is Nothing OrElse dLVItem.CatOPicsRow.RowState = DataRowState.Detached Then
                    dLVItem.CatOPicsRow = dsPP.CategoriesOfPictures.FindByID(dLVItem.CatOPicsID)
                End If
            End If
        Catch Ex As Exception
            HandleError(Ex)
        Finally
            If blnOpened Then
                dsPP.ConPP.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Same restore as LoadUnsaved for ColChecked, except rebuilt items are forced to Checked, only
    ''' checked items are added and marked violet, and the progress bar still steps for every entry.
    ''' </summary>
    Private Sub LoadChecked()
        gStatus = "clsPictureDataListview LoadChecked Start"
        Dim blnUpdate As Boolean
        For Each chkItem As clsCol.CheckedItem In ColChecked
            Dim LVItem As ListViewItem
            blnUpdate = False
            If blnESC Then Exit For
            If gBLNEsc Then Exit Sub
            LVItem = chkItem.lvItem
            If String.IsNullOrEmpty(LVItem.Name) OrElse String.IsNullOrEmpty(LVItem.Text) Then
                blnUpdate = True
                LVItem = RestoreLVItemFromChecked(chkItem, True)
                LVItem.Checked = True
            End If
            If TypeOf LVItem Is DataLVItem Then
                RestoreDLVItem(CType(LVItem, DataLVItem))
            End If
            If chkItem.largeImage IsNot Nothing AndAlso chkItem.smallImage IsNot Nothing Then
                LargeImageList.Images.Add(chkItem.largeImage)
                SmallImageList.Images.Add(chkItem.smallImage)
                LVItem.ImageIndex = LargeImageList.Images.Count - 1
            Else
                LVItem.ImageIndex = -1
            End If
            If LVItem.Checked Then
                If Not VirtualMode Then
                    If Not blnUpdate Then
                        If Not Items.Contains(LVItem) Then
                            Items.Add(LVItem)
                        End If
                    End If
                Else
                    If Not myCache.Contains(LVItem) Then
                        myCache.Add(LVItem)
                    End If

                End If
                LVItem.BackColor = Color.Violet
            End If
            StatusProgressbar.Value += 1
        Next
    End Sub
    ''' <summary>
    ''' Returns Nothing without inserting when there is no picture row; otherwise forwards to
    ''' InsertDataLVItem with no images and no transaction.
    ''' </summary>
    Public Overloads Function InsertLVItem(ByVal drPics As dsPP.PicturesRow, _
                ByVal drCatOPics As dsPP.CategoriesOfPicturesRow, _
                ByVal drParentCat As dsPP.ParentCategoriesRow, _
                       Optional ByVal sort As Boolean = False, _
                       Optional ByVal UpdateVCache As Boolean = True, _
                       Optional ByVal blnLoadIfVisible As Boolean = False) As DataLVItem
        If drPics IsNot Nothing Then
            Return InsertDataLVItem(drPics, drCatOPics, drParentCat, sort, UpdateVCache, blnLoadIfVisible, Nothing, Nothing, Nothing)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Picks thumbnails from the picture's thumb rows: a row whose AbsSize equals ThumbSize gives
    ''' the large image, a 32 row gives the small one, and the biggest other row is remembered. With
    ''' ThumbSize 128 and rows of 32 and 256, the small image comes from the 32 row and a new 128
    ''' thumbnail is scaled from the 256 row and stored. Detached or deleted rows leave both outputs
    ''' as passed in.
    ''' </summary>
    Private Sub GetThumbsOfPictureRow(ByVal drPics As dsPP.PicturesRow, _
                                      ByRef ThumbLarge As Image, _
                                      ByRef ThumbSmall As Image, _
                                      Optional ByVal DTrans As SQLiteTransaction = Nothing)
        gStatus = "clsPictureDataListview.GetThumbsOfPictureRow Start"
        Dim drThumbs As dsPP.ThumbsRow()
        Dim imgFullSize As Image
        Dim intBiggestThumb As Long
        Dim drThumbBiggest As dsPP.ThumbsRow
        Try
            If drPics IsNot Nothing AndAlso drPics.RowState <> DataRowState.Detached AndAlso drPics.RowState <> DataRowState.Deleted Then
                drThumbs = drPics.GetThumbsRowsAndFill
                For Each drThumb As dsPP.ThumbsRow In drThumbs
                    ' The ThumbSize test comes first, so when ThumbSize is 32 the 32 row fills
                    ' only the large image and the small one is derived after the loop.
                    If drThumb.AbsSize = ThumbSize Then
                        ThumbLarge = clsGrafics.ImageFROMByte(drThumb.Thumb)
                        If ThumbLarge IsNot Nothing AndAlso ThumbSmall IsNot Nothing Then
                            Exit For
                        End If
                    ElseIf drThumb.AbsSize = 32 Then
                        ThumbSmall = clsGrafics.ImageFROMByte(drThumb.Thumb)
                        If ThumbLarge IsNot Nothing AndAlso ThumbSmall IsNot Nothing Then
                            Exit For
                        End If
                    ElseIf drThumb.AbsSize > intBiggestThumb Then
                        drThumbBiggest = drThumb
                        intBiggestThumb = drThumb.AbsSize
                    End If
                Next
                If ThumbLarge Is Nothing AndAlso drThumbBiggest IsNot Nothing Then
                    imgFullSize = clsGrafics.ImageFROMByte(drThumbBiggest.Thumb)
                    ThumbLarge = clsGrafics.GetThumb(ThumbSize, imgFullSize)
                    ' The thumbnail scaled to the requested size is stored under the caller's
                    ' transaction, so later reads find it directly.
                    _DataTreeview.DBPP.AddThumb(drPics, ThumbLarge, True, True, drThumbBiggest.ThumbsFast, DTrans)
                End If
                ' Without a large image the small one is dropped too, so callers that test only
                ' the large image never add an unpaired small one.
                If ThumbLarge Is Nothing Then
                    ThumbSmall = Nothing
                ElseIf ThumbSmall Is Nothing Then
                    ' With fast thumbnails enabled and EXIF properties present in the large image,
                    ' the fast scaler is used; otherwise ordinary scaling produces the 32 image.
                    If clsGrafics.ThumbsFast AndAlso clsExif.ContainsProperties(ThumbLarge) Then
                        ThumbSmall = clsGrafics.GetThumbFastFromImg(32, ThumbLarge)
                    Else
                        ThumbSmall = clsGrafics.GetThumb(32, ThumbLarge)
                    End If
                End If
            End If
        Catch Ex As Exception
            HandleError(Ex, ClassName & ".GetThumbsOfPictureRow")
        End Try
    End Sub
    ''' <summary>
    ''' Creates or reuses the DataLVItem for one picture row, keyed by the row's file path.
    ''' Thumbnail files, unsupported extensions and paths held in ColChecked or colUnsavedItems get
    ''' no item and Nothing is returned. A new item is appended or inserted in name order into Items
    ''' or myCache; sub items and tooltip are then filled, and the item may be drawn at once.
    ''' </summary>
    Public Function InsertDataLVItem(ByVal drPics As dsPP.PicturesRow, _
                ByVal drCatOPics As dsPP.CategoriesOfPicturesRow, _
                ByVal drParentCat As dsPP.ParentCategoriesRow, _
                Optional ByVal sort As Boolean = False, _
                Optional ByVal UpdateVCache As Boolean = True, _
                Optional ByVal blnLoadIfvisible As Boolean = False, _
                Optional ByRef LargeImage As Image = Nothing, _
                Optional ByRef SmallImage As Image = Nothing, _
                Optional ByVal DTrans As SQLiteTransaction = Nothing) As DataLVItem
        ' A Static local in an instance method is created once per control; with an initial count
        ' of 1 it lets one caller at a time through, and Finally always releases it.
        Static sem As New Semaphore(1, gmaxThreadCount + 2)
        Try
            sem.WaitOne()
            gStatus = "clsPictureDataListview.InsertLVItem Start"
            Dim blnNewListviewitem As Boolean
            Dim intInsertIndex As Integer
            Dim blnCategory As Boolean
            ' The extension test is a substring search in this string, so ".tif" and ".tiff" both
            ' pass, as does any fragment such as ".jp" that appears inside it; raw extensions are
            ' appended only when ShowRaw is set.
            Dim strFiletypes = ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm" + If(ShowRaw, RawExtension, "")

            Dim lviPic As ListViewItem = Nothing
            Dim strPath As String

            Dim strPathname As String = drPics.File
            ' A call from another thread is marshalled to the UI thread with the file path and
            ' sort flag; returning here still releases the semaphore.
            If InvokeRequired Then
                Dim d As New InsertLVItemCallback(AddressOf InsertLVItem)
                Return CType(Invoke(d, New Object() {strPathname, sort}), DataLVItem)
            End If

            Dim strExt As String
            Try
                strPath = System.IO.Path.GetFileName(strPathname)
                strExt = System.IO.Path.GetExtension(strPathname).ToLower
                ' Hauptordner, nicht unterordner. kein Thumb und nicht versteckt
                ' Prüfen ob FileExt/DirectoryExt erfüllt ist/sind und eintragen:
                If Not RegExThumb.IsMatch(strPathname) Then
                    ' An empty extension never passes, so files without an extension get no item.
                    If Not String.IsNullOrEmpty(strExt) AndAlso strFiletypes.IndexOf(strExt) <> -1 Then
                        'Listviewitem erstellen
                        If ColChecked.Count = 0 OrElse Not ColChecked.Contains(strPathname) Then
                            If colUnsavedItems.Count = 0 OrElse Not colUnsavedItems.Contains(strPathname) Then
                                ' In plain mode this test always holds; in virtual mode it holds
                                ' when the key is in Items or the path is not yet cached, and a
                                ' cached path goes to UpdateLVItem below instead.
                                If Not VirtualMode OrElse Items.ContainsKey(strPathname) OrElse _
                                    (VirtualMode AndAlso Not myCache.Contains(strPathname)) Then
                                    ' An existing DataLVItem with this key is reused; a missing
                                    ' key or a plain item with this key gets a new DataLVItem
                                    ' bound to the three rows.
                                    If Items(strPathname) Is Nothing OrElse Not TypeOf Items(strPathname) Is DataLVItem Then
                                        lviPic = New DataLVItem(drPics, drCatOPics, drParentCat)
                                        blnNewListviewitem = True
                                    Else
                                        lviPic = Items(strPathname)
                                    End If

                                    With drPics
                                        Dim intWidth As Long = If(.IsWidthNull, 0, .Width)
                                        Dim intHeight As Long = If(.IsHeightNull, 0, .Height)
                                        Dim intsize As Long = If(.IsSizeNull, 0, .Size)
                                        ' Null width, height and size columns are passed as 0.
                                        clsGrafics.SetLVItemProps(lviPic, Nothing, _
                                            New Size(intWidth, intHeight), _
                                            intsize, strPathname, -1, False, False _
                                            )
                                    End With

                                    ' The full file path is the item key used by Items lookups,
                                    ' ContainsKey, clipboard file lists and clsColDataLVItems.
                                    lviPic.Name = strPathname

                                    ' Only new items are placed in the list; a reused item keeps
                                    ' its position.
                                    If blnNewListviewitem Then
                                        If Not sort Then
                                            If VirtualMode Then
                                                'Einfach einsortieren: Neu einlesen und vorher ID des selItem-Textes als zu selektierender Eintrag merken.
                                                myCache.Add(lviPic)
                                            Else
                                                Items.Add(lviPic)
                                            End If

                                        Else
                                            ' Sorted insert: the first item whose Text compares
                                            ' greater than the new file name marks the slot. With
                                            ' texts "a.jpg" and "c.jpg", a new "b.jpg" goes to
                                            ' index 1; with no greater text it is appended.
                                            If VirtualMode Then
                                                intInsertIndex = 0
                                                For intInsertIndex = 0 To myCache.Count - 1
                                                    If myCache(intInsertIndex).Text > strPath Then
                                                        blnCategory = True
                                                        Exit For
                                                    End If
                                                Next
                                                If blnCategory Then
                                                    myCache.Insert(intInsertIndex, lviPic)
                                                Else
                                                    myCache.Add(lviPic)
                                                End If
                                                ' A virtual item is redrawn only when visible, and
                                                ' VirtualListSize follows the cache only when
                                                ' UpdateVCache is set.
                                                If lviPic.Bounds.IntersectsWith(ClientRectangle) Then
                                                    RedrawItems(lviPic.Index, lviPic.Index, False)
                                                End If
                                                If UpdateVCache Then
                                                    'sobald die erste Kategorie (bzw. datei) nach einem ordner steht, einfügen
                                                    VirtualListSize = myCache.Count
                                                End If
                                            Else
                                                intInsertIndex = 0
                                                '''liste durchsuchen: wenn der Pfad alphabetisch größer als der des 
                                                '''Items ist, an der Stelle einfügen: item.index = strpath.CompareTo (listviewitem.text) < 0
                                                For intInsertIndex = 0 To Items.Count - 1
                                                    If Items(intInsertIndex).Text > strPath Then
                                                        blnCategory = True
                                                        Exit For
                                                    End If
                                                Next
                                                If blnCategory Then
                                                    Items.Insert(intInsertIndex, lviPic)
                                                    ' With LoadPicsOnScroll only the new row is redrawn;
                                                    ' otherwise a full scroll pass draws the visible
                                                    ' thumbnails.
                                                    If LoadPicsOnScroll Then
                                                        RedrawItems(lviPic.Index, lviPic.Index, False)
                                                    Else
                                                        OnScrollFinished()
                                                    End If
                                                Else
                                                    Items.Add(lviPic)
                                                    If LoadPicsOnScroll Then
                                                        RedrawItems(lviPic.Index, lviPic.Index, False)
                                                    Else
                                                        OnScrollFinished()
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' Images handed in by the caller are added as a pair and
                                    ' become the item's image at the new last index.
                                    If Not LargeImage Is Nothing AndAlso Not SmallImage Is Nothing Then
                                        LargeImageList.Images.Add(LargeImage)
                                        SmallImageList.Images.Add(SmallImage)
                                        lviPic.ImageIndex = LargeImageList.Images.Count - 1
                                    End If
                                    ' AddLVSubItems returns at once when sub items exist, so a
                                    ' reused item keeps its columns.
                                    AddLVSubItems(lviPic)
                                    SetLVToolTipText(lviPic)
                                    ' Draws immediately only when requested and only if the item
                                    ' is on screen.
                                    If blnLoadIfvisible Then
                                        If ClientRectangle.IntersectsWith(lviPic.Bounds) Then
                                            Scroll = -1
                                            DrawLVItem(lviPic)
                                        End If
                                    End If
                                ElseIf (Not String.IsNullOrEmpty(strPathname) AndAlso Not VirtualMode AndAlso Items.ContainsKey(strPathname)) OrElse _
                                    (VirtualMode AndAlso myCache.Contains(strPathname)) Then
                                    ' A path already cached in virtual mode is refreshed in place;
                                    ' lviPic stays Nothing, so Nothing is returned.
                                    UpdateLVItem(strPathname, "", False, False)
                                End If
                            Else
                                Return Nothing
                            End If
                        Else
                            If Not String.IsNullOrEmpty(strPathname) AndAlso Not VirtualMode AndAlso Items.ContainsKey(strPathname) Then

                            ElseIf VirtualMode AndAlso Not myCache.Contains(strPathname) Then

                            End If

                        End If
                    End If
                End If
            Catch ex As Exception
                'Lösche strPath und strPathname aus der Suchliste, da ein Fehler aufgetreten ist
                HandleError(ex)
            End Try
            ' After an error the item as built so far, possibly Nothing, is returned.
            Return lviPic
        Finally
            sem.Release()
        End Try
    End Function
    ''' <summary>
    ''' Re-reads one picture through the shared InsertOrUpdateItem with the row's file, comment and
    ''' description and the link row's current position, without parent category or transaction; the
    ''' item must have a link row because its Position is read.
    ''' </summary>
    Public Sub UpdateDataLVItem(ByVal LVItem As DataLVItem, ByVal blnUpdateExif As Boolean)

        tvData.clsInsertOrUpdateItem.InsertOrUpdateItem(Nothing, LVItem.PictureRow.File, True, True, True, True, clsGrafics.ThumbsFast, False, blnUpdateExif, False, LVItem.PictureRow.Comment, LVItem.PictureRow.Description, "", LVItem, Nothing, LVItem.CatOPicsRow.Position, Nothing, Nothing)

    End Sub
    ''' <summary>
    ''' Fills the detail columns of a DataLVItem once: size, last change date, creation date, last
    ''' access time and dimensions, each sub item's Tag holding the raw value beside the text. A row
    ''' with an empty file path gets no columns; non-data items use the base version.
    ''' </summary>
    Public Overrides Sub AddLVSubItems(ByRef LVItem As ListViewItem)
        Dim DLVItem As DataLVItem
        Dim fi As FileInfo = Nothing

        If TypeOf LVItem Is DataLVItem Then
            DLVItem = CType(LVItem, DataLVItem)
            Dim strPathname As String = DLVItem.PictureRow.File
            Dim lngBytes, lngLen As Long
            Dim lvsitem As ListViewItem.ListViewSubItem
            If LVItem.SubItems.Count > 1 Then Exit Sub
            If Not String.IsNullOrEmpty(strPathname) Then
                ' Anzeigen der Dateigröße in KB und MB
                If System.IO.File.Exists(strPathname) Then
                    fi = New FileInfo(strPathname)
                    ' The stored size wins; only a missing or zero size falls back to the length
                    ' on disk.
                    lngLen = If(DLVItem.PictureRow.IsSizeNull, 0, DLVItem.PictureRow.Size)
                    If lngLen = 0 Then
                        lngLen = fi.Length
                    End If
                    ' Above 1048576 bytes the size is shown in MB, otherwise in KB: 3,500,000
                    ' bytes give "3.3379MB", 800,000 give "781.2500KB", and 512 give ".5000KB"
                    ' because the format has no leading zero.
                    LVItem.SubItems.Add(If(lngLen > 1048576.0, (lngLen / 1048576.0).ToString("#,###.0000\M\B"), (lngLen / 1024).ToString("#,###.0000\K\B"))).Tag = lngLen
                Else
                    ' A file missing on disk gets an empty size column, and the access time column
                    ' below also stays empty.
                    lvsitem = LVItem.SubItems.Add("")
                    lvsitem.Tag = 0
                End If
                ' zweite Spalte um Inhalt füllen: Änderungsdatum
                lvsitem = LVItem.SubItems.Add(DLVItem.PictureRow.DateLastChange)
                lvsitem.Tag = DLVItem.PictureRow.DateLastChange
                ' The VB literal #12:00:00 AM# is the zero date, so an unset minimum or maximum is
                ' replaced by the first value; later values only widen the range.
                If DateTime.Compare(_minCreateDate, #12:00:00 AM#) = 0 OrElse _
                DateTime.Compare(DLVItem.PictureRow.DateLastChange, _minCreateDate) < 0 Then
                    _minCreateDate = DLVItem.PictureRow.DateLastChange
                End If
                If DateTime.Compare(_maxCreateDate, #12:00:00 AM#) = 0 OrElse _
                DateTime.Compare(DLVItem.PictureRow.DateLastChange, _maxCreateDate) > 0 Then
                    _maxCreateDate = DLVItem.PictureRow.DateLastChange
                End If

                ' dritte Spalte um Inhalt füllen: FileCreation-Datum
                lvsitem = LVItem.SubItems.Add(DLVItem.PictureRow.DateCreated.ToString)
                lvsitem.Tag = DLVItem.PictureRow.DateCreated
                ' vierte Spalte um Inhalt füllen: LastAccessTime-Datum
                If Not fi Is Nothing Then
                    lvsitem = LVItem.SubItems.Add(fi.LastAccessTime.ToString)
                    lvsitem.Tag = fi.LastAccessTime
                Else
                    lvsitem = LVItem.SubItems.Add("")
                    lvsitem.Tag = 0
                End If

                ' The two Long variables are reused for width and height; a 4000 by 3000 picture
                ' shows "4000X3000" and tags a Size of the same values.
                lngBytes = If(DLVItem.PictureRow.IsWidthNull, 0, DLVItem.PictureRow.Width)
                lngLen = If(DLVItem.PictureRow.IsHeightNull, 0, DLVItem.PictureRow.Height)
                lvsitem = LVItem.SubItems.Add(CInt(lngBytes) & "X" & CInt(lngLen))
                lvsitem.Tag = New Size(lngBytes, lngLen)
            End If
        Else
            MyBase.AddLVSubItems(LVItem)
        End If
    End Sub
    ''' <summary>
    ''' Empty or Nothing values are ignored, so the current selection path stays.
    ''' </summary>
    Public Overrides Property SelImagePath() As String
        Get
            Return _SelImagePath
        End Get
        Set(ByVal Value As String)
            If Not String.IsNullOrEmpty(Value) Then
                SetSelImagePath(Value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Selects and reveals the item keyed by the path. Without a category the base version runs
    ''' first and this one then runs as well; calls from other threads are marshalled to the UI
    ''' thread. When the path is not listed, the selection is cleared and _SelImagePath keeps its
    ''' old value.
    ''' </summary>
    Private Sub SetSelImagePath(ByVal value As String)
        gStatus = "clsPictureDataListview.SetSelImagePath path: " & value
        If Category Is Nothing Then
            MyBase.SetSelImagePath(value)
        End If
        If InvokeRequired Then
            Dim d As New SetTextCallback(AddressOf SetSelImagePath)
            Invoke(d, New Object() {value})
        Else
            ' The flag is raised only around the key lookup and cleared right after it.
            _blnDontDrawVirtualLVItem = True
            If VirtualMode Then
                If myCache.Contains(value) Then
                    _SelLVItem = Items(value)
                Else
                    _SelLVItem = Nothing
                End If
            Else
                _SelLVItem = Items(value)
            End If
            _blnDontDrawVirtualLVItem = False
            If _SelLVItem IsNot Nothing Then
                _SelLVItem.Selected = True

                ' Virtual items are redrawn explicitly after EnsureVisible, while plain items only
                ' need EnsureVisible.
                If VirtualMode Then
                    _SelLVItem.EnsureVisible()
                    If _SelLVItem.Index > -1 Then
                        RedrawItems(_SelLVItem.Index, _SelLVItem.Index, False)
                    End If
                Else
                    _SelLVItem.EnsureVisible()
                End If
                _SelImagePath = value
                ' A scroll pass draws the thumbnails that became visible through EnsureVisible.
                OnScrollFinished(False)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Slide-show categories always sort ascending by stored position through
    ''' ListViewItemComparerPosition, using the ListView's own parameterless Sort in plain mode and
    ''' sorting myCache in virtual mode, where visible rows are redrawn; blnRepeat is not used on
    ''' this path. All other lists use the base sort.
    ''' </summary>
    Public Overrides Sub Sort(ByVal Column As Integer, Optional ByVal blnRepeat As Boolean = False)

        If _ParentCategory IsNot Nothing AndAlso _ParentCategory.IsSlideShow Then
            _BLNisSorting = True
            Sorting = SortOrder.Ascending
            ListViewItemSorter = New ListViewItemComparerPosition(Column, Me)
            If Not VirtualMode Then
                CType(Me, ListView).Sort()
            Else
                myCache.Sort(Sorting)
                For Each lvi As ListViewItem In myCache

                    If lvi.Bounds.IntersectsWith(ClientRectangle) Then
                        RedrawItems(lvi.Index, lvi.Index, False)
                    End If
                Next
            End If
            _BLNisSorting = False
            RaiseColumnSorted(Column)
            OnScrollFinished()
        Else
            MyBase.Sort(Column, blnRepeat)
        End If
    End Sub
    ''' <summary>
    ''' After confirmation, deletes the selected catalogue pictures in one transaction: each
    ''' DataLVItem removes its picture rows and itself from the list. When any other kind of item is
    ''' selected, DeleteLVItems is raised after the commit in place of the scroll pass.
    ''' </summary>
    Private Sub cMnuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cMnuDelete.Click
        Dim lvitem As ListViewItem
        Dim blnOpened As Boolean
        Dim blnDosort As Boolean
        Dim DTrans As SQLiteTransaction = Nothing
        If SelLVItem IsNot Nothing Then
            ' The count in the question is ColSelected in virtual mode and SelectedItems
            ' otherwise, so it includes items that are not catalogue pictures.
            If MessageBox.Show(String.Format(GetLang("reallyDelete", "Möchten Sie wirklich {0} Daten löschen?", Me), _
                    CStr(If(VirtualMode, ColSelected.Count, SelectedItems.Count))), "Delete", _
                    MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                Try
                    RaiseEnableMenus(Me, New EnableMenusEventArgs(False))
                    If _DataTreeview.DBPP.ConPP.State <> ConnectionState.Open Then
                        _DataTreeview.DBPP.ConPP.Open()
                        blnOpened = True
                    End If
                    DTrans = _DataTreeview.DBPP.ConPP.BeginTransaction()
                    If VirtualMode Then
                        For Each lvitem In ColSelected
                            If TypeOf lvitem Is DataLVItem Then
                                CType(lvitem, DataLVItem).Remove(DTrans)
                            Else
                                blnDosort = True
                            End If
                        Next
                    Else
                        For Each lvitem In SelectedItems
                            If TypeOf lvitem Is DataLVItem Then
                                CType(lvitem, DataLVItem).Remove(DTrans)
                            Else
                                blnDosort = True
                            End If
                        Next

                    End If
                    DTrans.Commit()
                    If blnDosort Then
                        RaiseDeleteLVItems(Me, New EventArgs)
                    Else
                        OnScrollFinished()
                    End If

                Catch Ex As Exception
                    DTrans.Rollback()
                    HandleError(Ex)
                Finally
                    If Not DTrans Is Nothing Then
                        DTrans.Dispose()
                        DTrans = Nothing
                    End If
                    If blnOpened Then
                        _DataTreeview.DBPP.ConPP.Close()
                    End If
                    RaiseEnableMenus(Me, New EnableMenusEventArgs(True))
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' In a slide-show category, accepts dropped files and bitmaps and shows where they would land;
    ''' other lists use the base handler. Files not yet listed allow copy or move, while files all
    ''' listed already allow only move, which reorders them. Over empty space an insertion line is
    ''' drawn and its position stored; near the top or bottom edge the list scrolls.
    ''' </summary>
    Protected Overrides Sub Listview_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Dim blnMove As Boolean
        If _ParentCategory IsNot Nothing AndAlso _ParentCategory.IsSlideShow Then
            If e.Data.GetDataPresent(DataFormats.FileDrop, True) OrElse e.Data.GetDataPresent(DataFormats.Bitmap, True) Then
                If e.Data.GetDataPresent(DataFormats.FileDrop, True) Then
                    Dim blnExistsNotAlready As Boolean
                    ' One path not yet in the list is enough to offer copying.
                    For Each file As String In CType(e.Data.GetData(DataFormats.FileDrop, True), String())
                        If VirtualMode Then
                            If Not myCache.Contains(file) Then
                                blnExistsNotAlready = True
                                Exit For
                            End If
                        ElseIf Not Items.ContainsKey(file) Then
                            blnExistsNotAlready = True
                            Exit For
                        End If
                    Next
                    If blnExistsNotAlready Then
                        e.Effect = DragDropEffects.Copy Or DragDropEffects.Move
                    Else
                        If Not _ParentCategory Is Nothing AndAlso _ParentCategory.IsSlideShow Then
                            e.Effect = DragDropEffects.Move
                            blnMove = True
                        Else
                            e.Effect = DragDropEffects.None
                        End If
                    End If
                Else
                    e.Effect = DragDropEffects.Copy Or DragDropEffects.Move
                End If

                ' DragEventArgs carry screen coordinates, so they are converted to client
                ' coordinates before hit testing.
                Dim ptLoc As New Point(e.X, e.Y)
                Dim ptDragOver As Point
                Dim DragOverLVItem As ListViewItem

                ' Use a shortcut variable to represent the listView1
                ' control.
                Dim sender1 As clsPictureDataListview = CType(sender, clsPictureDataListview)

                ' Retrieve the client coordinates of the drop location.
                ptDragOver = sender1.PointToClient(ptLoc)

                ' Retrieve the index of the item closest to the mouse pointer.
                gStatus = "clsPictureDataListview.Listview_Dragover GetItemAt"
                DragOverLVItem = sender1.GetItemAt(ptDragOver.X, ptDragOver.Y)

                ' The insertion line is repainted only over empty space and only when the pointer
                ' has moved, because DragOver keeps firing while it stands still.
                If DragOverLVItem Is Nothing AndAlso ptDragOver <> _PtDragOver Then
                    'Paint between 2 LVItems if none exists at this point
                    _PtDragOver = ptDragOver
                    ' Drawing goes straight onto the control's surface, so the line is not kept
                    ' when the control repaints on its own.
                    Using g As Graphics = CType(Me, Control).CreateGraphics
                        PaintBetween(ptDragOver, New PaintEventArgs(g, CType(Me, Control).Bounds))
                    End Using
                End If

                ' Highlighting and edge scrolling are re-evaluated only when the pointer moves
                ' onto a different item or onto empty space.
                If Not DragOverLVItem Is mDragOverLVItem Then
                    If _HighlightedLVItem IsNot Nothing Then
                        _HighlightedLVItem.BackColor = Color.White
                    End If
                    ' Items whose name is an existing folder are highlighted red as drop targets,
                    ' and in a move every hovered item is.
                    If Not DragOverLVItem Is Nothing AndAlso DirectoryExists(DragOverLVItem.Name) Then

                        DragOverLVItem.BackColor = Color.Red
                        _HighlightedLVItem = DragOverLVItem
                    End If
                    If Not DragOverLVItem Is Nothing Then
                        If blnMove Then
                            DragOverLVItem.BackColor = Color.Red
                            _HighlightedLVItem = DragOverLVItem
                        End If
                    End If


                    ' Wenn der Mauszeiger über den unteren Rand ReadPictures, scrollen,
                    If ptDragOver.Y + 20 > ClientRectangle.Height Then
                        m_iScrollDir = 1
                        TimerLV.Enabled = True
                    ElseIf ptDragOver.Y < ClientRectangle.Top + 20 Then
                        m_iScrollDir = -1
                        TimerLV.Enabled = True
                    ElseIf TimerLV.Enabled OrElse m_iScrollDir <> 0 Then
                        m_iScrollDir = 0
                        TimerLV.Enabled = False
                        OnScrollFinished()
                    End If
                    mDragOverLVItem = DragOverLVItem
                End If
            End If
        Else
            MyBase.Listview_DragOver(sender, e)
        End If
    End Sub
#Region "Listview Copy, Paste"
#Region "CutCopyPaste"
#End Region
    ''' <summary>
    ''' Copyt die aktuelle Selektion in die Clipboard
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub CMnuCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMnuCopy.Click, CMnuCut.Click
        ' Serves both Copy and Cut, the sender telling them apart. Only DataLVItems are taken; the
        ' clipboard gets their paths as a file drop list plus the collection object itself, and
        ' _colCopy keeps the collection for paste. Nothing is placed when no catalogue picture is
        ' selected.
        gStatus = "clsPictureDataListview.CmnuCopy_Click Start"
        Dim ColCopy As New clsColDataLVItems
        Dim itm As DataLVItem
        Dim fileList As New StringCollection()
        ColCopy.blnCut = (sender Is CMnuCut)
        If VirtualMode Then
            For Each LVItem As ListViewItem In ColSelected
                If TypeOf LVItem Is DataLVItem Then
                    itm = CType(LVItem, DataLVItem)
                    ' The collection is keyed by item Name, so two selected items with the same
                    ' name make Add throw.
                    ColCopy.Add(itm)
                    fileList.Add(LVItem.Name)
                End If
            Next
            ' The status count is every selected item, not only the pictures copied.
            gStatus = ColSelected.Count & " Items copied"
        Else
            For Each LVItem As ListViewItem In SelectedItems
                If TypeOf LVItem Is DataLVItem Then
                    itm = CType(LVItem, DataLVItem)
                    ColCopy.Add(itm)
                    fileList.Add(LVItem.Name)
                End If
            Next
            gStatus = SelectedItems.Count & " Items copied"
        End If
        If ColCopy.Count > 0 Then
            Dim dataObj As New DataObject()
            dataObj.SetFileDropList(fileList)
            dataObj.SetData(GetType(clsColDataLVItems), ColCopy)
            Clipboard.SetDataObject(dataObj)
            _colCopy = ColCopy
            'Copy/Cut
            If ColCopy.blnCut Then
                If Not copyFileList Is Nothing Then
                    copyFileList.Clear()
                End If
                cutFileList = fileList
                blnCut = True
            Else
                If Not cutFileList Is Nothing Then
                    cutFileList.Clear()
                End If
                copyFileList = fileList
                blnCut = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Fügt in die Categorie die Daten aus der Clipboard nach der aktuellen Selektion ein, Wenn möglich werden alle Eigenschaften kopiert,
    ''' Wenn Daten von anderen Listviews reinkommen, dann kopiert er ein ImageObjekt, je nach Elementen Stamm->Dir->Bild müssen Euiträge generiert werden
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub CMnuPaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMnuPaste.Click
        ' Pastes into the shown category by one of two routes. When the clipboard holds no file
        ' drop list, each copied DataLVItem gets a new link row to this category and a cut deletes
        ' its old link row. When a file drop list is present, folders are imported with
        ' InsertFolder and files are linked or imported through InsertOrUpdateItem. Since
        ' CMnuCopy_Click always adds a file drop list, a paste straight after a copy here takes
        ' the file-list route.
        Dim blnOpened As Boolean
        Dim format As String
        Dim LNewPos As Long
        Dim DP As dsPP = Nothing
        Dim DTrans As SQLiteTransaction = Nothing
        Dim newCatOPicsRow As dsPP.CategoriesOfPicturesRow = Nothing
        Dim objCopy As clsColDataLVItems
        If Clipboard.GetDataObject.GetDataPresent(GetType(clsColDataLVItems)) Then
            For Each format In Clipboard.GetDataObject.GetFormats

            Next
            ' When the clipboard returns no object, the copy kept in _colCopy is used instead.
            objCopy = CType(Clipboard.GetDataObject.GetData(GetType(clsColDataLVItems)), clsColDataLVItems)
            If objCopy Is Nothing Then
                gStatus = "clsPictureDataListview.CMnuPaste_Click Clipboard empty!"
                objCopy = _colCopy
            End If
        Else
            gStatus = "clsPictureDataListview.CMnuPaste_Click Clipboard does not contain data Object!"
            objCopy = _colCopy
        End If
        If Not Clipboard.GetDataObject.GetDataPresent(DataFormats.FileDrop, True) AndAlso Not objCopy Is Nothing Then
            Try
                For Each LVItem As DataLVItem In objCopy
                    'Alle PictureRows durchlaufen, die Kopie den neuen CategoriesOfPicturesRows zuweisen
                    If LVItem.CatOPicsRow Is Nothing OrElse LVItem.CatOPicsRow.CategoriesRow IsNot Category Then
                        ' The dataset, connection and single transaction are taken from the first
                        ' item that needs them, so a paste in which every item fails the check
                        ' never opens anything.
                        If DP Is Nothing Then
                            DP = LVItem.PictureRow.Table.DataSet
                            If DP.ConPP.State = ConnectionState.Closed Then
                                DP.ConPP.Open()
                                blnOpened = True
                            End If
                            DTrans = DP.ConPP.BeginTransaction
                        End If
                        'newCat: Ansonsten Referenz herstellen
                        Dim Pos As Long
                        ' Plain categories store position 0. Slide shows fetch the next free
                        ' position once and count up from it: with a next position of 7, three
                        ' pasted pictures get 7, 8 and 9.
                        If _ParentCategory IsNot Nothing AndAlso Not _ParentCategory.IsSlideShow Then
                            Pos = 0
                        Else
                            If LNewPos = 0 Then
                                LNewPos = DP.getNextPositionOfCat(_Category.ID, DTrans)
                            Else
                                LNewPos += 1
                            End If
                            Pos = LNewPos
                        End If
                        ' Rows detached by a category reload are fetched again by the IDs the item
                        ' keeps.
                        If LVItem.PictureRow.RowState = DataRowState.Detached Then
                            LVItem.PictureRow = DP.FilldsPPTBYPictureID(LVItem.PictureID, False, Nothing)
                            If LVItem.CatOPicsRow Is Nothing OrElse LVItem.CatOPicsRow.RowState = DataRowState.Detached Then
                                LVItem.CatOPicsRow = DP.CategoriesOfPictures.FindByID(LVItem.CatOPicsID)
                            End If
                        End If
                        newCatOPicsRow = DP.AddPicture(LVItem.PictureRow, Category, Pos, DTrans)
                        InsertLVItem(LVItem.PictureRow, newCatOPicsRow, _ParentCategory, False, True, False)
                        ' For a cut the old link row is deleted in the same transaction, so the
                        ' picture moves rather than being linked twice.
                        If objCopy.blnCut Then
                            DP.DeleteCatOPics(LVItem.CatOPicsRow, DTrans)
                        End If
                    Else

                        MsgBox(GetLang("CantPasteDLVItemInSAMECategory", "Die Daten können nicht nochmals in dieselbe Kategorie eingefügt werden!", Me))
                        Exit For

                    End If
                Next
                OnScrollFinished()

                ' speichert die Reihenfolge in die Datenbank
                If Not DTrans Is Nothing Then
                    DTrans.Commit()
                End If
            Catch Ex As Exception
                If Not DTrans Is Nothing Then
                    DTrans.Rollback()
                End If
                HandleError(Ex, "clsPictureDataListview.CMnuPaste_Click")
            Finally
                If Not DTrans Is Nothing Then
                    DTrans.Dispose()
                    DTrans = Nothing
                End If
                If blnOpened Then
                    DP.ConPP.Close()
                End If
            End Try
        ElseIf Clipboard.GetDataObject.GetDataPresent(DataFormats.FileDrop, True) Then
            Dim fileList As StringCollection
            Dim blnIsCut As Boolean
            Dim blnInsert As Boolean
            Dim strItem As String
            Dim MeineLVItem As ListViewItem
            Dim drPics As dsPP.PicturesRow
            fileList = Clipboard.GetFileDropList
            ' The paste counts as a cut only when this control's own cut flag is set and the
            ' clipboard list equals the list it cut.
            blnIsCut = blnCut AndAlso StringCollectionEquals(fileList, cutFileList)
            If fileList.Count > 0 Then
                Me.path = Me.path
                'Create Directories or ImageFiles
                If DP Is Nothing Then
                    ' This route takes the dataset from the parent category, so a category must be
                    ' shown.
                    DP = _ParentCategory.Table.DataSet
                End If
                DP.blnDontUpdate = True
                If DP.ConPP.State = ConnectionState.Closed Then
                    DP.ConPP.Open()
                    blnOpened = True
                End If
                Try
                    DTrans = DP.ConPP.BeginTransaction
                    For Each strItem In fileList
                        If DirectoryExists(strItem) Then
                            Try
                                ' A folder failure is reported and the loop goes on with the next
                                ' path.
                                _DataTreeview.InsertFolder(strItem, _ParentCategory, True, True, True, False, "", "", clsGrafics.ThumbsFast, DTrans)
                                DoEvents(0)
                            Catch ex As Exception
                                HandleError(ex, "")
                            Finally

                            End Try
                        Else
                            MeineLVItem = Items(strItem)
                            Dim DLVItem As DataLVItem = TryCast(MeineLVItem, clsPictureDataListview.DataLVItem)
                            If DLVItem IsNot Nothing AndAlso DLVItem.PictureRow IsNot Nothing Then
                                drPics = DLVItem.PictureRow
                                ' A listed picture that belongs to another category is linked
                                ' here; for a cut the old link row is first removed through
                                ' DataItems.Remove.
                                If _ParentCategory.CategoriesRowByParentCatCat_Cat IsNot DLVItem.CatOPicsRow.CategoriesRow Then
                                    If blnIsCut AndAlso Not DLVItem.CatOPicsRow Is Nothing Then
                                        DataItems.Remove(CType(DLVItem, ListViewItem))
                                    End If
                                    Dim Pos As Long
                                    If Not _ParentCategory.IsSlideShow Then
                                        Pos = 0
                                    Else
                                        If LNewPos = 0 Then
                                            LNewPos = DP.getNextPositionOfCat(_ParentCategory.CategoriesRowByParentCatCat_Cat.ID, DTrans)
                                        Else
                                            LNewPos += 1
                                        End If
                                        Pos = LNewPos
                                    End If
                                    DP.AddPicture(drPics, _ParentCategory.CategoriesRowByParentCatCat_Cat, Pos, DTrans)
                                End If
                            Else
                                ' A path not listed as a catalogue picture is imported under the
                                ' parent category with the same position rule, and shown only when
                                ' that category is the one displayed.
                                If _ParentCategory IsNot Nothing Then
                                    Dim Pos As Long
                                    If Not _ParentCategory.IsSlideShow Then
                                        Pos = 0
                                    Else
                                        If LNewPos = 0 Then
                                            LNewPos = DP.getNextPositionOfCat(_ParentCategory.CategoriesRowByParentCatCat_Cat.ID, DTrans)
                                        Else
                                            LNewPos += 1
                                        End If
                                        Pos = LNewPos
                                    End If
                                    If MeineLVItem Is Nothing Then
                                        drPics = tvData.clsInsertOrUpdateItem.InsertOrUpdateItem(_ParentCategory, strItem, True, False, False, True, clsGrafics.ThumbsFast, False, False, False, "", "", "", Nothing, newCatOPicsRow, Pos, Nothing, DTrans)
                                    Else
                                        drPics = tvData.clsInsertOrUpdateItem.InsertOrUpdateItem(_ParentCategory, strItem, True, False, False, True, clsGrafics.ThumbsFast, False, False, False, "", "", "", MeineLVItem, newCatOPicsRow, Pos, Nothing, DTrans)
                                    End If
                                    If Category Is _ParentCategory.CategoriesRowByParentCatCat_Cat Then
                                        InsertDataLVItem(drPics, newCatOPicsRow, _ParentCategory)
                                    End If
                                End If
                            End If
                        End If
                        blnInsert = True
                    Next
                    ' The update flag is cleared before UpdateAll writes every changed row under
                    ' the one transaction; AcceptChanges then marks the dataset as in step with
                    ' the database.
                    DP.blnDontUpdate = False
                    DP.UpdateAll(DTrans)
                    DTrans.Commit()
                    DP.AcceptChanges()
                    OnScrollFinished()
                Catch Ex As Exception
                    ' On failure the transaction is rolled back and RejectChanges drops the
                    ' pending dataset edits, so dataset and database stay alike.
                    blnInsert = False
                    DTrans.Rollback()
                    DP.RejectChanges()
                    HandleError(Ex, "clsPictureDataListview.CMnuPaste_Click")
                Finally
                    If Not DTrans Is Nothing Then
                        DTrans.Dispose()
                        DTrans = Nothing
                    End If
                    If blnOpened Then
                        DP.ConPP.Close()
                    End If
                    DP.blnDontUpdate = False
                End Try
            End If
        End If
    End Sub
#Region "DataLVItem, DatalVItemCol"
    ''' <summary>
    ''' Event data for LoadingCategory; Cat is the category LoadCategory is about to show, handed
    ''' over before the dataset is refilled.
    ''' </summary>
    Public Class CategoryLoadingEventArgs
        Inherits EventArgs
        Public Cat As dsPP.CategoriesRow
        Public Sub New(ByVal Category As dsPP.CategoriesRow)
            'Wenn Kategorie beim Einlesen gerade einen neuen Wert aufnehmen soll, so muss dies hier 
            'abgewickelt werden
            Cat = Category
        End Sub
    End Class
    ''' <summary>
    ''' Pro Item speicher ich den Pfad und die Breite des Zeichenbereiches 
    ''' (1. je nach Größe des Displays ist eine unterschiedliche Anzahl an Icons zeichenbar
    ''' 2. Von einem Display aufs andere kan die Anzahl der Zeilen/Spalten/Icons geändert werden)
    ''' </summary>
    ''' <remarks></remarks>
    Public Class DataLVItem
        Inherits ListViewItem

        ''' <summary>
        ''' Deletes the picture through the dataset's DeletePicture under the caller's transaction,
        ''' then takes the item out of its ListView; the dataset is reached through the link row's
        ''' table, so the item must have a link row.
        ''' </summary>
        Public Sub Remove(ByVal DTrans As SQLiteTransaction)
            CType(CatOPicsRow.Table.DataSet, dsPP).DeletePicture(_PictureRow, _CatOPicsRow, DTrans, True)
            MyBase.Remove()
        End Sub
        ''' <summary>
        ''' Same deletion without a transaction.
        ''' </summary>
        Public Overrides Sub Remove()
            CType(CatOPicsRow.Table.DataSet, dsPP).DeletePicture(_PictureRow, _CatOPicsRow, Nothing, True)
            MyBase.Remove()
        End Sub
        Private _PictureRow As dsPP.PicturesRow
        Private _CatOPicsRow As dsPP.CategoriesOfPicturesRow
        Private _ParentCategoriesRow As dsPP.ParentCategoriesRow
        ''' <summary>
        ''' The IDs are kept apart from the rows so an item can be re-bound by RestoreDLVItem or a
        ''' paste after clearing the dataset has detached its rows.
        ''' </summary>
        Private _PictureID As Long
        Private _CatOPicsID As Long
        Private _PCatID As Long
        Public ReadOnly Property PictureID As Long
            Get
                Return _PictureID
            End Get
        End Property
        Public ReadOnly Property CatOPicsID As Long
            Get
                Return _CatOPicsID
            End Get
        End Property
        Public ReadOnly Property ParentCatID As Long
            Get
                Return _PCatID
            End Get
        End Property
        Public Delegate Sub UpdateFromPictureRowCallBack()
        Public Property PictureRow As dsPP.PicturesRow
            Set(ByVal Value As dsPP.PicturesRow)
                ' The row must not be Nothing, since its ID is copied at once.
                _PictureRow = Value
                _PictureID = Value.ID
            End Set
            Get
                Return _PictureRow
            End Get
        End Property
        Public Property CatOPicsRow As dsPP.CategoriesOfPicturesRow
            Set(ByVal Value As dsPP.CategoriesOfPicturesRow)
                _CatOPicsRow = Value
                ' Nothing is allowed here and stores -1 as the link ID.
                If Not Value Is Nothing Then
                    _CatOPicsID = Value.ID
                Else
                    _CatOPicsID = -1
                End If
            End Set
            Get
                Return _CatOPicsRow
            End Get
        End Property
        Public Property ParentCategoriesRow As dsPP.ParentCategoriesRow
            Set(ByVal Value As dsPP.ParentCategoriesRow)
                _ParentCategoriesRow = Value
                ' The row must not be Nothing, since its ID is copied at once.
                _PCatID = Value.ID
            End Set
            Get
                Return _ParentCategoriesRow
            End Get
        End Property

        Public Overrides Function Clone() As Object
            Dim newDataLVItem As DataLVItem
            ' The copy comes from ListViewItem.Clone; the row fields and IDs are not assigned
            ' here.
            newDataLVItem = CType(MyBase.Clone, DataLVItem)
            Return newDataLVItem
        End Function
        ''' <summary>
        ''' Rewrites the item text and the size, date and dimension columns from its PictureRow,
        ''' marshalling to the UI thread when called from another thread. The column indexes follow
        ''' the order AddLVSubItems builds; an item with fewer than 5 sub items is left unchanged,
        ''' and the last access column is not touched.
        ''' </summary>
        Public Sub UpdateFromPictureRow()
            gStatus = "clsPictureDataListview.UpdateFromPictureRow Start"
            If ListView.InvokeRequired Then
                Dim d As New UpdateFromPictureRowCallBack(AddressOf UpdateFromPictureRow)
                ''REM: Mit dem nachfolgenden Invoke wird das Ereignis ausgeführt
                ListView.Invoke(d)
            Else
                Dim lngLen As Long
                Dim Width As Long
                Dim Height As Long
                If SubItems.Count < 5 Then Exit Sub
                Text = _PictureRow.Name
                lngLen = If(_PictureRow.IsSizeNull, 0, _PictureRow.Size)
                If lngLen >= 0 Then
                    With SubItems(1)
                        .Text = If(lngLen > 1048576.0, (lngLen / 1048576.0).ToString("#,###.0000\M\B"), (lngLen / 1024).ToString("#,###.0000\K\B"))
                        .Tag = lngLen
                    End With
                End If
                With SubItems(2)
                    .Text = _PictureRow.DateLastChange
                    .Tag = _PictureRow.DateLastChange
                    ' Widens the owning list's date range by the same zero-date rule as
                    ' AddLVSubItems; the owning ListView must be a clsPictureDataListview for
                    ' these casts.
                    If DateTime.Compare(CType(ListView, clsPictureDataListview).MinCreateDate, #12:00:00 AM#) = 0 OrElse _
                        DateTime.Compare(_PictureRow.DateLastChange, CType(ListView, clsPictureDataListview).MinCreateDate) < 0 Then
                        CType(ListView, clsPictureDataListview).MinCreateDate = _PictureRow.DateLastChange
                    End If
                    If DateTime.Compare(CType(ListView, clsPictureDataListview).MaxCreateDate, #12:00:00 AM#) = 0 OrElse _
                            DateTime.Compare(_PictureRow.DateLastChange, CType(ListView, clsPictureDataListview).MaxCreateDate) > 0 Then
                        CType(ListView, clsPictureDataListview).MaxCreateDate = _PictureRow.DateLastChange
                    End If
                End With
                With SubItems(3)
                    .Text = _PictureRow.DateCreated.ToString
                    .Tag = _PictureRow.DateCreated
                End With
                ' dimension wird später eingelesen!!!
                Width = If(_PictureRow.IsWidthNull, 0, _PictureRow.Width)
                Height = If(_PictureRow.IsHeightNull, 0, _PictureRow.Height)
                With SubItems(5)
                    .Text = CInt(Width) & "X" & CInt(Height)
                    .Tag = New Size(Width, Height)
                End With
            End If
        End Sub
        ''' <summary>
        ''' Each constructor forwards to the matching ListViewItem constructor and leaves the rows
        ''' unset with IDs at 0 until PictureRow and CatOPicsRow are assigned, as AddDataItem does.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
            _ParentCategoriesRow = Nothing
        End Sub
        ''' <summary>
        ''' Serialization constructor: the base restores the ListViewItem data, while rows are left
        ''' unset.
        ''' </summary>
        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
            _ParentCategoriesRow = Nothing
        End Sub

        Public Sub New(ByVal text As String)
            MyBase.New(text)
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
            _ParentCategoriesRow = Nothing
        End Sub
        Public Sub New(ByVal text As String, ByVal ImageIndex As Integer)
            MyBase.New(text, ImageIndex)
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
            _ParentCategoriesRow = Nothing
        End Sub


        Public Sub New(ByVal Items As String())
            MyBase.New(Items)
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
            _ParentCategoriesRow = Nothing
        End Sub
        Public Sub New(ByVal Items As String(), ByVal ImageIndex As Integer)
            MyBase.New(Items, ImageIndex)
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
            _ParentCategoriesRow = Nothing
        End Sub
        Public Sub New(ByVal items As String(), _
            ByVal ImageIndex As Integer, ByVal ForeColor As System.Drawing.Color, _
            ByVal BackColor As System.Drawing.Color, ByVal Font As System.Drawing.Font)
            MyBase.New(items, ImageIndex, ForeColor, BackColor, Font)
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
            _ParentCategoriesRow = Nothing
        End Sub

        Public Sub New(ByVal SubItems() As System.Windows.Forms.ListViewItem.ListViewSubItem, ByVal ImageIndex As Integer)
            MyBase.New(SubItems, ImageIndex)
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
            _ParentCategoriesRow = Nothing
        End Sub
        Public Sub New(ByVal Group As System.Windows.Forms.ListViewGroup)
            MyBase.New(Group)
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
        End Sub

        Public Sub New(ByVal Text As String, ByVal Group As System.Windows.Forms.ListViewGroup)
            MyBase.New(Text, Group)
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
            _ParentCategoriesRow = Nothing
        End Sub
        Public Sub New(ByVal text As String, ByVal ImageIndex As Integer, ByVal group As System.Windows.Forms.ListViewGroup)
            MyBase.New(text, ImageIndex, group)
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
        End Sub
        Public Sub New(ByVal Items As String(), ByVal group As System.Windows.Forms.ListViewGroup)
            MyBase.New(Items, group)
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
            _ParentCategoriesRow = Nothing
        End Sub

        Public Sub New(ByVal Items As String(), ByVal ImageIndex As Integer, ByVal group As System.Windows.Forms.ListViewGroup)
            MyBase.New(Items, ImageIndex, group)
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
        End Sub
        Public Sub New(ByVal Items As String(), ByVal ImageIndex As Integer, ByVal foreColor As System.Drawing.Color, ByVal BackColor As System.Drawing.Color, ByVal Font As System.Drawing.Font, ByVal group As System.Windows.Forms.ListViewGroup)
            MyBase.New(Items, ImageIndex, foreColor, BackColor, Font, group)
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
            _ParentCategoriesRow = Nothing
        End Sub
        Public Sub New(ByVal SubItems As System.Windows.Forms.ListViewItem.ListViewSubItem(), ByVal ImageIndex As Integer, ByVal Group As System.Windows.Forms.ListViewGroup)
            MyBase.New(SubItems, ImageIndex, Group)
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
        End Sub

        Public Sub New(ByVal text As String, ByVal ImageKey As String)
            MyBase.New(text, ImageKey)
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
            _ParentCategoriesRow = Nothing
        End Sub
        Public Sub New(ByVal Items As String(), ByVal ImageKey As String)
            MyBase.New(Items, ImageKey)
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
            _ParentCategoriesRow = Nothing
        End Sub

        Public Sub New(ByVal Items As String(), ByVal ImageKey As String, ByVal ForeColor As System.Drawing.Color, ByVal BackColor As System.Drawing.Color, ByVal Font As System.Drawing.Font)
            MyBase.New(Items, ImageKey, ForeColor, BackColor, Font)
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
        End Sub
        Public Sub New(ByVal SubItems As System.Windows.Forms.ListViewItem.ListViewSubItem(), ByVal ImageKey As String)
            MyBase.New(SubItems, ImageKey)
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
            _ParentCategoriesRow = Nothing
        End Sub
        Public Sub New(ByVal Text As String, ByVal ImageKey As String, ByVal group As System.Windows.Forms.ListViewGroup)
            MyBase.New(Text, ImageKey, group)
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
            _ParentCategoriesRow = Nothing
        End Sub

        Public Sub New(ByVal Items As String(), ByVal ImageKey As String, ByVal Group As System.Windows.Forms.ListViewGroup)
            MyBase.New(Items, ImageKey, Group)
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
            _ParentCategoriesRow = Nothing
        End Sub
        Public Sub New(ByVal Items As String(), ByVal ImageKey As String, ByVal ForeColor As System.Drawing.Color, ByVal BackColor As System.Drawing.Color, ByVal Font As System.Drawing.Font, ByVal Group As System.Windows.Forms.ListViewGroup)
            MyBase.New(Items, ImageKey, ForeColor, BackColor, Font, Group)
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
            _ParentCategoriesRow = Nothing
        End Sub
        Public Sub New(ByVal SubItems As System.Windows.Forms.ListViewItem.ListViewSubItem(), ByVal ImageKey As String, ByVal group As System.Windows.Forms.ListViewGroup)
            MyBase.New(SubItems, ImageKey, group)
            _PictureRow = Nothing
            _CatOPicsRow = Nothing
            _ParentCategoriesRow = Nothing
        End Sub
        ''' <summary>
        ''' Binds the item to its three rows and copies their IDs, so none of them may be Nothing;
        ''' the text is the picture name unless it is null, and the caller sets Name, the key.
        ''' </summary>
        Public Sub New(ByVal PictureRow As dsPP.PicturesRow, ByVal CatOPicsRow As dsPP.CategoriesOfPicturesRow, ByVal ParentCategoriesRow As dsPP.ParentCategoriesRow)
            _PictureRow = PictureRow
            _PictureID = PictureRow.ID
            _CatOPicsRow = CatOPicsRow
            _CatOPicsID = CatOPicsRow.ID
            _ParentCategoriesRow = ParentCategoriesRow
            _PCatID = ParentCategoriesRow.ID
            If Not PictureRow Is Nothing AndAlso Not PictureRow.IsNameNull Then
                Text = PictureRow.Name
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Item collection whose Add and Insert overloads create DataLVItems instead of plain items,
    ''' and whose Remove deletes the picture's link row to its category before taking the item out
    ''' of the list.
    ''' </summary>
    Public Class DataLVItemCol
        Inherits ListView.ListViewItemCollection
        'Neue Items werden nur in die DB eingefügt, wenn kein Filter aktiv ist
        Public Overrides Function Add(ByVal text As String) As ListViewItem
            ' Only the list item is created; no database row is written here.
            Dim itm As ListViewItem = New DataLVItem(text)
            MyBase.Add(itm)
            Return itm
        End Function
        'Neue Items werden nur in die DB eingefügt, wenn kein Filter aktiv ist
        Public Overrides Function Add(ByVal key As String, ByVal text As String, ByVal imageIndex As Integer) As ListViewItem
            Dim itm = New DataLVItem(text, imageIndex)
            itm.Name = key
            ' Returns what the base Add returns, the item that was just added.
            Return MyBase.Add(itm)
        End Function
        'Neue Items werden nur in die DB eingefügt, wenn kein Filter aktiv ist
        Public Overrides Function Add(ByVal text As String, ByVal imageIndex As Integer) As ListViewItem
            Dim itm = New DataLVItem(text, imageIndex)
            Return MyBase.Add(itm)
        End Function
        'Neue Items werden nur in die DB eingefügt, wenn kein Filter aktiv ist
        Public Overrides Function Add(ByVal text As String, ByVal imageKey As String) As ListViewItem
            Dim itm = New DataLVItem(text, imageKey)
            MyBase.Add(itm)
            Return itm
        End Function
        'Neue Items werden nur in die DB eingefügt, wenn kein Filter aktiv ist
        Public Overrides Function Add(ByVal key As String, ByVal text As String, ByVal imageKey As String) As ListViewItem
            Dim itm = New DataLVItem(text, imageKey)
            itm.Name = key
            MyBase.Add(itm)
            Return itm
        End Function
        'Neue Items werden nur in die DB eingefügt, wenn kein Filter aktiv ist
        Public Overrides Function Insert(ByVal index As Integer, ByVal key As String, ByVal text As String, ByVal imageIndex As Integer) As ListViewItem
            Dim itm = New DataLVItem(text, imageIndex)
            itm.Name = key
            MyBase.Insert(index, itm)
            Return itm
        End Function
        ''' <summary>
        ''' Deletes only the CategoriesOfPictures link row, under the caller's transaction, not the
        ''' picture itself; plain items are just removed from the list.
        ''' </summary>
        Public Sub Remove(ByVal item As ListViewItem, ByRef DTrans As SQLiteTransaction)
            Dim XItem As DataLVItem = TryCast(item, DataLVItem)
            If XItem IsNot Nothing Then
                CType(XItem.CatOPicsRow.Table.DataSet, dsPP).DeleteCatOPics(XItem.CatOPicsRow, DTrans)
            End If
            MyBase.Remove(item)
        End Sub
        'Neue Items werden nur in die DB eingefügt, wenn kein Filter aktiv ist
        Public Overrides Sub Remove(ByVal item As ListViewItem)
            ' Same link-row deletion without a transaction.
            Dim XItem As DataLVItem = TryCast(item, DataLVItem)
            If XItem IsNot Nothing Then
                CType(XItem.CatOPicsRow.Table.DataSet, dsPP).DeleteCatOPics(XItem.CatOPicsRow, Nothing)
            End If
            MyBase.Remove(item)

        End Sub
        ''' <summary>
        ''' Items that are not DataLVItems read back as Nothing rather than failing the cast.
        ''' </summary>
        Default Public Overloads Property DataItem(ByVal index As Integer) As DataLVItem
            Set(ByVal Value As DataLVItem)
                MyBase.Item(index) = Value
            End Set
            Get
                Return TryCast(Me.Item(index), DataLVItem)
            End Get
        End Property
        Default Public Overloads ReadOnly Property DataItem(ByVal Key As String) As DataLVItem
            Get
                ' Lookup by key, the file path; a missing or plain item reads as Nothing.
                Return TryCast(Me.Item(Key), DataLVItem)
            End Get
        End Property
        'Neue Items werden nur in die DB eingefügt, wenn kein Filter aktiv ist
        Public Function AddDataItem(ByVal text As String, _
            ByVal PictureRow As dsPP.PicturesRow, _
            ByVal CategoryOfPicturesRow As dsPP.CategoriesOfPicturesRow) As DataLVItem
            ' Going through Add guarantees the new item is a DataLVItem; the row setters then
            ' record the IDs, so PictureRow must not be Nothing.
            Dim itm As DataLVItem
            itm = CType(Me.Add(text), DataLVItem)
            itm.PictureRow = PictureRow
            itm.CatOPicsRow = CategoryOfPicturesRow
            Return itm
        End Function
        'Neue Items werden nur in die DB eingefügt, wenn kein Filter aktiv ist
        Public Function AddDataItem(ByVal PictureRow As dsPP.PicturesRow, _
            ByVal CategoryOfPicturesRow As dsPP.CategoriesOfPicturesRow) As DataLVItem
            Dim itm As DataLVItem
            ' The item text comes from the picture's name.
            itm = CType(Me.Add(PictureRow.Name), DataLVItem)
            itm.PictureRow = PictureRow
            itm.CatOPicsRow = CategoryOfPicturesRow
            Return itm
        End Function
        'Neue Items werden nur in die DB eingefügt, wenn kein Filter aktiv ist
        Public Function AddDataItem(ByVal Key As String, ByVal text As String, ByVal ImageIndex As Integer, _
            ByVal PictureRow As dsPP.PicturesRow, _
            ByVal CategoryOfPicturesRow As dsPP.CategoriesOfPicturesRow) As DataLVItem
            Dim itm As DataLVItem
            itm = CType(Me.Add(Key, text, ImageIndex), DataLVItem)
            itm.PictureRow = PictureRow
            itm.CatOPicsRow = CategoryOfPicturesRow
            Return itm
        End Function
        'Neue Items werden nur in die DB eingefügt, wenn kein Filter aktiv ist
        Public Function AddDataItem(ByVal Key As String, ByVal text As String, _
            ByVal PictureRow As dsPP.PicturesRow, _
            ByVal CategoryOfPicturesRow As dsPP.CategoriesOfPicturesRow) As DataLVItem
            Dim itm As DataLVItem
            ' ImageIndex -1 leaves the item without an image until a thumbnail is drawn.
            itm = CType(Me.Add(Key, text, -1), DataLVItem)
            itm.PictureRow = PictureRow
            itm.CatOPicsRow = CategoryOfPicturesRow
            Return itm
        End Function
        ''' <summary>
        ''' Binds the collection to the ListView whose items it manages.
        ''' </summary>
        Public Sub New(ByVal owner As System.Windows.Forms.ListView)

            ' Standardinitialisierung. 
            MyBase.New(owner)

        End Sub
    End Class
    ''' <summary>
    ''' Clipboard payload: DataLVItems keyed by Name (the file path) plus blnCut telling paste
    ''' whether the source links are to be removed.
    ''' </summary>
    Public Class clsColDataLVItems
        Inherits KeyedCollection(Of String, DataLVItem)
        Public blnCut As Boolean
        Protected Overrides Function GetKeyForItem(ByVal item As DataLVItem) As String

            Return item.Name

        End Function
        ''' <summary>
        ''' Bubble sort by Name over the underlying list: ascending swaps a name smaller than its
        ''' predecessor, descending a larger one, and passes repeat until none swaps; with "c", "a",
        ''' "b" ascending, the first pass gives "a", "c", "b" then "a", "b", "c", and the second
        ''' pass ends it. SortOrder.None finishes after one pass with no change.
        ''' </summary>
        Public Sub Sort(ByVal sort As SortOrder)
            Dim swapped As Boolean

            Do
                swapped = False
                For ItemCount As Integer = 1 To Items.Count - 1
                    If sort = SortOrder.Ascending AndAlso _
                        Items.Item(ItemCount).Name < Items.Item(ItemCount - 1).Name Then
                    ElseIf sort = SortOrder.Descending AndAlso _
                        Items.Item(ItemCount).Name > Items.Item(ItemCount - 1).Name Then
                    Else
                        Continue For
                    End If
                    ' Swapping the underlying list directly leaves the key lookup valid, because
                    ' the keys themselves do not change.
                    Dim temp As DataLVItem = Items.Item(ItemCount - 1)
                    Items.Item(ItemCount - 1) = Items.Item(ItemCount)
                    Items.Item(ItemCount) = temp
                    swapped = True
                Next
            Loop While swapped
        End Sub
    End Class
#End Region
#Region "LVItemSorter"
    ''' <summary>
    ''' Comparer for slide-show categories: two DataLVItems are ordered by their link rows' Position
    ''' (3 before 7) when the first item's parent category is a slide show; any other pair uses the
    ''' base column comparison.
    ''' </summary>
    Public Class ListViewItemComparerPosition
        Inherits ListViewItemComparer
        Sub New()
            MyBase.New()
            col = 0
        End Sub

        ''' <summary>
        ''' Sets the base comparer's column and ListView.
        ''' </summary>
        Sub New(ByVal column As Integer, ByRef Listview As ListView)

            col = column
            lv = Listview
        End Sub
        Public Overrides Function Compare(ByVal x As Object, ByVal y As Object) As Integer
            If TypeOf x Is DataLVItem AndAlso TypeOf y Is DataLVItem Then
                Dim Xdata As DataLVItem
                Dim Ydata As DataLVItem
                Xdata = CType(x, DataLVItem)
                Ydata = CType(y, DataLVItem)


                If Xdata.ParentCategoriesRow.IsSlideShow Then
                    Return Xdata.CatOPicsRow.Position.CompareTo(Ydata.CatOPicsRow.Position)
                Else
                    Return MyBase.Compare(x, y)
                End If
            Else
                Return MyBase.Compare(x, y)
            End If

        End Function

    End Class
#End Region
#Region "Format Draghandling visible"
    ''' <summary>
    ''' Probes one pixel at a time from the point towards the client edge in the given direction and
    ''' returns the first item hit, or Nothing when the list is empty or nothing lies that way;
    ''' starting at x 150 with the left edge at 0 takes up to 151 probes.
    ''' </summary>
    Protected Overridable Function FindNearestItem(ByVal dir As SearchDirectionHint, _
        ByVal pt As Point) As ListViewItem

        ' find the nearest item within a certain distance from
        ' the point pt. If no item is found return Nothing

        Dim gridSizeX, gridSizeY As Integer
        gridSizeX = 1
        gridSizeY = 1

        If Items.Count > 0 Then
            Dim x, y As Integer, item As ListViewItem
            Select Case dir
                Case SearchDirectionHint.Left
                    For x = pt.X To ClientRectangle.Left Step -gridSizeX
                        item = GetItemAt(x, pt.Y)
                        If Not item Is Nothing Then Return item
                    Next
                Case SearchDirectionHint.Right
                    For x = pt.X To ClientRectangle.Right Step gridSizeX
                        item = GetItemAt(x, pt.Y)
                        If Not item Is Nothing Then Return item
                    Next
                Case SearchDirectionHint.Up
                    For y = pt.Y To ClientRectangle.Top Step -gridSizeY
                        item = GetItemAt(pt.X, y)
                        If Not item Is Nothing Then Return item
                    Next
                Case SearchDirectionHint.Down
                    For y = pt.Y To ClientRectangle.Bottom Step gridSizeY
                        item = GetItemAt(pt.X, y)
                        If Not item Is Nothing Then Return item
                    Next
            End Select
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Draws the drag insertion line between the nearest items to the left and right of the point
    ''' and stores in _Position the stored position of the item after the gap. The static fields
    ''' keep the last line so it can be erased by redrawing it in the background colour, and the
    ''' items involved must be DataLVItems with link rows.
    ''' </summary>
    Protected Sub PaintBetween(ByVal pt As Point, ByVal pevent As System.Windows.Forms.PaintEventArgs)
        Static myLeft, myTop, myRight, myBottom As Single
        Static af As Boolean
        Static itmLeft, itmLastRight As ListViewItem
        Dim X, iTop, iBottom As Single
        ' A call that arrives while the previous one is still drawing is skipped.
        If af Then Exit Sub
        af = True
        Dim itm As ListViewItem = FindNearestItem(SearchDirectionHint.Left, pt)
        ' is there an item to the right of this point?
        Dim itmRight As ListViewItem = FindNearestItem(SearchDirectionHint.Right, pt)

        ' create a pen and a brush
        Dim pen As Pen = New Pen(Color.Black, 3)
        Dim erasePen As Pen = New Pen(Me.BackColor, 3)

        ' Erase the last line painted
        If myLeft > 0 OrElse myRight > 0 OrElse myTop > 0 OrElse myBottom > 0 Then
            pevent.Graphics.DrawLine(erasePen, myLeft, myTop, myRight, myBottom)

        End If

        If Not itmRight Is Nothing AndAlso Not itm Is Nothing Then
            ' paint a double line between the 2 items
            X = (itm.Bounds.Left + itm.Bounds.Width + itmRight.Bounds.Left) / 2
            iTop = itm.Bounds.Top

            iBottom = itm.Bounds.Top + itm.Bounds.Height
            pevent.Graphics.DrawLine(pen, X, iTop, X, iBottom)
            _Position = CType(itmRight, DataLVItem).CatOPicsRow.Position
        ElseIf Not itm Is Nothing Then
            X = itm.Bounds.Left + itm.Bounds.Width - 5
            iTop = itm.Bounds.Top
            iBottom = itm.Bounds.Top + itm.Bounds.Height
            pevent.Graphics.DrawLine(pen, X, iTop, X, iBottom)
            ' With only a left item, the gap takes the position of the next item in list order, or
            ' the left item's own position when it is last.
            If itm.Index < Items.Count - 1 Then
                _Position = CType(Items(itm.Index + 1), DataLVItem).CatOPicsRow.Position
            Else
                _Position = CType(itm, DataLVItem).CatOPicsRow.Position
            End If
        ElseIf Not itmRight Is Nothing Then
            X = itmRight.Bounds.Left + 10
            iTop = itmRight.Bounds.Top
            iBottom = itmRight.Bounds.Top + itmRight.Bounds.Height
            pevent.Graphics.DrawLine(pen, X, iTop, X, iBottom)
            _Position = CType(itmRight, DataLVItem).CatOPicsRow.Position
        Else
            ' With no item on either side the position is 0 and the stored coordinates become 0,
            ' so the next call erases nothing.
            _Position = 0
            If itm Is itmLeft AndAlso itmLastRight IsNot itmRight Then
            End If
        End If
        myLeft = X
        myRight = X
        myTop = iTop
        myBottom = iBottom
        itmLeft = itm
        itmLastRight = itmRight
        pen.Dispose()
        erasePen.Dispose()
        af = False
    End Sub
#End Region
    ''' <summary>
    ''' On focus, refills the external edit menu from the previously selected context menu and makes
    ''' this control's current menu the selected one; nothing happens without an edit menu.
    ''' </summary>
    Private Sub clsPictureDataListview_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Enter
        If Not _EditMenu Is Nothing Then
            If Not SelectedContextMenu Is Nothing Then
                InitCMenu(_EditMenu.DropDownItems, SelectedContextMenu.Items)
            End If
            SelectedContextMenu = ContextMenuStrip
        End If
    End Sub
    ''' <summary>
    ''' The Delete key deletes only while the category menu is active, that is, while a category is
    ''' shown.
    ''' </summary>
    Private Sub clsPictureDataListview_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If CType(Me.ContextMenuStrip, ContextMenuStrip) Is CMnuPPDataListview AndAlso e.KeyCode = Keys.Delete Then
            cMnuDelete_Click(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Hands the edit menu over as in the Enter handler, then enables Paste when the clipboard
    ''' holds copied catalogue items or a file drop list, and enables the item commands only when
    ''' the selected item is a DataLVItem.
    ''' </summary>
    Private Sub CMnuPPDataListview_Opening(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMnuPPDataListview.Opening

        gStatus = "clsPictureDataListview.CmnuPPDataListview_Opening Start"
        If Not _EditMenu Is Nothing Then
            If Not SelectedContextMenu Is Nothing Then
                gStatus = "clsPictureDataListview.CmnuPPDataListview_Opening InitCMenu"
                InitCMenu(_EditMenu.DropDownItems, SelectedContextMenu.Items)
            End If
            SelectedContextMenu = CMnuPPDataListview
        End If
        gStatus = "clsPictureDataListview.CmnuPPDataListview_Opening EnableMenus Paste"
        Try
            If (Not Clipboard.GetDataObject Is Nothing AndAlso Clipboard.GetDataObject.GetDataPresent(GetType(clsColDataLVItems))) OrElse _
                Clipboard.GetDataObject.GetDataPresent(DataFormats.FileDrop, True) Then
                CMnuPaste.Enabled = True
            Else
                CMnuPaste.Enabled = False
            End If
        Catch Ex As Exception
            Try
                gLog.WriteException(Ex)
            Catch
            End Try
            CMnuPaste.Enabled = False
        End Try
        gStatus = "clsPictureDataListview.CmnuPPDataListview_Opening EnableMenus Other"
        If _SelLVItem Is Nothing OrElse Not TypeOf _SelLVItem Is DataLVItem Then
            CMnuCut.Enabled = False
            CMnuCopy.Enabled = False
            cMnuDelete.Enabled = False
            cmnuProperties.Enabled = False
            cmnuUpdate.Enabled = False
            cmnuUpdateExif.Enabled = False

        Else
            CMnuCut.Enabled = True
            CMnuCopy.Enabled = True
            cMnuDelete.Enabled = True
            cmnuProperties.Enabled = True
            cmnuUpdate.Enabled = True
            cmnuUpdateExif.Enabled = True
        End If

    End Sub
#Region "old"
    ''' <summary>
    ''' Re-reads every selected catalogue picture, refreshing EXIF data when the Update EXIF entry
    ''' is checked, skips other items and then draws the visible thumbnails once.
    ''' </summary>
    Private Sub cmnuUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmnuUpdate.Click
        gStatus = "clsPictureDataListview.cmnuUpdateClick Start"
        If VirtualMode Then
            For Each LVItem As ListViewItem In ColSelected
                If TypeOf LVItem Is DataLVItem Then

                    UpdateDataLVItem(CType(LVItem, DataLVItem), cmnuUpdateExif.Checked)

                End If
            Next
        Else
            For Each LVItem As ListViewItem In SelectedItems
                If TypeOf LVItem Is DataLVItem Then

                    UpdateDataLVItem(CType(LVItem, DataLVItem), cmnuUpdateExif.Checked)

                End If
            Next

        End If
        OnScrollFinished()
    End Sub
#End Region
    ''' <summary>
    ''' Stores which insert choice was clicked; a sender other than the three entries records
    ''' NoShow.
    ''' </summary>
    Private Sub cmnuInsert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuInsertAfter.Click, cmnuInsertBefore.Click, cmnuInsertCancel.Click
        If sender Is cmnuInsertAfter Then
            _cmnuInsertRes = EnumcMnuInsert.Behind
        ElseIf sender Is cmnuInsertBefore Then
            _cmnuInsertRes = EnumcMnuInsert.Vorher
        ElseIf sender Is cmnuInsertCancel Then
            _cmnuInsertRes = EnumcMnuInsert.Cancel
        Else
            _cmnuInsertRes = EnumcMnuInsert.NoShow
        End If
    End Sub

    ''' <summary>
    ''' One target opens the single-picture editor, several open the bulk update dialog. AndAlso
    ''' binds tighter than OrElse here: in virtual mode fewer than 2 in ColSelected is enough,
    ''' otherwise both ColChecked and SelectedItems must be under 2; for example, plain mode with 3
    ''' selected and none checked goes to bulk update.
    ''' </summary>
    Private Sub cmnuProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnuProperties.Click
        Dim blnOpen As Boolean
        gStatus = "clsPictureDataListview.cmnuProperties_Click Start"
        If VirtualMode AndAlso ColSelected.Count < 2 OrElse ColChecked.Count < 2 AndAlso _
            SelectedItems.Count < 2 Then
            If Not SelLVItem Is Nothing AndAlso TypeOf SelLVItem Is DataLVItem Then
                Dim DLVItem As DataLVItem = CType(SelLVItem, DataLVItem)
                ' The editor opens only when both rows have no pending changes; afterwards the
                ' item is refreshed from its row and the list re-sorted when the stored position
                ' changed.
                If Not DLVItem.CatOPicsRow Is Nothing AndAlso Not DLVItem.PictureRow Is Nothing AndAlso _
                    DLVItem.CatOPicsRow.RowState = DataRowState.Unchanged AndAlso _
                    DLVItem.PictureRow.RowState = DataRowState.Unchanged Then
                    Using props As New frmPictureProps
                        Dim lngPos As Long
                        lngPos = If(DLVItem.CatOPicsRow.IsPositionNull, 0, DLVItem.CatOPicsRow.Position)
                        props.Edit(DLVItem.PictureRow, DLVItem.CatOPicsRow)
                        DLVItem.UpdateFromPictureRow()
                        If lngPos <> If(DLVItem.CatOPicsRow.IsPositionNull, 0, DLVItem.CatOPicsRow.Position) Then
                            Sort(LastSortColumn, True)
                        End If
                    End Using
                End If
            End If
        Else
            Dim intcount As Integer
            If VirtualMode Then
                intcount = ColSelected.Count
            Else
                If ColChecked.Count > 0 Then
                    intcount = ColChecked.Count
                Else
                    intcount = SelectedItems.Count
                End If
            End If
            Using dlgUpdate As New frmBulkUpdate
                With dlgUpdate
                    ' The title counts ColSelected in virtual mode, otherwise checked items when
                    ' there are any, else selected items, matching the items updated below.
                    .Text = GetLang("BulkUpdate", "Bulk Update für", Me) & " " & intcount & " " & _
                        GetLang("items", "Einträge", Me)
                    .txtComment.Text = ""
                    .txtDescription.Text = ""
                    .txtStdName.Text = ""
                    .optKeepComment.Checked = True
                    .optKeepDescription.Checked = True
                    .optKeepPictureName.Checked = True
                    .optKeepThumbs.Checked = True
                    .chkUpdateExif.Checked = False
                    If dlgUpdate.ShowDialog = Windows.Forms.DialogResult.OK Then
                        Dim Descr As String
                        Dim Comment As String
                        Dim OptKeepPicName As Boolean
                        Dim StdName As String
                        Dim RBtnFast As Boolean
                        Dim keepThumbs As Boolean
                        Dim boolExifupdate As Boolean
                        Comment = .txtComment.Text
                        Descr = .txtDescription.Text
                        ' "Take from EXIF" is sent as an empty string and "keep" as a null
                        ' character followed by **KEEP**; the keep options are tested last, so
                        ' they win when both are set.
                        If .optTakeExifComment.Checked Then
                            Comment = ""
                        End If
                        If .optTakeExifDescription.Checked Then
                            Descr = ""
                        End If
                        If .optKeepDescription.Checked Then
                            Descr = vbNullChar & "**KEEP**"
                        End If
                        If .optKeepComment.Checked Then
                            Comment = vbNullChar & "**KEEP**"
                        End If
                        OptKeepPicName = .optKeepPictureName.Checked
                        RBtnFast = .rbtnFast.Checked
                        keepThumbs = .optKeepThumbs.Checked
                        boolExifupdate = .chkUpdateExif.Checked
                        StdName = .txtStdName.Text

                        If .optKeepPictureName.Checked Then
                            StdName = vbNullChar & "**KEEP**"
                        End If
                        ' Creating the name from the file is tested after the keep option, so it
                        ' wins and sends an empty name.
                        If .optCreatePicNameFromFile.Checked Then
                            StdName = ""
                        End If
                        If tvData.DBPP.ConPP.State = ConnectionState.Closed Then
                            tvData.DBPP.ConPP.Open()
                            blnOpen = True
                        End If
                        ' All items are updated under one transaction that the Using block
                        ' disposes; a failure rolls back every item, and the connection is closed
                        ' only if this handler opened it.
                        Using DTrans As SQLiteTransaction = tvData.DBPP.ConPP.BeginTransaction
                            Try
                                If Not VirtualMode Then
                                    ' Checked items take precedence over the selection in plain
                                    ' mode; every item is written with position 0.
                                    If ColChecked.Count > 0 Then
                                        For Each itm As clsCol.CheckedItem In ColChecked
                                            tvData.clsInsertOrUpdateItem.InsertOrUpdateItem(Nothing, itm.FileName, True, True, True, OptKeepPicName, RBtnFast, keepThumbs, boolExifupdate, False, Comment, Descr, StdName, itm.lvItem, Nothing, 0, Nothing, DTrans)
                                        Next
                                    ElseIf SelectedItems.Count > 0 Then
                                        For Each itm As DataLVItem In SelectedItems

                                            tvData.clsInsertOrUpdateItem.InsertOrUpdateItem(Nothing, itm.Name, True, True, True, OptKeepPicName, RBtnFast, keepThumbs, boolExifupdate, False, Comment, Descr, StdName, itm, Nothing, 0, Nothing, DTrans)

                                        Next
                                    End If
                                Else
                                    For Each itm As ListViewItem In ColSelected

                                        tvData.clsInsertOrUpdateItem.InsertOrUpdateItem(Nothing, itm.Name, True, True, True, OptKeepPicName, RBtnFast, keepThumbs, boolExifupdate, False, Comment, Descr, StdName, itm, Nothing, 0, Nothing, DTrans)

                                    Next
                                End If
                                DTrans.Commit()
                                OnScrollFinished()
                            Catch ex As Exception
                                DTrans.Rollback()
                                HandleError(ex, "clsPictureDataListview.cmnuProperties_Click")
                            Finally
                                If blnOpen Then
                                    tvData.DBPP.ConPP.Close()

                                End If
                            End Try
                        End Using
                    End If
                End With
            End Using
        End If
    End Sub

#End Region
End Class
