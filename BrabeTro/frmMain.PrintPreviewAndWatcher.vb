' Prints checked or selected list items as a grid of fixed-size cells on portrait pages, and keeps
' the picture list, folder tree and viewer in step with file-system events. PrintPageSized runs
' once per page and carries its place across pages in _iStart (the next list index), _iPrint
' (copies of the current item still owed), and _lPrintImg with _blnImageLoaded (the image kept
' between pages and whether it is owned here). When _iStart is zero it replays all earlier pages
' to find where the requested page begins. The preview and options handlers set up the document
' and cell mode before printing. The watcher handlers share _LastPath and _LastTime, so a Created
' event also mutes a Changed event for the same file within one second.
Option Compare Text

Imports System.IO
Imports prjFTP
Imports clsPPData
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsErrorHandling
Imports LibBrabeTro.clsGrafics
Imports LibBrabeTro.clsCol
Imports PictureListView

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Declarations"

#Region "Member Variables"

#Region "Printing"

    ''' <summary>
    ''' When True, FSWatcher_Changed ignores every event.
    ''' </summary>
    Private _blnDontUpdate As Boolean

#End Region

    ''' <summary>
    ''' When True, a selected folder is not added to Folders and the list selection is not saved
    ''' into the current Folders entry.
    ''' </summary>
    Private _blnDontAddFolder As Boolean
    ''' <summary>
    ''' When True, selecting a folder neither reloads the list view nor changes its path.
    ''' </summary>
    Private _blnDontLoadLV As Boolean
    Private _tvIsSelected As Boolean

    ''' <summary>
    ''' Path and tick count of the last handled Changed or Created event. They are Shared and
    ''' written by both handlers, forming a one-second debounce per path.
    ''' </summary>
    Private Shared _LastPath As String
    Private Shared _LastTime As Integer

#End Region

#End Region

    ''' <summary>
    ''' Draws one page as columns by rows cells, each showing one copy of a list item; an item whose
    ''' Number is n fills n consecutive cells, possibly across pages. Example with 2 columns, 3
    ''' rows, item A Number 4 and B Number 3: page 1 draws A four times and B twice, then ends with
    ''' _iStart 2 and _iPrint 1, so page 2 starts with B's last copy from the kept image.
    ''' </summary>
    Private Sub PrintPageSized(ByVal e As Printing.PrintPageEventArgs, ByVal PrintPage As Integer)
        Dim CurVal As Integer
        Dim blnStop As Boolean
        ' True when the image left by the previous page was created here and must be disposed
        ' before another is loaded.
        Dim blnOrgNeedsDispose As Boolean = _blnImageLoaded
        Dim blnprint As Boolean
        Dim blnLoadImage As Boolean
        Dim intColumns As Integer = _Columns
        Dim c As Integer
        Dim curLVItem As ListViewItem
        ' Static, so a cell that reuses the kept image can still name its item in status and error
        ' text.
        Static tempitem As ListViewItem
        Dim curLVItemProps As LVItemProps
        ' Static, so a kept image reused on a later page still has its aspect ratio.
        Static Ratio As Double
        Dim width As Single
        Dim height As Single
        Dim DestRect As RectangleF
        Dim intRows As Integer = Me._Rows
        Dim SrcHeight As Integer
        Dim SrcRect As RectangleF
        Dim SrcUnit As GraphicsUnit
        Dim SrcWidth As Integer
        Dim SrcX As Integer
        Dim SrcY As Integer
        Static RotRatio As Double
        Dim cellLeft As Single
        Dim cellTop As Single

        Dim cellWidth As Single
        Dim cellHeight As Single

        ' QueryPageSettings forces portrait, so this only fires if the page settings are changed
        ' elsewhere.
        If e.PageSettings.Landscape Then
            Throw New ApplicationException("Landscape not allowed!")
        End If

        ' With no start index, earlier pages are replayed without drawing: each cell either takes
        ' a copy still owed or advances CurVal to the next item and loads its Number. The progress
        ' bar still advances for each skipped cell.
        If _iStart = 0 Then
            blnprint = True

            For p As Integer = 1 To PrintPage - 1
                For w As Integer = 0 To intColumns - 1
                    For h As Integer = 0 To intRows - 1
                        With gStatusProgressbar
                            .Value += 1
                        End With
                        If _iPrint <= 0 Then
                            CurVal += 1
                            If Listview.VirtualMode Then
                                curLVItem = Listview.ColSelected(CurVal - 1)
                            Else
                                curLVItem = Listview.CheckedItems.Item(CurVal - 1)
                            End If
                            _iPrint = CType(curLVItem.Tag, LVItemProps).Number
                            ' A Number of 0 counts as one copy.
                            If _iPrint = 0 Then
                                _iPrint = 1
                            End If
                        End If
                        _iPrint -= 1
                    Next
                Next
            Next
            ' CurVal is the count of items consumed, so CurVal - 1 is the index of the item whose
            ' copies may still be owed.
            _iStart = CurVal
        Else
            blnprint = False
        End If

        ' c is the index of the last item used; it is only advanced when no copies remain.
        c = _iStart - 1
        curLVItem = Nothing

        ' Cells are filled column by column: w picks the column and h the row. Each cell is
        ' cellWidth by cellHeight, placed from the graphics origin.
        For w As Integer = 0 To intColumns - 1
            For h As Integer = 0 To intRows - 1
                Try
                    With gStatusProgressbar
                        .Value += 1
                    End With
                    ' A copy still owed reuses the kept image, except on a replayed page, where
                    ' blnprint forces the image to load because it was never loaded.
                    If _iPrint > 0 Then
                        _iPrint -= 1
                        If blnprint Then
                            blnLoadImage = True
                        Else
                            blnLoadImage = False
                        End If
                    Else
                        c += 1
                        blnLoadImage = True
                        blnprint = False
                    End If
                    ' Once c passes the end of the list, the remaining cells stay blank and both
                    ' loops stop.
                    If (Listview.VirtualMode = False AndAlso c < Listview.CheckedItems.Count) OrElse Listview.VirtualMode = True AndAlso c < Listview.ColSelected.Count Then
                        If blnLoadImage = True Then
                            ' The previous owned image is disposed only here, right before a new
                            ' one is taken, because it may have been reused by the cells before.
                            If blnOrgNeedsDispose Then
                                If Not (_lPrintImg Is Nothing) Then
                                    _lPrintImg.Dispose()
                                    _lPrintImg = Nothing
                                    GC.Collect()
                                End If
                            End If
                            If Listview.VirtualMode Then
                                curLVItem = Listview.ColSelected.Item(c)
                            Else
                                curLVItem = Listview.CheckedItems.Item(c)
                            End If
                            tempitem = curLVItem
                            SetStatusLabel(GetLang("Printing", "Drucke", Me) & " " & CStr(c) & " " & curLVItem.Name)

                            curLVItemProps = CType(curLVItem.Tag, LVItemProps)
                            ' Owed copies are set only for a fresh item; on a replayed page
                            ' _iPrint already holds the copies left from the replay.
                            If blnprint = False AndAlso curLVItemProps.Number > 1 Then
                                _iPrint = curLVItemProps.Number - 1
                            End If

                            ' Sources in order: the item's own image, the viewer's loaded image
                            ' for the same path, the file on disk, then the list's large
                            ' thumbnail. The extension check appends a dot so ".jp" does not match
                            ' inside ".jpe.".
                            If curLVItemProps.Img Is Nothing = False Then
                                _lPrintImg = curLVItemProps.Img
                                blnOrgNeedsDispose = False
                                If _lPrintImg.Width <> _lPrintImg.Height Then
                                    ' RotateFlip below changes the image in place. A shared image
                                    ' that is not square is therefore copied before it can be
                                    ' rotated, and the copy is owned and disposed here.
                                    _lPrintImg = New Bitmap(_lPrintImg)
                                    blnOrgNeedsDispose = True
                                End If
                            ElseIf (".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(System.IO.Path.GetExtension(curLVItemProps.Path).ToLower & "."c) <> -1) Then
                                ' The viewer's image is shared, so a non-square one is copied
                                ' before rotation, like the item image above.
                                If _frmViewer.PicPath = curLVItemProps.Path AndAlso _frmViewer.UcpB.Stream IsNot Nothing Then
                                    _lPrintImg = _frmViewer.UcpB.Image
                                    blnOrgNeedsDispose = False
                                    If _lPrintImg.Width <> _lPrintImg.Height Then
                                        _lPrintImg = New Bitmap(_lPrintImg)
                                        blnOrgNeedsDispose = True
                                    End If
                                Else
                                    If File.Exists(curLVItemProps.Path) Then
                                        _lPrintImg = Image.FromFile(curLVItemProps.Path, LibBrabeTro.clsGrafics.UseEmbeddedColorProfile)
                                        blnOrgNeedsDispose = True
                                    Else
                                        ' A missing file falls back to the thumbnail only when
                                        ' ImageIndex is above 0; otherwise the cell stays empty.
                                        If curLVItem.ImageIndex > 0 Then _lPrintImg = curLVItem.ListView.LargeImageList.Images(curLVItem.ImageIndex) Else _lPrintImg = Nothing
                                    End If
                                End If
                            Else
                                ' Caught by the per-cell handler below, so the cell is left blank
                                ' and printing goes on.
                                Throw New ApplicationException("Invalid picture!")
                            End If

                            If _lPrintImg Is Nothing = False Then
                                ' The stored cell size is multiplied by 10 in metric regions and
                                ' used as is otherwise.
                                cellWidth = If(Globalization.RegionInfo.CurrentRegion.IsMetric, _PrintWidth * 10, _PrintWidth)
                                cellHeight = If(Globalization.RegionInfo.CurrentRegion.IsMetric, _PrintHeight * 10, _PrintHeight)
                                ' The image is turned 90 degrees when its long side would lie
                                ' along the cell's short side. Example: a 3000x2000 image in a
                                ' 100x150 cell becomes 2000x3000.
                                If _lPrintImg.Width > _lPrintImg.Height AndAlso cellHeight > cellWidth OrElse _
                                    _lPrintImg.Height > _lPrintImg.Width AndAlso cellWidth > cellHeight Then
                                    _lPrintImg.RotateFlip(RotateFlipType.Rotate90FlipNone)
                                End If
                                Ratio = _lPrintImg.Width / _lPrintImg.Height
                            End If
                        Else
                            ' Reused image: only the item is restored for messages; Ratio keeps
                            ' its static value.
                            curLVItem = tempitem
                        End If

                        If _lPrintImg Is Nothing = False Then
                            cellWidth = If(Globalization.RegionInfo.CurrentRegion.IsMetric, _PrintWidth * 10, _PrintWidth)
                            cellHeight = If(Globalization.RegionInfo.CurrentRegion.IsMetric, _PrintHeight * 10, _PrintHeight)
                            cellLeft = w * cellWidth
                            cellTop = h * cellHeight
                            width = cellWidth
                            ' Without fit, the image keeps its ratio inside the cell's top-left
                            ' corner. Example in a 100x150 cell: ratio 0.75 gives 100x133; ratio
                            ' 0.5 gives 200 > 150, so 75x150.
                            If _blnFitToPage = False Then
                                height = CInt(width / Ratio)
                                If height > cellHeight Then
                                    height = cellHeight
                                    width = CInt(height * Ratio)
                                End If
                            Else
                                height = cellHeight
                            End If
                            If _blnFitToPage = False Then
                                DestRect = New RectangleF(cellLeft, cellTop, width, height)
RetryPrint:
                                Try
                                    gStatus = "frmMain.PrintPageSqareNumbersPrint Image " & If(Not curLVItem Is Nothing, curLVItem.Name, "")
                                    e.Graphics.DrawImage(_lPrintImg, DestRect)

                                Catch ex As Exception
                                    ' Abort rethrows to the per-cell handler below, Retry draws
                                    ' again, and Ignore jumps to NextPic.
                                    Select Case MsgBox("Error! Print Image " & curLVItem.Name & vbNewLine & ex.Message, MsgBoxStyle.AbortRetryIgnore, "Error!")
                                        Case MsgBoxResult.Abort
                                            Throw ex
                                        Case MsgBoxResult.Retry
                                            GoTo RetryPrint
                                        Case MsgBoxResult.Ignore
                                            GoTo NextPic
                                    End Select

                                End Try
                            Else
                                DestRect = New RectangleF(cellLeft, cellTop, width, height)
                                ' With fit, the whole cell is filled and the source is cropped to
                                ' the cell's ratio around its center.
                                Ratio = width / height
                                ' First calculate cropping rectangle:
                                RotRatio = _lPrintImg.Width / _lPrintImg.Height
                                ' Example: a 2000x2000 image in a 100x150 cell (Ratio 0.667) has
                                ' RotRatio 1, so SrcWidth is 1333 and SrcX is 333, cutting equal
                                ' strips from left and right.
                                If RotRatio > (Ratio) Then
                                    ' Source is 'fatter' than div
                                    SrcWidth = CInt(_lPrintImg.Height * Ratio)
                                    SrcX = (_lPrintImg.Width - SrcWidth) \ 2
                                    SrcHeight = _lPrintImg.Height
                                    SrcY = 0
                                Else
                                    ' Source is 'taller' than div
                                    SrcHeight = CInt(_lPrintImg.Width / Ratio)
                                    SrcY = (_lPrintImg.Height - SrcHeight) \ 2
                                    SrcWidth = _lPrintImg.Width
                                    SrcX = 0
                                End If

                                ' Now create destination entities:
                                SrcRect = New Rectangle(SrcX, SrcY, SrcWidth, SrcHeight)
                                ' The source rectangle is in image pixels while DestRect is in
                                ' page units.
                                SrcUnit = GraphicsUnit.Pixel

RetryPrintFit:
                                Try
                                    gStatus = "frmMain.PrintPageSqareNumbersPrint Image Fit " & If(curLVItem Is Nothing, "", curLVItem.Name)
                                    e.Graphics.DrawImage(_lPrintImg, DestRect, SrcRect, SrcUnit)
                                Catch ex As Exception
                                    Select Case MsgBox("Error! Print Image fit " & curLVItem.Name & vbNewLine & ex.Message, MsgBoxStyle.AbortRetryIgnore, "Error!")
                                        Case MsgBoxResult.Abort
                                            Throw ex
                                        Case MsgBoxResult.Retry
                                            GoTo RetryPrintFit
                                        Case MsgBoxResult.Ignore
                                            GoTo NextPic
                                    End Select

                                End Try
                            End If
                        End If
NextPic:
                    Else
                        ' The list is exhausted; the outer loop checks blnStop as well.
                        blnStop = True
                        Exit For
                    End If
                Catch ex As Exception
                    ' Errors are reported per cell, and the loop carries on with the next cell.
                    HandleError(ex, "frmMain.PrintPageSqareNumbers")
                Finally
                    ' blnprint only applies to the first cell of a replayed page.
                    blnprint = False
                End Try
            Next

            If blnStop Then Exit For
        Next
        ' Records whether the kept image is owned, for the next page's first load.
        _blnImageLoaded = blnOrgNeedsDispose
        ' The image survives into the next page only while copies of it are still owed.
        If blnOrgNeedsDispose AndAlso Not (_lPrintImg Is Nothing) AndAlso _iPrint <= 0 Then
            _lPrintImg.Dispose()
            _lPrintImg = Nothing
            GC.Collect()
        End If
        ' c is the last index used, so the next page recomputes it as _iStart - 1.
        _iStart = c + 1
    End Sub

    Private Sub PrintDocument1_QueryPageSettings(ByVal sender As Object, ByVal e As System.Drawing.Printing.QueryPageSettingsEventArgs) Handles PrintDocument1.QueryPageSettings
        ' Unless margins were set by the user, they equal the printer's hard margins on both
        ' sides.
        If _blnMarginSet = False Then e.PageSettings.Margins = New System.Drawing.Printing.Margins(PageSetupDialog1.PageSettings.HardMarginX, PageSetupDialog1.PageSettings.HardMarginX, PageSetupDialog1.PageSettings.HardMarginY, PageSetupDialog1.PageSettings.HardMarginY)
        ' Forces portrait; PrintPageSized rejects landscape.
        e.PageSettings.Landscape = False
        ' The graphics origin then sits at the printable area's top-left, where the first cell is
        ' drawn.
        PrintDocument1.OriginAtMargins = False
    End Sub

    Friend Sub PrintPreviewToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrintPreviewToolStripMenuItem.Click
        Dim blnError As Boolean

        ' Nothing happens unless printing is enabled and at least one item is checked or, in
        ' virtual mode, selected.
        If blnPrintingEnabled = False Then Exit Sub

        If (Listview.VirtualMode = False AndAlso Listview.CheckedItems.Count > 0) OrElse (Listview.VirtualMode = True And Listview.ColSelected.Count > 0) Then
            ' NumPages is read after this call; blnError, passed in, is checked before the preview
            ' opens.
            GetNumPages(blnError)
            If blnError = True Then Exit Sub

            Using frm As New frmPrintPreview
                frm.PPC.Document = PrintDocument1
                ' With zero pages, MinimumPage is 0 so it does not exceed MaximumPage.
                If NumPages = 0 Then
                    PrintDocument1.PrinterSettings.MinimumPage = NumPages
                Else
                    PrintDocument1.PrinterSettings.MinimumPage = 1
                End If
                PrintDocument1.PrinterSettings.MaximumPage = NumPages
                PrintDocument1.PrinterSettings.FromPage = PrintDocument1.PrinterSettings.MinimumPage
                ' The print range covers all pages, from MinimumPage to MaximumPage.
                PrintDocument1.PrinterSettings.ToPage = PrintDocument1.PrinterSettings.MaximumPage

                PrintDialog1.AllowSomePages = True
                PrintDocument1.PrinterSettings.PrintRange = System.Drawing.Printing.PrintRange.AllPages
                Try
                    ' Mono's preview draws its pages only through a controller of its own, which it puts on the document
                    ' unless a status dialog controller is there already: left by an earlier preview or by the print dialog.
                    PrintDocument1.PrintController = New Printing.StandardPrintController
                    frm.ShowDialog()
                    ' Clears the preview's cached pages after the dialog closes.
                    frm.PPC.InvalidatePreview()
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            End Using
        End If
    End Sub

    Private Sub OptionsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPrintOptions.Click, OptionsToolStripMenuItem.Click
        Dim d As DialogResult
        If blnPrintingEnabled = False Then Exit Sub
        ' Picture-count mode stores the count; sized mode stores -1 plus the cell width and
        ' height. Fit-to-page is stored in both modes.
        d = frmSettings.ShowDialog
        If d = Windows.Forms.DialogResult.OK Then
            If frmSettings.optPrintNumber.Checked = True Then
                _picsPerPage = frmSettings.nudPicsPerPage.Value
            Else
                _picsPerPage = -1
                _PrintWidth = frmSettings.nudPicWidth.Value
                _PrintHeight = frmSettings.nudPicHeight.Value
            End If

            _blnFitToPage = frmSettings.chkFitToPage.Checked
        End If
    End Sub

#Region "Treeview"

    Private Sub clsTVAfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles clsTV.AfterSelect
        gStatus = "frmMain.clsTVAfterSelect Start"
        ' _tvIsSelected is set between these calls, so enableMenus runs with it True.
        DisableMenus(False, False)
        _tvIsSelected = True
        enableMenus()
    End Sub

    Private Sub clsTV_FolderSelected(ByVal Sender As Object, ByVal e As ClsGlobal.FolderSelectedEventArgs) Handles clsTV.FolderSelected
        gStatus = "frmMain.clsTV_FolderSelected Start"
        ' While the list loads or drawing is in progress, pending messages are processed once; if
        ' still busy, the selection is cancelled.
        If IsDrawing > 0 OrElse (Listview.isLoading AndAlso clsTV.InitialDir <> "") Then
            DoEvents(0)
            If Listview.isLoading OrElse IsDrawing > 0 Then
                e.Cancel = True
                Exit Sub
            End If
        End If

        Try
            ' Before the folder changes, the selected item's name is saved into the current
            ' Folders entry.
            If _blnDontAddFolder = False AndAlso Folders.Count > 0 AndAlso Not Listview.SelLVItem Is Nothing Then
                Folders.Item(iFolder).selImagePath = Listview.SelLVItem.Name
            End If
            If _blnDontLoadLV = False Then
                gStatus = "frmMain.clsTV_FolderSelected LoadListview"
                LoadListView(e.Folder)
                Listview.path = e.Folder
            End If
            If _blnDontAddFolder = False Then
                gStatus = "frmMain.clsTV_FolderSelected addPathToFolders"
                AddPathToFolders(e.Folder, Nothing)
            End If
        Catch ex As UnauthorizedAccessException
            MsgBox(ex.Message)
        Catch ex As Exception
            ' An access error wrapped as the inner exception gets the same plain message box as a
            ' direct one.
            If ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType Is GetType(UnauthorizedAccessException) Then
                MsgBox(ex.InnerException.Message)
            Else
                HandleError(ex, "")
            End If
        End Try
    End Sub

#End Region

#Region "Start FSWatcher"

    Private Sub FSWatcher_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles clsTV.ONFSWatcher_Changed
        Dim watcher As FileSystemWatcher
        Dim lvItem As ListViewItem
        Try

            watcher = CType(sender, FileSystemWatcher)
            ' During shutdown or while updates are suppressed, events are ignored.
            If _blnDontUpdate OrElse gShutdown Then Exit Sub

            ' A repeat event for the same path within 1000 ticks is dropped, since one save often
            ' raises several Changed events.
            If e.FullPath = _LastPath AndAlso Environment.TickCount - _LastTime < 1000 Then Exit Sub

            gStatus = "FSWatcher_Changed Path: " & watcher.Path & " Fullpath: " & e.FullPath & _
                        " Lastpath: " & _LastPath & " Lasttime: " & Environment.TickCount - _LastTime

            ' The debounce values are only updated for files that still exist.
            If File.Exists(e.FullPath) = False Then Exit Sub
            _LastPath = e.FullPath
            _LastTime = Environment.TickCount
            lvItem = Listview.GetItems(e.FullPath)
            ' Data items are not refreshed from disk. Other items are refreshed only if they sit
            ' in the tree's initial folder or are already listed.
            If lvItem Is Nothing = False AndAlso Not TypeOf lvItem Is clsPPData.clsPictureDataListview.DataLVItem Then
                If Path.GetDirectoryName(e.FullPath) = clsTV.InitialDir OrElse Listview.ListViewContainsKey(e.FullPath) Then
                    ' Waits, with a limit of 1000, for the file to be readable and writable before
                    ' re-reading it.
                    WaitForReadWritable(e.FullPath, 1000)
                    Listview.UpdateLVItem(e.FullPath, "", False, False)
                End If
            End If
            ' The viewer reloads when it shows the changed file.
            If _frmViewer Is Nothing = False AndAlso _frmViewer.Visible Then
                If e.FullPath = _frmViewer.PicPath OrElse _
                    e.FullPath = _frmViewer.UcpB.path Then
                    WaitForReadWritable(e.FullPath, 1000)
                    _frmViewer.GetImage(e.FullPath, Nothing, Nothing)
                End If
            End If
        Catch ex As Exception
            HandleError(ex, "frmMain.FSWatcher_Changed")
        End Try
    End Sub

    Private Sub FSWatcher_Created(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles clsTV.ONFSWatcher_Created
        ' The recheck after the wait covers events that arrive while closing.
        If gShutdown Then Exit Sub
        Try
            Dim watcher As FileSystemWatcher = CType(sender, FileSystemWatcher)

            gStatus = "FSWatcher_Created Path: " & watcher.Path & " Fullpath: " & e.FullPath
            ' New folders go to the tree via AddFolder; files are inserted into the list.
            If DirectoryExists(e.FullPath) = False Then
                WaitForReadWritable(e.FullPath, 1500)
                ' Events that waited for the file while the program was closed leave the gone window alone.
                If gShutdown Then Exit Sub
                Dim lvItem As ListViewItem = Listview.GetItems(e.FullPath)
                ' Files are inserted into a plain folder listing (no category or FTP source), or
                ' when the path maps to a non-data item.
                If (Listview.Category Is Nothing AndAlso Listview.FTPProps Is Nothing) OrElse _
                    (lvItem Is Nothing = False AndAlso Not TypeOf lvItem Is clsPPData.clsPictureDataListview.DataLVItem) Then
                    ' Only files in the tree's initial folder or already listed are handled,
                    ' compared without regard to case.
                    If String.Equals(Path.GetDirectoryName(e.FullPath), clsTV.InitialDir, StringComparison.CurrentCultureIgnoreCase) OrElse Listview.ListViewContainsKey(e.FullPath) Then
                        Dim curImg As Image, lfImg As Image
                        If File.Exists(e.FullPath) Then
                            ' Files whose names contain "New_ScannedImage" get an extra wait
                            ' before being read.
                            If e.FullPath.IndexOf("New_ScannedImage") <> -1 Then
                                WaitForReadWritable(e.FullPath, 1000)
                            End If
                            Listview.InsertLVItem(e.FullPath, True, True, True, curImg, lfImg, False, True)

                            ' An inserted file whose folder is not the list's current path is
                            ' removed again unless it is checked.
                            If Listview.path Is Nothing = False AndAlso Not String.Equals(Path.GetDirectoryName(e.FullPath), Listview.path, StringComparison.CurrentCultureIgnoreCase) AndAlso Listview.ColChecked.Contains(e.FullPath) = False Then
                                Listview.RemoveByKey(e.FullPath)
                            End If
                        ElseIf DirectoryExists(e.FullPath) Then
                            If e.FullPath.IndexOf("New_ScannedImage") <> -1 Then
                                WaitForReadWritable(e.FullPath, 1000)
                            End If
                            Listview.InsertLVItem(e.FullPath, True, True, True, lfImg, curImg, True, False)

                            If Listview.path Is Nothing = False AndAlso Not String.Equals(Path.GetDirectoryName(e.FullPath), Listview.path, StringComparison.CurrentCultureIgnoreCase) AndAlso Listview.ColChecked.Contains(e.FullPath) = False Then
                                Listview.RemoveByKey(e.FullPath)
                            End If
                        End If
                    End If
                End If

                ' The viewer reloads if it was pointing at this path, for example after the file
                ' was replaced.
                If _frmViewer Is Nothing = False AndAlso _frmViewer.Visible AndAlso String.Equals(e.FullPath, _frmViewer.PicPath, StringComparison.CurrentCultureIgnoreCase) Then
                    _frmViewer.GetImage(e.FullPath, Nothing, Nothing)
                End If
                ' Stored so a Changed event that follows this creation within a second is dropped.
                _LastPath = e.FullPath
                _LastTime = Environment.TickCount
            Else
                AddFolder(e.FullPath)
            End If
        Catch ex As Exception
            HandleError(ex, "frmMain.FSWatcher_Created")
        End Try
    End Sub

    Private Sub FSWatcher_Deleted(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles clsTV.ONFSWatcher_Deleted
        Try
            Dim watcher As FileSystemWatcher = CType(sender, FileSystemWatcher)
            gStatus = "frmMain.FSWatcher_Deleted Path: " & watcher.Path & " Fullpath: " & e.FullPath
            Dim foundNodes As System.Windows.Forms.TreeNode()
            ' The tree is searched by node key before the shutdown check, across all levels.
            foundNodes = clsTV.Nodes.Find(e.FullPath, True)
            If gShutdown = False Then
                gStatus = "frmMain.FSWatcher_Deleted Check Path"
                ' List items are removed only in a plain folder listing, for files in the current
                ' path or already listed.
                If Listview.Category Is Nothing AndAlso Listview.FTPProps Is Nothing Then
                    If Path.GetDirectoryName(e.FullPath) = Listview.path OrElse Listview.ListViewContainsKey(e.FullPath) Then
                        DeleteLVItem(e.FullPath)
                    End If
                End If
                If _frmViewer Is Nothing = False AndAlso _frmViewer.Visible AndAlso e.FullPath = _frmViewer.PicPath Then
                    ' Index is assigned its own value so its setter runs again for the current
                    ' position.
                    _frmViewer.Index = _frmViewer.Index
                End If
                ' GetUpperBound(0) is -1 for an empty array, so the tree is updated only when a
                ' node matched the deleted path.
                If foundNodes Is Nothing = False AndAlso foundNodes.GetUpperBound(0) <> -1 Then
                    gStatus = "frmMain.FSWatcher_Deleted UpdateTreeview"
                    clsTV.UpdateTreeview("", e.FullPath, False)
                End If
            End If
        Catch ex As Exception
            HandleError(ex, "frmMain.FSWatcher_Deleted")
        End Try
    End Sub

    Private Sub FSWatcher_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles clsTV.ONFSWatcher_Disposed
        Try
            Dim watcher As FileSystemWatcher = CType(sender, FileSystemWatcher)
            ' Records the disposed watcher's path in gStatus only.
            gStatus = "FSWatcher_Disposed Path: " & watcher.Path
        Catch ex As Exception
            HandleError(ex, "frmMain.FSWatcher_Disposed")
        End Try
    End Sub

    Private Sub FSWatcher_Error(ByVal sender As Object, ByVal e As System.IO.ErrorEventArgs) Handles clsTV.ONFSWatcher_Error
        Try
            Dim watcher As FileSystemWatcher = CType(sender, FileSystemWatcher)
            ' Watcher errors are recorded in gStatus and not shown.
            gStatus = "FSWatcher_Error Path: " & watcher.Path & " Error " & e.GetException.Message
        Catch ex As Exception
            HandleError(ex, "frmMain.FSWatcher_Error")
        End Try
    End Sub


#End Region

End Class
