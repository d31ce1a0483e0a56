' Prints the checked list items, or the selected ones in virtual mode, as a grid of pictures, one
' grid per page. BeginPrint resets the page counters and the progress bar; PrintPage then picks a
' layout from _picsPerPage and calls one page routine per page; EndPrint frees any image still
' held. The page routines share _iStart (where the next page starts in the item list), _iPrint
' (copies of the current item still to print) and _lPrintImg (the image being drawn), so one
' item's copies can continue from one page onto the next. _blnImageLoaded records whether
' _lPrintImg was created here and must be disposed, or is borrowed from a cache or the viewer.
Option Compare Text

Imports System.Drawing.Printing
Imports System.Globalization
Imports System.IO
Imports LibBrabeTro
Imports PictureListView
Imports prjFTP

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IFrmLang

#Region "Declarations"

#End Region

#Region "Printing"


    ''' <summary>
    ''' Print the document
    ''' </summary>
    Private Sub PrintDocument1_BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) _
        Handles PrintDocument1.BeginPrint
        ' Every job starts from page 1 with no item consumed and no copies pending, which makes
        ' the first page routine call run its skip pass.
        Page = 1
        _iStart = 0
        _iPrint = 0

        Dim numImagesToprint As Integer

        ' The progress bar counts images, not pages, so its maximum comes from the same collection
        ' the page routines walk: checked items normally, ColSelected in virtual mode.
        If Not Listview.VirtualMode Then
            numImagesToprint = GetPrintsColChecked()
        Else
            numImagesToprint = GetPrintsColSelected()
        End If

        GetNumPages(True)
        ClsGlobal.gStatusProgressbar.Maximum = numImagesToprint
        ClsGlobal.gStatusProgressbar.Minimum = 0
        ClsGlobal.gStatusProgressbar.Value = 0
        ClsGlobal.gStatusProgressbar.Visible = True
    End Sub

    Private Sub PrintDocument1_EndPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) _
        Handles PrintDocument1.EndPrint
        ' Only an image this code created (rotated copy, download or file load) is disposed; a
        ' borrowed image stays alive because _blnImageLoaded is False for it.
        If _blnImageLoaded Then
            If _lPrintImg IsNot Nothing Then
                _lPrintImg.Dispose()
                _lPrintImg = Nothing
            End If
        End If
        ClsGlobal.gStatusProgressbar.Visible = False
    End Sub


    Private Sub PrintDocument1_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) _
    Handles PrintDocument1.PrintPage
        ' Stops the job when there is no layout (_picsPerPage = 0) or nothing to print, so the
        ' page routines never index an empty collection.
        If Listview.VirtualMode Then
            If _picsPerPage = 0 OrElse DirectCast(Listview, ucPictureListview).ColSelected.Count = 0 Then
                e.Cancel = True
                Exit Sub
            End If
        Else
            If _picsPerPage = 0 OrElse Listview.CheckedItems.Count = 0 Then
                e.Cancel = True
                Exit Sub
            End If
        End If

        Dim GrUnit As GraphicsUnit
        Dim PrintRect As Rectangle
        ' MarginBounds is in hundredths of an inch, which is the unit PrinterUnit.Display stands
        ' for in the conversions below.
        PrintRect = e.MarginBounds
        Debug.Print(e.Graphics.PageUnit.ToString)

        ' The sized layout (-1) draws in real units: 100 hundredths (1 inch) becomes 254 tenths of
        ' a millimetre, and after the integer division, 25 mm; in the inch branch it becomes 1000
        ' thousandths, then 1 inch. The integer division drops any fraction.
        If _picsPerPage = -1 Then
            If RegionInfo.CurrentRegion.IsMetric Then
                GrUnit = GraphicsUnit.Millimeter
                PrintRect = PrinterUnitConvert.Convert(PrintRect, PrinterUnit.Display, PrinterUnit.TenthsOfAMillimeter)
                PrintRect = New Rectangle(PrintRect.X \ 10, PrintRect.Y \ 10, PrintRect.Width \ 10,
                                          PrintRect.Height \ 10)

            Else
                GrUnit = GraphicsUnit.Inch
                PrintRect = PrinterUnitConvert.Convert(PrintRect, PrinterUnit.Display, PrinterUnit.ThousandthsOfAnInch)
                PrintRect = New Rectangle(PrintRect.X \ 1000, PrintRect.Y \ 1000, PrintRect.Width \ 1000,
                                          PrintRect.Height \ 1000)
            End If
        Else
            ' Every grid layout keeps Display units, so PrintRect stays equal to MarginBounds.
            GrUnit = GraphicsUnit.Display
        End If
        e.Graphics.PageUnit = GrUnit

        Debug.Print("Numpages: " & NumPages.ToString)
        Dim prnPage As Integer
        ' Maps the job-relative counter Page to the real page number; with FromPage = 3 the first
        ' call prints page 3. A PrintRange other than these two leaves prnPage at 0 and
        ' HasMorePages unset.
        Select Case e.PageSettings.PrinterSettings.PrintRange
            Case PrintRange.SomePages
                prnPage = Page + e.PageSettings.PrinterSettings.FromPage - 1
            Case PrintRange.AllPages
                prnPage = Page
        End Select

        Debug.Print("PRX" & e.PageSettings.PrinterResolution.X.ToString)
        Debug.Print("PU" & e.Graphics.PageUnit.ToString)
        Debug.Print("PA" & e.PageSettings.PrintableArea.ToString)
        Debug.Print("PB" & e.PageBounds.ToString)
        Debug.Print("MB" & e.MarginBounds.ToString)
        Debug.Print("Fakt")

        ' Clips drawing to the margin and moves the origin to the margin's top-left corner, so the
        ' page routines can place cells starting at (0,0).
        If PrintRect.Left = 0 AndAlso PrintRect.Top = 0 AndAlso PrintRect.Bottom = 0 AndAlso PrintRect.Right = 0 Then
        Else
            e.Graphics.SetClip(PrintRect)
            If PrintRect.Left <> 0 OrElse PrintRect.Top <> 0 Then
                e.Graphics.TranslateTransform(PrintRect.Left, PrintRect.Top)
            End If
        End If
        ' These counts use the landscape-cell grid, any other positive count uses the portrait
        ' grid, and -1 uses the sized layout.
        If _picsPerPage = 2 OrElse _picsPerPage = 6 _
            OrElse _picsPerPage = 8 OrElse _picsPerPage = 32 OrElse _picsPerPage = 128 Then
            PrintPageLandScape(e, prnPage)
        ElseIf _picsPerPage > 0 Then
            PrintPageSqareNumbers(e, prnPage)
        ElseIf _picsPerPage = -1 Then
            PrintPageSized(e, prnPage)
        End If
        ' The job goes on until the real page number reaches ToPage for a page range, or NumPages
        ' for all pages.
        Page = Page + 1
        Select Case e.PageSettings.PrinterSettings.PrintRange
            Case PrintRange.SomePages
                e.HasMorePages = prnPage < e.PageSettings.PrinterSettings.ToPage
            Case PrintRange.AllPages
                e.HasMorePages = prnPage < NumPages
        End Select
    End Sub

    ''' <summary>
    ''' Prints a single page in landscape mode
    ''' </summary>
    ''' <param name="e">Pagedata</param>
    ''' <param name="PrintPage">Pagenumber</param>
    Private Sub PrintPageLandScape(ByVal e As PrintPageEventArgs, ByVal PrintPage As Integer)
        ' Static locals keep the current image's aspect ratio and list item across calls, so a
        ' copy that continues on the next page can reuse them without reloading the image.
        Static dwidth, dheight As Double
        Static _lItem As ListViewItem
        Dim BlnAbort As Boolean
        Dim columns As Integer = _Columns
        Dim rows As Integer = _Rows
        Dim BlnRot As Boolean = _blnImageLoaded
        Dim blnNextImage As Boolean
        Dim blnNewpage As Boolean
        Dim rWidth, rHeight As Integer
        Dim drect As Rectangle

        ' The layout assumes portrait paper and turns the images instead; a landscape page raises
        ' an exception for PrintPage's caller.
        If e.PageSettings.Landscape = True Then
            Throw New ApplicationException("Landscape not allowed!")
        End If
        ' On the first call, replays the cells of every page before PrintPage and counts the items
        ' they use, so printing can start mid-job. Example: 2 cells per page, PrintPage 2, first
        ' item Number 3: cell 1 takes item 1 and leaves 2 copies, cell 2 leaves 1, so _iStart = 1
        ' and one copy of item 1 is still pending.
        If _iStart = 0 Then
            blnNextImage = True

            Dim iskip As Integer = 0
            For iPage As Integer = 1 To PrintPage - 1
                For x As Integer = 0 To columns - 1
                    For y As Integer = 0 To rows - 1
                        If _iPrint <= 0 Then
                            iskip = iskip + 1
                            Dim iteml As ListViewItem

                            If Listview.VirtualMode Then
                                iteml = DirectCast(Listview, ucPictureListview).ColSelected(iskip - 1)
                            Else
                                iteml = Listview.CheckedItems(iskip - 1)
                            End If


                            Dim iprn As Integer = CType(iteml.Tag, LVItemProps).Number
                            _iPrint = iprn
                            ' A Number of 0 still counts as one copy, so every item uses at least
                            ' one cell.
                            If _iPrint = 0 Then
                                _iPrint = 1
                            End If
                        Else
                        End If
                        _iPrint = _iPrint - 1
                    Next
                Next
            Next
            ' _iStart now holds the count of items consumed, so the index iitem = _iStart - 1
            ' points at the last of them.
            _iStart = iskip
        Else
            ' On later calls the pending copy count came from the previous page, so it must not be
            ' reset from Number again.
            blnNextImage = False
        End If
        Dim iitem As Integer = _iStart - 1
        Debug.Print("_iStart: " & _iStart.ToString)
        For x As Integer = 0 To columns - 1
            For y As Integer = 0 To rows - 1
                Try
                    ' While copies remain, the cell repeats the current item. Only the first cell
                    ' after the skip pass reloads it, because its image was never loaded.
                    If _iPrint > 0 Then
                        _iPrint = _iPrint - 1
                        If blnNextImage = False Then
                            blnNewpage = False
                        Else
                            blnNewpage = True
                        End If
                    Else
                        iitem = iitem + 1
                        blnNewpage = True
                        blnNextImage = False
                    End If
                    Debug.Print("i:" & iitem.ToString)
                    ' Running past the end of the collection sets BlnAbort, which leaves both
                    ' loops and ends the page early.
                    If (Not Listview.VirtualMode AndAlso iitem < Listview.CheckedItems.Count) _
                        OrElse (Listview.VirtualMode AndAlso iitem < DirectCast(Listview, ucPictureListview).ColSelected.Count) Then
                        ClsGlobal.gStatusProgressbar.Value += 1
                        Dim item As ListViewItem

                        If blnNewpage Then
                            ' Frees the previous image before the next one is loaded, but only
                            ' when it was created here (BlnRot).
                            If BlnRot AndAlso _lPrintImg IsNot Nothing Then
                                _lPrintImg.Dispose()
                                _lPrintImg = Nothing
                                GC.Collect()
                            End If

                            If Listview.VirtualMode Then
                                item = DirectCast(Listview, ucPictureListview).ColSelected(iitem)
                            Else
                                item = Listview.CheckedItems(iitem)
                            End If

                            _lItem = item
                            ClsGlobal.SetStatusLabel(ClsGlobal.GetLang("Printing", "Drucke", Me) & " " & iitem &
                                         " " & item.Name)
                            Dim lvip As LVItemProps = item.Tag

                            ' Starts this item's copy count at Number - 1, because this cell
                            ' prints the first copy; the skip pass already set the count when
                            ' blnNextImage is True.
                            If blnNextImage = False Then
                                If lvip.Number > 1 Then
                                    _iPrint = lvip.Number - 1
                                End If
                            End If

                            ' A cached picture is used directly when it is already landscape; a
                            ' portrait one is copied first, so the rotation below changes the
                            ' copy, which is later disposed, not the cache.
                            If lvip.Img IsNot Nothing Then
                                _lPrintImg = lvip.Img
                                BlnRot = False
                                If _lPrintImg.Width < _lPrintImg.Height Then
                                    _lPrintImg = New Bitmap(_lPrintImg)
                                    BlnRot = True
                                End If
                            ElseIf _frmViewer.PicPath = lvip.Path Then
                                _lPrintImg = _frmViewer.UcpB.Image
                                BlnRot = False
                                If _lPrintImg.Width < _lPrintImg.Height Then
                                    _lPrintImg = New Bitmap(_lPrintImg)
                                    BlnRot = True
                                End If
                            ElseIf TypeOf item Is clsPictureFTPListview.FTPLVItem Then
                                _lPrintImg =
                                    clsFTPWebDav.DownloadImage(CType(item, clsPictureFTPListview.FTPLVItem).FTPProps, 0)
                                BlnRot = True
                            ElseIf File.Exists(lvip.Path) AndAlso
                                   ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(
                                       Path.GetExtension(lvip.Path) & ".", StringComparison.CurrentCultureIgnoreCase) _
                                   <> -1 Then
                                _lPrintImg = Image.FromFile(lvip.Path, clsGrafics.UseEmbeddedColorProfile)
                                BlnRot = True
                            ElseIf item.ImageIndex > 0 Then
                                _lPrintImg = item.ListView.LargeImageList.Images(item.ImageIndex)
                            End If
                            If _lPrintImg IsNot Nothing Then
                                ' Portrait images are turned 90 degrees so every picture fits the
                                ' landscape cells; dwidth is the width-to-height ratio after
                                ' turning.
                                If _lPrintImg.Width < _lPrintImg.Height Then
                                    _lPrintImg.RotateFlip(RotateFlipType.Rotate90FlipNone)
                                End If

                                dwidth = _lPrintImg.Width / _lPrintImg.Height
                            End If
                        Else
                            ' A repeated copy reuses the item remembered in the static, which may
                            ' come from the previous page.
                            item = _lItem
                        End If

                        ' Without an image the cell stays blank; the Finally block still runs.
                        If _lPrintImg Is Nothing Then
                            Continue For
                        End If

                        ' Each cell is the margin area divided by the grid, and the image is
                        ' fitted inside it by aspect ratio. Example: cell 400x300 and ratio 2.0
                        ' give height 200; ratio 1.0 gives height 400, which is clamped to 300
                        ' with width 300.
                        If _picsPerPage > 1 Then
                            Dim mwidth, mheight As Integer
                            mwidth = e.MarginBounds.Width \ columns
                            mheight = e.MarginBounds.Height \ rows
                            Dim x2pos As Integer = x * mwidth
                            Dim y2pos As Integer = y * mheight

                            rWidth = mwidth

                            If _blnFitToPage = False Then
                                rHeight = rWidth / dwidth
                                If rHeight > mheight Then
                                    rHeight = mheight
                                    rWidth = rHeight * dwidth
                                End If
                            Else
                                rHeight = mheight
                            End If
                            drect = New Rectangle(x2pos, y2pos, rWidth, rHeight)
                            Debug.Print(drect.ToString)
                        End If
                        ' Each draw failure asks the user: Retry draws again, Ignore leaves the
                        ' cell empty, and Abort rethrows.
                        If _blnFitToPage = False Then

                            Do Until 1 = 2
                                Try
                                    ClsGlobal.gStatus = "frmMain.PrintPageLandScape Print Image " & If(item Is Nothing, "", item.Name)
                                    e.Graphics.DrawImage(_lPrintImg, drect)
                                    Exit Do
                                Catch ex As Exception
                                    Dim mr As MsgBoxResult = _
                                        MsgBox("Error! Print Image " & item.Name & vbCrLf & ex.Message, _
                                               MsgBoxStyle.AbortRetryIgnore, "Error!")
                                    Select Case mr
                                        Case MsgBoxResult.Retry
                                            Continue Do
                                        Case MsgBoxResult.Ignore
                                            Exit Do
                                        Case MsgBoxResult.Abort
                                            ' The rethrown exception lands in the cell-level Catch
                                            ' below, which passes it to
                                            ' clsErrorHandling.HandleError.
                                            Throw ex
                                    End Select

                                End Try

                            Loop


                        Else
                            ' Fit mode fills the whole cell and crops the source to the cell's
                            ' ratio, centred. Example: cell 400x300 (1.333) and image 3000x1500
                            ' (2.0) give a source 2000 wide with a 500-pixel offset at full
                            ' height.
                            dwidth = rWidth / rHeight
                            dheight = _lPrintImg.Width / _lPrintImg.Height
                            Dim sheight, swidth As Integer
                            Dim xoffs, yOffs As Integer
                            If dheight > dwidth Then
                                swidth = _lPrintImg.Height * dwidth
                                xoffs = (_lPrintImg.Width - swidth) \ 2
                                sheight = _lPrintImg.Height
                                yOffs = 0
                            Else
                                sheight = _lPrintImg.Width / dwidth
                                yOffs = (_lPrintImg.Height - sheight) \ 2
                                swidth = _lPrintImg.Width
                                xoffs = 0
                            End If
                            Dim srect As New Rectangle(xoffs, yOffs, swidth, sheight)
                            Dim sunit As GraphicsUnit = GraphicsUnit.Pixel

                            Do Until 1 = 2
                                Try
                                    ClsGlobal.gStatus = "frmMain.PrintPageLandScape Print Image Fit " & item.Name
                                    e.Graphics.DrawImage(_lPrintImg, drect, srect, _
                                                         sunit)
                                    Exit Do
                                Catch ex As Exception
                                    Dim mr As MsgBoxResult = _
                                        MsgBox("Error! Print Image fit " & item.Name & vbCrLf & ex.Message, _
                                               MsgBoxStyle.AbortRetryIgnore, "Error!")
                                    Select Case mr
                                        Case MsgBoxResult.Retry
                                            Continue Do
                                        Case MsgBoxResult.Ignore
                                            Exit Do
                                        Case MsgBoxResult.Abort
                                            Throw ex
                                    End Select
                                End Try
                            Loop
                        End If
                    Else
                        ' No items are left, so the remaining cells of this page stay empty.
                        BlnAbort = True
                        Exit For
                    End If
                Catch ex As Exception
                    ' Any failure is confined to its cell; the loop moves on to the next cell.
                    clsErrorHandling.HandleError(ex, "frmMain.PrintPageLandScape")
                Finally
                    blnNewpage = False
                End Try
                ClsGlobal.DoEvents(0)
            Next
            If BlnAbort Then
                Exit For
            End If
        Next

        ' Stores whether _lPrintImg is owned. It is disposed now only when no copies are pending;
        ' otherwise the next page reuses it and EndPrint frees it at the end.
        _blnImageLoaded = BlnRot
        If BlnRot Then
            If _lPrintImg IsNot Nothing AndAlso _iPrint <= 0 Then
                _lPrintImg.Dispose()
                _lPrintImg = Nothing
                GC.Collect()
            End If
        End If
        ' The next page starts at the last item used; its pending copies decide whether that item
        ' repeats or the next one is taken.
        _iStart = iitem + 1
    End Sub


    ''' <summary>
    ''' Prints a single pagew in square numbers
    ''' </summary>
    ''' <param name="e">Page data</param>
    ''' <param name="PrintPage">Pagenumber</param>
    Private Sub PrintPageSqareNumbers(ByVal e As PrintPageEventArgs, ByVal PrintPage As Integer)
        ' Static locals carry the item and aspect ratio over to the next page, as in
        ' PrintPageLandScape.
        Static dwidth, dheight As Double
        Static _lItem2 As ListViewItem
        Dim BlnAbort As Boolean, BlnRot As Boolean = _blnImageLoaded
        Dim columns As Integer = _Columns
        Dim rows As Integer = _Rows
        Dim blnNextImage As Boolean
        Dim blnNewpage As Boolean
        Dim x2pos, y2pos, rWidth, rHeight As Integer
        Dim drect As Rectangle
        If e.PageSettings.Landscape = True Then
            Throw New ApplicationException("Landscape not allowed!")
        End If
        ' Same skip pass as in the landscape layout, but each skipped cell also advances the
        ' progress bar.
        If _iStart = 0 Then
            blnNextImage = True

            Dim iskip As Integer = 0
            For iPage As Integer = 1 To PrintPage - 1
                For x As Integer = 0 To columns - 1
                    For y As Integer = 0 To rows - 1
                        ClsGlobal.gStatusProgressbar.Value += 1
                        If _iPrint <= 0 Then
                            iskip = iskip + 1
                            Dim item As ListViewItem
                            If Listview.VirtualMode Then
                                item = DirectCast(Listview, ucPictureListview).ColSelected(iskip - 1)
                            Else
                                item = Listview.CheckedItems(iskip - 1)
                            End If

                            Dim iprn As Integer = CType(item.Tag, LVItemProps).Number
                            _iPrint = iprn
                            If _iPrint = 0 Then
                                _iPrint = 1
                            End If
                        Else
                        End If
                        _iPrint = _iPrint - 1
                    Next
                Next
            Next
            _iStart = iskip
        Else
            blnNextImage = False
        End If
        Debug.Print("_iStart: " & _iStart.ToString)
        Dim iitem As Integer = _iStart - 1
        Dim item2 As ListViewItem = Nothing
        For i2 As Integer = 0 To columns - 1
            For y As Integer = 0 To rows - 1

                Try
                    ' The bar advances for every cell visited, including repeated copies and the
                    ' cell that finds the list exhausted.
                    ClsGlobal.gStatusProgressbar.Value += 1
                    If _iPrint > 0 Then
                        _iPrint = _iPrint - 1
                        If blnNextImage = False Then
                            blnNewpage = False
                        Else
                            blnNewpage = True
                        End If
                    Else
                        iitem = iitem + 1
                        blnNewpage = True
                        blnNextImage = False
                    End If

                    Debug.Print("i: " & iitem.ToString & " IX:" & i2 & " IY:" & y)
                    If (Not Listview.VirtualMode AndAlso iitem < Listview.CheckedItems.Count) _
                       OrElse (Listview.VirtualMode AndAlso iitem < DirectCast(Listview, ucPictureListview).ColSelected.Count) Then
                        If blnNewpage Then
                            If BlnRot AndAlso _lPrintImg IsNot Nothing Then
                                _lPrintImg.Dispose()
                                _lPrintImg = Nothing
                                GC.Collect()
                            End If

                            If Listview.VirtualMode Then
                                item2 = DirectCast(Listview, ucPictureListview).ColSelected(iitem)
                            Else
                                item2 = Listview.CheckedItems(iitem)
                            End If
                            _lItem2 = item2
                            ClsGlobal.SetStatusLabel(ClsGlobal.GetLang("Printing", "Drucke", Me) & " " & iitem & " " & item2.Name)
                            Dim lvip As LVItemProps = item2.Tag
                            If blnNextImage = False Then
                                If lvip.Number > 1 Then
                                    _iPrint = lvip.Number - 1
                                End If
                            End If
                            ' This layout makes every picture portrait: only a wider-than-tall
                            ' cached image is copied and later turned.
                            If lvip.Img IsNot Nothing Then
                                _lPrintImg = lvip.Img
                                BlnRot = False
                                If _lPrintImg.Width > _lPrintImg.Height Then
                                    _lPrintImg = New Bitmap(_lPrintImg)
                                    BlnRot = True
                                End If
                            ElseIf ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(
                                       Path.GetExtension(lvip.Path).ToLower & ".") <> -1 Then
                                ' The viewer's image is borrowed only while it has an open stream.
                                If _frmViewer.PicPath = lvip.Path AndAlso _frmViewer.UcpB.Stream IsNot Nothing Then
                                    _lPrintImg = _frmViewer.UcpB.Image
                                    BlnRot = False
                                    If _lPrintImg.Width > _lPrintImg.Height Then
                                        _lPrintImg = New Bitmap(_lPrintImg)
                                        BlnRot = True
                                    End If
                                ElseIf TypeOf item2 Is clsPictureFTPListview.FTPLVItem Then
                                    _lPrintImg =
                                        clsFTPWebDav.DownloadImage(CType(item2, clsPictureFTPListview.FTPLVItem).FTPProps, 0)
                                    BlnRot = True
                                ElseIf File.Exists(lvip.Path) Then
                                    _lPrintImg = Image.FromFile(lvip.Path, clsGrafics.UseEmbeddedColorProfile)
                                    BlnRot = True
                                ElseIf item2.ImageIndex > 0 Then
                                    _lPrintImg = item2.ListView.LargeImageList.Images(item2.ImageIndex)
                                End If
                            Else
                                ' An unsupported extension only produces a message; no new image
                                ' is loaded for this cell.
                                MsgBox(String.Format(ClsGlobal.GetLang("FormatCantBePrinted", "Die Datei {0} kann nicht gedruckt werden!", "general"), lvip.Path))
                            End If

                            If _lPrintImg IsNot Nothing Then
                                ' Turns landscape images upright; dwidth is the width-to-height
                                ' ratio after turning.
                                If _lPrintImg.Width > _lPrintImg.Height Then
                                    _lPrintImg.RotateFlip(RotateFlipType.Rotate90FlipNone)
                                End If
                                dwidth = _lPrintImg.Width / _lPrintImg.Height
                            End If
                        Else
                            item2 = _lItem2
                        End If
                        If _lPrintImg Is Nothing Then
                            Continue For
                        End If
                        If _picsPerPage > 1 Then
                            Dim mwidth, mheight As Integer
                            mwidth = e.MarginBounds.Width \ columns
                            ' The row height is divided by columns too, so this layout relies on a
                            ' grid with as many rows as columns.
                            mheight = e.MarginBounds.Height \ columns
                            x2pos = i2 * mwidth
                            y2pos = y * mheight
                            rWidth = mwidth

                            If _blnFitToPage = False Then
                                rHeight = rWidth / dwidth

                                If rHeight > mheight Then
                                    rHeight = mheight
                                    rWidth = rHeight * dwidth
                                End If
                            Else
                                rHeight = mheight
                            End If
                        Else
                            ' A single picture is fitted to the whole margin area and centred on
                            ' the spare axis. Example: margin 650x900 and ratio 0.667 give height
                            ' 975, clamped to 900, width 600, x offset 25; a square image gets
                            ' height 650 and y offset 125.
                            dwidth = _lPrintImg.Width / _lPrintImg.Height
                            x2pos = 0
                            y2pos = 0
                            rWidth = e.MarginBounds.Width
                            If _blnFitToPage = False Then
                                rHeight = rWidth / dwidth
                                If rHeight > e.MarginBounds.Height Then
                                    rHeight = e.MarginBounds.Height
                                    rWidth = rHeight * dwidth
                                    x2pos += (e.MarginBounds.Width - rWidth) \ 2
                                Else
                                    y2pos += (e.MarginBounds.Height - rHeight) \ 2
                                End If
                            Else
                                rHeight = e.MarginBounds.Height
                            End If

                        End If
                        drect = New Rectangle(x2pos, y2pos, rWidth, rHeight)
                        If _blnFitToPage = False Then

                            Do Until 1 = 2
                                Try
                                    ClsGlobal.gStatus = "frmMain.PrintPageSqareNumbersPrint Image " &
                                              If(item2 Is Nothing, "", item2.Name)


                                    e.Graphics.DrawImage(_lPrintImg, drect)
                                    Exit Do
                                Catch ex As Exception
                                    Dim mr As MsgBoxResult = _
                                        MsgBox("Error! Print Image " & item2.Name & vbCrLf & ex.Message, _
                                               MsgBoxStyle.AbortRetryIgnore, "Error!")
                                    Select Case mr
                                        Case MsgBoxResult.Retry
                                            Continue Do
                                        Case MsgBoxResult.Ignore
                                            Exit Do
                                        Case MsgBoxResult.Abort
                                            Throw ex
                                    End Select
                                End Try
                            Loop

                        Else
                            ' Fit mode crops the source to the target's ratio and centres it, as
                            ' in the landscape layout.
                            dwidth = rWidth / rHeight
                            dheight = _lPrintImg.Width / _lPrintImg.Height
                            Dim sheight, swidth As Integer
                            Dim xoffs, yOffs As Integer
                            If dheight > dwidth Then
                                swidth = _lPrintImg.Height * dwidth
                                xoffs = (_lPrintImg.Width - swidth) \ 2
                                sheight = _lPrintImg.Height
                                yOffs = 0
                            Else
                                sheight = _lPrintImg.Width / dwidth
                                yOffs = (_lPrintImg.Height - sheight) \ 2
                                swidth = _lPrintImg.Width
                                xoffs = 0
                            End If
                            Dim srect As New Rectangle(xoffs, yOffs, swidth, sheight)
                            Debug.Print("SourceRect " & srect.ToString)
                            Dim sunit As GraphicsUnit = GraphicsUnit.Pixel
                            Do Until 1 = 2
                                Try
                                    ClsGlobal.gStatus = "frmMain.PrintPageSqareNumbersPrint Image Fit " &
                                              If(item2 Is Nothing, "", item2.Name)
                                    e.Graphics.DrawImage(_lPrintImg, drect, srect, _
                                                         sunit)
                                    Exit Do
                                Catch ex As Exception
                                    Dim mr As MsgBoxResult = _
                                        MsgBox("Error! Print Image fit " & item2.Name & vbCrLf & ex.Message, _
                                               MsgBoxStyle.AbortRetryIgnore, "Error!")
                                    Select Case mr
                                        Case MsgBoxResult.Retry
                                            Continue Do
                                        Case MsgBoxResult.Ignore
                                            Exit Do
                                        Case MsgBoxResult.Abort
                                            Throw ex
                                    End Select
                                End Try
                            Loop
                        End If
                        Debug.Print("Dest Rectangle " & drect.ToString)
                    Else
                        BlnAbort = True
                        Exit For
                    End If
                Catch ex As Exception
                    clsErrorHandling.HandleError(ex, "frmMain.PrintPageSqareNumbers")
                Finally
                    blnNewpage = False
                End Try
                ClsGlobal.DoEvents(0)
            Next
            If BlnAbort Then
                Exit For
            End If
        Next
        ' Records ownership and frees an owned image with no copies pending, as at the end of
        ' PrintPageLandScape.
        _blnImageLoaded = BlnRot

        If BlnRot Then
            If _lPrintImg IsNot Nothing AndAlso _iPrint <= 0 Then
                _lPrintImg.Dispose()
                _lPrintImg = Nothing
                GC.Collect()
            End If
        End If
        ' Saves the start for the next page; any value other than 0 stops the skip pass from
        ' running again.
        _iStart = iitem + 1
    End Sub

#End Region

End Class
