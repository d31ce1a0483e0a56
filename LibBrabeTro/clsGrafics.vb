' Shared image helpers for list-view items: thumbnails from files, from in-memory images and from
' RAW files through an external converter, folder preview mosaics, page layout of several
' pictures, and per-pixel edits such as brightness, contrast, gamma, colour shift, red-eye removal
' and histogram stretching. In the single-processor path, each pixel edit locks the bitmap as
' 24-bit blue-green-red data and maps its bytes through a precomputed table. When more than one
' processor is present, each edit instead hands the bitmap to a helper thread class. AutoHist
' turns GetHistogram's counts into a HistCorr and passes it to EditHist, while the thumbnail paths
' end in GetThumb or GetThumbFastFromImg. Shared fields configure RAW conversion, JPEG quality and
' thumbnail size, and semaphores with one free slot serialise the drawing counter, the cached
' folder background, property saving and JPEG byte conversion.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class clsGrafics
    Public Const ClassName As String = "clsGrafics"
    ''' <summary>
    ''' Cached folder-icon thumbnail that bgImage builds at the current ThumbSize; callers only ever
    ''' receive copies of it.
    ''' </summary>
    Private Shared _bgImage As Image
    ''' <summary>
    ''' Argument template for RawProgram. Before the program starts, the placeholders $Size,
    ''' $RAWFiles and $Thumb are replaced by the pixel size and by the quoted input and output
    ''' paths.
    ''' </summary>
    Public Shared RawCommand As String
    ''' <summary>
    ''' Path of the external converter; the RAW thumbnail helper returns the DELETE image at once
    ''' when this file does not exist.
    ''' </summary>
    Public Shared RawProgram As String
    ''' <summary>
    ''' Appended as-is to the extension lists in hasPictureFiles and GetPictureFolderImage, and
    ''' compared with lowercased extensions, so it needs a leading dot and lower case to match
    ''' anything.
    ''' </summary>
    Public Shared RawExtension As String
    ''' <summary>
    ''' When set, RawExtension joins the extension list in hasPictureFiles and
    ''' GetPictureFolderImage.
    ''' </summary>
    Public Shared ShowRaw As Boolean
    ''' <summary>
    ''' Used in place of RawCommand when ThumbsFast is set, with the same placeholders.
    ''' </summary>
    Public Shared RawFastCommand As String
    ''' <summary>
    ''' When set, RAW thumbnails are written next to the RAW file as
    ''' &lt;name&gt;_Thumb&lt;size&gt;.jpg and reused while they are newer than the RAW file.
    ''' Otherwise they go to a temp file that the caller must delete.
    ''' </summary>
    Public Shared SaveRawThumbs As Boolean
    ''' <summary>
    ''' Selects RawFastCommand for RAW files, and makes GetPictureFolderImage use GetThumbnailFast
    ''' instead of GetThumb.
    ''' </summary>
    Public Shared ThumbsFast As Boolean
    ''' <summary>
    ''' JPEG quality that SaveImg uses when its caller passes -1; if this is -1 as well, SaveImg
    ''' saves without a quality parameter.
    ''' </summary>
    Public Shared jpgCompression As Integer
    ''' <summary>
    ''' The value FindPropIndex compares against; set it before calling that function.
    ''' </summary>
    Public Shared SearchedPropID As Integer
    ''' <summary>
    ''' Passed to Image.FromStream in GetThumbnailFast and ImageFROMByte as the choice of whether
    ''' embedded colour profiles are applied.
    ''' </summary>
    Public Shared UseEmbeddedColorProfile As Boolean
    ''' <summary>
    ''' Edge length of thumbnails, used by bgImage and by the two-argument GetImageRawThumb.
    ''' </summary>
    Public Shared ThumbSize As Integer
    ''' <summary>
    ''' Histogram share that AutoHist uses when its own Threshhold argument is 0.
    ''' </summary>
    Public Shared AutoCorrectThreshhold As Double
    ''' <summary>
    ''' Count of drawings in progress; it is read and written only while sIsDrawing is held.
    ''' </summary>
    Private Shared _IsDrawing As Integer
    Private Shared _clsThreadEditPicture As clsThreadEditPicture
    Private Shared _clsThreadRemoveRedEyes As clsThreadRedEyes

    ''' <summary>
    ''' Created with one free slot, so it works as a lock as long as every WaitOne is paired with a
    ''' Release. The larger maximum only bounds how far extra releases can raise the count.
    ''' </summary>
    Private Shared sIsDrawing As New Semaphore(1, ClsGlobal.gmaxThreadCount + 2)

    ''' <summary>
    ''' Matches the signature of SetLVItemProps, so that method can run itself again on the list
    ''' view's thread.
    ''' </summary>
    Public Delegate Sub SetLVItemPropsCallBack(ByRef LVitem As ListViewItem, ByRef pImg As Image, ByRef Size As Size, ByVal length As Long, ByVal FileName As String, ByVal Number As Integer, ByVal isFolder As Boolean, ByVal isFile As Boolean)

    ''' <summary>
    ''' Created on first access and reused afterwards; RemoveRed hands its multi-processor work to
    ''' it.
    ''' </summary>
    Public Shared ReadOnly Property clsThreadRemoveRedEyes() As clsThreadRedEyes
        Get
            If _clsThreadRemoveRedEyes Is Nothing Then
                _clsThreadRemoveRedEyes = New clsThreadRedEyes()
            End If
            Return _clsThreadRemoveRedEyes
        End Get
    End Property
    ''' <summary>
    ''' Created on first access and reused by BrightNess, Contrast and Gamma for their
    ''' multi-processor path.
    ''' </summary>
    Public Shared ReadOnly Property clsThreadEditPicture() As clsThreadEditPicture
        Get
            If _clsThreadEditPicture Is Nothing Then
                _clsThreadEditPicture = New clsThreadEditPicture()
            End If
            Return _clsThreadEditPicture
        End Get
    End Property

    Public Shared ReadOnly Property bgImage() As Image
        Get
            ' Static locals are shared by every caller, so this semaphore guards the cached image
            ' and its size across threads.
            Static bgSem As New Semaphore(1, ClsGlobal.gmaxThreadCount + 2)
            ' Size the cache was last built for. It starts at 0, so the first read with a nonzero
            ' ThumbSize builds the image, and any later change of ThumbSize rebuilds it.
            Static bgSize As Integer
            Try
                bgSem.WaitOne()
                If bgSize <> ThumbSize Then
                    ' The True argument asks GetThumb for a transparent background around the
                    ' scaled folder icon.
                    _bgImage = clsGrafics.GetThumb(ThumbSize, My.Resources.folder, True)
                    bgSize = ThumbSize
                End If
                ' A fresh copy is returned, so callers may draw on it or dispose it without
                ' touching the cache.
                Return New Bitmap(_bgImage)
            Finally
                bgSem.Release()
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Each read and each write is atomic on its own, but a read followed by a write is not;
    ''' INCIsDrawing and DECIsDrawing change the count in one locked step.
    ''' </summary>
    Public Shared Property IsDrawing() As Integer
        Get
            Try
                sIsDrawing.WaitOne()
                Return _IsDrawing
            Finally
                sIsDrawing.Release()
            End Try
        End Get
        Set(ByVal value As Integer)
            Try
                sIsDrawing.WaitOne()
                _IsDrawing = value
            Finally
                sIsDrawing.Release()
            End Try

        End Set
    End Property
    ''' <summary>
    ''' Lowers red inside the circle of the given radius around center, wherever red is more than
    ''' ThreshHold times the mean of green and blue. With more than one processor the whole job goes
    ''' to clsThreadRemoveRedEyes instead.
    ''' </summary>
    Public Shared Sub RemoveRed(ByVal b As Bitmap, ByVal center As Point, ByVal radius As Integer, Optional ByVal ThreshHold As Double = 1.5)
        ' Only the single-processor branch fills and uses this table.
        Dim LookupHist(255, 255) As Byte

        '' This is One of the ways of doing it
        '' There are lot more complicated and better 
        '' ways to do this.

        If Environment.ProcessorCount > 1 Then
            Dim d As Double = Microsoft.VisualBasic.DateAndTime.Timer
            clsThreadRemoveRedEyes.Start(Environment.ProcessorCount, b, center, radius, ThreshHold)
        Else
            ' Make the look up table

            ' Loop through each row
            For Pixel As Integer = 0 To 255
                ' Loop through each column
                For Shift As Integer = 0 To 255
                    ' Entry (a, b) is the integer mean of a and b; for example, (100, 51) gives
                    ' 75. It is the value that replaces red.
                    LookupHist(Shift, Pixel) = CByte((Shift + Pixel) \ 2)
                Next
            Next

            ' Lock the image

            Dim bmd As BitmapData = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            ' The buffer is locked as 24-bit data, three bytes per pixel in blue, green, red
            ' order, whatever the bitmap's own format is.
            Dim pixelSize As Integer = 3

            Dim Pixel1, Pixel2 As Byte
            ' Bytes of padding at the end of each row. Stride is rounded up to a multiple of four,
            ' so a 5-pixel row of 15 bytes has Stride 16 and offsetAdd 1.
            Dim offsetAdd As Integer = bmd.Stride - b.Width * pixelSize
            Dim scan0 As IntPtr = bmd.Scan0
            Dim offset1 As Integer = 0
            Dim red As Byte
            Dim i, j, iOK As Integer
            Dim diff As Double

            For i = 0 To b.Height - 1
                For j = 0 To b.Width - 1
                    ' Column j must lie within radius of the centre before the vertical extent is
                    ' checked.
                    If j >= center.X - radius AndAlso j <= center.X + radius Then
                        ' Half-height of the circle at this column. With radius 5 and j three
                        ' columns from center.X it is sqrt(25 - 9) = 4, so rows center.Y-4 to
                        ' center.Y+4 are treated.
                        iOK = CInt(Math.Sqrt(radius ^ 2 - (j - center.X) ^ 2))
                        If (i >= center.Y - iOK) AndAlso (i <= center.Y + iOK) Then

                            Pixel1 = Marshal.ReadByte(scan0, offset1)
                            Pixel2 = Marshal.ReadByte(scan0, offset1 + 1)
                            red = Marshal.ReadByte(scan0, offset1 + 2)

                            ' Ratio of red to the mean of blue and green; red 200, green 60 and
                            ' blue 40 give 200/50 = 4. Double division does not throw: green and
                            ' blue both 0 yield infinity, which passes any threshold, and red 0 as
                            ' well yields NaN, which fails the test.
                            diff = red / ((CDbl(Pixel2) + CDbl(Pixel1)) / 2)
                            If diff > ThreshHold Then
                                ' Pixel1 is blue and Pixel2 is green, so red becomes their mean;
                                ' in the example above, red 200 becomes 50.
                                Marshal.WriteByte(scan0, offset1 + 2, LookupHist(Pixel1, Pixel2))
                            End If
                        End If

                    End If
                    ' The offset advances for every pixel, inside the circle or not, so it stays
                    ' aligned with j.
                    offset1 += 3

                Next
                ' Skipping the row padding makes the next row start at i times Stride.
                offset1 += offsetAdd
            Next
            ' Writes the changed buffer back to the bitmap; without this call the edits are not
            ' kept.
            b.UnlockBits(bmd)
        End If
    End Sub

    ''' <summary>
    ''' The increment happens inside the lock, so concurrent callers cannot lose an update the way a
    ''' separate get and set could.
    ''' </summary>
    Public Shared Sub INCIsDrawing()
        Try
            sIsDrawing.WaitOne()
            _IsDrawing = _IsDrawing + 1
        Finally
            sIsDrawing.Release()
        End Try

    End Sub
    ''' <summary>
    ''' Same as INCIsDrawing but decrementing; nothing keeps the count from going below zero.
    ''' </summary>
    Public Shared Sub DECIsDrawing()
        Try
            sIsDrawing.WaitOne()
            _IsDrawing = _IsDrawing - 1
        Finally
            sIsDrawing.Release()
        End Try

    End Sub
    ''' <summary>
    ''' Lays the non-empty entries of images out as a grid of cells on Canvas, filling each column
    ''' from top to bottom before moving right. Each picture is either scaled to fit its cell with
    ''' its aspect kept or, with blnFitToPage, centre-cropped to fill the cell exactly.
    ''' </summary>
    Public Shared Sub DrawImagesToCanvas(ByRef images() As Image, ByRef Canvas As Image, Optional ByVal blnFitToPage As Boolean = False)
        ' Static locals are shared by all calls and threads; each use assigns them before reading
        ' them.
        Static avRatio As Double
        Static wrkRaio As Double

        Dim g As Graphics = Graphics.FromImage(Canvas)
        Dim ThisPicHeight As Integer
        Dim pageWidth, pageHeight As Integer
        Dim PrintX, PrintY, SizeX As Integer
        Dim img As Image

        Dim ImageList() As Image = Nothing
        ' Copies the non-Nothing images into ImageList, growing it by one element per image.
        For x As Integer = 0 To images.Length - 1
            If images(x) Is Nothing Then Continue For
            If ImageList Is Nothing Then
                ReDim ImageList(0)
            Else
                ReDim Preserve ImageList(ImageList.Length)
            End If
            ' Add the image to our ImageList
            ImageList(ImageList.Length - 1) = images(x)
        Next
        ' With no images at all, the Graphics is released and nothing is drawn.
        If ImageList Is Nothing Then
            g.Dispose()
            Exit Sub
        End If
        ' Rounds an odd count up to the next even number, so 3 images give 4 and 1 image gives 2;
        ' the grid is chosen for that even count.
        Dim numimages As Integer = ImageList.Length + ImageList.Length Mod 2

        ' if we don't have any files to print, exit the Sub
        If numimages = 0 Then Exit Sub
        Dim Columns As Integer
        Dim Rows As Integer
        Dim blnSquare As Boolean

        ' For example, 2 gives 1 column by 2 rows, 6 gives 2 by 3, 4 gives a 2 by 2 square, and 10
        ' falls to the square case with 4 by 4.
        clsGrafics.GetColumnsRows(numimages, Columns, Rows, blnSquare)
        ' The first image's aspect decides whether the grid is turned.
        avRatio = CDbl(ImageList(0).Width) / CDbl(ImageList(0).Height)

        ' Landscape pictures get at least as many rows as columns, and portrait or square pictures
        ' at least as many columns as rows. With 2 images, landscape stays at 1 column by 2 rows
        ' (stacked), while portrait becomes 2 columns by 1 row (side by side).
        If avRatio > 1 Then 'Picture is landscape
            If Columns > Rows Then 'Print Pictures in landscape
                Dim r2 As Integer = Rows
                Rows = Columns
                Columns = r2
            End If
        ElseIf Columns < Rows Then ' Print Pictures in Portrait
            Dim r2 As Integer = Rows
            Rows = Columns
            Columns = r2
        End If


        Dim i As Integer = -1
        For col As Integer = 0 To Columns - 1
            For row As Integer = 0 To Rows - 1
                ' In Visual Basic, a local declared inside a loop without an initializer keeps its
                ' value between iterations, which is why the Finally below resets it.
                Dim blnDone As Boolean
                Try
                    ' Set the printX and PrintY
                    i = i + 1
                    ' i counts cells in column-major order, and cells past the last image stay
                    ' empty.
                    If i < ImageList.Length Then
                        img = ImageList(i)
                    Else
                        img = Nothing
                    End If
                    If img IsNot Nothing Then avRatio = CDbl(img.Width) / CDbl(img.Height)
                    If img IsNot Nothing Then
                        ' With several images, each one gets a cell of Canvas.Width \ Columns by
                        ' Canvas.Height \ Rows.
                        If numimages > 1 Then
                            ' It will be one page per table cell
                            pageWidth = Canvas.Width \ Columns
                            pageHeight = Canvas.Height \ Rows

                            PrintX = col * pageWidth
                            PrintY = row * pageHeight

                            ' The picture starts at the full cell width and is anchored at the
                            ' cell's top-left corner.
                            SizeX = pageWidth


                            ' Fit to Page
                            If Not blnFitToPage Then
                                ' Height comes from the width and the aspect; if that is too tall,
                                ' the height is capped and the width shrunk. For example, a
                                ' 400x300 cell and a square picture give a height of 400, capped
                                ' to 300x300.
                                ThisPicHeight = CInt(SizeX / avRatio)


                                If ThisPicHeight > pageHeight Then
                                    ThisPicHeight = pageHeight
                                    SizeX = CInt(ThisPicHeight * avRatio)
                                End If
                            Else
                                ' Fill the whole page
                                ThisPicHeight = pageHeight
                            End If
                        Else
                            ' Single-image layout: the picture fits Canvas with its aspect kept
                            ' and is centred along the axis that has spare room.
                            avRatio = CDbl(img.Width) / CDbl(img.Height)
                            PrintX = 0
                            PrintY = 0
                            SizeX = Canvas.Width

                            If Not blnFitToPage Then
                                ThisPicHeight = CInt(SizeX / avRatio)


                                ' For example, with Canvas 800x600 a 4:3 picture gets height 600
                                ' and PrintY stays 0, while a 1:1 picture gets height 800, is
                                ' capped to 600x600 and is shifted right by 100.
                                If ThisPicHeight > Canvas.Height Then
                                    ThisPicHeight = Canvas.Height
                                    SizeX = CInt(ThisPicHeight * avRatio)
                                    PrintX += (Canvas.Width - SizeX) \ 2
                                Else
                                    PrintY = PrintY + (Canvas.Height - ThisPicHeight) \ 2
                                End If
                            Else
                                ThisPicHeight = Canvas.Height
                            End If
                        End If

                        Dim rect As Rectangle = New Rectangle(PrintX, PrintY, SizeX, ThisPicHeight)

                        If Not blnFitToPage Then
                            ' Retry leaves blnDone False and draws again, and Ignore leaves the
                            ' cell empty. Abort rethrows to the outer Catch, which reports the
                            ' error and goes on with the next cell.
                            While Not blnDone
                                Try

                                    g.DrawImage(img, rect)
                                    blnDone = True
                                Catch ex As Exception

                                    Dim mbResult As MsgBoxResult = MsgBox("Error! Print Image " & vbCrLf & ex.Message, MsgBoxStyle.AbortRetryIgnore, "Error!")

                                    Select Case mbResult
                                        Case MsgBoxResult.Retry
                                        Case MsgBoxResult.Ignore
                                            blnDone = True
                                        Case MsgBoxResult.Abort
                                            Throw ex
                                    End Select
                                End Try

                            End While
                        Else
                            ' Crop to Page
                            wrkRaio = SizeX / ThisPicHeight
                            avRatio = CDbl(img.Width) / CDbl(img.Height)
                            Dim wrkHeight As Integer
                            Dim wrkWidth As Integer
                            Dim wrkX As Integer
                            Dim wrkY As Integer

                            ' Crops the source to the cell's aspect wrkRaio, centred: a picture
                            ' wider than the cell loses equal strips left and right, and a taller
                            ' one loses them top and bottom. A 400x300 cell (1.333) and a 1600x900
                            ' picture give a 1200x900 source area starting at x 200.
                            If avRatio > wrkRaio Then
                                wrkWidth = CInt(img.Height * wrkRaio)
                                wrkX = (img.Width - wrkWidth) \ 2

                                wrkHeight = img.Height
                                wrkY = 0
                            Else
                                wrkHeight = CInt(img.Width / wrkRaio)
                                wrkY = (img.Height - wrkHeight) \ 2

                                wrkWidth = img.Width
                                wrkX = 0
                            End If
                            Dim wrkRect As Rectangle = New Rectangle(wrkX, wrkY, wrkWidth, wrkHeight)

                            Dim GU As GraphicsUnit = GraphicsUnit.Pixel

                            While Not blnDone
                                Try
                                    ClsGlobal.gStatus = "frmMain.PrintPageLandScape Print Image Fit "
                                    ' Draws the source area wrkRect, measured in picture pixels,
                                    ' into the whole cell rect.
                                    g.DrawImage(img, rect, wrkRect, GU)
                                    blnDone = True
                                Catch ex As Exception

                                    Dim mbResult As MsgBoxResult = MsgBox("Error! Print Image fit " & vbCrLf & ex.Message, MsgBoxStyle.AbortRetryIgnore, "Error!")
                                    Select Case mbResult
                                        Case MsgBoxResult.Retry
                                        Case MsgBoxResult.Ignore
                                            blnDone = True
                                        Case MsgBoxResult.Abort
                                            Throw ex
                                    End Select
                                End Try

                            End While
                        End If

                    End If

                Catch ex As Exception
                    ' Errors in one cell, including an Abort chosen in the dialogs, are reported
                    ' here, and the loop continues with the next cell.
                    clsErrorHandling.HandleError(ex, "frmMain.PrintPageLandScape")
                Finally
                    ' Reset for the next cell; see the note at the declaration.
                    blnDone = False
                End Try
                ClsGlobal.DoEvents(0)
            Next
        Next
        g.Dispose()
    End Sub
    ''' <summary>
    ''' Returns True as soon as one file directly inside path, with subfolders not searched, has a
    ''' picture extension. A folder that denies access gives False without a log entry, while other
    ''' errors are logged and also give False.
    ''' </summary>
    Public Shared Function hasPictureFiles(ByVal path As String) As Boolean
        Dim ext As String
        ' The trailing dot lets the search include the dot after each extension, so ".tif."
        ' matches only .tif and not a prefix such as .ti, while ".tiff." still matches.
        Dim PicExt As String = ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm" & If(ShowRaw, RawExtension, "") & "."
        Try
            For Each strFile As String In Directory.GetFiles(path)
                ext = IO.Path.GetExtension(strFile)
                ' The comparison ignores case, so .JPG and .jpg both count; files without an
                ' extension are skipped.
                If Not String.IsNullOrEmpty(ext) AndAlso PicExt.IndexOf(ext & ".", StringComparison.CurrentCultureIgnoreCase) <> -1 Then
                    Return True
                End If
            Next
            Return False
        Catch ex As UnauthorizedAccessException
            Return False
        Catch ex As Exception
            Try
                ClsGlobal.gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
            Catch

            End Try
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Five counts have fixed layouts with more rows than columns: 2, 6, 8, 32 and 128. Any other
    ''' count gets a square grid of ceiling(sqrt(pics)) per side, so 9 gives 3 by 3 and 10 gives 4
    ''' by 4, and only this square case sets blnSqare.
    ''' </summary>
    Private Shared Sub GetColumnsRows(ByVal pics As Integer, ByRef Columns As Integer, ByRef Rows As Integer, ByRef blnSqare As Boolean)
        Select Case pics
            Case 2
                Columns = 1
                Rows = 2
            Case 6
                Columns = 2
                Rows = 3
            Case 8
                Columns = 2
                Rows = 4
            Case 32
                Columns = 4
                Rows = 8
            Case 128
                Columns = 8
                Rows = 16
            Case Else
                Dim d As Double = Math.Sqrt(pics)
                ' A root that is not a whole number is rounded up, so 5 pictures give a 3-wide
                ' grid with room for 9.
                If (d - Int(d)) > 0 Then
                    Columns = CInt(Int(d + 1))
                Else
                    Columns = CInt(d)

                End If
                Rows = Columns
                blnSqare = True
        End Select
    End Sub

    Public Shared Sub ShowHist(ByRef b As Bitmap)
        Dim f As New frmShowHist()
        f.ShowHist(b)
    End Sub
    ''' <summary>
    ''' Only NotImplementedException is swallowed; any other failure from SetPropertyItem reaches
    ''' the caller.
    ''' </summary>
    Public Shared Sub SetImgPropertyItem(ByRef img As Image, ByRef p As PropertyItem)
        ' Try to assign the Orientation Property
        Try
            img.SetPropertyItem(p)
        Catch ex As NotImplementedException

        End Try
    End Sub
    ''' <summary>
    ''' Copies the image, byte length, pixel size, path, number and folder/file flags into the
    ''' LVItemProps kept in the item's Tag, and refreshes the size and dimension columns. When
    ''' called from another thread, it runs itself again on the list view's thread.
    ''' </summary>
    Public Shared Sub SetLVItemProps( _
       ByRef LVitem As ListViewItem, _
       ByRef pImg As Image, _
        ByRef Size As Size, _
        Optional ByVal length As Long = 0, _
       Optional ByVal FileName As String = Nothing, _
       Optional ByVal Number As Integer = -1, _
       Optional ByVal isFolder As Boolean = False, _
       Optional ByVal isFile As Boolean = False)

        ClsGlobal.gStatus = "clsGrafics.SetLVItemProps Start"
        ' Nothing to update; GetThumbnailFast relies on this when it is called without an item.
        If LVitem Is Nothing Then
            Exit Sub
        End If
        ' Items not yet in a list view have no owning thread and are updated directly.
        If LVitem.ListView IsNot Nothing AndAlso LVitem.ListView.InvokeRequired Then
            Dim MI As New SetLVItemPropsCallBack(AddressOf SetLVItemProps)
            ' Invoke blocks until the UI thread has run the call; this call then returns without
            ' doing the work itself.
            LVitem.ListView.Invoke(MI, New Object() {LVitem, pImg, Size, length, FileName, Number, isFolder, isFile})
            Exit Sub
        End If


        Dim props As LVItemProps
        ' The Tag holds the item's LVItemProps, which is created on the first call for an item.
        If LVitem.Tag IsNot Nothing Then
            props = CType(LVitem.Tag, LVItemProps)
        Else
            props = New LVItemProps()
            LVitem.Tag = props
        End If
        props.Img = pImg
        If pImg IsNot Nothing Then
            ' Warns when less than 100,000,000 bytes of memory are reported as available. Mono
            ' names this counter differently; its "Memory" counter always reads 0.
            Dim blnMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing
            ' A new counter is created on every call that stores an image.
            Dim m As New System.Diagnostics.PerformanceCounter(If(blnMono, "Mono Memory", "Memory"), If(blnMono, "Available Physical Memory", "Available Bytes"))
            Dim avail As Long = Convert.ToInt64(m.NextValue)
            If avail < 100000000 Then
                MsgBox(ClsGlobal.GetLang("notenoughmemory", "Der Speicher wird knapp! Bitte speichern Sie ihre Bilder!", "general"))
            End If
            ' Pink marks an item whose image is held. Only white or pink items are recoloured, so
            ' colours set elsewhere are kept.
            If LVitem.BackColor = System.Drawing.Color.White Then LVitem.BackColor = System.Drawing.Color.Pink
        Else
            If LVitem.BackColor = System.Drawing.Color.Pink Then LVitem.BackColor = System.Drawing.Color.White

        End If
        ' A length of 0, the default, leaves the size column and props.Length unchanged.
        If length > 0 Then
            If LVitem.SubItems.Count > 1 Then
                ' Up to 1 MiB is shown in KB and anything larger in MB: 512000 shows 500.0KB and
                ' 5242880 shows 5.0MB. The # placeholders suppress a leading zero, so 512 bytes
                ' shows .5KB. The raw byte count is kept in the sub-item's Tag.
                If length <= 1048576 Then
                    LVitem.SubItems(1).Text = (length / 1024).ToString("#,###.0\K\B")
                Else
                    Dim filesize As Double = length / 1048576
                    LVitem.SubItems(1).Text = filesize.ToString("#,###.0\M\B")
                End If
                LVitem.SubItems(1).Tag = length
            End If
            props.Length = length
        End If
        ' A 0 by 0 Size means no size was given. The size then comes from pImg, and when there is
        ' no image neither props.Size nor column 5 changes.
        Select Case Size

            Case New System.Drawing.Size(0, 0)


                If Not pImg Is Nothing Then
                    props.Size = pImg.Size

                    ' Column 5 shows width X height, such as 4000X3000, and its Tag keeps the Size
                    ' value.
                    If LVitem.SubItems.Count > 5 Then
                        LVitem.SubItems(5).Text = props.Size.Width & "X" & props.Size.Height
                        LVitem.SubItems(5).Tag = props.Size
                    End If
                End If
            Case Else
                props.Size = Size
                If LVitem.SubItems.Count > 5 Then
                    LVitem.SubItems(5).Text = Size.Width & "X" & Size.Height
                    LVitem.SubItems(5).Tag = Size
                End If

        End Select
        ' Path and number change only when given. The two flags below are always overwritten, so
        ' omitting them resets both to False.
        If FileName IsNot Nothing Then
            props.Path = FileName
        End If
        If Number >= 0 Then
            props.Number = Number

        End If
        props.isFolder = isFolder
        props.isFile = isFile

    End Sub

    ''' <summary>
    ''' For each of blue, green, red and grey, counts how many pixels have each value from 0 to 255.
    ''' It also records the pixel total and the largest count among bins 1 to 254.
    ''' </summary>
    Public Shared Function GetHistogram(ByRef b As Bitmap) As Histogram
        Dim Gray As Byte

        GetHistogram.HistBlue = New Long(255) {}
        GetHistogram.HistGreen = New Long(255) {}
        GetHistogram.HistRed = New Long(255) {}
        GetHistogram.HistGrey = New Long(255) {}
        GetHistogram.Pixel = b.Width * b.Height
        GetHistogram.maxValue = 0

        ' Locked ReadWrite although the pixels are only read; the 24-bit layout gives blue, green,
        ' red byte order.
        Dim bd As BitmapData = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
        Dim pixelSize As Integer = 3
        Dim Blue, Green, Red As Byte
        Dim offsetAdd As Integer = bd.Stride - b.Width * pixelSize


        Dim scan0 As IntPtr = bd.Scan0

        Dim offset As Integer = 0
        For y As Integer = 0 To b.Height - 1
            For x As Integer = 0 To b.Width - 1
                Blue = Marshal.ReadByte(scan0, offset)
                Green = Marshal.ReadByte(scan0, offset + 1)
                Red = Marshal.ReadByte(scan0, offset + 2)

                GetHistogram.HistBlue(Blue) += 1
                GetHistogram.HistGreen(Green) += 1
                GetHistogram.HistRed(Red) += 1
                ' The grey weights 77, 151 and 28 add up to 256, so dividing by 256 keeps white at
                ' 255. The division is floating point and CByte rounds, so pure red 255 gives 76.7
                ' and is counted as 77.
                Gray = CByte((77 * Red + 151 * Green + 28 * Blue) / 256)
                GetHistogram.HistGrey(Gray) += 1
                offset += 3
            Next
            offset += offsetAdd
        Next
        b.UnlockBits(bd)
        ' Bins 0 and 255 are left out of the maximum, so large areas of pure black or pure white
        ' do not set it.
        For i As Integer = 1 To 254
            If GetHistogram.HistRed(i) > GetHistogram.maxValue Then GetHistogram.maxValue = GetHistogram.HistRed(i)
            If GetHistogram.HistGreen(i) > GetHistogram.maxValue Then GetHistogram.maxValue = GetHistogram.HistGreen(i)
            If GetHistogram.HistBlue(i) > GetHistogram.maxValue Then GetHistogram.maxValue = GetHistogram.HistBlue(i)
            If GetHistogram.HistGrey(i) > GetHistogram.maxValue Then GetHistogram.maxValue = GetHistogram.HistGrey(i)
        Next i

    End Function

    ''' <summary>
    ''' Adds value to every channel of every pixel, clamped to 0..255. A value of 0 returns at once,
    ''' and with more than one processor the bitmap goes to clsThreadEditPicture.StartBrightness
    ''' instead.
    ''' </summary>
    Public Shared Sub BrightNess(ByRef b As Bitmap, ByVal value As Short)
        Dim Shift(255) As Byte
        If value = 0 Then Exit Sub
        If Environment.ProcessorCount > 1 Then
            Dim d As Double = Microsoft.VisualBasic.DateAndTime.Timer
            clsThreadEditPicture.StartBrightness(Environment.ProcessorCount, b, value)
        Else
            Dim Col As Integer
            For I As Integer = 0 To 255
                ' For example, value 40 maps 10 to 50 and 230 to 255, and value -40 maps 30 to 0.
                Col = Math.Max(0, Math.Min(255, I + value))
                Shift(I) = CByte(Col)
            Next I

            Dim bmd As BitmapData = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)

            Dim Pixel1, Pixel2, Pixel3 As Byte
            Dim offsetAdd As Integer = bmd.Stride - b.Width * 3
            Dim scan0 As IntPtr = bmd.Scan0
            Dim offset As Integer = 0
            For y As Integer = 0 To b.Height - 1
                For x As Integer = 0 To b.Width - 1
                    Pixel1 = Marshal.ReadByte(scan0, offset)
                    Pixel2 = Marshal.ReadByte(scan0, offset + 1)
                    Pixel3 = Marshal.ReadByte(scan0, offset + 2)
                    ' One table serves all three channels.
                    Marshal.WriteByte(scan0, offset, Shift(Pixel1))
                    Marshal.WriteByte(scan0, offset + 1, Shift(Pixel2))
                    Marshal.WriteByte(scan0, offset + 2, Shift(Pixel3))
                    offset += 3
                Next
                offset += offsetAdd
            Next
            b.UnlockBits(bmd)
        End If

    End Sub
    ''' <summary>
    ''' Stretches or squeezes every channel around 128. A value of 0 returns at once, and with more
    ''' than one processor clsThreadEditPicture.StartContrast does the work using the factor
    ''' computed below.
    ''' </summary>
    Public Shared Sub Contrast(ByRef b As Bitmap, ByVal Value As Short)

        Dim Limit(255) As Byte
        If Value = 0 Then Exit Sub
        Dim ContrastDouble As Double
        ' Negative values scale by value/100 and positive ones by value/30, so -50 gives a factor
        ' of 0.5, 30 gives 2.0, and -100 gives 0, which flattens every channel to 128.
        If Value < 0 Then
            ContrastDouble = 1 + (CDbl(Value) / 100)
        Else
            ContrastDouble = 1 + (CDbl(Value) / 30)
        End If

        If Environment.ProcessorCount > 1 Then
            Dim d As Double = Microsoft.VisualBasic.DateAndTime.Timer
            clsThreadEditPicture.StartContrast(Environment.ProcessorCount, b, ContrastDouble)
        Else
            For I As Integer = 0 To 255
                ' With factor 2, 200 becomes 272, clamped to 255, and 100 becomes 72; with factor
                ' 0.5, 100 becomes 114. Math.Round uses banker's rounding, so halves go to the
                ' even neighbour.
                Dim Help As Integer = CInt(Math.Round((I - 128) * ContrastDouble) + 128)
                If Help > 255 Then
                    Limit(I) = 255
                ElseIf Help < 0 Then
                    Limit(I) = 0
                Else
                    Limit(I) = CByte(Help)
                End If

            Next I
            Dim bmd As BitmapData = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            Dim Pixel1, Pixel2, Pixel3 As Byte
            Dim offsetAdd As Integer = bmd.Stride - b.Width * 3
            Dim scan0 As IntPtr = bmd.Scan0
            Dim offset As Integer = 0
            For y As Integer = 0 To b.Height - 1
                For x As Integer = 0 To b.Width - 1
                    Pixel1 = Marshal.ReadByte(scan0, offset)
                    Pixel2 = Marshal.ReadByte(scan0, offset + 1)
                    Pixel3 = Marshal.ReadByte(scan0, offset + 2)
                    Marshal.WriteByte(scan0, offset, Limit(Pixel1))
                    Marshal.WriteByte(scan0, offset + 1, Limit(Pixel2))
                    Marshal.WriteByte(scan0, offset + 2, Limit(Pixel3))
                    offset += 3
                Next
                offset += offsetAdd
            Next
            b.UnlockBits(bmd)
        End If
    End Sub
    ''' <summary>
    ''' Shifts blue, green and red by separate amounts, clamped to 0..255. Any amount outside
    ''' -255..255 returns False without changing the bitmap, all zeros return True with no change,
    ''' and otherwise the method returns True after the edit.
    ''' </summary>
    Public Shared Function AdjustColor(ByVal b As Bitmap, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer) As Boolean
        Dim NewBlue, NewRed, NewGreen As Integer
        Dim Threshold(2, 255) As Byte
        If (red < -255) OrElse (red > 255) Then Return False
        If (green < -255) OrElse (green > 255) Then Return False
        If (blue < -255) OrElse (blue > 255) Then Return False

        If (red = 0) AndAlso (green = 0) AndAlso (blue = 0) Then Return True

        If Environment.ProcessorCount > 1 Then
            Dim d As Double = Microsoft.VisualBasic.DateAndTime.Timer

            ' A static local, so one clsThreadColor instance is shared by every call on every
            ' thread.
            Static c As New clsThreadColor()
            c.Start(Environment.ProcessorCount, b, red, green, blue)

        Else
            Dim d As Double = Microsoft.VisualBasic.DateAndTime.Timer

            ' Row 0 holds blue, row 1 green and row 2 red, matching the byte order in the locked
            ' buffer. For example, red +20 maps 250 to 255 and 100 to 120.
            For i As Integer = 0 To 255
                NewBlue = Math.Max(0, Math.Min(255, i + blue))
                NewGreen = Math.Max(0, Math.Min(255, i + green))
                NewRed = Math.Max(0, Math.Min(255, i + red))

                Threshold(2, i) = CByte(NewRed)
                Threshold(1, i) = CByte(NewGreen)
                Threshold(0, i) = CByte(NewBlue)
            Next i

            ' Lock the image
            Dim bmd As BitmapData = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            Dim Pixel1, Pixel2, Pixel3 As Byte
            Dim offsetAdd As Integer = bmd.Stride - b.Width * 3
            Dim scan0 As IntPtr = bmd.Scan0
            Dim offset As Integer = 0
            For y As Integer = 0 To b.Height - 1
                For x As Integer = 0 To b.Width - 1
                    Pixel1 = Marshal.ReadByte(scan0, offset)
                    Pixel2 = Marshal.ReadByte(scan0, offset + 1)
                    Pixel3 = Marshal.ReadByte(scan0, offset + 2)
                    Marshal.WriteByte(scan0, offset, Threshold(0, Pixel1))
                    Marshal.WriteByte(scan0, offset + 1, Threshold(1, Pixel2))
                    Marshal.WriteByte(scan0, offset + 2, Threshold(2, Pixel3))
                    offset += 3
                Next
                offset += offsetAdd
            Next
            b.UnlockBits(bmd)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Applies a gamma curve to every channel. Values of 0 or less, and exactly 1, return without
    ''' change, and with more than one processor clsThreadEditPicture.StartGamma does the work.
    ''' </summary>
    Public Shared Sub Gamma(ByRef b As Bitmap, ByVal Value As Double)
        Dim HistGamma(255) As Byte
        Dim GammaTmp As Integer

        If Value <= 0 Then
            Exit Sub
        ElseIf Value = 1 Then
            Exit Sub
        End If
        If Environment.ProcessorCount > 1 Then
            Dim d As Double = Microsoft.VisualBasic.DateAndTime.Timer
            clsThreadEditPicture.StartGamma(Environment.ProcessorCount, b, Value)
        Else
            For i As Integer = 0 To 255
                ' out = 255*(i/255)^(1/Value) + 0.5, capped at 255, so values above 1 lift the
                ' middle tones. With Value 2, 64 maps to 255*sqrt(0.251) + 0.5 = 128.3, stored as
                ' 128, while 0 and 255 stay fixed.
                GammaTmp = Math.Min(255, CInt(255.0 * ((CDbl(i) / 255.0) ^ (1 / Value)) + 0.5))
                HistGamma(i) = CByte(GammaTmp)
            Next i

            Dim bmd As BitmapData = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)

            Dim Pixel1, Pixel2, Pixel3 As Byte
            Dim offsetAdd As Integer = bmd.Stride - b.Width * 3
            Dim scan0 As IntPtr = bmd.Scan0
            Dim offset As Integer = 0
            For y As Integer = 0 To b.Height - 1
                For x As Integer = 0 To b.Width - 1
                    Pixel1 = Marshal.ReadByte(scan0, offset)
                    Pixel2 = Marshal.ReadByte(scan0, offset + 1)
                    Pixel3 = Marshal.ReadByte(scan0, offset + 2)
                    Marshal.WriteByte(scan0, offset, HistGamma(Pixel1))
                    Marshal.WriteByte(scan0, offset + 1, HistGamma(Pixel2))
                    Marshal.WriteByte(scan0, offset + 2, HistGamma(Pixel3))
                    offset += 3
                Next
                offset += offsetAdd
            Next
            b.UnlockBits(bmd)
        End If
    End Sub

    ''' <summary>
    ''' Stretches each channel so its high point goes to 255 and its low point moves toward 0. The
    ''' grey bounds are used for all three channels when blnGrey is set, and the per-colour bounds
    ''' otherwise; with more than one processor a shared clsThreadEditHist does the work.
    ''' </summary>
    Public Shared Sub EditHist(ByRef b As Bitmap, ByVal HCorr As HistCorr)
        Dim HistRed(255) As Byte
        Dim HistGreen(255) As Byte
        Dim HistBlue(255) As Byte
        Dim HBT(255) As Byte
        Dim HGT(255) As Byte
        Dim HRT(255) As Byte
        '' Histogram zeug
        Dim FakLow, FakHigh, FakRedLow, FakRedHigh, FakGreenLow, FakGreenHigh, FakBlueLow, FakBlueHigh As Double


        Dim d As Double = Microsoft.VisualBasic.DateAndTime.Timer
        If Environment.ProcessorCount > 1 Then
            ' Static, so one clsThreadEditHist instance serves every call.
            Static editHistThread As New clsThreadEditHist()
            editHistThread.Start(Environment.ProcessorCount, HCorr, b)
        Else
            d = Microsoft.VisualBasic.DateAndTime.Timer
            If HCorr.blnGrey Then
                ''grey
                If HCorr.LowValue <> 255 Then
                    ' FakLow = 255 / (255 - LowValue), so 51 gives 1.25. A LowValue of 255 would
                    ' divide by zero, so the factor falls back to 1.
                    FakLow = (-255) / ((HCorr.LowValue) - 255)
                Else
                    FakLow = 1
                End If
                If HCorr.HighValue <> 0 Then
                    ' FakHigh = 255 / HighValue, so 204 gives 1.25; a HighValue of 0 falls back to
                    ' 1.
                    FakHigh = 255 / (HCorr.HighValue)
                Else
                    FakHigh = 1
                End If
            Else
                ''Red
                If HCorr.LowValueRed <> 255 Then
                    FakRedLow = (-255) / ((HCorr.LowValueRed) - 255)
                Else
                    FakRedLow = 1
                End If
                If HCorr.HighValueRed <> 0 Then
                    FakRedHigh = 255 / (HCorr.HighValueRed)
                Else
                    FakRedHigh = 1
                End If
                ''green
                If HCorr.LowValueGreen <> 255 Then
                    FakGreenLow = (-255) / ((HCorr.LowValueGreen) - 255)
                Else
                    FakGreenLow = 1
                End If
                If HCorr.HighValueGreen <> 0 Then
                    FakGreenHigh = 255 / (HCorr.HighValueGreen)
                Else
                    FakGreenHigh = 1
                End If
                ''blue
                If HCorr.LowValueBlue <> 255 Then
                    FakBlueLow = (-255) / ((HCorr.LowValueBlue) - 255)
                Else
                    FakBlueLow = 1
                End If
                If HCorr.HighValueBlue <> 0 Then
                    FakBlueHigh = 255 / (HCorr.HighValueBlue)
                Else
                    FakBlueHigh = 1
                End If
            End If

            Dim help As Integer
            For i As Integer = 0 To 255
                If HCorr.blnGrey Then
                    '' Grey
                    help = Math.Max(0, Math.Min(255, CInt(i * FakHigh)))
                    HistRed(i) = CByte(help)
                    HistGreen(i) = CByte(help)
                    HistBlue(i) = CByte(help)
                    ' The second stage keeps 255 near the top and scales downward around 256. With
                    ' FakLow 1.25, 51 becomes -0.25, which rounds to 0, and 255 becomes 254.75,
                    ' which rounds to 255.
                    help = Math.Max(0, Math.Min(255, CInt(((i - 256) * FakLow) + 256)))
                    HRT(i) = CByte(help)
                    HGT(i) = CByte(help)
                    HBT(i) = CByte(help)


                Else
                    '' Colors
                    help = Math.Max(0, Math.Min(255, CInt(i * FakRedHigh)))
                    HistRed(i) = CByte(help)
                    help = Math.Max(0, Math.Min(255, CInt(((i - 256) * FakRedLow) + 256)))
                    HRT(i) = CByte(help)
                    help = Math.Max(0, Math.Min(255, CInt(i * FakGreenHigh)))
                    HistGreen(i) = CByte(help)
                    help = Math.Max(0, Math.Min(255, CInt(((i - 256) * FakGreenLow) + 256)))
                    HGT(i) = CByte(help)
                    help = Math.Max(0, Math.Min(255, CInt(i * FakBlueHigh)))
                    HistBlue(i) = CByte(help)
                    help = Math.Max(0, Math.Min(255, CInt(((i - 256) * FakBlueLow) + 256)))
                    HBT(i) = CByte(help)
                End If

            Next

            Dim bmd As BitmapData = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            Dim Pixel1, Pixel2, Pixel3 As Byte
            Dim offsetAdd As Integer = bmd.Stride - b.Width * 3
            ' Pixels are rewritten only when some bound differs from 0 or 255; when every bound is
            ' at its limit, the bitmap is locked and unlocked unchanged.
            If (HCorr.blnGrey AndAlso (HCorr.HighValue < 255 OrElse HCorr.LowValue > 0)) OrElse _
               (HCorr.LowValueBlue > 0 OrElse HCorr.HighValueBlue < 255 OrElse _
               HCorr.LowValueGreen > 0 OrElse HCorr.HighValueGreen < 255 OrElse _
               HCorr.LowValueRed > 0 OrElse HCorr.HighValueRed < 255) Then
                Dim scan0 As IntPtr = bmd.Scan0
                Dim offset1 As Integer = 0
                For y As Integer = 0 To b.Height - 1
                    For x As Integer = 0 To b.Width - 1
                        Pixel1 = Marshal.ReadByte(scan0, offset1)
                        Pixel2 = Marshal.ReadByte(scan0, offset1 + 1)
                        Pixel3 = Marshal.ReadByte(scan0, offset1 + 2)
                        ' The high stage runs first, then the low stage. With HighValue 204 and
                        ' LowValue 51, a value of 51 becomes 64 after the first stage and 16 after
                        ' the second.
                        Marshal.WriteByte(scan0, offset1, HBT(HistBlue(Pixel1)))
                        Marshal.WriteByte(scan0, offset1 + 1, HGT(HistGreen(Pixel2)))
                        Marshal.WriteByte(scan0, offset1 + 2, HRT(HistRed(Pixel3)))
                        offset1 += 3
                    Next
                    offset1 += offsetAdd
                Next
            End If
            b.UnlockBits(bmd)
        End If
    End Sub
    ''' <summary>
    ''' Picks stretch bounds from the picture's own histogram and applies them with EditHist. The
    ''' low bound is the first of four consecutive bins, counting upward, whose normalised share
    ''' exceeds the threshold, and the high bound is the first such run counting downward.
    ''' </summary>
    Public Shared Sub AutoHist(ByRef b As Bitmap, ByVal blnGrey As Boolean, Optional ByVal Threshhold As Double = 0)

        Dim hc As HistCorr
        Dim Repeat As Integer
        Dim g As Histogram = GetHistogram(b)
        hc.LowValue = 0
        ' A threshold of 0, the default, means the shared AutoCorrectThreshhold is used.
        If Threshhold = 0 Then Threshhold = AutoCorrectThreshhold
        If blnGrey Then
            hc.blnGrey = True

            For i As Byte = 0 To 254
                If g.HistGreyNorm(i) > Threshhold Then
                    Repeat = Repeat + 1
                    If Repeat > 3 Then
                        ' i - 3 is the first of the four bins: if bins 20 to 23 exceed the
                        ' threshold, the loop stops at 23 with LowValue 20. If no run is found,
                        ' LowValue stays 0.
                        hc.LowValue = CByte(i - 3)
                        Exit For
                    End If
                Else
                    Repeat = 0
                End If

            Next
            Repeat = 0
            hc.HighValue = 255
            ' Bin 0 is never examined from the top. i + 3 is the highest bin of the run, so 240
            ' down to 237 gives HighValue 240; with no run, HighValue stays 255.
            For i As Integer = 255 To 1 Step -1
                If g.HistGreyNorm(CByte(i)) > Threshhold Then
                    Repeat = Repeat + 1
                    If Repeat > 3 Then
                        hc.HighValue = CByte(i + 3)
                        Exit For
                    End If
                Else
                    Repeat = 0
                End If

            Next
        Else
            Dim RepeatRed, RepeatGreen, RepeatBlue As Integer
            hc.blnGrey = False
            ' Each colour has its own run counter. Once a counter passes 3 neither branch touches
            ' it again, so that colour's bound stays fixed while the others keep searching, and
            ' the loop ends when all three are found.
            For i As Byte = 0 To 254
                If RepeatRed <= 3 AndAlso g.HistRedNorm(i) > Threshhold Then
                    RepeatRed += 1
                    If RepeatRed > 3 Then

                        hc.LowValueRed = CByte(i - 3)
                    End If
                ElseIf RepeatRed <= 3 Then
                    RepeatRed = 0
                End If
                If RepeatGreen <= 3 AndAlso g.HistGreenNorm(i) > Threshhold Then
                    RepeatGreen += 1
                    If RepeatGreen > 3 Then
                        hc.LowValueGreen = CByte(i - 3)
                    End If
                ElseIf RepeatGreen <= 3 Then
                    RepeatGreen = 0
                End If

                If RepeatBlue <= 3 AndAlso g.HistBlueNorm(i) > Threshhold Then
                    RepeatBlue += 1
                    If RepeatBlue > 3 Then
                        hc.LowValueBlue = CByte(i - 3)
                    End If
                ElseIf RepeatBlue <= 3 Then
                    RepeatBlue = 0
                End If
                If RepeatRed > 3 AndAlso RepeatBlue > 3 AndAlso RepeatGreen > 3 Then
                    Exit For
                End If
            Next
            RepeatRed = 0
            RepeatBlue = 0
            RepeatGreen = 0
            ' Defaults for colours that have no run from the top; low bounds that are not found
            ' keep their initial value.
            hc.HighValueRed = 255
            hc.HighValueGreen = 255
            hc.HighValueBlue = 255
            For i As Integer = 255 To 1 Step -1
                If RepeatRed <= 3 AndAlso g.HistRedNorm(CByte(i)) > Threshhold Then
                    RepeatRed = RepeatRed + 1
                    If RepeatRed > 3 Then
                        hc.HighValueRed = CByte(i + 3)
                    End If
                ElseIf RepeatRed <= 3 Then
                    RepeatRed = 0
                End If
                If RepeatGreen <= 3 AndAlso g.HistGreenNorm(CByte(i)) > Threshhold Then
                    RepeatGreen = RepeatGreen + 1
                    If RepeatGreen > 3 Then
                        hc.HighValueGreen = CByte(i + 3)
                    End If
                ElseIf RepeatGreen <= 3 Then
                    RepeatGreen = 0
                End If
                If RepeatBlue <= 3 AndAlso g.HistBlueNorm(CByte(i)) > Threshhold Then
                    RepeatBlue = RepeatBlue + 1
                    If RepeatBlue > 3 Then
                        hc.HighValueBlue = CByte(i + 3)
                    End If
                ElseIf RepeatBlue <= 3 Then
                    RepeatBlue = 0
                End If
                If RepeatRed > 3 AndAlso RepeatBlue > 3 AndAlso RepeatGreen > 3 Then
                    Exit For
                End If
            Next
        End If

        ' In grey mode with no run found, the bounds stay at 0 and 255, which give factors of 1
        ' and leave every pixel value as it was.
        clsGrafics.EditHist(b, hc)

    End Sub

    ''' <summary>
    ''' Searches ImageCodecInfo.GetImageDecoders for the codec whose FormatID equals format's Guid,
    ''' and returns Nothing when none matches.
    ''' </summary>
    Public Shared Function GetEncoder(ByVal format As ImageFormat) As ImageCodecInfo
        Dim codecs() As ImageCodecInfo = ImageCodecInfo.GetImageDecoders()
        For Each codec As ImageCodecInfo In codecs
            If codec.FormatID = format.Guid Then
                Return codec
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the first encoder whose MimeType equals mimeType exactly, case included, such as
    ''' "image/jpeg", or Nothing if none does.
    ''' </summary>
    Public Shared Function GetEncoderInfo(ByVal mimeType As String) As ImageCodecInfo
        Dim codec As ImageCodecInfo = Nothing
        Dim codecs() As ImageCodecInfo = ImageCodecInfo.GetImageEncoders()
        For i As Integer = 0 To codecs.Length - 1

            If codecs(i).MimeType = mimeType Then
                codec = codecs(i)
                Exit For
            End If
        Next i

        Return codec
    End Function

    ''' <summary>
    ''' Returns the first encoder whose FilenameExtension pattern list contains ext as a substring,
    ''' ignoring case, so ".tif" finds the TIFF encoder. An empty ext matches the first encoder,
    ''' because every string contains the empty string.
    ''' </summary>
    Public Shared Function GetEncoderByExt(ByVal ext As String) As ImageCodecInfo
        Dim codec As ImageCodecInfo = Nothing
        Dim codecs() As ImageCodecInfo = ImageCodecInfo.GetImageEncoders()
        ext = ext.ToLower
        For i As Integer = 0 To codecs.Length - 1

            If codecs(i).FilenameExtension.ToLower.IndexOf(ext) <> -1 Then
                codec = codecs(i)
                Exit For
            End If
        Next i

        Return codec
    End Function

    ''' <summary>
    ''' Writes Filename again from pic so its current property items are stored, keeping a backup
    ''' for undo. JPEG files go through the two-rotation round trip below and any other extension
    ''' through SaveImg; a read-only file gets a message and nothing is written.
    ''' </summary>
    Public Shared Sub SaveImgProperties(ByRef pic As Drawing.Image, ByVal Filename As String, _
                                        Optional ByRef s As FileStream = Nothing, Optional ByRef LVItem As ListViewItem = Nothing)
        ' Static, so one semaphore serialises all calls of this method across threads.
        Static bSaveImgProperties As New Semaphore(1, ClsGlobal.gmaxThreadCount + 2)
        Dim blnNoWriteLVItem As Boolean
        ClsGlobal.gStatus = "clsGrafics.SaveImgProperties Start"
        Try
            bSaveImgProperties.WaitOne()
            Dim uFILE As String
            Dim ext As String = IO.Path.GetExtension(Filename).ToLower
            Dim SaveFile As String = ""
            Dim myEncoderParameter As EncoderParameter

            Dim myEncoderParameters As New EncoderParameters(1)

            Dim myTransformation As Encoder = Encoder.Transformation
            Dim myjpegEncoder As ImageCodecInfo

            myjpegEncoder = GetEncoderInfo("image/jpeg")
            Dim f As FileStream = Nothing

            If IO.File.Exists(Filename) Then
                If (IO.File.GetAttributes(Filename) And System.IO.FileAttributes.ReadOnly) = System.IO.FileAttributes.ReadOnly Then

                    MsgBox(ClsGlobal.GetLang("FileReadOnly", "Die Datei ist schreibgeschützt!", "general"))
                    ' Exit Sub still runs the outer Finally, so the semaphore is released.
                    Exit Sub
                End If

            End If

            Select Case ext
                Case ".jpg", ".jpeg", ".jpe"

                    ' uFILE is the backup name the original is renamed to, and SaveFile is a temp
                    ' file name from ClsGlobal.getTmpFile.
                    uFILE = ClsGlobal.GetBackPath(Filename)
                    Try
                        SaveFile = ClsGlobal.getTmpFile(Filename, ".temp", "", False)


                        ' Saving with a 90 degree transformation, then loading the result and
                        ' saving it with 270 degrees, cancels out. The pixels end in their
                        ' original orientation while the file is written again with the image's
                        ' current property items.
                        myEncoderParameter = New EncoderParameter(myTransformation, EncoderValue.TransformRotate90)
                        myEncoderParameters.Param(0) = myEncoderParameter

                        pic.Save(SaveFile, myjpegEncoder, myEncoderParameters)

                        ' The caller's stream on Filename is closed and cleared, and
                        ' ClsGlobal.RaiseCloseAllOpenFiles is called for the file, before the
                        ' original is renamed.
                        If s IsNot Nothing Then
                            s.Close()
                            s = Nothing
                        End If
                        ClsGlobal.RaiseCloseAllOpenFiles(Nothing, Filename)
                        ' The original moves to the backup name, which frees Filename for the new
                        ' file.
                        My.Computer.FileSystem.RenameFile(Filename, IO.Path.GetFileName(uFILE))
                        Dim picBytes() As Byte = IO.File.ReadAllBytes(SaveFile)
                        ' Opening f marks that the temp file exists; the cleanup in the Finally
                        ' runs only when f is set.
                        f = New FileStream(SaveFile, FileMode.Open)

                        ' pic now comes from an in-memory copy of the temp file, so it stays
                        ' usable after f is closed in the Finally and the temp file is deleted.
                        pic = Drawing.Image.FromStream(New MemoryStream(picBytes))

                        myEncoderParameter = New EncoderParameter(myTransformation, EncoderValue.TransformRotate270)
                        myEncoderParameters.Param(0) = myEncoderParameter
                        Try
                            pic.Save(Filename, myjpegEncoder, myEncoderParameters)
                            If LVItem IsNot Nothing Then
                                ' Passing Nothing as the image also turns a pink item back to
                                ' white, while its size and the new file length are refreshed.
                                SetLVItemProps(LVItem, Nothing, pic.Size, FileLen(Filename), Filename)
                            End If
                        Catch ex As Exception
                            ' On failure, the backup is renamed back to Filename, and both the
                            ' undo entry and the deletion of the backup are skipped.
                            MsgBox(ex.Message)
                            My.Computer.FileSystem.RenameFile(uFILE, IO.Path.GetFileName(Filename))
                            blnNoWriteLVItem = True
                        End Try

                        If blnNoWriteLVItem = False Then
                            ClsGlobal.AddToUndo(Filename, uFILE, ClsGlobal.GetLang("Change", "Ändern", "general"), clsUndo.EnumActionType.Change, Nothing, Nothing, Nothing, False, Nothing, "")
                        End If

                    Catch ex As Exception
                        clsErrorHandling.HandleError(ex, "")
                    Finally
                        ' Runs only when f was opened; an error before that point leaves the temp
                        ' and backup files in place.
                        If f IsNot Nothing Then
                            f.Close()
                            f.Dispose()
                            Try
                                System.IO.File.Delete(SaveFile)

                            Catch

                            End Try
                            If blnNoWriteLVItem = False Then
                                Try
                                    System.IO.File.Delete(uFILE)

                                Catch

                                End Try
                            End If
                        End If

                    End Try

                    Exit Sub
            End Select
            ' Files that are not JPEG are saved through SaveImg, which picks the format from the
            ' extension.
            clsGrafics.SaveImg(pic, Filename)

        Finally
            bSaveImgProperties.Release()
        End Try
    End Sub
    ''' <summary>
    ''' Saves Img in the format given by FileName's extension. Only JPEG takes a quality, from
    ''' pjpgCompression or, when that is -1, from the shared jpgCompression; an unknown extension,
    ''' including .pcx and .ppm, throws before any file is touched.
    ''' </summary>
    Public Shared Sub SaveImg(ByRef Img As Image, ByVal FileName As String, Optional ByVal pjpgCompression As Long = -1)

        If String.IsNullOrEmpty(FileName) Then
            Throw New ApplicationException("Filename is empty!")
        End If
        Dim ext As String = System.IO.Path.GetExtension(FileName).ToLower
        Dim myjpegEncoder As System.Drawing.Imaging.ImageCodecInfo = Nothing
        Dim myEncoderParameters As System.Drawing.Imaging.EncoderParameters = Nothing
        Dim myQuality As System.Drawing.Imaging.Encoder
        Dim myEncoderParameter As System.Drawing.Imaging.EncoderParameter
        Dim imgFormat As ImageFormat
        Dim blnSaveCompression As Boolean
        ' Select the image format based on the extension
        If pjpgCompression = -1 AndAlso jpgCompression > -1 Then pjpgCompression = jpgCompression
        Select Case ext
            Case ".jpg", ".jpeg", ".jpe"
                imgFormat = Imaging.ImageFormat.Jpeg

            Case ".tif", ".tiff"
                imgFormat = Imaging.ImageFormat.Tiff
            Case ".bmp"
                imgFormat = Imaging.ImageFormat.Bmp
            Case ".png"
                imgFormat = Imaging.ImageFormat.Png
            Case ".gif"
                imgFormat = Imaging.ImageFormat.Gif
            Case ".wmf"
                imgFormat = Imaging.ImageFormat.Wmf
            Case ".ico"
                imgFormat = Imaging.ImageFormat.Icon
            Case Else
                Throw New ApplicationException("Unknown Image Format!")
        End Select

        ' If the image is JPG and the jpgCompression is >= 0 then
        '     choose the correct encoder and encoder parameters
        If pjpgCompression > -1 AndAlso imgFormat Is Imaging.ImageFormat.Jpeg Then
            ' The encoder is looked up from the extension, so .jpeg and .jpe work as well as .jpg.
            myjpegEncoder = GetEncoderByExt(ext)
            If myjpegEncoder Is Nothing Then Throw New ApplicationException("Unknown Image Format!")
            myQuality = Encoder.Quality
            myEncoderParameters = New EncoderParameters(1)
            ' A Long argument selects the EncoderParameter constructor for the Long value type,
            ' which the Quality parameter uses.
            myEncoderParameter = New EncoderParameter(myQuality, pjpgCompression)
            myEncoderParameters.Param(0) = myEncoderParameter
            blnSaveCompression = True

        End If
        Try
            If Not Img Is Nothing Then
                ' The target folder is created when it is missing.
                If Not ClsGlobal.DirectoryExists(System.IO.Path.GetDirectoryName(FileName)) Then
                    System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(FileName))
                End If
                If blnSaveCompression Then
                    Img.Save(FileName, myjpegEncoder, myEncoderParameters)
                Else
                    Img.Save(FileName, imgFormat)
                End If
            Else
                ' A Nothing image writes no file and only shows a message.
                MsgBox(ClsGlobal.GetLang("NoPicture", "Kein Bild vorhanden!", "general"))
            End If
        Catch ex As Exception
            ' A zero-length file left by a failed save is removed before the error is rethrown,
            ' wrapped with the file name; an existing non-empty file is left alone.
            If IO.File.Exists(FileName) AndAlso FileLen(FileName) = 0 Then
                IO.File.Delete(FileName)
            End If
            Throw New ApplicationException("Error saving Image " & FileName, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Scales img to fit inside size by size with its aspect kept and no padding, so 800x600 at 200
    ''' gives 200x150. Returns img itself when it is Nothing or already exactly size by size.
    ''' </summary>
    Public Shared Function SizeImage(ByVal size As Integer, ByRef img As Image) As Image
        Dim b As Bitmap
        If img IsNot Nothing Then
            If img.Size = New Drawing.Size(size, size) Then

                Return img
            End If
            Dim ratio As Double = CDbl(img.Width) / CDbl(img.Height)
            Dim width As Integer
            Dim height As Integer
            If ratio > 1 Then
                width = size
                height = CInt(size / ratio)
            Else
                width = CInt(size * ratio)
                height = size

            End If
            ' Graphics.FromImage cannot draw on indexed formats such as Format8bppIndexed, whose
            ' enum names contain "indexed", so those get a 32-bit ARGB target.
            If System.Enum.GetName(img.PixelFormat.GetType, img.PixelFormat).ToLower.IndexOf("indexed") <> -1 Then
                b = New Bitmap(width, height, PixelFormat.Format32bppArgb)
            Else
                b = New Bitmap(width, height, img.PixelFormat)
            End If
            Dim g As Graphics = Graphics.FromImage(b)


            g.DrawImage(img, 0, 0, width, height)
            g.Dispose()
            clsExif.Copy(img, CType(b, Image))
            Return b
        End If
        Return img
    End Function

    ''' <summary>
    ''' Runs RawProgram once on F to produce a JPEG of the given size and returns its path. It
    ''' returns an empty string when the program times out or writes nothing.
    ''' </summary>
    Public Shared Function GetJPGFromRaw(ByVal F As String, ByVal Size As Integer, Optional ByVal NewFile As String = "") As String
        GetJPGFromRaw = ""

        Dim cmd As String

        cmd = RawCommand

        Dim p As Process
        Dim pinfo As ProcessStartInfo
        Dim SaveFile As String
        If Not String.IsNullOrEmpty(NewFile) Then
            SaveFile = NewFile
        Else
            SaveFile = ClsGlobal.getTmpFile(F, ".jpg", "", False)
        End If
        ' A leftover file is deleted first, so an old result is never mistaken for this run's
        ' output.
        If File.Exists(SaveFile) Then
            My.Computer.FileSystem.DeleteFile(SaveFile)
        End If
        ' The placeholders are filled in order, and the paths are wrapped in double quotes so
        ' spaces in them survive.
        cmd = cmd.Replace("$Size", CStr(Size))
        cmd = cmd.Replace("$RAWFiles", """" & F & """")
        cmd = cmd.Replace("$Thumb", """" & SaveFile & """")
        pinfo = New ProcessStartInfo(RawProgram, cmd)
        pinfo.CreateNoWindow = True
        pinfo.WindowStyle = ProcessWindowStyle.Hidden
        p = Process.Start(pinfo)

        ' Waits at most 15 seconds; on timeout the process is killed and an empty string is
        ' returned.
        If p.WaitForExit(15000) Then

            If File.Exists(SaveFile) Then
                GetJPGFromRaw = SaveFile
            Else
                MsgBox(String.Format(ClsGlobal.GetLang("ThumbNotFound", "Die Bild für {0} wurde nicht gefunden", "general"), F))
            End If
        Else
            p.Kill()
            MsgBox(String.Format(ClsGlobal.GetLang("CouldNotCreateRawThumbfor", "Bild für {0} konnte nicht generiert werden!", "general"), F))
            GetJPGFromRaw = ""
        End If

    End Function
    ''' <summary>
    ''' Makes a thumbnail straight from a file; any failure to load or scale returns the DELETE
    ''' resource image instead of throwing.
    ''' </summary>
    Public Shared Function GetThumb(ByVal size As Integer, ByVal F As String, ByVal blnTransParent As Boolean) As Image
        Try
            Using i As Image = Image.FromFile(F)
                Dim t As Image = GetThumb(size, i, blnTransParent)
                ' i is disposed when the Using ends, so if GetThumb handed back i itself because
                ' it was already the right size, a copy is returned instead.
                If t Is i Then t = New Bitmap(i)
                Return t

            End Using
        Catch ex As Exception
            Return My.Resources.DELETE
        End Try
    End Function
    ''' <summary>
    ''' Makes a square size by size thumbnail with img scaled to fit and centred, so 800x600 at 200
    ''' is drawn 200x150 at (0, 25). img itself is returned when it is Nothing or already size by
    ''' size.
    ''' </summary>
    Public Shared Function GetThumb(ByVal size As Integer, ByRef img As Image, Optional ByVal blnTransparent As Boolean = False) As Image
        ClsGlobal.gStatus = "clsGrafics.GetThumb Start"
        Dim b As Bitmap
        If img Is Nothing OrElse img.Size = New Drawing.Size(size, size) Then
            Return img
        End If

        ' Transparent thumbnails and indexed sources need a 32-bit ARGB target: indexed bitmaps
        ' cannot take a Graphics, and transparency needs an alpha channel.
        If blnTransparent OrElse System.Enum.GetName(img.PixelFormat.GetType, img.PixelFormat).ToLower.IndexOf("indexed") <> -1 Then
            b = New Bitmap(size, size, PixelFormat.Format32bppArgb)
        Else
            b = New Bitmap(size, size, img.PixelFormat)
        End If
        Dim g As Graphics = Graphics.FromImage(b)
        Try
            If blnTransparent Then
                ' Clearing to transparent lets the margins around a non-square picture show
                ' through.
                g.Clear(System.Drawing.Color.Transparent)
            End If
            Dim ratio As Double = CDbl(img.Width) / CDbl(img.Height)
            Dim width As Integer
            Dim height As Integer
            If ratio > 1 Then
                width = size
                height = CInt(size / ratio)
            Else
                width = CInt(size * ratio)
                height = size

            End If
            g.DrawImage(img, CInt((size - width) / 2), CInt((size - height) / 2), width, height)
        Finally
            g.Dispose()
        End Try
        Return b


    End Function
    Public Shared Function GetImageRawThumb(ByVal F As String, ByRef ptmpPath As String) As Image
        ' Uses the shared ThumbSize.
        Return GetImageRawThumb(F, ptmpPath, ThumbSize)
    End Function
    Public Shared Function GetImageRawThumb(ByVal F As String, ByRef ptmpPath As String, ByVal pThumbSize As Integer) As Image
        ClsGlobal.gStatus = "clsGrafics.GetImageRawThumb Start"
        ' The helper is disposed when the Using ends, while the thumbnail it produced is returned.
        Using o As clsGetImgThumbRaw = New clsGetImgThumbRaw()
            Return o.GetImageRawThumb(F, ptmpPath, pThumbSize)
        End Using
    End Function
    ''' <summary>
    ''' Produces a RAW thumbnail through the external program. It reuses a saved thumbnail when
    ''' SaveRawThumbs is set and the file is current, and retries once with a fresh temp path when
    ''' the program writes nothing.
    ''' </summary>
    Public Class clsGetImgThumbRaw
        Implements IDisposable

        Private Const ClassName As String = "clsGetImgThumbRaw"
        Private disposedValue As Boolean = False        ' To detect redundant calls

        ''' <summary>
        ''' ptmpPath receives the temp file the caller should delete after disposing the image, or
        ''' an empty string when the file is a kept thumbnail next to the RAW file. Image.FromFile
        ''' keeps that file locked until the returned image is disposed.
        ''' </summary>
        Public Function GetImageRawThumb(ByVal F As String, ByRef ptmpPath As String, ByVal pThumbSize As Integer) As Image

            ClsGlobal.gStatus = "clsGetImgThumbRaw.GetImageRawThumb Start"
            Dim cmd As String

            Dim blnHasThumb As Boolean
            Dim tmpPath As String = Nothing
            Dim thumb As Image = Nothing


            Dim blnTriedNewSID As Boolean = False
            ' The loop runs at most twice; a second pass happens only when the first run produced
            ' no file and a new temp path is tried.
            Do
                If Not System.IO.File.Exists(RawProgram) Then Return My.Resources.DELETE
                If Not ThumbsFast Then
                    cmd = RawCommand
                Else
                    cmd = RawFastCommand
                End If

                ' The path is chosen only on the first pass; a retry keeps the new path set at the
                ' end of the loop.
                If String.IsNullOrEmpty(tmpPath) Then
                    If SaveRawThumbs = False Then
                        tmpPath = ClsGlobal.getTmpFile(F, ".jpg", "", False)
                    Else
                        'GET JPGNAme
                        tmpPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(F), System.IO.Path.GetFileNameWithoutExtension(F) & "_Thumb" & pThumbSize & ".jpg")
                        ' A read-only RAW folder cannot hold the kept thumbnail, so a temp file is
                        ' used instead.
                        Dim d As New System.IO.DirectoryInfo(System.IO.Path.GetDirectoryName(tmpPath))
                        If (d.Attributes And System.IO.FileAttributes.ReadOnly) = System.IO.FileAttributes.ReadOnly Then


                            tmpPath = ClsGlobal.getTmpFile(F, ".jpg", "", False)

                        End If
                    End If
                End If

                If SaveRawThumbs = True Then
                    If IO.File.Exists(tmpPath) AndAlso My.Computer.FileSystem.GetFileInfo(tmpPath).Length > 0 Then
                        ' A kept thumbnail is reused only when it is non-empty and was written no
                        ' earlier than the RAW file's last change.
                        If My.Computer.FileSystem.GetFileInfo(tmpPath).LastWriteTime >= My.Computer.FileSystem.GetFileInfo(F).LastWriteTime Then 'The Thumbnail is newer than the raw file
                            Try
                                thumb = Image.FromFile(tmpPath)
                                ptmpPath = ""
                                blnHasThumb = True
                            Catch
                                blnHasThumb = False
                                thumb = Nothing
                            End Try
                        End If
                    End If
                End If

                If blnHasThumb Then Exit Do

                ' Stale output is removed, so the existence check after the run reflects this run
                ' only.
                If IO.File.Exists(tmpPath) Then
                    My.Computer.FileSystem.DeleteFile(tmpPath)
                End If
                cmd = cmd.Replace("$Size", CStr(pThumbSize))
                cmd = cmd.Replace("$RAWFiles", """" & F & """")
                cmd = cmd.Replace("$Thumb", """" & tmpPath & """")

                ClsGlobal.gStatus = "clsGetImgThumbRaw.GetImageRawThumb Start " & RawProgram & " cmd: " & cmd
                Using p As New Process
                Dim pinfo As ProcessStartInfo = p.StartInfo

                pinfo.FileName = RawProgram
                pinfo.Arguments = cmd
                pinfo.CreateNoWindow = True
                pinfo.UseShellExecute = False
                pinfo.WindowStyle = ProcessWindowStyle.Hidden
                pinfo.RedirectStandardError = True
                pinfo.RedirectStandardOutput = True
                ' Clearing the local only drops this reference; the settings stay on p.StartInfo.
                pinfo = Nothing
                p.Start()

                Dim se As System.IO.StreamReader = p.StandardError
                Dim so As System.IO.StreamReader = p.StandardOutput
                ' Both pipes are drained on other threads while waiting. If neither were read, a
                ' program writing a lot of output could block once a pipe buffer filled and would
                ' then hit the timeout.
                Dim readErr As Func(Of String) = AddressOf se.ReadToEnd
                Dim readOut As Func(Of String) = AddressOf so.ReadToEnd
                Dim arErr As IAsyncResult = readErr.BeginInvoke(Nothing, Nothing)
                Dim arOut As IAsyncResult = readOut.BeginInvoke(Nothing, Nothing)
                Dim Errors As String = ""
                Dim Out As String = ""
                If p.WaitForExit(15000) Then

                    ' EndInvoke waits for the rest of each stream, which ends once the process has
                    ' exited.
                    Errors += readErr.EndInvoke(arErr)
                    Out += readOut.EndInvoke(arOut)
                    ClsGlobal.gStatus = "clsGetImgThumbRaw.GetImageRawThumb" & RawProgram _
                    & " completed: " & vbCrLf & Errors & vbCrLf & Out
                    Dim time As Long = Now.Ticks
                    If IO.File.Exists(tmpPath) Then
                        thumb = Image.FromFile(tmpPath)
                        ' Temp files are handed to the caller through ptmpPath for deletion; kept
                        ' thumbnails are not.
                        If Not SaveRawThumbs Then
                            ptmpPath = tmpPath
                        Else
                            ptmpPath = ""
                        End If
                        Exit Do
                    Else
                        ' On the first miss, a new temp path is taken from getTmpFile with True
                        ' and the loop runs the program once more.
                        If Not blnTriedNewSID Then
                            blnTriedNewSID = True
                            tmpPath = ClsGlobal.getTmpFile(F, ".jpg", "", True)
                        Else
                            If ClsGlobal.gDebug Then
                                Dim d As New System.IO.DirectoryInfo(System.IO.Path.GetDirectoryName(tmpPath))
                                If (d.Attributes And System.IO.FileAttributes.ReadOnly) = System.IO.FileAttributes.ReadOnly Then
                                    MsgBox("Directory of tmppath " & tmpPath & " is READ ONLY!")
                                End If

                                MsgBox("Thumbnail not found RawProgram " & RawProgram & " cmd: " & cmd & vbCrLf & _
                                                      "Error: " & Errors & vbCrLf & _
                                                      "Out: " & Out)
                            End If
                            ClsGlobal.gLog.WriteEntry("clsGetImgThumbRaw.GetImageRawThumb Thumb not found: " & tmpPath & " RAWProgram: " & RawProgram & " cmd: " & cmd & vbCrLf & _
                                Errors & vbCrLf & Out)

                            MsgBox(String.Format(ClsGlobal.GetLang("ThumbNotFound", "Die Miniaturansicht für {0} wurde nicht gefunden", "general"), F))
                            ' On the second miss, after logging and a message, the DELETE resource
                            ' image stands in for the thumbnail.
                            thumb = My.Resources.DELETE
                            Exit Do
                        End If
                    End If


                Else
                    ' On timeout the process is killed and Nothing is returned, not the DELETE
                    ' image.
                    thumb = Nothing
                    p.Kill()
                    ClsGlobal.gStatus = "clsGetImgThumbRaw.GetImageRawThumb" & RawProgram & " timeout: " & vbCrLf & Errors & vbCrLf & Out
                    ClsGlobal.gLog.WriteEntry(RawProgram & " timeout: " & Errors & vbCrLf & Out)

                    MsgBox(String.Format(ClsGlobal.GetLang("CouldNotCreateRawThumbfor", "Miniaturansicht für {0} konnte nicht generiert werden!", "general"), F))
                    Exit Do
                End If
                End Using
            Loop
            ClsGlobal.gStatus = "clsGetImgThumbRaw.GetImageRawThumb Finished"
            Return thumb


        End Function
        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Holds no resources; disposing only records that it happened.
            If Not Me.disposedValue Then
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
    ''' <summary>
    ''' Works like GetThumb, but small pictures are not enlarged beyond fakt times their size: a
    ''' 16x16 image with fakt 2 into 48 is drawn 32x32 at (8, 8). Larger pictures are fitted as in
    ''' GetThumb, and img must not be Nothing.
    ''' </summary>
    Public Shared Function GetIcon(ByVal size As Integer, ByRef img As Image, Optional ByVal fakt As Integer = 1) As Image
        ClsGlobal.gStatus = "clsGrafics.GetThumb Start"

        If img.Size = New Drawing.Size(size, size) Then
            Return img
        End If
        Dim b As Bitmap
        If System.Enum.GetName(img.PixelFormat.GetType, img.PixelFormat).ToLower.IndexOf("indexed") <> -1 Then
            b = New Bitmap(size, size, PixelFormat.Format32bppArgb)
        Else
            b = New Bitmap(size, size, img.PixelFormat)
        End If
        Dim g As Graphics = Graphics.FromImage(b)

        Dim ratio As Double = CDbl(img.Width) / CDbl(img.Height)
        Dim width As Integer
        Dim height As Integer
        If img.Width * fakt > size OrElse img.Height * fakt > size Then
            If ratio > 1 Then
                width = size
                height = CInt(size / ratio)
            Else
                width = CInt(size * ratio)
                height = size

            End If
        Else
            width = img.Width * fakt
            height = img.Height * fakt
        End If
        g.DrawImage(img, CInt((size - width) / 2), CInt((size - height) / 2), width, height)
        g.Dispose()

        Return b

    End Function

    Public Shared Function GetThumbFastFromImg(ByVal Size As Integer, ByRef img As Image, Optional ByVal blnTransparent As Boolean = False) As Image
        ClsGlobal.gStatus = "clsGrafics.GetThumbFastFromImg Start"
        Dim b As Bitmap
        Dim Thumb As Image
        Dim pf As PixelFormat
        Try
            ' When img is already the requested size, a copy is returned; because img is ByRef,
            ' the caller's variable is switched to that copy as well.
            If img IsNot Nothing AndAlso img.Size = New Drawing.Size(Size, Size) Then
                If img IsNot Nothing Then
                    img = New Bitmap(img)
                End If
                Return img
            ElseIf img Is Nothing OrElse img.Width = 0 OrElse img.Height = 0 Then
                Return Nothing
            End If
        Catch ex As Exception
            ' An exception during these checks is reported, and the method carries on with img as
            ' it is.
            ClsGlobal.gStatus = "clsGrafics.GetThumbFastFromImg Invalid Picture!"
            clsErrorHandling.HandleError(ex, "clsGrafics.GetThumbFastFromImg")

        End Try

        If blnTransparent OrElse _
                System.Enum.GetName(img.PixelFormat.GetType, img.PixelFormat).ToLower.IndexOf("indexed") <> -1 Then
            pf = PixelFormat.Format32bppArgb
        Else
            pf = img.PixelFormat
        End If
        ClsGlobal.gStatus = "clsGrafics.GetThumbFastFromImg Resizing Image"
        b = New Bitmap(Size, Size, pf)

        Try


            Using g As Graphics = Graphics.FromImage(b)
                If blnTransparent Then g.Clear(System.Drawing.Color.Transparent)

                Dim ratio As Double = CDbl(img.Width) / CDbl(img.Height)
                Dim width As Integer
                Dim height As Integer
                If ratio > 1 Then
                    width = Size
                    height = CInt(Size / ratio)
                Else
                    width = CInt(Size * ratio)
                    height = Size

                End If
                ' Very thin pictures are kept at least 10 pixels in each direction, so extreme
                ' aspects are stretched rather than vanishing.
                If height < 10 Then height = 10
                If width < 10 Then width = 10
                Try
                    ' GetThumbnailImage is tried first; if it throws, the full GetThumb path is
                    ' used instead and b is dropped.
                    Thumb = img.GetThumbnailImage(width, height, Nothing, IntPtr.Zero)
                    g.DrawImage(Thumb, CInt((Size - width) / 2), CInt((Size - height) / 2), width, height)
                    Thumb.Dispose()
                    Return b
                Catch ex As Exception
                    Thumb = Nothing
                End Try
                If Thumb Is Nothing Then
                    Return clsGrafics.GetThumb(Size, img, False)

                End If
            End Using
        Catch ex As OutOfMemoryException
            ' Out of memory returns b as drawn so far, which may be blank.
            Return b
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "clsGrafics.GetThumbFastFromImg")
            Return b
        End Try
    End Function
    ''' <summary>
    ''' Loads path without locking it against others, records its pixel size and byte length on
    ''' LVItem, and returns a thumbnail from GetThumbFastFromImg. Extensions not in the list give
    ''' Nothing, and load failures give the DELETE resource image.
    ''' </summary>
    Public Shared Function GetThumbnailFast(ByVal Size As Integer, ByVal path As String, Optional ByRef LVItem As ListViewItem = Nothing, Optional ByVal blnTransparent As Boolean = False) As Image
        ClsGlobal.gStatus = "clsGrafics.GetThumbnailFast Start"
        If String.IsNullOrEmpty(path) Then
            Throw New ApplicationException("Path is empty or nothing!")
        End If

        Try
            Dim strExt As String = IO.Path.GetExtension(path).ToLower

            ' RAW is not in this list, and a file with no extension is not filtered out but tried
            ' anyway.
            If Not String.IsNullOrEmpty(strExt) AndAlso ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(strExt & ".") = -1 Then
                Return Nothing
            End If
            Dim result As Image
            ' FileShare.ReadWrite lets files that other writers hold open still be read.
            Using s As Stream = New FileStream(path.Trim, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                ' validateImageData False skips the up-front image check. The thumbnail is built
                ' while the stream is still open, since the image reads from it.
                Using img As Image = Image.FromStream(s, UseEmbeddedColorProfile, False)
                    ' SetLVItemProps returns at once when LVItem is Nothing.
                    clsGrafics.SetLVItemProps(LVItem, Nothing, img.Size, s.Length)
                    ' Every non-Nothing result of GetThumbFastFromImg is a new bitmap, so it
                    ' outlives the image and the stream disposed below.
                    result = GetThumbFastFromImg(Size, img, blnTransparent)
                End Using
                s.Close()
            End Using
            Return result

        Catch ex As Exception
            Dim img As Image = My.Resources.DELETE
            Try
                ClsGlobal.gLog.WriteException(ex, TraceEventType.Information, "GethumNailFastError Loading file " & path)
            Catch

            End Try
            Return img
        End Try
    End Function
    ''' <summary>
    ''' Returns True when ID equals the shared SearchedPropID, which must be set first. Otherwise
    ''' the function ends without a Return and yields False.
    ''' </summary>
    Public Shared Function FindPropIndex(ByVal ID As Integer) As Boolean
        If ID = SearchedPropID Then
            Return True
        End If
    End Function
    ''' <summary>
    ''' Saves pic to FileName as JPEG with the given EncoderValue transformation, such as
    ''' TransformRotate90. When an orientation property item is passed, it is first reset to 1 on
    ''' the image.
    ''' </summary>
    Public Shared Sub RotateJPG(ByRef pic As Image, ByVal FileName As String, ByVal Value As EncoderValue, Optional ByVal BakUpFileName As String = "", Optional ByRef p As PropertyItem = Nothing)


        Dim myTransformation As Encoder
        Dim myjpegEncoder As ImageCodecInfo

        myTransformation = Encoder.Transformation


        Dim myEncoderParameter As EncoderParameter

        Dim myEncoderParameters As New EncoderParameters(1)


        myjpegEncoder = GetEncoderInfo("image/jpeg")
        myEncoderParameter = New EncoderParameter(myTransformation, Value)
        myEncoderParameters.Param(0) = myEncoderParameter
        If p IsNot Nothing Then
            Try
                ' Orientation 1 in EXIF means the stored pixels are upright. The value is a 16-bit
                ' integer, hence the two bytes from a Short; failures in setting it are ignored
                ' and the save goes ahead.
                p.Value = BitConverter.GetBytes(CType(1, Short))
                SetImgPropertyItem(pic, p)
            Catch

            End Try
        End If

        pic.Save(FileName, myjpegEncoder, myEncoderParameters)


    End Sub
    ''' <summary>
    ''' Same as RotateJPG, except that the encoder comes from FileName's extension, and a failure in
    ''' setting the orientation item reaches the caller unless it is a NotImplementedException.
    ''' </summary>
    Public Shared Sub RotateImg(ByRef pic As Image, ByVal FileName As String, ByVal Value As EncoderValue, Optional ByVal BakUpFileName As String = "", Optional ByRef RotationProp As PropertyItem = Nothing)
        ClsGlobal.gStatus = "clsGrafics.RotateImg Start"
        Dim myTransformation As Encoder
        Dim myjpegEncoder As ImageCodecInfo

        myTransformation = Encoder.Transformation


        Dim myEncoderParameter As EncoderParameter

        Dim myEncoderParameters As New EncoderParameters(1)

        myjpegEncoder = GetEncoderByExt(System.IO.Path.GetExtension(FileName))
        myEncoderParameter = New EncoderParameter(myTransformation, Value)
        myEncoderParameters.Param(0) = myEncoderParameter
        If RotationProp IsNot Nothing Then
            RotationProp.Value = BitConverter.GetBytes(CType(1, Short))
            SetImgPropertyItem(pic, RotationProp)
        End If
        ' The status text calls myjpegEncoder.ToString, so FileName's extension must match an
        ' installed encoder or this line throws.
        ClsGlobal.gStatus = "clsGrafics.RotateImg Save file " & FileName & " CodecInfo " & myjpegEncoder.ToString & " Parms " & myEncoderParameter.ToString
        pic.Save(FileName, myjpegEncoder, myEncoderParameters)


    End Sub

    ''' <summary>
    ''' Encodes img as JPEG into a byte array, one call at a time through a static semaphore. Any
    ''' encoding failure yields an empty array, never Nothing.
    ''' </summary>
    Public Shared Function ImageToByte(ByVal img As Image) As Byte()
        Static s As New Semaphore(1, ClsGlobal.gmaxThreadCount + 2)
        Try
            s.WaitOne()

            Dim byteArray As Byte() = New Byte(-1) {}
            Try
                Using stream As New MemoryStream()
                    img.Save(stream, System.Drawing.Imaging.ImageFormat.Jpeg)
                    byteArray = stream.ToArray()
                    stream.Close()
                End Using
            Catch
            Finally
                ImageToByte = byteArray
            End Try
        Finally
            s.Release()
        End Try
    End Function
    Public Shared Function ImageFROMByte(ByVal byteArray As Byte()) As Drawing.Image
        ' The stream stays open, because the image reads from it while it is used.
        Dim ms As New MemoryStream(byteArray.Length)
        ' The stream's capacity equals the data length, and the position is rewound because
        ' FromStream reads from the current position.
        ms.Write(byteArray, 0, byteArray.Length)
        ms.Position = 0
        Return Drawing.Image.FromStream(ms, UseEmbeddedColorProfile)
    End Function


    ''' <summary>
    ''' Draws up to Number randomly chosen thumbnails from folder F onto BackImage scaled to Size
    ''' and returns it. A BackImage already Size x Size is itself drawn on. Returns Nothing when
    ''' the folder holds no picture files.
    ''' </summary>
    Public Shared Function GetPictureFolderImage(ByVal Size As Integer, ByVal F As String, ByVal BackImage As Image, ByVal Number As Integer, ByVal Border As Integer) As Image
        ClsGlobal.gStatus = "clsGrafics.GetPictureFolderImage Start"

        ' No trailing dot here; GetPictureFiles adds it.
        Dim PicExt As String = ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm" & If(ShowRaw, RawExtension, "")
        Dim Count As Integer

        Dim files() As String
        Dim emptyImage As Image

        Dim x As Integer

        Dim PicWidth As Integer
        Dim colRows As Integer


        Dim PicBackPic(Number - 1) As Image


        ' emptyImage is the canvas the tiles are drawn on and the value returned.
        emptyImage = clsGrafics.GetThumb(Size, BackImage, False)

        files = Directory.GetFiles(F)

        Dim newFiles As Collections.Specialized.StringCollection = clsGrafics.GetPictureFiles(files, PicExt)

        If newFiles.Count <= 0 Then Return Nothing
        If newFiles.Count < Number Then
            Number = newFiles.Count
        End If
        ' Ceiling of the square root through + 0.99: 5 pictures give 3, and Number is then raised
        ' to 9 slots, so the grid is 3 by 3 with 4 empty cells.
        colRows = CInt(Int(Math.Sqrt(Number) + 0.99))

        Number = CInt(colRows ^ 2)
        ReDim PicBackPic(Number - 1)

        ' iFound holds 1-based picks, so the array's zero default never matches a real pick.
        Dim iFound(Number) As Integer
        ' Tile edge is the cell width less a border share; Size 96, 3 columns and Border 2 give 32
        ' - (12 \ 9) = 31.
        PicWidth = (Size \ colRows) - (2 * colRows * Border \ Number)
        ClsGlobal.gStatus = "clsGrafics.GetPictureFolderImage Found PicFiles: " & newFiles.Count
        Dim RNGRuns As Integer
        Dim FoundImage As String
        While Count < Number AndAlso Count < newFiles.Count
            ' At most ten draws per file are allowed; after that, fewer tiles than slots may be
            ' filled.
            RNGRuns += 1 'avoid infinite loops
            If RNGRuns > newFiles.Count * 10 Then
                Exit While
            End If
            ' Random 1-based index into newFiles.
            Dim iRND As Integer = CInt(Int(Rnd(1) * newFiles.Count)) + 1
            ClsGlobal.gStatus = "clsGrafics.GetPictureFolderImage RANDOMIZING iRND = " & iRND
            FoundImage = newFiles(iRND - 1)
            If Array.IndexOf(iFound, iRND) = -1 Then
                ClsGlobal.gStatus = "clsGrafics.GetPictureFolderImage Found Picture " & FoundImage
                iFound(Count) = iRND

                ' A file whose lowercased extension equals RawExtension goes through the RAW
                ' converter at tile size.
                If IO.Path.GetExtension(FoundImage).ToLower = clsGrafics.RawExtension Then
                    Dim tmpThumbPath As String = ""
                    PicBackPic(Count) = clsGrafics.GetImageRawThumb(FoundImage, tmpThumbPath, PicWidth)
                    Count += 1
                ElseIf ThumbsFast Then
                    PicBackPic(Count) = clsGrafics.GetThumbnailFast(PicWidth, FoundImage, , True)
                    Count += 1
                Else
                    PicBackPic(Count) = clsGrafics.GetThumb(PicWidth, FoundImage, True)
                    Count += 1
                End If
            Else
                ClsGlobal.gStatus = "clsGrafics.GetPictureFolderImage File is already Selected " & FoundImage
            End If


        End While
        Dim col As Integer = (colRows - 1)
        Dim row As Integer = (colRows - 1)
        ClsGlobal.gStatus = "clsGrafics.GetPictureFolderImage Draw Images"
        Using g As Graphics = Graphics.FromImage(emptyImage)
            For x = 0 To col
                For y As Integer = 0 To row
                    ' Slots are laid out column by column as z = x * colRows + y, so slot 1 in a 3
                    ' by 3 grid sits at column 0, row 1.
                    Dim z As Integer = x * colRows + y
                    If Not PicBackPic(z) Is Nothing AndAlso z < Number Then
                        ' Each tile is disposed right after drawing, so only the composed image
                        ' remains.
                        g.DrawImage(PicBackPic(z), x * PicWidth + Border, y * PicWidth + Border, PicWidth, PicWidth)
                        PicBackPic(z).Dispose()
                        PicBackPic(z) = Nothing
                    End If
                Next

            Next x
        End Using
        Return emptyImage

    End Function
    ''' <summary>
    ''' Keeps files whose lowercased extension appears in PicExt, which is dot-terminated for the
    ''' search, and which ClsGlobal.RegExThumb does not match; Nothing in gives Nothing out. The
    ''' extension is lowercased but PicExt is not, so PicExt entries must be lower case.
    ''' </summary>
    Public Shared Function GetPictureFiles(ByVal files() As String, ByVal PicExt As String) As Collections.Specialized.StringCollection
        If files Is Nothing Then Return Nothing
        Dim newFiles As New Collections.Specialized.StringCollection
        PicExt = PicExt & "."
        Dim Ext As String
        For Each FoundImage As String In files
            Ext = IO.Path.GetExtension(FoundImage).ToLower
            If Not String.IsNullOrEmpty(Ext) AndAlso PicExt.IndexOf(Ext & ".") <> -1 AndAlso Not ClsGlobal.RegExThumb.Match(FoundImage).Success Then
                newFiles.Add(FoundImage)
            End If
        Next
        Return newFiles
    End Function
End Class
