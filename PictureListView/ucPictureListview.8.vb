' Extends the Windows Forms ListView into a picture list with 256- and 32-pixel image lists, a
' copy/move/cancel context menu and a save dialog for image files. WndProc watches vertical scroll
' messages: in virtual mode or when pictures load on scroll, a long run of identical scroll
' messages is dropped, and the end of a scroll calls OnScrollFinished. Most properties only store
' a backing field, but the raw-image settings are checked first and then copied onto clsGrafics.
' SetSelImagePath moves to the UI thread, raises SelectFolder when the image lies in another
' folder, looks the item up by its path key and hands it to another SetSelImagePath overload.
Imports System.Collections.ObjectModel
Imports LibBrabeTro
Imports LibBrabeTro.clsCol

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ucPictureListview
    Inherits System.Windows.Forms.ListView
    Implements LibBrabeTro.IFrmLang

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Try/Finally makes sure the base Dispose still runs even if disposing the designer
        ' components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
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
        Me.cdlg2 = New System.Windows.Forms.SaveFileDialog()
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
        '
        'ucPictureListview
        '
        Me.AllowDrop = True
        Me.LabelEdit = True
        Me.LargeImageList = Me.ListViewLargeImageList
        Me.ShowItemToolTips = True
        Me.Size = New System.Drawing.Size(311, 329)
        Me.SmallImageList = Me.ListViewSmallImageList
        Me.cmnuCopyMove.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Protected _colChecked As New clsColCheckedItems
    ''' <summary>
    ''' The colUnsavedItems property exposes this collection read-only; it has the same type as
    ''' _colChecked but is a separate instance.
    ''' </summary>
    Protected _colUnsavedItems As New clsColCheckedItems

    Protected _myCache As New clsColLVItems

    Protected _colSelected As New clsColLVItems

    Private _tmpImages As New Specialized.StringCollection


    '***
    'since a virtual ListView seems to call the ListView_RetrieveVirtualItem event 
    'also when the ItemCheck event is thrown I need to prevent drawing the Listview item
    '***

    ' These constants allow us to manipulate the scroll bars
    Private Const SB_VERT As Integer = &H1

    'Events declaration

    Public Sub New()
        InitializeComponent()
        SetUpListViewColumns()
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Const WM_VSCROLL As Integer = &H115
        Const WM_MOUSEWHEEL As Integer = &H20A
        Const SB_ENDSCROLL As Integer = 8

        ' When this is set, the message is not passed to the base ListView, so that scroll step is
        ' neither scrolled nor painted.
        Dim blnDoNotPaintPics As Boolean
        ' VB Static locals in an instance method keep their value between calls for this control,
        ' so the previous message and the run length survive from one scroll message to the next.
        Static PreviousMessage As System.Windows.Forms.Message
        Static ScrollCount As Integer

        Try
            Try

                Select Case m.Msg
                    ' Message 15 and WM_MOUSEWHEEL match empty cases, so they get no special
                    ' handling and go straight to base processing.
                    Case 15
                    Case WM_MOUSEWHEEL
                    ' Message &HE9 gets the same handling as WM_VSCROLL.
                    Case WM_VSCROLL, &HE9
                        ' The whole WParam is compared with SB_ENDSCROLL (8); when it equals 8,
                        ' _Scroll becomes -1 and OnScrollFinished(False) runs.
                        If m.WParam.ToInt32 <> SB_ENDSCROLL Then
                            _Scroll = m.WParam.ToInt32
                            If Me.VirtualMode OrElse Me.LoadPicsOnScroll Then
                                ' Message equality compares the message, window handle, WParam and
                                ' LParam. The first message of a run resets ScrollCount to 0 and
                                ' each identical follower adds 1, so the seventh identical message
                                ' in a row makes the count 6 and it and later repeats are dropped.
                                ' A WParam of 0 always resets the count.
                                If _Scroll > 0 AndAlso PreviousMessage = m Then
                                    ScrollCount += 1

                                Else
                                    ScrollCount = 0

                                End If
                                If ScrollCount > 5 Then
                                    blnDoNotPaintPics = True
                                End If
                            End If
                        Else
                            _Scroll = -1
                            OnScrollFinished(False)
                        End If
                End Select
                If Not blnDoNotPaintPics Then
                    MyBase.WndProc(m)
                End If
            Catch ex As Exception
                ' Errors are reported and swallowed, and the Finally block still records the
                ' message as the previous one.
                clsErrorHandling.HandleError(ex, "ucPictureListview.WndProc")
            End Try
        Finally
            'Set previous message to current message - 
            'Finally block executes AFTER return of the procedure
            PreviousMessage = m
        End Try
    End Sub

    ''' <summary>
    ''' Declared Overloads rather than Overrides, so code that sets View through a plain ListView
    ''' reference changes the base view without calling OnScrollFinished.
    ''' </summary>
    Public Overloads Property View() As System.Windows.Forms.View
        Get
            View = MyBase.View
        End Get
        Set(ByVal value As System.Windows.Forms.View)
            MyBase.View = value
            Me.OnScrollFinished(False)
        End Set
    End Property

    ''' <summary>
    ''' Shares its backing field with CheckRawItem; isSorting/blnIsSorting and
    ''' DontGetPicturesOnScroll/blnDontGetPicturesOnScroll are also pairs over one field.
    ''' </summary>
    Property blnCheckRawItems() As Boolean
        Get
            Return _blnCheckRawItems
        End Get
        Set(ByVal value As Boolean)
            _blnCheckRawItems = value
        End Set
    End Property

    'Gibt an ob sich das Listview auf einer Ordnerauswahl oder einem Usercontrol befindet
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
        Set(ByVal value As Integer)
            _NumberCount = value
        End Set
    End Property

    Public Property Number() As Boolean
        Get
            Return _blnNumber
        End Get
        Set(ByVal value As Boolean)
            ' Setting Number resets the counter to 1 whether the flag is being turned on or off.
            _NumberCount = 1
            _blnNumber = value
        End Set
    End Property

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
        Set(ByVal Value As Boolean)
            _blnCheckRawItems = Value
        End Set
    End Property

    Public ReadOnly Property SelLVItemIndex() As Integer
        Get
            ' Returns -1 when no item is selected, so callers can test the index without a null
            ' check.
            If _SelLVItem Is Nothing Then Return -1
            Return _SelLVItem.Index
        End Get
    End Property

    Public Property LoadPicsOnScroll() As Boolean
        Get
            Return _LoadPicsOnScroll
        End Get
        Set(ByVal Value As Boolean)
            _LoadPicsOnScroll = Value
            ' Owner drawing follows LoadPicsOnScroll only outside virtual mode; this is checked
            ' only when the property is set, so a later change of VirtualMode does not update
            ' OwnerDraw.
            If VirtualMode Then
                OwnerDraw = False
            Else
                OwnerDraw = _LoadPicsOnScroll
            End If
        End Set
    End Property

    Public Property Scroll() As Integer
        Get
            Scroll = _Scroll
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

    Public Property SaveRawThumbs() As Boolean
        Get
            Return _SaveRawThumbs
        End Get
        Set(ByVal Value As Boolean)
            _SaveRawThumbs = Value
            ' The value is set on clsGrafics itself rather than on an instance, so the setting is
            ' shared with every use of that class.
            clsGrafics.SaveRawThumbs = Value
        End Set
    End Property

    Public Property ShowRaw() As Boolean
        Get
            Return _ShowRaw
        End Get
        Set(ByVal Value As Boolean)
            _ShowRaw = Value
            clsGrafics.ShowRaw = Value
        End Set
    End Property

    Public Property ThumbsFast() As Boolean
        Get
            Return _ThumbsFast
        End Get
        Set(ByVal Value As Boolean)
            _ThumbsFast = Value
            clsGrafics.ThumbsFast = Value
        End Set
    End Property

    Public Property RawProgram() As String
        Get
            Return _RawProgram
        End Get
        Set(ByVal value As String)
            ' Null, empty or the path of an existing file is accepted; anything else throws and
            ' leaves both the field and clsGrafics unchanged.
            If String.IsNullOrEmpty(value) OrElse IO.File.Exists(value) Then
                clsGrafics.RawProgram = value
                _RawProgram = value
            Else
                Throw New ApplicationException("Invalid Raw Program!")
            End If

        End Set
    End Property

    Public Property RawFastCommand() As String
        Get
            Return _RawFastCommand
        End Get
        Set(ByVal value As String)
            ' A non-empty command must contain all three placeholders $RAWFiles, $Size and $Thumb,
            ' matched case-sensitively; for example "conv $RAWFiles $Size" has no $Thumb and is
            ' rejected.
            If String.IsNullOrEmpty(value) OrElse (value.IndexOf("$RAWFiles") > -1 AndAlso value.IndexOf("$Size") > -1 AndAlso value.IndexOf("$Thumb") > -1) Then
                clsGrafics.RawFastCommand = value
                _RawFastCommand = value
            Else
                Throw New ApplicationException("Invalid RAW Command")
            End If

        End Set
    End Property

    Public Property RawCommand() As String
        Get
            Return _RawCommand
        End Get
        Set(ByVal value As String)
            ' Same placeholder rule as RawFastCommand, but this value is stored in the field
            ' before it is copied to clsGrafics.
            If String.IsNullOrEmpty(value) OrElse (value.IndexOf("$RAWFiles") > -1 AndAlso value.IndexOf("$Size") > -1 AndAlso value.IndexOf("$Thumb") > -1) Then
                _RawCommand = value
                clsGrafics.RawCommand = value
            Else
                Throw New ApplicationException("Invalid RAW Command")
            End If
        End Set
    End Property


    Public Property RawExtension() As String
        Get
            Return _RawExtension
        End Get
        Set(ByVal value As String)
            ' A non-empty extension needs a leading dot and at least one more character: ".CR2"
            ' passes, while "." or "CR2" throws.
            If String.IsNullOrEmpty(value) OrElse (value.Length > 1 AndAlso value.Substring(0, 1) = ".") Then
                _RawExtension = value
                clsGrafics.RawExtension = value
            Else
                Throw New ApplicationException("Invalid Raw Extension!")
            End If

        End Set
    End Property

    Public Property path() As String
        Get
            Return _Path
        End Get
        Set(ByVal Value As String)
            ' ChangePath gets the old path and the raw new value before the field changes, so it
            ' sees any trailing "/" that is stripped afterwards; "C:/pics/" is stored as
            ' "C:/pics", but a trailing backslash is kept.
            ChangePath(_Path, Value)
            _Path = Value
            If Not String.IsNullOrEmpty(_Path) AndAlso _Path.Substring(_Path.Length - 1) = "/" Then
                _Path = _Path.Remove(_Path.Length - 1, 1)
            End If
        End Set
    End Property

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
            ' In virtual mode the stored item is returned only while the cache still holds it,
            ' otherwise Nothing.
            If Me.VirtualMode Then
                If myCache.Contains(Me._SelLVItem) Then
                    Return _SelLVItem
                Else
                    Return Nothing
                End If
            Else
                Return _SelLVItem
            End If

        End Get
    End Property

    Public Property Cancel() As Boolean
        Get
            Return _blnESC
        End Get
        Set(ByVal Value As Boolean)
            _blnESC = Value
        End Set
    End Property

    Public Overridable Property SelImagePath() As String
        Get
            Return _SelImagePath
        End Get
        Set(ByVal value As String)
            ' Null or empty values are ignored, so the earlier selection stays.
            If Not String.IsNullOrEmpty(value) Then SetSelImagePath(value)
        End Set
    End Property

    Protected Sub SetSelImagePath(ByVal value As String)
        ClsGlobal.gStatus = "ucPictureListview.SetSelImagePath path: " & value


        ' Invoke runs the same method synchronously on the control's thread, and the else branch
        ' then does the work there.
        If Me.InvokeRequired Then
            Dim callback As New SetTextCallback(AddressOf SetSelImagePath)
            Me.Invoke(callback, New Object() {value})
        Else

            _blnDontDrawVirtualLVItem = True
            ' Plain string comparison: the folder of the new image is compared with the stored
            ' path, and SelectFolder is raised with that folder when they differ.
            If path <> IO.Path.GetDirectoryName(value) Then
                RaiseEvent SelectFolder(Me, New SelectFolderEventArgs(IO.Path.GetDirectoryName(value)))
            End If
            If Me.VirtualMode Then
                ' The image path is also the item key. In virtual mode the key lookup runs only
                ' when the cache holds the path; in normal mode a missing key leaves _SelLVItem as
                ' Nothing.
                If Me.myCache.Contains(value) Then
                    Me._SelLVItem = Me.Items(value)
                Else
                    Me._SelLVItem = Nothing
                End If

            Else
                Me._SelLVItem = Me.Items(value)
            End If

            _blnDontDrawVirtualLVItem = False
            ' Passes the found item, which may be Nothing, to the SetSelImagePath overload that
            ' takes a list item.
            SetSelImagePath(Me._SelLVItem)


        End If

    End Sub

End Class
