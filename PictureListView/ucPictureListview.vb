' Hosts a ListView that shows picture thumbnails, and bundles the state flags, selection tracking
' and scroll handling used by the picture browser. WndProc watches scroll messages, drops long
' runs of identical ones, and calls OnScrollFinished once scrolling ends. Several setters check
' raw-conversion settings and copy them into class-level members of LibBrabeTro.clsGrafics, so
' they hold for every instance. Selecting by path goes through SetSelImagePath, which moves to the
' UI thread, raises SelectFolder when the folder differs, finds the item (through myCache in
' virtual mode), and then selects it and shows it.
#Region "Imports"

Imports System.IO
Imports System.Drawing.Imaging
Imports LibBrabeTro
Imports System.Threading
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.ListView

#End Region


<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ucPictureListview
	Inherits System.Windows.Forms.ListView
	Implements LibBrabeTro.IFrmLang

#Region "Private declarations"
	Public LastSort() As SortOrder
	Public LastSortColumn As Integer
	Public cutFileList As StringCollection
	Public copyFileList As StringCollection
	Public blnCut As Boolean
	Public blnDontCallItemChecked As Boolean

	Const ClassName As String = "ucPictureListview"
	Friend WithEvents cmnuCopy As ToolStripMenuItem
	Friend WithEvents cmnuMove As ToolStripMenuItem
	Friend WithEvents cmnuCopyMoveCancel As ToolStripMenuItem

	Friend WithEvents cdlg2 As System.Windows.Forms.SaveFileDialog
	Private _ThumbSize As Integer

	Protected _colChecked As New clsCol.clsColCheckedItems
	Protected _colUnsavedItems As New clsCol.clsColCheckedItems
	''' <summary>
	''' Backs myCache. In virtual mode, SelLVItem and SetSelImagePath treat an item as valid only
	''' while this collection contains it.
	''' </summary>
	Protected _myCache As New clsCol.clsColLVItems
	Protected _colSelected As New clsCol.clsColLVItems
	Private _blnESC As Boolean
	Protected _isLoading As Boolean
	Protected _Application As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase
	Protected _SelImagePath As String
	''' <summary>
	''' Currently selected item. SelLVItemIndex reports -1 while it is Nothing.
	''' </summary>
	Protected _SelLVItem As System.Windows.Forms.ListViewItem
	Protected _ShowSubfolders As Boolean
	Protected _SelLVItemChecked As Boolean
	Protected _blnMultiThread As Boolean
	Protected _blnFileMulti As Boolean
	Protected _blnDontCallOnScrollFinished As Boolean
	Private _blnDontAddToColChecked As Boolean
	Private _maxThreads As Integer
	'geschützt
	Protected _Path As String
	'privat
	Private _RawCommand, _RawFastCommand, _RawProgram As String
	'geschützt, da in lvwpictures benötigt
	Protected _RawExtension As String
	Private _StatusLabel As ToolStripStatusLabel
	Private _StatusProgressbar As ClsGlobal.NonErrorToolStripProgressBar
	Private _tmpImages As New StringCollection
	'geschützt
	Protected _Scroll As Integer
	Protected _ThumbsFast As Boolean
	Protected _ShowRaw As Boolean
	Private _SaveRawThumbs As Boolean
	Protected _LoadPicsOnScroll As Boolean
	Private _blnDrawRubberband As Boolean
	Protected _blnFolderPreview As Boolean
	Protected _minCreateDate As Date
	Protected _maxCreateDate As Date
	Protected _minCreateCheckedDate As Date
	Protected _maxCreateCheckedDate As Date
	Private _blnCheckRawItems As Boolean
	''' <summary>
	''' Set to True only while SetSelImagePath resolves the item for a path.
	''' </summary>
	Protected _blnDontDrawVirtualLVItem As Boolean
	Private _blnDontGetPicturesOnScroll As Boolean
	Protected m_iScrollDir As SByte
	Protected _HighlightedLVItem As ListViewItem
	Protected mDragOverLVItem As ListViewItem

	Protected _BLNisSorting As Boolean


	Protected CopyMove As ClsGlobal.enumCopyMove
	Private _blnNumber As Boolean
	Private _NumberCount As Integer
	Private _blnLoadSystemHiddenTemporary As Boolean
	Private Threads As Collection(Of clsThreadGetPics)
	Private Const SB_VERT As Integer = 1
	Private Const SB_THUMBTRACK As Integer = 5
	Private _blnDontCheckCheckedDate As Boolean
#End Region


#Region "Komponente Windows Form-Designer"

	''' <summary>
	''' InitializeComponent runs first so the designer components exist before the columns are set
	''' up.
	''' </summary>
	Public Sub New()
		InitializeComponent()
		SetUpListViewColumns()
	End Sub

	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	'Wird vom Windows Form-Designer benötigt.
	Private components As System.ComponentModel.IContainer

	'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich
	'Das Bearbeiten ist mit dem Windows Form-Designer möglich.
	'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucPictureListview))
		Me.ListViewLargeImageList = New System.Windows.Forms.ImageList(Me.components)
		Me.ListViewSmallImageList = New System.Windows.Forms.ImageList(Me.components)
		Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
		Me.TreeNodeImageList = New System.Windows.Forms.ImageList(Me.components)
		Me.cmnuCopyMove = New System.Windows.Forms.ContextMenuStrip(Me.components)
		Me.cmnuCopy = New System.Windows.Forms.ToolStripMenuItem
		Me.cmnuMove = New System.Windows.Forms.ToolStripMenuItem
		Me.cmnuCopyMoveCancel = New System.Windows.Forms.ToolStripMenuItem
		Me.TimerLV = New System.Windows.Forms.Timer(Me.components)
		Me.cdlg2 = New System.Windows.Forms.SaveFileDialog
		Me.cmnuCopyMove.SuspendLayout()
		Me.SuspendLayout()
		'
		'ListViewLargeImageList
		'
		Me.ListViewLargeImageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
		Me.ListViewLargeImageList.ImageSize = New System.Drawing.Size(256, 256)
		Me.ListViewLargeImageList.TransparentColor = System.Drawing.Color.Transparent
		'
		'ListViewSmallImageList
		'
		Me.ListViewSmallImageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
		Me.ListViewSmallImageList.ImageSize = New System.Drawing.Size(32, 32)
		Me.ListViewSmallImageList.TransparentColor = System.Drawing.Color.Transparent
		'
		'TreeNodeImageList
		'
		Me.TreeNodeImageList.ImageStream = CType(resources.GetObject("TreeNodeImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
		Me.TreeNodeImageList.TransparentColor = System.Drawing.Color.Transparent
		Me.TreeNodeImageList.Images.SetKeyName(0, "ClosedFolder")
		Me.TreeNodeImageList.Images.SetKeyName(1, "OpenFolder")
		'
		'cmnuCopyMove
		'
		Me.cmnuCopyMove.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmnuCopy, Me.cmnuMove, Me.cmnuCopyMoveCancel})
		Me.cmnuCopyMove.Name = "cmnuCopyMove"
		Me.cmnuCopyMove.Size = New System.Drawing.Size(144, 70)
		'
		'cmnuCopy
		'
		Me.cmnuCopy.Name = "cmnuCopy"
		Me.cmnuCopy.Size = New System.Drawing.Size(143, 22)
		Me.cmnuCopy.Text = "&kopieren"
		'
		'cmnuMove
		'
		Me.cmnuMove.Name = "cmnuMove"
		Me.cmnuMove.Size = New System.Drawing.Size(143, 22)
		Me.cmnuMove.Text = "&verschieben"
		'
		'cmnuCopyMoveCancel
		'
		Me.cmnuCopyMoveCancel.Name = "cmnuCopyMoveCancel"
		Me.cmnuCopyMoveCancel.Size = New System.Drawing.Size(143, 22)
		Me.cmnuCopyMoveCancel.Text = "&abbrechen"
		'
		'cdlg2
		'
		Me.cdlg2.Filter = "JPG-Dateien|*.jpg;*.jpeg|Tif-Dateien|*.Tif|PCX-Dateien|*.PCX|PNG-Dateien|*.PNG"
		Me.AllowDrop = True
		Me.LabelEdit = True
		Me.LargeImageList = Me.ListViewLargeImageList
		Me.ShowItemToolTips = True
		Me.Size = New System.Drawing.Size(311, 329)
		Me.SmallImageList = Me.ListViewSmallImageList
		Me.cmnuCopyMove.ResumeLayout(False)
		Me.ResumeLayout(False)

	End Sub
	''' <summary>
	''' Assigned as LargeImageList with 256x256, 32-bit images. The small list uses 32x32.
	''' </summary>
	Public WithEvents ListViewLargeImageList As System.Windows.Forms.ImageList
	Public WithEvents ListViewSmallImageList As System.Windows.Forms.ImageList
	Protected WithEvents Timer1 As System.Windows.Forms.Timer
	Protected WithEvents TimerLV As System.Windows.Forms.Timer

	''' <summary>
	''' Folder icons come from resources, keyed "ClosedFolder" and "OpenFolder".
	''' </summary>
	Public WithEvents TreeNodeImageList As System.Windows.Forms.ImageList
	Protected WithEvents cmnuCopyMove As System.Windows.Forms.ContextMenuStrip
#End Region

#Region "Events"

	Public Event StartViewer As StartViewerEventHandler
	Public Event SelectFolder As SelectFolderEventHandler
	Public Event CopyOrMoveFiles As CopyOrMoveFilesEventHandler
	Public Event DeleteFiles As DeleteFilesEventHandler
	Public Event FileSaved As FileSavedEventHandler
	Public Event FileLoaded As FileLoadedEventHandler
	Public Event ColumnSorted As ColumnSortedEventHandler

	Public Event CloseAllOpenFiles As CloseAllOpenFilesEventHandler


#End Region

#Region "Properties"
	<DebuggerStepThrough()> _
	Protected Overloads Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
		' Static locals keep the previous message and the repeat count across calls, so identical
		' consecutive scroll messages can be spotted.
		Static m_previous_message As System.Windows.Forms.Message
		Static m_iMsgCount As Integer
		Dim bDontTrack As Boolean

		Try
			Select Case m.Msg
				' WM_PAINT and WM_MOUSEWHEEL do nothing special here and go straight to the base
				' handler.
				Case WM.WM_PAINT
				Case WM.WM_MOUSEWHEEL
				Case WM.WM_HSCROLL, WM.WM_VSCROLL, WM.SBM_SETSCROLLINFO
					'=====================================
					' check for scroll
					'=====================================
					If m.WParam.ToInt32 <> 8 Then 'SB_ENDSCROLL
						_Scroll = m.WParam.ToInt32
						If VirtualMode Or LoadPicsOnScroll Then	 'Es sollte nur ein Scroll Event betrachtet werden
							' Message equality compares handle, id, WParam and LParam. A first
							' message sets the count to 0 and each identical repeat adds 1, so the
							' seventh identical message in a row reaches 6 and is dropped. A
							' _Scroll of 0 always resets the count.
							If _Scroll > 0 AndAlso m_previous_message = m Then m_iMsgCount += 1 Else m_iMsgCount = 0
							' A dropped message never reaches MyBase.WndProc, so the list does not
							' scroll for it.
							If m_iMsgCount > 5 Then bDontTrack = True
						End If
					Else	 ' Endscroll event durchgekommen
						' -1 marks that no scroll is in progress.
						_Scroll = -1
						OnScrollFinished(False)
					End If


				Case Else
			End Select


			' Finally, let the base control do the work
			If Not bDontTrack Then MyBase.WndProc(m)
		Catch ex As Exception
			' Errors are logged and not rethrown. The Finally block still records the message.
			clsErrorHandling.HandleError(ex, "ucPictureListview.WndProc")
		Finally
			' Every message is recorded, not only scroll messages, so any message in between
			' breaks a run of repeats.
			m_previous_message = m
		End Try

	End Sub

	''' <summary>
	''' Because this Shadows the base property, the refresh only runs when the setter is called
	''' through this type. Setting View through a ListView reference skips OnScrollFinished.
	''' </summary>
	Public Shadows Property View() As System.Windows.Forms.View
		Get
			Return MyBase.View
		End Get
		Set(ByVal Value As System.Windows.Forms.View)
			MyBase.View = Value
			OnScrollFinished(False)
		End Set
	End Property

	''' <summary>
	''' Shares its field with CheckRawItem, so the two properties always agree.
	''' </summary>
	Public Property blnCheckRawItems() As Boolean
		Get
			Return _blnCheckRawItems
		End Get
		Set(ByVal value As Boolean)
			_blnCheckRawItems = value
		End Set
	End Property
	Public Property ShowSubFolders() As Boolean
		Get
			Return _ShowSubfolders
		End Get
		Set(ByVal Value As Boolean)
			_ShowSubfolders = Value
		End Set
	End Property
	Public Property FolderPreview() As Boolean
		Get
			Return _blnFolderPreview
		End Get
		Set(ByVal Value As Boolean)
			_blnFolderPreview = Value
		End Set
	End Property
	''' <summary>
	''' Same field as blnDontGetPicturesOnScroll.
	''' </summary>
	Public Property DontGetPicturesOnScroll() As Boolean
		Get
			Return _blnDontGetPicturesOnScroll
		End Get
		Set(ByVal Value As Boolean)
			_blnDontGetPicturesOnScroll = Value
		End Set
	End Property
	Public Property NumberCount() As Integer
		Get
			Return _NumberCount
		End Get
		Set(ByVal Value As Integer)
			_NumberCount = Value
		End Set
	End Property
	''' <summary>
	''' Any assignment resets NumberCount to 1, whatever the value.
	''' </summary>
	Public Property Number() As Boolean
		Get
			Return _blnNumber
		End Get
		Set(ByVal value As Boolean)
			_NumberCount = 1
			_blnNumber = value
		End Set
	End Property

	''' <summary>
	''' Read-only view of the flag that blnIsSorting also sets.
	''' </summary>
	Public ReadOnly Property isSorting() As Boolean
		Get
			Return _BLNisSorting
		End Get
	End Property
	Public ReadOnly Property colUnsavedItems() As clsCol.clsColCheckedItems
		Get
			Return _colUnsavedItems
		End Get
	End Property

	Public Property CheckRawItem() As Boolean
		Get
			Return _blnCheckRawItems
		End Get
		Set(ByVal value As Boolean)
			_blnCheckRawItems = value
		End Set
	End Property

	Public ReadOnly Property SelLVItemIndex() As Integer
		Get
			If _SelLVItem Is Nothing Then Return -1 Else Return _SelLVItem.Index
		End Get
	End Property

	''' <summary>
	''' Owner drawing is on only when loading on scroll outside virtual mode. If VirtualMode changes
	''' later, OwnerDraw is not recomputed until this is set again.
	''' </summary>
	Public Property LoadPicsOnScroll() As Boolean
		Get
			Return _LoadPicsOnScroll
		End Get
		Set(ByVal Value As Boolean)
			_LoadPicsOnScroll = Value
			If Not VirtualMode Then
				OwnerDraw = _LoadPicsOnScroll
			Else
				OwnerDraw = False
			End If

		End Set
	End Property
	Public Property Scroll() As Integer
		Get
			Return _Scroll
		End Get
		Set(ByVal Value As Integer)
			_Scroll = Value
		End Set
	End Property
	Public Property blnIsSorting() As Boolean
		Get
			Return _BLNisSorting
		End Get
		Set(ByVal Value As Boolean)
			_BLNisSorting = Value
		End Set
	End Property
	Public Property blnDontGetPicturesOnScroll() As Boolean
		Get
			Return _blnDontGetPicturesOnScroll
		End Get
		Set(ByVal Value As Boolean)
			_blnDontGetPicturesOnScroll = Value
		End Set
	End Property
	''' <summary>
	''' The value is mirrored into a class-level clsGrafics member, which affects every instance.
	''' </summary>
	Public Property SaveRawThumbs() As Boolean
		Get
			Return _SaveRawThumbs
		End Get
		Set(ByVal Value As Boolean)
			_SaveRawThumbs = Value
			LibBrabeTro.clsGrafics.SaveRawThumbs = Value
		End Set
	End Property
	Public Property ShowRaw() As Boolean
		Get
			Return _ShowRaw
		End Get
		Set(ByVal Value As Boolean)
			_ShowRaw = Value
			LibBrabeTro.clsGrafics.ShowRaw = Value
		End Set
	End Property
	Public Property ThumbsFast() As Boolean
		Get
			Return _ThumbsFast
		End Get
		Set(ByVal Value As Boolean)
			_ThumbsFast = Value
			LibBrabeTro.clsGrafics.ThumbsFast = Value
		End Set
	End Property
	Public Property RawProgram() As String
		Get
			Return _RawProgram
		End Get
		Set(ByVal Value As String)
			' Empty clears the setting. Otherwise the file must exist, or the setter throws and
			' neither copy changes.
			If String.IsNullOrEmpty(Value) OrElse File.Exists(Value) Then
				LibBrabeTro.clsGrafics.RawProgram = Value
				_RawProgram = Value
			Else
				Throw New System.ApplicationException("Invalid Raw Program!")
			End If
		End Set
	End Property

	Public Property RawFastCommand() As String
		Get
			Return _RawFastCommand
		End Get
		Set(ByVal Value As String)

			' All three placeholders must appear, matched case-sensitively. For example, "conv
			' $RAWFiles $Thumb" lacks $Size and throws.
			If String.IsNullOrEmpty(Value) _
			OrElse (Value.IndexOf("$RAWFiles") > -1 AndAlso Value.IndexOf("$Size") > -1 AndAlso Value.IndexOf("$Thumb") > -1) _
			Then
				LibBrabeTro.clsGrafics.RawFastCommand = Value
				_RawFastCommand = Value
			Else
				Throw New System.ApplicationException("Invalid RAW Command")
			End If
		End Set
	End Property
	Public Property RawCommand() As String
		Get
			Return _RawCommand
		End Get
		Set(ByVal Value As String)
			' Uses the same placeholder rule as RawFastCommand.
			If String.IsNullOrEmpty(Value) OrElse (Value.IndexOf("$RAWFiles") > -1 AndAlso Value.IndexOf("$Size") > -1 AndAlso Value.IndexOf("$Thumb") > -1) Then
				_RawCommand = Value
				LibBrabeTro.clsGrafics.RawCommand = Value
			Else
				Throw New System.ApplicationException("Invalid RAW Command")
			End If
		End Set
	End Property
	Public Property RawExtension() As String
		Get
			Return _RawExtension
		End Get
		Set(ByVal Value As String)
			' Needs a leading dot plus at least one more character. ".raw" passes, while "." alone
			' (length 1) or "raw" throws.
			If String.IsNullOrEmpty(Value) OrElse (Value.Length > 1 AndAlso Value.Substring(0, 1) = ".") Then
				_RawExtension = Value
				LibBrabeTro.clsGrafics.RawExtension = Value
			Else
				Throw New System.ApplicationException("Invalid Raw Extension!")
			End If
		End Set
	End Property
	Public Property path() As String
		Get
			Return _Path
		End Get
		Set(ByVal Value As String)
			' ChangePath gets the old value and the unstripped new value before the field changes.
			ChangePath(_Path, Value)
			_Path = Value 'path checken
			' Only one trailing forward slash is removed, so "C:/pics/" becomes "C:/pics". A
			' trailing backslash stays.
			If Not String.IsNullOrEmpty(_Path) AndAlso _Path.Substring(_Path.Length - 1) = "/" Then _Path = _Path.Remove(_Path.Length - 1, 1)
		End Set
	End Property

	''' <summary>
	''' This Property defines the maximum threads used to generate thumbs
	''' </summary>
	Public Property MaxThreads() As Integer
		Get
			Return _maxThreads
		End Get
		Set(ByVal Value As Integer)
			_maxThreads = Value
		End Set
	End Property
	Public Property MultiThread() As Boolean
		Get
			Return _blnMultiThread
		End Get
		Set(ByVal Value As Boolean)
			_blnMultiThread = Value
		End Set
	End Property
	Public ReadOnly Property SelLVItem() As ListViewItem
		Get
			' In virtual mode, an item that is no longer in myCache is reported as Nothing.
			If VirtualMode Then

				If myCache.Contains(_SelLVItem) Then
					Return _SelLVItem
				Else
					Return Nothing
				End If
			Else
				Return _SelLVItem
			End If

		End Get
	End Property
	''' <summary>
	''' Backed by _blnESC.
	''' </summary>
	Public Property Cancel() As Boolean
		Get
			Return _blnESC
		End Get
		Set(ByVal Value As Boolean)
			_blnESC = Value
		End Set
	End Property

	''' <summary>
	''' Call Invoke to update the illustration and selection in the listview
	''' </summary>
	Public Overridable Property SelImagePath() As String
		Get
			Return _SelImagePath
		End Get

		Set(ByVal Value As String)
			If Not String.IsNullOrEmpty(Value) Then

				'path ist manchmal noch leer und löst änderung in _SelLVitem aus
				SetSelImagePath(Value)
			End If
		End Set

	End Property
	Protected Sub SetSelImagePath(ByVal value As String)
		ClsGlobal.gStatus = "ucPictureListview.SetSelImagePath path: " & value
		' First, check wether we are accessing the control from
		' another thread than the one it has been created in.
		'=====================================================
		If Me.InvokeRequired Then
			Dim d As New SetTextCallback(AddressOf SetSelImagePath)
			Me.Invoke(d, New Object() {value})
		Else

			_blnDontDrawVirtualLVItem = True
			' SelectFolder is raised synchronously before the item lookup, so its handlers run
			' first.
			If path <> System.IO.Path.GetDirectoryName(value) Then
				RaiseEvent SelectFolder(Me, New SelectFolderEventArgs(System.IO.Path.GetDirectoryName(value)))
			End If

			If VirtualMode Then
				' Items(value) looks the item up by key, i.e. the item's Name.
				If myCache.Contains(value) Then
					_SelLVItem = Items(value)
				Else
					_SelLVItem = Nothing
				End If
			Else
				' The key lookup returns Nothing when no item matches.
				_SelLVItem = Items.Item(value)
			End If

			_blnDontDrawVirtualLVItem = False
			' When no item was found, the overload does nothing and _SelImagePath keeps its
			' previous value.
			SetSelImagePath(_SelLVItem)

		End If
	End Sub

	''' <summary>
	''' Works on the _SelLVItem field. LVitem only supplies the Name, and the only call shown passes
	''' that same field.
	''' </summary>
	Protected Sub SetSelImagePath(ByVal LVitem As ListViewItem)
		If Not Me._SelLVItem Is Nothing Then
			Me._SelLVItem.Selected = True
			If VirtualMode Then
				'***********************************************************************
				' For virtual listviews, it's sufficient to update the previously and
				' currently selected item
				'***********************************************************************
				Me._SelLVItem.EnsureVisible()
				' With the same start and end index only this item is redrawn. False repaints it
				' now instead of just invalidating it.
				If Me._SelLVItem.Index > -1 Then	' Reload Thumbnail of selected Image 
					RedrawItems(Me._SelLVItem.Index, Me._SelLVItem.Index, False)
				End If
			Else
				Me._SelLVItem.EnsureVisible()

			End If

			' The stored path is the item's Name, the same key used in the lookup.
			Me._SelImagePath = LVitem.Name
			OnScrollFinished(False)

		End If
	End Sub
	Public Property Application() As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase
		Get
			Return Me._Application
		End Get
		Set(ByVal Value As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase)
			Me._Application = Value
		End Set
	End Property
	''' <summary>
	''' Returns the shared instance, so callers can change its contents.
	''' </summary>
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


#End Region

End Class
