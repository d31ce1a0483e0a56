' Prints the checked pictures of the list view at a fixed size in a grid of cells, and keeps the
' list, the folder tree and the viewer in step with file-system events. PrintPageSized draws one
' page per call: _iPrint counts the cells still owed to the current picture, _iStart holds the
' next item to print, and _lPrintImg with _blnImageLoaded carries the image and whether this form
' owns it from one page to the next. PrintDocument1_QueryPageSettings forces portrait and default
' margins before each page. The options dialog sets the cell size and fit mode this code reads.
' The watcher handlers insert, refresh or remove list items and tree nodes as files change on
' disk.
Option Compare Text

Imports System.Drawing.Printing
Imports System.Globalization
Imports System.IO
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports clsPPData.clsPictureDataListview

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Form Sizes

    'Number of Pictures

    'If Fit to page

    'Current Margin

    'position for print (Pic n. 5 --> 5 pics per x)

    'Position of printed page

#Region "Print"
    ''' <summary>
    ''' Every grid cell shows one copy of a checked picture, and an item whose Number is n fills n
    ''' cells in a row, running on to the next page if needed. The Static locals keep the aspect
    ''' ratio and the last item between calls, so a picture that runs on from the previous page can
    ''' still be drawn without reloading it.
    ''' </summary>
    Private Sub PrintPageSized(ByVal e As PrintPageEventArgs, ByVal PrintPage As Integer)
        Dim r, c As Integer
        Dim iCheckedSelected As Integer

        Dim blnReset As Boolean
        Dim blnError As Boolean
        Dim blnResetPrintPic As Boolean
        Dim blnImageLoaded As Boolean = _blnImageLoaded
        Dim rowMax As Integer = _Columns
        Dim ie As ListViewItem
        Dim tmpI As Integer
        Dim x, y As Single
        Dim iNumber As Integer
        Dim ir As RectangleF
        Dim colMax As Integer = _Rows
        Dim iWidth As Single
        Dim iHeight As Single
        Dim iSourceX, iSourceY As Integer
        Dim iSourceTop, iSourceHeight As Integer
        Static rImg As Double
        Static fImg As Double
        Static lastItem As ListViewItem
        Dim SourceRect As RectangleF
        Dim LVP As LVItemProps
        Dim PWidth As Single
        Dim PHeight As Single

        ' PrintDocument1_QueryPageSettings already forces portrait, so this only trips when
        ' another path has changed the page settings.
        If e.PageSettings.Landscape Then
            Throw New ApplicationException("Landscape not allowed!")
        End If

        ' When there is no start index yet, such as when preview jumps to a page, the earlier
        ' pages are walked without drawing, consuming Number cells per item. Example: two columns
        ' and two rows give four cells, and items with Numbers 3 and 2 on page 2 use three cells
        ' for item 1 and one for item 2. That leaves _iStart = 2 and _iPrint = 1.
        If _iStart = 0 Then
            blnResetPrintPic = True
            For tmpI = 1 To PrintPage - 1
                For c = 0 To rowMax - 1
                    For r = 0 To colMax - 1
                        Clsglobal.gStatusProgressbar.Value = Clsglobal.gStatusProgressbar.Value + 1
                        If _iPrint <= 0 Then
                            iCheckedSelected = iCheckedSelected + 1
                            If Listview.VirtualMode Then
                                ie = Listview.ColSelected(iCheckedSelected - 1)
                            Else
                                ie = Listview.CheckedItems(iCheckedSelected - 1)
                            End If
                            LVP = CType(ie.Tag, LVItemProps)
                            iNumber = LVP.Number
                            _iPrint = iNumber
                            ' A Number of zero still takes one cell, so the skip count stays in
                            ' step with the drawing loop below.
                            If _iPrint = 0 Then _iPrint = 1
                        End If
                        _iPrint = _iPrint - 1
                    Next
                Next
            Next
            ' iCheckedSelected counts items taken, so it is the list index of the last item
            ' started. The drawing loop adds one before each new item, starting from tmpI =
            ' _iStart - 1.
            _iStart = iCheckedSelected
        Else
            blnResetPrintPic = False
        End If
        Debug.Print("_iStart: " & _iStart.ToString)
        tmpI = _iStart - 1
        ie = Nothing

        ' The outer loop runs over _Columns and the inner over _Rows, so cells fill down a column
        ' before moving right. The x position comes from c and the y position from r.
        For c = 0 To rowMax - 1
            For r = 0 To colMax - 1
                Try
                    Clsglobal.gStatusProgressbar.Value = Clsglobal.gStatusProgressbar.Value + 1

                    ' A cell with _iPrint left over repeats the current picture. After the skip
                    ' pass, blnResetPrintPic is True only for the first cell, so that cell still
                    ' loads the item at tmpI, because no image is held yet.
                    If _iPrint > 0 Then
                        _iPrint = _iPrint - 1
                        If Not blnResetPrintPic Then
                            blnReset = False
                        Else
                            blnReset = True
                        End If
                    Else
                        tmpI = tmpI + 1
                        blnReset = True
                        blnResetPrintPic = False
                    End If

                    Debug.Print("i: " & tmpI.ToString & " IX:" & c & " IY:" & r)
                    ' An index past the last checked item ends the page through blnError, which
                    ' breaks both loops.
                    If (Not Listview.VirtualMode AndAlso tmpI < Listview.CheckedItems.Count) OrElse (Listview.VirtualMode AndAlso tmpI < Listview.ColSelected.Count) Then
                        ' The previous image is disposed only when this form created it
                        ' (blnImageLoaded). Images taken from the list item or the viewer are left
                        ' to their owners.
                        If blnReset Then
                            If blnImageLoaded AndAlso _lPrintImg IsNot Nothing Then
                                _lPrintImg.Dispose()
                                _lPrintImg = Nothing
                                GC.Collect()
                            End If
                            If Listview.VirtualMode Then
                                ie = Listview.ColSelected.Item(tmpI)
                            Else
                                ie = Listview.CheckedItems.Item(tmpI)
                            End If
                            lastItem = ie

                            SetStatusLabel(GetLang("Printing", "Drucke", Me) & " " & tmpI & " " & ie.Name)
                            LVP = CType(ie.Tag, LVItemProps)

                            ' A continued item already has its remaining count from the skip pass,
                            ' so _iPrint is set from Number only for a fresh item. Example: Number
                            ' 3 sets _iPrint to 2, and the next two cells reuse this image.
                            If Not blnResetPrintPic AndAlso LVP.Number > 1 Then
                                _iPrint = LVP.Number - 1
                            End If
                            'Try to access the full Image
                            If LVP.Img IsNot Nothing Then
                                _lPrintImg = LVP.img
                                blnImageLoaded = False
                                ' Landscape pictures are copied here; others are copied before they
                                ' are turned. The copy is marked as owned
                                ' so it is disposed later, while the list item's own image is left
                                ' alone.
                                If _lPrintImg.Width > _lPrintImg.Height Then
                                    _lPrintImg = New Bitmap(_lPrintImg)
                                    blnImageLoaded = True
                                End If

                            ElseIf ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(IO.Path.GetExtension(LVP.Path).ToLower & ".") = -1 Then
                                Throw New ApplicationException("Invalid picture!")

                            ElseIf _frmViewer.PicPath = LVP.Path AndAlso _frmViewer.UcpB.Stream IsNot Nothing Then
                                _lPrintImg = _frmViewer.UcpB.Image
                                blnImageLoaded = False
                                If _lPrintImg.Width > _lPrintImg.Height Then
                                    _lPrintImg = New Bitmap(_lPrintImg)
                                    blnImageLoaded = True
                                End If
                            ElseIf File.Exists(LVP.Path) Then
                                _lPrintImg = Image.FromFile(LVP.Path, clsGrafics.UseEmbeddedColorProfile)
                                blnImageLoaded = True
                            Else
                                'We don't have the image
                                'Fallback to Thumbnail !
                                _lPrintImg = Nothing
                                blnImageLoaded = False
                                ' The thumbnail from the large image list is used only when the
                                ' item has an image index above zero.
                                If ie.ImageIndex > 0 Then
                                    _lPrintImg = ie.ListView.LargeImageList.Images.Item(ie.ImageIndex)
                                End If
                            End If
                            If _lPrintImg IsNot Nothing Then
                                ' In metric regions the cell size from the options is multiplied
                                ' by ten before drawing.
                                If RegionInfo.CurrentRegion.IsMetric Then
                                    PWidth = _PrintWidth * 10
                                    PHeight = _PrintHeight * 10
                                Else
                                    PWidth = _PrintWidth
                                    PHeight = _PrintHeight
                                End If
                                ' The picture is turned 90 degrees when its orientation differs
                                ' from the cell's. A borrowed image is copied first, so the list
                                ' item's or viewer's image is never turned. Example: 4000x3000 in
                                ' a 100x150 cell becomes 3000x4000, and rImg = 0.75.
                                If ((_lPrintImg.Width > _lPrintImg.Height) AndAlso PHeight > PWidth) OrElse ((_lPrintImg.Height > _lPrintImg.Width) AndAlso PWidth > PHeight) Then
                                    If Not blnImageLoaded Then
                                        _lPrintImg = New Bitmap(_lPrintImg)
                                        blnImageLoaded = True
                                    End If
                                    _lPrintImg.RotateFlip(RotateFlipType.Rotate90FlipNone)
                                End If
                                rImg = _lPrintImg.Width / _lPrintImg.Height
                            End If
                        Else
                            ' On a repeat cell the image and rImg come from the earlier cell, and
                            ' lastItem supplies the name for status and error messages.
                            ie = lastItem
                        End If
                        If _lPrintImg IsNot Nothing Then
                            If RegionInfo.CurrentRegion.IsMetric Then
                                PWidth = _PrintWidth * 10
                                PHeight = _PrintHeight * 10
                            Else
                                PWidth = _PrintWidth
                                PHeight = _PrintHeight
                            End If

                            x = c * PWidth
                            y = r * PHeight
                            iWidth = PWidth

                            ' Without fit-to-page the picture keeps its ratio inside the cell.
                            ' Example: a cell of 100x150 with rImg 0.75 gives a height of 133,
                            ' which fits. With rImg 0.5 the height would be 200, so it is capped
                            ' at 150 and the width becomes 75.
                            If Not _blnFitToPage Then
                                iHeight = CInt(iWidth / rImg)
                                If iHeight > PHeight Then
                                    iHeight = PHeight
                                    iWidth = CInt(iHeight * rImg)
                                End If
                            Else
                                iHeight = PHeight
                            End If
                            If Not _blnFitToPage Then
                                ir = New RectangleF(x, y, iWidth, iHeight)
                                ' The loop repeats the draw while the user chooses Retry. Ignore
                                ' leaves the cell empty, and Abort rethrows into the per-cell
                                ' handler, so the page goes on with the next cell.
                                While True
                                    Try
                                        Clsglobal.gStatus = "frmMain.PrintPageSqareNumbersPrint Image " & If(ie IsNot Nothing, ie.Name, "")
                                        e.Graphics.DrawImage(_lPrintImg, ir)
                                        Exit While
                                    Catch ex As Exception
                                        Select Case MsgBox("Error! Print Image " & ie.Name & vbCrLf & ex.Message, MsgBoxStyle.AbortRetryIgnore, "Error!")
                                            Case MsgBoxResult.Retry
                                                'DoNothing
                                            Case MsgBoxResult.Ignore
                                                Exit While
                                            Case MsgBoxResult.Abort
                                                Throw ex
                                        End Select
                                    Finally

                                    End Try
                                End While
                            Else
                                ' Fit-to-page fills the whole cell and crops the picture around
                                ' its centre. rImg is overwritten here with the cell ratio.
                                ir = New RectangleF(x, y, iWidth, iHeight)

                                rImg = iWidth / iHeight
                                fImg = _lPrintImg.Width / _lPrintImg.Height
                                ' When the picture is relatively wider than the cell, full height
                                ' is kept and the width is cut: iSourceX is the source width and
                                ' iSourceY its left offset. Example: a cell of 100x150 (0.667) and
                                ' a picture of 3000x4000 (0.75) give a width of 2000 and an offset
                                ' of 500.
                                If fImg > rImg Then
                                    iSourceX = CInt(_lPrintImg.Height * rImg)
                                    iSourceY = (_lPrintImg.Width - iSourceX) \ 2
                                    iSourceHeight = _lPrintImg.Height
                                    iSourceTop = 0
                                Else
                                    ' Otherwise full width is kept and the height is cut, centred
                                    ' through iSourceTop.
                                    iSourceHeight = CInt(_lPrintImg.Width / rImg)
                                    iSourceTop = (_lPrintImg.Height - iSourceHeight) \ 2
                                    iSourceX = _lPrintImg.Width
                                    iSourceY = 0
                                End If

                                SourceRect = CType(New Rectangle(iSourceY, iSourceTop, iSourceX, iSourceHeight), RectangleF)
                                Debug.Print("SourceRect " & SourceRect.ToString)

                                ' The source rectangle is given in image pixels, so the unit must
                                ' be Pixel whatever the page unit is.
                                Dim UsedUnit As GraphicsUnit = GraphicsUnit.Pixel

                                While True
                                    Try
                                        Clsglobal.gStatus = "frmMain.PrintPageSqareNumbersPrint Image Fit " & If(ie Is Nothing, "", ie.Name)
                                        e.Graphics.DrawImage(_lPrintImg, ir, SourceRect, UsedUnit)
                                        Exit While
                                    Catch ex As Exception
                                        Select Case MsgBox("Error! Print Image fit " & ie.Name & vbCrLf & ex.Message, MsgBoxStyle.AbortRetryIgnore, "Error!")
                                            Case MsgBoxResult.Retry
                                                'DoNothing
                                            Case MsgBoxResult.Ignore
                                                Exit While
                                            Case MsgBoxResult.Abort
                                                Throw ex
                                        End Select
                                    Finally

                                    End Try
                                End While
                            End If
                            Debug.Print("Dest Rectangle " & ir.ToString)
                        End If
                    Else
                        blnError = True
                        Exit For
                    End If
                Catch ex As Exception
                    clsErrorHandling.HandleError(ex, "frmMain.PrintPageSqareNumbers")
                Finally
                    ' Only the first cell of a page may treat a leftover count as needing a fresh
                    ' load.
                    blnResetPrintPic = False
                End Try
                ' Pumping messages per cell keeps the UI and progress bar responsive while a page
                ' renders.
                DoEvents(0)
            Next
            If blnError Then
                Exit For
            End If
        Next

        ' Ownership of the image is stored for the next page. An owned image is disposed only when
        ' no repeats remain, so a picture that runs on to the next page stays loaded.
        _blnImageLoaded = blnImageLoaded
        If blnImageLoaded AndAlso _lPrintImg IsNot Nothing AndAlso _iPrint <= 0 Then
            _lPrintImg.Dispose()
            _lPrintImg = Nothing
            GC.Collect()
        End If
        ' The next call starts with the item after the last one begun on this page.
        _iStart = tmpI + 1
    End Sub
    'MSDN rules that I should not wright to Printdocument.margin as this should be done in the queryPageSettings event
    Private Sub PrintDocument1_QueryPageSettings(ByVal sender As Object, ByVal e As System.Drawing.Printing.QueryPageSettingsEventArgs) Handles PrintDocument1.QueryPageSettings
        ' Runs before each page is printed, so the margin and orientation set here apply to that
        ' page's PrintPage call.
        Debug.Print(e.PageSettings.PrintableArea.ToString)

        'this call back fortunately catches any changes at all to margins, so a "CustomMargins" event is not even needed (I dont think, have not tested)
        If Not _blnMarginSet Then
            ' Margins takes left, right, top and bottom, so the horizontal hard margin is used for
            ' both sides and the vertical one for top and bottom. Margins chosen by the user
            ' (_blnMarginSet) are left alone.
            e.PageSettings.Margins = New Printing.Margins(CInt(PageSetupDialog1.PageSettings.HardMarginX), CInt(PageSetupDialog1.PageSettings.HardMarginX), CInt(PageSetupDialog1.PageSettings.HardMarginY), CInt(PageSetupDialog1.PageSettings.HardMarginY))
        End If

        'This may be moot, but is called first, before printpage event
        e.PageSettings.Landscape = False
        ' With OriginAtMargins False, drawing coordinates are not shifted by the margins, so the
        ' cell positions in PrintPageSized are measured from the graphics origin.
        Me.PrintDocument1.OriginAtMargins = False
    End Sub

    ''' <summary>
    ''' Opens the preview only when some item is checked (or selected, in virtual mode). GetNumPages
    ''' can cancel through Canceled, and it provides NumPages for the page range.
    ''' </summary>
    Friend Sub PrintPreviewToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not ClsGlobal.blnPrintingEnabled Then Exit Sub
        If (Not Listview.VirtualMode AndAlso Listview.CheckedItems.Count > 0) OrElse (Listview.VirtualMode And Listview.ColSelected.Count > 0) Then

            Dim Canceled As Boolean
            GetNumPages(Canceled)
            If Canceled = True Then
                Exit Sub
            End If

            Using PrintPreview As New frmPrintPreview
                PrintPreview.PPC.Document = PrintDocument1

                ' With no pages the minimum is 0, so it matches the maximum of 0. Otherwise the
                ' range runs from 1 to NumPages.
                PrintDocument1.PrinterSettings.MinimumPage = If(NumPages = 0, NumPages, 1)
                PrintDocument1.PrinterSettings.MaximumPage = NumPages
                PrintDocument1.PrinterSettings.FromPage = PrintDocument1.PrinterSettings.MinimumPage
                PrintDocument1.PrinterSettings.ToPage = PrintDocument1.PrinterSettings.MaximumPage

                PrintDialog1.AllowSomePages = True
                PrintDocument1.PrinterSettings.PrintRange = System.Drawing.Printing.PrintRange.AllPages
                Try
                    PrintPreview.ShowDialog()

                    ' Invalidating after the dialog closes makes the control render again the next
                    ' time the document is shown.
                    PrintPreview.PPC.InvalidatePreview()
                Catch ex As System.Exception
                    MsgBox(ex.Message)
                End Try
            End Using
        End If

    End Sub
#End Region
    ''' <summary>
    ''' A fixed count per page sets _picsPerPage. Otherwise -1 marks sized printing, and the cell
    ''' width and height feed PrintPageSized.
    ''' </summary>
    Private Sub OptionsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not ClsGlobal.blnPrintingEnabled Then Exit Sub
        Dim Res As DialogResult = frmSettings.ShowDialog()
        If Res = System.Windows.Forms.DialogResult.OK Then
            If frmSettings.optPrintNumber.Checked Then
                _picsPerPage = CInt(frmSettings.nudPicsPerPage.Value)
            Else
                _picsPerPage = -1
                _PrintWidth = frmSettings.nudPicWidth.Value
                _PrintHeight = frmSettings.nudPicHeight.Value

            End If

            _blnFitToPage = frmSettings.chkFitToPage.Checked

        End If
    End Sub
    ''' <summary>
    ''' Menus are disabled and then rebuilt after _tvIsSelected is set, so enableMenus sees the tree
    ''' as the active selection.
    ''' </summary>
    Private Sub clsTVAfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles clsTV.AfterSelect
        Clsglobal.gStatus = "frmMain.clsTVAfterSelect Start"
        DisableMenus(False, False)

        _tvIsSelected = True
        enableMenus()
    End Sub
    Private Sub clsTV_FolderSelected(ByVal Sender As Object, ByVal e As ClsGlobal.FolderSelectedEventArgs) Handles clsTV.FolderSelected
        ClsGlobal.gStatus = "frmMain.clsTV_FolderSelected Start"
        ' While thumbnails are drawing or the list is still loading a folder, messages are pumped
        ' once. If it is still busy, the selection is cancelled instead of starting a second load.
        If (clsGrafics.IsDrawing > 0 OrElse (Listview.isLoading AndAlso clsTV.InitialDir <> "")) Then
            'Don't allow Folderselect event to be Fired before Listview is finished
            DoEvents(0)
            If Listview.isLoading OrElse clsGrafics.IsDrawing > 0 Then
                e.Cancel = True
                Exit Sub
            End If
        End If
        Try
            'Update previously selected items to the folder before the folder is changed
            If Not _blnDontAddFolder Then
                If Folders.Count > 0 Then
                    If Listview.SelLVItem IsNot Nothing Then
                        'ListView.SelItem sets the SelLVItem automatically to the last selected Item if called
                        Folders.Item(iFolder).selImagePath = Listview.SelLVItem.Name
                    End If
                End If
            End If
            ' The two flags let callers change the tree selection without reloading the list or
            ' adding a history entry.
            If Not _blnDontLoadLV Then
                ClsGlobal.gStatus = "frmMain.clsTV_FolderSelected LoadListview"
                LoadListView(e.Folder)
                Listview.path = e.Folder
            End If

            If Not _blnDontAddFolder Then
                ClsGlobal.gStatus = "frmMain.clsTV_FolderSelected addPathToFolders"
                AddPathToFolders(e.Folder, Nothing)
            End If
        Catch ex As UnauthorizedAccessException
            MsgBox(ex.Message)
        Catch ex As Exception
            ' Access errors wrapped by other code are shown as a plain message, and all other
            ' errors go to the central handler.
            If ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType Is GetType(UnauthorizedAccessException) Then
                MsgBox(ex.InnerException.Message)
            Else
                clsErrorHandling.HandleError(ex, "")
            End If
        End Try
    End Sub
    Private Sub FSWatcher_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles clsTV.ONFSWatcher_Changed
        Dim FSW As FileSystemWatcher
        Dim ff As ListViewItem
        Try
            FSW = CType(sender, FileSystemWatcher)
            If _blnDontUpdate OrElse gShutdown Then
            Else
                ' The same path within 1000 ms of the last handled event is ignored, because
                ' watchers often raise several Changed events per save. Example: events 400 ms
                ' apart for one file run only once. Option Compare Text makes the path comparison
                ' case-insensitive.
                If e.FullPath <> _LastPath OrElse Environment.TickCount - _LastTime >= 1000 Then
                    ClsGlobal.gStatus = "FSWatcher_Changed Path: " & FSW.Path & " Fullpath: " & e.FullPath & " Lastpath: " & _LastPath & " Lasttime: " & Environment.TickCount - _LastTime
                    If File.Exists(e.FullPath) Then
                        _LastPath = e.FullPath
                        _LastTime = Environment.TickCount

                        ' Only plain file items are refreshed; DataLVItem entries are skipped. The
                        ' item must lie in the tree's current folder or already be in the list.
                        ff = Listview.GetItems(e.FullPath)
                        If ff IsNot Nothing AndAlso TypeOf ff IsNot DataLVItem Then
                            If IO.Path.GetDirectoryName(e.FullPath) = clsTV.InitialDir OrElse Listview.ListViewContainsKey(e.FullPath) Then

                                ' The wait lets the writing program release the file before it is
                                ' read again.
                                ClsGlobal.WaitForReadWritable(e.FullPath, 1000)
                                Listview.UpdateLVItem(e.FullPath, "", False, False)
                            End If
                        End If
                        ' The viewer reloads when the changed file is the one it shows.
                        If _frmViewer IsNot Nothing AndAlso _frmViewer.Visible AndAlso (e.FullPath = _frmViewer.PicPath OrElse e.FullPath = _frmViewer.UcpB.path) Then
                            ClsGlobal.WaitForReadWritable(e.FullPath, 1000)
                            _frmViewer.GetImage(e.FullPath, Nothing, Nothing)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "frmMain.FSWatcher_Changed")
        End Try
    End Sub
    Private Sub FSWatcher_Created(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles clsTV.ONFSWatcher_Created
        If gShutdown Then Exit Sub
        Dim FSW As FileSystemWatcher
        Dim FichTmp As ListViewItem
        Try
            FSW = CType(sender, FileSystemWatcher)
            ClsGlobal.gStatus = "FSWatcher_Created Path: " & FSW.Path & " Fullpath: " & e.FullPath
            ' A new folder goes to the folder list, and no list item is made for it here.
            If DirectoryExists(e.FullPath) Then AddFolder(e.FullPath) : Exit Sub
            ClsGlobal.WaitForReadWritable(e.FullPath, 1500)

            FichTmp = Listview.GetItems(e.FullPath)
            ' With no category or FTP source active, any path is considered; otherwise only
            ' existing non-data items are.
            If (Listview.Category Is Nothing AndAlso Listview.FTPProps Is Nothing) OrElse (FichTmp IsNot Nothing AndAlso TypeOf FichTmp IsNot DataLVItem) Then
                If String.Equals(IO.Path.GetDirectoryName(e.FullPath), clsTV.InitialDir, StringComparison.CurrentCultureIgnoreCase) OrElse Listview.ListViewContainsKey(e.FullPath) Then
                    Debug.Print(e.Name)

                    ' is also used for Slideshow
                    ' Check to see if the inserted Fichier is in the current LV's path if so, add it, otherwise discard
                    If File.Exists(e.FullPath) Then
                        ' IndexOf is not affected by Option Compare Text, so this match is
                        ' case-sensitive.
                        If e.FullPath.IndexOf("New_ScannedImage") <> -1 Then
                            ClsGlobal.WaitForReadWritable(e.FullPath, 1000)

                        End If
                        ' After the insert, the entry is removed again when it is outside the
                        ' list's folder and not checked, so only checked items from other folders
                        ' stay listed.
                        Listview.InsertLVItem(e.FullPath, True, True, True, Nothing, Nothing, False, True)
                        If Listview.path IsNot Nothing AndAlso Not String.Equals(IO.Path.GetDirectoryName(e.FullPath), Listview.path, StringComparison.CurrentCultureIgnoreCase) AndAlso Not Listview.ColChecked.Contains(e.FullPath) Then
                            'This item should not be listed for this directory removing it !
                            Listview.RemoveByKey(e.FullPath)
                        End If
                    ElseIf DirectoryExists(e.FullPath) Then
                        If e.FullPath.IndexOf("New_ScannedImage") <> -1 Then
                            ClsGlobal.WaitForReadWritable(e.FullPath, 1000)
                        End If

                        Listview.InsertLVItem(e.FullPath, True, True, True, Nothing, Nothing, True, False)
                        If Listview.path IsNot Nothing AndAlso Not String.Equals(IO.Path.GetDirectoryName(e.FullPath), Listview.path, StringComparison.CurrentCultureIgnoreCase) AndAlso Not Listview.ColChecked.Contains(e.FullPath) Then
                            'This item should not be listed for this directory removing it !
                            Listview.RemoveByKey(e.FullPath)
                        End If
                    End If
                End If
            End If

            If _frmViewer IsNot Nothing AndAlso _frmViewer.Visible AndAlso String.Equals(e.FullPath, _frmViewer.PicPath, StringComparison.CurrentCultureIgnoreCase) Then _frmViewer.GetImage(e.FullPath, Nothing, Nothing)
            ' Recording the path and time makes the Changed event that usually follows a create
            ' fall inside the 1000 ms window and get skipped.
            _LastPath = e.FullPath
            _LastTime = Environment.TickCount
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "frmMain.FSWatcher_Created")
        End Try
    End Sub
    Private Sub FSWatcher_Deleted(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles clsTV.ONFSWatcher_Deleted
        Try
            Dim FSW As FileSystemWatcher = CType(sender, FileSystemWatcher)
            ClsGlobal.gStatus = "frmMain.FSWatcher_Deleted Path: " & FSW.Path & " Fullpath: " & e.FullPath

            ' Tree nodes are looked up by full path as the key, including child nodes, and are
            ' found before the item is removed from the list.
            Dim nod() As TreeNode = clsTV.Nodes.Find(e.FullPath, True)
            If gShutdown Then Exit Sub
            ClsGlobal.gStatus = "frmMain.FSWatcher_Deleted Check Path"
            If Listview.Category Is Nothing AndAlso Listview.FTPProps Is Nothing Then
                ' Option Compare Text makes this folder comparison case-insensitive.
                If IO.Path.GetDirectoryName(e.FullPath) = Listview.path OrElse Listview.ListViewContainsKey(e.FullPath) Then
                    DeleteLVItem(e.FullPath)
                End If
            End If
            ' Assigning Index to itself runs its setter again for the picture that was removed.
            If _frmViewer IsNot Nothing AndAlso _frmViewer.Visible AndAlso e.FullPath = _frmViewer.PicPath Then _frmViewer.Index = _frmViewer.Index

            ' The tree is updated only when a node with this path exists, meaning a folder was
            ' deleted.
            If nod IsNot Nothing AndAlso nod.GetUpperBound(0) <> -1 Then
                ClsGlobal.gStatus = "frmMain.FSWatcher_Deleted UpdateTreeview"
                clsTV.UpdateTreeview("", e.FullPath, False)
            End If
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "frmMain.FSWatcher_Deleted")
        End Try
    End Sub
    ''' <summary>
    ''' Only records the disposed watcher's path in the global status.
    ''' </summary>
    Private Sub FSWatcher_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles clsTV.ONFSWatcher_Disposed
        Try
            Dim FSW As FileSystemWatcher
            FSW = CType(sender, FileSystemWatcher)

            ClsGlobal.gStatus = "FSWatcher_Disposed Path: " & FSW.Path

        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "frmMain.FSWatcher_Disposed")
        End Try
    End Sub
    ''' <summary>
    ''' Watcher errors are written to the global status and are not shown to the user.
    ''' </summary>
    Private Sub FSWatcher_Error(ByVal sender As Object, ByVal e As System.IO.ErrorEventArgs) Handles clsTV.ONFSWatcher_Error
        Try
            Dim FSW As FileSystemWatcher
            FSW = CType(sender, FileSystemWatcher)
            ClsGlobal.gStatus = "FSWatcher_Error Path: " & FSW.Path & " Error " & e.GetException().Message
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "frmMain.FSWatcher_Error")
        End Try
    End Sub
End Class
