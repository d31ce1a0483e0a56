' A ListView subclass that shows picture files as thumbnails, in normal mode through Items and in
' virtual mode through the myCache collection. The thumbnail helpers build a large image at
' ThumbSize and a 32-pixel small image, then hand both to SetImages. SetImages moves to the UI
' thread and appends the pair to the two image lists under the file path. For drag and drop,
' ItemDrag packs the selected paths, DragOver sets the allowed effect, marks folder items red and
' starts TimerLV to scroll near the edges, and DragDrop asks for copy or move and raises
' CopyOrMoveFiles. These handlers share _HighlightedLVItem, m_iScrollDir, TimerLV and
' ClsGlobal.blnDropped. Sort cycles the order of each column and re-sorts either Items or the
' cache.
Imports System.IO
Imports System.Windows
Imports System.ComponentModel
Imports Microsoft.VisualBasic.ApplicationServices

Imports System.Threading
Imports System.Runtime.InteropServices
Imports LibBrabeTro

Partial Public Class ucPictureListview
	Inherits System.Windows.Forms.ListView
	Implements LibBrabeTro.IFrmLang
	
	'needed to Sort the CheckedListView
	
	Protected Sub SetSelImagePath(ByVal LVitem As System.Windows.Forms.ListViewItem)
		' Selects and scrolls to the stored _SelLVItem, not to the parameter; the parameter only
		' supplies the path stored in _SelImagePath, so it must not be Nothing while _SelLVItem is
		' set.
		If _SelLVItem Is Nothing = False Then
			_SelLVItem.Selected = True
			If VirtualMode Then
				_SelLVItem.EnsureVisible()
				' In virtual mode the row is repainted, but only when the item has a valid index;
				' -1 would be rejected.
				If _SelLVItem.Index > -1 Then
					RedrawItems(_SelLVItem.Index, _SelLVItem.Index, False)
				End If
			Else
				_SelLVItem.EnsureVisible()
			End If

			_SelImagePath = LVitem.Name
			OnScrollFinished(False)
		End If
	End Sub
	
	Public Property Application() As WindowsFormsApplicationBase
		Set(ByVal Value As WindowsFormsApplicationBase)
			_Application = Value
		End Set
		Get
			Return _Application
		End Get
	End Property
	
	Public ReadOnly Property myCache() As clsCol.clsColLVItems
		Get
			Return _myCache
		End Get
	End Property
	
	Public ReadOnly Property ColSelected() As clsCol.clsColLVItems
		Get
			Return _colSelected
		End Get
	End Property
	
	Public ReadOnly Property HasUnsavedImages() As Boolean
		Get
			' An item counts as unsaved when its LVItemProps.Img holds an image. The check returns
			' at the first such item and gives False when there is none.
			If VirtualMode = False Then
				For Each LVitem As System.Windows.Forms.ListViewItem In Items
					If LVitem.Tag Is Nothing = False Then
						If CType(LVitem.Tag, LVItemProps).Img Is Nothing = False Then
							Return True
						End If
					End If
				Next
				Return False
			Else
				' Virtual mode scans the cache and casts every Tag without a Nothing check, so
				' every cached item is expected to carry an LVItemProps.
				For Each lvItem As System.Windows.Forms.ListViewItem In myCache
					If CType(lvItem.Tag, LVItemProps).Img Is Nothing = False Then
						Return True
					End If
				Next
				Return False
			End If
		End Get
	End Property
	
	Public ReadOnly Property UnsavedImages() As Integer
		Get
			' Counts by the same rule as HasUnsavedImages: tagged items whose Img is set. With no
			' such items the result is 0.
			Dim Cntr As Integer
			If VirtualMode = False Then
				For Each LVitem As System.Windows.Forms.ListViewItem In Items
					If LVitem.Tag Is Nothing = False Then
						If CType(LVitem.Tag, LVItemProps).Img Is Nothing = False Then
							Cntr += 1
						End If
					End If
				Next
			Else
				For Each lvItem As System.Windows.Forms.ListViewItem In myCache
					If CType(lvItem.Tag, LVItemProps).Img Is Nothing = False Then
						Cntr += 1
					End If
				Next
			End If
			Return Cntr
		End Get
	End Property
	
	Public ReadOnly Property ColChecked() As clsCol.clsColCheckedItems
		Get
			Return _colChecked
		End Get
	End Property
	Private d As String

	Public Property StatusProgressbar() As ClsGlobal.NonErrorToolStripProgressBar
		Get
			Return _StatusProgressbar
		End Get
		Set(ByVal value As ClsGlobal.NonErrorToolStripProgressBar)
			_StatusProgressbar = value
		End Set
	End Property
	
	Public WriteOnly Property StatusLabel() As ToolStripStatusLabel
		Set(ByVal value As System.Windows.Forms.ToolStripStatusLabel)
			_StatusLabel = value
		End Set
	End Property
	
	Public Sub SetStatusLabel(ByVal value As String)
		If _StatusLabel Is Nothing = False Then
			_StatusLabel.Text = value
			' Repaints the owning strip at once, so the text shows while long work is running on
			' the UI thread.
			_StatusLabel.Owner.Refresh()
		End If
	End Sub

	Public Property ThumbSize() As Integer
		Get
			' Reading the value also repairs a non-positive value to the default of 100.
			If _ThumbSize <= 0 Then
				_ThumbSize = 100
			End If
			Return _ThumbSize
		End Get
		Set(ByVal Value As Integer)
			_ThumbSize = Value
			' Keeps the size in 1..256, with non-positive values becoming 100. For example, 0
			' becomes 100, 300 becomes 256 and 150 stays 150.
			If _ThumbSize <= 0 Then
				_ThumbSize = 100
			End If
			If _ThumbSize > 256 Then
				_ThumbSize = 256
			End If
			' Passes the size on to clsGrafics so that its thumbnail code works at the same size
			' as the list.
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
		Set(ByVal Value As Boolean)
			_blnESC = Value
		End Set
	End Property
	
	Public Property FileMulti() As Boolean
		Get
			Return _blnFileMulti
		End Get
		Set(ByVal Value As Boolean)
			_blnFileMulti = Value
		End Set
	End Property
	
	Public Property MinCreateDate() As DateTime
		Get
			Return _minCreateDate
		End Get
		Protected Friend Set(ByVal Value As DateTime)
			_minCreateDate = Value
		End Set
	End Property
	
	Public Property MaxCreateDate() As DateTime
		Get
			Return _maxCreateDate
		End Get
		Protected Friend Set(ByVal Value As DateTime)
			_maxCreateDate = Value
		End Set
	End Property

	Public Property LoadSystemHiddenTemporary() As Boolean
		Get
			Return _blnLoadSystemHiddenTemporary
		End Get
		Set(ByVal value As Boolean)
			_blnLoadSystemHiddenTemporary = value
		End Set
	End Property
	
	Protected Sub raiseStartViewer(ByVal Sender As Object, ByRef e As StartViewerEventArgs)
		' The event's sender is ClsGlobal.SelectedContextMenu; the Sender parameter is not used.
		RaiseEvent StartViewer(ClsGlobal.SelectedContextMenu, e)
	End Sub
	
	
	Public Sub SetLVItemImageIndex(ByRef LVitem As System.Windows.Forms.ListViewItem, ByVal pImageIndex As Integer)
		ClsGlobal.gStatus = "ucPictureListview.SetLVItemImageIndex Start"
		' A Nothing item is ignored. An item that belongs to no ListView is set directly.
		If LVitem Is Nothing = False Then
			If LVitem.ListView Is Nothing = False AndAlso LVitem.ListView.InvokeRequired = True Then
				
				Dim d As New SetLVItemImageIndexCallBack(AddressOf SetLVItemImageIndex)
				' Called from a worker thread, the method runs itself again on the thread that
				' owns the item's ListView.
				LVitem.ListView.Invoke(d, New Object() {LVitem, pImageIndex})
			Else
				LVitem.ImageIndex = pImageIndex
			End If
		End If
	End Sub
	
	Protected Delegate Sub RenameLVItemCallBack(ByVal OldF As String, ByVal NewF As String)
	Public Sub RenameLVItem(ByVal OldF As String, ByVal NewF As String)
		Dim img As Image = Nothing
		If Me.InvokeRequired Then
			Dim d As New RenameLVItemCallBack(AddressOf RenameLVItem)
			Me.Invoke(d, New Object() {OldF, NewF})
		Else
			' Items are keyed by their full path in Name. An old path that matches no item leaves
			' the list unchanged.
			Dim LVItem As System.Windows.Forms.ListViewItem = Items.Item(OldF)
			If LVItem Is Nothing = False Then
				' The shown text becomes only the file name, while Name takes the new full path so
				' that later key lookups find the item.
				LVItem.Text = System.IO.Path.GetFileName(NewF)
				LVItem.Name = NewF
			End If
		End If
	End Sub
	
	Private Sub GetLargeSmallImage(ByRef LVItem As System.Windows.Forms.ListViewItem, ByRef img As Image, ByVal F As String) '(new file)
		ClsGlobal.gStatus = "ucPictureListview.GetLargeSmallImage Start"
		' Both thumbnails are scaled from the loaded image itself, and the path F becomes the
		' image-list key.
		Dim imgThumbLarge As Image = clsGrafics.GetThumb(_ThumbSize, img, False)
		Dim imgthumbSmall As Image = clsGrafics.GetThumb(32, img, False)
		SetImages(LVItem, imgThumbLarge, imgthumbSmall, F)
	End Sub
	
	Private Sub GetLargeSmallImageFast(ByRef LVItem As System.Windows.Forms.ListViewItem, ByRef img As Image) '(Edited File with new File name)
		ClsGlobal.gStatus = "ucPictureListview.GetLargeSmallImageFast Start"
		Dim imgThumbLarge As Image = clsGrafics.GetThumbFastFromImg(_ThumbSize, img, False)
		' The small thumbnail is scaled down from the large one rather than from the full image.
		' The key is the item's current Name.
		Dim imgthumbSmall As Image = clsGrafics.GetThumbFastFromImg(32, imgThumbLarge, False)
		SetImages(LVItem, imgThumbLarge, imgthumbSmall, LVItem.Name)
	End Sub
	
	Private Sub GetLargeSmallImageFast(ByRef LVItem As System.Windows.Forms.ListViewItem, ByVal F As String) '(new file)
		ClsGlobal.gStatus = "ucPictureListview.GetLargeSmallImageFast2 Start"
		' Reads the large thumbnail straight from file F, then derives the small one from it.
		Dim imgThumbLarge As Image = clsGrafics.GetThumbnailFast(_ThumbSize, F, LVItem, False)
		Dim imgthumbSmall As Image = clsGrafics.GetThumbFastFromImg(32, imgThumbLarge, False)
		SetImages(LVItem, imgThumbLarge, imgthumbSmall, F)
		ClsGlobal.gStatus = "ucPictureListview.GetLargeSmallImageFast2 Finished"
	End Sub
	
	Private Sub GetLargeSmallImageRaw(ByRef LVItem As System.Windows.Forms.ListViewItem, ByVal F As String)
		ClsGlobal.gStatus = "ucPictureListview.GetLargeSmallImageRaw Start"
		Dim imgLarge As Image
		Dim imgSmall As Image
		Dim WriteFrom As String = ""
		Try
			' GetImageRawThumb can return, through WriteFrom, the path of a file it wrote. That
			' file is deleted only after the Using block has disposed Raw.
			Using Raw As Image = clsGrafics.GetImageRawThumb(F, WriteFrom)
				' When no raw thumbnail comes back, no images are set and the item keeps its
				' current image index.
				If Raw Is Nothing = False Then
					' _ThumbsFast picks the fast scaler over GetThumb; either way the small image
					' comes from the large one.
					If _ThumbsFast = False Then
						imgLarge = clsGrafics.GetThumb(_ThumbSize, Raw, False)
						imgSmall = clsGrafics.GetThumb(32, imgLarge, False)
					Else
						imgLarge = clsGrafics.GetThumbFastFromImg(_ThumbSize, Raw, False)
						imgSmall = clsGrafics.GetThumbFastFromImg(32, imgLarge, False)
					End If

					SetImages(LVItem, imgLarge, imgSmall, F)
				End If
			End Using

			If String.IsNullOrEmpty(WriteFrom) = False Then
				Try
					' Errors from the delete are ignored. Errors elsewhere in the method end in a
					' message box.
					File.Delete(WriteFrom)
				Catch
				End Try

			End If
		Catch ex As Exception
			MsgBox(ex.Message)
		End Try

	End Sub
	
	Protected Delegate Sub SetImagesCallBack(ByRef LVItem As System.Windows.Forms.ListViewItem, ByRef imgLarge As Image, ByRef imgSmall As Image, ByVal F As String)
	Private Sub SetImages(ByRef LVItem As System.Windows.Forms.ListViewItem, ByRef imgLarge As Image, ByRef imgSmall As Image, ByVal f As String)
		ClsGlobal.gStatus = "ucPictureListview.SetImages Start"
		' Nothing happens unless both images exist.
		If imgLarge Is Nothing = False Then
			If imgSmall Is Nothing = False Then
				If Me.InvokeRequired = True Then
					Dim d As New SetImagesCallBack(AddressOf SetImages)
					' Marshalling goes through the Parent's Invoke, so the control must be placed
					' in a parent before a worker thread calls this.
					Me.Parent.Invoke(d, New Object() {LVItem, imgLarge, imgSmall, f})
				Else
					Try
						' Both lists get the image under the same key f. The item's index is taken
						' from the large list, which assumes both lists grow in step so that one
						' index finds the matching small image.
						LargeImageList.Images.Add(f, imgLarge)
						SmallImageList.Images.Add(f, imgSmall)
						If LargeImageList.Images.Count > 0 Then
							'if the invok is required
							'also then the imge.id is updated
							'and the listview is updatet
							LVItem.ImageIndex = LargeImageList.Images.Count - 1
						Else
							Throw New ApplicationException("Could not add image for " & f)
						End If

					Catch ex As Exception
						' On any failure the item is shown with no image.
						LVItem.ImageIndex = -1
					End Try
				End If
				ClsGlobal.gStatus = "ucPictureListview.SetImages Finished"
			End If
		End If
	End Sub
	
	Private Sub TimerLV_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerLV.Tick
		ClsGlobal.gStatus = "ucPictureListview.TimerListView_Tick Start"
		' On each tick, message &H115 is sent to the control's own handle with 0 for direction -1
		' and 1 for direction 1. Direction 0 sends nothing, so the timer does no scrolling until
		' DragOver sets a direction.
		If m_iScrollDir = -1 Then
			
			clsApi.SendMessage(Me.Handle, &H115, 0, 1)
		ElseIf m_iScrollDir = 1 Then
			clsApi.SendMessage(Me.Handle, &H115, 1, 1)
		End If
	End Sub
	
	Protected Overridable Sub Listview_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
		If ClsGlobal.gShutdown = True Then Exit Sub
		Dim pnt As System.Drawing.Point = Me.PointToClient(New Point(e.X, e.Y))
		Dim timer As Double = Microsoft.VisualBasic.DateAndTime.Timer
		Dim blnCopyMove As Boolean = False
		' Marks that a drop reached a list, which ItemDrag checks after DoDragDrop returns.
		ClsGlobal.blnDropped = True
		' A drop ends any auto-scroll that DragOver started.
		If TimerLV.Enabled Then
			m_iScrollDir = 0
			TimerLV.Enabled = False
			OnScrollFinished(False)
		End If
		
		If e.Data.GetDataPresent(DataFormats.FileDrop, True) Then
			
			Dim myFiles() As String = CType(e.Data.GetData(DataFormats.FileDrop, True), String())
			' The default target folder is the list's current path.
			Dim SavePath As String = path
			CopyMove = ClsGlobal.enumCopyMove.none
			
			If myFiles.Length > 0 Then
				cmnuCopyMove.Show(Me, Me.PointToClient(New Point(e.X, e.Y)))
				
				' Pumps messages until CopyMove leaves none, the application shuts down, or 10
				' seconds have passed since the drop. After a timeout CopyMove is still none, so
				' the Select ends in the None effect.
				Do While CopyMove = ClsGlobal.enumCopyMove.none
					ClsGlobal.DoEvents(0)
					If ClsGlobal.gShutdown = True Then Exit Sub
					If Microsoft.VisualBasic.DateAndTime.Timer - timer > 10 Then Exit Do
				Loop
				
				Dim LVitem As System.Windows.Forms.ListViewItem = GetItemAt(pnt.X, pnt.Y)
				If LVitem Is Nothing = False Then
					' When the drop lands on an item whose path contains the current path and that
					' is an existing folder, the files go into that folder instead.
					If LVitem.Name.IndexOf(SavePath) <> -1 Then
						If ClsGlobal.DirectoryExists(LVitem.Name) = True Then
							SavePath = LVitem.Name
						End If
					End If
				End If
				
				Dim args As New CopyOrMoveFilesEventArgs(myFiles, CopyMove, SavePath)
				
				Select Case CopyMove
					Case ClsGlobal.enumCopyMove.Copy
						RaiseEvent CopyOrMoveFiles(Me, args)
						' The handler reports success through args.CopySuccessful, and the effect
						' follows that result.
						If args.CopySuccessful = True Then
							blnCopyMove = True
							e.Effect = System.Windows.Forms.DragDropEffects.Copy
						Else
							e.Effect = System.Windows.Forms.DragDropEffects.None
						End If
					
					Case ClsGlobal.enumCopyMove.Move
						RaiseEvent CopyOrMoveFiles(Me, args)
						
						If args.CopySuccessful = True Then
							blnCopyMove = True
							e.Effect = System.Windows.Forms.DragDropEffects.Move
						Else
							e.Effect = System.Windows.Forms.DragDropEffects.None
						End If
					
					Case Else
						e.Effect = System.Windows.Forms.DragDropEffects.None
				End Select
			End If
		End If
		' The bitmap branch runs only when no file copy or move succeeded, for example when the
		' data holds only a bitmap.
		If blnCopyMove = False Then
			If e.Data.GetDataPresent(DataFormats.Bitmap, True) Then
				Dim SavePath As String = path
				CopyMove = ClsGlobal.enumCopyMove.none
				Dim img As System.Drawing.Image = CType(e.Data.GetData(DataFormats.Bitmap, True), Bitmap)
				' An empty or zero-sized bitmap is ignored and no menu is shown.
				If img Is Nothing = False AndAlso img.Width > 0 AndAlso img.Height > 0 Then
					
					cmnuCopyMove.Show(Me, Me.PointToClient(New Point(e.X, e.Y)))
					Do While CopyMove = ClsGlobal.enumCopyMove.none
						ClsGlobal.DoEvents(0)
						If ClsGlobal.gShutdown = True Then Exit Sub
						If Microsoft.VisualBasic.DateAndTime.Timer - timer > 10 Then Exit Do
					Loop
					Dim LVitem As System.Windows.Forms.ListViewItem = GetItemAt(pnt.X, pnt.Y)
					If LVitem Is Nothing = False Then
						
						If LVitem.Name.IndexOf(SavePath) <> -1 Then
							If ClsGlobal.DirectoryExists(LVitem.Name) = True Then
								SavePath = LVitem.Name
							End If
						End If
					End If
					
					Select Case CopyMove
						Case ClsGlobal.enumCopyMove.Copy
							' Copy and Move both insert the bitmap as a new item at a path built
							' by GetInsertPath from the target folder and the base name. Nothing
							' is removed in the Move case.
							InsertLVItem(img, False, True, True, Nothing, Nothing, GetInsertPath(SavePath, "NewDragedImage.jpg", False, True), False)
							e.Effect = System.Windows.Forms.DragDropEffects.Copy
						
						Case ClsGlobal.enumCopyMove.Move
							InsertLVItem(img, False, True, True, Nothing, Nothing, GetInsertPath(SavePath, "NewDragedImage.jpg", False, True), False)
							e.Effect = System.Windows.Forms.DragDropEffects.Move
						
						Case Else
							e.Effect = System.Windows.Forms.DragDropEffects.None
					End Select
				End If
			End If
		End If
	End Sub
	
	
	Protected Overridable Sub Listview_ItemDrag(ByVal sender As Object, ByVal e As ItemDragEventArgs) Handles Me.ItemDrag
		Dim Cntr As Integer
		Dim files() As String = Nothing
		Dim dragedImage As Image = Nothing
		
		If VirtualMode = True Then
			' Virtual mode collects from ColSelected, normal mode from SelectedItems. The array
			' grows by one entry per item.
			For Each LVItem As System.Windows.Forms.ListViewItem In ColSelected
				ReDim Preserve files(Cntr)
				Cntr += 1
				files(Cntr - 1) = LVItem.Name
				' Only the last item's image is kept, and it is attached only when exactly one
				' file is dragged.
				dragedImage = CType(LVItem.Tag, LVItemProps).Img
			Next
		Else
			For Each LVItem As System.Windows.Forms.ListViewItem In SelectedItems
				ReDim Preserve files(Cntr)
				Cntr += 1
				files(Cntr - 1) = LVItem.Name
				dragedImage = CType(LVItem.Tag, LVItemProps).Img
			Next
		End If
		If files.Length > 0 Then
			Dim data As New DataObject(DataFormats.FileDrop, files)

			If files.Length = 1 AndAlso dragedImage Is Nothing = False Then
				data.SetImage(dragedImage)
			End If

			' Cleared before the drag so that only a DragDrop handler that sets it to True makes
			' the later delete possible.
			ClsGlobal.blnDropped = False
			Dim dde As DragDropEffects = DoDragDrop(data, DragDropEffects.Copy Or DragDropEffects.Move)
			
			If _HighlightedLVItem Is Nothing = False Then
				_HighlightedLVItem.BackColor = System.Drawing.Color.White
			End If
			
			OnScrollFinished(False)
			' Source files are deleted through DeleteFiles only after a drop on a list that
			' reports a Move.
			If ClsGlobal.blnDropped = True Then
				If dde = DragDropEffects.Move Then
					RaiseEvent DeleteFiles(Me, New DeleteFilesEventArgs(files))
				End If
			End If
		End If
	End Sub

	Private Sub Listview_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DragLeave
		' Leaving the control clears the red folder mark and stops any auto-scroll.
		If _HighlightedLVItem Is Nothing = False Then
			_HighlightedLVItem.BackColor = Drawing.Color.White
		End If
		If TimerLV.Enabled Then
			m_iScrollDir = 0
			TimerLV.Enabled = False
			OnScrollFinished(False)
		End If
	End Sub
	Protected Overridable Sub Listview_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver
		Dim listV As ucPictureListview = CType(sender, ucPictureListview)
		'the listview
		Dim pnt As System.Drawing.Point = listV.PointToClient(New Drawing.Point(e.X, e.Y))
		Dim LVitem As System.Windows.Forms.ListViewItem = listV.GetItemAt(pnt.X, pnt.Y)
		Dim containsNew As Boolean
		Dim file As String
		If (e.Data.GetDataPresent(DataFormats.FileDrop, True) = True) OrElse (e.Data.GetDataPresent(DataFormats.Bitmap, True) = True) Then
			If e.Data.GetDataPresent(DataFormats.FileDrop, True) Then
				' A file drop is allowed when at least one path is not yet in the list, checked in
				' the cache for virtual mode and in Items otherwise.
				For Each file In CType(e.Data.GetData(DataFormats.FileDrop, True), String())
					If VirtualMode Then
						If myCache.Contains(file) = False Then
							containsNew = True
							Exit For
						End If
					Else
						If Items.ContainsKey(file) = False Then
							containsNew = True
							Exit For
						End If
					End If
				Next
				If containsNew Then
					e.Effect = DragDropEffects.Copy Or DragDropEffects.Move
				Else
					' When every dropped path is already listed, the drop is allowed only over an
					' existing folder item.
					If LVitem Is Nothing = False Then
						If ClsGlobal.DirectoryExists(LVitem.Name) = True Then
							e.Effect = DragDropEffects.Copy Or DragDropEffects.Move
						Else
							e.Effect = DragDropEffects.None
						End If
					Else
						e.Effect = DragDropEffects.None
					End If
				End If

			Else
				' A bitmap with no file list is always allowed.
				e.Effect = DragDropEffects.Copy Or DragDropEffects.Move
			End If

			' Marking and scroll decisions run only when the item under the pointer differs from
			' the one seen at the last DragOver.
			If Not (LVitem Is mDragOverLVItem) Then
				If _HighlightedLVItem Is Nothing = False Then
					_HighlightedLVItem.BackColor = System.Drawing.Color.White
				End If
				If LVitem Is Nothing = False Then
					If ClsGlobal.DirectoryExists(LVitem.Name) = True Then
						LVitem.BackColor = Drawing.Color.Red
						_HighlightedLVItem = LVitem
					End If
				End If

				' Within 20 pixels of an edge the timer starts scrolling. For example, with a
				' client height of 400 and Y at 385, 405 > 400 sets the direction down.
				If pnt.Y + 20 > Me.ClientRectangle.Height Then
					m_iScrollDir = 1
					TimerLV.Enabled = True
				ElseIf pnt.Y < Me.ClientRectangle.Top + 20 Then
					m_iScrollDir = -1
					TimerLV.Enabled = True
				Else
					' Away from both edges a running scroll is stopped, and OnScrollFinished runs
					' once.
					If TimerLV.Enabled = True OrElse m_iScrollDir <> 0 Then
						m_iScrollDir = 0
						TimerLV.Enabled = False
						OnScrollFinished(False)
					End If
				End If
				ClsGlobal.gStatus = "ucPictureListview.ListView_DragOver GetNodeAt"
				mDragOverLVItem = LVitem
			End If
		End If
	End Sub
	
	
	Public Sub ucPictureListview_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles Me.ColumnClick
		Sort(e.Column, False)
	End Sub

	Public Overridable Sub Sort(ByVal Column As Integer, Optional ByVal blnRepeat As Boolean = False)
		_BLNisSorting = True
		If blnRepeat Then
			' A repeat keeps the column's stored order. A click moves it through None, Ascending,
			' Descending, then back to None.
			Sorting = LastSort(Column)
		Else
			If LastSort(Column) = SortOrder.None Then
				Sorting = SortOrder.Ascending
			ElseIf LastSort(Column) = SortOrder.Ascending Then
				Sorting = SortOrder.Descending
			ElseIf LastSort(Column) = SortOrder.Descending Then
				Sorting = SortOrder.None
			End If
		End If
		If Sorting = System.Windows.Forms.SortOrder.None Then
			' Order None removes the comparer, so items keep their present order.
			Me.ListViewItemSorter = Nothing
		Else
			Me.ListViewItemSorter = New ListViewItemComparer(Column, Me)
		End If
		If VirtualMode = False Then
			MyBase.Sort()
		Else
			' In virtual mode the cache is sorted, and only items whose bounds lie in the client
			' area are repainted.
			myCache.Sort(Sorting)
			For Each LVitem As System.Windows.Forms.ListViewItem In myCache
				Dim rect As Rectangle = LVitem.Bounds
				If rect.IntersectsWith(Me.ClientRectangle) = True Then
					RedrawItems(LVitem.Index, LVitem.Index, False)
				End If
			Next
		End If

		_BLNisSorting = False

		OnScrollFinished(False)
		' The order is stored per column for the next click, and the column is recorded before
		' ColumnSorted is raised.
		LastSort(Column) = Me.Sorting
		LastSortColumn = Column
		RaiseEvent ColumnSorted(Me, New ColumnSortedEventArgs(Column, Me.Sorting))
	End Sub
	
	Protected Sub RaiseDeleteFiles(ByVal sender As Object, ByVal e As DeleteFilesEventArgs)
		RaiseEvent DeleteFiles(sender, e)
	End Sub
	
	Protected Sub RaiseFileSaved(ByVal LVItem As System.Windows.Forms.ListViewItem, ByVal FileName As String)
		RaiseEvent FileSaved(Me, New LVItemLoadSavedEventArgs(LVItem, FileName))
	End Sub
	
	
	Protected Sub RaiseColumnSorted(ByVal Column As Integer)
		' Reports the list's current Sorting value together with the given column.
		RaiseEvent ColumnSorted(Me, New ColumnSortedEventArgs(Column, Me.Sorting))
	End Sub
End Class
