' Handles the list view's own events (item checking, virtual item lookup, keys, mouse wheel,
' resize, drawing and rubber-band selection) and declares the delegates, enums and event-argument
' classes the control uses. Several handlers end in OnScrollFinished(False) whenever the set of
' visible items may have changed. The mouse wheel defers that call through Timer1. Check handling
' keeps ColChecked in step with each item's check state and recolours the row according to _Path
' and _colUnsavedItems. In virtual mode, items come from myCache, and any item whose ImageIndex is
' still -1 is passed to DrawLVItem.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.ListView
Imports System.Threading
Imports System.Security.Permissions

Partial Public Class ucPictureListview
    Inherits ListView
    Implements LibBrabeTro.IFrmLang

    Public Delegate Sub SetLVItemImageIndexCallBack(ByRef LVitem As ListViewItem, ByVal ImageIndex As Integer)
    Public Delegate Sub SetImagesCallBack(ByRef LVItem As ListViewItem, ByRef imgLarge As Image, ByRef imgSmall As Image, ByVal f As String)
    Public Delegate Function UpdateLVItemCallBack(ByVal F As String, ByVal OldF As String) As ListViewItem
    Public Delegate Sub SetTextCallback(ByVal text As String)
    Public Delegate Function InsertLVItemImgCallback(ByRef I As Image, ByVal Sort As Boolean) As ListViewItem
    Public Delegate Function GetItemsCallBack(ByVal path As String) As ListViewItem
    Public Delegate Function ListViewContainsKeyCallBack(ByVal text As String) As Boolean
    Public Delegate Function InsertLVItemCallback(ByVal F As String, ByVal Sort As Boolean) As ListViewItem
    Public Delegate Sub RenameLVItemCallBack(ByVal OldF As String, ByVal NewF As String)
    Public Delegate Sub LVItemCallback(ByVal lvitem As ListViewItem)
    Public Delegate Sub SelectFolderEventHandler(ByVal Sender As Object, ByVal e As SelectFolderEventArgs)

    Public Delegate Sub CopyOrMoveFilesEventHandler(ByVal Sender As Object, ByRef e As LibBrabeTro.CopyOrMoveFilesEventArgs)

    Public Delegate Sub DeleteFilesEventHandler(ByVal sender As Object, ByRef e As LibBrabeTro.DeleteFilesEventArgs)

    Public Delegate Sub ColumnSortedEventHandler(ByVal sender As Object, ByVal e As ColumnSortedEventArgs)

    Public Delegate Sub FileSavedEventHandler(ByVal sender As Object, ByVal e As LVItemLoadSavedEventArgs)

    Public Delegate Sub FileLoadedEventHandler(ByVal sender As Object, ByVal e As LVItemLoadSavedEventArgs)

    Public Delegate Sub StartViewerEventHandler(ByVal Sender As Object, ByRef e As StartViewerEventArgs)

    Public Delegate Sub CloseAllOpenFilesEventHandler(ByVal Sender As Object, ByVal e As CloseAllOpenFilesEventArgs)

    ''' <summary>
    ''' Returns without changing anything while blnDontCallItemChecked or isLoading is set.
    ''' Otherwise it either vetoes the change or adds or removes the item in ColChecked and
    ''' recolours the row.
    ''' </summary>
    Private Sub ucPictureListview_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles Me.ItemCheck
        If Me.blnDontCallItemChecked Then
            Exit Sub
        End If
        LibBrabeTro.ClsGlobal.gstatus = "ucPictureListview.ucPictureListview_ItemCheck Start e.Index=" & CStr(e.Index) & " e.Current=" & CInt(e.CurrentValue) & " e.NewValue=" & CInt(e.NewValue)
        Dim LVI As ListViewItem
        Dim citem As LibBrabeTro.clsCol.CheckedItem
        If Me.isLoading Then
            Exit Sub
        End If
        ' In virtual mode the item is read from myCache by index rather than through Items.
        If Me.VirtualMode() Then

            LVI = Me.myCache(e.Index)
        Else
            LVI = Me.Items(e.Index)
        End If
        Dim Props As LibBrabeTro.LVItemProps = CType(LVI.Tag, LibBrabeTro.LVItemProps)
        With LVI
            ' Vetoes the change by restoring CurrentValue when the ImageIndex is 0, when the item
            ' is a folder or existing directory rather than a file, or when its extension is not
            ' accepted. For example, "a.JPG" gives ".jpg.", which is found in the list, so it is
            ' checkable; "a.txt" gives ".txt.", which is not. A name with no extension is always
            ' vetoed. The trailing dot stops ".jp" from matching ".jpg". The raw comparison
            ' lower-cases only the file's extension, so _RawExtension has to be stored in lower
            ' case to match.
            If .ImageIndex = 0 OrElse ((Not Props.isFile) AndAlso ((Props.isFolder = True) OrElse (LibBrabeTro.ClsGlobal.DirectoryExists((Props.Path)) = True))) OrElse Not ((IO.Path.GetExtension(Props.Path) <> "" AndAlso ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(IO.Path.GetExtension(Props.Path).ToLower & ".") <> -1) OrElse ((Me._blnCheckRawItems = True) AndAlso (IO.Path.GetExtension(Props.Path).ToLower = Me._RawExtension))) Then
                LibBrabeTro.ClsGlobal.gstatus = "ucPictureListview.ucPictureListview_ItemCheck SetValue to Current"
                e.NewValue = e.CurrentValue
                Exit Sub
            End If
        End With
        ' Handles only a change into Checked from a state that was not Checked, including
        ' Indeterminate.
        If e.NewValue = CheckState.Checked AndAlso Not e.CurrentValue = CheckState.Checked Then
            LibBrabeTro.ClsGlobal.gstatus = "ucPictureListview.ucPictureListview_ItemCheck AddItemToColChecked"
            citem = New LibBrabeTro.clsCol.CheckedItem
            If Me.VirtualMode() Then
                citem.lvItem = Me.myCache(e.Index)
            Else
                citem.lvItem = Me.Items(e.Index)
            End If

            If citem.lvItem IsNot Nothing Then
                ' The lookup by item name keeps an item from being added to ColChecked twice.
                If Not Me.ColChecked.Contains(citem.lvItem.Name) Then
                    ' Image snapshots are copied only for image indexes above 1; indexes 0 and 1
                    ' leave both images unset.
                    If citem.lvItem.ImageIndex > 1 Then
                        citem.smallImage = Me.SmallImageList.Images.Item(citem.lvItem.ImageIndex)
                        citem.largeImage = Me.LargeImageList.Images.Item(citem.lvItem.ImageIndex)
                    End If
                    citem.lvItemProps = citem.lvItem.Tag
                    citem.FileName = citem.lvItem.Name
                    Me.ColChecked.Add(citem)
                    ' Rows are coloured only when _Path is set: yellow if the item name contains
                    ' _Path, violet otherwise.
                    If Not String.IsNullOrEmpty(Me._Path) Then
                        If Me.Items(e.Index).Name.IndexOf(Me._Path) <> -1 Then
                            Me.Items(e.Index).BackColor = Color.Yellow
                        Else
                            Me.Items(e.Index).BackColor = Color.Violet
                        End If
                    End If
                End If
            End If
        ElseIf e.NewValue = CheckState.Unchecked AndAlso e.CurrentValue = CheckState.Checked Then
            LibBrabeTro.ClsGlobal.gstatus = "ucPictureListview.ucPictureListview_ItemCheck RemoveItemFromColChecked"

            If Me.VirtualMode() Then
                Me.ColChecked.Remove(Me.myCache(e.Index).Name)
            Else
                Me.ColChecked.Remove(Me.Items(e.Index).Name)
            End If

            ' Unsaved items go back to cyan whether or not they are under _Path. Other items go
            ' back to white when their name contains _Path and yellow-green when it does not.
            If Not String.IsNullOrEmpty(Me._Path) Then
                If Me.Items(e.Index).Name.IndexOf(Me._Path) <> -1 Then
                    If Me._colUnsavedItems.Contains(Me.Items(e.Index).Name) Then
                        Me.Items(e.Index).BackColor = Color.Cyan
                    Else
                        Me.Items(e.Index).BackColor = Color.White
                    End If
                Else
                    If Me._colUnsavedItems.Contains(Me.Items(e.Index).Name) Then
                        Me.Items(e.Index).BackColor = Color.Cyan
                    Else
                        Me.Items(e.Index).BackColor = Color.YellowGreen
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies only these thumbnail, raw-file, threading and sorting settings from src to dest;
    ''' items, checked items and selection are not copied.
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

    ''' <summary>
    ''' Serves each requested index from myCache and throws ApplicationException when the cache is
    ''' missing or the index is out of range. The static LastDrawnItem, kept per instance, stops the
    ''' same item from being drawn again on back-to-back requests.
    ''' </summary>
    Private Sub ucPicturelistView_RetrieveVirtualItem(ByVal sender As Object, ByVal e As RetrieveVirtualItemEventArgs) Handles Me.RetrieveVirtualItem
        Static LastDrawnItem As ListViewItem
        If Not Me.myCache Is Nothing AndAlso e.ItemIndex >= 0 AndAlso e.ItemIndex < Me.myCache.Count Then
            e.Item = Me.myCache.Item(e.ItemIndex)

            ' Drawing happens only for items with no image yet (ImageIndex -1) and only when
            ' _blnDontDrawVirtualLVItem is off; _Scroll is reset to -1 first, just as DrawItem
            ' does.
            If Not e.Item Is LastDrawnItem AndAlso e.Item.ImageIndex = -1 AndAlso (Not Me._blnDontDrawVirtualLVItem) Then
                Me._Scroll = -1
                LastDrawnItem = e.Item()

                Me.DrawLVItem(e.Item, False, False)
            End If
        Else
            Throw New ApplicationException("LVITEM not in Cache!")
        End If
    End Sub

    ''' <summary>
    ''' Looks the text up as a key in myCache; when nothing is found, e.Index is left as the
    ''' framework supplied it.
    ''' </summary>
    Private Sub ucPicturelistView_SearchForVirtualItem(ByVal sender As Object, ByVal e As SearchForVirtualItemEventArgs) Handles Me.SearchForVirtualItem
        Dim LVItem As ListViewItem = Me.myCache(e.Text)

        If LVItem Is Nothing = False Then
            e.Index = LVItem.Index
        End If
    End Sub

    Private Sub ucPictureListview_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        ' Escape sets both the control's own flag and the global flag, and marks the key handled.
        If e.KeyCode = Keys.Escape Then
            Me._blnESC = True
            LibBrabeTro.ClsGlobal.gBLNEsc = True 'klopt niet helemaal
            e.Handled = True
        End If
    End Sub

    Private Sub ucPictureListview_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyUp
        ' Releasing a navigation key can change which items are visible, so it triggers the same
        ' refresh as a finished scroll.
        If e.KeyCode = Keys.Down OrElse e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.Home OrElse e.KeyCode = Keys.End OrElse e.KeyCode = Keys.PageUp OrElse e.KeyCode = Keys.PageDown Then
            Me.OnScrollFinished(False)
        End If
    End Sub

    ''' <summary>
    ''' One-shot tick that runs OnScrollFinished once and then stops the timer. The static
    ''' blnRunning flag skips any tick that arrives while a previous one is still running.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        Static blnRunning As Boolean
        If blnRunning Then Exit Sub

        blnRunning = True
        Me.OnScrollFinished(False)

        Timer1.Stop()
        Timer1.Enabled = False
        blnRunning = False
    End Sub

    ''' <summary>
    ''' Each wheel notch restarts the 500 ms timer, so a burst of wheel movement leads to a single
    ''' OnScrollFinished call 500 ms after the last notch.
    ''' </summary>
    Private Sub ucPictureListview_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseWheel
        Timer1.Stop()
        Timer1.Interval = 500
        Timer1.Enabled = True
        Timer1.Start()
    End Sub

    ''' <summary>
    ''' The static RectClientArea holds the previous Bounds. The refresh runs only when the bounds
    ''' actually changed and the control is visible, but the stored bounds are updated in every
    ''' case.
    ''' </summary>
    Private Sub ucPictureListview_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        Static RectClientArea As Rectangle
        If Not Me.Bounds.Equals(RectClientArea) AndAlso Me.Visible Then
            Me.OnScrollFinished(False)
        End If
        RectClientArea = Me.Bounds
    End Sub
    ''' <summary>
    ''' The system draws every item itself. When _LoadPicsOnScroll is set, items still lacking a
    ''' thumbnail (ImageIndex -1) are also handed to DrawLVItem.
    ''' </summary>
    Public Overridable Sub ucPictureListview_DrawItem(ByVal sender As Object, ByVal e As DrawListViewItemEventArgs) Handles Me.DrawItem
        e.DrawDefault = True
        If Me._LoadPicsOnScroll Then
            Me._Scroll = -1
            If e.Item.ImageIndex = -1 Then
                Me.DrawLVItem(e.Item, False, False)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Any mouse move with the left button held marks a rubber-band drag. MouseUp clears the mark
    ''' and redraws the selection if more than one item is selected.
    ''' </summary>
    Private Sub ucPictureListview_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Me._blnDrawRubberband = True
        End If
    End Sub

    Private Sub ucPictureListview_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If Me._blnDrawRubberband Then
            Me._blnDrawRubberband = False
            If Me.ColSelected.Count > 1 Then
                Me.DrawSelItems()
            End If
        End If
    End Sub

    Private Sub ucPictureListview_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then
            Me.OnScrollFinished(False)
        End If
    End Sub
#Region "IfrmLang Members"
    ''' <summary>
    ''' An empty Language keeps the current global language; the copy/move menu and the columns are
    ''' rebuilt in either case.
    ''' </summary>
    Public Overridable Sub Initlang(Optional ByVal Language As String = "") Implements LibBrabeTro.IFrmLang.Initlang
        If Not Language = "" Then
            LibBrabeTro.ClsGlobal.Language = Language
        End If
        LibBrabeTro.ClsGlobal.InitCmnu(Me.cmnuCopyMove, Me.Name)
        Me.SetUpListViewColumns()


    End Sub
#End Region

    ''' <summary>
    ''' Each copy/move menu entry only records the chosen action in CopyMove.
    ''' </summary>
    Private Sub cmnuCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmnuCopy.Click
        Me.CopyMove = LibBrabeTro.ClsGlobal.enumCopyMove.Copy
    End Sub

    Private Sub cmnuMove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmnuMove.Click
        Me.CopyMove = LibBrabeTro.ClsGlobal.enumCopyMove.Move
    End Sub

    Private Sub cmnuCopyMoveCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmnuCopyMoveCancel.Click
        Me.CopyMove = LibBrabeTro.ClsGlobal.enumCopyMove.Cancel
    End Sub
    ''' <summary>
    ''' Win32 window and scroll-bar message codes.
    ''' </summary>
    Private Enum WM
        WM_PAINT = 15
        WM_HSCROLL = &H114
        WM_VSCROLL = &H115
        SBM_SETSCROLLINFO = &HE9
        WM_MOUSEWHEEL = &H20A

    End Enum
    ''' <summary>
    ''' Categories of list items; the numeric values are fixed explicitly.
    ''' </summary>
    Public Enum lvItemType
        undefined = 0
        Folder = 1
        File = 2
        unsavedImage = 3
        checked = 4
    End Enum
    ''' <summary>
    ''' Carries the folder path and a Cancel flag, which is False by default and can be set by
    ''' handlers.
    ''' </summary>
    Public Class SelectFolderEventArgs : Inherits EventArgs
        Public Sub New(ByVal pFolder As String)
            Me.Folder = pFolder
        End Sub
        Public Folder As String
        Public Cancel As Boolean
    End Class
    ''' <summary>
    ''' Passes the whole item collection together with the item to start from.
    ''' </summary>
    Public Class StartViewerEventArgs : Inherits EventArgs
        Public Sub New(ByRef pItems As ListView.ListViewItemCollection, ByRef pLVItem As ListViewItem)
            Me.Items = pItems
            Me.LVItem = pLVItem
        End Sub
        Public Items As ListView.ListViewItemCollection
        Public LVItem As ListViewItem
    End Class
    Public Class LVItemLoadSavedEventArgs : Inherits EventArgs
        Public Sub New(ByRef pLVItem As ListViewItem, ByVal FileName As String)
            Me.FileName = FileName
            Me.LVItem = pLVItem
        End Sub
        Public LVItem As ListViewItem
        Public FileName As String
    End Class
    ''' <summary>
    ''' The field initializer's empty collection is replaced by the constructor argument, so passing
    ''' Nothing leaves Files as Nothing.
    ''' </summary>
    Public Class CloseAllOpenFilesEventArgs : Inherits EventArgs
        Public Sub New(ByVal Files As Specialized.StringCollection)
            Me.Files = Files
        End Sub
        Public Files As New System.Collections.Specialized.StringCollection()
    End Class
    ''' <summary>
    ''' Reports the column index and the sort order that applies after sorting.
    ''' </summary>
    Public Class ColumnSortedEventArgs : Inherits EventArgs
        Public Sub New(ByVal pColumn As Integer, ByVal Sorting As System.Windows.Forms.SortOrder)
            Me.Column = pColumn
            Me.Sorting = Sorting
        End Sub
        Public Column As Integer
        Public Sorting As System.Windows.Forms.SortOrder
    End Class
End Class
