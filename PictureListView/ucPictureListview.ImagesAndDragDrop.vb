' Lets a ListView-based control report items holding unsaved in-memory images, expose its status,
' thumbnail and date settings, build each item's large and small thumbnails, and drag items out or
' accept dropped files and bitmaps. Thumbnails go from GetPicsForLVItem through a
' GetLargeSmallImage variant into SetImages, which adds both sizes under the same key and points
' the item's ImageIndex at the new entry. In virtual mode, item state comes from myCache instead
' of Items. Drag handling shares the CopyMove choice, the auto-scroll direction in m_iScrollDir
' driven by TimerLV, and the highlighted folder item: DragOver sets them and DragDrop and
' DragLeave reset them. Sorting cycles a per-column order kept in LastSort and raises
' ColumnSorted.
Option Explicit On
Option Strict On

Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro


Partial Public Class ucPictureListview
    Inherits System.Windows.Forms.ListView
    Implements LibBrabeTro.IFrmLang


#Region "Public Properties"


    ''' <summary>
    ''' An item counts as unsaved when its LVItemProps.Img holds an image, and the search stops at
    ''' the first such item. In normal mode, items without a Tag are skipped, while in virtual mode
    ''' every cached item's Tag is cast directly.
    ''' </summary>
    Public ReadOnly Property HasUnsavedImages() As Boolean
        Get
            If Not Me.VirtualMode Then
                For Each MyItem As System.Windows.Forms.ListViewItem In Items
                    If MyItem.Tag IsNot Nothing AndAlso CType(MyItem.Tag, LibBrabeTro.LVItemProps).Img IsNot Nothing Then
                        Return True
                    End If
                Next

                Return False
            Else
                For Each MyItem As System.Windows.Forms.ListViewItem In myCache
                    If CType(MyItem.Tag, LVItemProps).Img IsNot Nothing Then
                        Return True
                    End If
                Next
                Return False
            End If

        End Get

    End Property
    ''' <summary>
    ''' Counts items by the same rule as HasUnsavedImages, using the property name as the
    ''' accumulator; for example, five items of which two carry an Img give 2.
    ''' </summary>
    Public ReadOnly Property UnsavedImages() As Integer
        Get
            UnsavedImages = 0
            If Not Me.VirtualMode Then
                For Each MyItem As System.Windows.Forms.ListViewItem In Items
                    If MyItem.Tag IsNot Nothing AndAlso CType(MyItem.Tag, LibBrabeTro.LVItemProps).Img IsNot Nothing Then
                        UnsavedImages += 1
                    End If
                Next

            Else
                For Each MyItem As System.Windows.Forms.ListViewItem In myCache
                    If CType(MyItem.Tag, LVItemProps).Img IsNot Nothing Then
                        UnsavedImages += 1
                    End If
                Next

            End If
        End Get
    End Property

    Public ReadOnly Property ColChecked() As clsCol.clsColCheckedItems
        Get
            ColChecked = _colChecked
        End Get
    End Property

    Public Property StatusProgressbar() As ClsGlobal.NonErrorToolStripProgressBar
        Get
            Return _StatusProgressbar
        End Get
        Set(ByVal value As ClsGlobal.NonErrorToolStripProgressBar)
            _StatusProgressbar = value
        End Set
    End Property
    Public WriteOnly Property StatusLabel() As ToolStripStatusLabel
        Set(ByVal value As ToolStripStatusLabel)
            _StatusLabel = value
        End Set
    End Property
    ''' <summary>
    ''' Does nothing until a label has been assigned through StatusLabel; refreshing the owning
    ''' strip paints the new text right away instead of waiting for the message loop.
    ''' </summary>
    Public Sub SetStatusLabel(ByVal value As String)

        If Not _StatusLabel Is Nothing Then
            _StatusLabel.Text = value
            _StatusLabel.Owner.Refresh()
        End If

    End Sub


    ''' <summary>
    ''' The getter repairs a zero or negative size to 100, and the setter also caps it at 256, so
    ''' 300 becomes 256 and -5 becomes 100; the clamped value is passed on to clsGrafics.ThumbSize
    ''' so both use the same size.
    ''' </summary>
    Public Property ThumbSize() As Integer
        Get
            If _ThumbSize <= 0 Then _ThumbSize = 100
            Return _ThumbSize
        End Get
        Set(ByVal value As Integer)
            _ThumbSize = value
            If _ThumbSize <= 0 Then _ThumbSize = 100
            If _ThumbSize > 256 Then _ThumbSize = 256

            clsGrafics.ThumbSize = _ThumbSize
        End Set
    End Property

    Public ReadOnly Property isLoading() As Boolean
        Get
            Return _isLoading

        End Get
    End Property
    Public Property blnESC() As Boolean
        Get
            Return _blnESC

        End Get
        Set(ByVal value As Boolean)
            _blnESC = value
        End Set
    End Property
    Public Property FileMulti() As Boolean
        Get
            FileMulti = _blnFileMulti
        End Get
        Set(ByVal value As Boolean)
            _blnFileMulti = value
        End Set
    End Property
    Public Property MinCreateDate() As Date
        Get
            Return _minCreateDate
        End Get
        Protected Friend Set(ByVal value As Date)
            _minCreateDate = value
        End Set
    End Property
    Public Property MaxCreateDate() As Date
        Get
            Return _maxCreateDate
        End Get
        Protected Friend Set(ByVal value As Date)
            _maxCreateDate = value
        End Set
    End Property

    Public Property blnDontCheckCheckedDate() As Boolean
        Get
            Return _blnDontCheckCheckedDate
        End Get
        Set(ByVal value As Boolean)
            _blnDontCheckCheckedDate = value
        End Set
    End Property

    ''' <summary>
    ''' Unless blnDontCheckCheckedDate is set, the value is recomputed on every read from the
    ''' creation times of the checked items' files, whose paths are kept in lvItem.Name; otherwise
    ''' the last computed value is returned. Nothing serves as "no date yet", so with no checked
    ''' items the result is Nothing.
    ''' </summary>
    Public ReadOnly Property MinCreateCheckedDate() As Date
        Get
            If Not _blnDontCheckCheckedDate Then
                Dim MyDate As Date
                _minCreateCheckedDate = Nothing
                For Each MyCheckedItem As clsCol.CheckedItem In ColChecked
                    MyDate = System.IO.File.GetCreationTime(MyCheckedItem.lvItem.Name)
                    If _minCreateCheckedDate = Nothing OrElse MyDate < _minCreateCheckedDate Then
                        _minCreateCheckedDate = MyDate
                    End If
                Next
            End If
            Return _minCreateCheckedDate
        End Get
    End Property
    ''' <summary>
    ''' Mirrors MinCreateCheckedDate but keeps the latest creation time; for example, files created
    ''' on the 3rd and the 9th give the 9th.
    ''' </summary>
    Public ReadOnly Property MaxCreateCheckedDate() As Date
        Get
            If Not _blnDontCheckCheckedDate Then
                Dim MyDate As Date
                _maxCreateCheckedDate = Nothing
                For Each MyCheckedItem As clsCol.CheckedItem In ColChecked
                    MyDate = System.IO.File.GetCreationTime(MyCheckedItem.lvItem.Name)
                    If _maxCreateCheckedDate = Nothing OrElse MyDate > _maxCreateCheckedDate Then
                        _maxCreateCheckedDate = MyDate
                    End If
                Next
            End If
            Return _maxCreateCheckedDate
        End Get
    End Property

    Public Property LoadSystemHiddenTemporary() As Boolean
        Get
            Return _blnLoadSystemHiddenTemporary
        End Get
        Set(ByVal value As Boolean)
            _blnLoadSystemHiddenTemporary = value
        End Set
    End Property

#End Region

 #Region "Events"

    ''' <summary>
    ''' The event carries clsGlobal.SelectedContextMenu as its sender in place of the Sender
    ''' argument.
    ''' </summary>
    Protected Sub raiseStartViewer(ByVal Sender As System.Object, ByRef e As StartViewerEventArgs)
        RaiseEvent StartViewer(clsGlobal.SelectedContextMenu, e)
    End Sub

    ''' <summary>
    ''' A call from a worker thread is marshalled onto the owning ListView's thread with Invoke and
    ''' repeated there; an item not in any ListView is set directly, and a Nothing item is ignored.
    ''' </summary>
    Public Sub SetLVItemImageIndex(ByRef LVitem As System.Windows.Forms.ListViewItem, ByVal pImageIndex As Integer)
        ClsGlobal.gStatus = "ucPictureListview.SetLVItemImageIndex Start"

        If LVitem IsNot Nothing Then
            If LVitem.ListView IsNot Nothing AndAlso LVitem.ListView.InvokeRequired Then
                Dim d As New SetLVItemImageIndexCallBack(AddressOf SetLVItemImageIndex)
                LVitem.ListView.Invoke(d, New Object() {LVitem, pImageIndex})
            Else
                LVitem.ImageIndex = pImageIndex
            End If

        End If

    End Sub

    ''' <summary>
    ''' Items are keyed by their full path in Name, so both the key and the displayed file name in
    ''' Text must change; an old path not found in Items is ignored.
    ''' </summary>
    Public Sub RenameLVItem(ByVal OldF As String, ByVal NewF As String)

        Dim img As System.Drawing.Image = Nothing
        If Me.InvokeRequired Then
            Dim d As New RenameLVItemCallBack(AddressOf RenameLVItem)

            Me.Invoke(d, New Object() {OldF, NewF})
        Else
            Dim LVItem As ListViewItem = Items.Item(OldF)
            If LVItem IsNot Nothing Then
                LVItem.Text = System.IO.Path.GetFileName(NewF)
                LVItem.Name = NewF
            End If
        End If

    End Sub
    ''' <summary>
    ''' Loads the thumbnail of LVItem on the calling thread, as clsThreadGetPics does in a worker:
    ''' raw file, picture file, folder preview, or the DELETE image for anything else. An image
    ''' held in the item's props is used instead of the file.
    ''' </summary>
    Public Overridable Sub GetPicsForLVItem(ByRef LVItem As System.Windows.Forms.ListViewItem, Optional ByVal refresh As Boolean = False)
        ClsGlobal.gStatus = "ucPictureListview.GetPicsForLVItem Start"
        ' Items that already have an image index are skipped unless refresh is requested.
        If LVItem.ImageIndex <> -1 AndAlso Not refresh Then Exit Sub
        Dim LVProps As LVItemProps = DirectCast(LVItem.Tag, LVItemProps)
        Dim F As String = LVProps.Path
        Dim Ext As String = System.IO.Path.GetExtension(F).ToLower()
        Dim img As System.Drawing.Image
        Dim i As Integer
        Do
            Try
                ' An image held in the item's props takes precedence over the file on disk; such
                ' items get a pink background, and the file branches below turn pink back to
                ' white.
                If LVProps.Img IsNot Nothing Then
                    If LVItem.BackColor = Color.White Then LVItem.BackColor = Color.Pink
                    If Not _ThumbsFast Then
                        GetLargeSmallImage(LVItem, LVProps.Img, F)
                    Else
                        GetLargeSmallImageFast(LVItem, LVProps.Img)
                    End If
                ElseIf Not LVProps.isFolder AndAlso (LVProps.isFile OrElse System.IO.File.Exists(F)) Then
                    ' Raw files are only handled when the extension equals the configured raw
                    ' extension, showing raw is switched on and a raw program is set.
                    If Ext = _RawExtension AndAlso _ShowRaw AndAlso Not String.IsNullOrEmpty(_RawProgram) Then
                        GetLargeSmallImageRaw(LVItem, F)
                    ElseIf String.IsNullOrEmpty(Ext) OrElse ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(Ext & ".") = -1 Then
                        img = My.Resources.DELETE
                        GetLargeSmallImage(LVItem, img, F)
                    ElseIf _ThumbsFast Then
                        If LVItem.BackColor = Color.Pink Then LVItem.BackColor = Color.White
                        GetLargeSmallImageFast(LVItem, F)
                    Else
                        If LVItem.BackColor = Color.Pink Then LVItem.BackColor = Color.White
                        ' Raised before this method opens the file itself.
                        RaiseCloseAllOpenFiles(LVItem, F)
                        ' FileShare.ReadWrite lets the file be read even while another process
                        ' holds it open for writing.
                        Using stream As New System.IO.FileStream(F, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
                            Try
                                img = System.Drawing.Image.FromStream(stream, clsGrafics.UseEmbeddedColorProfile)
                            Catch ex As ArgumentException
                                img = My.Resources.DELETE
                            End Try
                            ' Stores the decoded pixel size and the file length in the item's
                            ' props before the thumbnails are made.
                            clsGrafics.SetLVItemProps(LVItem, Nothing, img.Size, stream.Length, Nothing, -1, False, False)
                            GetLargeSmallImage(LVItem, img, F)
                            ' GetThumb hands back the image itself when it already has the thumbnail's size.
                            If img.Size <> New Size(_ThumbSize, _ThumbSize) AndAlso img.Size <> New Size(32, 32) Then img.Dispose()
                        End Using
                    End If
                ElseIf LVProps.isFolder OrElse System.IO.Directory.Exists(F) Then
                    ' The last argument scales with the thumbnail, so a ThumbSize of 100 passes 5.
                    img = clsGrafics.GetPictureFolderImage(_ThumbSize, F, clsGrafics.bgImage, 4, _ThumbSize \ 20)
                    ' When no folder image comes back, the item keeps no image.
                    If img IsNot Nothing Then GetLargeSmallImage(LVItem, img, F)
                Else
                    img = My.Resources.DELETE
                    GetLargeSmallImage(LVItem, img, F)
                End If
            Catch ex As System.IO.IOException
                ' Only a refresh retries a file that is still being written, as the worker does.
                i += 1
                ' Each retry waits 500 ms: the first 40 retries (about 20 seconds) are silent, and
                ' retries 41 to 50 ask the user first; a non-refresh call, a "No" answer or
                ' attempt 51 reports the error and clears the item's image index.
                System.Threading.Thread.Sleep(500)
                If refresh AndAlso i <= 50 Then
                    If i <= 40 OrElse MessageBox.Show(String.Format(ClsGlobal.GetLang("ErrorReadingFile", "Fehler beim Zugriff auf Datei {0}" & vbNewLine & "Zugriff wiederholen?", "general"), F), "Error reading file", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        Continue Do
                    End If
                End If
                clsErrorHandling.HandleError(ex, "ucPictureListview.GetPicsForLVItem")
                SetLVItemImageIndex(LVItem, -1)
            End Try
            ' Both success and final failure leave here; only Continue Do repeats the attempt.
            Exit Do
        Loop
        ClsGlobal.gStatus = "ucPictureListview.GetPicsForLVItem Finished"
    End Sub
    ''' <summary>
    ''' Both thumbnails are scaled from the original image, not the small one from the large one.
    ''' </summary>
    Protected Sub GetLargeSmallImage(ByRef LVItem As System.Windows.Forms.ListViewItem, ByRef img As System.Drawing.Image, ByVal F As String)
        ClsGlobal.gStatus = "ucPictureListview.GetLargeSmallImage Start"


        Dim imgLarge As System.Drawing.Image = clsGrafics.GetThumb(_ThumbSize, img, False)

        Dim imgSmall As System.Drawing.Image = clsGrafics.GetThumb(32, img, False)

        SetImages(LVItem, imgLarge, imgSmall, F)

    End Sub
    ''' <summary>
    ''' The small thumbnail is scaled from the large one, and the images are keyed by LVItem.Name
    ''' since no path is passed in.
    ''' </summary>
    Protected Sub GetLargeSmallImageFast(ByRef LVItem As System.Windows.Forms.ListViewItem, ByRef img As System.Drawing.Image)
        ClsGlobal.gStatus = "ucPictureListview.GetLargeSmallImageFast Start"

        Dim imgLarge As System.Drawing.Image = clsGrafics.GetThumbFastFromImg(_ThumbSize, img, False)

        Dim imgSmall As System.Drawing.Image = clsGrafics.GetThumbFastFromImg(32, imgLarge, False)
        SetImages(LVItem, imgLarge, imgSmall, LVItem.Name)

    End Sub
    ''' <summary>
    ''' Reads the file itself by path, unlike the public overload, which starts from an image
    ''' already in memory.
    ''' </summary>
    Private Sub GetLargeSmallImageFast(ByRef LVItem As System.Windows.Forms.ListViewItem, ByVal F As String)
        ClsGlobal.gStatus = "ucPictureListview.GetLargeSmallImageFast2 Start"


        Dim imgLarge As System.Drawing.Image = clsGrafics.GetThumbnailFast(_ThumbSize, F, LVItem, False)

        Dim imgSmall As System.Drawing.Image = clsGrafics.GetThumbFastFromImg(32, imgLarge, False)
        SetImages(LVItem, imgLarge, imgSmall, F)
        ClsGlobal.gStatus = "ucPictureListview.GetLargeSmallImageFast2 Finished"


    End Sub
    ''' <summary>
    ''' GetImageRawThumb may report a temporary file in strFile, which is deleted afterwards with
    ''' any failure ignored; the raw thumbnail is disposed by Using after SetImages, and any other
    ''' error is shown in a message box. A Nothing thumbnail leaves the item unchanged.
    ''' </summary>
    Private Sub GetLargeSmallImageRaw(ByRef LVItem As System.Windows.Forms.ListViewItem, ByVal F As String)
        ClsGlobal.gStatus = "ucPictureListview.GetLargeSmallImageRaw Start"

        Dim imgLarge As System.Drawing.Image
        Dim imgSmall As System.Drawing.Image

        Dim strFile As String = ""
        Try
            Using thImg As System.Drawing.Image = clsGrafics.GetImageRawThumb(F, strFile)

                If thImg IsNot Nothing Then
                    If Not _ThumbsFast Then
                        imgLarge = clsGrafics.GetThumb(_ThumbSize, thImg, False)
                        imgSmall = clsGrafics.GetThumb(32, imgLarge, False)
                    Else
                        imgLarge = clsGrafics.GetThumbFastFromImg(_ThumbSize, thImg, False)
                        imgSmall = clsGrafics.GetThumbFastFromImg(32, imgLarge, False)
                    End If

                    SetImages(LVItem, imgLarge, imgSmall, F)
                End If

            End Using

            If Not strFile = "" Then
                Try
                    System.IO.File.Delete(strFile)
                Catch
                End Try

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Both images are needed, otherwise nothing changes. Off the UI thread the call is repeated
    ''' through the parent's Invoke. Both lists get their image under the key f, and the item points
    ''' at the last index of the large list; the ListView uses that same index for the small list,
    ''' so the two lists must gain entries in step.
    ''' </summary>
    Protected Sub SetImages(ByRef LVItem As System.Windows.Forms.ListViewItem, ByRef imgLarge As System.Drawing.Image, ByRef imgSmall As System.Drawing.Image, ByVal f As String)
        ClsGlobal.gStatus = "ucPictureListview.SetImages Start"

        If imgLarge Is Nothing Then Exit Sub
        If imgSmall Is Nothing Then Exit Sub

        If Me.InvokeRequired Then
            Dim d As New SetImagesCallBack(AddressOf SetImages)
            Me.Parent.Invoke(d, New Object() {LVItem, imgLarge, imgSmall, f})
        Else
            Try

                LargeImageList.Images.Add(f, imgLarge)
                SmallImageList.Images.Add(f, imgSmall)
                If LargeImageList.Images.Count > 0 Then
                    LVItem.ImageIndex = LargeImageList.Images.Count - 1

                Else
                    Throw New System.ApplicationException("Could not add image for " & f)
                End If
            Catch ex As Exception
                ' Any failure while adding leaves the item without an image.
                LVItem.ImageIndex = -1
            End Try

        End If
        ClsGlobal.gStatus = "ucPictureListview.SetImages Finished"


    End Sub

    ''' <summary>
    ''' Scrolls one line per tick in the direction DragOver stored in m_iScrollDir: -1 up, 1 down, 0
    ''' nothing.
    ''' </summary>
    Private Sub TimerLV_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerLV.Tick
        ClsGlobal.gStatus = "ucPictureListview.TimerListView_Tick Start"

        If m_iScrollDir = -1 Then
            clsApi.SendMessage(Me.Handle, clsApi.WM_VSCROLL, clsApi.SB_LINEUP, 1)
        ElseIf m_iScrollDir = 1 Then
            clsApi.SendMessage(Me.Handle, clsApi.WM_VSCROLL, clsApi.SB_LINEDOWN, 1)
        End If
    End Sub


    ''' <summary>
    ''' Ends any auto-scroll, then lets the user pick copy or move for dropped files; a bitmap is
    ''' only tried when no file drop succeeded.
    ''' </summary>
    Protected Overridable Sub Listview_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        Dim path As String
        Dim blnDropped As Boolean
        Dim TimeStart As Double

        If clsGlobal.gShutdown Then Exit Sub

        Dim lvPt As Point = Me.PointToClient(New Point(e.X, e.Y))
        TimeStart = DateAndTime.Timer
        blnDropped = False

        clsGlobal.blnDropped = True  'false if outside file window
        ' Stops auto-scrolling started by DragOver, since DragLeave is not raised for a drop.
        If TimerLV.Enabled Then
            m_iScrollDir = 0
            TimerLV.Enabled = False
            Me.OnScrollFinished(False)
        End If

        If e.Data.GetDataPresent(DataFormats.FileDrop, True) Then
            Dim str() As String = CType(e.Data.GetData(DataFormats.FileDrop, True), String())

            path = Me.path

            CopyMove = ClsGlobal.enumCopyMove.undefined
            If str.Length > 0 Then
                ' The menu is shown at the drop point, and messages are pumped until a menu item
                ' changes CopyMove or 10 seconds pass; on timeout CopyMove stays undefined and the
                ' drop gets no effect.
                cmnuCopyMove.Show(Me, Me.PointToClient(New Point(e.X, e.Y)))
                'Wait for a CopyMove Menu-item
                While CopyMove = ClsGlobal.enumCopyMove.undefined
                    DoEvents(0)
                    If clsGlobal.gShutdown Then Exit Sub
                    If (DateAndTime.Timer - TimeStart) > 10 Then Exit While
                End While
                Dim LVitem As System.Windows.Forms.ListViewItem = GetItemAt(lvPt.X, lvPt.Y) 'any Item is fine
                If LVitem IsNot Nothing Then
                    ' Dropping onto a folder item whose path contains the current path sends the
                    ' files into that folder instead.
                    If Not LVitem.Name.IndexOf(path) = -1 AndAlso DirectoryExists(LVitem.Name) Then
                        path = LVitem.Name
                    End If
                End If
                ' The CopyOrMoveFiles handler does the actual work and reports CopySuccessful;
                ' only a success sets blnDropped and a real effect.
                Dim args As New CopyOrMoveFilesEventArgs(str, CopyMove, path)
                Select Case CopyMove
                    Case clsGlobal.enumCopyMove.copy
                        RaiseEvent CopyOrMoveFiles(Me, args)
                        If args.CopySuccessful Then
                            blnDropped = True
                            e.Effect = DragDropEffects.Copy
                        Else
                            e.Effect = DragDropEffects.None

                        End If
                    Case clsGlobal.enumCopyMove.move
                        RaiseEvent CopyOrMoveFiles(Me, args)
                        If args.CopySuccessful Then
                            blnDropped = True
                            e.Effect = DragDropEffects.Move
                        Else
                            e.Effect = DragDropEffects.None
                        End If


                    Case Else
                        e.Effect = DragDropEffects.None
                End Select
            End If


        End If

        ' Reached when no file drop succeeded, for example when the data is a bitmap dragged from
        ' another program.
        If Not blnDropped Then 'no file, maybe an image
            If e.Data.GetDataPresent(DataFormats.Bitmap, True) Then

                path = Me.path

                CopyMove = ClsGlobal.enumCopyMove.undefined
                Dim img As System.Drawing.Image = CType(e.Data.GetData(DataFormats.Bitmap, True), System.Drawing.Bitmap)
                If Not img Is Nothing Then
                    If img.Width > 0 AndAlso img.Height > 0 Then

                        cmnuCopyMove.Show(Me, Me.PointToClient(New Point(e.X, e.Y)))
                        'Wait for a CopyMove Menu-item
                        While CopyMove = ClsGlobal.enumCopyMove.undefined
                            DoEvents(0)
                            If clsGlobal.gShutdown Then Exit Sub
                            If (DateAndTime.Timer - TimeStart) > 10 Then Exit While
                        End While
                        Dim LVitem As System.Windows.Forms.ListViewItem = GetItemAt(lvPt.X, lvPt.Y) 'any Item is fine
                        If LVitem IsNot Nothing Then
                            If Not LVitem.Name.IndexOf(path) = -1 AndAlso DirectoryExists(LVitem.Name) Then
                                path = LVitem.Name
                            End If
                        End If
                        Select Case CopyMove
                            Case clsGlobal.enumCopyMove.copy
                                ' Copy and move both insert the bitmap as a new item at a path
                                ' built by GetInsertPath from "NewDragedImage.jpg"; they differ
                                ' only in the effect reported back to the source.
                                InsertLVItem(img, False, True, True, Nothing, Nothing, GetInsertPath(path, "NewDragedImage.jpg", False, True), False)
                                e.Effect = DragDropEffects.Copy
                            Case clsGlobal.enumCopyMove.move
                                InsertLVItem(img, False, True, True, Nothing, Nothing, GetInsertPath(path, "NewDragedImage.jpg", False, True), False)
                                e.Effect = DragDropEffects.Move
                            Case Else
                                e.Effect = DragDropEffects.None
                        End Select
                    Else
                        'image without size - have seen it too often between word and explorer!!!
                    End If
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Collects the paths of the selected items (ColSelected in virtual mode), growing the array by
    ''' one slot per item, and offers them as a file drop.
    ''' </summary>
    Protected Overridable Sub Listview_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles Me.ItemDrag
        Dim strFiles() As String = Nothing
        Dim i As Integer
        Dim iDrageffect As DragDropEffects
        Dim dataObj As DataObject
        'Drag DROP
        Dim img As System.Drawing.Image = Nothing
        If Me.VirtualMode Then


            For Each VirItem As ListViewItem In Me.ColSelected
                ReDim Preserve strFiles(i)

                i += 1
                strFiles(i - 1) = VirItem.Name
                img = CType(VirItem.Tag, LVItemProps).Img
            Next


        Else
            For Each LvItem As System.windows.forms.ListViewItem In SelectedItems
                ReDim Preserve strFiles(i)

                i += 1
                strFiles(i - 1) = LvItem.Name
                ' After the loop, img holds the in-memory image of the last item visited.
                img = CType(LvItem.Tag, LVItemProps).Img
            Next
        End If
        If strFiles.Length > 0 Then
            dataObj = New DataObject(DataFormats.FileDrop, strFiles)
            ' An image is attached only when exactly one item is dragged and it carries an
            ' in-memory image.
            If strFiles.Length = 1 AndAlso img IsNot Nothing Then dataObj.SetImage(img)

            ' Cleared before the drag so that a drop on a ucPictureListview can set it to True;
            ' DoDragDrop blocks until the drop has finished.
            clsGlobal.blnDropped = False

            iDrageffect = Me.DoDragDrop(dataObj, DragDropEffects.Move Or DragDropEffects.Copy)
            'while dragging !!!

            If Not _HighlightedLVItem Is Nothing Then _HighlightedLVItem.BackColor = Color.White

            'User may not drop it in the Sourcelistview!!!
            'Remove higlighting
            Me.OnScrollFinished(False)

            ' A move that a ucPictureListview accepted raises DeleteFiles for the dragged paths so
            ' that the source entries go away.
            If clsGlobal.blnDropped AndAlso iDrageffect = DragDropEffects.Move Then
                RaiseEvent DeleteFiles(Me, New DeleteFilesEventArgs(strFiles))
            End If

        End If

    End Sub

    ''' <summary>
    ''' Removes the red highlight and stops auto-scrolling when the pointer leaves the list.
    ''' </summary>
    Private Sub Listview_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DragLeave
        If Not _HighlightedLVItem Is Nothing Then _HighlightedLVItem.BackColor = Color.White

        If TimerLV.Enabled Then
            m_iScrollDir = 0
            TimerLV.Enabled = False
            Me.OnScrollFinished(False)
        End If
    End Sub

    ''' <summary>
    ''' Chooses the allowed effect, highlights the folder under the pointer and starts or stops
    ''' auto-scrolling near the top and bottom edges.
    ''' </summary>
    Protected Overridable Sub Listview_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver
        Dim TargetListView As ucPictureListview = CType(sender, ucPictureListview)

        Dim lvPt As Point = TargetListView.PointToClient(New Point(e.X, e.Y))
        Dim LVItem As ListViewItem = TargetListView.GetItemAt(lvPt.X, lvPt.Y)

        Dim blnCopy As Boolean


        If e.Data.GetDataPresent(DataFormats.FileDrop, True) OrElse e.Data.GetDataPresent(DataFormats.Bitmap, True) Then
            If e.Data.GetDataPresent(DataFormats.FileDrop, True) Then
                Dim strFiles() As String = CType(e.Data.GetData(DataFormats.FileDrop, True), String())
                ' If any dragged file is not already in this list, copy or move is allowed
                ' anywhere; if all are already here, only a folder item under the pointer accepts
                ' them, so dropping files of this folder onto a picture gives no effect.
                For Each strFile As String In strFiles
                    If Me.VirtualMode Then
                        If Not myCache.Contains(strFile) Then
                            blnCopy = True           'Image not in Target
                            Exit For

                        End If
                    ElseIf Not Items.ContainsKey(strFile) Then
                        blnCopy = True           'Image not in Target
                        Exit For
                    End If
                Next
                If blnCopy Then
                    e.Effect = DragDropEffects.Copy Or DragDropEffects.Move
                    'Files not in this folder - any operation is ok
                Else

                    If LVItem Is Nothing OrElse Not DirectoryExists(LVItem.Name) Then
                        e.Effect = DragDropEffects.None
                    Else
                        e.Effect = DragDropEffects.Copy Or DragDropEffects.Move

                    End If
                End If
            Else  'must be a bitmap
                e.Effect = DragDropEffects.Copy Or DragDropEffects.Move

            End If
            'Mark selected Item
            If Not LVItem Is mDragOverLVItem Then
                If Not _HighlightedLVItem Is Nothing Then _HighlightedLVItem.BackColor = Color.White
                If Not LVItem Is Nothing Then
                    If DirectoryExists(LVItem.Name) Then
                        LVItem.BackColor = Color.Red
                        _HighlightedLVItem = LVItem
                    End If
                End If

                mDragOverLVItem = LVItem
            End If

                ' Within 20 pixels of the bottom or top edge the timer starts scrolling; with a
                ' height of 400 and Y at 385, 385 + 20 > 400 scrolls down.
                If lvPt.Y + 20 > Me.ClientRectangle.Height Then
                    m_iScrollDir = 1
                    TimerLV.Enabled = True
                ElseIf lvPt.Y < Me.ClientRectangle.Top + 20 Then
                    m_iScrollDir = -1
                    TimerLV.Enabled = True
                Else
                    If TimerLV.Enabled OrElse m_iScrollDir <> 0 Then
                        m_iScrollDir = 0
                        TimerLV.Enabled = False
                        Me.OnScrollFinished(False)
                    End If
                End If

                ClsGlobal.gStatus = "ucPictureListview.ListView_DragOver GetNodeAt"

        End If


    End Sub


    ''' <summary>
    ''' Each header click goes to Sort, which moves that column to its next sort order.
    ''' </summary>
    Public Sub ucPictureListview_ColumnClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles Me.ColumnClick
        Sort(e.Column)


    End Sub


    ''' <summary>
    ''' Without blnRepeat, each column cycles None, Ascending, Descending and back to None; with
    ''' blnRepeat, the column's stored order is applied again. _BLNisSorting is True while the sort
    ''' runs.
    ''' </summary>
    Public Overridable Sub Sort(ByVal Column As Integer, Optional ByVal blnRepeat As Boolean = False)
        Dim LVitem As System.Windows.Forms.ListViewItem

        _BLNisSorting = True
        If blnRepeat Then
            Me.Sorting = LastSort(Column)
        Else
            If LastSort(Column) = SortOrder.None Then
                Me.Sorting = SortOrder.Ascending
            ElseIf LastSort(Column) = SortOrder.Ascending Then
                Me.Sorting = SortOrder.Descending
            ElseIf LastSort(Column) = SortOrder.Descending Then
                Me.Sorting = SortOrder.None
            End If
        End If


        If Me.Sorting = SortOrder.None OrElse VirtualMode Then
            ' With SortOrder.None the comparer is removed, so items keep their current order. A virtual list sorts its cache below (Mono's ListView throws on a sorter then).
            Me.ListViewItemSorter = Nothing
        Else
            Me.ListViewItemSorter = New ListViewItemComparer(Column, Me)
        End If

        If Not VirtualMode Then

            MyBase.Sort()

        Else
            ' In virtual mode the cache is sorted in place, and only items whose bounds meet the
            ' visible area are redrawn.
            myCache.Sort(Me.Sorting)

            For Each LVitem In myCache

                If LVitem.Bounds.IntersectsWith(Me.ClientRectangle) Then
                    'redraw Items if moved outside the view
                    RedrawItems(LVitem.Index, LVitem.Index, False)
                End If
            Next


        End If

        _BLNisSorting = False
        OnScrollFinished(False)
        ' The new order is stored per column so the next click continues the cycle from it.
        LastSort(Column) = Me.Sorting

        LastSortColumn = Column
        RaiseEvent ColumnSorted(Me, New ColumnSortedEventArgs(Column, Me.Sorting))
    End Sub
    Protected Sub RaiseDeleteFiles(ByVal sender As Object, ByVal e As DeleteFilesEventArgs)
        'You don't need to update the Listview - the viewmanager does it
        RaiseEvent DeleteFiles(sender, e)
    End Sub

    Protected Sub RaiseFileSaved(ByVal LVItem As System.Windows.Forms.ListViewItem, ByVal FileName As String)

        RaiseEvent FileSaved(Me, New LVItemLoadSavedEventArgs(LVItem, FileName))

    End Sub

    ''' <summary>
    ''' Reports the list's current Sorting together with the given column.
    ''' </summary>
    Protected Sub RaiseColumnSorted(ByVal Column As Integer)

        RaiseEvent ColumnSorted(Me, New ColumnSortedEventArgs(Column, Me.Sorting))

    End Sub

#End Region

End Class
