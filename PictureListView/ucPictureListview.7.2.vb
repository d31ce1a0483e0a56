#Region "Imports"
Imports LibBrabeTro
Imports LibBrabeTro.clsCol
Imports LibBrabeTro.ClsGlobal
#End Region
''' <remarks>
''' Public events and Properties for ListViewControl
''' Subs and functions inside a program should be Friend or Private
''' Arguments of Public Subs  and functions should only be basic types.<list>
''' <item>String</item>
''' <item>Long, Integer, Single, Double etc.</item>
''' <item>Structures made of the three above</item>
''' <item>Enums</item>
''' </list>
''' Arguments can also be Objects, (e.g. a collection of LV items) but take
''' care that its structure --> item.property can't change, that the Public UI
''' has the property and not the private UI
'''
''' </remarks>
Partial Public Class ucPictureListview
    Inherits System.Windows.Forms.ListView
    Implements IFrmLang
#Region "Classes Structures Enums Delegates Events "
    Public Class SelectFolderEventArgs
        Inherits EventArgs
        Public Folder As String
        Public Cancel As Boolean
        Public Sub New(ByVal pFolder As String)
            Folder = pFolder
        End Sub
    End Class

    ''' <summary>
    ''' This class is used to pass files to imageviewer
    ''' </summary>
    ''' <remarks></remarks>
    Public Class StartViewerEventArgs
        Inherits EventArgs
        Public Items As ListView.ListViewItemCollection

        ''' <summary>
        ''' The item, the user clicked on is first in view
        ''' </summary>
        ''' <remarks></remarks>
        Public LVItem As ListViewItem
        ''' <summary>
        ''' ListViewItemCollection is a reference type, so Items shares the ListView's collection
        ''' rather than holding a copy.
        ''' </summary>
        Public Sub New(ByRef pItems As ListView.ListViewItemCollection, ByRef pLVItem As ListViewItem)
            Items = pItems
            LVItem = pLVItem
        End Sub
    End Class

    Public Class LVItemLoadSavedEventArgs
        Inherits System.EventArgs
        Public LVItem As ListViewItem
        Public FileName As String
        Public Sub New(ByRef pLVItem As ListViewItem, FileName As String)
            Me.FileName = FileName
            Me.LVItem = pLVItem
        End Sub
    End Class

    Public Class CloseAllOpenFilesEventArgs
        Inherits EventArgs
        Public Files As New Collections.Specialized.StringCollection
        ''' <summary>
        ''' The constructor argument replaces the collection from the field initializer. Passing
        ''' Nothing leaves Files as Nothing.
        ''' </summary>
        Public Sub New(ByVal Files As Collections.Specialized.StringCollection)
            Me.Files = Files
        End Sub
    End Class
    Public Class ColumnSortedEventArgs
        Inherits EventArgs
        Public Column As Integer
        Public Sorting As SortOrder

        Public Sub New(ByVal pColumn As Integer, ByVal Sorting As SortOrder)
            Column = pColumn
            Me.Sorting = Sorting
        End Sub
    End Class

    ''' <summary>
    ''' Windows message codes: WM_PAINT 0x000F, WM_HSCROLL 0x0114, WM_VSCROLL 0x0115,
    ''' SBM_SETSCROLLINFO 0x00E9, WM_MOUSEWHEEL 0x020A.
    ''' </summary>
    Private Enum WM As Integer
        WM_PAINT = 15
        WM_HSCROLL = 276
        WM_VSCROLL = 277
        SBM_SETSCROLLINFO = 233
        WM_MOUSEWHEEL = 522
    End Enum

    Public Enum lvItemType As Integer
        undefined = 0
        Folder = 1
        File = 2
        unsavedImage = 3
        checked = 4
    End Enum

#End Region


    Private Sub ucPictureListview_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles Me.ItemCheck
        ' When set, the check state changes without updating ColChecked or the colour marks.
        If blnDontCallItemChecked Then Return
        Dim LVItem As ListViewItem, LVItemProps As LVItemProps
        Dim addItem As CheckedItem

        gStatus = "ucPictureListview.ucPictureListview_ItemCheck Start e.Index=" & e.Index & " e.Current=" & e.CurrentValue & " e.NewValue=" & e.NewValue
        ' While loading, the new check state is accepted but not added to or removed from
        ' ColChecked.
        If isLoading Then Exit Sub
        'LVItem darf kein Ordner sein, kein Rohformat, kein Thumbnail, kein nicht vorhandenes File
        If VirtualMode Then
            LVItem = myCache(e.Index)
            LVItemProps = LVItem.Tag
            With LVItem
                ' A check change is undone (NewValue reset to CurrentValue) when the image index
                ' is 0, when the entry is a folder or an existing directory rather than a file, or
                ' when its extension is not in the list. A file with the raw extension is allowed
                ' only while raw checking is on. The list is delimited by dots, so ".jp" becomes
                ' ".jp." and is not found, while ".jpg" becomes ".jpg." and matches.
                If .ImageIndex = 0 OrElse ((Not LVItemProps.isFile) AndAlso (LVItemProps.isFolder OrElse DirectoryExists(LVItemProps.Path))) OrElse (Not (IO.Path.GetExtension(LVItemProps.Path) <> "" AndAlso ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(IO.Path.GetExtension(LVItemProps.Path).ToLower & ".") <> -1) AndAlso Not (_blnCheckRawItems AndAlso IO.Path.GetExtension(LVItemProps.Path).ToLower = _RawExtension)) Then
                    gStatus = "ucPictureListview.ucPictureListview_ItemCheck SetValue to Current"
                    e.NewValue = e.CurrentValue
                    Exit Sub
                End If
            End With
        Else
            LVItem = Items.Item(e.Index)
            LVItemProps = LVItem.Tag
            With LVItem
                ' Same rule as the virtual branch, with the item taken from Items instead of the
                ' cache. Keep both conditions identical.
                If .ImageIndex = 0 OrElse ((Not LVItemProps.isFile) AndAlso (LVItemProps.isFolder OrElse DirectoryExists(LVItemProps.Path))) OrElse Not (IO.Path.GetExtension(LVItemProps.Path) <> "" AndAlso _
                     ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(IO.Path.GetExtension(LVItemProps.Path).ToLower & ".") <> -1) AndAlso Not (_blnCheckRawItems AndAlso IO.Path.GetExtension(LVItemProps.Path).ToLower = _RawExtension) Then
                    gStatus = "ucPictureListview.ucPictureListview_ItemCheck SetValue to Current"
                    e.NewValue = e.CurrentValue
                    Exit Sub
                End If
            End With
        End If

        ' Only changes into or out of Checked are handled. Changes between Unchecked and
        ' Indeterminate are ignored.
        If e.NewValue = CheckState.Checked AndAlso e.CurrentValue <> CheckState.Checked Then
            gStatus = "ucPictureListview.ucPictureListview_ItemCheck AddItemToColChecked"
            'Um dasdoppelt hinzufügen eines Items zu verhindern: Die Install sub des colarchiv muss den Key testen
            addItem = New CheckedItem
            If VirtualMode Then
                addItem.lvItem = myCache(e.Index)
            Else
                addItem.lvItem = Items.Item(e.Index)
            End If
            ' The item name is the key, so an item is never added to ColChecked twice.
            If ColChecked.Contains(addItem.lvItem.Name) = False Then
                With addItem
                    ' Images are copied only for image indexes above 1. For other indexes the
                    ' checked item keeps no images.
                    If .lvItem.ImageIndex > 1 Then
                        .smallImage = SmallImageList.Images(.lvItem.ImageIndex)
                        .largeImage = LargeImageList.Images(.lvItem.ImageIndex)
                    End If

                    .lvItemProps = .lvItem.Tag
                    .FileName = .lvItem.Name
                    ColChecked.Add(addItem)
                    If Not String.IsNullOrEmpty(_Path) Then
                        ' In VirtualMode, Items.Item raises RetrieveVirtualItem, which returns the
                        ' cached item. The colour therefore lands on the same object. A name
                        ' containing _Path is marked yellow, any other is marked violet. Nothing
                        ' is coloured while _Path is empty.
                        If Items.Item(e.Index).Name.IndexOf(_Path) <> -1 Then
                            Items.Item(e.Index).BackColor = Color.Yellow
                        Else
                            Items.Item(e.Index).BackColor = Color.Violet
                        End If
                    End If
                End With
            End If
        ElseIf e.NewValue = CheckState.Unchecked AndAlso e.CurrentValue = CheckState.Checked Then
            gStatus = "ucPictureListview.ucPictureListview_ItemCheck RemoveItemFromColChecked"
            If VirtualMode Then
                ColChecked.Remove(myCache.Item(e.Index).Name)
            Else
                ColChecked.Remove(Items.Item(e.Index).Name)
            End If

            ' Unchecked colours: in the current path, white, or cyan if the item is still unsaved.
            ' Elsewhere, cyan if unsaved, otherwise yellow-green.
            If Not String.IsNullOrEmpty(_Path) Then
                'If in appropriate directory?
                If Items.Item(e.Index).Name.IndexOf(_Path) <> -1 Then
                    'Neither selected or unsaved
                    If Not _colUnsavedItems.Contains(Items.Item(e.Index).Name) Then
                        Items.Item(e.Index).BackColor = Color.White
                    Else
                        Items.Item(e.Index).BackColor = Color.Cyan
                    End If
                Else
                    'If item from different directory is unchecked: Check if it was unsaved
                    If _colUnsavedItems.Contains(Items.Item(e.Index).Name) Then

                        Items.Item(e.Index).BackColor = Color.Cyan
                    Else
                        Items.Item(e.Index).BackColor = Color.YellowGreen
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only these settings are copied. Items, checked items and the path of dest stay as they are.
    ''' </summary>
    Public Shared Sub CopyPropertiesFromUcListviewToUcListview(ByRef src As ucPictureListview, ByRef dest As ucPictureListview)

        With dest
            .FileMulti = src.FileMulti
            .MaxThreads = src.MaxThreads
            .MultiThread = src.MultiThread
            .RawCommand = src.RawCommand
            .RawExtension = src.RawExtension
            .RawFastCommand = src.RawFastCommand
            .RawProgram = src.RawProgram
            .SaveRawThumbs = src.SaveRawThumbs
            .ShowRaw = src.ShowRaw
            .Sorting = src.Sorting
            .ThumbsFast = src.ThumbsFast
            .ThumbSize = src.ThumbSize
        End With
    End Sub
    Private Sub ucPicturelistView_RetrieveVirtualItem(sender As Object, e As RetrieveVirtualItemEventArgs) Handles Me.RetrieveVirtualItem
        ' The ListView needs an item for every index up to VirtualListSize. An index outside the
        ' cache is treated as an error.
        If Not myCache Is Nothing AndAlso e.ItemIndex >= 0 AndAlso e.ItemIndex < myCache.Count Then
            e.Item = myCache.Item(e.ItemIndex)
            ' An image index of -1 means no thumbnail is assigned yet, so it is loaded on demand
            ' when the item is first requested.
            If e.Item.ImageIndex = -1 AndAlso Not _blnDontDrawVirtualLVItem Then
                _Scroll = -1
                DrawLVItem(e.Item, False, False)
            End If
        Else
            Throw New ApplicationException("LVITEM not in Cache!")

        End If
    End Sub
    Private Sub ucPicturelistView_SearchForVirtualItem(sender As Object, e As SearchForVirtualItemEventArgs) Handles Me.SearchForVirtualItem
        ' If no cached item matches, e.Index stays unchanged and the search finds nothing.
        Dim LVitem As ListViewItem = myCache(e.Text)
        If Not LVitem Is Nothing Then
            e.Index = LVitem.Index
        End If
    End Sub
    Private Sub ucPictureListview_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            _blnESC = True
            ' Sets both the control's flag and the global one, so running global loops can see the
            ' Escape. Handled stops default key processing.
            gBLNEsc = True
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' On Keyup OnScrollFinished sub will be called. Therefore treeviewitem
    ''' will be changed and the files will be loaded 
    ''' IIRC that was the only reason 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ucPictureListview_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        ' These keys can move the visible range, so the thumbnails now in view are loaded.
        If e.KeyCode = Keys.Down OrElse e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.Home OrElse e.KeyCode = Keys.End OrElse _
         e.KeyCode = Keys.PageUp OrElse e.KeyCode = Keys.PageDown Then OnScrollFinished(False)
    End Sub
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Static blnTimer As Boolean
        'Interval auf eine Zeit setzen, die durch kein Ereignis verzögert wird (und sei es 1 Sekunde.  
        'Dieser Wert muss danach auf Enabled = False gesetzt werden, wenn dieses Time-Ereignis einmalig aufgerufen wer 
        '                 'den soll.  Ein solcher Wert ist aber vom benutzter der Klasse unabhängig. 
        'Jetzt kann also jede beliebige Methode hier ausgeführt werden... 
        If blnTimer Then Exit Sub
        blnTimer = True

        OnScrollFinished(False)
        ' The timer works as a one-shot: after one load it stays off until the next wheel event.
        Timer1.Stop()
        Timer1.Enabled = False
        blnTimer = False

    End Sub

    Private Sub ucPictureListview_MouseWheel(sender As Object, e As MouseEventArgs) Handles Me.MouseWheel
        ' Each wheel step restarts the 500 ms countdown. Loading starts only 500 ms after the last
        ' wheel movement, not on every step.
        Timer1.Stop()
        Timer1.Interval = 500
        Timer1.Enabled = True
        Timer1.Start()

    End Sub


    Private Sub ucPictureListview_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize
        Static ReSizeBounds As Rectangle
        ' Resize can fire without a change in size or position. Comparing with the stored bounds
        ' avoids a reload in that case.
        If Not Bounds.Equals(ReSizeBounds) Then
            If Me.Visible Then OnScrollFinished(False)
        End If
        ReSizeBounds = Bounds
    End Sub
    Public Overridable Sub ucPictureListview_DrawItem(sender As Object, e As System.Windows.Forms.DrawListViewItemEventArgs) Handles Me.DrawItem
        ' The system still draws the item. This handler only starts loading thumbnails that have
        ' no image yet.
        e.DrawDefault = True
        If _LoadPicsOnScroll Then
            _Scroll = -1
            If e.Item.ImageIndex = -1 Then
                DrawLVItem(e.Item, False, False)
            End If


        End If
    End Sub

    Private Sub ucPictureListview_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        ' Moving with the left button down counts as a rubber-band selection.
        If e.Button = Windows.Forms.MouseButtons.Left Then _blnDrawRubberband = True
    End Sub

    Private Sub ucPictureListview_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        If _blnDrawRubberband Then
            _blnDrawRubberband = False
            ' A single selected item does not need the selection redrawn.
            If ColSelected.Count > 1 Then
                DrawSelItems()
            End If
        End If
    End Sub
    Private Sub ucPictureListview_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then OnScrollFinished(False)
    End Sub

#Region "Delegates Public Subs and Functions"

    Public Delegate Function UpdateLVItemCallBack(ByVal F As String, ByVal OldF As String) As ListViewItem
    Public Delegate Function ListViewContainsKeyCallBack(ByVal text As String) As Boolean
    Public Delegate Sub DeleteFilesEventHandler(ByVal sender As Object, ByRef e As DeleteFilesEventArgs)
    ''' <summary>
    ''' This sub is used to add a file to the imagelistview
    ''' </summary>
    ''' <param name="lvitem"></param>
    ''' <remarks>
    ''' if lvitem is nothing  His sub is used to remove entire imagelistview i.e. containig when using multi thread
    ''' loading
    ''' </remarks>
    Public Delegate Sub LVItemCallback(ByVal lvitem As ListViewItem)
    Public Delegate Sub SetTextCallback(ByVal text As String)

    Public Delegate Sub RenameLVItemCallBack(ByVal OldF As String, ByVal NewF As String)
    Public Delegate Sub SelectFolderEventHandler(ByVal Sender As Object, ByVal e As SelectFolderEventArgs)
    ''' <summary>
    ''' This delegate enables multi threaded setting of images (small and large 
    ''' custom method used when program is loading thumbs
    ''' </summary>
    ''' <param name="LVItem"></param>
    ''' <param name="imgLarge"></param>
    ''' <param name="imgSmall"></param>
    ''' <param name="f"></param>
    ''' <remarks></remarks>
    Public Delegate Sub SetImagesCallBack(ByRef LVItem As ListViewItem, ByRef imgLarge As Image, ByRef imgSmall As Image, ByVal f As String)
    Public Delegate Function InsertLVItemCallback(ByVal F As String, ByVal Sort As Boolean) As ListViewItem
    Public Delegate Function GetItemsCallBack(ByVal path As String) As ListViewItem
    Public Delegate Function InsertLVItemImgCallback(ByRef I As Image, ByVal Sort As Boolean) As ListViewItem

    Public Delegate Sub SetLVItemImageIndexCallBack(ByRef LVitem As ListViewItem, ImageIndex As Integer)

    Public Delegate Sub CloseAllOpenFilesEventHandler(Sender As Object, e As CloseAllOpenFilesEventArgs)

    Public Delegate Sub ColumnSortedEventHandler(sender As Object, e As ColumnSortedEventArgs)
    Public Delegate Sub CopyOrMoveFilesEventHandler(ByVal Sender As Object, ByRef e As CopyOrMoveFilesEventArgs)
    Public Delegate Sub FileLoadedEventHandler(sender As Object, e As LVItemLoadSavedEventArgs)
    Public Delegate Sub FileSavedEventHandler(sender As Object, e As LVItemLoadSavedEventArgs)
    Public Delegate Sub StartViewerEventHandler(ByVal Sender As Object, ByRef e As StartViewerEventArgs)

    Private Sub cmnuCopy_Click(sender As Object, e As EventArgs) Handles cmnuCopy.Click
        ' The menu choice is stored in CopyMove, and so is Cancel.
        CopyMove = enumCopyMove.Copy

    End Sub

    Private Sub cmnuMove_Click(sender As Object, e As EventArgs) Handles cmnuMove.Click
        CopyMove = enumCopyMove.Move
    End Sub

    Private Sub cmnuCopyMoveCancel_Click(sender As Object, e As EventArgs) Handles cmnuCopyMoveCancel.Click
        CopyMove = enumCopyMove.Cancel
    End Sub
    Public Overridable Sub Initlang(Optional Language As String = "") Implements IFrmLang.InitLang


        ' An empty string keeps the current language. The menu and columns are rebuilt on every
        ' call.
        If Language <> "" Then

            ClsGlobal.Language(True) = Language
        End If
        InitCmnu(cmnuCopyMove, Name)
        SetUpListViewColumns()
    End Sub

#End Region
End Class
