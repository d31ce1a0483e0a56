' Shows the pictures of a database category in a picture list view, on top of the folder and file
' listing that the base list provides. LoadCategory clears the list and refills the typed dataset
' for the chosen category. It then restores unsaved and checked items and inserts one DataLVItem
' per category link through InsertDataLVItem. OnScrollFinished then draws the items on screen,
' taking thumbnails from the database inside one SQLite transaction held in _Dtrans. While
' _Category and _ParentCategory are set the list is in category view, where slideshow categories
' sort and take drops by stored position; the loaders for folders, FTP and file lists clear them
' again. Context-menu handlers copy, cut, paste, delete and edit items, and nested types carry the
' rows behind each item, the collections that hold them and the position comparer.
Imports System.Runtime.Serialization

Public Class clsPictureDataListview

    Private Const ClassName As String = "clsPictureDataListview"
    ''' <summary>
    ''' Raised by LoadCategory after the context menu is switched and before the dataset is
    ''' refilled, with the parent category row as sender and the category row in the arguments.
    ''' </summary>
    Public Event LoadingCategory(sender As Object, e As CategoryLoadingEventArgs)

    'the Data to display
    Private _DataLVItemCol As DataLVItemCol
    ''' <summary>
    ''' Tree view that owns the database access. Its DBPP dataset and connection back thumbnail
    ''' loading, deletion and bulk updates, and its insert-or-update helper persists edits, so it
    ''' must be set through tvData before any of those run.
    ''' </summary>
    Private _DataTreeview As clsPPDataTreeview
    Private _Category As dsPP.CategoriesRow
    Private _ParentCategory As dsPP.ParentCategoriesRow
    Private _blnFirstFocus As Boolean = True
    Private _colCopy As clsColDataLVItems
    ''' <summary>
    ''' Last choice from the insert-before, insert-after or cancel menu, stored by cmnuInsert_Click.
    ''' </summary>
    Private _cmnuInsertRes As EnumcMnuInsert
    Private _EditMenu As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Transaction shared between OnScrollFinished, which begins and commits it, and DrawLVItem,
    ''' which hands it to GetThumbsOfPictureRow so that thumbnails stored while drawing go under it;
    ''' it is Nothing outside a drawing pass.
    ''' </summary>
    Private _Dtrans As System.Data.SQLite.SQLiteTransaction

    ''' <summary>
    ''' Stored category position at the insertion mark, recomputed by PaintBetween on each drag move
    ''' over empty space; 0 when no neighbouring item is found.
    ''' </summary>
    Protected _Position As Int64

    ''' <summary>
    ''' Builds the designer components first, then the DataLVItemCol wrapper around this list;
    ''' DataItems builds the same wrapper lazily if it is still missing when first read.
    ''' </summary>
    Sub New()

        ' Dieser Aufruf ist für den Komponenten-Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        If _DataLVItemCol Is Nothing Then _DataLVItemCol = New DataLVItemCol(Me)

    End Sub
    ''' <summary>
    ''' Counts the items that hold a cached image in their LVItemProps and are DataLVItems; plain
    ''' file items with images are not counted. In list mode it walks Items, in virtual mode the
    ''' backing myCache, which holds the items the virtual list shows.
    ''' </summary>
    Public ReadOnly Property UnsavedDataImages As Integer
        Get
            Dim res As Integer
            If Not VirtualMode Then
                For Each LVItem As ListViewItem In Items
                    If CType(LVItem.Tag, LibBrabeTro.LVItemProps).Img IsNot Nothing Then
                        If TypeOf LVItem Is DataLVItem Then res += 1
                    End If
                Next
            Else
                'ev checked dabei?
                For Each LVItem As ListViewItem In myCache
                    If CType(LVItem.Tag, LibBrabeTro.LVItemProps).Img IsNot Nothing Then
                        If TypeOf LVItem Is DataLVItem Then res += 1
                    End If
                Next
            End If
            Return res
        End Get
    End Property

    ''' <summary>
    ''' DataLVItems of the last copy or cut in this list; CMnuPaste_Click falls back to them when
    ''' the clipboard yields no collection.
    ''' </summary>
    Public ReadOnly Property colCopy() As clsColDataLVItems
        Get
            Return _colCopy
        End Get
    End Property
    Public Property tvData() As clsPPDataTreeview
        Get
            Return _DataTreeview
        End Get
        Set(ByVal value As clsPPDataTreeview)
            _DataTreeview = value
        End Set
    End Property
    Public ReadOnly Property ParentCategory() As dsPP.ParentCategoriesRow
        Get
            Return _ParentCategory
        End Get
    End Property
    Public ReadOnly Property Category() As dsPP.CategoriesRow
        Get
            Return _Category
        End Get
    End Property

    ''' <summary>
    ''' Collection view of this list that turns added text into DataLVItems and deletes the category
    ''' link when an item is removed through it; created on first read if the constructor has not
    ''' made it.
    ''' </summary>
    Public ReadOnly Property DataItems() As DataLVItemCol
        Get
            If _DataLVItemCol Is Nothing Then _DataLVItemCol = New DataLVItemCol(Me)
            Return _DataLVItemCol
        End Get
    End Property
    ''' <summary>
    ''' Main-menu entry whose drop-down is passed to InitCMenu together with the selected context
    ''' menu; while it is Nothing, LoadCategory, the Enter handler and menu opening leave
    ''' SelectedContextMenu untouched.
    ''' </summary>
    Public Property EditMenuData() As System.Windows.Forms.ToolStripMenuItem
        Get
            Return _EditMenu
        End Get
        Set(ByVal value As System.Windows.Forms.ToolStripMenuItem)
            _EditMenu = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves category view before listing an FTP folder: if the data context menu is active and a
    ''' menu was saved, that saved menu is put back, and the category fields are cleared so that
    ''' Sort and drag-over fall back to the base behaviour.
    ''' </summary>
    Public Overrides Sub LoadFTPDir(ByVal ftpProps As LibBrabeTro.clsFTPWebDav.FTPProps, ByVal ShowSubFolders As Boolean, Optional ByVal VirtualMode As SByte = 2)
        If MyBase.ContextMenuStrip Is CMnuPPDataListview Then
            If Not _lastContextMenu Is Nothing Then
                ' cmnuFile's drop-down items and the saved menu's items go to InitCMenu in the
                ' reverse argument order of LoadCategory's call, which was made on entering
                ' category view.
                LibBrabeTro.ClsGlobal.InitCMenu(cmnuFile.DropDownItems, _lastContextMenu.Items)
                MyBase.ContextMenuStrip = _lastContextMenu
            End If
        End If
        _Category = Nothing
        _ParentCategory = Nothing
        MyBase.LoadFTPDir(ftpProps, ShowSubFolders, VirtualMode)
    End Sub
    ''' <summary>
    ''' Sets the global language only when one is given, so an empty argument keeps the current one,
    ''' then localises both of this class's context menus under the control's name before the base
    ''' localises its own parts.
    ''' </summary>
    Public Overrides Sub Initlang(Optional ByVal Language As String = "")
        If Language <> "" Then LibBrabeTro.ClsGlobal.Language = Language

        'contextmenu 
        LibBrabeTro.ClsGlobal.InitCmnu(CMnuPPDataListview, MyBase.Name)
        LibBrabeTro.ClsGlobal.InitCmnu(cMnuInsert, MyBase.Name)
        MyBase.Initlang(Language)
    End Sub

    ''' <summary>
    ''' Same switch out of category view as LoadFTPDir, done before the base loads a folder path.
    ''' </summary>
    Public Overrides Sub LoadListView(ByVal path As String, ByVal VirtualMode As Boolean, ByVal ShowSubFolders As Boolean)

        If MyBase.ContextMenuStrip Is CMnuPPDataListview Then
            If Not _lastContextMenu Is Nothing Then
                LibBrabeTro.ClsGlobal.InitCMenu(cmnuFile.DropDownItems, _lastContextMenu.Items)
                MyBase.ContextMenuStrip = _lastContextMenu
            End If
        End If
        _Category = Nothing
        _ParentCategory = Nothing
        MyBase.LoadListView(path, VirtualMode, ShowSubFolders)
    End Sub

    ''' <summary>
    ''' For an explicit file list the category fields are cleared before the menu is restored; both
    ''' steps end in the same state as in the other loaders.
    ''' </summary>
    Public Overrides Sub LoadListView(ByVal ColFiles As System.Collections.Specialized.StringCollection)
        _Category = Nothing
        _ParentCategory = Nothing
        If MyBase.ContextMenuStrip Is CMnuPPDataListview Then
            If Not _lastContextMenu Is Nothing Then
                LibBrabeTro.ClsGlobal.InitCMenu(cmnuFile.DropDownItems, _lastContextMenu.Items)
                MyBase.ContextMenuStrip = _lastContextMenu
            End If
        End If
        MyBase.LoadListView(ColFiles)
    End Sub

    ''' <summary>
    ''' Loads images for the items on screen after scrolling, in list mode only. It runs through
    ''' every item but draws only those whose bounds meet the client area. At the first DataLVItem
    ''' it opens the connection if it is closed and begins _Dtrans if none is active, so every
    ''' thumbnail read or stored during the pass goes through one transaction that UpdateAll and
    ''' Commit close at the end.
    ''' </summary>
    Public Overrides Sub OnScrollFinished(Optional ByVal Refresh As Boolean = False)
        LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.OnScrollFinished Start"
        ' Each guard leaves without work: a suppressed call (LoadCategory sets this flag while it
        ' fills), virtual mode, lists that load pictures while scrolling, an empty list, shutdown,
        ' sorting in progress or the no-pictures flag. gStatus is set to the exit text first.
        If MyBase._blnDontCallOnScrollFinished Then LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.OnScrollFinished Exit" : Exit Sub
        If VirtualMode Then LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.OnScrollFinished Exit" : Exit Sub
        If LoadPicsOnScroll Then LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.OnScrollFinished Exit" : Exit Sub
        If Items.Count < 1 Then LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.OnScrollFinished Exit" : Exit Sub
        If LibBrabeTro.ClsGlobal.gShutdown Then LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.OnScrollFinished Exit" : Exit Sub

        If blnIsSorting Then LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.OnScrollFinished Exit" : Exit Sub
        If blnDontGetPicturesOnScroll Then LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.OnScrollFinished Exit" : Exit Sub
        ' These flags record whether this pass opened the connection or began the transaction;
        ' only what this pass created is committed, closed and disposed at the end, so a
        ' connection that was already open is left open.
        Dim blnDBConOpened As Boolean, blnDtransCreated As Boolean

        Try
            Cursor = Cursors.WaitCursor
            If Visible AndAlso Not isLoading Then
                LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.OnScrollFinished Enumerating Items"
                LibBrabeTro.ClsGlobal.gStatusProgressbar.Minimum = 0
                LibBrabeTro.ClsGlobal.gStatusProgressbar.Maximum = Items.Count
                LibBrabeTro.ClsGlobal.gStatusProgressbar.Value = 0
                LibBrabeTro.ClsGlobal.gStatusProgressbar.Visible = True
                If Not Items Is Nothing Then
                    For ItemsCounter As Integer = 0 To Items.Count - 1
                        LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.OnScrollFinished Loading item " & ItemsCounter
                        ' The upper bound was fixed when the loop started, but DoEvents after each
                        ' drawn item lets other handlers change the list; with 10 items and 2
                        ' removed meanwhile, the loop stops when the counter reaches 8.
                        If Items.Count <= ItemsCounter Then Exit For
                        Dim Item As ListViewItem = Items.Item(ItemsCounter)
                        ' Exit Sub inside Try still runs Finally, so a shutdown during the pass
                        ' closes the connection and disposes the transaction.
                        If LibBrabeTro.ClsGlobal.gShutdown Then Exit Sub
                        If blnESC Then Exit For
                        If Not Item Is Nothing Then
                            If TypeOf Item Is DataLVItem Then
                                If Not blnDBConOpened Then
                                    If _DataTreeview.DBPP.ConPP.State = ConnectionState.Closed Then
                                        'im collecttab wird das Anlegen mehrer kategorien bei ESC Abbrechen solange nicht möglich ist
                                        _DataTreeview.DBPP.ConPP.Open()
                                        ' blnDontUpdate is raised only together with opening the
                                        ' connection here and is lowered again after the loop and
                                        ' in Finally.
                                        _DataTreeview.DBPP.blnDontUpdate = True
                                        blnDBConOpened = True
                                    End If
                                End If
                                If Not blnDtransCreated Then
                                    If _Dtrans Is Nothing Then
                                        _Dtrans = _DataTreeview.DBPP.ConPP.BeginTransaction
                                        blnDtransCreated = True
                                    End If
                                End If
                            End If
                            If Item.Index > -1 Then
                                Try
                                    ' Only items whose bounds meet the client rectangle are drawn;
                                    ' items off screen just advance the progress bar.
                                    If ClientRectangle.IntersectsWith(Item.Bounds) Then
                                        Scroll = -1   ' Ansonsten scrollet er wie wild
                                        SetStatusLabel(LibBrabeTro.ClsGlobal.GetLang("DrawItem", "Zeichne Bild ", Me) & Item.Name)

                                        LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.OnScrollFinished Drawitem: " & Item.Name
                                        DrawLVItem(Item, Refresh)
                                        ' Lets the drawn image paint and other events run between
                                        ' items; blnESC and gShutdown are checked again on the
                                        ' next turn.
                                        LibBrabeTro.ClsGlobal.DoEvents(0)

                                    End If
                                Catch ex As Exception
                                    ' A failure while drawing is logged, with logging errors
                                    ' swallowed, and ends the loop; the transaction begun so far
                                    ' is still updated and committed below.
                                    Try
                                        If Not LibBrabeTro.ClsGlobal.gLog Is Nothing Then LibBrabeTro.ClsGlobal.gLog.WriteException(ex)
                                    Catch
                                    End Try
                                    'Frage: Was ist wenn Bild nicht visible wird?
                                    '-> Absangen
                                    'IMG NICHT GEFUNDEN EXCEPTION
                                    Exit For
                                End Try
                            End If
                        End If
                        ' The bar advances for every index, drawn or not, so it reaches
                        ' Items.Count when the loop runs to the end.
                        LibBrabeTro.ClsGlobal.gStatusProgressbar.Value += 1
                    Next ItemsCounter
                End If
                LibBrabeTro.ClsGlobal.gStatusProgressbar.Visible = False
            End If
            If blnDBConOpened Then
                _DataTreeview.DBPP.blnDontUpdate = False
            End If
            If blnDtransCreated Then
                ' Pending dataset changes are written by UpdateAll under _Dtrans before the
                ' commit.
                _DataTreeview.DBPP.UpdateAll(_Dtrans)
                _Dtrans.Commit()

            End If
        Catch ex As Exception
            ' Any other failure rolls back only a transaction begun in this pass and is logged as
            ' an error.
            If blnDtransCreated Then _Dtrans.Rollback()
            LibBrabeTro.ClsGlobal.gLog.WriteException(ex, TraceEventType.Error, LibBrabeTro.clsErrorHandling.MakeErrText(ex, "", False))
        Finally
            ' Finally closes only what this pass opened, and disposes and clears _Dtrans, so the
            ' next pass, or a DrawLVItem outside a pass, finds Nothing there.
            If blnDBConOpened Then
                _DataTreeview.DBPP.ConPP.Close()
                _DataTreeview.DBPP.blnDontUpdate = False
            End If
            If blnDtransCreated Then
                _Dtrans.Dispose()
                _Dtrans = Nothing
            End If
            Cursor = Cursors.Default
        End Try
        LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.OnScrollFinished Finished"
    End Sub


    ''' <summary>
    ''' Renames a DataLVItem by writing the new label into its picture row and persisting it; an
    ''' empty label, or an edit without an item index, is cancelled. Other items get the base
    ''' rename.
    ''' </summary>
    Public Overrides Sub ucPictureListview_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.LabelEditEventArgs)
        Dim newName As String = e.Label
        If String.IsNullOrEmpty(newName) OrElse e.Item = -1 Then
            e.CancelEdit = True
            Return
        End If
        ' _SelLVItem is updated to the edited item, so later menu actions act on it.
        _SelLVItem = Items(e.Item)
        If Not _SelLVItem Is Nothing AndAlso TypeOf _SelLVItem Is DataLVItem Then
            Dim dLVItem As DataLVItem = CType(_SelLVItem, DataLVItem)

            Dim formerName As String = dLVItem.PictureRow.Name

            ' The row is changed before UpdateDataLVItem so the helper receives it with the new
            ' name. If persisting throws, the old name goes back into the row and CancelEdit keeps
            ' the old label shown.
            dLVItem.PictureRow.Name = newName
            Try
                UpdateDataLVItem(dLVItem, True)

            Catch ex As Exception
                e.CancelEdit = True
                dLVItem.PictureRow.Name = formerName
                LibBrabeTro.clsErrorHandling.HandleError(ex, "clsPictureDataListview.ucPictureListview_AfterLabelEdit")
            End Try
        Else
            MyBase.ucPictureListview_AfterLabelEdit(sender, e)
        End If

    End Sub

    ''' <summary>
    ''' A DataLVItem without a cached image is drawn from its database thumbnails when it has no
    ''' image index yet or Refresh is set. The method then returns without calling the base, unless
    ''' no thumbnail is stored: the base then draws it from the file, as it draws every other case,
    ''' including a DataLVItem that already has an image.
    ''' </summary>
    Public Overloads Overrides Sub DrawLVItem(ByRef Item As System.Windows.Forms.ListViewItem, Optional ByVal Refresh As Boolean = False, Optional ByVal blnNoMultiTask As Boolean = False)
        Dim itemProps As LibBrabeTro.LVItemProps = CType(Item.Tag, LibBrabeTro.LVItemProps)
        If TypeOf Item Is DataLVItem AndAlso Not itemProps Is Nothing Then
            If itemProps.Img Is Nothing Then
                If Item.ImageIndex = -1 OrElse Refresh Then
                    LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.DrawLVItem LoadImages DataLVItem: " & Item.Name
                    Dim dLVItem As DataLVItem = CType(Item, DataLVItem)
                    Dim drPic As dsPP.PicturesRow = dLVItem.PictureRow
                    Try
                        Cursor = Cursors.WaitCursor
                        ' INCIsDrawing and DECIsDrawing are paired through Finally, so the drawing
                        ' count drops again even when loading the thumbnails fails.
                        LibBrabeTro.clsGrafics.INCIsDrawing()
                        Dim LargeImage As Image = Nothing
                        Dim SmallImage As Image = Nothing
                        If Not drPic Is Nothing Then
                            ' _Dtrans is the pass transaction when OnScrollFinished called this
                            ' method, and Nothing otherwise.
                            GetThumbsOfPictureRow(drPic, LargeImage, SmallImage, _Dtrans)
                            If Not LargeImage Is Nothing Then
                                Try
                                    '*********
                                    'Das Problem mit der Picture Dimensions is out of Range ist noch nicht gelöst.
                                    'index > UBound(n) handling
                                    'Index out of bounds: The ImageList could have been accessed from multiple threads sim
                                    'Größenkonsistenz?
                                    'Möglichkeit: fileexists? File.exists Then Load Picture
                                    'sonst add Empty Image
                                    'dazu notwendig: imagecount -> miniglobal

                                    LargeImageList.Images.Add(LargeImage)
                                    ' Large and small images are appended together so that one
                                    ' ImageIndex selects matching entries in both lists; with 7
                                    ' images already present the new ones sit at index 7, which is
                                    ' what Count - 1 gives.
                                    SmallImageList.Images.Add(SmallImage)
                                    Item.ImageIndex = LargeImageList.Images.Count - 1

                                    UpdateUnsavedChecked(Item)

                                Catch ex As Exception
                                    Try
                                        LibBrabeTro.ClsGlobal.gLog.WriteException(ex, TraceEventType.Error, ClassName & ".DrawLVItem")
                                    Catch
                                    End Try
                                End Try
                            End If
                        End If
                    Catch ex As Exception
                        LibBrabeTro.clsErrorHandling.HandleError(ex, ClassName & ".DrawLVItem")
                    Finally
                        LibBrabeTro.clsGrafics.DECIsDrawing()
                        Cursor = Cursors.Default
                    End Try

                    ' An item that received an image is finished here. If no thumbnail was found,
                    ' ImageIndex is still -1 and the base draws the item from its file below.
                    If Item.ImageIndex > -1 Then Exit Sub
                End If
            End If
        End If
        LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.DrawLVItem LoadImages LVItem: " & Item.Name
        Try
            ' With multi-threaded drawing the count is raised here only when the caller asks for
            ' no multitasking; otherwise it is not raised in this method.
            If Not _blnMultiThread OrElse blnNoMultiTask Then LibBrabeTro.clsGrafics.INCIsDrawing()
            MyBase.DrawLVItem(Item, Refresh, blnNoMultiTask)
        Finally
            Cursor = Cursors.Default
            If Not _blnMultiThread OrElse blnNoMultiTask Then LibBrabeTro.clsGrafics.DECIsDrawing()
        End Try

    End Sub

    ''' <summary>
    ''' In a slideshow category the items are ordered by their stored position, ascending, whatever
    ''' column is asked for; other categories and plain folders use the base sort. Afterwards the
    ''' column-sorted event is raised and the visible thumbnails are drawn.
    ''' </summary>
    Public Overrides Sub Sort(ByVal Column As Integer, Optional ByVal blnRepeat As Boolean = False)
        If Not _ParentCategory Is Nothing AndAlso _ParentCategory.IsSlideShow Then
            _BLNisSorting = True
            Sorting = System.Windows.Forms.SortOrder.Ascending
            ListViewItemSorter = New ListViewItemComparerPosition(Column, Me)
            If Not VirtualMode Then
                ' Calls the ListView's own Sort, which uses the position comparer just set.
                CType(Me, ListView).Sort()
            Else
                ' A virtual list sorts its backing myCache instead, ascending, and only items
                ' inside the client area are redrawn.
                myCache.Sort(Sorting)
                For Each Item As ListViewItem In myCache
                    If Item.Bounds.IntersectsWith(ClientRectangle) Then
                        RedrawItems(Item.Index, Item.Index, False)
                    End If
                Next
            End If

            ' The sorting flag is cleared before OnScrollFinished, which would otherwise leave at
            ' its sorting guard.
            _BLNisSorting = False
            RaiseColumnSorted(Column)
            OnScrollFinished()
        Else
            MyBase.Sort(Column, blnRepeat)
        End If


    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing picture row and otherwise inserts through InsertDataLVItem
    ''' without preloaded images or transaction.
    ''' </summary>
    Public Overloads Function InsertLVItem(ByVal drPics As dsPP.PicturesRow, ByVal drCatOPics As dsPP.CategoriesOfPicturesRow, ByVal drParentCat As dsPP.ParentCategoriesRow, Optional ByVal sort As Boolean = False, Optional ByVal UpdateVCache As Boolean = True, Optional ByVal blnLoadIfVisible As Boolean = False) As DataLVItem
        If Not drPics Is Nothing Then
            Return InsertDataLVItem(drPics, drCatOPics, drParentCat, sort, UpdateVCache, blnLoadIfVisible)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Fills ThumbLarge with a stored thumbnail of exactly ThumbSize and ThumbSmall with the
    ''' 32-pixel one, while keeping the biggest thumbnail of any other size. If no ThumbSize
    ''' thumbnail exists, the biggest is scaled down, stored through AddThumb under DTrans and used.
    ''' A missing small image is then made from the large one. With ThumbSize 128 and stored sizes
    ''' 32, 256 and 512, the 32 becomes the small image and the 512 is scaled to 128 and stored.
    ''' </summary>
    Private Sub GetThumbsOfPictureRow(ByVal drPics As dsPP.PicturesRow, ByRef ThumbLarge As Image, ByRef ThumbSmall As Image, Optional DTrans As System.Data.SQLite.SQLiteTransaction = Nothing)


        LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.GetThumbsOfPictureRow Start"
        Dim ThumbLargest As dsPP.ThumbsRow = Nothing
        Dim BigImage As Image = Nothing
        Dim LargestSize As Int64
        Try


            ' Detached and deleted rows are skipped, and the outputs then stay as the caller
            ' passed them.
            If Not drPics Is Nothing AndAlso drPics.RowState <> DataRowState.Detached AndAlso drPics.RowState <> DataRowState.Deleted Then
                For Each dThumb As dsPP.ThumbsRow In drPics.GetThumbsRowsAndFill
                    ' The first test wins, so if ThumbSize were 32 a 32-pixel thumbnail would fill
                    ' the large image and the small one would be made from it. The loop stops once
                    ' both images are found.
                    If dThumb.AbsSize = ThumbSize Then
                        ThumbLarge = LibBrabeTro.clsGrafics.ImageFROMByte(dThumb.Thumb)
                        If ThumbLarge IsNot Nothing AndAlso ThumbSmall IsNot Nothing Then Exit For
                    ElseIf dThumb.AbsSize = 32 Then
                        ThumbSmall = LibBrabeTro.clsGrafics.ImageFROMByte(dThumb.Thumb)
                        If ThumbLarge IsNot Nothing AndAlso ThumbSmall IsNot Nothing Then Exit For
                    Else
                        ' LargestSize starts at 0, so any other size above 0 can become the
                        ' fallback; of sizes 256 and 512 the 512 is kept.
                        If dThumb.AbsSize > LargestSize Then ThumbLargest = dThumb : LargestSize = dThumb.AbsSize
                    End If
                Next
                If ThumbLarge Is Nothing AndAlso ThumbLargest IsNot Nothing Then 'keins gefunden
                    BigImage = LibBrabeTro.clsGrafics.ImageFROMByte(ThumbLargest.Thumb)
                    ThumbLarge = LibBrabeTro.clsGrafics.GetThumb(ThumbSize, BigImage, False)
                    ' The decoded source is disposed unless GetThumb handed back the same object.
                    If BigImage IsNot Nothing AndAlso BigImage IsNot ThumbLarge Then BigImage.Dispose()
                    _DataTreeview.DBPP.AddThumb(drPics, ThumbLarge, True, True, ThumbLargest.ThumbsFast, DTrans)
                End If
                ' Without a large image the small one is dropped too, so callers receive both
                ' images or neither, as far as the thumbnail makers return images.
                If ThumbLarge Is Nothing Then
                    ThumbSmall = Nothing
                ElseIf ThumbSmall Is Nothing Then
                    ' The fast path is taken only when fast thumbnails are enabled and
                    ' clsExif.ContainsProperties finds properties in the large image.
                    If LibBrabeTro.clsGrafics.ThumbsFast AndAlso LibBrabeTro.clsExif.ContainsProperties(ThumbLarge) Then
                        ThumbSmall = LibBrabeTro.clsGrafics.GetThumbFastFromImg(32, ThumbLarge, False)
                    Else
                        ThumbSmall = LibBrabeTro.clsGrafics.GetThumb(32, ThumbLarge, False)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Errors are reported here and leave the outputs as far as they got.
            LibBrabeTro.clsErrorHandling.HandleError(ex, ClassName & ".GetThumbsOfPictureRow")
        End Try


    End Sub

    ''' <summary>
    ''' Adds one picture row as a list item unless it is filtered out or already shown. New items
    ''' are appended, or with sort set they are placed before the first item whose text is greater.
    ''' Images given by the caller become the item's ImageIndex. The new or reused item is returned,
    ''' and Nothing when the file was skipped or only refreshed.
    ''' </summary>
    Public Function InsertDataLVItem(ByVal drPics As dsPP.PicturesRow, ByVal drCatOPics As dsPP.CategoriesOfPicturesRow, ByVal drParentCat As dsPP.ParentCategoriesRow, Optional ByVal sort As Boolean = False, Optional ByVal UpdateVCache As Boolean = True, Optional ByVal blnLoadIfVisible As Boolean = False, Optional ByRef LargeImage As Image = Nothing, Optional ByRef SmallImage As Image = Nothing, Optional DTrans As System.Data.SQLite.SQLiteTransaction = Nothing) As DataLVItem

        ' Static, so one semaphore serves all calls on this list instance; it starts with one free
        ' slot, and each call takes it here and gives it back in Finally, so callers pass one at a
        ' time.
        Static semaph As System.Threading.Semaphore = New System.Threading.Semaphore(1, LibBrabeTro.ClsGlobal.gmaxThreadCount + 2)
        Try

            semaph.WaitOne()
            LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.InsertLVItem Start"
            ' Extensions are found as substrings of this string, so both the lowercased .tiff and
            ' .tif match; raw extensions are appended only while ShowRaw is set.
            Dim ValidFiles As String = ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm" & If(ShowRaw, RawExtension, "")
            Dim File As String
            Dim Item As ListViewItem = Nothing
            File = drPics.File
            ' A call from a worker thread is run again on the UI thread through InsertLVItem,
            ' which carries the three rows and the three flags.
            If InvokeRequired Then
                'File, sort, findbyfile, LargeImage, SmallImage, UpdateVCache, blnLoadIfVisible, ValidFiles, drPics, drCatOPics, drParentCat
                Return CType(Invoke(New Func(Of DataLVItem)(Function() InsertLVItem(drPics, drCatOPics, drParentCat, sort, UpdateVCache, blnLoadIfVisible))), DataLVItem)
            End If

            Try
                '**********************
                ' von der Datei abgesuchte Items werden nur in der geckeckten/ungesavten Collection  als DataLVItems angelegt, ansonsten als LVItems.
                '**********************
                Dim Name As String = IO.Path.GetFileName(File)
                Dim FileExtension As String = IO.Path.GetExtension(File).ToLower
                ' Files matching RegExThumb, files without an extension and extensions missing
                ' from ValidFiles are skipped, and Nothing is returned for them.
                If Not LibBrabeTro.ClsGlobal.RegExThumb.IsMatch(File) AndAlso Not String.IsNullOrEmpty(FileExtension) AndAlso ValidFiles.IndexOf(FileExtension) <> -1 Then
                    ' Files in the checked or unsaved collections are left to LoadChecked and
                    ' LoadUnsaved, which place those items with their own colours and images.
                    If ColChecked.Count = 0 OrElse Not ColChecked.Contains(File) Then
                        If colUnsavedItems.Count = 0 OrElse Not colUnsavedItems.Contains(File) Then
                            ' Item keys are file paths: Items is searched by key in list mode and
                            ' myCache in virtual mode.
                            If (Not VirtualMode AndAlso Not Items.ContainsKey(File)) OrElse (VirtualMode AndAlso Not myCache.Contains(File)) Then
                                Dim blnInsert As Boolean
                                ' A new DataLVItem is made unless GetItems already finds a
                                ' DataLVItem for the file; that case reuses Items(File) and only
                                ' refreshes it below.
                                If GetItems(File) Is Nothing OrElse Not TypeOf GetItems(File) Is DataLVItem Then 'GetItems Or Getitems Raises an error
                                    Item = New DataLVItem(drPics, drCatOPics, drParentCat)
                                    blnInsert = True
                                Else
                                    Item = Items(File)
                                End If
                                '12.6.10:px, py in size geändert
                                Dim px As Long = If(drPics.IsWidthNull, 0, drPics.Width), py As Long = If(drPics.IsHeightNull, 0, drPics.Height)
                                Dim bytes As Int64 = If(drPics.IsSizeNull, 0, drPics.Size)
                                LibBrabeTro.clsGrafics.SetLVItemProps(Item, Nothing, New Size(px, py), bytes, File, -1, False, False)

                                'Viewitem als tag sollte keinen einfluß auf drawlvitem haben, da viewitem mit defineviewitem (basierend auf ItemProp s., geändert wird

                                Item.Name = File
                                If blnInsert Then
                                    ' Without sort the item is appended. In virtual mode
                                    ' VirtualListSize follows myCache only when UpdateVCache is
                                    ' set, so a caller can leave the size update for later.
                                    If Not sort Then
                                        If VirtualMode Then
                                            myCache.Add(Item)
                                            'Vcache Updating:
                                            'myCache.Add:Virtual ListSize updaten 
                                            'Sort: Virtual Listsize updaten
                                            If UpdateVCache Then VirtualListSize = _myCache.Count
                                        Else
                                            Items.Add(Item)
                                        End If
                                    Else
                                        If VirtualMode Then
                                            Dim blnFound As Boolean
                                            Dim i As Integer
                                            ' Linear search for the first item whose Text compares
                                            ' greater than the file name; the new item goes before
                                            ' it, or at the end when none does. With texts a.jpg
                                            ' and c.jpg, b.jpg is inserted at index 1.
                                            For i = 0 To myCache.Count - 1
                                                If myCache.Item(i).Text > Name Then blnFound = True : Exit For
                                            Next
                                            If blnFound Then
                                                myCache.Insert(i, Item)
                                            Else
                                                myCache.Add(Item)
                                            End If
                                            ' A virtual list shows a new entry only after a
                                            ' redraw, done here just for an item on screen.
                                            If Item.Bounds.IntersectsWith(ClientRectangle) Then RedrawItems(Item.Index, Item.Index, False)
                                            If UpdateVCache Then VirtualListSize = myCache.Count
                                        Else
                                            Dim blnFound As Boolean
                                            Dim i As Integer
                                            For i = 0 To Items.Count - 1
                                                If Items.Item(i).Text > Name Then blnFound = True : Exit For
                                            Next
                                            If blnFound Then
                                                Items.Insert(i, Item)
                                                ' In list mode the sorted insert redraws only this
                                                ' item when pictures load on scroll, and otherwise
                                                ' runs a full OnScrollFinished pass.
                                                If LoadPicsOnScroll Then RedrawItems(Item.Index, Item.Index, False) Else OnScrollFinished()
                                            Else
                                                Items.Add(Item)
                                                If LoadPicsOnScroll Then RedrawItems(Item.Index, Item.Index, False) Else OnScrollFinished()
                                            End If
                                        End If
                                    End If
                                End If
                                ' Caller-supplied images are used only as a pair; a single one is
                                ' ignored and the item is drawn later.
                                If Not LargeImage Is Nothing AndAlso Not SmallImage Is Nothing Then
                                    LargeImageList.Images.Add(LargeImage)
                                    SmallImageList.Images.Add(SmallImage)
                                    Item.ImageIndex = LargeImageList.Images.Count - 1
                                End If
                                ' Columns are added once; AddLVSubItems returns early for an item
                                ' that already has them.
                                AddLVSubItems(Item, Nothing)
                                SetLVToolTipText(Item)
                                ' With blnLoadIfVisible an item on screen is drawn at once instead
                                ' of waiting for the next scroll pass.
                                If blnLoadIfVisible Then
                                    If ClientRectangle.IntersectsWith(Item.Bounds) Then
                                        Scroll = -1
                                        DrawLVItem(Item)
                                    End If
                                End If
                            ElseIf (Not String.IsNullOrEmpty(File) AndAlso Not VirtualMode AndAlso Items.ContainsKey(File)) OrElse (VirtualMode AndAlso myCache.Contains(File)) Then
                                ' A file already in the list is refreshed through UpdateLVItem,
                                ' and Nothing is returned because Item stays unset on this path.
                                UpdateLVItem(File, "", False, False)
                            End If
                        End If
                    Else 'File in checked
                        If (Not String.IsNullOrEmpty(File) AndAlso Not VirtualMode AndAlso Items.ContainsKey(File)) OrElse (VirtualMode AndAlso myCache.Contains(File)) Then
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Errors are reported and the item built so far, possibly Nothing, is still
                ' returned.
                LibBrabeTro.clsErrorHandling.HandleError(ex, "")
            End Try
            Return Item
        Finally
            semaph.Release()

        End Try


    End Function
    ''' <summary>
    ''' Persists a DataLVItem's row through the tree view's insert-or-update helper, passing the
    ''' file, comment, description, the item itself and its position in the category, with
    ''' blnUpdateExif passed through. Exceptions from the helper reach the caller; the label edit
    ''' relies on them to restore the old name.
    ''' </summary>
    Public Sub UpdateDataLVItem(ByVal LVItem As DataLVItem, ByVal blnUpdateExif As Boolean)
        Dim insorupdi As clsInsertOrUpdateItem = tvData.clsInsertOrUpdateItem
        insorupdi.InsertOrUpdateItem(Nothing, LVItem.PictureRow.File, True, True, True, True, LibBrabeTro.clsGrafics.ThumbsFast, False, blnUpdateExif, False, LVItem.PictureRow.Comment, LVItem.PictureRow.Description, "", LVItem, Nothing, LVItem.CatOPicsRow.Position, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Adds the detail columns of a DataLVItem from its picture row: size, last change, created,
    ''' last access and resolution, each with its raw value in Tag for sorting. Other items get the
    ''' base columns.
    ''' </summary>
    Public Overrides Sub AddLVSubItems(ByRef LVItem As System.Windows.Forms.ListViewItem, ByVal fsi As System.IO.FileInfo)

        If TypeOf LVItem Is DataLVItem Then
            Dim dLVItem As DataLVItem = CType(LVItem, DataLVItem)

            Dim File As String = dLVItem.PictureRow.File
            ' More than one sub-item means the columns already exist, so repeated calls add
            ' nothing.
            If dLVItem.SubItems.Count > 1 Then Exit Sub
            ' An empty file path adds no columns at all.
            If Not String.IsNullOrEmpty(File) Then
                ' The size comes from the row and falls back to the file's length when the row has
                ' none or 0. A file that is gone, with no FileInfo given, gets an empty size cell
                ' with Tag 0.
                If Not fsi Is Nothing OrElse IO.File.Exists(File) Then
                    If fsi Is Nothing Then fsi = New System.IO.FileInfo(File)
                    Dim Byt As Int64 = If(dLVItem.PictureRow.IsSizeNull, 0, dLVItem.PictureRow.Size)
                    If Byt = 0 Then Byt = fsi.Length
                    ' Up to 1 MiB the size is shown in KB and above it in MB: 524288 bytes give
                    ' 512.0KB, exactly 1048576 give 1,024.0KB, and 3145728 give 3.0MB.
                    If Byt <= 1024 * 1024 Then
                        dLVItem.SubItems.Add((Byt / 1024).ToString("#,###.0\K\B")).Tag = Byt
                    Else
                        dLVItem.SubItems.Add((Byt / (1024 * 1024)).ToString("#,###.0\M\B")).Tag = Byt
                    End If
                Else
                    dLVItem.SubItems.Add("").Tag = 0
                End If
                '***********
                '10.6.10:Sortierfunktion im Listview: Weg vom subitem -> Tag Property, und min/max-Datum

                Dim subitemLastChange As System.Windows.Forms.ListViewItem.ListViewSubItem

                subitemLastChange = dLVItem.SubItems.Add(dLVItem.PictureRow.DateLastChange)

                subitemLastChange.Tag = dLVItem.PictureRow.DateLastChange
                '*****
                'Update Bereich für neues Datum überprüfen
                If _minCreateDate = Nothing OrElse dLVItem.PictureRow.DateLastChange < _minCreateDate Then _minCreateDate = dLVItem.PictureRow.DateLastChange
                If _maxCreateDate = Nothing OrElse dLVItem.PictureRow.DateLastChange > _maxCreateDate Then _maxCreateDate = dLVItem.PictureRow.DateLastChange
                '******

                subitemLastChange = dLVItem.SubItems.Add(dLVItem.PictureRow.DateCreated.ToString)
                subitemLastChange.Tag = dLVItem.PictureRow.DateCreated
                '*******

                If Not fsi Is Nothing Then
                    ' The last access time exists only when a FileInfo was given or the file was
                    ' found; otherwise the cell is empty with Tag 0.
                    subitemLastChange = dLVItem.SubItems.Add(fsi.LastAccessTime.ToString)
                    subitemLastChange.Tag = (fsi.LastAccessTime)
                Else
                    subitemLastChange = dLVItem.SubItems.Add("")
                    subitemLastChange.Tag = 0
                End If
                '12.6.10:
                Dim w As Int64 = If(dLVItem.PictureRow.IsWidthNull, 0, dLVItem.PictureRow.Width), h As Int64 = If(dLVItem.PictureRow.IsHeightNull, 0, dLVItem.PictureRow.Height)

                'resolution
                subitemLastChange = dLVItem.SubItems.Add(w & "X" & h)
                ' Resolution is shown as width X height, such as 1920X1080, with the Size kept in
                ' Tag; missing values show as 0.
                subitemLastChange.Tag = New Size(w, h)
            End If
        Else
            MyBase.AddLVSubItems(LVItem, fsi)
        End If

    End Sub
    Public Overrides Property SelImagePath() As String
        Get
            Return _SelImagePath
        End Get
        Set(ByVal value As String)
            ' An empty or null path is ignored; any other path goes to SetSelImagePath, which
            ' selects the item and records the path.
            If Not String.IsNullOrEmpty(value) Then

                SetSelImagePath(value)
            End If

        End Set
    End Property
    ''' <summary>
    ''' Selects the item keyed by the given path, scrolls it into view and loads the visible images.
    ''' Outside category view the base is called first. The rest runs on the UI thread, marshalled
    ''' through Invoke when needed, and the path is stored only when an item was found.
    ''' </summary>
    Private Sub SetSelImagePath(ByVal value As String)
        LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.SetSelImagePath path: " & value

        If Category Is Nothing Then
            MyBase.SetSelImagePath(value)
        End If

        If InvokeRequired Then
            Dim d As New PictureListView.ucPictureListview.SetTextCallback(AddressOf SetSelImagePath)
            Invoke(d, New Object() {value})
        Else
            ' _blnDontDrawVirtualLVItem is held only around the lookup by key and is lowered
            ' before the found item is selected and redrawn.
            _blnDontDrawVirtualLVItem = True
            If VirtualMode Then
                'temporalAktion (der ganze Grund in myCache.Sort()
                If myCache.Contains(value) Then
                    ' In virtual mode the key is checked against myCache first; a path that is not
                    ' there leaves nothing selected.
                    _SelLVItem = Items(value)
                Else
                    'Else raise Event
                    _SelLVItem = Nothing
                End If

            Else
                _SelLVItem = Items(value) 'Executionorder of While clause
            End If
            _blnDontDrawVirtualLVItem = False
            If Not _SelLVItem Is Nothing Then
                _SelLVItem.Selected = True
                If VirtualMode Then
                    _SelLVItem.EnsureVisible()
                    'Eigentliche aufgabe:
                    If _SelLVItem.Index > -1 Then RedrawItems(_SelLVItem.Index, _SelLVItem.Index, False)
                Else

                    _SelLVItem.EnsureVisible()
                End If
                _SelImagePath = value
                ' Running OnScrollFinished after EnsureVisible loads the images of whatever the
                ' scroll brought on screen.
                OnScrollFinished()
            End If


        End If

    End Sub
    ''' <summary>
    ''' Replaces the list with the pictures of one category. It hides the list, suppresses scroll
    ''' passes and clears the items, switching the mode if asked. It then enters category view with
    ''' the data context menu and refills the dataset for the category unless blnSearch is set. Next
    ''' it restores unsaved and checked items, inserts each category link, sizes the columns and
    ''' sorts. VirtualMode 2 keeps the current mode, 0 turns it off and any other value turns it on.
    ''' </summary>
    Public Sub LoadCategory(ByVal drParentCat As dsPP.ParentCategoriesRow, Optional ByVal blnSearch As Boolean = False, Optional ByVal VirtualMode As SByte = 2)
        LibBrabeTro.ClsGlobal.gblnDontSelectFocus = True
        LibBrabeTro.ClsGlobal.gBLNEsc = False
        LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview LoadCategory Start"
        If drParentCat Is Nothing Then Exit Sub
        ' The category row comes from the parent row's relation; when it is Nothing the list is
        ' still cleared and left empty.
        Dim dRowCat As dsPP.CategoriesRow = drParentCat.CategoriesRowByParentCatCat_Cat
        Dim numPicsOfCat As Integer
        Dim DRowPicture As dsPP.PicturesRow
        Try
            RaiseEnableMenus(Me, New EnableMenusEventArgs(False))


            'Important handle:
            _blnDontCallOnScrollFinished = True
            ' BeginUpdate and hiding keep the list from repainting while it is rebuilt; Finally
            ' undoes both, also after an early Exit Sub inside Try.
            BeginUpdate()
            Visible = False
            ColSelected.Clear()
            ' Items are emptied before the mode can change, and a virtual list also drops its size
            ' and cache, so the new mode starts from an empty list.
            If Not Me.VirtualMode Then
                Items.Clear()
            Else
                Items.Clear()
                VirtualListSize = 0
                myCache.Clear()
            End If

            ' LoadCategory(row, False, 0) turns virtual mode off, 1 turns it on, and the default 2
            ' leaves it as it is.
            If VirtualMode <> 2 Then
                Me.VirtualMode = (VirtualMode <> 0)
            End If

            If Not dRowCat Is Nothing Then
                ' A deleted or detached category stops here; Finally still shows the now empty
                ' list.
                If dRowCat.RowState = DataRowState.Deleted OrElse dRowCat.RowState = DataRowState.Detached Then Exit Sub

                ' On entering category view the current menu is saved in _lastContextMenu if none
                ' is saved yet, and its items and cmnuFile's drop-down go to InitCMenu before
                ' CMnuPPDataListview becomes the context menu. The loaders that leave category
                ' view use the saved menu to switch back.
                If ContextMenuStrip Is Nothing OrElse ContextMenuStrip IsNot CMnuPPDataListview Then
                    If _lastContextMenu Is Nothing Then _lastContextMenu = ContextMenuStrip
                    cmnuFile.Visible = True
                    If Not _EditMenu Is Nothing Then
                        ' With an edit menu, it and the previously selected menu go to InitCMenu
                        ' before SelectedContextMenu is replaced, as in the Enter handler.
                        If Not LibBrabeTro.ClsGlobal.SelectedContextMenu Is Nothing Then
                            LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview LoadCategory InitCMenu"
                            LibBrabeTro.ClsGlobal.InitCMenu(_EditMenu.DropDownItems, LibBrabeTro.ClsGlobal.SelectedContextMenu.Items)
                        End If
                        LibBrabeTro.ClsGlobal.SelectedContextMenu = CMnuPPDataListview
                    End If
                    If Not _lastContextMenu Is Nothing AndAlso _lastContextMenu.Items.Count > 0 Then
                        __cmnuFile = cmnuFile
                        LibBrabeTro.ClsGlobal.InitCMenu(_lastContextMenu.Items, cmnuFile.DropDownItems)

                    End If
                    MyBase.ContextMenuStrip = CMnuPPDataListview
                End If
                RaiseEvent LoadingCategory(drParentCat, New CategoryLoadingEventArgs(dRowCat))
                ' A search keeps the dataset as it is; otherwise thumbnails, links, favourites and
                ' pictures are cleared in this order before FilldsPPT reloads them for the
                ' category.
                If Not blnSearch Then
                    Dim d As dsPP = drParentCat.Table.DataSet

                    LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview LoadCategory Clear"
                    d.Thumbs.Clear()
                    d.CategoriesOfPictures.Clear()
                    d.Favorites.Clear()
                    d.Pictures.Clear()
                    '*********
                    Try
                        'enforce, because not enforced while fill, because of delay
                        '*********************
                        LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview LoadCategory EnforceConstraints"
                        d.EnforceConstraints = True
                        LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview LoadCategory FillDSPPT"
                        d.FilldsPPT(dRowCat, Nothing, True, False, True)


                    Catch ex As Exception
                        ' A failed fill is reported and loading goes on with whatever rows are
                        ' present.
                        LibBrabeTro.clsErrorHandling.HandleError(ex, ClassName & " LoadCategory")
                    End Try
                    d = Nothing
                End If
                '***
                InitImageLists()
                'defining category

                Sorting = System.Windows.Forms.SortOrder.None
                MyBase._isLoading = True    ' verhindert, dass im Selectevent von Pictures (Treeview-click) nicht neu geladen wird
                ListViewItemSorter = Nothing  'ansonsten funzt myCache.add nicht korrekt

                ' The category is set after the fill and before items are inserted. _Path is
                ' emptied and subfolders are turned off while the list shows a category.
                _Category = dRowCat
                _ParentCategory = drParentCat
                _Path = ""
                ShowSubFolders = False
                LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview LoadCategory" & "Number of ChildCategories: " & dRowCat.GetCategoriesOfPicturesRows.Length
                If Not StatusProgressbar Is Nothing Then
                    ' The progress maximum counts unsaved items, checked items and category links:
                    ' 2 unsaved, 3 checked and 10 links give 15.
                    numPicsOfCat += colUnsavedItems.Count
                    numPicsOfCat += ColChecked.Count
                    StatusProgressbar.Maximum = numPicsOfCat + dRowCat.GetCategoriesOfPicturesRows.Length
                    StatusProgressbar.Value = 0
                    StatusProgressbar.Visible = True
                End If
                ' Unsaved items go in before checked ones, and both go before the category's own
                ' pictures, whose insertion then skips files held in those collections.
                LoadUnsaved()
                LoadChecked()
                '*********
                'Bilder anzeigen:   
                'Liste der geladenen Pictures:

                LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview LoadCategory " & "Loading Pictures"
                For Each cdRowPic As dsPP.CategoriesOfPicturesRow In dRowCat.GetCategoriesOfPicturesRows
                    If Not StatusProgressbar Is Nothing Then StatusProgressbar.Value += 1
                    DRowPicture = cdRowPic.PicturesRow
                    InsertLVItem(DRowPicture, cdRowPic, drParentCat, False, True, False)
                    ' Escape ends the insertion early and is reset, keeping the pictures added so
                    ' far.
                    If LibBrabeTro.ClsGlobal.gBLNEsc Then LibBrabeTro.ClsGlobal.gBLNEsc = False : Exit For
                Next

                If Not StatusProgressbar Is Nothing Then StatusProgressbar.Visible = False
                _isLoading = False
                '12.6.10: weil nur die größe, keine resolution
                '19.7.10: Successfull
                AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)
                ' Sorting runs while scroll passes are still suppressed, so the OnScrollFinished
                ' inside Sort returns at once and drawing happens once, after End Try.
                Sort(LastSortColumn, True) 'Sort picture Items
                LibBrabeTro.ClsGlobal.DoEvents(0)
                'ev schon geadded
                If _Category Is Nothing Then
                    If dRowCat Is Nothing Then Throw New ApplicationException("Category is nothing!")
                    _Category = dRowCat
                End If

            End If

            '*************Invokes and other bug issues.
        Catch ex As UnauthorizedAccessException
            ' Access errors are shown to the user; any other error goes to HandleError.
            MsgBox(ex.Message)
        Catch ex As Exception
            LibBrabeTro.clsErrorHandling.HandleError(ex, "ucPictureListview.LoadListView")
        Finally
            LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview LoadCategory Finally"
            ' In virtual mode the list size is set from myCache here, so every item inserted
            ' during loading is counted once the list is shown again.
            If Me.VirtualMode Then
                VirtualListSize = myCache.Count
            End If
            Visible = True

            EndUpdate()

            Cursor = Cursors.Default

            If Not StatusProgressbar Is Nothing Then StatusProgressbar.Visible = False
            RaiseEnableMenus(Me, New EnableMenusEventArgs(True))
            Me.blnESC = False
            LibBrabeTro.ClsGlobal.gBLNEsc = False
            _isLoading = False
            LibBrabeTro.ClsGlobal.gblnDontSelectFocus = False
            ' The suppression of scroll passes is lifted last, so the call after End Try can draw
            ' the visible thumbnails.
            _blnDontCallOnScrollFinished = False
        End Try
        '19.8.10:check!
        OnScrollFinished()
    End Sub
    ''' <summary>
    ''' Puts each unsaved item back into the list, coloured cyan, with its saved images when both
    ''' exist. Items whose name or text is empty are rebuilt with RestoreLVItemFromChecked,
    ''' DataLVItems get their rows restored, and each entry advances the progress bar.
    ''' </summary>
    Private Sub LoadUnsaved()
        LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview LoadUnsaved Start"
        For Each ColItem As LibBrabeTro.clsCol.CheckedItem In colUnsavedItems
            If blnESC Then Exit For
            If LibBrabeTro.ClsGlobal.gBLNEsc Then Exit Sub
            Dim LVItem As ListViewItem = ColItem.lvItem
            Dim blnDontCheckAddCache As Boolean = False

            ' In list mode an item rebuilt here is not added to Items by this method; in virtual
            ' mode any item missing from myCache is added to it.
            If String.IsNullOrEmpty(LVItem.Name) OrElse String.IsNullOrEmpty(LVItem.Text) Then
                'nur wenn nicht von datei gezeichnet
                blnDontCheckAddCache = True
                LVItem = RestoreLVItemFromChecked(ColItem, False)
            End If
            If TypeOf LVItem Is DataLVItem Then
                RestoreDLVItem(CType(LVItem, DataLVItem))
            End If

            ' Saved images are appended as a pair and indexed as in DrawLVItem; without both,
            ' ImageIndex -1 leaves the item to be drawn later.
            If Not ColItem.largeImage Is Nothing AndAlso Not ColItem.smallImage Is Nothing Then
                LargeImageList.Images.Add(ColItem.largeImage)
                SmallImageList.Images.Add(ColItem.smallImage)
                LVItem.ImageIndex = LargeImageList.Images.Count - 1
            Else
                LVItem.ImageIndex = -1
            End If

            If Not VirtualMode Then
                If Not blnDontCheckAddCache AndAlso Not Items.Contains(LVItem) Then
                    Items.Add(LVItem)
                End If
            Else
                If Not myCache.Contains(LVItem) Then myCache.Add(LVItem)
            End If
            LVItem.BackColor = Color.Cyan
            If Not StatusProgressbar Is Nothing Then StatusProgressbar.Value += 1
        Next
    End Sub
    ''' <summary>
    ''' Brings an item's rows back when it is not linked to the current category: a detached picture
    ''' row is reloaded by PictureID, and a missing or detached link row is looked up by CatOPicsID.
    ''' The connection is opened only if it is closed and closed again only then; errors are
    ''' reported and end the method.
    ''' </summary>
    Private Sub RestoreDLVItem(ByRef dLVItem As DataLVItem)
        If dLVItem.CatOPicsRow Is Nothing OrElse dLVItem.CatOPicsRow.CategoriesRow IsNot Category Then
            Dim ds As dsPP = dLVItem.PictureRow.Table.DataSet
            Dim blnCconOpened As Boolean
            If ds.ConPP.State = ConnectionState.Closed Then ds.ConPP.Open() : blnCconOpened = True
            Try
                Dim Position As Int64
                If Not _ParentCategory Is Nothing AndAlso Not _ParentCategory.IsSlideShow Then Position = 0 Else Position = ds.getNextPositionOfCat(_Category.ID, Nothing)
                If dLVItem.PictureRow.RowState = DataRowState.Detached Then
                    dLVItem.PictureRow = ds.FilldsPPTBYPictureID(dLVItem.PictureID, False, Nothing)
                    If dLVItem.CatOPicsRow Is Nothing OrElse dLVItem.CatOPicsRow.RowState = DataRowState.Detached Then
                        dLVItem.CatOPicsRow = ds.CategoriesOfPictures.FindByID(dLVItem.CatOPicsID)
                    End If

                End If

            Catch ex As Exception
                LibBrabeTro.clsErrorHandling.HandleError(ex, "")
                Exit Sub
            Finally
                If blnCconOpened = True Then ds.ConPP.Close()
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Works like LoadUnsaved for the checked collection, but a rebuilt item is marked Checked, and
    ''' only items that are checked are added and coloured violet; the progress bar still advances
    ''' for every entry.
    ''' </summary>
    Private Sub LoadChecked()
        LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview LoadChecked Start"
        For Each ColItem As LibBrabeTro.clsCol.CheckedItem In ColChecked
            If blnESC Then Exit For
            If LibBrabeTro.ClsGlobal.gBLNEsc Then Exit Sub
            Dim LVItem As ListViewItem = ColItem.lvItem
            Dim blnDontCheckAddCache As Boolean = False

            If String.IsNullOrEmpty(LVItem.Name) OrElse String.IsNullOrEmpty(LVItem.Text) Then
                'nur wenn nicht von datei gezeichnet
                blnDontCheckAddCache = True
                LVItem = RestoreLVItemFromChecked(ColItem, True)
                LVItem.Checked = True

            End If
            If TypeOf LVItem Is DataLVItem Then
                RestoreDLVItem(CType(LVItem, DataLVItem))
            End If

            If Not ColItem.largeImage Is Nothing AndAlso Not ColItem.smallImage Is Nothing Then
                LargeImageList.Images.Add(ColItem.largeImage)
                SmallImageList.Images.Add(ColItem.smallImage)
                LVItem.ImageIndex = LargeImageList.Images.Count - 1
            Else
                LVItem.ImageIndex = -1
            End If

            If LVItem.Checked Then
                If Not VirtualMode Then
                    If Not blnDontCheckAddCache AndAlso Not Items.Contains(LVItem) Then
                        Items.Add(LVItem)
                    End If
                Else
                    If Not myCache.Contains(LVItem) Then myCache.Add(LVItem)
                End If
                LVItem.BackColor = Color.Violet
            End If

            If Not StatusProgressbar Is Nothing Then StatusProgressbar.Value += 1
        Next
    End Sub



    '****************************************
    ' Listview Events
    '****************************************

    Private Sub cMnuDelete_Click(sender As Object, e As EventArgs) Handles cMnuDelete.Click
        If SelLVItem Is Nothing Then Exit Sub
        Dim CloseDB As Boolean
        ' Deletes the selected data items after confirmation, all under one transaction. The count
        ' in the question comes from ColSelected in virtual mode and SelectedItems otherwise,
        ' including items that are not DataLVItems.
        If MessageBox.Show(String.Format(LibBrabeTro.ClsGlobal.GetLang("reallyDelete", "Möchten Sie wirklich {0} Daten löschen?", Me), CStr(If(VirtualMode, ColSelected.Count, SelectedItems.Count))), "Delete", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = System.Windows.Forms.DialogResult.Yes Then
            Dim differentObjects As Boolean
            Dim Dtrans As System.Data.SQLite.SQLiteTransaction = Nothing
            Try
                RaiseEnableMenus(Me, New EnableMenusEventArgs(False))
                ' CloseDB records whether the connection was opened here, so Finally closes only
                ' that one.
                If _DataTreeview.DBPP.ConPP.State <> ConnectionState.Open Then _DataTreeview.DBPP.ConPP.Open() : CloseDB = True
                Dtrans = _DataTreeview.DBPP.ConPP.BeginTransaction()

                ' Each DataLVItem deletes its picture and link rows under the transaction and
                ' leaves the list; other selected items are not touched here but raise
                ' DeleteLVItems after the commit.
                If VirtualMode Then
                    For Each SelItem As ListViewItem In ColSelected
                        If TypeOf SelItem Is DataLVItem Then
                            CType(SelItem, DataLVItem).Remove(Dtrans)
                        Else
                            'Label-Edit
                            differentObjects = True
                        End If
                    Next
                Else
                    For Each SelItem As ListViewItem In SelectedItems
                        If TypeOf SelItem Is DataLVItem Then
                            CType(SelItem, DataLVItem).Remove(Dtrans)
                        Else
                            'Label-Edit
                            differentObjects = True
                        End If
                    Next
                End If
                Dtrans.Commit()
                '9.6.10: Labeledit: UpdatevirtualCache
                If differentObjects Then
                    RaiseDeleteLVItems(Me, New EventArgs)
                Else
                    'funzt (bilder rücken nach) ->dataset wird upgedated
                    OnScrollFinished()
                End If


            Catch ex As Exception
                ' A failure rolls back every database deletion of this click.
                Dtrans.Rollback()
                LibBrabeTro.clsErrorHandling.HandleError(ex, "")
            Finally
                If Not Dtrans Is Nothing Then
                    Dtrans.Dispose()
                    Dtrans = Nothing
                End If
                If CloseDB Then _DataTreeview.DBPP.ConPP.Close()
                RaiseEnableMenus(Me, New EnableMenusEventArgs(True))
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Handles drags over a slideshow category; other views use the base. Files not yet listed
    ''' offer copy or move, and files that are all listed already offer a move that reorders the
    ''' slideshow. Bitmaps offer copy or move. Over empty space the insertion mark is painted, and
    ''' near the top or bottom edge TimerLV scrolls the list.
    ''' </summary>
    Protected Overrides Sub Listview_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)

        If _ParentCategory Is Nothing OrElse Not _ParentCategory.IsSlideShow Then MyBase.Listview_DragOver(sender, e) : Exit Sub

        ' Copy + Move adds the flag values 1 and 2, the same as Copy Or Move.
        If e.Data.GetDataPresent(DataFormats.FileDrop, True) OrElse e.Data.GetDataPresent(DataFormats.Bitmap, True) Then
            Dim GotNewItem As Boolean
            Dim blnMoveInSlideShow As Boolean
            ' One dropped path that is missing from the list is enough to treat the drop as new.
            If e.Data.GetDataPresent(DataFormats.FileDrop, True) Then
                For Each Filedrop As String In CType(e.Data.GetData(DataFormats.FileDrop, True), String())
                    If VirtualMode Then
                        If myCache.Contains(Filedrop) Then
                        Else
                            GotNewItem = True : Exit For
                        End If
                    Else
                        If Not Items.ContainsKey(Filedrop) Then GotNewItem = True : Exit For
                    End If
                Next
                If GotNewItem Then
                    'Vorher checken ob eine Datei aus der DB kam.

                    e.Effect = DragDropEffects.Copy + DragDropEffects.Move
                Else
                    If Not _ParentCategory Is Nothing AndAlso _ParentCategory.IsSlideShow Then
                        'just because of drag n drop
                        e.Effect = DragDropEffects.Move
                        blnMoveInSlideShow = True
                    Else
                        'In diesem fall bedeutet die Bewegung ins Löschen.
                        'Bei externen sachen ist die Bewegung mist
                        e.Effect = DragDropEffects.None
                    End If
                End If
            Else
                e.Effect = DragDropEffects.Copy + DragDropEffects.Move
            End If
            Dim client As clsPictureDataListview = DirectCast(sender, clsPictureDataListview)
            ' DragEventArgs carries screen coordinates, so they are converted to the sender's
            ' client coordinates before hit testing.
            Dim screenPoint As New Point(e.X, e.Y)
            Dim clientPoint As Point = client.PointToClient(screenPoint)

            LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.Listview_Dragover GetItemAt"
            Dim itemover As ListViewItem = client.GetItemAt(clientPoint.X, clientPoint.Y)
            ' Over empty space the mark is repainted only when the point moved, so PaintBetween is
            ' not called twice for the same spot.
            If itemover Is Nothing Then
                If clientPoint <> _PtDragOver Then
                    _PtDragOver = clientPoint
                    Using g As Graphics = CreateGraphics()
                        PaintBetween(clientPoint, New PaintEventArgs(g, Bounds))
                    End Using
                End If
            End If

            ' Highlighting and edge scrolling are checked only when the hovered item changed. The
            ' old highlight is reset to white, and a hovered folder, or any hovered item during a
            ' reorder, turns red.
            If Not mDragOverLVItem Is itemover Then
                If Not _HighlightedLVItem Is Nothing Then _HighlightedLVItem.BackColor = Color.White
                If Not itemover Is Nothing AndAlso LibBrabeTro.ClsGlobal.DirectoryExists(itemover.Name) Then itemover.BackColor = Color.Red : _HighlightedLVItem = itemover

                'drag n drop
                If Not itemover Is Nothing Then
                    If blnMoveInSlideShow Then
                        itemover.BackColor = Color.Red : _HighlightedLVItem = itemover
                    End If
                End If
                ' With a client height of 400, Y 385 (385 + 20 > 400) scrolls down and Y 10 (below
                ' Top + 20) scrolls up; between the edge zones the timer stops.
                If clientPoint.Y + 20 > ClientRectangle.Height Then
                    m_iScrollDir = 1
                    TimerLV.Enabled = True
                ElseIf clientPoint.Y < ClientRectangle.Top + 20 Then
                    m_iScrollDir = -1
                    TimerLV.Enabled = True
                Else
                    ' Leaving an edge zone stops the timer and draws what the scrolling brought
                    ' into view.
                    If TimerLV.Enabled OrElse m_iScrollDir <> 0 Then
                        m_iScrollDir = 0
                        TimerLV.Enabled = False
                        OnScrollFinished()
                    End If
                End If
                mDragOverLVItem = itemover
            End If
        End If
    End Sub
    ''' <summary>
    ''' Walks pixel by pixel from pt toward the client edge in the given direction and returns the
    ''' first item hit, or Nothing when none is met or the list is empty. From pt.X 200 going left
    ''' it tests x = 200, 199 and so on down to ClientRectangle.Left.
    ''' </summary>
    Protected Overridable Function FindNearestItem(ByVal dir As SearchDirectionHint, ByVal pt As Point) As ListViewItem
        Dim SearchStepH As Integer = 1
        Dim SearchStepV As Integer = 1
        Dim TestItem As ListViewItem = Nothing
        If Me.Items.Count = 0 Then
            Return Nothing
        End If

        Select Case dir
            Case SearchDirectionHint.Left
                For x As Integer = pt.X To Me.ClientRectangle.Left Step -SearchStepH
                    TestItem = Me.GetItemAt(x, pt.Y)
                    If TestItem IsNot Nothing Then
                        Return TestItem
                    End If
                Next
            Case SearchDirectionHint.Right
                For x As Integer = pt.X To Me.ClientRectangle.Right Step SearchStepH
                    TestItem = Me.GetItemAt(x, pt.Y)
                    If TestItem IsNot Nothing Then
                        Return TestItem
                    End If
                Next
            Case SearchDirectionHint.Up
                For y As Integer = pt.Y To Me.ClientRectangle.Top Step -SearchStepV
                    TestItem = Me.GetItemAt(pt.X, y)
                    If TestItem IsNot Nothing Then
                        Return TestItem
                    End If
                Next
            Case SearchDirectionHint.Down
                For y As Integer = pt.Y To Me.ClientRectangle.Bottom Step SearchStepV
                    TestItem = Me.GetItemAt(pt.X, y)
                    If TestItem IsNot Nothing Then
                        Return TestItem
                    End If
                Next
        End Select
        Return TestItem
    End Function
    ''' <summary>
    ''' Draws the vertical insertion mark between the items left and right of pt and records in
    ''' _Position the stored position a drop there would take. The previous mark is painted over in
    ''' the background colour first. Static variables keep its ends between calls, and InPaint stops
    ''' a nested call.
    ''' </summary>
    Protected Sub PaintBetween(ByVal pt As Point, ByVal pevent As PaintEventArgs)
        Static OldX_Pos1 As Single
        Static OldY_Pos1 As Single
        Static OldX_Pos2 As Single
        Static InPaint As Boolean
        Static OldY_Pos2 As Single
        Static OldListviewItem1Between As ListViewItem
        Static OldListviewItem2Between As ListViewItem
        Dim X_Pos1 As Single
        Dim Y_Pos1 As Single
        Dim X_Pos2 As Single
        Dim Y_Pos2 As Single
        If InPaint Then Exit Sub
        InPaint = True
        Dim item1 As ListViewItem = FindNearestItem(SearchDirectionHint.Left, pt)
        Dim item2 As ListViewItem = FindNearestItem(SearchDirectionHint.Right, pt)

        'Black-
        Dim pen1 As Pen = New Pen(Color.Black, 3)
        'White
        'Backcolorpen
        Dim pen2 As Pen = New Pen(Me.BackColor, 3)

        'old Line
        If OldX_Pos1 > 0 OrElse OldX_Pos2 > 0 OrElse OldY_Pos1 > 0 OrElse OldY_Pos2 > 0 Then pevent.Graphics.DrawLine(pen2, OldX_Pos1, OldY_Pos1, OldX_Pos2, OldY_Pos2)
        'New
        If Not item2 Is Nothing AndAlso Not item1 Is Nothing Then
            ' Between two items the mark sits midway between the left item's right edge and the
            ' right item's left edge: left 10, width 100 and a right item at 130 give x = (110 +
            ' 130) / 2 = 120. The position is the right item's.
            X_Pos1 = (item1.Bounds.Left + item1.Bounds.Width + item2.Bounds.Left) / 2
            Y_Pos1 = item1.Bounds.Top
            X_Pos2 = X_Pos1
            Y_Pos2 = item1.Bounds.Top + item1.Bounds.Height
            pevent.Graphics.DrawLine(pen1, X_Pos1, Y_Pos1, X_Pos2, Y_Pos2)
            _Position = CType(item2, DataLVItem).CatOPicsRow.Position
        ElseIf Not item1 Is Nothing Then
            ' With only a left item the mark is 5 pixels inside its right edge; the position is
            ' that of the next item by index, or the left item's own when it is last.
            X_Pos1 = item1.Bounds.Left + item1.Bounds.Width - 5
            Y_Pos1 = item1.Bounds.Top
            X_Pos2 = X_Pos1
            Y_Pos2 = item1.Bounds.Top + item1.Bounds.Height
            pevent.Graphics.DrawLine(pen1, X_Pos1, Y_Pos1, X_Pos2, Y_Pos2)
            If item1.Index < Items.Count - 1 Then
                _Position = CType(Items.Item(item1.Index + 1), DataLVItem).CatOPicsRow.Position
            Else
                _Position = CType(item1, DataLVItem).CatOPicsRow.Position
            End If
        ElseIf Not item2 Is Nothing Then
            ' With only a right item the mark is 10 pixels inside its left edge and takes that
            ' item's position.
            X_Pos1 = item2.Bounds.Left + 10
            Y_Pos1 = item2.Bounds.Top
            X_Pos2 = X_Pos1
            Y_Pos2 = item2.Bounds.Top + item2.Bounds.Height
            pevent.Graphics.DrawLine(pen1, X_Pos1, Y_Pos1, X_Pos2, Y_Pos2)
            _Position = CType(item2, DataLVItem).CatOPicsRow.Position
        Else
            ' With no neighbour no mark is drawn. The saved ends become 0, so the next call skips
            ' erasing.
            _Position = 0
        End If
        OldX_Pos1 = X_Pos1
        OldY_Pos1 = Y_Pos1
        OldX_Pos2 = X_Pos2
        OldY_Pos2 = Y_Pos2

        OldListviewItem1Between = item1
        OldListviewItem2Between = item2
        pen1.Dispose()
        pen2.Dispose()
        InPaint = False
    End Sub


    ''' <summary>
    ''' On focus the edit menu and the previously selected menu go to InitCMenu, and then this
    ''' list's current context menu becomes the selected one; the call must come first because it
    ''' reads the old SelectedContextMenu.
    ''' </summary>
    Private Sub clsPictureDataListview_Enter(sender As Object, e As EventArgs) Handles MyBase.Enter
        If Not _EditMenu Is Nothing Then
            If Not LibBrabeTro.ClsGlobal.SelectedContextMenu Is Nothing Then LibBrabeTro.ClsGlobal.InitCMenu(_EditMenu.DropDownItems, LibBrabeTro.ClsGlobal.SelectedContextMenu.Items)
            LibBrabeTro.ClsGlobal.SelectedContextMenu = ContextMenuStrip
        End If
    End Sub

    ''' <summary>
    ''' Delete acts only in category view, where the data context menu is active.
    ''' </summary>
    Private Sub clsPictureDataListview_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If Not ContextMenuStrip Is CMnuPPDataListview Then Exit Sub

        If e.KeyCode = Keys.Delete Then cMnuDelete_Click(sender, e)
    End Sub



    ''' <summary>
    ''' Copies or cuts the selected DataLVItems: their paths go to the clipboard as a file drop list
    ''' and the items themselves go to _colCopy. blnCut marks a cut both on the collection and on
    ''' the list. The copy and cut path lists exclude each other, so paste can recognise a cut from
    ''' this list by comparing the clipboard with cutFileList.
    ''' </summary>
    Private Sub CMnuCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMnuCopy.Click, CMnuCut.Click
        LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.CmnuCopy_Click Start"
        Dim colDataLVItem As clsColDataLVItems = New clsColDataLVItems
        'Cab neuer Pfad richtig
        'File muss für punkte in der Erweiterung im Namen angepasst werden
        'Fnamec5453452aatj.jpg
        Dim colFiles As New System.Collections.Specialized.StringCollection
        'verhindert die rückabwicklung beim Einzelnen einfügen, sowie anpassung des clipboardtexts
        colDataLVItem.blnCut = sender Is CMnuCut
        If VirtualMode Then
            For Each LVItem As ListViewItem In ColSelected
                If TypeOf LVItem Is DataLVItem Then
                    colDataLVItem.Add(CType(LVItem, DataLVItem))
                    colFiles.Add(LVItem.Name)
                End If
            Next
            ' The status counts every selected item, not only the DataLVItems copied.
            LibBrabeTro.ClsGlobal.gStatus = ColSelected.Count & " Items copied"
        Else
            For Each LVItem As ListViewItem In SelectedItems

                If TypeOf LVItem Is DataLVItem Then
                    colDataLVItem.Add(CType(LVItem, DataLVItem))
                    colFiles.Add(LVItem.Name)
                End If
            Next
            LibBrabeTro.ClsGlobal.gStatus = SelectedItems.Count & " Items copied"
        End If
        'Damit daten hierher und in formmain an unterschiedlichen stellen kopiert werden
        If colDataLVItem.Count > 0 Then

            ' The clipboard carries the file list; the items stay in _colCopy, which Paste takes
            ' when the clipboard yields none (Mono serializes clipboard data even within the
            ' program, and the items with their rows can't be serialized).
            Clipboard.SetFileDropList(colFiles)
            '***************
            'danach differenzierung zwischen paste und paste special?
            _colCopy = colDataLVItem
            If colDataLVItem.blnCut Then
                If Not copyFileList Is Nothing Then copyFileList.Clear()
                cutFileList = colFiles
                blnCut = True
            Else
                If Not cutFileList Is Nothing Then cutFileList.Clear()
                copyFileList = colFiles
                blnCut = False
            End If

        End If

    End Sub
    ''' <summary>
    ''' Paste takes one of two paths. Without a file drop on the clipboard, or after a cut in this
    ''' list, a copied collection of DataLVItems is linked into this category. With a file drop, files and folders are inserted
    ''' into the parent category. Each path uses one transaction.
    ''' </summary>
    Friend Sub CMnuPaste_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMnuPaste.Click

        '********************************************************************************************************************************************************************************
        'Paste From Collection ************************************************************************************************************************************************************
        '********************************************************************************************************************************************************************************
        Dim CloseDB As Boolean
        ' Position carries the slideshow position across the loop, so successive pasted items
        ' number upward.
        Dim Position As Int64
        Dim drInsertCategories As dsPP.CategoriesOfPicturesRow
        Dim colData As clsColDataLVItems
        Dim ds As dsPP = Nothing
        Dim Dtrans As System.Data.SQLite.SQLiteTransaction = Nothing
        drInsertCategories = Nothing
        ' A collection on the clipboard is used when it can be read; otherwise _colCopy from the
        ' last copy or cut in this list is taken.
        If System.Windows.Forms.Clipboard.GetDataObject.GetDataPresent(GetType(clsColDataLVItems)) Then
            colData = CType(System.Windows.Forms.Clipboard.GetDataObject.GetData(GetType(clsColDataLVItems)), clsColDataLVItems)
            If colData Is Nothing Then LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.CMnuPaste_Click Clipboard empty!" : colData = _colCopy
        Else
            LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.CMnuPaste_Click Clipboard does not contain data Object!" : colData = _colCopy
        End If
        ' A cut from this list, whose files are on the clipboard, takes the collection way too: it
        ' takes the pictures out of their old category, where the file way would only link them here.
        If Not System.Windows.Forms.Clipboard.GetDataObject.GetDataPresent(DataFormats.FileDrop, True) OrElse (colData IsNot Nothing AndAlso colData.blnCut AndAlso LibBrabeTro.ClsGlobal.StringCollectionEquals(System.Windows.Forms.Clipboard.GetFileDropList, cutFileList)) Then
            If Not colData Is Nothing Then
                Try
                    For Each DLVItem As DataLVItem In colData
                        ' Only items not yet linked to this category are pasted. The first item
                        ' already linked to it shows a message and stops the loop, and the items
                        ' before it are still committed.
                        If DLVItem.CatOPicsRow Is Nothing OrElse DLVItem.CatOPicsRow.CategoriesRow IsNot Category Then
                            'Bisher kein Item geaddet (für die ganze Level Kategorie!
                            If ds Is Nothing Then
                                ds = DLVItem.PictureRow.Table.DataSet
                                ' The dataset, connection and transaction are set up once, by the
                                ' first item that needs them.
                                If ds.ConPP.State = ConnectionState.Closed Then ds.ConPP.Open() : CloseDB = True
                                Dtrans = ds.ConPP.BeginTransaction
                            End If
                            ' Outside slideshows links get position 0. In a slideshow the first
                            ' link takes the category's next free position and each later one the
                            ' next number, so a next position of 7 gives 7, 8, 9.
                            If _ParentCategory IsNot Nothing AndAlso Not _ParentCategory.IsSlideShow Then
                                Position = 0
                            Else
                                If Position = 0 Then Position = ds.getNextPositionOfCat(_Category.ID, Dtrans) Else Position += 1
                            End If
                            ' Detached rows are reloaded by ID before linking, as in
                            ' RestoreDLVItem.
                            If DLVItem.PictureRow.RowState = DataRowState.Detached Then
                                DLVItem.PictureRow = ds.FilldsPPTBYPictureID(DLVItem.PictureID, False, Nothing)
                                If DLVItem.CatOPicsRow Is Nothing OrElse DLVItem.CatOPicsRow.RowState = DataRowState.Detached Then
                                    DLVItem.CatOPicsRow = ds.CategoriesOfPictures.FindByID(DLVItem.CatOPicsID)
                                End If
                            End If
                            ' AddPicture returns the new link row, which the inserted list item
                            ' carries.
                            drInsertCategories = ds.AddPicture(DLVItem.PictureRow, Category, Position, Dtrans)
                            InsertLVItem(DLVItem.PictureRow, drInsertCategories, _ParentCategory)
                            ' On a cut the old link is deleted in the same transaction, so the
                            ' picture moves instead of appearing in both categories.
                            If colData.blnCut Then
                                ds.DeleteCatOPics(DLVItem.CatOPicsRow, Dtrans)
                            End If

                        Else
                            '*********************************************************************************************
                            MsgBox(LibBrabeTro.ClsGlobal.GetLang("CantPasteDLVItemInSAMECategory", "Die Daten können nicht nochmals in dieselbe Kategorie eingefügt werden!", Me))
                            Exit For
                        End If
                    Next
                    OnScrollFinished()
                    If Not Dtrans Is Nothing Then Dtrans.Commit()
                Catch ex As Exception
                    If Not Dtrans Is Nothing Then Dtrans.Rollback()
                    LibBrabeTro.clsErrorHandling.HandleError(ex, ClassName & ".CMnuPaste_Click")
                Finally
                    If Not Dtrans Is Nothing Then
                        Dtrans.Dispose()
                        Dtrans = Nothing
                    End If
                    If CloseDB Then ds.ConPP.Close()
                End Try
            End If
        Else
            '*******************************************************************************************************************************************************************************
            'PASTE Folder(MS clipboard) ***********************************************************************************************************************************************
            '*******************************************************************************************************************************************************************************
            If System.Windows.Forms.Clipboard.GetDataObject.GetDataPresent(DataFormats.FileDrop, True) Then
                Dim fileDropList As System.Collections.Specialized.StringCollection = System.Windows.Forms.Clipboard.GetFileDropList()

                Dim differentObjects As Boolean
                'Workaround to dismiss the colFileList.necessity
                Dim blnCut As Boolean = ((Me.blnCut AndAlso LibBrabeTro.ClsGlobal.StringCollectionEquals(fileDropList, cutFileList)))
                If fileDropList.Count > 0 Then
                    '*******************************
                    'InsertPerformance fix for file- or folder drops to slideshow
                    'instead of add pic for every thumb -> just add normal folderitems, and lvitems (see vollzugriffsklammer below End if, Position count)
                    '******************************
                    Me.path = path
                    ' On the file-drop path the parent category's dataset is used, with updates
                    ' held back by blnDontUpdate until UpdateAll writes them under the transaction
                    ' at the end.
                    If ds Is Nothing Then ds = _ParentCategory.Table.DataSet
                    ds.blnDontUpdate = True

                    If ds.ConPP.State = ConnectionState.Closed Then ds.ConPP.Open() : CloseDB = True
                    Try
                        Dtrans = ds.ConPP.BeginTransaction
                        ' Folders go through InsertFolder; a failure is reported for that folder
                        ' and the loop continues.
                        For Each Item As String In fileDropList
                            '***************************
                            'Drop to outside Folder
                            '***************************
                            Dim InsertPosition As Int64

                            If LibBrabeTro.ClsGlobal.DirectoryExists(Item) Then
                                Try
                                    _DataTreeview.InsertFolder(Item, _ParentCategory, True, True, True, False, "", "", LibBrabeTro.clsGrafics.ThumbsFast, Dtrans)
                                    LibBrabeTro.ClsGlobal.DoEvents(0)
                                Catch ex As Exception
                                    LibBrabeTro.clsErrorHandling.HandleError(ex, "")
                                End Try

                            Else
                                ' A listed DataLVItem is linked to the parent category unless it
                                ' is already linked there; on a cut from this list it is first
                                ' removed through DataItems, which deletes its old link row.
                                Dim LVItem As ListViewItem = Items(Item)
                                Dim dLVItem As DataLVItem = TryCast(LVItem, DataLVItem)

                                If Not dLVItem Is Nothing AndAlso dLVItem.PictureRow IsNot Nothing Then
                                    Dim drPicture As dsPP.PicturesRow = dLVItem.PictureRow
                                    ' A file that is already listed under this same category is
                                    ' left as it is. A file listed from another category is linked
                                    ' here, and on a cut it is also taken out of DataItems. On
                                    ' this path the slideshow decision follows _ParentCategory,
                                    ' the category being pasted into.
                                    If dLVItem.CatOPicsRow Is Nothing OrElse _ParentCategory.CategoriesRowByParentCatCat_Cat IsNot dLVItem.CatOPicsRow.CategoriesRow Then
                                        'Move
                                        If blnCut AndAlso Not dLVItem.CatOPicsRow Is Nothing Then [DataItems].Remove(dLVItem)

                                        'funktioniert für Slideshow und Unslideshow
                                        If Not _ParentCategory.IsSlideShow Then
                                            InsertPosition = 0
                                        Else
                                            ' Slideshow positions count up from the category's
                                            ' next free position across all files of the drop.
                                            If Position = 0 Then Position = ds.getNextPositionOfCat(_ParentCategory.CategoriesRowByParentCatCat_Cat.ID, Dtrans) Else Position += 1
                                            InsertPosition = Position
                                        End If

                                        ds.AddPicture(drPicture, _ParentCategory.CategoriesRowByParentCatCat_Cat, InsertPosition, Dtrans)
                                    End If

                                Else
                                    ' A file not shown as a DataLVItem is inserted or updated into
                                    ' the parent category, with the plain list item passed along
                                    ' when there is one. It is then shown as a DataLVItem if this
                                    ' list shows that same category.
                                    If _ParentCategory IsNot Nothing Then
                                        If Not _ParentCategory.IsSlideShow Then
                                            InsertPosition = 0
                                        Else
                                            If Position = 0 Then Position = ds.getNextPositionOfCat(_ParentCategory.CategoriesRowByParentCatCat_Cat.ID, Dtrans) Else Position += 1
                                            InsertPosition = Position
                                        End If
                                        Dim pRow As dsPP.PicturesRow
                                        If LVItem Is Nothing Then
                                            pRow = _DataTreeview.clsInsertOrUpdateItem.InsertOrUpdateItem(_ParentCategory, Item, True, False, False, True, LibBrabeTro.clsGrafics.ThumbsFast, False, False, False, "", "", "", Nothing, drInsertCategories, InsertPosition, Nothing, Dtrans)
                                        Else
                                            pRow = _DataTreeview.clsInsertOrUpdateItem.InsertOrUpdateItem(_ParentCategory, Item, True, False, False, True, LibBrabeTro.clsGrafics.ThumbsFast, False, False, False, "", "", "", LVItem, drInsertCategories, InsertPosition, Nothing, Dtrans)
                                        End If
                                        If Category Is _ParentCategory.CategoriesRowByParentCatCat_Cat Then
                                            'ITEM nicht updaten zeichnen
                                            InsertDataLVItem(pRow, drInsertCategories, _ParentCategory)
                                        End If

                                    End If
                                End If
                            End If

                            differentObjects = True
                        Next
                        ' Updates are enabled again, written under the transaction, committed and
                        ' accepted; a failure rolls the transaction back and rejects the dataset's
                        ' pending changes.
                        ds.blnDontUpdate = False
                        ds.UpdateAll(Dtrans)
                        Dtrans.Commit()
                        ds.AcceptChanges()

                        'What if slideshow? Is Slideshow -> insertDataLVItem
                        OnScrollFinished()
                    Catch ex As Exception
                        differentObjects = False
                        Dtrans.Rollback()
                        ds.RejectChanges()
                        LibBrabeTro.clsErrorHandling.HandleError(ex, ClassName & ".CMnuPaste_Click")
                    Finally
                        If Not Dtrans Is Nothing Then
                            Dtrans.Dispose()
                            Dtrans = Nothing
                        End If
                        If CloseDB Then ds.ConPP.Close()
                        ds.blnDontUpdate = False
                    End Try
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Edits one picture in frmPictureProps or several at once in frmBulkUpdate, and both paths
    ''' write through the tree view's helpers.
    ''' </summary>
    Private Sub cmnuProperties_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmnuProperties.Click
        LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.cmnuProperties_Click Start"
        Dim numItems As Integer
        ' AndAlso binds tighter than OrElse, so the single edit applies when, in virtual mode,
        ' fewer than two items are selected, or when fewer than two are checked and fewer than two
        ' selected; anything else goes to the bulk dialog.
        If VirtualMode AndAlso ColSelected.Count < 2 OrElse ColChecked.Count < 2 AndAlso SelectedItems.Count < 2 Then
            If Not SelLVItem Is Nothing AndAlso TypeOf SelLVItem Is DataLVItem Then
                Dim dLVItem As DataLVItem = CType(SelLVItem, DataLVItem)
                ' The dialog opens only for rows without pending changes.
                If Not dLVItem.CatOPicsRow Is Nothing AndAlso Not dLVItem.PictureRow Is Nothing AndAlso dLVItem.CatOPicsRow.RowState = DataRowState.Unchanged AndAlso dLVItem.PictureRow.RowState = DataRowState.Unchanged Then
                    Using frm As New frmPictureProps
                        ' A null position counts as 0 on both sides of the comparison; a changed
                        ' position re-sorts the list so a slideshow shows the new order.
                        Dim lngPrevLI As Long = If(dLVItem.CatOPicsRow.IsPositionNull, Nothing, dLVItem.CatOPicsRow.Position)
                        frm.Edit(dLVItem.PictureRow, dLVItem.CatOPicsRow)
                        dLVItem.UpdateFromPictureRow()
                        If Not lngPrevLI = If(dLVItem.CatOPicsRow.IsPositionNull, Nothing, dLVItem.CatOPicsRow.Position) Then Sort(LastSortColumn, True)
                    End Using
                End If
            End If
        Else
            ' The count in the title comes from ColSelected in virtual mode, else from the checked
            ' items, else from the selected ones.
            If VirtualMode Then
                numItems = ColSelected.Count
            ElseIf ColChecked.Count > 0 Then
                numItems = ColChecked.Count
            Else
                numItems = SelectedItems.Count
            End If
            Using d As New frmBulkUpdate()
                With d
                    .Text = LibBrabeTro.ClsGlobal.GetLang("BulkUpdate", "Bulk Update für", Me) & " " & numItems & " " & LibBrabeTro.ClsGlobal.GetLang("items", "Einträge", Me)
                    .txtComment.Text = ""
                    .txtDescription.Text = ""
                    .txtStdName.Text = ""
                    .optKeepComment.Checked = True
                    .optKeepDescription.Checked = True
                    .optKeepPictureName.Checked = True
                    .optKeepThumbs.Checked = True
                    .chkUpdateExif.Checked = False
                End With
                If d.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                    With d
                        Dim comment As String = .txtComment.Text
                        Dim description As String = .txtDescription.Text
                        ' The EXIF choices blank the text, and the keep choices, applied after
                        ' them, replace it with a null character followed by **KEEP**.
                        If .optTakeExifComment.Checked Then comment = ""
                        If .optTakeExifDescription.Checked Then description = ""
                        If .optKeepDescription.Checked Then description = vbNullChar & "**KEEP**"
                        If .optKeepComment.Checked Then comment = vbNullChar & "**KEEP**"
                        Dim KeepName As Boolean = .optKeepPictureName.Checked
                        Dim ThumbsFast As Boolean = .rbtnFast.Checked
                        Dim ThumbsKeep As Boolean = .optKeepThumbs.Checked
                        Dim UpdateExif As Boolean = .chkUpdateExif.Checked
                        Dim name As String = .txtStdName.Text
                        If .optKeepPictureName.Checked Then name = vbNullChar & "**KEEP**"
                        ' Deriving the name from the file blanks it, and this wins over keep
                        ' because it is applied last.
                        If .optCreatePicNameFromFile.Checked Then name = ""

                        Dim bldbConOpend As Boolean
                        If _DataTreeview.DBPP.ConPP.State = ConnectionState.Closed Then _DataTreeview.DBPP.ConPP.Open() : bldbConOpend = True
                        ' All updates of the bulk run in one transaction; the connection is closed
                        ' afterwards only if it was opened here.
                        Using dtrans As System.Data.SQLite.SQLiteTransaction = _DataTreeview.DBPP.ConPP.BeginTransaction()
                            Try

                                If Not VirtualMode Then
                                    ' In list mode checked items take precedence over the
                                    ' selection; virtual mode uses ColSelected.
                                    If ColChecked.Count > 0 Then
                                        For Each ColItem As LibBrabeTro.clsCol.CheckedItem In ColChecked

                                            _DataTreeview.clsInsertOrUpdateItem.InsertOrUpdateItem(Nothing, ColItem.FileName, True, True, True, KeepName, ThumbsFast, ThumbsKeep, UpdateExif, False, comment, description, name, ColItem.lvItem, Nothing, 0, Nothing, dtrans)
                                        Next
                                    ElseIf SelectedItems.Count > 0 Then
                                        For Each LVItem As DataLVItem In SelectedItems
                                            _DataTreeview.clsInsertOrUpdateItem.InsertOrUpdateItem(Nothing, LVItem.Name, True, True, True, KeepName, ThumbsFast, ThumbsKeep, UpdateExif, False, comment, description, name, LVItem, Nothing, 0, Nothing, dtrans)
                                        Next
                                    End If
                                Else
                                    For Each LVItem As ListViewItem In ColSelected
                                        _DataTreeview.clsInsertOrUpdateItem.InsertOrUpdateItem(Nothing, LVItem.Name, True, True, True, KeepName, ThumbsFast, ThumbsKeep, UpdateExif, False, comment, description, name, LVItem, Nothing, 0, Nothing, dtrans)
                                    Next
                                End If
                                dtrans.Commit()
                                OnScrollFinished()
                            Catch ex As Exception
                                dtrans.Rollback()
                                LibBrabeTro.clsErrorHandling.HandleError(ex, ClassName & ".cmnuProperties_Click")
                            Finally
                                If bldbConOpend Then _DataTreeview.DBPP.ConPP.Close()
                            End Try
                        End Using

                    End With
                End If
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Stores which insert choice was clicked in _cmnuInsertRes; any other sender stores undefined.
    ''' </summary>
    Private Sub cmnuInsert_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmnuInsertAfter.Click, cmnuInsertBefore.Click, cmnuInsertCancel.Click
        If sender Is cmnuInsertAfter Then
            _cmnuInsertRes = EnumcMnuInsert.after
        ElseIf sender Is cmnuInsertBefore Then
            _cmnuInsertRes = EnumcMnuInsert.before
        ElseIf sender Is cmnuInsertCancel Then
            _cmnuInsertRes = EnumcMnuInsert.cancel
        Else
            _cmnuInsertRes = EnumcMnuInsert.undefined
        End If

    End Sub
    ''' <summary>
    ''' Before the menu shows, the edit menu is synced with the previously selected menu, and paste
    ''' and the item commands are enabled to match the clipboard and the selection.
    ''' </summary>
    Private Sub CMnuPPDataListview_Opening(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMnuPPDataListview.Opening

        LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.CmnuPPDataListview_Opening Start"
        If Not _EditMenu Is Nothing Then
            If Not LibBrabeTro.ClsGlobal.SelectedContextMenu Is Nothing Then
                LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.CmnuPPDataListview_Opening InitCMenu"
                LibBrabeTro.ClsGlobal.InitCMenu(_EditMenu.DropDownItems, LibBrabeTro.ClsGlobal.SelectedContextMenu.Items)
            End If
            LibBrabeTro.ClsGlobal.SelectedContextMenu = CMnuPPDataListview
        End If

        LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.CmnuPPDataListview_Opening EnableMenus Paste"
        '*******************
        'isThumbinClipboard
        '*******************
        Try
            ' Paste is enabled for a collection or a file drop on the clipboard; if reading the
            ' clipboard throws, the error is logged and paste is disabled.
            If System.Windows.Forms.Clipboard.GetDataObject IsNot Nothing AndAlso _
                    (System.Windows.Forms.Clipboard.GetDataObject.GetDataPresent(GetType(clsColDataLVItems)) OrElse _
                    System.Windows.Forms.Clipboard.GetDataObject.GetDataPresent(DataFormats.FileDrop, True)) Then
                CMnuPaste.Enabled = True
            Else
                CMnuPaste.Enabled = False
            End If

        Catch ex As Exception
            Try
                LibBrabeTro.ClsGlobal.gLog.WriteException(ex)
            Catch
            End Try
            CMnuPaste.Enabled = False
        End Try

        LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.CmnuPPDataListview_Opening EnableMenus Other"
        ' The item commands need a selected DataLVItem; for a plain file item or no selection all
        ' six are disabled.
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
    ''' <summary>
    ''' Saves each selected DataLVItem again through UpdateDataLVItem, rereading EXIF while
    ''' cmnuUpdateExif is checked, then draws the visible items without forcing a refresh.
    ''' </summary>
    Private Sub cmnuUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmnuUpdate.Click
        LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.cmnuUpdateClick Start"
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

        OnScrollFinished(False)
    End Sub

    '****************************************
    ' Helper Classes
    '****************************************

    Public Class CategoryLoadingEventArgs
        Inherits System.EventArgs
        ''' <summary>
        ''' Category row whose pictures are about to load.
        ''' </summary>
        Public Cat As dsPP.CategoriesRow
        Sub New(ByVal Category As dsPP.CategoriesRow)
            Cat = Category
        End Sub
    End Class
    ''' <summary>
    ''' List item that carries the picture row, its category link row and the parent category row,
    ''' plus their IDs. The IDs stay when a row becomes detached, so RestoreDLVItem and paste can
    ''' reload the rows by PictureID and CatOPicsID.
    ''' </summary>
    Public Class DataLVItem
        Inherits System.Windows.Forms.ListViewItem


        Private _PictureRow As dsPP.PicturesRow = Nothing
        Private _CatOPicsRow As dsPP.CategoriesOfPicturesRow = Nothing
        Private _ParentCategoriesRow As dsPP.ParentCategoriesRow = Nothing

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

        Public ReadOnly Property ParentCatID() As Long
            Get
                Return _PCatID
            End Get
        End Property

        Public Property PictureRow() As dsPP.PicturesRow
            Get
                Return _PictureRow
            End Get
            Set(ByVal Value As dsPP.PicturesRow)
                ' Setting the row also records its ID.
                _PictureRow = Value : _PictureID = Value.ID
            End Set
        End Property

        Public Property CatOPicsRow() As dsPP.CategoriesOfPicturesRow
            Get
                Return _CatOPicsRow
            End Get
            Set(ByVal Value As dsPP.CategoriesOfPicturesRow)
                _CatOPicsRow = Value
                If Not Value Is Nothing Then
                    _CatOPicsID = Value.ID
                Else
                    ' A null link row is stored with ID -1.
                    _CatOPicsID = -1
                End If
            End Set
        End Property

        Public Property ParentCategoriesRow() As dsPP.ParentCategoriesRow
            Get
                Return _ParentCategoriesRow
            End Get
            Set(ByVal Value As dsPP.ParentCategoriesRow)
                _ParentCategoriesRow = Value
                _PCatID = Value.ID
            End Set
        End Property
        Public Overrides Function Clone() As Object
            Return CType(MyBase.Clone(), DataLVItem)
        End Function

        ''' <summary>
        ''' Deletes the picture and its link through DeletePicture under the given transaction, then
        ''' removes the item from its list.
        ''' </summary>
        Public Overloads Sub Remove(ByVal DTrans As System.Data.SQLite.SQLiteTransaction)
            Dim ds = CType(CatOPicsRow.Table.DataSet, dsPP)
            ds.DeletePicture(_PictureRow, _CatOPicsRow, DTrans, True)
            MyBase.Remove()
        End Sub
        ''' <summary>
        ''' Same deletion without a transaction.
        ''' </summary>
        Public Overrides Sub Remove()
            Dim ds = CType(CatOPicsRow.Table.DataSet, dsPP)
            ds.DeletePicture(_PictureRow, _CatOPicsRow, Nothing, True)
            MyBase.Remove()
        End Sub
        Public Delegate Sub UpdateFromPictureRowCallBack()
        ''' <summary>
        ''' Refreshes the name and the columns built by AddLVSubItems from the picture row, on the
        ''' UI thread through Invoke when needed. Column 1 holds the size, 2 the last change, 3 the
        ''' creation date and 5 the resolution; the list's date range widens as in AddLVSubItems.
        ''' </summary>
        Public Sub UpdateFromPictureRow()
            LibBrabeTro.ClsGlobal.gStatus = "clsPictureDataListview.UpdateFromPictureRow Start"
            If ListView.InvokeRequired Then
                Dim d As New UpdateFromPictureRowCallBack(AddressOf UpdateFromPictureRow)
                ListView.Invoke(d)
            Else
                ' An item with fewer than five sub-items keeps its text unchanged as well.
                If SubItems.Count < 5 Then Exit Sub
                Text = PictureRow.Name
                Dim bytes As Int64 = If(PictureRow.IsSizeNull, 0, PictureRow.Size)
                If bytes >= 0 Then
                    With SubItems.Item(1)
                        ' The size text follows the same KB and MB rule as AddLVSubItems.
                        .Text = If(bytes <= 1024 * 1024, (bytes / 1024).ToString("#,###.0\K\B"), (bytes / (1024 * 1024)).ToString("#,###.0\M\B"))
                        .Tag = bytes
                    End With
                End If
                With SubItems.Item(2)
                    .Text = PictureRow.DateLastChange
                    .Tag = PictureRow.DateLastChange
                    If CType(ListView, clsPictureDataListview).MinCreateDate = Nothing OrElse PictureRow.DateLastChange < CType(ListView, clsPictureDataListview).MinCreateDate Then CType(ListView, clsPictureDataListview).MinCreateDate = PictureRow.DateLastChange
                    If CType(ListView, clsPictureDataListview).MaxCreateDate = Nothing OrElse PictureRow.DateLastChange > CType(ListView, clsPictureDataListview).MaxCreateDate Then CType(ListView, clsPictureDataListview).MaxCreateDate = PictureRow.DateLastChange

                End With

                With SubItems.Item(3)
                    .Text = PictureRow.DateCreated.ToString()
                    .Tag = PictureRow.DateCreated
                End With
                Dim w As Int64 = If(PictureRow.IsWidthNull, 0, PictureRow.Width), h As Int64 = If(PictureRow.IsHeightNull, 0, PictureRow.Height)
                SubItems.Item(5).Text = CStr(CInt(w)) & "X" & CStr(CInt(h))
                SubItems.Item(5).Tag = New Size(w, h)
            End If
        End Sub


#Region " ListViewItem Overloads "

        Public Sub New()   'prevents complier doing default constructor
        End Sub
        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub
        Public Sub New(ByVal text As String)
            MyBase.New(text)
        End Sub
        Public Sub New(ByVal text As String, ByVal ImageIndex As Integer)
            MyBase.New(text, ImageIndex)
        End Sub
        Public Sub New(ByVal Items As String())
            MyBase.New(Items)
        End Sub
        Public Sub New(ByVal Items As String(), ByVal ImageIndex As Integer)
            MyBase.New(Items, ImageIndex)
        End Sub
        Public Sub New(ByVal items As String(), ByVal ImageIndex As Integer, ByVal ForeColor As Color, ByVal BackColor As Color, ByVal Font As Font)
            MyBase.New(items, ImageIndex, ForeColor, BackColor, Font)
        End Sub
        Public Sub New(ByVal SubItems As ListViewSubItem(), ByVal ImageIndex As Integer)
            MyBase.New(SubItems, ImageIndex)
        End Sub
        Public Sub New(ByVal Group As System.Windows.Forms.ListViewGroup)
            MyBase.New(Group)
        End Sub
        Public Sub New(ByVal Text As String, ByVal Group As System.Windows.Forms.ListViewGroup)
            MyBase.New(Text, Group)
        End Sub

        Public Sub New(ByVal text As String, ByVal ImageIndex As Integer, ByVal group As System.Windows.Forms.ListViewGroup)
            MyBase.New(text, ImageIndex, group)

        End Sub
        Public Sub New(ByVal Items As String(), ByVal group As ListViewGroup)
            MyBase.New(Items, group)
        End Sub

        Public Sub New(ByVal Items As String(), ByVal ImageIndex As Integer, ByVal group As ListViewGroup)
            MyBase.New(Items, ImageIndex, group)
        End Sub
        Public Sub New(ByVal items As String(), ByVal ImageIndex As Integer, ByVal foreColor As Color, ByVal BackColor As Color, ByVal Font As Font, ByVal group As ListViewGroup)
            MyBase.New(items, ImageIndex, foreColor, BackColor, Font, group)
        End Sub

        Public Sub New(ByVal SubItems As ListViewSubItem(), ByVal ImageIndex As Integer, ByVal Group As System.Windows.Forms.ListViewGroup)
            MyBase.New(SubItems, ImageIndex, Group)
        End Sub
        Public Sub New(ByVal text As String, ByVal ImageKey As String)
            MyBase.New(text, ImageKey)
        End Sub
        Public Sub New(ByVal Items As String(), ByVal ImageKey As String)
            MyBase.New(Items, ImageKey)
        End Sub
        Public Sub New(ByVal items As String(), ByVal ImageKey As String, ByVal ForeColor As Color, ByVal BackColor As Color, ByVal Font As Font)
            MyBase.New(items, ImageKey, ForeColor, BackColor, Font)
        End Sub
        Public Sub New(ByVal SubItems As ListViewSubItem(), ByVal ImageKey As String)
            MyBase.New(SubItems, ImageKey)
        End Sub
        Public Sub New(ByVal Text As String, ByVal ImageKey As String, ByVal group As System.Windows.Forms.ListViewGroup)
            MyBase.New(Text, ImageKey, group)
        End Sub
        Public Sub New(ByVal Items As String(), ByVal ImageKey As String, ByVal Group As System.Windows.Forms.ListViewGroup)
            MyBase.New(Items, ImageKey, Group)
        End Sub
        Public Sub New(ByVal Items As String(), ByVal ImageKey As String, ByVal ForeColor As Color, ByVal BackColor As Color, ByVal Font As Font, ByVal Group As System.Windows.Forms.ListViewGroup)
            MyBase.New(Items, ImageKey, ForeColor, BackColor, Font, Group)
        End Sub
        Public Sub New(ByVal SubItems As ListViewSubItem(), ByVal ImageKey As String, ByVal group As System.Windows.Forms.ListViewGroup)
            MyBase.New(SubItems, ImageKey, group)
        End Sub
#End Region

#Region "ListView Item specific constructors "
        ''' <summary>
        ''' Constructs a new ListViewItem based on the given PictureRow and Parent CategoryOfPicturesRow
        ''' </summary>
        ''' <param name="PictureRow">The PictureRow to base the new Item on</param>
        ''' <param name="CatOPicsRow">The ParentCategoryOfPicturesRow to base the new Item on</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal PictureRow As dsPP.PicturesRow, ByVal CatOPicsRow As dsPP.CategoriesOfPicturesRow, ByVal ParentCategoriesRow As dsPP.ParentCategoriesRow)
            ' Stores the three rows together with their IDs, reading each row's ID, and shows the
            ' picture name as text when the row has one.
            MyBase.New()
            _PictureRow = PictureRow : _PictureID = PictureRow.ID
            _CatOPicsRow = CatOPicsRow : _CatOPicsID = CatOPicsRow.ID
            _ParentCategoriesRow = ParentCategoriesRow : _PCatID = ParentCategoriesRow.ID
            If Not PictureRow Is Nothing AndAlso Not PictureRow.IsNameNull Then Text = PictureRow.Name
        End Sub

#End Region


    End Class
    ''' <summary>
    ''' Item collection over this list that creates DataLVItems for text added through it and
    ''' deletes an item's category link when the item is removed. Enumeration is taken from the
    ''' owner's Items.
    ''' </summary>
    Public Class DataLVItemCol
        Inherits System.Windows.Forms.ListView.ListViewItemCollection
        Private _owner As clsPictureDataListview
        Public Sub New(ByVal owner As System.Windows.Forms.ListView)
            MyBase.New(owner)
            _owner = CType(owner, clsPictureDataListview)
        End Sub
        ''' <summary>
        ''' Enumerates the owner's items. Under Mono a collection made with New(owner) keeps a list of
        ''' its own, so For Each over DataItems would see none of the items shown.
        ''' </summary>
        Public Shadows Function GetEnumerator() As IEnumerator
            Return _owner.Items.GetEnumerator()
        End Function
        ''' <summary>
        ''' Each Add override wraps the text in a DataLVItem, so the AddDataItem methods can cast
        ''' the result and attach the rows.
        ''' </summary>
        Public Overrides Function Add(ByVal text As String) As System.Windows.Forms.ListViewItem
            Dim dLVItem As System.Windows.Forms.ListViewItem = New DataLVItem(text)
            MyBase.Add(dLVItem)
            Return dLVItem
        End Function
        Public Overrides Function Add(ByVal key As System.String, ByVal text As System.String, ByVal imageIndex As System.Int32) As ListViewItem
            Dim dLVItem As System.Windows.Forms.ListViewItem = New DataLVItem(text, imageIndex)
            dLVItem.Name = key
            Return MyBase.Add(dLVItem)
        End Function
        Public Overrides Function Add(ByVal text As System.String, ByVal imageIndex As System.Int32) As ListViewItem
            Dim dLVItem As System.Windows.Forms.ListViewItem = New DataLVItem(text, imageIndex)
            Return MyBase.Add(dLVItem)
        End Function
        Public Overrides Function Add(ByVal text As System.String, ByVal imageKey As System.String) As ListViewItem
            Dim dLVItem As System.Windows.Forms.ListViewItem = New DataLVItem(text, imageKey)
            MyBase.Add(dLVItem)
            Return dLVItem
        End Function
        Public Overrides Function Add(ByVal key As System.String, ByVal text As System.String, ByVal imageKey As System.String) As ListViewItem
            Dim dLVItem As System.Windows.Forms.ListViewItem = New DataLVItem(text, imageKey)
            dLVItem.Name = key
            MyBase.Add(dLVItem)
            Return dLVItem
        End Function
        Public Overrides Function Insert(ByVal index As System.Int32, ByVal key As System.String, ByVal text As System.String, ByVal imageIndex As System.Int32) As ListViewItem
            'KOMPLETT überprüfen. Keine Übergabe von Imageindec an Methode insert möglich 
            Dim dLVItem As System.Windows.Forms.ListViewItem = New DataLVItem(text, imageIndex)
            dLVItem.Name = key
            MyBase.Insert(index, dLVItem)
            Return dLVItem
        End Function
        ''' <summary>
        ''' Deletes the link row of a DataLVItem under the given transaction, then removes the item;
        ''' other items are just removed.
        ''' </summary>
        Public Overloads Sub Remove(ByVal item As ListViewItem, ByRef DTrans As System.Data.SQLite.SQLiteTransaction)
            Dim XItem As DataLVItem = TryCast(item, DataLVItem)
            If XItem IsNot Nothing Then
                CType(XItem.CatOPicsRow.Table.DataSet, dsPP).DeleteCatOPics(XItem.CatOPicsRow, DTrans)
            End If
            MyBase.Remove(item)
        End Sub
        ''' <summary>
        ''' Same without a transaction; the cut path of CMnuPaste_Click reaches this through
        ''' DataItems.Remove.
        ''' </summary>
        Public Overrides Sub Remove(ByVal item As ListViewItem)
            Dim XItem As DataLVItem = TryCast(item, DataLVItem)
            If XItem IsNot Nothing Then
                CType(XItem.CatOPicsRow.Table.DataSet, dsPP).DeleteCatOPics(XItem.CatOPicsRow, Nothing)
            End If
            MyBase.Remove(item)

        End Sub
#Region "ListView Item specific methods "
        ''' <summary>
        ''' The AddDataItem overloads add through the Add overrides above, then set the rows, which
        ''' also records their IDs.
        ''' </summary>
        Public Function AddDataItem(ByVal text As String, ByVal PictureRow As dsPP.PicturesRow, ByVal CategoryOfPicturesRow As dsPP.CategoriesOfPicturesRow) As DataLVItem
            Dim dLVItem As DataLVItem = CType(Add(text), DataLVItem)
            dLVItem.PictureRow = PictureRow
            dLVItem.CatOPicsRow = CategoryOfPicturesRow
            Return dLVItem
        End Function
        Public Function AddDataItem(ByVal PictureRow As dsPP.PicturesRow, ByVal CategoryOfPicturesRow As dsPP.CategoriesOfPicturesRow) As DataLVItem
            Dim dLVItem As DataLVItem = CType(Add(PictureRow.Name), DataLVItem)
            dLVItem.PictureRow = PictureRow
            dLVItem.CatOPicsRow = CategoryOfPicturesRow
            Return dLVItem
        End Function
        ''' <summary>
        ''' Adds the given item with the specified key and Category/Picture-Rows to the collection
        ''' </summary>
        ''' <param name="key">The name of item to add</param>
        ''' <param name="text">The Text displayed in Listview</param>
        ''' <param name="ImageIndex">The Index in the ImageList</param>
        ''' <param name="PictureRow">The Changedby Listview added Picturerow</param>
        ''' <param name="CategoryOfPicturesRow">The Changedby Listview added CategoriesOfPicturesRow</param>
        ''' <returns>A DataLVItem which represents the item added</returns>
        ''' <remarks></remarks>
        Public Function AddDataItem(ByVal key As String, ByVal text As String, ByVal ImageIndex As Integer, ByVal PictureRow As dsPP.PicturesRow, ByVal CategoryOfPicturesRow As dsPP.CategoriesOfPicturesRow) As DataLVItem
            Dim dLVItem As DataLVItem = CType(Add(key, text, ImageIndex), DataLVItem)
            dLVItem.PictureRow = PictureRow
            dLVItem.CatOPicsRow = CategoryOfPicturesRow
            Return dLVItem
        End Function
        ''' <summary>
        ''' Adds the given item with the specified key and Category/Picture-Rows to the collection
        ''' </summary>
        ''' <param name="key">The name of item to add</param>
        ''' <param name="text">The Text displayed in Listview</param>
        ''' <param name="PictureRow">The Changedby Listview added Picturerow</param>
        ''' <param name="CategoryOfPicturesRow">The Changedby Listview added CategoriesOfPicturesRow</param>
        ''' <returns>A DataLVItem which represents the item added</returns>
        ''' <remarks></remarks>
        Public Function AddDataItem(ByVal key As String, ByVal text As String, ByVal PictureRow As dsPP.PicturesRow, ByVal CategoryOfPicturesRow As dsPP.CategoriesOfPicturesRow) As DataLVItem
            Dim dLVItem As DataLVItem = CType(Add(key, text, -1), DataLVItem)
            dLVItem.PictureRow = PictureRow
            dLVItem.CatOPicsRow = CategoryOfPicturesRow
            Return dLVItem
        End Function

        ''' <summary>
        ''' The typed indexers return Nothing for items that are not DataLVItems.
        ''' </summary>
        Default Public Property DataItem(ByVal index As Int32) As DataLVItem
            Get
                Return TryCast(Item(index), DataLVItem)
            End Get
            Set(ByVal Value As DataLVItem)
                Item(index) = Value
            End Set
        End Property

        Default Public ReadOnly Property DataItem(ByVal key As String) As DataLVItem
            Get
                Return TryCast(Item(key), DataLVItem)
            End Get
        End Property
#End Region
    End Class
    ''' <summary>
    ''' Keyed collection of DataLVItems by Name, which holds the file path, used for copied or cut
    ''' items; blnCut marks a cut. Adding two items with the same Name throws, as KeyedCollection
    ''' allows each key once.
    ''' </summary>
    Public Class clsColDataLVItems
        Inherits System.Collections.ObjectModel.KeyedCollection(Of String, clsPictureDataListview.DataLVItem)
        Public blnCut As Boolean
        Public Sub New()
            MyBase.New()
        End Sub

        Protected Overrides Function GetKeyForItem(ByVal item As clsPictureDataListview.DataLVItem) As String
            Return item.Name
        End Function

        ''' <summary>
        ''' Bubble sort by Name that swaps neighbours until a pass makes no swap: in ascending
        ''' order, b.jpg followed by a.jpg swap once and the next pass ends the loop. SortOrder.None
        ''' swaps nothing. The swap writes the inner list directly, and the keys stay valid because
        ''' the names do not change.
        ''' </summary>
        Public Sub Sort(ByVal sort As System.Windows.Forms.SortOrder)
            Dim swapped As Boolean
            Do
                swapped = False
                For i As Integer = 1 To Items.Count - 1
                    If sort = SortOrder.Ascending AndAlso Items.Item(i).Name < Items.Item(i - 1).Name Then
                    ElseIf sort = SortOrder.Descending AndAlso Items.Item(i).Name > Items.Item(i - 1).Name Then
                    Else : Continue For
                    End If
                    Dim DLVItem As DataLVItem = Items.Item(i - 1)
                    Items.Item(i - 1) = Items.Item(i)
                    Items.Item(i) = DLVItem
                    swapped = True
                Next i
            Loop While swapped
        End Sub

    End Class
    ''' <summary>
    ''' Comparer for slideshow sorting: DataLVItems with a slideshow parent compare by stored
    ''' position, and everything else goes to the base comparer.
    ''' </summary>
    Public Class ListViewItemComparerPosition
        Inherits PictureListView.ListViewItemComparer

        Public Sub New()
            col = 0
        End Sub
        Public Sub New(ByVal column As Integer, ByRef Listview As Windows.Forms.ListView)
            col = column : lv = Listview
        End Sub
        Public Overrides Function Compare(ByVal x As Object, ByVal y As Object) As Integer
            If TypeOf x Is DataLVItem AndAlso TypeOf y Is DataLVItem Then
                Dim DLVx As DataLVItem = CType(x, DataLVItem)
                Dim DLVy As DataLVItem = CType(y, DataLVItem)
                ' Only x's parent category decides; positions 3 and 5 give a negative result,
                ' which places x first.
                If DLVx.ParentCategoriesRow.IsSlideShow Then
                    Return DLVx.CatOPicsRow.Position.CompareTo(DLVy.CatOPicsRow.Position)
                Else
                    Return MyBase.Compare(x, y)
                End If
            Else
                Return MyBase.Compare(x, y)
            End If
        End Function

    End Class
End Class
