' Prints the checked list items, or the selected ones in virtual mode, as pictures laid out in a
' grid on each page, repeating each item as often as its Number asks. BeginPrint resets the page
' counter, the resume position and the progress bar. Each PrintPage call sets units and clipping,
' picks a layout method from _picsPerPage and decides whether more pages follow. The layout
' methods share _iStart, _iPrint, _lPrintImg and _blnImageLoaded, so an item's copies can run
' across a page break without reloading its image, and EndPrint disposes the last image when the
' print code owns it. Option Compare Text makes the path comparisons done with = case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Data.Common
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.Security.AccessControl
Imports LibBrabeTro
Imports prjFTP.clsPictureFTPListview
Imports clsPPData.clsPictureDataListview
Imports LibBrabeTro.clsGrafics
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsErrorHandling
Imports LibBrabeTro.clsFTPWebDav
Imports LibBrabeTro.frmSelect
Imports LibBrabeTro.clsBackup
Imports System.Drawing.Printing
Imports System.Drawing

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements LibBrabeTro.IFrmLang

    ''' <summary>
    ''' One-based count of PrintPage calls in the current job; BeginPrint sets it to 1 and PrintPage
    ''' adds one after each page.
    ''' </summary>
    Private Page As Integer
    ''' <summary>
    ''' Position in the checked or selected items from which the next page resumes; the layout
    ''' methods set it to the last used index plus one. Zero means not yet positioned, which makes a
    ''' layout method skip the cells of all pages before the one being printed.
    ''' </summary>
    Dim _iStart As Integer
    ''' <summary>
    ''' Copies of the current item still to print; it counts down by one per grid cell and may carry
    ''' over to the next page.
    ''' </summary>
    Dim _iPrint As Integer
    ''' <summary>
    ''' Image drawn into the current cell, kept between cells and pages while copies of the same
    ''' item remain.
    ''' </summary>
    Dim _lPrintImg As Image
    ''' <summary>
    ''' Total page count; PrintPage stops asking for more pages once the printed page number reaches
    ''' it.
    ''' </summary>
    Friend NumPages As Integer
    ''' <summary>
    ''' True when _lPrintImg was loaded or copied by the print code itself, so it is disposed here
    ''' rather than left to its source.
    ''' </summary>
    Private _blnImageLoaded As Boolean

    Private Sub PrintDocument1_BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles PrintDocument1.BeginPrint
        ' These fields survive between jobs, so each job must reset them before its first page.
        Page = 1
        _iStart = 0
        _iPrint = 0
        ' Virtual mode counts ColSelected and normal mode counts CheckedItems, the same lists the
        ' layout methods read, and the result becomes the progress bar's maximum.
        Dim prints As Integer
        If Not Listview.VirtualMode Then
            prints = GetPrintsColChecked()
        Else
            prints = GetPrintsColSelected()
        End If
        GetNumPages(True)

        gStatusProgressbar.Maximum = prints
        gStatusProgressbar.Minimum = 0
        gStatusProgressbar.Value = 0
        gStatusProgressbar.Visible = True
    End Sub

    Private Sub PrintDocument1_EndPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles PrintDocument1.EndPrint
        ' Only an image flagged as owned is disposed, so an image taken from a list tag or the
        ' viewer stays intact.
        If _blnImageLoaded Then
            If _lPrintImg IsNot Nothing Then
                _lPrintImg.Dispose()
                _lPrintImg = Nothing
            End If
        End If
        gStatusProgressbar.Visible = False
    End Sub

    Private Sub PrintDocument1_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage
        ' An empty layout or an empty list cancels the job before anything is drawn.
        If Not Listview.VirtualMode Then
            If _picsPerPage = 0 OrElse Listview.CheckedItems.Count = 0 Then
                e.Cancel = True
                Exit Sub
            End If
        Else
            If _picsPerPage = 0 OrElse Listview.ColSelected.Count = 0 Then
                e.Cancel = True
                Exit Sub
            End If
        End If

        Dim ru As GraphicsUnit
        Dim box As Rectangle = e.MarginBounds
        ' The sized layout (-1) works in millimetres or inches, depending on whether the current
        ' region is metric. The margin box is converted from display units (hundredths of an inch)
        ' and cut to whole units: a 650-wide margin becomes 1651 tenths of a millimetre and then
        ' 165 mm, or 6500 thousandths and then 6 inches.
        If _picsPerPage = -1 Then
            If RegionInfo.CurrentRegion.IsMetric Then
                ru = GraphicsUnit.Millimeter
                box = PrinterUnitConvert.Convert(box, PrinterUnit.Display, PrinterUnit.TenthsOfAMillimeter)
                box = New Rectangle(box.X \ 10, box.Y \ 10, box.Width \ 10, box.Height \ 10)
            Else
                ru = GraphicsUnit.Inch
                box = PrinterUnitConvert.Convert(box, PrinterUnit.Display, PrinterUnit.ThousandthsOfAnInch)
                box = New Rectangle(box.X \ 1000, box.Y \ 1000, box.Width \ 1000, box.Height \ 1000)
            End If
        Else
            ' The grid layouts keep display units, matching e.MarginBounds, which they use for
            ' cell sizes.
            ru = GraphicsUnit.Display
        End If
        ' The unit is set before the clip and transform, so their coordinates are read in that
        ' unit.
        e.Graphics.PageUnit = ru

        ' PrintPage is the absolute page number. With SomePages and FromPage 3, the first call
        ' (Page 1) prints page 3, and the layout method skips the cells of pages 1 and 2. Other
        ' ranges leave PrintPage at 0.
        Dim PrintPage As Integer
        Select Case e.PageSettings.PrinterSettings.PrintRange
            Case System.Drawing.Printing.PrintRange.SomePages
                PrintPage = Page + e.PageSettings.PrinterSettings.FromPage - 1
            Case System.Drawing.Printing.PrintRange.AllPages
                PrintPage = Page
        End Select

        ' A non-empty margin box becomes the clip, and the origin moves to its top-left corner so
        ' the layouts can place cells starting at (0,0).
        If Not (box.Left = 0 AndAlso box.Top = 0 AndAlso box.Bottom = 0 AndAlso box.Right = 0) Then
            e.Graphics.SetClip(box)
            If Not (box.Left = 0 AndAlso box.Top = 0) Then
                e.Graphics.TranslateTransform(box.Left, box.Top)
            End If
        End If

        ' Layouts of 2, 6, 8, 32 or 128 pictures go to PrintPageLandScape, which turns tall
        ' pictures sideways. Other positive counts go to PrintPageSqareNumbers, and -1 goes to
        ' PrintPageSized.
        If _picsPerPage = 2 OrElse _picsPerPage = 6 OrElse _picsPerPage = 8 OrElse _picsPerPage = 32 OrElse _picsPerPage = 128 Then
            PrintPageLandScape(e, PrintPage)
        ElseIf _picsPerPage > 0 Then
            PrintPageSqareNumbers(e, PrintPage)
        ElseIf _picsPerPage = -1 Then
            PrintPageSized(e, PrintPage)
        End If
        Page += 1

        ' Printing stops at ToPage or NumPages, whichever comes first; with NumPages 3 and all
        ' pages, the third page sets HasMorePages to False.
        Select Case e.PageSettings.PrinterSettings.PrintRange
            Case System.Drawing.Printing.PrintRange.SomePages
                e.HasMorePages = (PrintPage < e.PageSettings.PrinterSettings.ToPage) AndAlso (PrintPage < NumPages)
            Case System.Drawing.Printing.PrintRange.AllPages
                e.HasMorePages = (PrintPage < NumPages)
        End Select
    End Sub

    ''' <summary>
    ''' Fills one portrait page with a Columns by Rows grid, turning each tall picture by 90 degrees
    ''' before drawing it into its cell.
    ''' </summary>
    Private Sub PrintPageLandScape(ByVal e As System.Drawing.Printing.PrintPageEventArgs, ByVal PrintPage As Integer)
        Dim blnReprint As Boolean
        Dim blnImageLoaded As Boolean = _blnImageLoaded
        Dim blnLastPage As Boolean

        ' The layout is only produced on portrait pages; a landscape setting raises an exception
        ' out of the PrintPage handler before anything is drawn.
        If e.PageSettings.Landscape Then
            Throw New ApplicationException("Landscape not allowed!")
        End If

        Dim blnAgain As Boolean
        Dim iStartPrint As Integer
        Dim imgHT As Integer
        Dim imgWD As Integer
        Dim imgLF As Integer
        Dim imgTP As Integer

        ' Static locals keep their values between calls, so the item and aspect ratio of an image
        ' whose copies continue on the next page are still there when that page draws them.
        Static LI As ListViewItem
        Static ImgWDHT As Double
        Static imgItemWDHT As Double

        Dim Columns As Integer = _Columns
        Dim Rows As Integer = _Rows

        ' On the first call of a job this walks every cell of the pages before PrintPage to find
        ' where this page starts; each item fills Number cells, with 0 counting as 1. With two
        ' cells per page and Numbers 2, 1, 3, printing page 3: page 1 holds item 1 twice and page
        ' 2 holds item 2 and the first copy of item 3, so _iStart ends at 3 and _iPrint at 2.
        If _iStart = 0 Then
            'errechnen _iStart usw
            blnReprint = True
            For iPage As Integer = 1 To PrintPage - 1
                For j As Integer = 0 To Columns - 1
                    For k As Integer = 0 To Rows - 1
                        If _iPrint <= 0 Then
                            iStartPrint += 1
                            Dim currentItem As ListViewItem
                            If Listview.VirtualMode Then
                                currentItem = Listview.ColSelected.Item(iStartPrint - 1)
                            Else
                                currentItem = Listview.CheckedItems.Item(iStartPrint - 1)
                            End If
                            Dim Tmpitem As LVItemProps = currentItem.Tag
                            _iPrint = Tmpitem.Number
                            If _iPrint = 0 Then _iPrint = 1
                        End If
                        _iPrint -= 1
                    Next
                Next
            Next
            _iStart = iStartPrint
        Else
            blnReprint = False
        End If

        Dim i As Integer 'Listview index der Bilder
        Dim currentItemB As ListViewItem


        'ab dem ersten der druckt
        i = _iStart - 1


        ' Cells go down a column (k) before moving to the next column (j).
        For j As Integer = 0 To Columns - 1
            For k As Integer = 0 To Rows - 1
                Try
                    ' While copies remain, the item index stays and the image is reused, unless
                    ' this is the first cell after positioning. Otherwise the next item is taken
                    ' and its image loaded.
                    If _iPrint > 0 Then
                        _iPrint -= 1
                        If Not blnReprint Then blnAgain = False Else blnAgain = True
                    Else
                        'aktuelles ListviewItem Index holen
                        i += 1
                        blnAgain = True
                        blnReprint = False
                    End If

                    ' Once i passes the last item, both loops end, which makes this the job's last
                    ' page.
                    If (Not Listview.VirtualMode AndAlso i < Listview.CheckedItems.Count) OrElse (Listview.VirtualMode AndAlso i < Listview.ColSelected.Count) Then

                        With gStatusProgressbar
                            .Value = .Value + 1
                        End With

                        ' Only an owned image is disposed before it is replaced, and GC.Collect
                        ' frees its memory before the next load.
                        If blnAgain Then
                            'Image holen
                            If blnImageLoaded Then
                                If _lPrintImg IsNot Nothing Then
                                    _lPrintImg.Dispose()
                                    _lPrintImg = Nothing
                                    GC.Collect()
                                End If
                            End If
                            _lPrintImg = Nothing

                            If Listview.VirtualMode Then
                                currentItemB = Listview.ColSelected.Item(i)
                            Else
                                currentItemB = Listview.CheckedItems.Item(i)
                            End If
                            ' LI keeps the item, so cells that reuse the image, including those on
                            ' the next page, still have its name.
                            LI = currentItemB
                            ' The status shows the zero-based index i.
                            ClsGlobal.SetStatusLabel(GetLang("Printing", "Drucke", Me) & " " & i & " " & currentItemB.Name)

                            Dim t As LVItemProps = currentItemB.Tag

                            ' A continued item already has its remaining count from the skip loop,
                            ' so Number sets _iPrint only for a fresh item; Number 3 gives _iPrint
                            ' 2 for the two cells after this one.
                            If Not blnReprint Then
                                If t.Number > 1 Then
                                    _iPrint = t.Number - 1
                                End If
                            End If

                            If t.Img IsNot Nothing Then
                                _lPrintImg = t.Img
                                blnImageLoaded = False
                                ' A portrait image is copied into a new bitmap, and blnImageLoaded marks
                                ' the copy for disposal.
                                If _lPrintImg.Width < _lPrintImg.Height Then
                                    _lPrintImg = New Bitmap(_lPrintImg)
                                    blnImageLoaded = True
                                End If
                            ElseIf _frmViewer.PicPath = t.Path Then
                                _lPrintImg = _frmViewer.UcpB.Image
                                blnImageLoaded = False
                                If _lPrintImg.Width < _lPrintImg.Height Then
                                    _lPrintImg = New Bitmap(_lPrintImg)
                                    blnImageLoaded = True
                                End If
                            ElseIf TypeOf currentItemB Is FTPLVItem Then
                                _lPrintImg = DownloadImage(CType(currentItemB, FTPLVItem).FTPProps, 0)
                                blnImageLoaded = True
                            ElseIf File.Exists(t.Path) AndAlso (".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(IO.Path.GetExtension(t.Path) & ".", StringComparison.CurrentCultureIgnoreCase) <> -1) Then
                                _lPrintImg = Image.FromFile(t.Path, UseEmbeddedColorProfile)
                                blnImageLoaded = True
                            ElseIf currentItemB.ImageIndex > 0 Then
                                _lPrintImg = currentItemB.ListView.LargeImageList.Images(currentItemB.ImageIndex)
                            End If

                            ' Tall pictures are turned to suit the wide cells, and ImgWDHT is
                            ' taken after turning: 1500x3000 becomes 3000x1500, ratio 2.
                            If _lPrintImg IsNot Nothing Then
                                If _lPrintImg.Width < _lPrintImg.Height Then
                                    _lPrintImg.RotateFlip(System.Drawing.RotateFlipType.Rotate90FlipNone)
                                End If
                                ImgWDHT = _lPrintImg.Width / _lPrintImg.Height
                            End If
                        Else
                            currentItemB = LI
                        End If

                        ' When no image was found, the cell stays blank but still uses up a copy.
                        If _lPrintImg IsNot Nothing Then
                            If _picsPerPage > 1 Then
                                ' The margin is split evenly into cells. Without fit-to-page the
                                ' picture keeps its ratio, limited by width first and then by
                                ' height: in a 400x300 cell a picture with ratio 1 would be 400
                                ' high, so it is drawn 300x300 at the cell's top-left.
                                Dim cellWidth = e.MarginBounds.Width \ Columns
                                Dim cellHeight = e.MarginBounds.Height \ Rows
                                imgLF = j * cellWidth
                                imgTP = k * cellHeight
                                imgWD = cellWidth
                                If Not _blnFitToPage Then
                                    imgHT = imgWD / ImgWDHT
                                    If imgHT > cellHeight Then
                                        imgHT = cellHeight
                                        imgWD = imgHT * ImgWDHT
                                    End If
                                Else
                                    imgHT = cellHeight
                                End If
                            End If

                            Dim targetRect As New Rectangle(imgLF, imgTP, imgWD, imgHT)

                            If Not _blnFitToPage Then
                                ' Retry loops to draw again and Ignore leaves the cell. Abort
                                ' rethrows into the per-cell Catch, which passes the error to
                                ' HandleError and goes on with the next cell.
                                While True
                                    Try
                                        gStatus = "frmMain.PrintPageLandScape Print Image " & If(currentItemB IsNot Nothing, currentItemB.Name, "")
                                        e.Graphics.DrawImage(_lPrintImg, targetRect)
                                        Exit While
                                    Catch ex As Exception
                                        Select Case MsgBox("Error! Print Image " & currentItemB.Name & vbNewLine & ex.Message, MsgBoxStyle.AbortRetryIgnore, "Error!")
                                            Case MsgBoxResult.Abort
                                                Throw ex
                                            Case MsgBoxResult.Retry
                                            Case MsgBoxResult.Ignore
                                                Exit While
                                        End Select
                                    End Try
                                End While
                            Else
                                'Display image using explicit crop unit:
                                ImgWDHT = imgWD / imgHT
                                ' Fit-to-page fills the whole cell and crops the picture's centre
                                ' to the cell's ratio. For a 400x300 cell (1.33) and a 3000x1500
                                ' picture (2.0), the crop is 1500 x 1.33 = 2000 wide, starts 500
                                ' from the left and uses the full height.
                                imgItemWDHT = _lPrintImg.Width / _lPrintImg.Height

                                Dim nWD, nHT, nLF, nTP As Integer
                                If imgItemWDHT > ImgWDHT Then
                                    nWD = _lPrintImg.Height * ImgWDHT
                                    nLF = (_lPrintImg.Width - nWD) \ 2
                                    nHT = _lPrintImg.Height
                                    nTP = 0
                                Else
                                    nHT = _lPrintImg.Width / ImgWDHT
                                    nTP = (_lPrintImg.Height - nHT) \ 2
                                    nWD = _lPrintImg.Width
                                    nLF = 0
                                End If

                                Dim cropRect As New Rectangle(nLF, nTP, nWD, nHT)
                                Dim imageUnit As GraphicsUnit = GraphicsUnit.Pixel
                                While True
                                    Try
                                        gStatus = "frmMain.PrintPageLandScape Print Image Fit " & currentItemB.Name
                                        e.Graphics.DrawImage(_lPrintImg, targetRect, cropRect, imageUnit)
                                        Exit While
                                    Catch ex As Exception
                                        Select Case MsgBox("Error! Print Image fit " & currentItemB.Name & vbNewLine & ex.Message, MsgBoxStyle.AbortRetryIgnore, "Error!")
                                            Case MsgBoxResult.Abort
                                                Throw ex
                                            Case MsgBoxResult.Retry
                                            Case MsgBoxResult.Ignore
                                                Exit While
                                        End Select
                                    End Try
                                End While
                            End If

                        End If
                    Else
                        blnLastPage = True
                        Exit For
                    End If
                Catch ex As Exception
                    HandleError(ex, "frmMain.PrintPageLandScape")
                Finally
                    ' Reprint state lasts for one cell only, even when drawing that cell failed.
                    blnReprint = False
                End Try
            Next
            If blnLastPage Then
                Exit For
            End If
        Next
        ' blnImageLoaded is true when the last image was made here as a copy or loaded from file.
        ' EndPrint disposes the leftover image only in that case, so images borrowed from the list
        ' tag or the viewer stay usable.
        _blnImageLoaded = blnImageLoaded
        ' The image is not disposed while copies remain, because the next page draws the same
        ' image without reloading it.
        If blnImageLoaded Then
            'nur beim letzen Inage löschen
            If _lPrintImg IsNot Nothing AndAlso _iPrint <= 0 Then
                _lPrintImg.Dispose()
                _lPrintImg = Nothing
                GC.Collect()
            End If
        End If
        ' The next page starts from i again; with copies left it draws that item once more,
        ' otherwise it moves on to i + 1.
        _iStart = i + 1
    End Sub

    ''' <summary>
    ''' Fills one portrait page with a grid of pictures, or with one centred picture when a page
    ''' holds only one, turning wide pictures upright. Position, copies and image ownership are
    ''' handled as in PrintPageLandScape.
    ''' </summary>
    Private Sub PrintPageSqareNumbers(ByVal e As System.Drawing.Printing.PrintPageEventArgs, ByVal PrintPage As Integer)
        Dim blnReprint As Boolean
        Dim blnImageLoaded As Boolean = _blnImageLoaded
        Dim blnLastPage As Boolean

        Dim imgHT As Integer
        Dim imgWD As Integer
        Dim imgLF As Integer
        Dim imgTP As Integer

        Dim blnAgain As Boolean
        Dim iStartPrint As Integer

        Static LI As ListViewItem
        Static ImgWDHT As Double
        Static imgItemWDHT As Double

        Dim Columns As Integer = _Columns
        Dim Rows As Integer = _Rows

        If e.PageSettings.Landscape Then
            Throw New ApplicationException("Landscape not allowed!")
        End If

        If _iStart = 0 Then
            'errechnen _iStart usw
            blnReprint = True
            ' This is the same skip as in PrintPageLandScape, except that the progress bar also
            ' advances for every skipped cell.
            For iPage As Integer = 1 To PrintPage - 1
                For j As Integer = 0 To Columns - 1
                    For k As Integer = 0 To Rows - 1
                        With gStatusProgressbar
                            .Value = .Value + 1
                        End With
                        If _iPrint <= 0 Then
                            iStartPrint += 1
                            Dim currentItem As ListViewItem
                            If Listview.VirtualMode Then
                                currentItem = Listview.ColSelected.Item(iStartPrint - 1)
                            Else
                                currentItem = Listview.CheckedItems.Item(iStartPrint - 1)
                            End If
                            Dim Tmpitem As LVItemProps = currentItem.Tag
                            _iPrint = Tmpitem.Number
                            If _iPrint = 0 Then _iPrint = 1
                        End If
                        _iPrint -= 1
                    Next
                Next
            Next
            _iStart = iStartPrint
        Else
            blnReprint = False
        End If

        Dim i As Integer 'Listview index der Bilder
        Dim currentItemB As ListViewItem = Nothing

        'ab dem ersten der druckt
        i = _iStart - 1

        For j As Integer = 0 To Columns - 1
            For k As Integer = 0 To Rows - 1
                Try
                    ' The progress bar advances before the end-of-list check, so the cell reached
                    ' after the last item is counted too.
                    With gStatusProgressbar
                        .Value = .Value + 1
                    End With
                    If _iPrint > 0 Then
                        _iPrint -= 1
                        If Not blnReprint Then blnAgain = False Else blnAgain = True
                    Else
                        'aktuelles ListviewItem Index holen
                        i += 1
                        blnAgain = True
                        blnReprint = False
                    End If

                    If (Not Listview.VirtualMode AndAlso i < Listview.CheckedItems.Count) OrElse (Listview.VirtualMode AndAlso i < Listview.ColSelected.Count) Then

                        If blnAgain Then
                            'Image holen
                            If blnImageLoaded Then
                                If _lPrintImg IsNot Nothing Then
                                    _lPrintImg.Dispose()
                                    _lPrintImg = Nothing
                                    GC.Collect()
                                End If
                            End If
                            _lPrintImg = Nothing

                            If Listview.VirtualMode Then
                                currentItemB = Listview.ColSelected.Item(i)
                            Else
                                currentItemB = Listview.CheckedItems.Item(i)
                            End If
                            LI = currentItemB

                            ClsGlobal.SetStatusLabel(GetLang("Printing", "Drucke", Me) & " " & i & " " & currentItemB.Name)

                            Dim t As LVItemProps = currentItemB.Tag

                            If Not blnReprint Then
                                If t.Number > 1 Then
                                    _iPrint = t.Number - 1
                                End If
                            End If

                            If t.Img IsNot Nothing Then
                                _lPrintImg = t.Img
                                blnImageLoaded = False
                                ' RotateFlip below changes a wide image in place, so it is copied
                                ' first. The list tag and the viewer keep their image unrotated,
                                ' and blnImageLoaded marks the copy for disposal.
                                If _lPrintImg.Width > _lPrintImg.Height Then
                                    _lPrintImg = New Bitmap(_lPrintImg)
                                    blnImageLoaded = True
                                End If
                            ElseIf ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(IO.Path.GetExtension(t.Path).ToLower & ".") <> -1 Then 'nur .jpg.jpe.tif....
                                ' The viewer's image is used only when the viewer shows the same
                                ' path and has a stream open.
                                If _frmViewer.PicPath = t.Path AndAlso _frmViewer.UcpB.Stream IsNot Nothing Then
                                    _lPrintImg = _frmViewer.UcpB.Image
                                    blnImageLoaded = False
                                    If _lPrintImg.Width > _lPrintImg.Height Then
                                        _lPrintImg = New Bitmap(_lPrintImg)
                                        blnImageLoaded = True
                                    End If
                                ElseIf TypeOf currentItemB Is FTPLVItem Then
                                    _lPrintImg = DownloadImage(CType(currentItemB, FTPLVItem).FTPProps, 0)
                                    blnImageLoaded = True
                                ElseIf File.Exists(t.Path) Then
                                    _lPrintImg = Image.FromFile(t.Path, UseEmbeddedColorProfile)
                                    blnImageLoaded = True
                                ElseIf currentItemB.ImageIndex > 0 Then
                                    _lPrintImg = currentItemB.ListView.LargeImageList.Images(currentItemB.ImageIndex)
                                End If
                            Else
                                MsgBox(String.Format(GetLang("FormatCantBePrinted", "Die Datei {0} kann nicht gedruckt werden!", "general"), t.Path))
                            End If


                            ' Wide pictures are turned upright, and ImgWDHT is the ratio after
                            ' turning: 3000x2000 becomes 2000x3000, ratio 0.67.
                            If _lPrintImg IsNot Nothing Then
                                If _lPrintImg.Width > _lPrintImg.Height Then
                                    _lPrintImg.RotateFlip(System.Drawing.RotateFlipType.Rotate90FlipNone)
                                End If
                                ImgWDHT = _lPrintImg.Width / _lPrintImg.Height
                            End If
                        Else
                            currentItemB = LI
                        End If

                        If _lPrintImg IsNot Nothing Then
                            ' Each cell's corner comes from its column j and row k, and the
                            ' picture is sized inside the cell as in PrintPageLandScape.
                            If _picsPerPage > 1 Then
                                Dim cellWidth = e.MarginBounds.Width \ Columns
                                Dim cellHeight = e.MarginBounds.Height \ Columns
                                imgLF = j * cellWidth
                                imgTP = k * cellHeight
                                imgWD = cellWidth
                                If Not _blnFitToPage Then
                                    imgHT = imgWD / ImgWDHT
                                    If imgHT > cellHeight Then
                                        imgHT = cellHeight
                                        imgWD = imgHT * ImgWDHT
                                    End If
                                Else
                                    imgHT = cellHeight
                                End If
                            Else
                                ' A single picture per page takes the margin width and is centred
                                ' along the axis with space left over. For a 650x900 margin and
                                ' ratio 0.75, the height is 650 / 0.75 = 867, which fits, so the
                                ' picture starts (900 - 867) \ 2 = 16 from the top.
                                ImgWDHT = _lPrintImg.Width / _lPrintImg.Height
                                imgLF = 0
                                imgTP = 0
                                imgWD = e.MarginBounds.Width
                                If Not _blnFitToPage Then
                                    imgHT = imgWD / ImgWDHT
                                    If imgHT > e.MarginBounds.Height Then
                                        imgHT = e.MarginBounds.Height
                                        imgWD = imgHT * ImgWDHT
                                        imgLF += (e.MarginBounds.Width - imgWD) \ 2
                                    Else
                                        imgTP += (e.MarginBounds.Height - imgHT) \ 2
                                    End If
                                Else
                                    ' With fit-to-page, the single picture fills the whole margin,
                                    ' and the crop below keeps its centre.
                                    imgHT = e.MarginBounds.Height
                                End If
                            End If

                            Dim targetRect As New Rectangle(imgLF, imgTP, imgWD, imgHT)

                            If Not _blnFitToPage Then
                                While True
                                    Try
                                        gStatus = "frmMain.PrintPageSqareNumbersPrint Image " & If(currentItemB IsNot Nothing, currentItemB.Name, "")
                                        e.Graphics.DrawImage(_lPrintImg, targetRect)
                                        Exit While
                                    Catch ex As Exception
                                        Select Case MsgBox("Error! Print Image " & currentItemB.Name & vbNewLine & ex.Message, MsgBoxStyle.AbortRetryIgnore, "Error!")
                                            Case MsgBoxResult.Abort
                                                Throw ex
                                            Case MsgBoxResult.Retry
                                            Case MsgBoxResult.Ignore
                                                Exit While
                                        End Select
                                    End Try
                                End While
                            Else
                                'Display image using explicit crop unit:
                                ImgWDHT = imgWD / imgHT
                                imgItemWDHT = _lPrintImg.Width / _lPrintImg.Height

                                Dim nWD, nHT, nLF, nTP As Integer
                                If imgItemWDHT > ImgWDHT Then
                                    nWD = _lPrintImg.Height * ImgWDHT
                                    nLF = (_lPrintImg.Width - nWD) \ 2
                                    nHT = _lPrintImg.Height
                                    nTP = 0
                                Else
                                    nHT = _lPrintImg.Width / ImgWDHT
                                    nTP = (_lPrintImg.Height - nHT) \ 2
                                    nWD = _lPrintImg.Width
                                    nLF = 0
                                End If

                                Dim cropRect As New Rectangle(nLF, nTP, nWD, nHT)
                                Dim imageUnit As GraphicsUnit = GraphicsUnit.Pixel
                                While True
                                    Try
                                        gStatus = "frmMain.PrintPageSqareNumbersPrint Image Fit " & If(currentItemB Is Nothing, "", currentItemB.Name)
                                        e.Graphics.DrawImage(_lPrintImg, targetRect, cropRect, imageUnit)
                                        Exit While
                                    Catch ex As Exception
                                        Select Case MsgBox("Error! Print Image fit " & currentItemB.Name & vbNewLine & ex.Message, MsgBoxStyle.AbortRetryIgnore, "Error!")
                                            Case MsgBoxResult.Abort
                                                Throw ex
                                            Case MsgBoxResult.Retry
                                            Case MsgBoxResult.Ignore
                                                Exit While
                                        End Select
                                    End Try
                                End While
                            End If

                        End If
                    Else
                        blnLastPage = True
                        Exit For
                    End If
                Catch ex As Exception
                    HandleError(ex, "frmMain.PrintPageSqareNumbers")
                Finally
                    blnReprint = False
                End Try
            Next
            If blnLastPage Then
                Exit For
            End If
        Next
        ' The ownership flag passes to the next page and to EndPrint, which dispose the leftover
        ' image only when the flag is set.
        _blnImageLoaded = blnImageLoaded
        If blnImageLoaded Then
            'nur beim letzen Inage löschen
            If _lPrintImg IsNot Nothing AndAlso _iPrint <= 0 Then
                _lPrintImg.Dispose()
                _lPrintImg = Nothing
                GC.Collect()
            End If
        End If
        _iStart = i + 1
    End Sub

End Class
