' Shows one picture at a time from the main form's list view in a zoomable picture control, and
' lets the user step through the list, crop, edit, rotate, remove red eyes, save, delete, rename
' and mark pictures for printing. SetIndex picks the list item and skips folders and non-picture
' files, then GetImage resolves the item and its FTP settings and puts either the unsaved
' in-memory image (LVItemProps.Img) or the file into UcpB. Edits store their result as that
' in-memory image, record an undo step with AddToUndo, refresh the item in the list view and add
' it to the main form's unsaved items; enableCrop and enableMenus then switch the buttons between
' clip and undo mode. Full-screen mode hides the menus and uses timers to hide the cursor, hide
' the control panel and run a slide show. Closing by the user only hides the form, so the instance
' and its state are kept for the next LoadImage.
Imports System.IO
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal

Public Class frmViewer
    Implements LibBrabeTro.IFrmLang
    Const ClassName As String = "frmViewer"

    ''' <summary>
    ''' The list view item whose picture is shown; most handlers read its Name as the file path and
    ''' its Tag as LVItemProps. SetIndex and GetImage set it, and the save handlers set it when it
    ''' is still Nothing.
    ''' </summary>
    Private _SelLVItem As ListViewItem
    ''' <summary>
    ''' Position in the list view. When SetIndex walks off either end while skipping non-pictures,
    ''' it can leave this at -1 or at the item count.
    ''' </summary>
    Private _Index As Integer
    Private _SizeMode As PictureBoxSizeMode = PictureBoxSizeMode.Zoom
    ''' <summary>
    ''' Path of the picture last loaded from a file. GetImage clears it when it shows an unsaved
    ''' in-memory image, and mnuProperties_Click re-reads the file from here.
    ''' </summary>
    Private _PicPath As String = ""
    ''' <summary>
    ''' Scale factor shown in the caption, where 1 means 100 %; it is copied back from UcpB after
    ''' each fit or zoom.
    ''' </summary>
    Private _Scale As Single = 1
    ''' <summary>
    ''' Cut-out of the current selection as delivered by UcpB.PicSelected. Nothing means no
    ''' selection, which crop, copy and red-eye removal test for.
    ''' </summary>
    Private _SelectedImage As System.Drawing.Image
    Private _Selected As Boolean
    ''' <summary>
    ''' What a double-click opens the picture with: the marker "Default" for the shell association,
    ''' an application path taken from an Open-with item's Tag, or an empty string for nothing.
    ''' </summary>
    Private _OpenWithDefaultApp As String
    ''' <summary>
    ''' Name of the Open-with menu item chosen for double-click, compared with mnuDefaultApp.Name
    ''' and looked up among the mnuOpenWith drop-down items.
    ''' </summary>
    Private _OpenWithAutoMenu As String
    Private _frmMain As frmMain
    ''' <summary>
    ''' Timer seconds of the last time the full-screen panel was shown or hidden.
    ''' SetFullScreenTimers shows the panel again only after more than one second has passed.
    ''' </summary>
    Private _tLastFSPanelHide As Double
    ''' <summary>
    ''' Timer seconds of the last cursor show or hide, used for the same one-second throttle on the
    ''' cursor.
    ''' </summary>
    Private _tLastMouseHide As Double
    ''' <summary>
    ''' Tracks whether this form has hidden the cursor, so that Cursor.Hide and Cursor.Show calls
    ''' stay paired.
    ''' </summary>
    Private _CursorVisible As Boolean
    Private _SlideShowTimerMS As Integer
    Private _blnChanged As Boolean
    ''' <summary>
    ''' Set to end the slide show. TimerSlideShow_Tick clears it when it reads it and stops instead
    ''' of advancing.
    ''' </summary>
    Private _blnStopSlideShow As Boolean
    ''' <summary>
    ''' Selection rectangle from PicSelected; mnuRemoveRedEyes_Click draws the corrected patch back
    ''' onto the whole picture at this place.
    ''' </summary>
    Private _SelRectangle As Rectangle

    Friend Property SlideShowTimerMS() As Integer
        Get
            Return _SlideShowTimerMS
        End Get
        Set(ByVal value As Integer)
            ' Accepts 1 to 100000 ms, the range of the free value; any other value throws
            ' ApplicationException.
            If value > 0 And value <= 100000 Then
                ' All slide-show items are unchecked first, so exactly one item ends up checked:
                ' either a fixed item or the free value.
                UnCheckSlideShowMenus()
                _SlideShowTimerMS = value
                TimerSlideShow.Interval = value
                ' Menu items are named by their seconds; 500 ms is "mnuSlideShowSecs0", the 0,5
                ' item. Other values, such as 2500 ms, have no item and are shown as free value.
                Dim itm As ToolStripItem = mnuSlideShow.DropDownItems("mnuSlideShowSecs" & If(value = 500, "0", CStr(value / 1000)))
                If itm IsNot Nothing Then
                    CType(itm, System.Windows.Forms.ToolStripMenuItem).Checked = True
                Else
                    ' The free item shows the value in seconds with at most one decimal, using the
                    ' current culture's separator; 2500 ms appears as 2,5 or 2.5.
                    mnuSlideShowSecsFree.Text = GetLang("FreeValue", "Freier Wert", Me) & " " & (value / 1000).ToString("####.#")
                    mnuSlideShowSecsFree.Checked = True
                End If
            Else
                Throw New ApplicationException("Invalid Timer value!")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The main form whose list view, undo menus and save routines this viewer uses. It must be set
    ''' before any navigation, because GetLVItemCount and SetIndex dereference it.
    ''' </summary>
    Friend Property lFrmMain() As frmMain
        Get
            Return _frmMain
        End Get
        Set(ByVal value As frmMain)
            _frmMain = value
        End Set
    End Property

    Friend Property Index() As Integer
        Get
            Return _Index
        End Get
        Set(ByVal value As Integer)
            ' Clamps the requested index: with 5 items, 9 becomes 4 and -3 becomes -1; with no
            ' items, any value becomes -1. SetIndex may then move further to skip non-pictures.
            If value >= GetLVItemCount() Then value = GetLVItemCount() - 1
            If value < 0 Then value = -1
            SetIndex(value)
        End Set
    End Property

    Public Delegate Function GetLVItemCountCallBack() As Integer
    Public Delegate Sub IndexCallback(ByVal Index As Integer)
    Public Delegate Sub SetTextCallback(ByVal text As String)

    Private Function GetLVItemCount() As Integer
        ' In virtual mode the count is taken from the list view's myCache instead of Items.
        If Not _frmMain.Listview.VirtualMode Then
            Return _frmMain.Listview.Items.Count
        Else
            Return _frmMain.Listview.myCache.Count
        End If
    End Function

    Public Sub SetIndex(ByVal value As Integer)
        ' Runs itself again on the UI thread when it is called from another thread, because it
        ' touches controls.
        If Me.InvokeRequired Then
            Dim d As New IndexCallback(AddressOf SetIndex)
            Me.Invoke(d, New Object() {value})
        Else
            Dim lvi As ListViewItem
            ' The step between old and new index sets the skip direction, one item at a time. A
            ' jump from 2 to 7 that lands on a folder tries 8 next. A step of 0, as when the same
            ' index is assigned again, skips forward.
            Dim Increment As Integer = Math.Sign(value - _Index)
            _Index = value
            ' -1 means no picture: both navigation buttons are disabled and nothing is loaded.
            If _Index <> -1 Then
                Me.btnLeft.Enabled = True
                Me.btnRight.Enabled = True
                ' Walks from the new index in the chosen direction until it reaches a picture or
                ' leaves the range; if it leaves the range, _SelLVItem and the shown picture stay
                ' as they were.
                Do While _Index < GetLVItemCount() AndAlso _Index >= 0
                    lvi = _frmMain.Listview.GetItems(_Index)
                    ' An item is skipped when its name is an existing folder, its image index is
                    ' 1, or the extension of LVItemProps.Path is not in the list. The extension is
                    ' lowercased first, so ".JPG" is accepted.
                    If DirectoryExists(lvi.Name) OrElse lvi.ImageIndex = 1 OrElse ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm".IndexOf(System.IO.Path.GetExtension(DirectCast(lvi.Tag, LibBrabeTro.LVItemProps).Path).ToLower) = -1 Then
                        If Increment = 0 Then
                            If _Index < GetLVItemCount() Then
                                Increment = 1
                            ElseIf _Index >= 0 Then
                                Increment = -1
                            End If
                        End If
                        _Index += Increment
                    Else
                        _SelLVItem = lvi
                        ' Passing the item spares GetImage the lookup by path.
                        GetImage(DirectCast(_SelLVItem.Tag, LibBrabeTro.LVItemProps).Path, _SelLVItem, Nothing)
                        Exit Do
                    End If
                    If Increment = 0 Then Exit Do
                Loop
            Else
                btnLeft.Enabled = False
                btnRight.Enabled = False
            End If

            ' Button states after the walk: with 10 items, index 5 enables both buttons; index 0
            ' or -1 disables only Left; index 9 or 10 disables only Right. Only the first matching
            ' branch runs, so the other button keeps the state set above.
            If _Index > 0 AndAlso _Index < GetLVItemCount() - 1 Then
                btnLeft.Enabled = True
                btnRight.Enabled = True
            ElseIf _Index <= 0 Then
                btnLeft.Enabled = False
            ElseIf _Index >= GetLVItemCount() - 1 Then
                btnRight.Enabled = False
            End If
        End If
    End Sub

    Friend Property OpenWithautoMenu() As String
        Get
            Return _OpenWithAutoMenu
        End Get
        Set(ByVal value As String)
            ' Stores the name first and unchecks every Open-with item, so an empty value leaves no
            ' item checked.
            _OpenWithAutoMenu = value
            SetOpenWithMenuItemsUnchecked()
            If Not String.IsNullOrEmpty(value) Then
                If _OpenWithAutoMenu = Me.mnuDefaultApp.Name Then
                    Me.mnuDefaultApp.Checked = True
                    _OpenWithDefaultApp = "Default"
                Else
                    ' Other names are looked up among the Open-with drop-down items. The Tag of
                    ' the item found holds what UcpB_StartViewer passes to Process.Start. A name
                    ' that is not found changes nothing further.
                    Dim m As ToolStripMenuItem = DirectCast(Me.mnuOpenWith.DropDownItems(value), ToolStripMenuItem)
                    If m IsNot Nothing Then
                        m.Checked = True
                        _OpenWithDefaultApp = CStr(m.Tag)
                    End If
                End If
            End If
        End Set
    End Property

    Friend ReadOnly Property PicPath() As String
        Get
            Return _PicPath
        End Get
    End Property

    Public Sub Initlang(Optional ByVal Language As String = "") Implements LibBrabeTro.IFrmLang.Initlang
        ' A non-empty argument changes the global language before the form's texts are loaded.
        If Language <> "" Then LibBrabeTro.ClsGlobal.Language(True) = Language

        ClsGlobal.InitLang(Me, 0, "")
        Dim lang As String
        ' "Deutsch" gives "BrabeTro.chm", and "English" gives "BrabeTroEnglish.chm".
        If LibBrabeTro.ClsGlobal.Language(True) = "Deutsch" Then
            lang = "."
        Else
            lang = LibBrabeTro.ClsGlobal.Language(True) & "."
        End If
        Me.Help.HelpNamespace = "BrabeTro" & lang & "chm"
        ' Each GetLang call gets a resource key, a German default text and this form. The filter
        ' text keeps the description|pattern pairs that the file dialog expects.
        Me.cdlg1.Filter = GetLang("cdlg1Filter", "JPG-Dateien|*.jpg|Tif-Dateien|*.Tif|PCX-Dateien|*.PCX|PNG-Dateien|*.PNG", Me)
        ToolTip1.SetToolTip(Me.btnRotateRight, GetLang("btnRotateRightToolTip", "drehen rechts", Me))
        ToolTip1.SetToolTip(Me.btnRotateLeft, GetLang("btnRotateLeftToolTip", "drehen links", Me))
        ToolTip1.SetToolTip(Me.btnZoomMinus, GetLang("btnZoomMinusToolTip", "Zoom minus", Me))
        ToolTip1.SetToolTip(Me.btnZoomPlus, GetLang("btnZoomPlusToolTip", "Zoom plus", Me))
        ToolTip1.SetToolTip(Me.btnDelete, GetLang("btnDeleteToolTip", "löschen", Me))
        ToolTip1.SetToolTip(Me.btnFSClose, GetLang("btnFSCloseToolTip", "Menü schließen", Me))
        ToolTip1.SetToolTip(Me.btnFSExit, GetLang("btnFSExitToolTip", "schließen", Me))
        ToolTip1.SetToolTip(Me.btnFSLeft, GetLang("btnFSLeft", "zurück", Me))
        ToolTip1.SetToolTip(Me.btnFSRight, GetLang("btnFSRight", "vor", Me))
        ToolTip1.SetToolTip(Me.btnSlideShowStop, GetLang("btnSlideShowStop", "Stop", Me))
        ToolTip1.SetToolTip(Me.btnSlideShow, GetLang("btnSlideShow", "Diashow", Me))
    End Sub

    Friend Sub LoadImage(ByVal Index As Integer)
        gStatus = "frmViewer.LoadImage Start"
        ' Clears any selection and puts crop back into clip mode before the new picture is chosen,
        ' so no cut-out of the previous picture is kept.
        _Selected = False
        _SelectedImage = Nothing
        Me.UcpB.ResetSelection()
        enableCrop(False, False)
        enableMenus()
        Me.UcpB.SizeMode = _SizeMode
        ' Setting Index runs SetIndex, which skips non-pictures and calls GetImage; the
        ' zoom-to-fit that follows sizes the result to the window.
        Me.Index = Index
        btnZoom_Click(Me, New EventArgs)
        ' Undo and Redo here copy the main form's enabled state at the time of loading.
        Me.UndoToolStripMenuItem.Enabled = _frmMain.UndoToolStripMenuItem.Enabled
        Me.RedoToolStripMenuItem.Enabled = _frmMain.RedoToolStripMenuItem.Enabled
        Me.Show()
        gStatus = "frmViewer.LoadImage Finished"
    End Sub

    Public Delegate Sub GetImageCallBack(ByVal path As String, ByRef LVItem As ListViewItem)

    ''' <summary>
    ''' path may hold parts joined by '@'. The part before the first '@' is FileName, and the part
    ''' after the last one is parsed as a Uri; a local path without '@' serves as both and gives the
    ''' file scheme. LVItem is ByRef, so an item found by the lookup is handed back to the caller.
    ''' </summary>
    Friend Sub GetImage(ByVal path As String, Optional ByRef LVItem As ListViewItem = Nothing, Optional ByVal ftpProps As LibBrabeTro.clsFTPWebDav.FTPProps = Nothing)
        gStatus = "frmViewer.GetImage Start"
        If String.IsNullOrEmpty(path) Then Exit Sub
        Dim arrLVItem() As String
        arrLVItem = path.Split("@"c)
        Dim FileName As String = arrLVItem(0)
        Dim img As Image
        Dim Props As LibBrabeTro.LVItemProps
        ' new Uri throws for text that is neither an absolute URI nor a rooted path, before any of
        ' the checks below.
        Dim FileUri As System.Uri = New System.Uri(arrLVItem(arrLVItem.Length - 1))

        ' Nothing is loaded during shutdown or while the form is hidden.
        If Not gShutdown Then
            If String.IsNullOrEmpty(path) Then Exit Sub
            If Not Me.Visible Then Exit Sub
            ' If any of the controls used needs Invoke, the whole call is sent to the UI thread
            ' with path and LVItem.
            If Me.InvokeRequired OrElse UcpB.InvokeRequired OrElse chkPrint.InvokeRequired OrElse _frmMain.Listview.InvokeRequired Then
                Dim d As New GetImageCallBack(AddressOf GetImage)
                Me.Invoke(d, New Object() {path, LVItem})
            Else
                clsApi.ResetIdle()

                _Selected = False
                _SelectedImage = Nothing
                enableCrop(False, False)

                ' UcpB gets the main form's print relation when Fit to print is checked and 0
                ' otherwise; mnuFitToPrint_CheckedChanged applies the same rule.
                If mnuFitToPrint.Checked Then
                    UcpB.XYRelation = _frmMain.GetPrintRelation()
                Else
                    UcpB.XYRelation = 0
                End If
                gStatus = "frmViewer.GetImage GetItems"

                ' Without a given item, the list view is polled by path every 50 ms, with messages
                ' pumped in between, for at most 10 seconds of Timer time.
                If path IsNot Nothing AndAlso LVItem Is Nothing Then
                    Dim t0 As Double = Microsoft.VisualBasic.Timer
                    LVItem = _frmMain.Listview.GetItems(path)
                    Do While LVItem Is Nothing
                        System.Threading.Thread.Sleep(50)
                        ClsGlobal.DoEvents(0)
                        LVItem = _frmMain.Listview.GetItems(path)
                        If Microsoft.VisualBasic.Timer - t0 > 10 Then Exit Do
                    Loop
                    _SelLVItem = LVItem
                Else
                    _SelLVItem = LVItem
                End If

                ' If no item turns up, a warning is logged and the previous picture stays shown.
                If _SelLVItem Is Nothing Then
                    gLog.WriteEntry(GetLang("SelLVitemNothing", "Das zugehörige Element aus der Listenansicht konnte nicht gefunden werden!", "general") & " Path: " & path, TraceEventType.Warning)
                    Exit Sub
                End If

                ' In full-screen mode the list view's selection is not moved; SetFullScreen(False)
                ' brings it up to date once when full screen ends.
                If Not CBool(mnuFullScreen.Tag) Then _frmMain.Listview.SelImagePath = path

                gStatus = "frmViewer.GetImage LVItemProps"
                If _SelLVItem IsNot Nothing Then
                    Props = DirectCast(_SelLVItem.Tag, LibBrabeTro.LVItemProps)
                Else
                    Props = Nothing
                End If

                gStatus = "frmViewer.GetImage Set FTPProps"
                ' FTP settings are looked up only when there is no in-memory image and none were
                ' passed in, and only for ftp, http or https URIs. An FTP list item carries its
                ' own settings; a data list item gets them from the main form's tree by URI and
                ' file name.
                If Props Is Nothing OrElse Props.Img Is Nothing Then
                    If ftpProps Is Nothing Then
                        If FileUri.Scheme = System.Uri.UriSchemeFtp OrElse FileUri.Scheme = System.Uri.UriSchemeHttp OrElse FileUri.Scheme = System.Uri.UriSchemeHttps Then
                            If TypeOf (LVItem) Is prjFTP.clsPictureFTPListview.FTPLVItem Then
                                ftpProps = DirectCast(LVItem, prjFTP.clsPictureFTPListview.FTPLVItem).FTPProps
                            ElseIf TypeOf (LVItem) Is clsPPData.clsPictureDataListview.DataLVItem Then
                                ftpProps = _frmMain.clsTV.GetFtPProps(FileUri, FileName)
                            End If
                        End If
                    End If
                End If
                gStatus = "frmViewer.GetImage Set UCPB.Image"
                ' Four cases, in this order: the unsaved in-memory image in LVItemProps.Img; a
                ' supported picture file that exists locally or remotely; a local folder or an FTP
                ' entry, shown with its list icon; anything else, shown with the delete image.
                If Props IsNot Nothing AndAlso Props.Img IsNot Nothing Then
                    Try
                        img = Props.Img
                        Dim Width As Integer = img.Width
                        UcpB.Image = img
                        UcpB.path = _SelLVItem.Name
                        ' An in-memory image counts as selected and puts crop into undo mode.
                        ' _PicPath is cleared because the shown pixels are not the file's.
                        _Selected = True
                        enableCrop(True, True)
                        _PicPath = ""
                    Catch ex As InvalidOperationException
                    Catch ex As Exception
                        MsgBox(GetLang("InvalidPicture", "Ungültiges Bild!", "general") & vbNewLine & ex.Message)
                    End Try
                ElseIf ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(System.IO.Path.GetExtension(path).ToLower & ".") <> -1 AndAlso ((FileUri.Scheme = System.Uri.UriSchemeFile AndAlso File.Exists(path)) OrElse (ftpProps IsNot Nothing AndAlso ftpProps.extFileInfo.FileType = LibBrabeTro.clsFTPWebDav.ExtFileInfo.ExtFileType.File)) Then
                    gStatus = "frmViewer.GetImage Load UCPB " & path
                    ' UcpB loads the file itself and is given the item and the FTP settings for
                    ' remote paths.
                    UcpB.Load(path, LVItem, ftpProps)
                    ClsGlobal.DoEvents(0)
                    If Not String.IsNullOrEmpty(path) Then
                        _PicPath = path
                    End If
                    enableCrop(False, False)
                ElseIf (FileUri.Scheme = System.Uri.UriSchemeFile AndAlso DirectoryExists(path)) OrElse (FileUri.Scheme = System.Uri.UriSchemeFtp) Then
                    ' The list view's icon for the item is shown in place of a picture.
                    UcpB.Image = _SelLVItem.ImageList.Images(_SelLVItem.ImageIndex)

                    enableCrop(False, False)
                Else
                    UcpB.Image = My.Resources.delete
                    enableCrop(False, False)
                End If

                gStatus = "frmViewer.GetImage SetPrints"
                ' Outside virtual mode chkPrint copies the item's print mark. Setting chkPrint and
                ' nudPrints fires their change handlers, which write back to the item; a stored
                ' Number of 0 is shown as 1 and, if the control's value changes, is stored as 1.
                If _SelLVItem IsNot Nothing Then
                    If Not _frmMain.Listview.VirtualMode Then chkPrint.Checked = _SelLVItem.Checked
                    If chkPrint.Checked Then
                        nudPrints.Enabled = True
                        Dim Number As Integer = DirectCast(_SelLVItem.Tag, LibBrabeTro.LVItemProps).Number
                        If Number = 0 Then Number = 1
                        nudPrints.Value = Number
                    Else
                        nudPrints.Enabled = False
                    End If
                End If
                ' The scale that UcpB chose while loading goes into the caption.
                _Scale = UcpB.Scale
                SetfrmCaption(path)
                enableMenus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the caption from the item name or path, the scale and the file's last write and
    ''' access times. The static pair caches the time text: it is read again only when the path
    ''' changes and is an existing local file; otherwise the text from the last read is kept. A
    ''' scale of 0.255 gives "25.5%".
    ''' </summary>
    Friend Sub SetfrmCaption(ByVal path As String)
        Static LastPath As String
        Static FileInfoText As String
        Try
            If Not String.IsNullOrEmpty(path) AndAlso LastPath <> path AndAlso File.Exists(path) Then
                Dim fi As FileSystemInfo = New FileInfo(path)
                FileInfoText = GetLang("LastChange", "Letzte Änderung: ", Me) & fi.LastWriteTime.ToString() & " " & GetLang("LastAccess", "Letzter Zugriff: ", Me) & fi.LastAccessTime.ToString()
            End If
            Me.Text = If(_SelLVItem IsNot Nothing, _SelLVItem.Name, path) & " " & (_Scale * 100).ToString("###.#") & "% " & FileInfoText
            LastPath = path
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Flip is enabled only while an unsaved in-memory image exists. Copy follows whether UcpB
    ''' shows a picture; without a current item, Copy keeps its state.
    ''' </summary>
    Private Sub enableMenus()
        mnuFlipHoriz.Enabled = False
        mnuFlipVert.Enabled = False
        If _SelLVItem IsNot Nothing Then
            Dim LVItemProps As LibBrabeTro.LVItemProps = DirectCast(_SelLVItem.Tag, LibBrabeTro.LVItemProps)
            If LVItemProps IsNot Nothing AndAlso LVItemProps.Img IsNot Nothing Then
                mnuFlipHoriz.Enabled = True
                mnuFlipVert.Enabled = True
            End If
            If Me.UcpB.Image IsNot Nothing Then
                Me.mnuCopy.Enabled = True
            Else
                Me.mnuCopy.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' enable turns Clip and Crop on or off. Undo switches both to undo mode, marked by the Tag
    ''' "Undo" that mnuClip_Click reads, but only while the item's file still exists locally or on
    ''' the server; otherwise both are disabled. Without Undo, both go back to clip mode with an
    ''' empty Tag. blnEdit changes only the menu text, to the edit variant.
    ''' </summary>
    Private Sub enableCrop(ByVal enable As Boolean, ByVal Undo As Boolean, Optional ByVal blnEdit As Boolean = False)
        gStatus = "frmViewer.enableCrop Enable: " & CStr(enable) & " Undo: " & CStr(Undo)
        Me.mnuClip.Enabled = enable
        Me.btnCrop.Enabled = enable
        If Undo Then
            If _SelLVItem IsNot Nothing Then
                Dim arrLVItem() As String
                arrLVItem = _SelLVItem.Name.Split("@"c)
                ' The part after the last '@' of the item name decides between local and remote,
                ' as in GetImage.
                Dim FileUri As System.Uri = New System.Uri(arrLVItem(arrLVItem.GetUpperBound(0)))
                If (FileUri.Scheme = System.Uri.UriSchemeFile AndAlso File.Exists(_SelLVItem.Name)) OrElse ((FileUri.Scheme <> System.Uri.UriSchemeFile) AndAlso clsFTPWebDav.FileExists(DirectCast(_SelLVItem, prjFTP.clsPictureFTPListview.FTPLVItem).FTPProps, "")) Then
                    If Not blnEdit Then
                        Me.mnuClip.Text = GetLang("UndoClip", "Zuschneiden/Edit Rückgängig", Me)
                        Me.mnuClip.Tag = "Undo"
                        Me.btnCrop.Text = GetLang("UndoClipShort", "Rückgängig", Me)
                        Me.btnCrop.Tag = "Undo"
                    Else
                        Me.mnuClip.Text = GetLang("UndoEdit", "Edit Rückgängig", Me)
                        Me.mnuClip.Tag = "Undo"
                        Me.btnCrop.Text = GetLang("UndoClipShort", "Rückgängig", Me)
                        Me.btnCrop.Tag = "Undo"
                    End If
                Else
                    Me.mnuClip.Enabled = False
                    Me.btnCrop.Enabled = False
                End If
            End If
        Else
            Me.mnuClip.Text = GetLang("Clip", "Zuschneiden", Me)
            Me.mnuClip.Tag = ""
            Me.btnCrop.Text = GetLang("Clip", "Zuschneiden", Me)
            Me.btnCrop.Tag = ""
        End If
    End Sub

    ''' <summary>
    ''' Serves both the normal and the full-screen Left button. The Index setter may skip
    ''' non-pictures, so the new index can be more than one step back. The full-screen timers are
    ''' restarted, so the panel and the cursor stay visible after a click.
    ''' </summary>
    Private Sub btnLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLeft.Click, btnFSLeft.Click
        If Index > 0 Then Index -= 1
        If Index = 0 Then
            btnLeft.Enabled = False
            btnFSLeft.Enabled = False
        End If
        If GetLVItemCount() > 1 Then
            btnRight.Enabled = True
            btnFSRight.Enabled = True
        End If
        SetFullScreenTimers()
    End Sub

    ''' <summary>
    ''' Counterpart of btnLeft_Click for the Right buttons; Left is enabled again once the index is
    ''' above 0.
    ''' </summary>
    Private Sub btnRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRight.Click, btnFSRight.Click
        If Index < GetLVItemCount() - 1 Then Index += 1
        If Index = GetLVItemCount() - 1 Then
            btnRight.Enabled = False
            btnFSRight.Enabled = False
        End If
        If Index > 0 Then
            btnLeft.Enabled = True
            btnFSLeft.Enabled = True
        End If
        SetFullScreenTimers()
    End Sub

    ''' <summary>
    ''' Outside virtual mode the check is copied onto the list item. The print count is enabled, and
    ''' a stored 0 is shown as 1.
    ''' </summary>
    Private Sub chkPrint_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPrint.CheckedChanged
        If Not _frmMain.Listview.VirtualMode Then _SelLVItem.Checked = Me.chkPrint.Checked
        If Me.chkPrint.Checked Then
            Me.nudPrints.Enabled = True
            Dim Number As Integer = DirectCast(_SelLVItem.Tag, LibBrabeTro.LVItemProps).Number
            If Number = 0 Then Number = 1
            nudPrints.Value = Number
        Else
            Me.nudPrints.Enabled = False
        End If
    End Sub

    Private Sub mnuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDelete.Click


        ' Only Yes deletes; No and Cancel do nothing.
        Dim Answer As MsgBoxResult = MsgBox(String.Format(GetLang("ReallyDeleteFile", "Möchten Sie die Datei {0} wirlich löschen?", Me), _SelLVItem.Name), MsgBoxStyle.YesNoCancel)
        If Answer = MsgBoxResult.Yes Then
            Dim path As String = _SelLVItem.Name
            ' A local file is not removed but renamed to the backup name from GetBackPath, and
            ' AddToUndo records both names with the Delete action.
            If System.IO.File.Exists(path) Then
                Dim NewPath As String = GetBackPath(path)
                gDelete = True
                ' The stream that UcpB keeps on the file is closed and released before the rename,
                ' so the viewer holds no handle on the file.
                If UcpB.Stream IsNot Nothing Then
                    UcpB.Stream.Close()
                    UcpB.Stream = Nothing
                End If
                ' RenameFile takes only a file name, so the file stays in its folder and gets the
                ' file name part of NewPath.
                My.Computer.FileSystem.RenameFile(path, System.IO.Path.GetFileName(NewPath))
                AddToUndo(path, NewPath, GetLang("Delete", "Löschen", "general"), clsUndo.EnumActionType.Delete, _SelLVItem, _SelLVItem.Name, Nothing, False, Nothing, "")
                ClsGlobal.DoEvents(0)
                ' Assigning the same index again runs SetIndex with a step of 0, which shows the
                ' picture now at that index or the next picture after it.
                Me.Index = Me.Index
            Else
                ' Anything not found as a local file, such as a remote item, is passed to the list
                ' view's DeleteLVItemAndAddToUndo.
                If _SelLVItem IsNot Nothing Then
                    frmMain.Listview.DeleteLVItemAndAddToUndo(_SelLVItem, Nothing)
                    Me.Index = Me.Index
                End If
            End If
        End If
    End Sub

    Private Sub mnuRotateRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRotateRight.Click, btnRotateRight.Click
        RotateFlipImage(_SelLVItem, RotateFlipType.Rotate90FlipNone, -1, Nothing)
    End Sub

    Private Sub mnuRotateLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRotateLeft.Click, btnRotateLeft.Click
        RotateFlipImage(_SelLVItem, RotateFlipType.Rotate270FlipNone, -1, Nothing)
    End Sub

    Private Sub UndoToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UndoToolStripMenuItem.Click
        _frmMain.UndoToolStripMenuItem_Click(sender, e)
    End Sub

    Private Sub RedoToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RedoToolStripMenuItem.Click
        _frmMain.RedoToolStripMenuItem_Click(sender, e)
    End Sub

    ''' <summary>
    ''' The idle-reset timer runs only while presentation mode is checked; this is checked again
    ''' each time the window is activated.
    ''' </summary>
    Private Sub frmViewer_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If Me.mnuPresentation.Checked Then
            Me.TimerResetIdle.Start()
        Else
            Me.TimerResetIdle.Stop()
        End If
    End Sub

    Private Sub frmViewer_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' A close by the user becomes a hide, so that LoadImage can show the same instance again.
        ' During shutdown, or for other close reasons, the form really closes.
        If e.CloseReason = CloseReason.UserClosing And Not gShutdown Then
            e.Cancel = True
            ' Releases the stream on the file and resets the selection before the form is hidden.
            If UcpB.Stream IsNot Nothing Then
                UcpB.Stream.Close()
                UcpB.Stream = Nothing
            End If
            UcpB.ResetSelection()
            TimerResetIdle.Stop()
            Me.Hide()
            Try
                ' With PromptToSaveChanges on and unsaved images in the list view, the user may
                ' save all of them. gblnDontSelectFocus stays True for that time and is reset in
                ' Finally, even if saving throws.
                gblnDontSelectFocus = True
                If PromptToSaveChanges Then
                    If _frmMain.Listview.HasUnsavedImages Then
                        If MessageBox.Show(GetLang("SaveAllChanges", "Möchten sie alle Änderungen abspeichern?", Me), "Save Changes", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                            _frmMain.SaveChanges(True, False, Me.Index, UcpB.path, True, False)
                        End If
                    End If
                End If
            Finally
                gblnDontSelectFocus = False
            End Try
        End If
    End Sub

    Private Sub mnuAddApplication_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAddApplication.Click
        _frmMain.mnuAddApplication_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Process.Start with a file path opens the file with the program that the shell associates
    ''' with its type.
    ''' </summary>
    Private Sub mnuDefaultApp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDefaultApp.Click
        If _SelLVItem IsNot Nothing Then
            Dim p As System.Diagnostics.Process
            Me.Cursor = Cursors.WaitCursor
            p = System.Diagnostics.Process.Start(_SelLVItem.Name)
            Me.Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' A right click toggles the default application as the double-click action. Checking it first
    ''' unchecks the Open-with items; unchecking it clears _OpenWithDefaultApp, so a double-click
    ''' then opens nothing.
    ''' </summary>
    Private Sub mnuDefaultApp_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles mnuDefaultApp.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then
            If Not mnuDefaultApp.Checked Then SetOpenWithMenuItemsUnchecked()
            mnuDefaultApp.Checked = mnuDefaultApp.Checked Xor True
            If mnuDefaultApp.Checked Then
                _OpenWithAutoMenu = mnuDefaultApp.Name
                _OpenWithDefaultApp = "Default"
            Else
                _OpenWithDefaultApp = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' The same toggle for an application item: its Tag, the application path, becomes the
    ''' double-click action and its Name is remembered. The mouse event is also stored on the main
    ''' form.
    ''' </summary>
    Friend Sub mnuOpenWithApp_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim mnu As System.Windows.Forms.ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        frmMain.LastMouseEvent = e
        If e.Button = Windows.Forms.MouseButtons.Right Then
            If Not mnu.Checked Then SetOpenWithMenuItemsUnchecked()
            mnu.Checked = mnu.Checked Xor True
            If mnu.Checked Then
                _OpenWithDefaultApp = CStr(mnu.Tag)
                _OpenWithAutoMenu = mnu.Name
            Else
                _OpenWithDefaultApp = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Separators are skipped; every other drop-down entry is treated as a menu item.
    ''' </summary>
    Private Sub SetOpenWithMenuItemsUnchecked()
        For count As Integer = 0 To Me.mnuOpenWith.DropDownItems.Count - 1
            If Not TypeOf (Me.mnuOpenWith.DropDownItems(count)) Is ToolStripSeparator Then
                Dim m As ToolStripMenuItem = DirectCast(Me.mnuOpenWith.DropDownItems(count), ToolStripMenuItem)
                m.Checked = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' The arrow keys step like the buttons but leave the full-screen timers alone; Escape only
    ''' ends full screen.
    ''' </summary>
    Private Sub frmViewer_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Select Case e.KeyCode
            Case Keys.Left
                If Index > 0 Then Index -= 1
                e.Handled = True
            Case Keys.Right
                If Index < GetLVItemCount() - 1 Then Index += 1
                e.Handled = True
            Case Keys.Escape
                If CBool(mnuFullScreen.Tag) Then
                    SetFullScreen(False)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' On first load the cursor is counted as visible, the full-screen panel is hidden, Undo and
    ''' Redo are brought in line with the main form, and the colour-profile check is copied from the
    ''' global setting.
    ''' </summary>
    Private Sub frmViewer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        _CursorVisible = True
        pnlFullScreen.Visible = False
        If _frmMain IsNot Nothing Then
            _frmMain.UpdateUndo(Me, New EventArgs)
            _frmMain.UpdateRedo(Me, New EventArgs)
        End If
        Me.mnuUseEmbeddedColorProfile.Checked = LibBrabeTro.clsGrafics.UseEmbeddedColorProfile
    End Sub

    ''' <summary>
    ''' Three buttons share this handler, and the scale comes from the button text: "200" gives 2.0
    ''' and "50" gives 0.5. Val reads only the leading digits, so a trailing "%" would not matter.
    ''' </summary>
    Private Sub btnScale_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnScale200.Click, btnScale50.Click, btnScale100.Click
        _Scale = CSng(Val(DirectCast(sender, System.Windows.Forms.Button).Text) / 100)
        UcpB.Scale = _Scale
        UcpB.AutoScroll = True
        ' This caption leaves out the file times that SetfrmCaption adds.
        Me.Text = _SelLVItem.Name & " " & (_Scale * 100).ToString("###.#") & "%"
    End Sub

    ''' <summary>
    ''' Fits the picture into the window and reads back the scale that UcpB picked, so the caption's
    ''' percentage matches.
    ''' </summary>
    Private Sub btnZoom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoom.Click
        gStatus = "frmViewer.btnZoom_Click Start"
        UcpB.SizeMode = PictureBoxSizeMode.Zoom
        UcpB.Fit()
        _Scale = UcpB.Scale
        If _SelLVItem IsNot Nothing Then SetfrmCaption(_SelLVItem.Name)
        gStatus = "frmViewer.btnZoom_Click Finished"
    End Sub

    ''' <summary>
    ''' Each click multiplies the current scale by 0.9, so 1.0 becomes 0.9 and then 0.81. Plus and
    ''' minus do not cancel out: 1.0 followed by plus and then minus gives 0.99.
    ''' </summary>
    Private Sub btnZoomMinus_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnZoomMinus.Click
        _Scale = CSng(UcpB.Scale * 0.9)
        UcpB.Scale = _Scale
        Me.Text = _SelLVItem.Name & " " & (_Scale * 100).ToString("###.#") & "%"
    End Sub

    Private Sub btnZoomPlus_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnZoomPlus.Click
        _Scale = CSng(UcpB.Scale * 1.1)
        UcpB.Scale = _Scale
        Me.Text = _SelLVItem.Name & " " & (_Scale * 100).ToString("###.#") & "%"
    End Sub

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        UcpB.Application = My.Application

    End Sub

    ''' <summary>
    ''' Mouse moves over the picture count as moves over the form, so the full-screen panel and the
    ''' cursor react to them.
    ''' </summary>
    Private Sub UcpB_PBMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles UcpB.PBMouseMove
        frmViewer_MouseMove(sender, e)
    End Sub

    ''' <summary>
    ''' A selection without an image disables red-eye removal. With an image, the cut-out and its
    ''' rectangle are kept for crop, copy and red-eye removal, and crop goes into clip mode.
    ''' </summary>
    Private Sub UcpB_PicSelected(ByVal sender As Object, ByRef e As clsZoomPictureBox.UCPBox.PictureSelectedEventArgs) Handles UcpB.PicSelected
        gStatus = "frmViewer.UcpB_PicSelected Start"
        If e.img Is Nothing Then
            Me.mnuRemoveRedEyes.Enabled = False
        Else
            _Selected = True
            gStatus = "frmViewer.UcpB_PicSelected Set SelectedImage"
            _SelectedImage = e.img
            gStatus = "frmViewer.UcpB_PicSelected enableCrop"
            enableCrop(True, False)
            enableMenus()
            Me.mnuRemoveRedEyes.Enabled = True
            _SelRectangle = e.r
        End If
    End Sub

    ''' <summary>
    ''' Clips or undoes, as chosen by mnuClip.Tag. Clip: after an undo step that keeps the previous
    ''' in-memory image, the selection becomes the item's unsaved in-memory image, the item is
    ''' refreshed in the list view and joins the unsaved items. Undo: the in-memory image is dropped
    ''' after an undo step that keeps it, the item leaves the unsaved items and the picture is
    ''' reloaded from its file.
    ''' </summary>
    Private Sub mnuClip_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuClip.Click, btnCrop.Click
        If CStr(mnuClip.Tag) <> "Undo" Then
            If _SelectedImage IsNot Nothing Then
                If _SelLVItem IsNot Nothing Then
                    UcpB.ResetSelection()
                    Dim Props As LibBrabeTro.LVItemProps = DirectCast(_SelLVItem.Tag, LibBrabeTro.LVItemProps)
                    AddToUndo(Props.Path, "", GetLang("Crop", "Zuschneiden", Me), clsUndo.EnumActionType.Crop, _SelLVItem, Props.Path, Nothing, False, Props.Img, "")
                    ' SetLVItemProps stores the cut-out and its size on the item; GetImage,
                    ' enableMenus and mnuSave_Click test for this stored image.
                    clsGrafics.SetLVItemProps(_SelLVItem, _SelectedImage, _SelectedImage.Size, 0, Nothing, -1, False, False)
                    UcpB.Image = _SelectedImage
                    btnZoom_Click(sender, e)
                    ClsGlobal.DoEvents(0)
                    ' The image index is cleared so that GetPicsForLVItem fetches pictures for the
                    ' changed item anew.
                    _SelLVItem.ImageIndex = -1
                    DirectCast(_frmMain.Listview, prjFTP.clsPictureFTPListview).GetPicsForLVItem(_SelLVItem, False)
                    ClsGlobal.DoEvents(0)
                    ' colUnsavedItems is checked by item name, so an item cropped twice is added
                    ' only once.
                    If Not _frmMain.Listview.colUnsavedItems.Contains(_SelLVItem.Name) Then
                        _frmMain.Listview.colUnsavedItems.Add(New clsCol.CheckedItem(_SelLVItem, Nothing, Nothing))
                    End If
                    enableCrop(True, True)
                End If
            End If
        Else
            Dim arrLVItem() As String
            arrLVItem = _SelLVItem.Name.Split("@"c)
            Dim FileUri As System.Uri = New System.Uri(arrLVItem(arrLVItem.GetUpperBound(0)))
            ' Undo is carried out only while the file can be reloaded, locally or from the server.
            If (FileUri.Scheme = System.Uri.UriSchemeFile AndAlso File.Exists(_SelLVItem.Name)) OrElse ((FileUri.Scheme <> System.Uri.UriSchemeFile) AndAlso clsFTPWebDav.FileExists(DirectCast(_SelLVItem, prjFTP.clsPictureFTPListview.FTPLVItem).FTPProps, "")) Then
                Dim img As Image = DirectCast(_SelLVItem.Tag, LibBrabeTro.LVItemProps).Img
                If img IsNot Nothing Then
                    AddToUndo(_SelLVItem.Name, "", GetLang("RemoveChanges", "Änderungen verwerfen", Me), clsUndo.EnumActionType.Edit, _SelLVItem, _SelLVItem.Name, Nothing, False, img, "")
                    ' Nothing and a size of 0 clear the in-memory image, so GetImage falls through
                    ' to loading the file.
                    clsGrafics.SetLVItemProps(_SelLVItem, Nothing, New Size(0, 0), 0, _SelLVItem.Name, -1, False, False)
                    If _frmMain.Listview.colUnsavedItems.Contains(_SelLVItem.Name) Then
                        _frmMain.Listview.colUnsavedItems.Remove(_SelLVItem.Name)
                    End If
                    UcpB.ResetSelection()
                    GetImage(_SelLVItem.Name)
                    ' The list picture is fetched again only when the item's image index is above
                    ' 1.
                    If _SelLVItem.ImageIndex > 1 Then
                        _SelLVItem.ImageIndex = -1
                        DirectCast(_frmMain.Listview, prjFTP.clsPictureFTPListview).GetPicsForLVItem(_SelLVItem, False)
                    End If
                End If
                enableCrop(False, False)
            End If
        End If
        enableMenus()
    End Sub

    Private Sub mnuFitToPrint_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFitToPrint.CheckedChanged
        If mnuFitToPrint.Checked Then
            UcpB.XYRelation = _frmMain.GetPrintRelation()
        Else
            UcpB.XYRelation = 0
        End If
    End Sub

    ''' <summary>
    ''' Falls back to the item named by UcpB's path. Without an unsaved in-memory image there is
    ''' nothing to save, and a message says so.
    ''' </summary>
    Private Sub mnuSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSave.Click
        If _SelLVItem Is Nothing Then _SelLVItem = _frmMain.Listview.Items(UcpB.path)
        If _SelLVItem IsNot Nothing AndAlso _
            DirectCast(_SelLVItem.Tag, LibBrabeTro.LVItemProps).Img Is Nothing Then
            MsgBox(GetLang("ImgAlreadySaved", "Das Bild wurde nicht geändert!", Me))
            Exit Sub
        End If
        If _SelLVItem IsNot Nothing Then
            DirectCast(_frmMain.Listview, prjFTP.clsPictureFTPListview).SaveLVItem(_SelLVItem, False, False, -1, "", False)

            ' After saving, _PicPath follows the item's name, which the properties dialog reads.
            _PicPath = _SelLVItem.Name
        End If
    End Sub

    ''' <summary>
    ''' Save as calls SaveLVItem with True as its second argument, unlike mnuSave_Click, and does
    ''' not require an in-memory image.
    ''' </summary>
    Private Sub mnuSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSaveAs.Click
        If _SelLVItem Is Nothing Then _SelLVItem = _frmMain.Listview.Items(UcpB.path)
        If _SelLVItem IsNot Nothing Then
            DirectCast(_frmMain.Listview, prjFTP.clsPictureFTPListview).SaveLVItem(_SelLVItem, True, False, -1, "", False)
            _PicPath = _SelLVItem.Name
        End If
    End Sub

    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        mnuDelete_Click(sender, e)
    End Sub

    Private Sub mnuAutoRotate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAutoRotate.Click
        ' Passes UcpB's open stream along with the item and the list view's selected path.
        AutoRotate(_SelLVItem.Name, _SelLVItem, _frmMain.Listview.SelImagePath, UcpB.Stream)
    End Sub

    ''' <summary>
    ''' When UcpB drops its selection, crop stays in undo mode if the item still has an unsaved
    ''' image; otherwise it goes back to clip mode, disabled.
    ''' </summary>
    Private Sub UcpB_SelectionReset(ByVal Sender As Object, ByVal e As System.EventArgs) Handles UcpB.SelectionReset
        _Selected = False
        _SelectedImage = Nothing
        If _SelLVItem IsNot Nothing AndAlso DirectCast(_SelLVItem.Tag, LibBrabeTro.LVItemProps).Img IsNot Nothing Then
            enableCrop(True, True)
        Else
            enableCrop(False, False)
        End If
        enableMenus()
    End Sub

    ''' <summary>
    ''' Double-click action: a folder opens in the main form's list; otherwise _OpenWithDefaultApp
    ''' chooses between the shell association and a chosen program. The path is wrapped in quotes,
    ''' so a name with spaces reaches the program as one argument.
    ''' </summary>
    Private Sub UcpB_StartViewer() Handles UcpB.StartViewer
        If _SelLVItem IsNot Nothing AndAlso DirectoryExists(_SelLVItem.Name) Then
            _frmMain.LoadListView(_SelLVItem.Name)
        ElseIf _OpenWithDefaultApp <> "" Then
            If _OpenWithDefaultApp = "Default" Then
                Me.mnuDefaultApp_Click(Me, New EventArgs)
            ElseIf _SelLVItem IsNot Nothing Then
                Me.Cursor = Cursors.WaitCursor
                Dim p As System.Diagnostics.Process = System.Diagnostics.Process.Start(_OpenWithDefaultApp, """" & _SelLVItem.Name & """")
                Me.Cursor = Cursors.Default
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drops the selection and keeps crop in undo mode only if the item has an unsaved image;
    ''' otherwise crop is disabled in clip mode.
    ''' </summary>
    Private Sub mnuResetSelection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuResetSelection.Click
        UcpB.ResetSelectionAndRefresh()
        If _SelectedImage IsNot Nothing Then
            _SelectedImage = Nothing
        End If
        _Selected = False
        Dim blnUndo As Boolean
        If _SelLVItem IsNot Nothing Then
            Dim Props As LibBrabeTro.LVItemProps = DirectCast(_SelLVItem.Tag, LibBrabeTro.LVItemProps)
            If Props.Img IsNot Nothing Then
                blnUndo = True
            End If
        End If
        enableCrop(blnUndo, blnUndo)
        enableMenus()
    End Sub

    Private Sub mnuPrintPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPrintPreview.Click
        _frmMain.PrintPreviewToolStripMenuItem_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Stores the print count in the item's properties. GetImage and chkPrint_CheckedChanged also
    ''' set this control, and those changes come through here as well.
    ''' </summary>
    Private Sub nudPrints_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudPrints.ValueChanged
        If _SelLVItem IsNot Nothing Then
            DirectCast(_SelLVItem.Tag, LibBrabeTro.LVItemProps).Number = CInt(Me.nudPrints.Value)
        End If
    End Sub

    Private Sub mnuPageSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPageSetup.Click
        ' Page setup is offered only when printing is enabled globally.
        If blnPrintingEnabled Then
            _frmMain.PageSetup()
        End If
    End Sub

    ''' <summary>
    ''' Sub-items of the Open-with entries reuse the right-click toggle: a synthetic right-button
    ''' event is sent for the parent item, so a click here acts like a right click on it.
    ''' </summary>
    Private Sub mnuOpenWithDefaultAutoStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpenWithDefaultAutoStart.Click
        Dim m As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        Dim mevent As New MouseEventArgs(MouseButtons.Right, 1, 1, 1, 0)
        Me.mnuDefaultApp_MouseDown(m.OwnerItem, mevent)
    End Sub

    ''' <summary>
    ''' The same for an application entry: the sender's OwnerItem is the entry that
    ''' mnuOpenWithApp_MouseDown toggles.
    ''' </summary>
    Friend Sub mnuOpenWithAutoStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim m As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        Dim mevent As New MouseEventArgs(MouseButtons.Right, 1, 1, 1, 0)
        Me.mnuOpenWithApp_MouseDown(m.OwnerItem, mevent)
    End Sub

    Private Sub mnuProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuProperties.Click
        Dim img As Image = UcpB.Image
        ' Under Mono a picture read from a stream has no EXIF properties: they are read from the file.
        If img IsNot Nothing AndAlso img.PropertyIdList.Length = 0 AndAlso File.Exists(_PicPath) Then img = Image.FromFile(_PicPath)
        Try
            _frmMain.blnDontUpdate = True
            ' The dialog runs with the main form's updates paused, and blnDontUpdate is reset in
            ' Finally. Only a confirmed dialog on an item without an unsaved image changes
            ' anything.
            If frmImgProp.ShowPictureProperties(img, _SelLVItem.Name) Then
                If _SelLVItem IsNot Nothing AndAlso DirectCast(_SelLVItem.Tag, LibBrabeTro.LVItemProps).Img Is Nothing Then
                    Dim Ext As String = System.IO.Path.GetExtension(_SelLVItem.Name)
                    ' JPEG properties are written into the file and the picture is reloaded; any
                    ' other type becomes an unsaved in-memory copy made with new Bitmap, to be
                    ' saved later.
                    Select Case Ext
                        Case ".jpg", ".jpeg", ".jpe"
                            clsGrafics.SaveImgProperties(img, _SelLVItem.Name, UcpB.Stream, Nothing)
                            UcpB.Load(_SelLVItem.Name, _SelLVItem, Nothing)
                        Case Else
                            Dim b As Image = New Bitmap(img)
                            clsGrafics.SetLVItemProps(_SelLVItem, b, b.Size, 0, Nothing, -1, False, False)
                            UcpB.Image = b
                    End Select
                End If
            End If
        Finally
            _frmMain.blnDontUpdate = False
        End Try
    End Sub

    ''' <summary>
    ''' The Tag holds the full-screen state as a Boolean; the menu item and the full-screen exit
    ''' button both toggle it.
    ''' </summary>
    Private Sub mnuFullScreen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFullScreen.Click, btnFSExit.Click
        SetFullScreen(Not CBool(mnuFullScreen.Tag))
    End Sub

    ''' <summary>
    ''' Entering full screen hides the menu and the button panel, maximises the borderless window
    ''' and starts the cursor-hide timer. Both timestamps are set to now, so the panel and the
    ''' cursor stay hidden during the first second. Leaving reverses all of this, stops every
    ''' full-screen timer and sets the stop flag, so a pending slide-show tick ends the show.
    ''' </summary>
    Private Sub SetFullScreen(ByVal enable As Boolean)
        mnuFullScreen.Tag = enable
        If enable Then
            UcpB.FullScreenMode = True
            _tLastFSPanelHide = Microsoft.VisualBasic.Timer
            _tLastMouseHide = _tLastFSPanelHide
            pnlFullScreen.Visible = False

            Panel1.Visible = False
            Panel1.Enabled = False
            MenuStrip1.Visible = False
            MenuStrip1.Enabled = False
            Me.WindowState = FormWindowState.Maximized
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
            TimerMouseHide.Enabled = True
            frmViewer_Resize(Me, New EventArgs)
            _blnStopSlideShow = False
        Else
            ' The list view selection was left alone in full screen; here it is brought up to date
            ' with the shown item.
            If _SelLVItem IsNot Nothing Then _frmMain.Listview.SelImagePath = _SelLVItem.Name
            UcpB.FullScreenMode = False
            pnlFullScreen.Visible = False
            Panel1.Visible = True
            Panel1.Enabled = True
            MenuStrip1.Visible = True
            MenuStrip1.Enabled = True
            Me.WindowState = FormWindowState.Normal
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
            TimerSlideShow.Stop()
            TimerPnlHide.Enabled = False
            TimerMouseHide.Enabled = False
            TimerSlideShow.Enabled = False
            _blnStopSlideShow = True
            If Not _CursorVisible Then
                Cursor.Show()
                _CursorVisible = True
            End If
            frmViewer_Resize(Me, New EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' One-shot: stops itself, records the time and hides the cursor if it is still shown.
    ''' SetFullScreenTimers restarts it after mouse activity.
    ''' </summary>
    Private Sub TimerMouseHide_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerMouseHide.Tick
        gStatus = "frmViewer.TimerMouseHide_Tick"
        TimerMouseHide.Stop()
        _tLastMouseHide = Microsoft.VisualBasic.Timer
        If _CursorVisible Then
            Cursor.Hide()
            _CursorVisible = False
        End If
    End Sub

    ''' <summary>
    ''' Repeated move events at the same location are ignored, so only real movement restarts the
    ''' full-screen timers. The static variable keeps the last event between calls.
    ''' </summary>
    Private Sub frmViewer_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        Static LastMouseEvent As MouseEventArgs
        If LastMouseEvent IsNot Nothing AndAlso e IsNot Nothing AndAlso e.Location = LastMouseEvent.Location Then
            Exit Sub
        Else
            SetFullScreenTimers()
            LastMouseEvent = e
        End If
    End Sub

    ''' <summary>
    ''' Does nothing outside full screen. The cursor and the panel are each handled at most once per
    ''' second: the cursor is shown and its hide timer restarted, and the panel is placed at the
    ''' bottom centre of UcpB and its hide timer restarted. Stop followed by Start restarts each
    ''' countdown from zero.
    ''' </summary>
    Private Sub SetFullScreenTimers()
        If CBool(mnuFullScreen.Tag) Then
            If Microsoft.VisualBasic.Timer - _tLastMouseHide > 1 Then
                If Not _CursorVisible Then
                    Cursor.Show()
                    _CursorVisible = True
                End If
                _tLastMouseHide = Microsoft.VisualBasic.Timer
                TimerMouseHide.Stop()
                TimerMouseHide.Start()
            End If

            If Microsoft.VisualBasic.Timer - _tLastFSPanelHide > 1 Then
                _tLastFSPanelHide = Microsoft.VisualBasic.Timer
                ' Example: UcpB at 1920 x 1080 and a 400 x 60 panel give Top 1080 - 90 = 990 and
                ' Left (1920 - 400) \ 2 = 760.
                pnlFullScreen.Top = UcpB.ClientRectangle.Height - CInt(1.5 * pnlFullScreen.Height)
                pnlFullScreen.Left = (UcpB.ClientRectangle.Width - pnlFullScreen.Width) \ 2
                pnlFullScreen.Visible = True
                pnlFullScreen.BringToFront()
                TimerPnlHide.Stop()
                TimerPnlHide.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The timer is stopped while the next picture loads, because DoEvents could otherwise let
    ''' further ticks in, and it is started again afterwards. After the last item the show wraps to
    ''' 0: with 5 items, index 4 goes to 0.
    ''' </summary>
    Private Sub TimerSlideShow_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerSlideShow.Tick
        TimerSlideShow.Stop()
        If _blnStopSlideShow Then
            _blnStopSlideShow = False
            TimerSlideShow.Stop()
        Else
            ClsGlobal.DoEvents(0)
            If Index < GetLVItemCount() - 1 Then
                _Index += 1
            Else
                _Index = 0
            End If
            ' _Index already holds the new value, so SetIndex sees a step of 0 and skips
            ' non-pictures forward.
            SetIndex(_Index)
            TimerSlideShow.Start()
            ClsGlobal.DoEvents(0)
        End If
    End Sub

    ''' <summary>
    ''' Starts the show with the interval last set through the slide-show menu or SlideShowTimerMS.
    ''' </summary>
    Private Sub btnSlideShow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSlideShow.Click
        _blnStopSlideShow = False
        TimerSlideShow.Enabled = True
        SetFullScreenTimers()
    End Sub

    Private Sub btnSlideShowStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSlideShowStop.Click
        TimerSlideShow.Stop()
        TimerSlideShow.Enabled = False
        _blnStopSlideShow = True
        SetFullScreenTimers()
    End Sub

    ''' <summary>
    ''' Hiding the panel by button also records the time, so mouse movement in the next second does
    ''' not bring the panel back.
    ''' </summary>
    Private Sub btnFSClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFSClose.Click
        pnlFullScreen.Visible = False
        _tLastFSPanelHide = Microsoft.VisualBasic.Timer
    End Sub

    Private Sub mnuSlideShowSecs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSlideShowSecs10.Click, mnuSlideShowSecs5.Click, mnuSlideShowSecs3.Click, mnuSlideShowSecs2.Click, mnuSlideShowSecs1.Click, mnuSlideShowSecs0.Click
        Dim itm As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        ' The interval comes from the item's text in seconds, parsed with the current culture: "3"
        ' gives 3000 ms.
        _SlideShowTimerMS = CInt(CDbl(itm.Text) * 1000)
        UnCheckSlideShowMenus()
        itm.Checked = True
        TimerSlideShow.Interval = _SlideShowTimerMS
    End Sub

    Private Sub UnCheckSlideShowMenus()
        For Each mnu As ToolStripItem In mnuSlideShow.DropDownItems
            ' The exact type test lets through only plain menu items, so separators and other
            ' entry types are skipped.
            If mnu.GetType Is GetType(System.Windows.Forms.ToolStripMenuItem) Then
                DirectCast(mnu, System.Windows.Forms.ToolStripMenuItem).Checked = False
            End If
        Next
    End Sub

    Private Sub mnuSlideShowSecsFree_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSlideShowSecsFree.CheckedChanged
        ' Once another interval is chosen, the free item loses its value and shows only its label.
        If Not mnuSlideShowSecsFree.Checked Then
            mnuSlideShowSecsFree.Text = GetLang("FreeValue", "Freier Wert", Me)
        End If
    End Sub
    Private Sub mnuSlideShowSecsFree_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSlideShowSecsFree.Click
        Dim strSecs As String = InputBox(GetLang("PauseSecs", "Pause in Sekunden?", Me), GetLang("SlideShow", "Dia Show", Me), "100")
        ' Cancel or an empty answer returns an empty string and changes nothing.
        If String.IsNullOrEmpty(strSecs) Then Exit Sub
        Dim Value As Integer = 0
        ' Only 0 < seconds <= 100 is accepted. Text that is not a number leaves Value at 0 and
        ' shows the invalid value message. The default answer "100" gives 100000 ms.
        If IsNumeric(strSecs) AndAlso CDbl(strSecs) > 0 AndAlso CDbl(strSecs) <= 100 Then Value = CInt(CDbl(strSecs) * 1000)
        If Value > 0 AndAlso Value <= 100000 Then
            TimerSlideShow.Interval = Value
            UnCheckSlideShowMenus()
            _SlideShowTimerMS = Value
            mnuSlideShowSecsFree.Text = GetLang("FreeValue", "Freier Wert", Me) & " " & strSecs
            mnuSlideShowSecsFree.Checked = True
        Else
            MsgBox(GetLang("InvalidValue", "Ungültiger Wert!", Me))
        End If
    End Sub

    ''' <summary>
    ''' Places UcpB below the menu and above the button panel: a client height of 600, a panel of 50
    ''' and a menu of 24 give a height of 526. In full screen, with both hidden and disabled, UcpB
    ''' takes the whole window size.
    ''' </summary>
    Private Sub frmViewer_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        UcpB.Left = Me.ClientRectangle.Left
        If MenuStrip1.Visible OrElse MenuStrip1.Enabled Then
            UcpB.Top = Me.ClientRectangle.Top + MenuStrip1.Height
        Else
            UcpB.Top = Me.ClientRectangle.Top
        End If
        If CBool(mnuFullScreen.Tag) Then
            UcpB.Width = Me.Width
        Else
            UcpB.Width = Me.ClientRectangle.Width
        End If
        If Panel1.Visible OrElse Panel1.Enabled Then
            UcpB.Height = Me.ClientRectangle.Height - Panel1.Height - MenuStrip1.Height
        Else
            UcpB.Height = Me.Height
        End If
    End Sub

    ''' <summary>
    ''' One-shot hide of the full-screen panel; it records the time for the one-second throttle.
    ''' </summary>
    Private Sub TimerPnlHide_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerPnlHide.Tick
        pnlFullScreen.Visible = False
        _tLastFSPanelHide = Microsoft.VisualBasic.Timer
        TimerPnlHide.Stop()
    End Sub

    Private Sub mnuEdit_Click(sender As System.Object, e As System.EventArgs) Handles mnuEdit.Click
        ' UcpB.Edit returns the edited picture or Nothing. An edit follows the crop pattern: an
        ' undo step with the previous in-memory image, the new in-memory image, a fit, a refresh
        ' of the list picture and an unsaved entry; crop then offers an undo labelled as an edit.
        Dim editedImage As Image = UcpB.Edit()
        If editedImage IsNot Nothing AndAlso _SelLVItem IsNot Nothing Then
            Dim Props As LibBrabeTro.LVItemProps = DirectCast(_SelLVItem.Tag, LibBrabeTro.LVItemProps)
            AddToUndo(Props.Path, "", GetLang("Edit", "Bildbearbeitung", Me), clsUndo.EnumActionType.Edit, _SelLVItem, Props.Path, Nothing, False, Props.Img, "")
            UcpB.Image = editedImage
            clsGrafics.SetLVItemProps(_SelLVItem, editedImage, editedImage.Size, 0, Nothing, -1, False, False)
            btnZoom_Click(sender, e)
            ClsGlobal.DoEvents(0)
            _SelLVItem.ImageIndex = -1
            DirectCast(_frmMain.Listview, prjFTP.clsPictureFTPListview).GetPicsForLVItem(_SelLVItem, False)
            ClsGlobal.DoEvents(0)
            If Not _frmMain.Listview.colUnsavedItems.Contains(_SelLVItem.Name) Then
                _frmMain.Listview.colUnsavedItems.Add(New clsCol.CheckedItem(_SelLVItem, Nothing, Nothing))
            End If
            enableCrop(True, True, True)
            enableMenus()
        End If
    End Sub

    Private Sub Me_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles MyBase.HelpRequested

    End Sub

    Private Sub mnuHist_Click(sender As System.Object, e As System.EventArgs) Handles mnuHist.Click
        ' The histogram needs a Bitmap, so UcpB.Image is cast to one directly.
        clsGrafics.ShowHist(DirectCast(UcpB.Image, Bitmap))
    End Sub

    Private Sub btnEdit_Click(sender As System.Object, e As System.EventArgs) Handles btnEdit.Click
        mnuEdit_Click(sender, e)
    End Sub

    Private Sub mnuFlipVert_Click(sender As System.Object, e As System.EventArgs) Handles mnuFlipVert.Click
        ' Flipping is done only for an item that holds an unsaved in-memory image, the same
        ' condition enableMenus uses to enable it.
        If _SelLVItem IsNot Nothing Then
            Dim LVItemProps As LibBrabeTro.LVItemProps = DirectCast(_SelLVItem.Tag, LibBrabeTro.LVItemProps)
            If LVItemProps IsNot Nothing AndAlso LVItemProps.Img IsNot Nothing Then
                RotateFlipImage(_SelLVItem, RotateFlipType.RotateNoneFlipY, -1, Nothing)
            End If
        End If
    End Sub

    Private Sub mnuFlipHoriz_Click(sender As System.Object, e As System.EventArgs) Handles mnuFlipHoriz.Click
        If _SelLVItem IsNot Nothing Then
            Dim LVItemProps As LibBrabeTro.LVItemProps = DirectCast(_SelLVItem.Tag, LibBrabeTro.LVItemProps)
            If LVItemProps IsNot Nothing AndAlso LVItemProps.Img IsNot Nothing Then
                RotateFlipImage(_SelLVItem, RotateFlipType.RotateNoneFlipX, -1, Nothing)
            End If
        End If
    End Sub

    Private Sub mnuUseEmbeddedColorProfile_Click(sender As System.Object, e As System.EventArgs) Handles mnuUseEmbeddedColorProfile.Click
        ' Toggles the global colour-profile setting and reloads the current file, so the change
        ' shows at once.
        Me.mnuUseEmbeddedColorProfile.Checked = Me.mnuUseEmbeddedColorProfile.Checked Xor True
        LibBrabeTro.clsGrafics.UseEmbeddedColorProfile = Me.mnuUseEmbeddedColorProfile.Checked
        Me.UcpB.Load(Me.UcpB.path, Nothing, Nothing)
    End Sub

    Private Sub UcpB_StartViewer(sender As Object, e As System.EventArgs) Handles UcpB.StartViewer

    End Sub

    Private Sub mnuCopy_Click(sender As System.Object, e As System.EventArgs) Handles mnuCopy.Click
        ' Copies the selection if there is one, otherwise a Bitmap copy of the whole shown
        ' picture, and enables Paste in the main form.
        If _SelectedImage IsNot Nothing Then
            Clipboard.SetImage(_SelectedImage)
            _frmMain.PasteToolStripMenuItem.Enabled = True
        Else
            Clipboard.SetImage(New Bitmap(UcpB.Image))
            _frmMain.PasteToolStripMenuItem.Enabled = True
        End If
    End Sub

    Private Sub mnuFavorites_DropDownOpening(sender As Object, e As System.EventArgs) Handles mnuFavorites.DropDownOpening
        ' The favourites sub-menu is filled once, when it first opens, from the main form's
        ' favourites.
        If mnuFavorites.DropDownItems.Count = 0 Then
            InitCMenu(frmMain.mnuFavorites.DropDownItems, mnuFavorites.DropDownItems)
        End If
    End Sub

    ''' <summary>
    ''' Renames through the list view's label-edit handler: the new name goes in as a
    ''' LabelEditEventArgs for the item's index, and CancelEdit set by the handler signals failure.
    ''' An empty answer or Cancel does nothing.
    ''' </summary>
    Private Sub mnuRename_Click(sender As System.Object, e As System.EventArgs) Handles mnuRename.Click
        If _SelLVItem IsNot Nothing Then
            Dim newLabel As String
            Dim e2 As LabelEditEventArgs
            newLabel = InputBox(GetLang("NewName", "Neuer Name?", Me), "New name", System.IO.Path.GetFileName(_SelLVItem.Name))
            If String.IsNullOrEmpty(newLabel) Then Exit Sub
            e2 = New LabelEditEventArgs(_SelLVItem.Index, newLabel)
            Me._frmMain.Listview.ucPictureListview_AfterLabelEdit(sender, e2)
            If e2.CancelEdit Then
                MessageBox.Show(GetLang("FileNameCouldNotBeChanged", "Der Dateiname konnte nicht geändert werden!", Me), "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If
    End Sub

    Private Sub mnuRotate180_Click(sender As Object, e As System.EventArgs) Handles mnuRotate180.Click
        RotateFlipImage(_SelLVItem, RotateFlipType.Rotate180FlipNone, -1, Nothing)
    End Sub

    Private Sub mnuRemoveRedEyes_Click(sender As Object, e As System.EventArgs) Handles mnuRemoveRedEyes.Click
        ' Red-eye removal works on the selected cut-out. The undo step keeps the whole current
        ' picture; the picture is then copied to a new Bitmap, the corrected patch is drawn at the
        ' selection rectangle, and the result becomes the item's unsaved in-memory image.
        If _SelectedImage IsNot Nothing Then
            Using fReye As New clsZoomPictureBox.frmRemoveRedEyes
                Dim editedImage As Image = fReye.EditBitmap(DirectCast(_SelectedImage, Bitmap))
                If editedImage IsNot Nothing AndAlso _SelLVItem IsNot Nothing Then
                    Dim Props As LibBrabeTro.LVItemProps = DirectCast(_SelLVItem.Tag, LibBrabeTro.LVItemProps)
                    AddToUndo(Props.Path, "", GetLang("RemoveRedEyes", "Rote Augen entfernen", Me), clsUndo.EnumActionType.RemoveRedEyes, _SelLVItem, Props.Path, Nothing, False, UcpB.Image, "")
                    UcpB.ResetSelection()
                    ' new Bitmap gives a copy that Graphics.FromImage accepts even when the loaded
                    ' picture has an indexed pixel format.
                    UcpB.Image = New Bitmap(UcpB.Image)
                    Using g As Graphics = Graphics.FromImage(UcpB.Image)
                        g.DrawImage(editedImage, _SelRectangle)
                    End Using
                    clsGrafics.SetLVItemProps(_SelLVItem, UcpB.Image, UcpB.Image.Size, 0, Nothing, -1, False, False)
                    ClsGlobal.DoEvents(0)
                    _SelLVItem.ImageIndex = -1
                    DirectCast(_frmMain.Listview, prjFTP.clsPictureFTPListview).GetPicsForLVItem(_SelLVItem, False)
                    ClsGlobal.DoEvents(0)
                    If Not _frmMain.Listview.colUnsavedItems.Contains(_SelLVItem.Name) Then
                        _frmMain.Listview.colUnsavedItems.Add(New clsCol.CheckedItem(_SelLVItem, Nothing, Nothing))
                    End If
                End If
            End Using
        End If
    End Sub

    Private Sub btnRemoveRed_Click(sender As Object, e As EventArgs) Handles btnRemoveRed.Click
        ' The toolbar button asks for a selection first instead of doing nothing.
        If _SelectedImage IsNot Nothing Then
            mnuRemoveRedEyes_Click(sender, e)
        Else
            MsgBox(GetLang("PlsSelImg", "Bitte selektieren Sie zuerst die Augen!", "general"))
        End If
    End Sub

    Private Sub TimerResetIdle_Tick(sender As Object, e As EventArgs) Handles TimerResetIdle.Tick
        clsApi.ResetIdle()
    End Sub

    Private Sub mnuPresentation_Click(sender As Object, e As EventArgs) Handles mnuPresentation.Click
        ' The timer follows the menu item's check state; frmViewer_Activated applies the same rule
        ' when the window is activated again.
        Me.TimerResetIdle.Enabled = Me.mnuPresentation.Checked
        If Me.mnuPresentation.Checked Then
            Me.TimerResetIdle.Start()
        Else
            Me.TimerResetIdle.Stop()
        End If
    End Sub

End Class
