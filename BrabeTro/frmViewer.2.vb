Imports LibBrabeTro
Imports LibBrabeTro.clsGrafics
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.ClsApi
Imports LibBrabeTro.clsFTPWebDav


Public Class frmViewer
    Implements LibBrabeTro.IFrmLang

    Private Const ClassName As String = "frmViewer"
    ''' <summary>
    ''' List view item currently displayed, set by SetIndex and GetImage. Its Tag holds the
    ''' LVItemProps with the path, the edited in-memory image and the print count, and most handlers
    ''' act on it without looking it up again.
    ''' </summary>
    Dim _SelLVItem As ListViewItem
    ''' <summary>
    ''' Position of the displayed item in the main list view, or -1 when there is none. The Index
    ''' setter and the slide-show timer both write it.
    ''' </summary>
    Dim _Index As Integer
    ''' <summary>
    ''' Size mode applied to the picture box each time LoadImage runs.
    ''' </summary>
    Dim _SizeMode As PictureBoxSizeMode = PictureBoxSizeMode.Zoom
    ''' <summary>
    ''' Path of the last picture loaded from a file or saved. It is set to empty when an edited
    ''' in-memory image is shown.
    ''' </summary>
    Dim _PicPath As String = ""
    ''' <summary>
    ''' Zoom factor where 1 means 100 percent. The caption shows it multiplied by 100.
    ''' </summary>
    Dim _Scale As Single = 1
    ''' <summary>
    ''' Image of the current selection delivered by the PicSelected event, or Nothing when no
    ''' selection exists. Crop, copy and red-eye removal use it.
    ''' </summary>
    Dim _SelectedImage As Image
    Dim _Selected As Boolean
    ''' <summary>
    ''' Program used when UcpB raises StartViewer: "Default" opens the file through its shell
    ''' association, any other non-empty value is an executable taken from a menu item's Tag, and
    ''' empty means nothing is opened.
    ''' </summary>
    Dim _OpenWithDefaultApp As String
    ''' <summary>
    ''' Name of the Open-With menu item that is checked as the automatic choice.
    ''' </summary>
    Dim _OpenWithAutoMenu As String

    Dim _frmMain As frmMain 'instance of frmMain

    Dim _tLastFSPanelHide As Double 'time of last mouse move on full screen -> show controls/menu
    Dim _tLastMouseHide As Double 'timer of last mouse move -> hide mouse cursor
    ''' <summary>
    ''' Records whether Cursor.Hide has been called, so that Hide and Show are only called in pairs
    ''' and the cursor cannot stay hidden after leaving full screen.
    ''' </summary>
    Dim _CursorVisible As Boolean
    ''' <summary>
    ''' Slide-show pause in milliseconds, kept in step with TimerSlideShow.Interval.
    ''' </summary>
    Dim _SlideShowTimerMS As Integer
    Dim _blnChanged As Boolean
    ''' <summary>
    ''' When True, the next slide-show tick stops the show instead of advancing.
    ''' </summary>
    Dim _blnStopSlideShow As Boolean

    ''' <summary>
    ''' Rectangle of the current selection on the image. Red-eye removal paints its corrected bitmap
    ''' back into this area.
    ''' </summary>
    Dim _SelRectangle As Rectangle

    Public Sub New()
        ' InitializeComponent has to run first, because UcpB is created there.
        MyClass.InitializeComponent()
        UcpB.Application = My.Application
    End Sub
    ''' <summary>
    ''' Accepts 1 to 99999 milliseconds and throws ApplicationException for anything else. It checks
    ''' the preset menu item whose name ends in the whole number of seconds, for example 3000 gives
    ''' mnuSlideShowSecs3. When no such item exists, for example with 12000, the free-value item is
    ''' checked and its label shows the seconds.
    ''' </summary>
    Friend Property SlideShowTimerMS() As Integer
        Get
            Return Me._SlideShowTimerMS
        End Get
        Set(ByVal Value As Integer)
            If Value > 0 And Value < 100000 Then 'prüfen ob gültig
                UnCheckSlideShowMenus()
                Me._SlideShowTimerMS = Value
                Me.TimerSlideShow.Interval = Value
                ' The ToolStripItemCollection string indexer returns Nothing for an unknown name,
                ' and that result selects the free-value branch.
                Dim objItem As ToolStripItem = Me.mnuSlideShow.DropDownItems("mnuSlideShowSecs" + CStr(Int(Value / 1000)))
                If Not objItem Is Nothing Then
                    DirectCast(objItem, ToolStripMenuItem).Checked = True
                Else
                    Me.mnuSlideShowSecsFree.Text = GetLang("FreeValue", "Freier Wert", Me) + " " + (Value / 1000).ToString("####.#")
                    Me.mnuSlideShowSecsFree.Checked = True
                End If
            Else
                Throw New ApplicationException("Invalid Timer value!")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Owner main form. It must be set before Index, GetImage or most handlers run, because they
    ''' all reach the list view through it.
    ''' </summary>
    Friend Property lFrmMain() As frmMain
        Get
            Return Me._frmMain
        End Get
        Set(ByVal value As frmMain)
            Me._frmMain = value
        End Set
    End Property
    ''' <summary>
    ''' The setter clamps the value before SetIndex runs. With 5 items, 7 becomes 4 and -3 becomes
    ''' -1. With an empty list, any value becomes -1. The getter returns _Index, which SetIndex may
    ''' have moved past non-image items.
    ''' </summary>
    Friend Property Index() As Integer
        Get
            Return Me._Index
        End Get
        Set(ByVal value As Integer)
            If value >= GetLVItemCount() Then
                value = GetLVItemCount() - 1
            End If
            If value < 0 Then value = -1
            SetIndex(value)
        End Set
    End Property

    Private Function GetLVItemCount() As Integer
        Return Me._frmMain.Listview.Items.Count
    End Function

    ''' <summary>
    ''' Delegate used by SetIndex to re-enter itself on the UI thread through Invoke.
    ''' </summary>
    Public Delegate Sub IndexCallback(ByVal Index As Integer)
    Public Delegate Function GetLVItemCountCallBack() As Integer
    Public Delegate Sub SetTextCallback(ByVal text As String)

    ''' <summary>
    ''' Marshals to the UI thread, then looks for a displayable item starting at value. RelOffSet is
    ''' the sign of the move from the old index (-1, 0 or +1), so skipped items are passed over in
    ''' the direction the user moved. A move of 0, as in Index = Index after a delete, searches
    ''' forward. If the search runs off either end, _Index ends at -1 or at the count and nothing
    ''' new is loaded.
    ''' </summary>
    Sub SetIndex(ByVal value As Integer)
        If Me.InvokeRequired Then
            Dim d As New IndexCallback(AddressOf SetIndex)
            Me.Invoke(d, New Object() {value})
        Else
            Dim RelOffSet As Integer = Math.Sign(value - _Index)
            _Index = value
            If _Index = -1 Then
                btnLeft.Enabled = False
                btnRight.Enabled = False
            Else
                btnLeft.Enabled = True
                btnRight.Enabled = True
                Dim LVItem As ListViewItem
                ' Walks from value while the index stays inside the list. Example: with items
                ' [folder, a.jpg], old index 1 and value 0, RelOffSet is -1; item 0 is a folder,
                ' so _Index becomes -1 and the loop ends.
                While _Index < _frmMain.Listview.Items.Count AndAlso _Index >= 0
                    LVItem = _frmMain.Listview.Items(_Index)
                    ' An item is skipped when it is a folder, has ImageIndex 1, or has an
                    ' extension not found in the list string. The item's Tag must hold an
                    ' LVItemProps, because its Path is read.
                    If ClsGlobal.DirectoryExists(LVItem.Name) OrElse LVItem.ImageIndex = 1 OrElse ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm".IndexOf(IO.Path.GetExtension(CType(LVItem.Tag, LVItemProps).Path).ToLower) = -1 Then
                        ' A repeat of the same index has no direction, so it is turned into a
                        ' forward step. Inside the loop _Index is always below the count, so the
                        ' first branch is taken.
                        If RelOffSet = 0 Then
                            If _Index < _frmMain.Listview.Items.Count Then
                                RelOffSet = 1
                            ElseIf _Index >= 0 Then
                                RelOffSet = -1
                            End If
                        End If
                        _Index += RelOffSet
                    Else
                        _SelLVItem = LVItem
                        ' The first displayable item becomes the selection and is loaded. GetImage
                        ' exits early if the form is hidden.
                        Me.GetImage(DirectCast(_SelLVItem.Tag, LVItemProps).Path, _SelLVItem)
                        Exit While
                    End If
                    If RelOffSet = 0 Then
                        Exit While
                    End If
                End While
            End If
            ' Sets the arrow buttons from the final position. An inner position enables both
            ' buttons, 0 or -1 disables Left, and the last position disables Right. The branches
            ' exclude each other, so only one button is changed at the edges.
            If _Index > 0 AndAlso _Index < _frmMain.Listview.Items.Count - 1 Then
                btnLeft.Enabled = True
                btnRight.Enabled = True
            ElseIf _Index <= 0 Then
                btnLeft.Enabled = False
            ElseIf _Index >= _frmMain.Listview.Items.Count - 1 Then
                btnRight.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores the menu name, clears every check mark, then checks the matching item. The
    ''' default-app item sets "Default". Any other item is looked up by name in the Open-With menu
    ''' and its Tag becomes the program to start. An empty value, or a name that is not found,
    ''' leaves all items unchecked and keeps the previous _OpenWithDefaultApp.
    ''' </summary>
    Friend Property OpenWithautoMenu() As String
        Get
            Return Me._OpenWithAutoMenu
        End Get
        Set(ByVal Value As String)
            Me._OpenWithAutoMenu = Value
            SetOpenWithMenuItemsUnchecked()
            If Not String.IsNullOrEmpty(Value) Then
                If Me._OpenWithAutoMenu = mnuDefaultApp.Name Then
                    mnuDefaultApp.Checked = True
                    Me._OpenWithDefaultApp = "Default"
                Else
                    Dim TSMI As ToolStripMenuItem = Me.mnuOpenWith.DropDownItems(Value)
                    If Not TSMI Is Nothing Then
                        TSMI.Checked = True
                        Me._OpenWithDefaultApp = CStr(TSMI.Tag)
                    End If
                End If
            End If
        End Set
    End Property
    Friend ReadOnly Property PicPath() As String
        Get
            Return Me._PicPath
        End Get
    End Property


    ''' <summary>
    ''' An optional language name first switches the global language. ClsGlobal.InitLang then
    ''' localizes the form, and the lines below set the texts it does not cover: the file dialog
    ''' filter and the tooltips. Each GetLang call supplies a key and a German default text.
    ''' </summary>
    Public Sub Initlang(Optional Language As String = "") Implements LibBrabeTro.IFrmLang.InitLang
        If Language <> "" Then
            LibBrabeTro.ClsGlobal.Language(True) = Language
        End If

        ClsGlobal.InitLang(Me)

        ' The help file for "Deutsch" is BrabeTro.chm. For other languages the language name is
        ' inserted, for example "English" gives BrabeTroEnglish.chm.
        Help.HelpNamespace = "BrabeTro" + If(ClsGlobal.Language(True) = "Deutsch", ".", ClsGlobal.Language(True) + ".") + "chm"
        Me.cdlg1.Filter = GetLang("cdlg1Filter", "JPG-Dateien|*.jpg|Tif-Dateien|*.Tif|PCX-Dateien|*.PCX|PNG-Dateien|*.PNG", Me)
        Me.ToolTip1.SetToolTip(Me.btnRotateRight, GetLang("btnRotateRightToolTip", "drehen rechts", Me))
        Me.ToolTip1.SetToolTip(Me.btnRotateLeft, GetLang("btnRotateLeftToolTip", "drehen links", Me))
        Me.ToolTip1.SetToolTip(Me.btnZoomMinus, GetLang("btnZoomMinusToolTip", "Zoom minus", Me))
        Me.ToolTip1.SetToolTip(Me.btnZoomPlus, GetLang("btnZoomPlusToolTip", "Zoom plus", Me))
        Me.ToolTip1.SetToolTip(Me.btnDelete, GetLang("btnDeleteToolTip", "löschen", Me))
        Me.ToolTip1.SetToolTip(Me.btnFSClose, GetLang("btnFSCloseToolTip", "Menü schließen", Me))
        Me.ToolTip1.SetToolTip(Me.btnFSExit, GetLang("btnFSExitToolTip", "schließen", Me))
        Me.ToolTip1.SetToolTip(Me.btnFSLeft, GetLang("btnFSLeft", "zurück", Me))
        Me.ToolTip1.SetToolTip(Me.btnFSRight, GetLang("btnFSRight", "vor", Me))
        Me.ToolTip1.SetToolTip(Me.btnSlideShowStop, GetLang("btnSlideShowStop", "Stop", Me))
        Me.ToolTip1.SetToolTip(Me.btnSlideShow, GetLang("btnSlideShow", "Diashow", Me))


    End Sub

    ''' <summary>
    ''' Clears any selection and returns crop to its normal mode before showing the item. Show must
    ''' come before setting Index, because GetImage returns without loading while the form is not
    ''' visible. btnZoom_Click then fits the new picture, and the undo and redo states are copied
    ''' from the main form.
    ''' </summary>
    Friend Sub LoadImage(ByVal Index As Integer)
        Me._Selected = False
        Me._SelectedImage = Nothing
        Me.UcpB.ResetSelection()
        Me.enableCrop(False, False)
        Me.enableMenus()
        Me.UcpB.SizeMode = Me._SizeMode
        Me.Show()
        Me.Index = Index 'this.index -> UCPBox via SetIndex -> GetImage(path,SelItem)
        Me.btnZoom_Click(Me, New EventArgs)
        Me.UndoToolStripMenuItem.Enabled = Me._frmMain.UndoToolStripMenuItem.Enabled
        Me.RedoToolStripMenuItem.Enabled = Me._frmMain.RedoToolStripMenuItem.Enabled
        Me.Show()
    End Sub

    ''' <summary>
    ''' Delegate used by GetImage to re-enter itself on the UI thread. LVItem is passed ByRef to
    ''' match GetImage.
    ''' </summary>
    Public Delegate Sub GetImageCallBack(ByVal path As String, ByRef LVItem As ListViewItem)
    ''' <summary>
    ''' path must form an absolute Uri, because the Uri is built before the other checks; a local
    ''' path such as C:\a.jpg gets the file scheme. The method exits during shutdown, for an empty
    ''' path, or while the form is hidden, and it marshals to the UI thread when any control
    ''' involved needs it.
    ''' </summary>
    Friend Sub GetImage(ByVal path As String, Optional ByRef LVItem As ListViewItem = Nothing, Optional ftpProps As FTPProps = Nothing)
        Dim pathUri As Uri = New Uri(path)
        If gShutdown Then Exit Sub
        If String.IsNullOrEmpty(path) Then Exit Sub
        If Not Me.Visible Then Exit Sub
        If Me.InvokeRequired OrElse UcpB.InvokeRequired OrElse chkPrint.InvokeRequired OrElse Me._frmMain.Listview.InvokeRequired Then
            Dim d As New GetImageCallBack(AddressOf GetImage)
            Me.Invoke(d, New Object() {path, LVItem})
            Exit Sub
        End If
        ResetIdle()
        Me._Selected = False
        Me._SelectedImage = Nothing
        enableCrop(False, False)
        ' When fit-to-print is on, the picture box receives the print page relation for this
        ' picture. Otherwise it receives 0. mnuFitToPrint_CheckedChanged uses the same rule.
        If mnuFitToPrint.Checked Then
            UcpB.XYRelation = _frmMain.GetPrintRelation
        Else
            UcpB.XYRelation = 0
        End If

        ' When no item is passed, GetItems is polled every 50 ms while messages are pumped, until
        ' it returns an item for the path or 10 seconds pass. If it still finds none, a warning is
        ' logged and nothing is shown.
        If LVItem Is Nothing Then
            Dim starttime As Double = DateAndTime.Timer
            LVItem = DirectCast(Me._frmMain.Listview, PictureListView.ucPictureListview).GetItems(path)
            While LVItem Is Nothing
                Threading.Thread.Sleep(50)
                ClsGlobal.DoEvents()
                LVItem = DirectCast(Me._frmMain.Listview, PictureListView.ucPictureListview).GetItems(path)
                If DateAndTime.Timer - starttime > 10 Then Exit While
            End While
            _SelLVItem = LVItem
        Else
            _SelLVItem = LVItem
        End If
        If _SelLVItem Is Nothing Then
            gLog.WriteEntry(GetLang("SelLVitemNothing", "Das zugehörige Element aus der Listenansicht konnte nicht gefunden werden!") + " Path: " + path, TraceEventType.Warning)
            Exit Sub
        End If
        ' mnuFullScreen.Tag holds the Boolean set by SetFullScreen. Before the first toggle it is
        ' Nothing, and CBool(Nothing) is False.
        If Not CBool(mnuFullScreen.Tag) Then Me._frmMain.Listview.SelImagePath = path 'only set if not in fullscreen
        Dim lvit As LVItemProps = Nothing
        If Not _SelLVItem Is Nothing Then lvit = _SelLVItem.Tag
        ' For ftp, http or https paths that have no edited image and no FTPProps yet, the props
        ' come from the item itself when it is an FTP list item, or from the main form's tree view
        ' when it is a data list item.
        If (lvit Is Nothing OrElse lvit.Img Is Nothing) AndAlso ftpProps Is Nothing AndAlso (pathUri.Scheme = Uri.UriSchemeFtp OrElse pathUri.Scheme = Uri.UriSchemeHttp OrElse pathUri.Scheme = Uri.UriSchemeHttps) Then
            If TypeOf LVItem Is prjFTP.clsPictureFTPListview.FTPLVItem Then
                ftpProps = DirectCast(LVItem, prjFTP.clsPictureFTPListview.FTPLVItem).FTPProps
            ElseIf TypeOf LVItem Is clsPPData.clsPictureDataListview.DataLVItem Then
                ftpProps = _frmMain.clsTV.GetFtPProps(pathUri)
            End If
        End If
        ' Four sources are tried in order: the edited image held in memory, a supported image file
        ' (local and existing, or remote and marked as a file by its FTPProps) loaded through
        ' UcpB.Load, the list icon for a local folder or any ftp path, and otherwise the delete
        ' placeholder. Only the first source turns on crop in undo mode, so the crop button then
        ' offers to discard the edits.
        If Not lvit Is Nothing AndAlso Not lvit.Img Is Nothing Then
            Try
                Dim img As Image = lvit.Img
                Dim Width As Integer = img.Width
                Me.UcpB.Image = img
                Me.UcpB.path = _SelLVItem.Name
                Me._Selected = True
                enableCrop(True, True)
                Me._PicPath = ""
            Catch exp1 As InvalidOperationException
            Catch ex As Exception
                MsgBox(GetLang("InvalidPicture", "Ungültiges Bild!") + vbCrLf + ex.Message)
            End Try
        ElseIf ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(IO.Path.GetExtension(path).ToLower + ".") <> -1 AndAlso ((pathUri.Scheme = Uri.UriSchemeFile AndAlso IO.File.Exists(path)) OrElse (ftpProps IsNot Nothing AndAlso ftpProps.extFileInfo.FileType = ExtFileInfo.ExtFileType.File)) Then
            UcpB.Load(path, LVItem, ftpProps)
            ClsGlobal.DoEvents() ' Otherwise no update of listview in refreshpics
            If path IsNot Nothing AndAlso Not path = "" Then
                Me._PicPath = path
            End If
            enableCrop(False, False)
        ElseIf (pathUri.Scheme = Uri.UriSchemeFile AndAlso ClsGlobal.DirectoryExists(path)) OrElse pathUri.Scheme = Uri.UriSchemeFtp Then
            ' Folders and ftp entries show the thumbnail icon from the item's ImageList at its
            ' ImageIndex.
            Me.UcpB.Image = _SelLVItem.ImageList.Images(_SelLVItem.ImageIndex)
            enableCrop(False, False)
        Else
            Me.UcpB.Image = My.Resources.Resources.delete
            enableCrop(False, False)
        End If

        ' Setting chkPrint.Checked raises chkPrint_CheckedChanged when the value changes, and that
        ' handler writes the state back to the item. Setting nudPrints.Value raises
        ' nudPrints_ValueChanged, which stores the count in Number, so a stored 0 is saved back as
        ' 1.
        If Not _SelLVItem Is Nothing Then
            chkPrint.Checked = _SelLVItem.Checked
            If chkPrint.Checked Then
                nudPrints.Enabled = True
                Dim p As Integer = DirectCast(_SelLVItem.Tag, LVItemProps).Number
                If p = 0 Then p = 1
                nudPrints.Value = p
            Else
                nudPrints.Enabled = False
            End If
        End If
        ' The scale is read back from the picture box after loading, so the caption shows the zoom
        ' the load actually produced.
        Me._Scale = Me.UcpB.Scale
        Me.SetfrmCaption(path)
        enableMenus()
    End Sub

    ''' <summary>
    ''' _LastCaptionPath lets SetfrmCaption skip re-reading file times for an unchanged path.
    ''' _LastFileTimes keeps the last text built, so a path that is not an existing file reuses the
    ''' previous times.
    ''' </summary>
    Dim _LastFileTimes, _LastCaptionPath As String
    Friend Sub SetfrmCaption(ByVal path As String)
        Try
            If Not String.IsNullOrEmpty(path) AndAlso Not _LastCaptionPath = path AndAlso IO.File.Exists(path) Then
                Dim fi As IO.FileSystemInfo = New IO.FileInfo(path)
                _LastFileTimes = GetLang("LastChange", "Letzte Änderung: ", Me) + fi.LastWriteTime.ToString + " " + GetLang("LastAccess", "Letzter Zugriff: ", Me) + fi.LastAccessTime.ToString
            End If
            ' The caption is the item name, or the path when no item is selected, then the zoom in
            ' percent and the file times. For example, a scale of 0.5 prints "50" and 1.234 prints
            ' "123.4".
            Me.Text = If(_SelLVItem Is Nothing, path, _SelLVItem.Name) + " " + (_Scale * 100).ToString("###.#") + "% " + _LastFileTimes
            _LastCaptionPath = path
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Flipping is enabled only for items holding an edited in-memory image, because the flip
    ''' handlers act only on that image. Copy follows whether the picture box shows an image. With
    ''' no selected item, the copy state is left unchanged.
    ''' </summary>
    Private Sub enableMenus()
        Me.mnuFlipHoriz.Enabled = False
        Me.mnuFlipVert.Enabled = False
        If Not _SelLVItem Is Nothing Then
            Dim lvit As LVItemProps = _SelLVItem.Tag
            If Not lvit Is Nothing AndAlso Not lvit.Img Is Nothing Then
                Me.mnuFlipHoriz.Enabled = True
                Me.mnuFlipVert.Enabled = True
            End If
            If UcpB.Image IsNot Nothing Then
                mnuCopy.Enabled = True
            Else
                mnuCopy.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets whether crop is available. In undo mode both the menu item and the button get an undo
    ''' label and the Tag "Undo", which mnuClip_Click reads to discard edits instead of cropping.
    ''' Undo mode applies only to items backed by a local file; for others both controls are
    ''' disabled. blnEdit only chooses the label. Normal mode restores the crop labels and clears
    ''' the Tags. gStatus records a status text.
    ''' </summary>
    Private Sub enableCrop(ByVal enable As Boolean, ByVal Undo As Boolean, Optional blnEdit As Boolean = False)
        gStatus = "frmViewer.enableCrop Enable: " + CStr(enable) + " Undo: " + CStr(Undo)
        Me.mnuClip.Enabled = enable
        Me.btnCrop.Enabled = enable
        If Undo Then
            If Not _SelLVItem Is Nothing Then
                If IO.File.Exists(_SelLVItem.Name) Then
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
                    mnuClip.Enabled = False
                    btnCrop.Enabled = False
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
    ''' Shared by the normal and full-screen Left buttons. Decrementing Index runs SetIndex, which
    ''' may skip further back over non-image items, so the index read afterwards can be below the
    ''' one expected. The full-screen timers restart so the panel stays visible.
    ''' </summary>
    Private Sub btnLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLeft.Click, btnFSLeft.Click
        If Me.Index > 0 Then Me.Index -= 1
        If Me.Index = 0 Then
            Me.btnLeft.Enabled = False
            Me.btnFSLeft.Enabled = False
        End If
        If Me._frmMain.Listview.Items.Count > 1 Then
            Me.btnRight.Enabled = True
            Me.btnFSRight.Enabled = True
        End If
        SetFullScreenTimers()
    End Sub

    ''' <summary>
    ''' Mirror of btnLeft_Click for the forward direction. SetIndex may skip forward over non-image
    ''' items before the button states are set.
    ''' </summary>
    Private Sub btnRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRight.Click, btnFSRight.Click
        If Me.Index < Me._frmMain.Listview.Items.Count - 1 Then Me.Index += 1
        If Me.Index = Me._frmMain.Listview.Items.Count - 1 Then
            Me.btnRight.Enabled = False
            Me.btnFSRight.Enabled = False
        End If
        If Me.Index > 0 Then
            Me.btnLeft.Enabled = True
            Me.btnFSLeft.Enabled = True
        End If
        SetFullScreenTimers()
    End Sub

    ''' <summary>
    ''' The list item's Checked state is its print mark. Turning it on enables the count and shows
    ''' at least 1. Requires a selected item.
    ''' </summary>
    Private Sub chkPrint_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPrint.CheckedChanged
        Me._SelLVItem.Checked = Me.chkPrint.Checked
        If chkPrint.Checked Then
            Me.nudPrints.Enabled = True
            Dim p As Integer = DirectCast(_SelLVItem.Tag, LVItemProps).Number
            If p = 0 Then p = 1
            Me.nudPrints.Value = p
        Else
            Me.nudPrints.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Acts only on Yes. An existing file is moved into the backup path rather than deleted, and
    ''' the move is recorded as a Rename undo entry with both paths so undo can move it back. Items
    ''' without a file are removed from the list view through its own undo-aware delete. Index =
    ''' Index then reruns SetIndex with no direction, which shows the item now at that position or
    ''' the next image after it.
    ''' </summary>
    Private Sub mnuDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDelete.Click
        Dim pth As String
        Select Case MsgBox(String.Format(GetLang("ReallyDeleteFile", "Möchten Sie die Datei {0} wirlich löschen?", Me), Me._SelLVItem.Name), MsgBoxStyle.YesNoCancel)
            Case MsgBoxResult.Yes
                pth = _SelLVItem.Name
                If IO.File.Exists(pth) Then
                    'Move to Backups directory
                    Dim newPth As String = ClsGlobal.GetBackPath(pth)
                    gDelete = True
                    If Not UcpB.Stream Is Nothing Then
                        UcpB.Stream.Close()
                        UcpB.Stream = Nothing
                    End If
                    ' The file is moved to the backup path. The picture box stream is closed
                    ' first because an open stream on the file would block the move.
                    My.Computer.FileSystem.MoveFile(pth, newPth)
                    ClsGlobal.AddToUndo(pth, newPth, GetLang("Delete", "Löschen"), clsUndo.EnumActionType.Rename, Me._SelLVItem, Me._SelLVItem.Name)
                    ClsGlobal.DoEvents() ' Otherwise no update of listview in refreshpics
                    Me.Index = Me.Index 'maybe next file in directory
                ElseIf _SelLVItem IsNot Nothing Then
                    DirectCast(My.Forms.frmMain.Listview, PictureListView.ucPictureListview).DeleteLVItemAndAddToUndo(Me._SelLVItem)
                    Me.Index = Me.Index
                End If
        End Select
    End Sub

    Private Sub mnuRotateRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRotateRight.Click, btnRotateRight.Click
        ' Turns the image 90 degrees clockwise through RotateFlipImage.
        RotateFlipImage(_SelLVItem, Drawing.RotateFlipType.Rotate90FlipNone)
    End Sub

    Private Sub mnuRotateLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRotateLeft.Click, btnRotateLeft.Click
        ' Turns the image 270 degrees clockwise, which is a quarter turn to the left.
        RotateFlipImage(_SelLVItem, Drawing.RotateFlipType.Rotate270FlipNone)
    End Sub


    ''' <summary>
    ''' Undo and redo are forwarded to the main form, so the viewer and the main form share one
    ''' history.
    ''' </summary>
    Private Sub UndoToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UndoToolStripMenuItem.Click
        Me._frmMain.UndoToolStripMenuItem_Click(sender, e)
    End Sub

    Private Sub RedoToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RedoToolStripMenuItem.Click
        Me._frmMain.RedoToolStripMenuItem_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Only a user close during normal running is cancelled. The form is hidden instead so the same
    ''' instance can be shown again. The picture box stream is closed first so the file is released.
    ''' When prompting is enabled and the list view has unsaved images, the user may save them all.
    ''' gblnDontSelectFocus is set during the prompt and is cleared in Finally even if saving
    ''' throws. Other close reasons let the form close.
    ''' </summary>
    Private Sub frmViewer_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        'this code will run whenever the user tries to close
        If e.CloseReason = CloseReason.UserClosing And Not gShutdown Then
            e.Cancel = True
            If Not UcpB.Stream Is Nothing Then
                UcpB.Stream.Close()
                UcpB.Stream = Nothing
            End If
            UcpB.ResetSelection()
            Me.Hide()
            Try
                gblnDontSelectFocus = True
                If PromptToSaveChanges AndAlso DirectCast(Me._frmMain.Listview, PictureListView.ucPictureListview).HasUnsavedImages Then
                    If MessageBox.Show(GetLang("SaveAllChanges", "Möchten sie alle Änderungen abspeichern?", Me), "Save Changes", MessageBoxButtons.YesNo, _
                                    MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                        Me._frmMain.SaveChanges(True, False, Me.Index, UcpB.path, True)
                    End If
                End If
            Finally
                gblnDontSelectFocus = False
            End Try
        End If
    End Sub

    Private Sub mnuAddApplication_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAddApplication.Click
        Me._frmMain.mnuAddApplication_Click(sender, e)
    End Sub


    ''' <summary>
    ''' Process.Start with a file path opens the file with the program associated with it in the
    ''' shell. A wait cursor is shown while the process starts.
    ''' </summary>
    Private Sub mnuDefaultApp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDefaultApp.Click
        If Not _SelLVItem Is Nothing Then
            Me.Cursor = Cursors.WaitCursor
            Dim newproc As Process = Process.Start(_SelLVItem.Name)
            Me.Cursor = Cursors.Default
        End If

    End Sub

    ''' <summary>
    ''' A right click toggles the default app as the automatic choice, because Xor True inverts
    ''' Checked. Turning it on first clears the other items and sets "Default". Turning it off sets
    ''' an empty value. Left clicks are handled by mnuDefaultApp_Click instead.
    ''' </summary>
    Private Sub mnuDefaultApp_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles mnuDefaultApp.MouseDown
        Dim checked As Boolean = True
        If e.Button() = Windows.Forms.MouseButtons.Right Then
            If Not mnuDefaultApp.Checked Then SetOpenWithMenuItemsUnchecked()
            mnuDefaultApp.Checked = mnuDefaultApp.Checked Xor checked
            If mnuDefaultApp.Checked Then
                Me._OpenWithAutoMenu = mnuDefaultApp.Name
                _OpenWithDefaultApp = "Default"
            Else
                _OpenWithDefaultApp = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Has no Handles clause, so it must be attached with AddHandler to each application item. A
    ''' right click toggles that item as the automatic choice: when checked, its Tag (the program
    ''' passed to Process.Start in UcpB_StartViewer) and its name are stored; when unchecked,
    ''' nothing is opened automatically. The event is also recorded on frmMain.
    ''' </summary>
    Friend Sub mnuOpenWithApp_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim checked As Boolean = True
        Dim mnuTag As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        frmMain.LastMouseEvent = e
        If e.Button() = Windows.Forms.MouseButtons.Right Then
            If Not mnuTag.Checked Then SetOpenWithMenuItemsUnchecked()
            mnuTag.Checked = mnuTag.Checked Xor checked
            If mnuTag.Checked Then
                _OpenWithDefaultApp = CStr(mnuTag.Tag)
                Me._OpenWithAutoMenu = mnuTag.Name
            Else
                _OpenWithDefaultApp = ""
            End If
        End If
    End Sub
    ''' <summary>
    ''' Clears every check mark in the Open-With menu. Separators are skipped because they have no
    ''' Checked state.
    ''' </summary>
    Private Sub SetOpenWithMenuItemsUnchecked()
        For i As Integer = 0 To Me.mnuOpenWith.DropDownItems.Count - 1
            If Not TypeOf (Me.mnuOpenWith.DropDownItems(i)) Is ToolStripSeparator Then
                Dim mnuitem As ToolStripMenuItem = CType(Me.mnuOpenWith.DropDownItems(i), ToolStripMenuItem)
                mnuitem.Checked = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Left and Right go through the Index setter just like the arrow buttons, including the
    ''' skipping of non-image items. Escape leaves full screen only when it is active.
    ''' </summary>
    Private Sub frmViewer_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Select Case CType(e.KeyCode, Windows.Forms.Keys)
            Case Keys.Left
                If Me.Index > 0 Then Me.Index -= 1
                e.Handled = True
            Case Keys.Right
                If Me.Index < Me._frmMain.Listview.Items.Count - 1 Then Me.Index += 1
                e.Handled = True
            Case Keys.Escape
                If CBool(Me.mnuFullScreen.Tag) Then SetFullScreen(False)
        End Select
    End Sub

    ''' <summary>
    ''' Starts with the cursor marked visible and the full-screen panel hidden. It refreshes undo
    ''' and redo from the main form when one is set, and syncs the colour-profile menu item with the
    ''' global setting.
    ''' </summary>
    Private Sub frmViewer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        _CursorVisible = True
        Me.pnlFullScreen.Visible = False

        If Me._frmMain IsNot Nothing Then
            Me._frmMain.UpdateUndo(Me, New EventArgs)
            Me._frmMain.UpdateRedo(Me, New EventArgs)
        End If
        mnuUseEmbeddedColorProfile.Checked = clsGrafics.UseEmbeddedColorProfile
    End Sub

    ''' <summary>
    ''' Val reads the leading number of the button text, so "200" or "200%" gives 200 and a scale of
    ''' 2. AutoScroll is turned on because the image can now be larger than the box. This caption
    ''' has no file times.
    ''' </summary>
    Private Sub btnScale_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnScale50.Click, btnScale100.Click, btnScale200.Click
        Me._Scale = Val(CType(sender, Button).Text) / 100
        UcpB.Scale = _Scale
        Me.UcpB.AutoScroll = True
        Me.Text = _SelLVItem.Name + " " + (_Scale * 100).ToString("###.#") + "%"

    End Sub

    ''' <summary>
    ''' Fits the whole picture into the box, reads the resulting scale back and rebuilds the full
    ''' caption. Requires a selected item.
    ''' </summary>
    Private Sub btnZoom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoom.Click
        Me.UcpB.SizeMode = PictureBoxSizeMode.Zoom
        Me.UcpB.Fit()
        Me._Scale = UcpB.Scale
        SetfrmCaption(_SelLVItem.Name)
    End Sub


    Private Sub btnZoomMinus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoomMinus.Click
        ' Each press multiplies the scale by 0.9, so 100% becomes 90% and then 81%. The zoom steps
        ' are not inverses of each other: 100% minus then plus gives 99%.
        Me._Scale = Me.UcpB.Scale * 0.9
        Me.UcpB.Scale = Me._Scale
        Me.Text = _SelLVItem.Name + " " + (_Scale * 100).ToString("###.#") + "%"
    End Sub

    Private Sub btnZoomPlus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoomPlus.Click
        ' Each press multiplies the scale by 1.1, so 100% becomes 110% and then 121%.
        Me._Scale = Me.UcpB.Scale * 1.1
        Me.UcpB.Scale = Me._Scale
        Me.Text = _SelLVItem.Name + " " + (_Scale * 100).ToString("###.#") + "%"
    End Sub

    ''' <summary>
    ''' The picture box covers most of the form, so its mouse moves are forwarded so that
    ''' full-screen mode still reacts to them.
    ''' </summary>
    Private Sub UcpB_PBMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles UcpB.PBMouseMove
        Me.frmViewer_MouseMove(sender, e)
    End Sub

    ''' <summary>
    ''' A non-empty selection is stored with its rectangle, crop is set to normal crop mode, and
    ''' red-eye removal is enabled. An empty selection only disables red-eye removal and leaves the
    ''' other state unchanged.
    ''' </summary>
    Private Sub UcpB_PicSelected(ByVal sender As Object, ByRef e As clsZoomPictureBox.UCPBox.PictureSelectedEventArgs) Handles UcpB.PicSelected
        gStatus = "frmViewer.UcpB_PicSelected Start"
        If e.img Is Nothing Then
            Me.mnuRemoveRedEyes.Enabled = False
        Else
            Me._Selected = True
            gStatus = "frmViewer.UcpB_PicSelected Set SelectedImage"
            Me._SelectedImage = e.img
            gStatus = "frmViewer.UcpB_PicSelected enableCrop"
            enableCrop(True, False)
            enableMenus()
            Me.mnuRemoveRedEyes.Enabled = True
            _SelRectangle = e.r
        End If
    End Sub

    ''' <summary>
    ''' The Tag set by enableCrop selects the action. Cropping records an undo entry with the
    ''' previous edited image (Nothing when the item was unedited) and stores the selection as the
    ''' item's new image. It then fits the view, sets ImageIndex to -1 and regenerates the
    ''' thumbnail, and adds the item to the unsaved collection once, by name. Finally it switches
    ''' crop to undo mode.
    ''' </summary>
    Private Sub mnuClip_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuClip.Click, btnCrop.Click
        If Not CStr(mnuClip.Tag) = "Undo" Then 'do Clip
            If Not _SelectedImage Is Nothing Then
                If Not _SelLVItem Is Nothing Then
                    UcpB.ResetSelection()
                    Dim LVItemProps As LVItemProps = _SelLVItem.Tag
                    ClsGlobal.AddToUndo(LVItemProps.Path, "", GetLang("Crop", "Zuschneiden", Me), clsUndo.EnumActionType.Crop, _SelLVItem, LVItemProps.Path, Nothing, , LVItemProps.Img)
                    clsGrafics.SetLVItemProps(_SelLVItem, _SelectedImage, _SelectedImage.Size)
                    UcpB.Image = _SelectedImage
                    btnZoom_Click(sender, e)
                    ClsGlobal.DoEvents() ' Otherwise no update of listview in refreshpics
                    _SelLVItem.ImageIndex = -1
                    CType(_frmMain.Listview, PictureListView.ucPictureListview).GetPicsForLVItem(_SelLVItem, False)
                    ClsGlobal.DoEvents() ' Otherwise no update of listview in refreshpics
                    If Not DirectCast(_frmMain.Listview, PictureListView.ucPictureListview).colUnsavedItems.Contains(_SelLVItem.Name) Then
                        DirectCast(_frmMain.Listview, PictureListView.ucPictureListview).colUnsavedItems.Add(New clsCol.CheckedItem(_SelLVItem))
                    End If
                    enableCrop(True, True)
                End If
            End If
        Else 'do undo
            ' Discarding edits applies only to items backed by a local file that hold an edited
            ' image. The current edit is saved as an undo entry and the item's image is cleared.
            ' The item is dropped from the unsaved collection and the picture is reloaded from
            ' disk through GetImage. Its thumbnail is rebuilt when ImageIndex is above 1.
            If IO.File.Exists(_SelLVItem.Name) Then
                Dim Img As Image = DirectCast(_SelLVItem.Tag, LVItemProps).Img
                If Not Img Is Nothing Then
                    ClsGlobal.AddToUndo(_SelLVItem.Name, "", GetLang("RemoveChanges", "Änderungen verwerfen", Me), clsUndo.EnumActionType.Grafic, _SelLVItem, _SelLVItem.Name, Nothing, , Img)
                    clsGrafics.SetLVItemProps(_SelLVItem, , New Size(0, 0), , _SelLVItem.Name, -1)
                    If DirectCast(_frmMain.Listview, PictureListView.ucPictureListview).colUnsavedItems.Contains(_SelLVItem.Name) Then
                        DirectCast(_frmMain.Listview, PictureListView.ucPictureListview).colUnsavedItems.Remove(_SelLVItem.Name)
                    End If
                    UcpB.ResetSelection()
                    GetImage(_SelLVItem.Name)
                    If _SelLVItem.ImageIndex > 1 Then
                        _SelLVItem.ImageIndex = -1
                        CType(_frmMain.Listview, PictureListView.ucPictureListview).GetPicsForLVItem(_SelLVItem)
                    End If
                End If
                enableCrop(False, False)
            End If
        End If

        enableMenus()
    End Sub

    ''' <summary>
    ''' Uses the same rule as GetImage: the print relation while checked and 0 otherwise. The change
    ''' applies at once to the picture now shown.
    ''' </summary>
    Private Sub mnuFitToPrint_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFitToPrint.CheckedChanged
        If mnuFitToPrint.Checked Then
            UcpB.XYRelation = _frmMain.GetPrintRelation
        Else
            UcpB.XYRelation = 0
        End If
    End Sub

    ''' <summary>
    ''' Falls back to the list item keyed by the picture box path when nothing is selected. In the
    ''' single-line If, both the message and Exit Sub belong to the inner condition, so an unedited
    ''' image is not saved. The save overwrites the file in place (False), and PicPath follows the
    ''' item name.
    ''' </summary>
    Private Sub mnuSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSave.Click
        If _SelLVItem Is Nothing Then
            _SelLVItem = Me._frmMain.Listview.Items.Item(UcpB.path)
        End If
        If Not _SelLVItem Is Nothing Then If CType(_SelLVItem.Tag, LVItemProps).Img Is Nothing Then MsgBox(GetLang("ImgAlreadySaved", "Das Bild wurde nicht geändert!", Me)) : Exit Sub
        If Not _SelLVItem Is Nothing Then
            DirectCast(Me._frmMain.Listview, prjFTP.clsPictureFTPListview).SaveLVItem(_SelLVItem, False)
            Me._PicPath = _SelLVItem.Name
        End If
    End Sub

    ''' <summary>
    ''' Same lookup as mnuSave_Click, but the True flag requests a new file name, and no edited
    ''' image is required.
    ''' </summary>
    Private Sub mnuSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSaveAs.Click
        If _SelLVItem Is Nothing Then
            _SelLVItem = Me._frmMain.Listview.Items.Item(UcpB.path)
        End If
        If Not _SelLVItem Is Nothing Then
            DirectCast(Me._frmMain.Listview, prjFTP.clsPictureFTPListview).SaveLVItem(_SelLVItem, True)
            Me._PicPath = _SelLVItem.Name
        End If
    End Sub

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        mnuDelete_Click(sender, e)
    End Sub

    Private Sub mnuAutoRotate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAutoRotate.Click
        ' The open picture box stream is passed along with the path, so AutoRotate can use it
        ' while the file is held open.
        clsGrafics.AutoRotate(_SelLVItem.Name, _SelLVItem, Me._frmMain.Listview.SelImagePath, UcpB.Stream)
    End Sub

    ''' <summary>
    ''' After the selection is cleared, crop returns to undo mode when the item still holds an
    ''' edited image. Otherwise it returns to normal mode.
    ''' </summary>
    Private Sub UcpB_SelectionReset(ByVal Sender As Object, ByVal e As System.EventArgs) Handles UcpB.SelectionReset
        Me._Selected = False
        Me._SelectedImage = Nothing
        If Not _SelLVItem Is Nothing AndAlso Not DirectCast(_SelLVItem.Tag, LVItemProps).Img Is Nothing Then
            enableCrop(True, True)
        Else
            enableCrop(False, False)
        End If
        enableMenus()
    End Sub

    ''' <summary>
    ''' A folder item loads that folder into the main list view. Otherwise the file is opened
    ''' according to the automatic choice: empty does nothing, "Default" uses the shell association,
    ''' and any other value is started as a program with the quoted path as its argument. For
    ''' example, C:\My Pics\a.jpg is passed with quotes so the space does not split it.
    ''' </summary>
    Private Sub UcpB_StartViewer() Handles UcpB.StartViewer
        If Not _SelLVItem Is Nothing AndAlso ClsGlobal.DirectoryExists(_SelLVItem.Name) Then
            Me._frmMain.LoadListView(_SelLVItem.Name)
            Exit Sub
        End If
        If _OpenWithDefaultApp = "" Then
        ElseIf _OpenWithDefaultApp = "Default" Then
            Me.mnuDefaultApp_Click(Me, New EventArgs)
        Else
            If Not _SelLVItem Is Nothing Then
                Me.Cursor = Cursors.WaitCursor
                Dim newproc As Process = Process.Start(_OpenWithDefaultApp, """" + _SelLVItem.Name + """")
                Me.Cursor = Cursors.Default
            End If

        End If
    End Sub

    ''' <summary>
    ''' Clears the selection and redraws, then chooses the crop mode as UcpB_SelectionReset does.
    ''' The item's Tag must hold an LVItemProps.
    ''' </summary>
    Private Sub mnuResetSelection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuResetSelection.Click
        UcpB.ResetSelectionAndRefresh()
        If Not Me._SelectedImage Is Nothing Then Me._SelectedImage = Nothing
        Me._Selected = False
        If Not _SelLVItem Is Nothing Then
            Dim lvi As LVItemProps = _SelLVItem.Tag
            If Not lvi.Img Is Nothing Then
                enableCrop(True, True)
            Else
                enableCrop(False, False)
            End If
        Else
            enableCrop(False, False)
        End If
        enableMenus()
    End Sub

    Private Sub mnuPrintPreview_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPrintPreview.Click
        _frmMain.PrintPreviewToolStripMenuItem_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Stores the print count in the item's Number. GetImage and chkPrint_CheckedChanged set the
    ''' control from Number, so the two stay in step.
    ''' </summary>
    Private Sub nudPrints_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudPrints.ValueChanged
        If Not _SelLVItem Is Nothing Then
            CType(_SelLVItem.Tag, LVItemProps).Number = Me.nudPrints.Value
        End If

    End Sub

    Private Sub mnuPageSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPageSetup.Click
        ' Page setup is only offered when printing is enabled globally.
        If blnPrintingEnabled Then Me._frmMain.PageSetup()

    End Sub

    Private Sub mnuOpenWithDefaultAutoStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpenWithDefaultAutoStart.Click
        ' The autostart entry sits under the default-app item. Its OwnerItem is passed with a
        ' synthetic right-button event, so the right-click toggle logic runs unchanged.
        mnuDefaultApp_MouseDown(DirectCast(sender, ToolStripMenuItem).OwnerItem, New MouseEventArgs(MouseButtons.Right, 1, 1, 1, 0))
    End Sub
    Friend Sub mnuOpenWithAutoStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Same approach for an application item: the parent item and a synthetic right click reach
        ' mnuOpenWithApp_MouseDown.
        mnuOpenWithApp_MouseDown(DirectCast(sender, ToolStripMenuItem).OwnerItem, New MouseEventArgs(MouseButtons.Right, 1, 1, 1, 0))
    End Sub

    ''' <summary>
    ''' blnDontUpdate pauses main-form updates while the properties dialog is open and is cleared in
    ''' Finally. If the dialog reports a change for an unedited item, JPEG files get the properties
    ''' written through the open stream and are then reloaded. Other types keep the change as a new
    ''' in-memory Bitmap that counts as an edit. Select Case compares the extension exactly, so
    ''' ".JPG" takes the Case Else branch. Items that already hold an edited image are left
    ''' unchanged.
    ''' </summary>
    Private Sub mnuProperties_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuProperties.Click
        Dim Img As Image = Me.UcpB.Image
        Try
            Me._frmMain.blnDontUpdate = True
            If My.Forms.frmImgProp.ShowPictureProperties(Img, _SelLVItem.Name) Then
                If Not _SelLVItem Is Nothing AndAlso DirectCast(_SelLVItem.Tag, LVItemProps).Img Is Nothing Then
                    Dim NewImage As Image
                    Select Case IO.Path.GetExtension(Me._SelLVItem.Name)
                        Case ".jpg", ".jpeg", ".jpe"
                            SaveImgProperties(Img, _SelLVItem.Name, Me.UcpB.Stream)
                            UcpB.Load(_SelLVItem.Name, _SelLVItem) 'reload jpeg Image stream into preview
                        Case Else
                            NewImage = New Bitmap(Img)
                            SetLVItemProps(_SelLVItem, NewImage, NewImage.Size)
                            Me.UcpB.Image = NewImage
                    End Select

                End If
            End If
        Finally
            Me._frmMain.blnDontUpdate = False
        End Try
    End Sub

    Private Sub mnuFullScreen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFullScreen.Click, btnFSExit.Click
        ' Toggles full screen. The exit button in the full-screen panel shares this handler, and a
        ' Nothing Tag counts as off.
        SetFullScreen(Not CBool(mnuFullScreen.Tag))

    End Sub

    ''' <summary>
    ''' Entering full screen stores the current time in both timestamps, then hides and disables the
    ''' button panel and menu so frmViewer_Resize treats them as absent. It maximizes the form
    ''' without a border and starts the cursor-hide timer. Leaving full screen first passes the
    ''' shown item to the main list view, because GetImage skips that while in full screen. It
    ''' restores the layout, stops every timer, sets the stop flag and shows the cursor again if it
    ''' was hidden.
    ''' </summary>
    Private Sub SetFullScreen(ByVal enable As Boolean)
        Me.mnuFullScreen.Tag = enable
        If enable Then
            Me.UcpB.FullScreenMode = True
            Me._tLastFSPanelHide = DateAndTime.Timer
            Me._tLastMouseHide = Me._tLastFSPanelHide
            Me.pnlFullScreen.Visible = False
            Me.Panel1.Visible = False
            Me.Panel1.Enabled = False
            Me.MenuStrip1.Visible = False
            Me.MenuStrip1.Enabled = False
            Me.WindowState = FormWindowState.Maximized
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
            Me.TimerMouseHide.Enabled = True
            frmViewer_Resize(Me, New EventArgs)
            Me._blnStopSlideShow = False
        Else
            If Not Me._SelLVItem Is Nothing Then Me._frmMain.Listview.SelImagePath = Me._SelLVItem.Name
            Me.UcpB.FullScreenMode = False
            Me.pnlFullScreen.Visible = False
            Me.Panel1.Visible = True
            Me.Panel1.Enabled = True
            Me.MenuStrip1.Visible = True
            Me.MenuStrip1.Enabled = True
            Me.WindowState = FormWindowState.Normal
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
            TimerSlideShow.Stop()
            TimerPnlHide.Enabled = False
            TimerMouseHide.Enabled = False
            TimerSlideShow.Enabled = False
            Me._blnStopSlideShow = True
            If Not _CursorVisible Then
                Cursor.Show()
                _CursorVisible = True
            End If
            frmViewer_Resize(Me, New EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' One-shot: the timer stops itself, records the time and hides the cursor if it is visible.
    ''' SetFullScreenTimers restarts it.
    ''' </summary>
    Private Sub TimerMouseHide_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerMouseHide.Tick
        gStatus = "frmViewer.TimerMouseHide_Tick"
        TimerMouseHide.Stop()
        Me._tLastMouseHide = DateAndTime.Timer
        If Me._CursorVisible Then
            Cursor.Hide()
            _CursorVisible = False
        End If
    End Sub
    ''' <summary>
    ''' Last mouse event seen, used to drop moves that repeat the same position.
    ''' </summary>
    Private _LastMouseArgs As MouseEventArgs
    Private Sub frmViewer_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If Not _LastMouseArgs Is Nothing AndAlso Not e Is Nothing AndAlso e.Location = _LastMouseArgs.Location Then
            '////mouse move same location (done by windowsForms NC bug if mouse goes via menu bar-> inducing cursor hiding bug)
            Exit Sub
        End If
        SetFullScreenTimers()
        _LastMouseArgs = e
    End Sub

    ''' <summary>
    ''' Does nothing outside full screen. A move more than 1 second after the last handling shows
    ''' the cursor and restarts the hide countdown. It also places the panel centred near the
    ''' bottom: with a box of 1920×1080 and a 400×60 panel, Top is 1080 − 90 = 990 and Left is (1920
    ''' − 400) \ 2 = 760. Restarting the panel timer keeps the panel visible while the mouse keeps
    ''' moving.
    ''' </summary>
    Private Sub SetFullScreenTimers()

        If CBool(Me.mnuFullScreen.Tag) Then
            If DateAndTime.Timer - Me._tLastMouseHide > 1 Then
                If Me._CursorVisible = False Then
                    Cursor.Show()
                    _CursorVisible = True
                End If
                Me._tLastMouseHide = DateAndTime.Timer
                TimerMouseHide.Stop()
                TimerMouseHide.Start()

            End If
            If DateAndTime.Timer - Me._tLastFSPanelHide > 1 Then
                Me._tLastFSPanelHide = DateAndTime.Timer
                Me.pnlFullScreen.Top = Me.UcpB.ClientRectangle.Height - CInt(1.5 * pnlFullScreen.Height)
                Me.pnlFullScreen.Left = (Me.UcpB.ClientRectangle.Width - pnlFullScreen.Width) \ 2
                Me.pnlFullScreen.Visible = True
                'Set ZOrder of pnlFullScreen
                Me.pnlFullScreen.BringToFront()
                Me.TimerPnlHide.Stop()
                Me.TimerPnlHide.Start()

            End If
        End If
    End Sub

    ''' <summary>
    ''' The timer is stopped during the tick, because DoEvents could otherwise let another tick
    ''' start before this one ends. After the last item the show wraps to 0. _Index is written
    ''' before SetIndex, so the offset computed there is 0 and any non-image items are skipped
    ''' forward. Example: with 3 items, index 2 goes to 0.
    ''' </summary>
    Private Sub TimerSlideShow_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerSlideShow.Tick
        Me.TimerSlideShow.Stop()
        If Me._blnStopSlideShow Then
            Me._blnStopSlideShow = False
            Me.TimerSlideShow.Stop()
            Exit Sub
        End If
        ClsGlobal.DoEvents()
        If Me.Index < Me._frmMain.Listview.Items.Count - 1 Then
            Me._Index += 1
        Else
            Me._Index = 0
        End If
        Me.SetIndex(Me._Index)
        Me.TimerSlideShow.Start()
        ClsGlobal.DoEvents()
    End Sub

    ''' <summary>
    ''' Clears the stop flag and starts the timer with the current interval. It also restarts the
    ''' full-screen timers so the panel stays up.
    ''' </summary>
    Private Sub btnSlideShow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSlideShow.Click
        Me._blnStopSlideShow = False
        Me.TimerSlideShow.Enabled = True
        SetFullScreenTimers()
    End Sub

    ''' <summary>
    ''' Setting the stop flag as well as stopping the timer makes any tick already queued exit
    ''' without advancing.
    ''' </summary>
    Private Sub btnSlideShowStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSlideShowStop.Click
        Me.TimerSlideShow.Stop()
        Me.TimerSlideShow.Enabled = False
        Me._blnStopSlideShow = True
        SetFullScreenTimers()
    End Sub

    ''' <summary>
    ''' Recording the time means a new mouse move less than 1 second later does not bring the panel
    ''' back.
    ''' </summary>
    Private Sub btnFSClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFSClose.Click
        Me.pnlFullScreen.Visible = False
        Me._tLastFSPanelHide = DateAndTime.Timer
    End Sub

    ''' <summary>
    ''' The menu text is read as seconds, so "5" gives 5000 ms. Unlike the SlideShowTimerMS
    ''' property, no range check is done here.
    ''' </summary>
    Private Sub mnuSlideShowSecs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSlideShowSecs5.Click, mnuSlideShowSecs3.Click, _
            mnuSlideShowSecs2.Click, mnuSlideShowSecs10.Click, mnuSlideShowSecs1.Click, mnuSlideShowSecs0.Click
        Dim mnuSender As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        Me._SlideShowTimerMS = CDbl(mnuSender.Text) * 1000
        UnCheckSlideShowMenus()
        mnuSender.Checked = True
        Me.TimerSlideShow.Interval = Me._SlideShowTimerMS
    End Sub

    ''' <summary>
    ''' Unchecks the items in the slide-show menu whose exact type is ToolStripMenuItem.
    ''' </summary>
    Private Sub UnCheckSlideShowMenus()

        For Each menu As ToolStripItem In Me.mnuSlideShow.DropDownItems
            If menu.GetType Is GetType(ToolStripMenuItem) Then _
                DirectCast(menu, ToolStripMenuItem).Checked = False
        Next

    End Sub

    ''' <summary>
    ''' When the free-value item loses its check mark, its label drops the number.
    ''' </summary>
    Private Sub mnuSlideShowSecsFree_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSlideShowSecsFree.CheckedChanged
        If Not mnuSlideShowSecsFree.Checked Then
            Me.mnuSlideShowSecsFree.Text = GetLang("FreeValue", "Freier Wert", Me)
        End If

    End Sub

    ''' <summary>
    ''' Cancel or empty input exits. Values above 0 and up to 100 seconds become milliseconds, for
    ''' example "2.5" gives 2500. Anything else leaves 0 and shows an invalid-value message, for
    ''' example "150".
    ''' </summary>
    Private Sub mnuSlideShowSecsFree_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSlideShowSecsFree.Click
        Dim str As String = InputBox(GetLang("PauseSecs", "Pause in Sekunden?", Me), GetLang("SlideShow", "Dia Show", Me), "100", -1, -1)
        If String.IsNullOrEmpty(str) Then Exit Sub
        Dim SecsFree As Integer = 0
        If IsNumeric(str) AndAlso CDbl(str) > 0 AndAlso CDbl(str) <= 100 Then SecsFree = CDbl(str) * 1000
        If SecsFree > 0 And SecsFree <= 100000 Then
            Me.TimerSlideShow.Interval = SecsFree
            UnCheckSlideShowMenus()
            Me._SlideShowTimerMS = SecsFree
            Me.mnuSlideShowSecsFree.Text = GetLang("FreeValue", "Freier Wert", Me) + " " + str
            Me.mnuSlideShowSecsFree.Checked = True
        Else
            MsgBox(GetLang("InvalidValue", "Ungültiger Wert!", Me))
        End If
    End Sub

    ''' <summary>
    ''' The picture box starts below the menu while the menu is visible or enabled. In full screen
    ''' it takes the whole form size, since the borderless form has no frame. In normal mode its
    ''' height leaves room for the button panel and the menu: a client height of 800 with a 24 menu
    ''' and a 60 panel gives 716.
    ''' </summary>
    Private Sub frmViewer_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Me.UcpB.Left = Me.ClientRectangle.Left
        If Me.MenuStrip1.Visible OrElse Me.MenuStrip1.Enabled Then
            Me.UcpB.Top = Me.ClientRectangle.Top + Me.MenuStrip1.Height
        Else
            Me.UcpB.Top = Me.ClientRectangle.Top
        End If
        If CBool(Me.mnuFullScreen.Tag) Then
            Me.UcpB.Width = Me.Width
        Else
            Me.UcpB.Width = Me.ClientRectangle.Width
        End If
        If Me.Panel1.Visible OrElse Me.Panel1.Enabled Then
            Me.UcpB.Height = Me.ClientRectangle.Height - Me.Panel1.Height - Me.MenuStrip1.Height
        Else
            Me.UcpB.Height = Me.Height
        End If

    End Sub

    ''' <summary>
    ''' One-shot: hides the panel and records the time, so the panel only reappears after a later
    ''' mouse move.
    ''' </summary>
    Private Sub TimerPnlHide_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerPnlHide.Tick
        Me.pnlFullScreen.Visible = False
        Me._tLastFSPanelHide = DateAndTime.Timer
        Me.TimerPnlHide.Stop()
    End Sub

    ''' <summary>
    ''' UcpB.Edit returns the edited picture or Nothing, and Nothing leaves everything unchanged. A
    ''' result follows the same steps as cropping: an undo entry, storage as the item's image, a
    ''' fitted view, a rebuilt thumbnail and a single unsaved entry. The crop controls then show the
    ''' edit-undo label.
    ''' </summary>
    Private Sub mnuEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEdit.Click
        Dim img As Image = Me.UcpB.Edit
        If Not img Is Nothing AndAlso Not _SelLVItem Is Nothing Then
            Dim lvi As LVItemProps = _SelLVItem.Tag
            ClsGlobal.AddToUndo(lvi.Path, "", GetLang("Edit", "Bildbearbeitung", Me), clsUndo.EnumActionType.Grafic, _SelLVItem, lvi.Path, Nothing, , lvi.Img)
            UcpB.Image = img
            clsGrafics.SetLVItemProps(_SelLVItem, img, img.Size)
            btnZoom_Click(sender, e)
            ClsGlobal.DoEvents() ' Otherwise no update of listview in refreshpics
            _SelLVItem.ImageIndex = -1
            CType(_frmMain.Listview, PictureListView.ucPictureListview).GetPicsForLVItem(_SelLVItem, False)
            ClsGlobal.DoEvents() ' Otherwise no update of listview in refreshpics
            If Not DirectCast(_frmMain.Listview, PictureListView.ucPictureListview).colUnsavedItems.Contains(_SelLVItem.Name) Then
                DirectCast(_frmMain.Listview, PictureListView.ucPictureListview).colUnsavedItems.Add(New clsCol.CheckedItem(_SelLVItem))
            End If

            enableCrop(True, True, True)
            enableMenus()
        End If
    End Sub


    Private Sub Me_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
    End Sub

    Private Sub mnuHist_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHist.Click
        ' Shows the histogram of the displayed image, cast to Bitmap.
        ShowHist(CType(Me.UcpB.Image, Bitmap))
    End Sub

    Private Sub btnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEdit.Click
        mnuEdit_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Flips only an edited in-memory image, matching the condition enableMenus uses to enable this
    ''' item.
    ''' </summary>
    Private Sub mnuFlipVert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFlipVert.Click
        If Not _SelLVItem Is Nothing Then
            Dim lvi As LVItemProps = _SelLVItem.Tag
            If Not lvi Is Nothing AndAlso Not lvi.Img Is Nothing Then RotateFlipImage(_SelLVItem, Drawing.RotateFlipType.RotateNoneFlipY)
        End If
    End Sub

    Private Sub mnuFlipHoriz_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFlipHoriz.Click
        If Not _SelLVItem Is Nothing Then
            Dim lvi As LVItemProps = _SelLVItem.Tag
            If Not lvi Is Nothing AndAlso Not lvi.Img Is Nothing Then RotateFlipImage(_SelLVItem, Drawing.RotateFlipType.RotateNoneFlipX)
        End If

    End Sub

    ''' <summary>
    ''' Xor True inverts the check mark, which becomes the global colour-profile setting. The
    ''' current path is then reloaded so the new setting applies to the picture shown.
    ''' </summary>
    Private Sub mnuUseEmbeddedColorProfile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUseEmbeddedColorProfile.Click
        Dim checked As Boolean = True
        mnuUseEmbeddedColorProfile.Checked = mnuUseEmbeddedColorProfile.Checked Xor checked
        clsGrafics.UseEmbeddedColorProfile = mnuUseEmbeddedColorProfile.Checked
        UcpB.Load(UcpB.path)
    End Sub


    Private Sub UcpB_StartViewer(ByVal sender As Object, ByVal e As System.EventArgs) Handles UcpB.StartViewer

    End Sub

    ''' <summary>
    ''' Copies the selection when there is one, and otherwise a new Bitmap of the whole displayed
    ''' image. Either way, paste is enabled in the main form.
    ''' </summary>
    Private Sub mnuCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCopy.Click
        If Not _SelectedImage Is Nothing Then
            Clipboard.SetImage(Me._SelectedImage)
            _frmMain.PasteToolStripMenuItem.Enabled = True
        Else
            Clipboard.SetImage(New Bitmap(Me.UcpB.Image))
            _frmMain.PasteToolStripMenuItem.Enabled = True
        End If
    End Sub


    ''' <summary>
    ''' The favourites submenu is filled from the main form's favourites the first time it opens,
    ''' while it is still empty.
    ''' </summary>
    Private Sub mnuFavorites_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuFavorites.DropDownOpening
        If Me.mnuFavorites.DropDownItems.Count = 0 Then ClsGlobal.InitCMenu(frmMain.mnuFavorites.DropDownItems, Me.mnuFavorites.DropDownItems)
    End Sub

    ''' <summary>
    ''' The prompt is filled with the current file name, and cancel or empty input exits. The rename
    ''' goes through the main list view's label-edit handler with the item's index, so it follows
    ''' the same steps as an in-place rename. CancelEdit set by that handler signals failure.
    ''' </summary>
    Private Sub mnuRename_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRename.Click
        If Not _SelLVItem Is Nothing Then
            Dim newName As String = InputBox(GetLang("NewName", "Neuer Name?", Me), "New name", IO.Path.GetFileName(_SelLVItem.Name), -1, -1)
            If String.IsNullOrEmpty(newName) Then Exit Sub
            Dim le As New LabelEditEventArgs(_SelLVItem.Index, newName)
            Me._frmMain.Listview.ucPictureListview_AfterLabelEdit(sender, le)
            If le.CancelEdit Then
                MessageBox.Show(GetLang("FileNameCouldNotBeChanged", "Der Dateiname konnte nicht geändert werden!", Me), "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If

    End Sub

    Private Sub mnuRotate180_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRotate180.Click
        ' Turns the image 180 degrees through RotateFlipImage.
        RotateFlipImage(_SelLVItem, Drawing.RotateFlipType.Rotate180FlipNone)
    End Sub

    ''' <summary>
    ''' Needs a selection. The dialog edits the selected bitmap, and a result is drawn straight onto
    ''' the displayed image inside _SelRectangle, so the rest of the picture is kept. The selection
    ''' is reset first. Then, as with cropping, the displayed image is stored as the item's edited
    ''' image, the thumbnail is rebuilt and the item is added to the unsaved collection.
    ''' </summary>
    Private Sub mnuRemoveRedEyes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRemoveRedEyes.Click
        If Not _SelectedImage Is Nothing Then
            Using frm As New clsZoomPictureBox.frmRemoveRedEyes
                Dim img As Image = frm.EditBitmap(CType(_SelectedImage, Bitmap))
                If Not img Is Nothing AndAlso Not _SelLVItem Is Nothing Then
                    UcpB.ResetSelection()
                    Using g As Graphics = Graphics.FromImage(UcpB.Image)
                        g.DrawImage(img, _SelRectangle)
                    End Using
                    'UcpBox -> Enable save/undo
                    Dim lvit As LVItemProps = DirectCast(_SelLVItem.Tag, LVItemProps)
                    ClsGlobal.AddToUndo(lvit.Path, "", GetLang("RemoveRedEyes", "Rote Augen entfernen", Me), clsUndo.EnumActionType.RemoveRedEyes, _SelLVItem, lvit.Path, Nothing, , lvit.Img)
                    clsGrafics.SetLVItemProps(_SelLVItem, UcpB.Image, UcpB.Image.Size)
                    ClsGlobal.DoEvents() ' Otherwise no update of listview in refreshpics
                    _SelLVItem.ImageIndex = -1
                    CType(_frmMain.Listview, PictureListView.ucPictureListview).GetPicsForLVItem(_SelLVItem, False)
                    ClsGlobal.DoEvents() ' Otherwise no update of listview in refreshpics
                    If Not DirectCast(_frmMain.Listview, PictureListView.ucPictureListview).colUnsavedItems.Contains(_SelLVItem.Name) Then
                        DirectCast(_frmMain.Listview, PictureListView.ucPictureListview).colUnsavedItems.Add(New clsCol.CheckedItem(_SelLVItem))
                    End If
                End If
            End Using
        End If
    End Sub

End Class
