' Shared image helpers for a photo browser: lookup-table colour edits, histograms and automatic
' levels, square thumbnails from ordinary and RAW files, folder collage images, encoded saving and
' list-view item details. Pixel edits lock the bitmap as 24-bit BGR, build a 256-entry table per
' channel and rewrite every byte in place. When more than one processor is present, they hand the
' whole job to a thread helper instead. AutoHist reads GetHistogram, derives a HistCorr and passes
' it to EditHist. The public shared fields are settings read by these methods, and several methods
' admit one caller at a time through semaphores created with an initial count of one.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Collections.Specialized
Imports System.Threading
Imports System.IO
Imports System.Windows.Forms
Public Class clsGrafics
#Region "Declarations"
    Public Const ClassName As String = "clsGrafics"
    ''' <summary>
    ''' Caches the folder thumbnail built by bgImage at the last ThumbSize seen. Callers only ever
    ''' receive copies of it, never this instance.
    ''' </summary>
    Private Shared _bgImage As Image   'Tmp holds the image
    ''' <summary>
    ''' The tokens $Size, $RAWFiles and $Thumb in this template are replaced by the thumb size, the
    ''' quoted RAW path and the quoted output path before the converter starts.
    ''' </summary>
    Public Shared RawCommand As String      'holds the commandline for raw files
    Public Shared RawProgram As String      'holds the Raw-Programm for raw files
    Public Shared RawExtension As String    'holds the Extensions for raw files
    Public Shared ShowRaw As Boolean        'Show Raw Files
    ''' <summary>
    ''' Used in place of RawCommand when ThumbsFast is set, with the same three tokens.
    ''' </summary>
    Public Shared RawFastCommand As String  'holds the commandline for fast raw files
    Public Shared SaveRawThumbs As Boolean 'Save The Thumb from the raw file next to it
    ''' <summary>
    ''' ThumbsFast also makes the folder collage use GetThumbnailFast instead of GetThumb for
    ''' non-RAW files.
    ''' </summary>
    Public Shared ThumbsFast As Boolean     'Generate Thumbs from pictures fast ( uses the integrated thumbnail from the jpg/tif)
    ''' <summary>
    ''' Default JPEG quality for SaveImg. A value of 0 or more is sent as the Quality parameter
    ''' whenever the caller passes -1. A value of -1 or lower leaves the encoder at its own default.
    ''' </summary>
    Public Shared jpgCompression As Integer
    ''' <summary>
    ''' Only FindPropIndex reads this value.
    ''' </summary>
    Public Shared SearchedPropID As Integer 'The PropertyID of the Rotation 
    Public Shared UseEmbeddedColorProfile As Boolean 'If the Image has a color profile embedded use it.
    ''' <summary>
    ''' bgImage compares this with the size it last built to decide when to rebuild the cached
    ''' folder image. It is also the default size for GetImageRawThumb.
    ''' </summary>
    Public Shared ThumbSize As Integer 'Variable containing the thumbsize
    ''' <summary>
    ''' AutoHist falls back to this value when it is called with a threshold of 0.
    ''' </summary>
    Public Shared AutoCorrectThreshhold As Double 'Variable containing the threshhold for the autocorrect colors function
    ''' <summary>
    ''' Created with one free slot, so WaitOne admits one thread at a time to _IsDrawing. The larger
    ''' maximum only bounds how far Release may raise the count.
    ''' </summary>
    Private Shared sIsDrawing As New System.Threading.Semaphore(1, ClsGlobal.gmaxThreadCount + 2)
    ''' <summary>
    ''' A counter, not a flag: INCIsDrawing and DECIsDrawing step it, and IsDrawing reads or
    ''' overwrites it, each under sIsDrawing.
    ''' </summary>
    Private Shared _IsDrawing As Integer
    ''' <summary>
    ''' This field and the next are created on first use by the properties below and then reused for
    ''' every later call.
    ''' </summary>
    Private Shared _clsThreadEditPicture As clsThreadEditPicture
    Private Shared _clsThreadRemoveRedEyes As clsThreadRedEyes
#End Region

    ''' <summary>
    ''' Signature used to re-invoke SetLVItemProps on the list view's thread. It carries only the
    ''' first six parameters of that method.
    ''' </summary>
    Public Delegate Sub SetLVItemPropsCallBack(ByRef LVitem As ListViewItem, ByRef pImg As Image, ByRef Size As Size, ByVal length As Long, ByVal FileName As String, ByVal Number As Integer)

    ''' <summary>
    ''' Returns the single helper that RemoveRed hands its work to when more than one processor is
    ''' present, creating it on first access.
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
    ''' Returns the single helper used by BrightNess, Contrast and Gamma on multi-processor
    ''' machines, creating it on first access.
    ''' </summary>
    Public Shared ReadOnly Property clsThreadEditPicture() As clsThreadEditPicture
        Get
            If _clsThreadEditPicture Is Nothing Then
                _clsThreadEditPicture = New clsThreadEditPicture()
            End If
            Return _clsThreadEditPicture
        End Get
    End Property

#Region "Properties"
    ''' <summary>
    ''' Background image for the folders
    ''' </summary>
    Public Shared ReadOnly Property bgImage() As Image
        Get
            ' The static semaphore lets one thread at a time check and rebuild the cache.
            ' iThumbSize starts at 0, so the first call with a nonzero ThumbSize builds the folder
            ' thumbnail. Later calls rebuild it only when ThumbSize has changed, for example from
            ' 96 to 128.
            Static sThreadCountSem As New System.Threading.Semaphore(1, ClsGlobal.gmaxThreadCount + 2)
            Static iThumbSize As Integer
            Try
                sThreadCountSem.WaitOne()
                If iThumbSize <> ThumbSize Then
                    _bgImage = GetThumb(ThumbSize, My.Resources.folder, True)
                    iThumbSize = ThumbSize
                End If
                ' A new Bitmap is returned on every call, so callers may draw on or dispose their
                ' image without touching the cached _bgImage.
                Dim outimg As Image = New Bitmap(_bgImage)
                Return outimg
            Finally
                sThreadCountSem.Release()
            End Try
        End Get
    End Property

#End Region


#Region "Methods"
#Region "Picture Manipulation"

    ''' <summary>
    ''' Lowers red inside a circle. Any pixel whose red value divided by the mean of green and blue
    ''' exceeds ThreshHold gets its red replaced by that mean. Example: B=60, G=80, R=200 gives
    ''' 200/70, about 2.86, which exceeds 1.5, so red becomes 70. With more than one processor the
    ''' whole job goes to clsThreadRemoveRedEyes.Start and none of the code below runs. Changes are
    ''' written into b itself.
    ''' </summary>
    Public Shared Sub RemoveRed(ByVal b As Bitmap, ByVal center As Point, ByVal radius As Integer, Optional ByVal ThreshHold As Double = 1.5)

        ' GDI+ still lies to us - the return format is BGR, NOT RGB.
        Dim HueArray(255, 255) As Byte
        Dim I, J As Integer

        If System.Environment.ProcessorCount > 1 Then
            Dim dStart As Double = Microsoft.VisualBasic.DateAndTime.Timer
            clsThreadRemoveRedEyes.Start(System.Environment.ProcessorCount, b, center, radius, ThreshHold)
            System.Diagnostics.Debug.Print("Time ForEdit Gamma Multi " & CStr(Microsoft.VisualBasic.DateAndTime.Timer - dStart))
        Else
            ' HueArray(x, y) holds the integer mean (x + y) \ 2, so the inner loop looks up the
            ' replacement red instead of computing it; for example HueArray(60, 80) = 70.
            For I = 0 To 255
                For J = 0 To 255
                    HueArray(I, J) = CByte((I + J) \ 2)
                Next
            Next
            ' Locking as Format24bppRgb gives three bytes per pixel in blue, green, red order,
            ' whatever b's own pixel format. Writes reach b when UnlockBits runs.
            Dim bD As System.Drawing.Imaging.BitmapData = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            ' Rows are padded to a stride that is a multiple of four bytes. A 10-pixel row uses 30
            ' bytes in a 32-byte stride, so 2 padding bytes are skipped after each row.
            Dim Padding As Integer = bD.Stride - (b.Width * 3)
            Dim B1 As Byte
            Dim G1 As Byte
            Dim R1 As Byte
            Dim Hue As Double

            Dim B1Idx As Integer
            ' Get the address of the first line.
            Dim ptr As IntPtr = bD.Scan0
            B1Idx = 0
            For J = 0 To b.Height - 1
                For I = 0 To b.Width - 1
                    ' Circle test by column. The pixel must lie within radius columns of the
                    ' centre, then within the half-chord height of the centre row. With radius 10
                    ' and a column 6 away, Sqrt(100 - 36) = 8, so rows center.Y - 8 to center.Y +
                    ' 8 qualify. Pixels outside the circle still advance B1Idx.
                    If I >= center.X - radius AndAlso I <= center.X + radius Then
                        Dim intHeight As Integer = CType(Math.Sqrt((radius ^ 2) - (I - center.X) ^ 2), Integer)
                        Dim miny As Integer = center.Y - intHeight
                        Dim maxy As Integer = center.Y + intHeight
                        If J >= miny AndAlso J <= maxy Then
                            B1 = Runtime.InteropServices.Marshal.ReadByte(ptr, B1Idx)
                            G1 = Runtime.InteropServices.Marshal.ReadByte(ptr, B1Idx + 1)
                            R1 = Runtime.InteropServices.Marshal.ReadByte(ptr, B1Idx + 2)

                            ' When green and blue are both 0, any red above 0 gives positive
                            ' infinity, which passes the test and sets red to HueArray(0, 0) = 0.
                            ' Pure black gives NaN, which fails the comparison and is left
                            ' unchanged.
                            Hue = CType(R1 / ((CType(G1, Double) + CType(B1, Double)) / 2), Double)
                            If Hue > ThreshHold Then
                                Runtime.InteropServices.Marshal.WriteByte(ptr, B1Idx + 2, HueArray(B1, G1))
                            End If
                        End If
                    End If
                    B1Idx += 3
                Next
                B1Idx += Padding
            Next
            b.UnlockBits(bD)
        End If

    End Sub
    ''' <summary>
    ''' Counter updates go through sIsDrawing so concurrent calls from worker threads cannot lose an
    ''' increment. The counter returns to its starting value only when every increment is matched by
    ''' a decrement.
    ''' </summary>
    Public Shared Sub INCIsDrawing()
        Try
            sIsDrawing.WaitOne()
            _IsDrawing += 1
        Finally
            sIsDrawing.Release()

        End Try
    End Sub
    Public Shared Sub DECIsDrawing()
        Try
            sIsDrawing.WaitOne()
            _IsDrawing -= 1
        Finally
            sIsDrawing.Release()

        End Try
    End Sub
    ''' <summary>
    ''' Setting replaces the count outright, discarding whatever other callers have added. Reading
    ''' also waits on sIsDrawing.
    ''' </summary>
    Public Shared Property IsDrawing() As Integer
        Set(ByVal value As Integer)
            Try
                sIsDrawing.WaitOne()
                _IsDrawing = value

            Finally
                sIsDrawing.Release()
            End Try
        End Set
        Get
            Try
                sIsDrawing.WaitOne()
                Return _IsDrawing
            Finally
                sIsDrawing.Release()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Lays out the non-Nothing images as a grid on Canvas, filling each column from top to bottom
    ''' before moving right. Without blnFitToPage, each image keeps its aspect ratio and sits at the
    ''' top-left of its cell. With it, each image is cropped around its centre to the cell's aspect
    ''' ratio and stretched over the whole cell. Draw errors offer Abort, Retry or Ignore; any other
    ''' failure in a cell is reported through clsErrorHandling and the next cell is tried.
    ''' </summary>
    Public Shared Sub DrawImagesToCanvas(ByRef images() As Image, ByRef Canvas As Image, Optional ByVal blnFitToPage As Boolean = False)
        ' Both are Static, yet each is reassigned before it is read on every path below.
        Static iAspectRation As Double
        Static ratio_image As Double

        Using g As Graphics = Graphics.FromImage(Canvas)
        Dim h, w As Integer  'Height of Thumb,Width of Thumb
        Dim Columns, Rows As Integer
        Dim actImg As Integer
        Dim mImages() As Image = Nothing

        ' Compacts the array, skipping Nothing entries, so gaps do not take up grid cells. ReDim
        ' Preserve grows mImages by one slot per image kept.
        For I As Integer = 0 To images.Length - 1
            If images(I) Is Nothing Then Continue For
            If mImages Is Nothing Then
                ReDim mImages(0)
            Else
                ReDim Preserve mImages(mImages.Length)
            End If
            mImages(mImages.Length - 1) = images(I)

        Next

        ' Every entry was Nothing, so nothing is drawn.
        If mImages Is Nothing Then Exit Sub
        Dim icnt As Integer
        ' The count is rounded up to an even number before the grid is chosen; for example 3
        ' images are laid out as 4 cells and 5 as 6.
        icnt = mImages.Length + mImages.Length Mod 2
        If icnt = 0 Then Exit Sub
        Dim blnSquare As Boolean
        GetColumnsRows(icnt, Columns, Rows, blnSquare)

        ' The first image's shape sets the grid orientation. A landscape image leads to at least
        ' as many rows as columns; a portrait or square one leads to at least as many columns as
        ' rows. For 6 images GetColumnsRows gives 2 columns by 3 rows, and a portrait first image
        ' swaps this to 3 columns by 2 rows.
        iAspectRation = mImages(0).Width / mImages(0).Height

        If iAspectRation > 1 Then
            If Columns > Rows Then
                Dim hlp As Integer = Rows
                Rows = Columns
                Columns = hlp
            End If
        Else
            If Columns < Rows Then
                Dim hlp As Integer = Rows
                Rows = Columns
                Columns = hlp
            End If
        End If


        actImg = -1

        ' The outer loop runs over columns and the inner over rows, so actImg walks down each
        ' column in turn. Cells past the last image stay empty.
        For J As Integer = 0 To Columns - 1
            For I As Integer = 0 To Rows - 1
                Try
                    actImg += 1
                    Dim img As Image
                    If actImg < mImages.Length Then
                        img = mImages(actImg)
                    Else
                        img = Nothing
                    End If
                    If img IsNot Nothing Then
                        iAspectRation = img.Width / img.Height
                    End If
                    Dim ldest As Rectangle
                    If img IsNot Nothing Then
                        If (icnt > 1) Then
                            ' Cell size is the canvas size divided by the grid. Example: an 800 x
                            ' 1200 canvas with 2 columns and 3 rows gives 400 x 400 cells. A 3000
                            ' x 2000 image is drawn 400 wide and CInt(400 / 1.5) = 267 high at the
                            ' cell's top-left.
                            Dim cw As Integer = Canvas.Width \ Columns
                            Dim ch As Integer = Canvas.Height \ Rows
                            Dim cx As Integer = J * cw
                            Dim cy As Integer = I * ch

                            w = cw

                            If blnFitToPage = False Then
                                h = CInt(w / iAspectRation)
                                ' When the image would be too tall for the cell, the height is
                                ' capped at the cell height and the width shrunk to keep the
                                ' ratio. The image is not centred inside the cell.
                                If h > ch Then
                                    h = ch
                                    w = CInt(h * iAspectRation)
                                End If
                            Else
                                ' Fit mode fills the whole cell; the source crop below supplies a
                                ' matching shape.
                                h = ch
                            End If

                            ldest = New Rectangle(cx, cy, w, h)
                        Else
                            iAspectRation = img.Width / img.Height

                            Dim cy As Integer = 0
                            Dim cx As Integer = 0

                            w = Canvas.Width
                            If blnFitToPage = False Then
                                h = CInt(w / iAspectRation)
                                If h > Canvas.Height Then
                                    h = Canvas.Height
                                    w = CInt(h * iAspectRation)
                                    cx += (Canvas.Width - w) \ 2
                                Else
                                    cy += (Canvas.Height - h) \ 2
                                End If
                            Else
                                h = Canvas.Height
                            End If
                            ldest = New Rectangle(cx, cy, w, h)
                        End If
                        Debug.Print(ldest.ToString)

                        If blnFitToPage = False Then
                            ' Retry redraws the same image, and Ignore leaves this cell blank.
                            ' Abort rethrows, which the cell's outer Catch reports before the loop
                            ' moves on to the next cell.
                            Do
                                Try
                                    g.DrawImage(img, ldest)
                                Catch ex As Exception
                                    Select Case MsgBox("Error! Print Image " & vbCrLf & ex.Message, MsgBoxStyle.AbortRetryIgnore, "Error!")
                                        Case MsgBoxResult.Retry
                                            Continue Do
                                        Case MsgBoxResult.Ignore
                                        Case MsgBoxResult.Abort
                                            Throw ex
                                    End Select
                                End Try
                                Exit Do
                            Loop
                        Else
                            ' Crops the source to the destination's aspect ratio around the image
                            ' centre. Example: a 400 x 400 cell has ratio 1 and a 3000 x 2000
                            ' image has ratio 1.5. The image is wider, so the crop is 2000 wide
                            ' starting at x = 500, giving source rectangle (500, 0, 2000, 2000).
                            iAspectRation = w / h
                            ratio_image = img.Width / img.Height
                            Dim NewHeight As Integer
                            Dim srcY As Integer
                            Dim NewWidth As Integer
                            Dim srcx As Integer
                            If ratio_image > iAspectRation Then
                                NewWidth = CInt(img.Height * iAspectRation)
                                srcx = (img.Width - NewWidth) \ 2
                                NewHeight = img.Height
                                srcY = 0
                            Else
                                NewHeight = CInt(img.Width / iAspectRation)
                                srcY = (img.Height - NewHeight) \ 2
                                NewWidth = img.Width
                                srcx = 0
                            End If
                            Dim ssrc As New Rectangle(srcx, srcY, NewWidth, NewHeight)
                            Dim gunit As GraphicsUnit = GraphicsUnit.Pixel
                            Do
                                Try
                                    ClsGlobal.gStatus = "frmMain.PrintPageLandScape Print Image Fit "
                                    g.DrawImage(img, ldest, ssrc, gunit)
                                Catch ex As Exception
                                    Select Case MsgBox("Error! Print Image fit " & vbCrLf & ex.Message, MsgBoxStyle.AbortRetryIgnore, "Error!")
                                        Case MsgBoxResult.Retry
                                            Continue Do
                                        Case MsgBoxResult.Ignore
                                        Case MsgBoxResult.Abort
                                            Throw ex
                                    End Select
                                End Try
                                Exit Do
                            Loop
                        End If

                    End If

                Catch ex As Exception
                    clsErrorHandling.HandleError(ex, "frmMain.PrintPageLandScape")
                End Try
                ClsGlobal.DoEvents(0)
            Next
        Next
        End Using
    End Sub

    ''' <summary>
    ''' Returns True as soon as the top level of path holds a file with a known picture extension,
    ''' compared without case. RAW files count only while ShowRaw is set. A folder that denies
    ''' access returns False quietly; any other error is logged and also returns False.
    ''' </summary>
    Public Shared Function hasPictureFiles(ByVal path As String) As Boolean
        Dim ext As String
        ' Every extension in the list is followed by a dot, and the lookup searches for ext plus a
        ' dot, so only a whole extension matches. ".tif" matches through ".tif." and ".tiff"
        ' through ".tiff.", while ".ti" finds nothing. RawExtension is inserted as it stands, so
        ' it needs its own leading dot.
        Dim PicExtensions As String = ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm" & If(ShowRaw, RawExtension, "") & "."
        Try
            For Each s2 As String In System.IO.Directory.GetFiles(path)
                ext = System.IO.Path.GetExtension(s2)
                If Not String.IsNullOrEmpty(ext) AndAlso PicExtensions.IndexOf(ext & ".", StringComparison.CurrentCultureIgnoreCase) <> -1 Then
                    Return True
                End If
            Next
            Return False
        Catch ex As UnauthorizedAccessException
            Return False
        Catch ex As Exception
            Try
                ' A failure while logging is swallowed so the check still returns False.
                ClsGlobal.gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
            Catch
            End Try
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fixed layouts cover 2, 6, 8, 32 and 128 cells. Any other count gets a square grid whose side
    ''' is the square root rounded up; for example 4 gives 2 x 2 and 10 gives 4 x 4. blnSqare is set
    ''' only in the square case and is otherwise left as the caller passed it.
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
                Dim r As Double = Math.Sqrt(pics)
                ' Int(r + 1) rounds a non-integral root up: for 10, r is about 3.16 and the side
                ' becomes 4. An exact root, such as 3 for 9, is kept.
                Columns = CInt(If(r - Int(r) > 0, Int(r + 1), r))
                Rows = Columns
                blnSqare = True
        End Select
    End Sub

    Public Shared Sub ShowHist(ByRef b As Bitmap)
        Dim fh As New frmShowHist
        fh.ShowHist(b)

    End Sub
    ''' <summary>
    ''' Only NotImplementedException is swallowed; any other exception from SetPropertyItem reaches
    ''' the caller.
    ''' </summary>
    Public Shared Sub SetImgPropertyItem(ByRef img As Image, ByRef p As System.Drawing.Imaging.PropertyItem)
        Try
            img.SetPropertyItem(p)
        Catch ex As System.NotImplementedException
        End Try
    End Sub

    ''' <summary>
    ''' Sets the Properties for a listviewitem
    ''' </summary>
    ''' <param name="LVitem">An Reference to a Listviewitem</param>
    ''' <param name="FileName">Friendly Name of the ListView item</param>
    ''' <param name="Number">Number for this listview item</param>
    ''' <param name="pImg">An reference to an image object.</param>
    ''' <remarks></remarks>
    Public Shared Sub SetLVItemProps(ByRef LVitem As ListViewItem, ByRef pImg As Image, ByRef Size As Size, ByVal length As Long, Optional ByVal FileName As String = Nothing, Optional ByVal Number As Integer = -1, Optional ByVal isFolder As Boolean = False, Optional ByVal isFile As Boolean = False)
        ClsGlobal.gStatus = "clsGrafics.SetLVItemProps Start"
        If LVitem Is Nothing Then Exit Sub
        ' Calls from worker threads are re-posted synchronously to the list view's thread through
        ' SetLVItemPropsCallBack. This call returns once that one has finished.
        If LVitem.ListView IsNot Nothing AndAlso LVitem.ListView.InvokeRequired Then
            Dim d As New SetLVItemPropsCallBack(AddressOf SetLVItemProps)
            LVitem.ListView.Invoke(d, New Object() {LVitem, pImg, Size, length, FileName, Number})
            Exit Sub
        End If
        Dim p As LVItemProps
        ' The item's Tag holds its LVItemProps. One is created and attached on first use, so later
        ' calls update the same object.
        If LVitem.Tag IsNot Nothing Then
            p = CType(LVitem.Tag, LVItemProps)
        Else
            p = New LVItemProps
            LVitem.Tag = p
        End If
        p.Img = pImg


        ' The background colour marks whether an image is cached: White turns Pink when pImg is
        ' set, and Pink turns back to White when it is Nothing. Any other colour is left alone.
        If pImg IsNot Nothing Then
            If LVitem.BackColor = System.Drawing.Color.White Then LVitem.BackColor = System.Drawing.Color.Pink
        Else
            If LVitem.BackColor = System.Drawing.Color.Pink Then LVitem.BackColor = System.Drawing.Color.White
        End If
        If length > 0 Then
            If LVitem.SubItems.Count > 1 Then
                ' Sizes over 1 MiB are shown in MB and smaller ones in KB, both with four
                ' decimals; for example 1,572,864 bytes shows as 1.5000MB and 2,048 bytes as
                ' 2.0000KB. The raw byte count goes into the Tag for sorting or reuse. A length of
                ' 0 or less changes nothing.
                LVitem.SubItems(1).Text = If(length > 1024 * 1024, (CType(length / (1024 * 1024), Double)).ToString("#,###.0000\M\B"), (length / 1024).ToString("#,###.0000\K\B"))
                LVitem.SubItems(1).Tag = length
            End If
            p.Length = length
        End If

        ' A Size of 0 x 0 means no size was passed, so the image's own size is used when there is
        ' an image. Any other Size is stored as given. Column 5 shows width X height, for example
        ' 4000X3000.
        Select Case Size
            Case New Size(0, 0)
                If pImg IsNot Nothing Then
                    p.Size = pImg.Size
                    If LVitem.SubItems.Count > 5 Then
                        LVitem.SubItems(5).Text = CStr(pImg.Size.Width) & "X" & CStr(pImg.Size.Height)
                        LVitem.SubItems(5).Tag = pImg.Size
                    End If
                End If
            Case Else
                p.Size = Size
                If LVitem.SubItems.Count > 5 Then
                    LVitem.SubItems(5).Text = CStr(Size.Width) & "X" & CStr(Size.Height)
                    LVitem.SubItems(5).Tag = Size
                End If
        End Select

        ' Path and Number change only when supplied, while isFolder and isFile are overwritten on
        ' every call.
        If FileName IsNot Nothing Then
            p.Path = FileName
        End If

        If Number >= 0 Then
            p.Number = Number
        End If
        p.isFolder = isFolder
        p.isFile = isFile
    End Sub
    ''' <summary>
    ''' Counts every 8-bit value of blue, green, red and a weighted grey over all pixels of b. Grey
    ''' is (77 R + 151 G + 28 B) / 256; the weights add up to 256, so white maps to 255. A pure red
    ''' of 255 maps to about 76.7, which CType rounds to 77.
    ''' </summary>
    Public Shared Function GetHistogram(ByRef b As Bitmap) As Histogram

        'GDI+ still lies to us - the return format is BGR, NOT RGB.
        Dim bD As System.Drawing.Imaging.BitmapData
        Dim Hist As Histogram
        ' Hist is a structure, so its four arrays must be sized here before counting. Each has 256
        ' slots indexed by byte value.
        ReDim Hist.HistBlue(255)
        ReDim Hist.HistGreen(255)
        ReDim Hist.HistRed(255)
        ReDim Hist.HistGrey(255)
        Hist.Pixel = CType(b.Width * b.Height, Long)
        Hist.maxValue = 0
        bD = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)

        Dim Padding As Integer = bD.Stride - (b.Width * 3)
        Dim Blue, B1 As Byte
        Dim Green As Byte
        Dim Red As Byte

        Dim Byte1Idx As Integer
        Dim I, J As Integer
        ' Get the address of the first line.
        Dim ptr As IntPtr = bD.Scan0
        Byte1Idx = 0
        For J = 0 To b.Height - 1
            For I = 0 To b.Width - 1
                Blue = Runtime.InteropServices.Marshal.ReadByte(ptr, Byte1Idx)
                Green = Runtime.InteropServices.Marshal.ReadByte(ptr, Byte1Idx + 1)
                Red = Runtime.InteropServices.Marshal.ReadByte(ptr, Byte1Idx + 2)
                Hist.HistBlue(Blue) += 1
                Hist.HistGreen(Green) += 1
                Hist.HistRed(Red) += 1
                B1 = CType((77 * Red + 151 * Green + 28 * Blue) / 256, Byte)

                Hist.HistGrey(B1) += 1
                Byte1Idx += 3
            Next
            Byte1Idx += Padding

        Next
        b.UnlockBits(bD)
        ' maxValue is the largest count over bins 1 to 254 of all four arrays. Bins 0 and 255 are
        ' left out, so clipped black or white pixels do not set the peak.
        For J = 1 To 254
            If Hist.HistRed(J) > Hist.maxValue Then Hist.maxValue = Hist.HistRed(J)
            If Hist.HistGreen(J) > Hist.maxValue Then Hist.maxValue = Hist.HistGreen(J)
            If Hist.HistBlue(J) > Hist.maxValue Then Hist.maxValue = Hist.HistBlue(J)
            If Hist.HistGrey(J) > Hist.maxValue Then Hist.maxValue = Hist.HistGrey(J)
        Next
        Return Hist
    End Function

#Region "Edit Pic"

    ''' <summary>
    ''' Adds value to every channel, clamped to 0..255; with 40, 100 becomes 140 and 230 becomes
    ''' 255. A value of 0 returns at once. With more than one processor
    ''' clsThreadEditPicture.StartBrightness does the work, and the table below is not built.
    ''' </summary>
    Public Shared Sub BrightNess(ByRef b As Bitmap, ByVal value As Short)
        Dim I, J As Integer
        Dim HueArray(255) As Byte
        If value = 0 Then Exit Sub

        If System.Environment.ProcessorCount > 1 Then
            Dim dStart As Double = Microsoft.VisualBasic.DateAndTime.Timer
            clsThreadEditPicture.StartBrightness(System.Environment.ProcessorCount, b, value)
            System.Diagnostics.Debug.Print("Time ForEdit Brightness Multi " & CStr(Microsoft.VisualBasic.DateAndTime.Timer - dStart))
        Else
            For J = 0 To 255
                Dim intValue As Integer = Math.Max(0, Math.Min(255, J + value))
                HueArray(J) = CType(intValue, Byte)
            Next
            Dim bD As System.Drawing.Imaging.BitmapData = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            Dim Padding As Integer = bD.Stride - (b.Width * 3)
            Dim Blue As Byte
            Dim Green As Byte
            Dim Red As Byte
            Dim B1Idx As Integer
            ' Get the address of the first line.
            Dim ptr As IntPtr = bD.Scan0
            B1Idx = 0
            For J = 0 To b.Height - 1
                For I = 0 To b.Width - 1
                    Blue = Runtime.InteropServices.Marshal.ReadByte(ptr, B1Idx)
                    Green = Runtime.InteropServices.Marshal.ReadByte(ptr, B1Idx + 1)
                    Red = Runtime.InteropServices.Marshal.ReadByte(ptr, B1Idx + 2)
                    Runtime.InteropServices.Marshal.WriteByte(ptr, B1Idx, HueArray(Blue))
                    Runtime.InteropServices.Marshal.WriteByte(ptr, B1Idx + 1, HueArray(Green))
                    Runtime.InteropServices.Marshal.WriteByte(ptr, B1Idx + 2, HueArray(Red))
                    B1Idx += 3
                Next
                B1Idx += Padding

            Next
            b.UnlockBits(bD)
        End If
    End Sub
    ''' <summary>
    ''' Stretches or compresses each channel around 128. Negative values scale by 1 + Value / 100
    ''' (-50 gives 0.5); positive values scale by 1 + Value / 30 (30 gives 2.0), so each step of
    ''' increase acts more strongly. The factor is computed before the processor check and is passed
    ''' to StartContrast on the multi-processor path.
    ''' </summary>
    Public Shared Sub Contrast(ByRef b As Bitmap, ByVal Value As Short)
        Dim HueArray(255) As Byte
        If Value = 0 Then Exit Sub
        Dim bD As System.Drawing.Imaging.BitmapData
        Dim dFactor As Double
        If Value < 0 Then
            dFactor = 1.0 + Value / 100.0
        Else
            dFactor = 1.0 + Value / 30.0
        End If
        If System.Environment.ProcessorCount > 1 Then
            Dim dStart As Double = Microsoft.VisualBasic.DateAndTime.Timer
            clsThreadEditPicture.StartContrast(System.Environment.ProcessorCount, b, dFactor)
            System.Diagnostics.Debug.Print("Time ForEdit Contrast Multi " & CStr(Microsoft.VisualBasic.DateAndTime.Timer - dStart))
        Else
            Dim I, J As Integer
            Dim Red, Green, Blue As Byte
            Dim intValue As Integer

            For I = 0 To 255
                ' Example with factor 2: input 200 maps to (72 x 2) + 128 = 272, clamped to 255,
                ' and input 100 maps to (-28 x 2) + 128 = 72. A factor of 0, from Value -100, maps
                ' every input to 128.
                intValue = CInt(CInt((I - 128) * dFactor) + 128.0)
                If intValue > 255 Then
                    HueArray(I) = 255
                ElseIf intValue < 0 Then
                    HueArray(I) = 0
                Else
                    HueArray(I) = CType(intValue, Byte)
                End If
            Next

            bD = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            Dim Padding As Integer = bD.Stride - (b.Width * 3)
            Dim Byte1Idx As Integer
            ' Get the address of the first line.
            Dim ptr As IntPtr = bD.Scan0
            Byte1Idx = 0
            For J = 0 To b.Height - 1
                For I = 0 To b.Width - 1
                    Blue = Runtime.InteropServices.Marshal.ReadByte(ptr, Byte1Idx)
                    Green = Runtime.InteropServices.Marshal.ReadByte(ptr, Byte1Idx + 1)
                    Red = Runtime.InteropServices.Marshal.ReadByte(ptr, Byte1Idx + 2)

                    Runtime.InteropServices.Marshal.WriteByte(ptr, Byte1Idx, HueArray(Blue))
                    Runtime.InteropServices.Marshal.WriteByte(ptr, Byte1Idx + 1, HueArray(Green))
                    Runtime.InteropServices.Marshal.WriteByte(ptr, Byte1Idx + 2, HueArray(Red))

                    Byte1Idx += 3

                Next
                Byte1Idx += Padding

            Next
            b.UnlockBits(bD)

        End If
    End Sub
    ''' <summary>
    ''' Adds a separate offset to red, green and blue, each result clamped to 0..255. An offset
    ''' outside -255..255 returns False without changing b. All three at 0 returns True at once;
    ''' otherwise True is returned after the edit on either path.
    ''' </summary>
    Public Shared Function Color(ByVal b As Bitmap, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer) As Boolean
        ' Row 2 holds red, row 1 green and row 0 blue, matching the byte order of a 24-bit pixel.
        ' The write loop therefore uses rows 0, 1 and 2 for the bytes at offsets 0, 1 and 2.
        Dim HueArray(2, 255) As Byte
        If red < -255 OrElse red > 255 Then Return False
        If green < -255 OrElse green > 255 Then Return False
        If blue < -255 OrElse blue > 255 Then Return False
        If red = 0 AndAlso green = 0 AndAlso blue = 0 Then
            Return True
        End If
        Dim iValue As Integer
        Dim bD As System.Drawing.Imaging.BitmapData
        Dim B1 As Byte
        Dim G1 As Byte
        Dim R1 As Byte
        If System.Environment.ProcessorCount > 1 Then
            Dim dStart As Double = Microsoft.VisualBasic.DateAndTime.Timer
            ' The Static helper is created on the first multi-processor call and shared by all
            ' later calls to Color.
            Static _clsThreadColor As New clsThreadColor
            _clsThreadColor.Start(System.Environment.ProcessorCount, b, red, green, blue)
            System.Diagnostics.Debug.Print("Time ForEdit Color Multi " & CStr(Microsoft.VisualBasic.DateAndTime.Timer - dStart))
        Else
            Dim I, J As Integer
            Dim dStart As Double = Microsoft.VisualBasic.DateAndTime.Timer
            For J = 0 To 255

                iValue = Math.Max(0, Math.Min(255, J + red))
                HueArray(2, J) = CType(iValue, Byte)
                iValue = Math.Max(0, Math.Min(255, J + green))
                HueArray(1, J) = CType(iValue, Byte)
                iValue = Math.Max(0, Math.Min(255, J + blue))
                HueArray(0, J) = CType(iValue, Byte)

            Next
            bD = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)

            Dim ptr As IntPtr = bD.Scan0
            Dim Padding As Integer = bD.Stride - (b.Width * 3)
            Dim Byte1Idx As Integer
            Byte1Idx = 0
            For J = 0 To b.Height - 1
                For I = 0 To b.Width - 1
                    B1 = Runtime.InteropServices.Marshal.ReadByte(ptr, Byte1Idx)
                    G1 = Runtime.InteropServices.Marshal.ReadByte(ptr, Byte1Idx + 1)
                    R1 = Runtime.InteropServices.Marshal.ReadByte(ptr, Byte1Idx + 2)

                    Runtime.InteropServices.Marshal.WriteByte(ptr, Byte1Idx, HueArray(0, B1))
                    Runtime.InteropServices.Marshal.WriteByte(ptr, Byte1Idx + 1, HueArray(1, G1))
                    Runtime.InteropServices.Marshal.WriteByte(ptr, Byte1Idx + 2, HueArray(2, R1))

                    Byte1Idx += 3

                Next
                Byte1Idx += Padding
            Next
            b.UnlockBits(bD)

            System.Diagnostics.Debug.Print("Time ForEdit Color Single " & CStr(Microsoft.VisualBasic.DateAndTime.Timer - dStart))
        End If
        Return True

    End Function
    ''' <summary>
    ''' Applies 255 x (I / 255) ^ (1 / Value), rounded, to each channel. Values above 1 brighten
    ''' mid-tones: with 2, input 64 gives about 127.8, plus 0.5, stored as 128. Zero, negative
    ''' values and exactly 1 return without change.
    ''' </summary>
    Public Shared Sub Gamma(ByRef b As Bitmap, ByVal Value As Double)
        Dim HueArray(255) As Byte
        If Value <= 0 Then Exit Sub
        If Value = 1 Then Exit Sub
        Dim bD As System.Drawing.Imaging.BitmapData

        If System.Environment.ProcessorCount > 1 Then
            Dim dStart As Double = Microsoft.VisualBasic.DateAndTime.Timer

            clsThreadEditPicture.StartGamma(System.Environment.ProcessorCount, b, Value)
            System.Diagnostics.Debug.Print("Time ForEdit Gamma Multi " & CStr(Microsoft.VisualBasic.DateAndTime.Timer - dStart))
        Else
            Dim I, J As Integer
            Dim iValue As Integer
            For I = 0 To 255
                iValue = Math.Min(255, CInt(255.0 * ((I / 255.0) ^ (1.0 / Value)) + 0.5))
                HueArray(I) = CType(iValue, Byte)
            Next
            bD = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)

            ' GDI+ still lies to us - the return format is BGR, NOT RGB.
            Dim Padding As Integer = bD.Stride - (b.Width * 3)
            Dim Blue As Byte
            Dim Green As Byte
            Dim Red As Byte
            Dim B1Idx As Integer
            ' Get the address of the first line.
            Dim ptr As IntPtr = bD.Scan0
            B1Idx = 0
            For J = 0 To b.Height - 1
                For I = 0 To b.Width - 1
                    Blue = Runtime.InteropServices.Marshal.ReadByte(ptr, B1Idx)
                    Green = Runtime.InteropServices.Marshal.ReadByte(ptr, B1Idx + 1)
                    Red = Runtime.InteropServices.Marshal.ReadByte(ptr, B1Idx + 2)
                    Runtime.InteropServices.Marshal.WriteByte(ptr, B1Idx, HueArray(Blue))
                    Runtime.InteropServices.Marshal.WriteByte(ptr, B1Idx + 1, HueArray(Green))
                    Runtime.InteropServices.Marshal.WriteByte(ptr, B1Idx + 2, HueArray(Red))


                    B1Idx += 3
                Next
                B1Idx += Padding

            Next
            b.UnlockBits(bD)
        End If
    End Sub

    ''' <summary>
    ''' Stretches levels according to HCorr. With blnGrey, all three channels share the
    ''' LowValue/HighValue mapping; otherwise each channel uses its own pair. Each channel byte
    ''' passes through two tables: first a scale by 255 / High, then an expansion about the top end
    ''' by 255 / (255 - Low). With more than one processor, a Static clsThreadEditHist does the work
    ''' and the method returns.
    ''' </summary>
    Public Shared Sub EditHist(ByRef b As Bitmap, ByVal HCorr As HistCorr)
        Static _clsThreadEditHist As New clsThreadEditHist
        Dim BlueValue(255) As Byte
        Dim RedValue(255) As Byte
        Dim GreenValue(255) As Byte
        Dim IntensityValue(255) As Byte
        Dim GreenValueI(255) As Byte
        Dim BlueValueI(255) As Byte
        Dim RedValueI(255) As Byte
        Dim IntensityValueI(255) As Byte

        Dim bD As System.Drawing.Imaging.BitmapData

        Dim Blue As Byte
        Dim dStart As Double = Microsoft.VisualBasic.DateAndTime.Timer
        If System.Environment.ProcessorCount > 1 Then
            _clsThreadEditHist.Start(System.Environment.ProcessorCount, HCorr, b)
            System.Diagnostics.Debug.Print("Time ForEdit Hist Multi " & CStr(Microsoft.VisualBasic.DateAndTime.Timer - dStart))
            Exit Sub
        End If
        dStart = Microsoft.VisualBasic.DateAndTime.Timer

        Dim fIntensityScaleZwi As Double
        Dim fGreenScale As Double
        Dim fRedScale As Double
        Dim fBlueScale As Double
        Dim fIntensityScale As Double
        Dim fGreenScaleZwi As Double
        Dim fRedScaleZwi As Double
        Dim fBlueScaleZwi As Double
        Dim I As Integer
        Dim tmpInteger As Integer
        If HCorr.blnGrey Then
            If HCorr.LowValue <> 255 Then
                ' -255 / (Low - 255) equals 255 / (255 - Low). A Low of 255 or a High of 0 falls
                ' back to a factor of 1 instead of dividing by zero.
                fIntensityScaleZwi = -255 / (HCorr.LowValue - 255)
            Else
                fIntensityScaleZwi = 1
            End If
            If HCorr.HighValue <> 0 Then
                fIntensityScale = 255 / HCorr.HighValue
            Else
                fIntensityScale = 1
            End If
        Else
            If HCorr.LowValueRed <> 255 Then
                fRedScaleZwi = -255 / (HCorr.LowValueRed - 255)
            Else
                fRedScaleZwi = 1
            End If
            If HCorr.HighValueRed <> 0 Then
                fRedScale = 255 / HCorr.HighValueRed
            Else
                fRedScale = 1
            End If
            If HCorr.LowValueGreen <> 255 Then
                fGreenScaleZwi = -255 / (HCorr.LowValueGreen - 255)
            Else
                fGreenScaleZwi = 1
            End If
            If HCorr.HighValueGreen <> 0 Then
                fGreenScale = 255 / HCorr.HighValueGreen
            Else
                fGreenScale = 1
            End If
            If HCorr.LowValueBlue <> 255 Then
                fBlueScaleZwi = -255 / (HCorr.LowValueBlue - 255)
            Else
                fBlueScaleZwi = 1
            End If
            If HCorr.HighValueBlue <> 0 Then
                fBlueScale = 255 / HCorr.HighValueBlue
            Else
                fBlueScale = 1
            End If
        End If


        For I = 0 To 255
            If HCorr.blnGrey = True Then

                ' Grey example: High 200 gives a scale of 1.275, so input 100 becomes 127.5,
                ' rounded to the even 128. Low 50 gives about 1.244, and the second table takes
                ' 128 to (128 - 256) x 1.244 + 256, about 97.
                tmpInteger = Math.Max(0, Math.Min(255, CInt((I * fIntensityScale))))

                IntensityValue(I) = CType(tmpInteger, Byte)
                BlueValue(I) = CType(tmpInteger, Byte)
                RedValue(I) = CType(tmpInteger, Byte)
                tmpInteger = Math.Max(0, Math.Min(255, CInt(((I - 256) * fIntensityScaleZwi + 256))))
                IntensityValueI(I) = CType(tmpInteger, Byte)
                GreenValueI(I) = CType(tmpInteger, Byte)
                RedValueI(I) = CType(tmpInteger, Byte)
            Else

                ' In colour mode the array names do not match their channel. IntensityValue and
                ' RedValueI hold blue's pair, BlueValue and GreenValueI hold green's, and RedValue
                ' and IntensityValueI hold red's. The pixel loop reads them in exactly these
                ' pairs, so renaming or refilling one side means changing the other too.
                tmpInteger = Math.Max(0, Math.Min(255, CInt((I * fBlueScale))))
                IntensityValue(I) = CType(tmpInteger, Byte)
                tmpInteger = Math.Max(0, Math.Min(255, CInt(((I - 256) * fRedScaleZwi + 256))))
                IntensityValueI(I) = CType(tmpInteger, Byte)

                tmpInteger = Math.Max(0, Math.Min(255, CInt((I * fGreenScale))))
                BlueValue(I) = CType(tmpInteger, Byte)
                tmpInteger = Math.Max(0, Math.Min(255, CInt(((I - 256) * fGreenScaleZwi + 256))))
                GreenValueI(I) = CType(tmpInteger, Byte)

                tmpInteger = Math.Max(0, Math.Min(255, CInt((I * fRedScale))))
                RedValue(I) = CType(tmpInteger, Byte)
                tmpInteger = Math.Max(0, Math.Min(255, CInt(((I - 256) * fBlueScaleZwi + 256))))
                RedValueI(I) = CType(tmpInteger, Byte)
            End If
        Next

        bD = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
        Dim Padding As Integer = bD.Stride - (b.Width * 3)
        ' Pixels are rewritten only when this test finds a level away from 0 or 255. The bitmap is
        ' locked and unlocked either way.
        If (HCorr.blnGrey = True AndAlso (HCorr.HighValue < 255 OrElse HCorr.LowValue > 0)) OrElse (HCorr.LowValueBlue > 0 OrElse HCorr.HighValueBlue < 255 OrElse HCorr.LowValueGreen > 0 OrElse HCorr.HighValueGreen < 255 OrElse HCorr.LowValueRed > 0 OrElse HCorr.HighValueRed < 255) Then
            Dim Green As Byte
            Dim Red As Byte
            Dim I1Idx As Integer
            Dim J1 As Integer
            ' Get the address of the first line.
            Dim ptr As IntPtr = bD.Scan0
            Dim I1 As Integer
            I1Idx = 0

            For J1 = 0 To b.Height - 1
                For I1 = 0 To b.Width - 1
                    Blue = Runtime.InteropServices.Marshal.ReadByte(ptr, I1Idx)
                    Green = Runtime.InteropServices.Marshal.ReadByte(ptr, I1Idx + 1)
                    Red = Runtime.InteropServices.Marshal.ReadByte(ptr, I1Idx + 2)
                    ' Two lookups per byte: blue goes through IntensityValue then RedValueI, green
                    ' through BlueValue then GreenValueI, and red through RedValue then
                    ' IntensityValueI.
                    Runtime.InteropServices.Marshal.WriteByte(ptr, I1Idx, RedValueI(IntensityValue(Blue)))
                    Runtime.InteropServices.Marshal.WriteByte(ptr, I1Idx + 1, GreenValueI(BlueValue(Green)))
                    Runtime.InteropServices.Marshal.WriteByte(ptr, I1Idx + 2, IntensityValueI(RedValue(Red)))

                    I1Idx += 3
                Next
                I1Idx += Padding

            Next
        End If
        b.UnlockBits(bD)
        System.Diagnostics.Debug.Print("Time ForEdit Hist Single " & CStr(Microsoft.VisualBasic.DateAndTime.Timer - dStart))

    End Sub
    ''' <summary>
    ''' Finds black and white points from the histogram and applies them with EditHist. The low
    ''' point is the first bin of the first run of four consecutive bins above Threshhold, scanning
    ''' up from 0. The high point is the top bin of the first such run, scanning down from 255.
    ''' Without such a run, the defaults 0 and 255 stay.
    ''' </summary>
    Public Shared Sub AutoHist(ByRef b As Bitmap, ByVal blnGrey As Boolean, Optional ByVal Threshhold As Double = 0)
        Dim Hist As Histogram = GetHistogram(b)
        Dim RedCnt As Integer
        Dim GreenCnt As Integer
        Dim BlueCnt As Integer
        Dim HistCorr As HistCorr
        HistCorr.LowValue = 0
        Dim cnt As Integer
        ' A threshold of 0 means the caller gave none, so the shared AutoCorrectThreshhold is used
        ' instead.
        If Threshhold = 0 Then Threshhold = AutoCorrectThreshhold
        If blnGrey = True Then
            HistCorr.blnGrey = True
            'Grau
            Dim J As Byte
            For J = 0 To 254
                If Hist.HistGreyNorm(J) > Threshhold Then
                    cnt += 1
                    ' cnt reaches 4 at the fourth bin of a run, so J - 3 is the run's first bin;
                    ' bins 10 to 13 above the threshold give 10. Any bin at or below the threshold
                    ' restarts the count.
                    If cnt > 3 Then
                        HistCorr.LowValue = CType((J - 3), Byte)
                        Exit For
                    End If
                Else
                    cnt = 0
                End If

            Next
            cnt = 0
            HistCorr.HighValue = 255
            Dim K As Integer
            For K = 255 To 1 Step -1
                If Hist.HistGreyNorm(CType(K, Byte)) > Threshhold Then
                    cnt += 1
                    If cnt > 3 Then
                        ' Scanning downward, K + 3 is the highest bin of the run; bins 240 down to
                        ' 237 above the threshold give 240.
                        HistCorr.HighValue = CType((K + 3), Byte)
                        Exit For
                    End If
                Else
                    cnt = 0
                End If

            Next
        Else
            HistCorr.blnGrey = False

            Dim J As Byte
            For J = 0 To 254
                ' Each channel keeps its own counter. Once a counter passes 3, its guard stops
                ' both the test and the reset, so that channel's low value stays fixed while the
                ' others continue; the loop ends when all three are fixed. Red reads Hist(J),
                ' while green and blue read their Norm arrays. A low value never found stays 0
                ' from the fresh local structure.
                If RedCnt <= 3 AndAlso Hist(J) > Threshhold Then
                    RedCnt += 1
                    If RedCnt > 3 Then
                        HistCorr.LowValueRed = CType((J - 3), Byte)
                    End If
                Else
                    If RedCnt <= 3 Then RedCnt = 0
                End If
                If GreenCnt <= 3 AndAlso Hist.HistGreenNorm(J) > Threshhold Then
                    GreenCnt += 1
                    If GreenCnt > 3 Then HistCorr.LowValueGreen = CType((J - 3), Byte)
                Else
                    If GreenCnt <= 3 Then GreenCnt = 0
                End If
                If BlueCnt <= 3 AndAlso Hist.HistBlueNorm(J) > Threshhold Then
                    BlueCnt += 1
                    If BlueCnt > 3 Then HistCorr.LowValueBlue = CType((J - 3), Byte)
                Else
                    If BlueCnt <= 3 Then BlueCnt = 0
                End If
                If RedCnt > 3 AndAlso BlueCnt > 3 AndAlso GreenCnt > 3 Then Exit For
            Next
            Debug.Print(HistCorr.LowValueBlue & " " & HistCorr.LowValueGreen & " " & HistCorr.LowValueRed)
            RedCnt = 0
            BlueCnt = 0
            GreenCnt = 0
            Dim K As Integer
            For K = 255 To 1 Step -1
                ' Each pass resets an unfixed channel's high value to 255, so a channel that never
                ' finds a run ends at 255.
                If RedCnt <= 3 Then HistCorr.HighValueRed = 255
                If RedCnt <= 3 AndAlso Hist(CType(K, Byte)) > Threshhold Then
                    RedCnt += 1
                    If RedCnt > 3 Then HistCorr.HighValueRed = CType((K + 3), Byte)
                Else
                    If RedCnt <= 3 Then RedCnt = 0
                End If
                If GreenCnt <= 3 Then HistCorr.HighValueGreen = 255
                If GreenCnt <= 3 AndAlso Hist.HistGreenNorm(CType(K, Byte)) > Threshhold Then
                    GreenCnt += 1
                    If GreenCnt > 3 Then HistCorr.HighValueGreen = CType((K + 3), Byte)
                Else
                    If GreenCnt <= 3 Then GreenCnt = 0
                End If
                If BlueCnt <= 3 Then HistCorr.HighValueBlue = 255
                If BlueCnt <= 3 AndAlso Hist.HistBlueNorm(CType(K, Byte)) > Threshhold Then
                    BlueCnt += 1
                    If BlueCnt > 3 Then HistCorr.HighValueBlue = CType((K + 3), Byte)
                Else
                    If BlueCnt <= 3 Then BlueCnt = 0
                End If
                If RedCnt > 3 AndAlso BlueCnt > 3 AndAlso GreenCnt > 3 Then Exit For
            Next
            Debug.Print(HistCorr.HighValueBlue & " " & HistCorr.HighValueGreen & " " & HistCorr.HighValueRed)
        End If
        EditHist(b, HistCorr)
    End Sub
#End Region
    ''' <summary>
    ''' Gets the codec for the given image format.
    ''' </summary>
    ''' <param name="format"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetEncoder(ByVal format As System.Drawing.Imaging.ImageFormat) As System.Drawing.Imaging.ImageCodecInfo

        Dim encoders As System.Drawing.Imaging.ImageCodecInfo()

        ' Walks the list from ImageCodecInfo.GetImageDecoders and returns the first entry whose
        ' FormatID equals format.Guid, or Nothing when none matches.
        encoders = System.Drawing.Imaging.ImageCodecInfo.GetImageDecoders()

        Dim encoder As System.Drawing.Imaging.ImageCodecInfo
        For Each encoder In encoders

            If encoder.FormatID = format.Guid Then

                Return encoder

            End If

        Next encoder
        Return Nothing


    End Function
    ''' <summary>
    ''' Returns the first installed encoder whose MimeType equals mimeType exactly, case included,
    ''' such as "image/jpeg". Returns Nothing when none matches.
    ''' </summary>
    Public Shared Function GetEncoderInfo(ByVal mimeType As String) As ImageCodecInfo

        Dim I As Integer
        Dim j As ImageCodecInfo() = ImageCodecInfo.GetImageEncoders()


        For I = 0 To j.Length - 1
            If j(I).MimeType = mimeType Then

                Return j(I)

            End If
        Next

        Return Nothing
    End Function
    ''' <summary>
    ''' Matches by substring within each encoder's lowercased FilenameExtension list, so ".jpg" and
    ''' ".jpe" both find the JPEG encoder and ".tif" finds the TIFF one. The first encoder whose
    ''' list contains ext wins; Nothing is returned if none does.
    ''' </summary>
    Public Shared Function GetEncoderByExt(ByVal ext As String) As ImageCodecInfo

        Dim I As Integer
        Dim j As ImageCodecInfo() = ImageCodecInfo.GetImageEncoders()

        ext = ext.ToLower
        For I = 0 To j.Length - 1
            If j(I).FilenameExtension.ToLower.IndexOf(ext) <> -1 Then
                Return j(I)

            End If
        Next
        Return Nothing

    End Function


#Region "Properties saving and reading"


    ''' <summary>
    ''' Saves the Image preserving the jpg properties from the original file.
    ''' </summary>
    ''' <param name="pic">The Image to be saved</param>
    ''' <param name="Filename">The filename of the file to be saved.</param>
    ''' <param name="s">The original file stream can be nothing</param>
    ''' <remarks></remarks>
    Public Shared Sub SaveImgProperties(ByRef pic As Image, ByVal Filename As String, Optional ByRef s As FileStream = Nothing, Optional ByRef LVItem As ListViewItem = Nothing)
        ' The Static semaphore lets one save run at a time across all threads. The outer Finally
        ' releases it, even after the read-only exit below.
        Static sThreadCountSemWrite As New System.Threading.Semaphore(1, ClsGlobal.gmaxThreadCount + 2)
        Dim blnExitedwithError As Boolean

        ClsGlobal.gStatus = "clsGrafics.SaveImgProperties Start"
        Try
            sThreadCountSemWrite.WaitOne()

            Dim backPath As String
            Dim Ext As String = IO.Path.GetExtension(Filename).ToLower
            Dim TempFile As String = ""
            Dim QualityEncoder As System.Drawing.Imaging.Encoder = Encoder.Transformation
            Dim MyEncoderParameters As New EncoderParameters(1)

            Dim info As ImageCodecInfo = GetEncoderInfo("image/jpeg")

            Dim fs As FileStream = Nothing
            ' A read-only target is reported to the user and nothing is written.
            If IO.File.Exists(Filename) Then
                If (IO.File.GetAttributes(Filename) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                    MsgBox(ClsGlobal.GetLang("FileReadOnly", "Die Datei ist schreibgeschützt!", "general"))
                    Exit Sub
                End If
            End If
            Select Case Ext
                Case ".jpg", ".jpeg", ".jpe"
                    backPath = ClsGlobal.GetBackPath(Filename)
                    Try
                        ' JPEG path: the image is first encoded to a temp file, and the original
                        ' is renamed to the backup name. The temp file is then reloaded and
                        ' encoded again onto the original name. Both passes set only the
                        ' Transformation encoder parameter. If the second save fails, the backup
                        ' is renamed back.
                        TempFile = ClsGlobal.getTmpFile(Filename, ".temp", "", False)

                        Dim myEncoderParameter As New EncoderParameter(QualityEncoder, 13L)

                        MyEncoderParameters.Param(0) = myEncoderParameter
                        pic.Save(TempFile, info, MyEncoderParameters)
                        ' The caller's stream on the original file is closed and its ByRef
                        ' variable cleared, so the rename below is not blocked by an open handle.
                        If s IsNot Nothing Then
                            s.Close()
                            s = Nothing
                        End If
                        'Close The Already Open Files Because they may be open already
                        ClsGlobal.RaiseCloseAllOpenFiles(Nothing, Filename)
                        My.Computer.FileSystem.RenameFile(Filename, System.IO.Path.GetFileName(backPath))
                        fs = New FileStream(TempFile, FileMode.Open)
                        pic = Image.FromStream(fs)
                        myEncoderParameter = New EncoderParameter(QualityEncoder, 15L)

                        MyEncoderParameters.Param(0) = myEncoderParameter
                        Try
                            ' Save the bitmap.
                            pic.Save(Filename, info, MyEncoderParameters)
                            ' Passing Nothing as the image clears the item's cached image and
                            ' turns a Pink background back to White, while the new pixel size and
                            ' file length are shown.
                            If LVItem IsNot Nothing Then SetLVItemProps(LVItem, Nothing, pic.Size, Microsoft.VisualBasic.FileSystem.FileLen(Filename), Filename, -1, False, False)
                        Catch ex As Exception
                            MsgBox(ex.Message)
                            ' The backup is restored to the original name. blnExitedwithError then
                            ' keeps the undo entry and the backup deletion from running.
                            My.Computer.FileSystem.RenameFile(backPath, System.IO.Path.GetFileName(Filename))

                            blnExitedwithError = True
                        End Try
                        ' The image handed back must not depend on the temp file stream closed below.
                        Dim loadedPic As Image = pic
                        Dim picCopy As New Bitmap(loadedPic)
                        clsExif.Copy(loadedPic, picCopy)
                        pic = picCopy
                        loadedPic.Dispose()
                        If blnExitedwithError = False Then

                            ' Only a successful save is recorded for undo.
                            ClsGlobal.AddToUndo(Filename, backPath, ClsGlobal.GetLang("Change", "Ändern", "general"), clsUndo.EnumActionType.ImageSaved, Nothing, Nothing, Nothing, False, Nothing, "")
                        End If

                    Catch ex As Exception
                        clsErrorHandling.HandleError(ex, "")
                    Finally
                        ' Cleanup runs only when the temp file was reopened. The stream is closed
                        ' and the temp file deleted; after success the backup is deleted too.
                        ' Delete errors are ignored.
                        If fs IsNot Nothing Then
                            fs.Close()
                            fs.Dispose()

                            Try
                                File.Delete(TempFile)
                            Catch
                            End Try
                            If blnExitedwithError = False Then
                                Try
                                    File.Delete(backPath)
                                Catch
                                End Try

                            End If

                        End If
                    End Try
                Case Else
                    ' Other extensions are saved directly by SaveImg with the shared
                    ' jpgCompression default.
                    Call SaveImg(pic, Filename, -1)
            End Select
        Finally
            sThreadCountSemWrite.Release()
        End Try
    End Sub

    ''' <summary>
    ''' Encodes Img to FileName in the format chosen by its extension: jpg/jpeg/jpe, tif/tiff, bmp,
    ''' png, gif, wmf and ico are accepted, and anything else throws. Only JPEG uses a Quality
    ''' parameter, taken from pjpgCompression or, when that is -1, from the shared jpgCompression if
    ''' it is 0 or more. A missing target folder is created first.
    ''' </summary>
    Public Shared Sub SaveImg(ByRef Img As Image, ByVal FileName As String, Optional ByVal pjpgCompression As Long = -1)
        If String.IsNullOrEmpty(FileName) Then Throw New ApplicationException("Filename is empty!")
        Dim Ext As String = IO.Path.GetExtension(FileName).ToLower
        Dim QualityEncoder As ImageCodecInfo = Nothing
        Dim ImageFormat As Imaging.ImageFormat
        Dim QualityEncoder2 As System.Drawing.Imaging.Encoder
        Dim MyEncoderParameters As EncoderParameters = Nothing
        Dim MyEncoderParameter As EncoderParameter
        If pjpgCompression = -1 AndAlso jpgCompression > -1 Then pjpgCompression = jpgCompression

        Select Case Ext
            Case ".jpg", ".jpeg", ".jpe"
                ImageFormat = Imaging.ImageFormat.Jpeg
            Case ".tif", ".tiff"
                ImageFormat = Imaging.ImageFormat.Tiff
            Case ".bmp"
                ImageFormat = Imaging.ImageFormat.Bmp
            Case ".png"
                ImageFormat = Imaging.ImageFormat.Png
            Case ".gif"
                ImageFormat = Imaging.ImageFormat.Gif
            Case ".wmf"
                ImageFormat = Imaging.ImageFormat.Wmf
            Case ".ico"
                ImageFormat = Imaging.ImageFormat.Icon
            Case Else
                Throw New ApplicationException("Unknown Image Format!")
        End Select
        If pjpgCompression > -1 AndAlso ImageFormat Is Imaging.ImageFormat.Jpeg Then

            QualityEncoder = GetEncoderByExt(Ext)
            If QualityEncoder Is Nothing Then Throw New ApplicationException("Unknown Image Format!")
            QualityEncoder2 = Encoder.Quality
            MyEncoderParameters = New EncoderParameters(1)
            MyEncoderParameter = New EncoderParameter(QualityEncoder2, pjpgCompression)
            MyEncoderParameters.Param(0) = MyEncoderParameter


        End If
        Try
            ' A Nothing image is reported to the user and returns without throwing.
            If Img IsNot Nothing Then
                If Not ClsGlobal.DirectoryExists(System.IO.Path.GetDirectoryName(FileName)) Then IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(FileName))

                If QualityEncoder IsNot Nothing Then
                    Img.Save(FileName, QualityEncoder, MyEncoderParameters)
                Else
                    Img.Save(FileName, ImageFormat)
                End If

            Else
                MsgBox(ClsGlobal.GetLang("NoPicture", "Kein Bild vorhanden!", "general"))
            End If
        Catch ex As Exception
            ' A zero-length file left by the failed save is removed, and the error is rethrown
            ' wrapped with the file name.
            If File.Exists(FileName) AndAlso Microsoft.VisualBasic.FileSystem.FileLen(FileName) = 0 Then
                File.Delete(FileName)
            End If
            Throw New ApplicationException("Error saving Image " & FileName, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Create a thumbnail from an Image
    ''' </summary>
    ''' <param name="size">Thumbsize to create</param>
    ''' <param name="img">The image to create the Thumbnail from</param>
    ''' <returns>a tumbnail</returns>
    ''' <remarks></remarks>
    Public Shared Function SizeImage(ByVal size As Integer, ByRef img As Image) As Image

        ' Unlike GetThumb, the result is not square: the longer side becomes size and the other
        ' keeps the ratio, so 4000 x 3000 at 200 gives 200 x 150. Nothing, or an image already
        ' size x size, is returned as the same instance rather than a copy.
        If img Is Nothing OrElse img.Size = New Size(size, size) Then
            Return img
        End If

        Dim format As System.Drawing.Imaging.PixelFormat
        Dim NewHeight As Integer
        Dim NewWidth As Integer

        Dim iAspectRation As Double = CType(img.Width / img.Height, Double)


        If iAspectRation > 1 Then
            NewWidth = size
            NewHeight = CInt(size / iAspectRation)
        Else
            NewWidth = CInt(size * iAspectRation)
            NewHeight = size
        End If

        ' Graphics.FromImage cannot draw onto indexed pixel formats, so those are replaced with
        ' 32-bit ARGB; other formats are kept.
        If System.Enum.GetName(GetType(System.Drawing.Imaging.PixelFormat), img.PixelFormat).ToLower.IndexOf("indexed") <> -1 Then
            format = Imaging.PixelFormat.Format32bppArgb
        Else
            format = img.PixelFormat
        End If

        Dim clone As Bitmap = New Bitmap(NewWidth, NewHeight, format)

        Dim graph As Graphics = Graphics.FromImage(clone)

        graph.DrawImage(img, 0, 0, NewWidth, NewHeight)
        graph.Dispose()

        'copy properties...
        clsExif.Copy(img, clone)
        Return clone

    End Function

    ''' <summary>
    ''' Runs RawProgram with RawCommand, replacing $Size with Size and $RAWFiles and $Thumb with the
    ''' quoted RAW and output paths. It returns the output path once the converter has written it.
    ''' An existing output file is deleted first, so its presence afterwards means this run produced
    ''' it. After 15 seconds the process is killed; both failure cases show a message and return an
    ''' empty string.
    ''' </summary>
    Public Shared Function GetJPGFromRaw(ByVal F As String, ByVal Size As Integer, Optional ByVal NewFile As String = "") As String

        Dim myProcess As Process
        Dim RawCmd As String
        Dim sResult As String = ""


        RawCmd = clsGrafics.RawCommand
        Dim sTmpPath As String
        If Not String.IsNullOrEmpty(NewFile) Then
            sTmpPath = NewFile
        Else
            sTmpPath = ClsGlobal.getTmpFile(F, ".jpg", "", False)
        End If
        If IO.File.Exists(sTmpPath) Then My.Computer.FileSystem.DeleteFile(sTmpPath)

        RawCmd = RawCmd.Replace("$Size", CStr(Size))
        RawCmd = RawCmd.Replace("$RAWFiles", """" & F & """")
        RawCmd = RawCmd.Replace("$Thumb", """" & sTmpPath & """")

        Dim psi As New ProcessStartInfo(RawProgram, RawCmd)
        psi.CreateNoWindow = True
        psi.WindowStyle = ProcessWindowStyle.Hidden
        myProcess = Process.Start(psi)
        If myProcess.WaitForExit(15000) Then
            If IO.File.Exists(sTmpPath) Then
                sResult = sTmpPath
            Else
                MsgBox(String.Format(ClsGlobal.GetLang("ThumbNotFound", "Die Bild für {0} wurde nicht gefunden", "general"), F))
            End If
        Else
            myProcess.Kill()
            MsgBox(String.Format(ClsGlobal.GetLang("CouldNotCreateRawThumbfor", "Bild für {0} konnte nicht generiert werden!", "general"), F))
            sResult = ""
        End If
        Return sResult
    End Function

    ''' <summary>
    ''' Get Thumb from path
    ''' </summary>
    ''' <param name="size"></param>
    ''' <param name="F"></param>
    ''' <param name="blnTransParent"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetThumb(ByVal size As Integer, ByVal F As String, ByVal blnTransParent As Boolean) As Image
        ' The thumbnail is built inside a Using block. When the other overload hands back the
        ' loaded image itself, because it is already size x size, that image is copied first,
        ' since the original is disposed on leaving the block. Any failure returns the DELETE
        ' resource image.
        Try
            Using img As Image = Image.FromFile(F)
                Dim thumb As Image = GetThumb(size, img, blnTransParent)
                If thumb Is img Then thumb = New Bitmap(img)
                Return thumb
            End Using
        Catch ex As Exception
            Return My.Resources.DELETE
        End Try
    End Function

    ''' <summary>
    ''' Converts the image into a image with the sidelength of Size
    ''' </summary>
    ''' <param name="size">The size (sidelength) of the new image</param>
    ''' <param name="img">The image to be resized. If the image already has the size then it is not changed.</param>
    ''' <param name="blnTransparent">Should the image have a transparent background</param>
    ''' <returns>The resized image</returns>
    ''' <remarks></remarks>
    Public Shared Function GetThumb(ByVal size As Integer, ByRef img As Image, Optional ByVal blnTransparent As Boolean = False) As Image
        ' Draws img centred on a size x size canvas, letterboxed to keep its ratio; 400 x 300 into
        ' 100 is drawn 100 x 75 at (0, 12). Nothing, or an image already size x size, is returned
        ' unchanged as the same instance.
        ClsGlobal.gStatus = "clsGrafics.GetThumb Start"
        If img Is Nothing OrElse img.Size = New Size(size, size) Then
            Return img
        End If

        Dim format As System.Drawing.Imaging.PixelFormat
        Dim NewHeight As Integer
        Dim NewWidth As Integer

        ' 32-bit ARGB is needed both for a transparent background and because indexed formats
        ' cannot back a Graphics object.
        If blnTransparent = True OrElse _
        System.Enum.GetName(GetType(System.Drawing.Imaging.PixelFormat), img.PixelFormat).ToLower.IndexOf("indexed") <> -1 Then
            format = Imaging.PixelFormat.Format32bppArgb
        Else
            format = img.PixelFormat
        End If

        Dim outImg As Bitmap = New Bitmap(size, size, format)
        Dim g As Graphics = Graphics.FromImage(outImg)
        Try
            ' Without blnTransparent the background is not cleared before drawing.
            If blnTransparent = True Then g.Clear(System.Drawing.Color.Transparent)
            Dim iAspectRation As Double = CType(img.Width / img.Height, Double)


            If iAspectRation > 1 Then
                NewWidth = size
                NewHeight = CInt(size / iAspectRation)
            Else
                NewWidth = CInt(size * iAspectRation)
                NewHeight = size
            End If
            g.DrawImage(img, CInt((size - NewWidth) / 2), CInt((size - NewHeight) / 2) _
                , NewWidth, NewHeight)
            Return outImg
        Finally
            If g IsNot Nothing Then
                g.Dispose()
            End If
        End Try
    End Function

    Public Shared Function GetImageRawThumb(ByVal F As String, ByRef ptmpPath As String) As Image
        ' Uses the shared ThumbSize as the requested size.
        Return GetImageRawThumb(F, ptmpPath, ThumbSize)
    End Function

    Public Shared Function GetImageRawThumb(ByVal F As String, ByRef ptmpPath As String, ByVal pThumbSize As Integer) As Image
        ClsGlobal.gStatus = "clsGrafics.GetImageRawThumb Start"
        ' A new clsGetImgThumbRaw is made per call; its Dispose releases nothing beyond setting a
        ' flag.
        Using RawThumb As New clsGetImgThumbRaw()
            Return RawThumb.GetImageRawThumb(F, ptmpPath, pThumbSize)
        End Using
    End Function

    ''' <summary>
    ''' Produces a RAW file's thumbnail by running the external converter, or reuses a saved
    ''' thumbnail when one is current. If the converter leaves no file, it retries once with a fresh
    ''' temp path. When the second attempt also fails, it returns the DELETE resource image.
    ''' </summary>
    Public Class clsGetImgThumbRaw
        Implements IDisposable

        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private Const ClassName As String = "clsGetImgThumbRaw"

        Public Function GetImageRawThumb(ByVal F As String, ByRef ptmpPath As String, ByVal pThumbSize As Integer) As Image
            ClsGlobal.gStatus = ClassName & ".GetImageRawThumb Start"
            Dim cmd As String

            Dim myProcess As Process = Nothing
            Dim RetryCount As Integer

            Dim ThumbIsValid As Boolean
            Dim tmp As Image = Nothing
            Dim sTmpPath As String = Nothing

            RetryCount = 0

            Do

                ' The converter's path is checked on every pass. Without the converter, the DELETE
                ' resource image is returned.
                If Not File.Exists(RawProgram) Then
                    Return My.Resources.DELETE
                End If
                If Not ThumbsFast Then
                    cmd = RawCommand
                Else
                    cmd = RawFastCommand
                End If
                ' The output path is chosen once and is replaced only by the retry branch below.
                ' With SaveRawThumbs, img.nef at size 160 is written as img_Thumb160.jpg in the
                ' same folder.
                If String.IsNullOrEmpty(sTmpPath) Then
                    If Not SaveRawThumbs Then

                        sTmpPath = ClsGlobal.getTmpFile(F, ".jpg", "", False)
                    Else
                        ' Saved thumbs sit next to the RAW file and carry the requested thumb size
                        ' in their name. A read-only folder falls back to a temp file.
                        sTmpPath = IO.Path.Combine(IO.Path.GetDirectoryName(F), IO.Path.GetFileNameWithoutExtension(F) & "_Thumb" & pThumbSize & ".jpg")
                        Dim di As New IO.DirectoryInfo(IO.Path.GetDirectoryName(sTmpPath))
                        If (di.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                            sTmpPath = ClsGlobal.getTmpFile(F, ".jpg", "", False)
                        End If
                    End If
                End If
                ' A saved thumbnail is reused only if it is non-empty and not older than the RAW
                ' file. If loading it fails, it is deleted below and regenerated. ptmpPath is set
                ' to an empty string because the saved file is kept.
                If SaveRawThumbs AndAlso IO.File.Exists(sTmpPath) AndAlso My.Computer.FileSystem.GetFileInfo(sTmpPath).Length > 0 AndAlso _
                My.Computer.FileSystem.GetFileInfo(sTmpPath).LastWriteTime >= My.Computer.FileSystem.GetFileInfo(F).LastWriteTime Then
                    Try
                        tmp = Image.FromFile(sTmpPath)

                        ptmpPath = ""
                        ThumbIsValid = True
                    Catch
                        ThumbIsValid = False
                        tmp = Nothing
                    End Try
                End If
                If ThumbIsValid Then Exit Do
                ' A stale or unreadable file is removed first, so finding the file after the
                ' converter exits means this run wrote it.
                If IO.File.Exists(sTmpPath) Then My.Computer.FileSystem.DeleteFile(sTmpPath)

                ' cmd was reloaded from the template on this pass, so the tokens are still present
                ' on a retry.
                cmd = cmd.Replace("$Size", CStr(pThumbSize))
                cmd = cmd.Replace("$RAWFiles", """" & F & """")
                cmd = cmd.Replace("$Thumb", """" & sTmpPath & """")

                ClsGlobal.gStatus = ClassName & ".GetImageRawThumb Start " & clsGrafics.RawProgram & " cmd: " & cmd
                If myProcess IsNot Nothing Then myProcess.Dispose()
                myProcess = New Process
                With myProcess.StartInfo
                    .FileName = clsGrafics.RawProgram
                    .Arguments = cmd

                    .CreateNoWindow = True
                    .UseShellExecute = False
                    .WindowStyle = ProcessWindowStyle.Hidden
                    .RedirectStandardError = True
                    ' Both output streams are redirected so their text can be logged and shown
                    ' when no thumbnail appears.
                    .RedirectStandardOutput = True

                End With
                myProcess.Start()
                Dim Errors As StreamReader = myProcess.StandardError
                Dim Outs As StreamReader = myProcess.StandardOutput
                ' Both streams are read to the end before the wait, so the 15-second timeout
                ' starts only after the converter has closed them.
                ' Standard error is read on a pool thread while standard output is read here.
                Dim readErr As Func(Of String) = AddressOf Errors.ReadToEnd
                ' Draining both pipes at the same time keeps the converter from stalling on a full
                ' pipe buffer while this thread waits on the other one.
                Dim errResult As IAsyncResult = readErr.BeginInvoke(Nothing, Nothing)
                Dim output As String = Outs.ReadToEnd()
                Dim err As String = readErr.EndInvoke(errResult)
                If myProcess.WaitForExit(15000) Then
                    err &= Errors.ReadToEnd()
                    output &= Outs.ReadToEnd()
                    ClsGlobal.gStatus = ClassName & ".GetImageRawThumb" & clsGrafics.RawProgram & " completed: " & vbCrLf & err & vbCrLf & output
                    If IO.File.Exists(sTmpPath) Then
                        ' Image.FromFile keeps the file open until the image is disposed. ptmpPath
                        ' receives the temp path only when thumbnails are not saved, which leaves
                        ' that file to the caller; a saved thumbnail yields an empty string.
                        tmp = Image.FromFile(sTmpPath)

                        If Not SaveRawThumbs Then
                            ptmpPath = sTmpPath
                        Else
                            ptmpPath = ""
                        End If
                        Exit Do
                    Else
                        ' On the first missing output, the loop retries with a new temp path from
                        ' getTmpFile. On the second, it logs, tells the user (adding details when
                        ' gDebug is set) and returns the DELETE image.
                        If RetryCount > 0 Then
                            If ClsGlobal.gDebug Then
                                Dim di As New IO.DirectoryInfo(IO.Path.GetDirectoryName(sTmpPath))
                                If (di.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                                    MsgBox("Directory of tmppath " & sTmpPath & " is READ ONLY!")
                                End If
                                MsgBox("Thumbnail not found RawProgram " & clsGrafics.RawProgram & " cmd: " & cmd & vbCrLf & "Error: " & err & vbCrLf & "Out: " & output)
                            End If
                            ClsGlobal.gLog.WriteEntry("clsGetImgThumbRaw.GetImageRawThumb Thumb not found: " & sTmpPath & " RAWProgram: " & clsGrafics.RawProgram & " cmd: " & cmd & vbCrLf & err & vbCrLf & output)
                            MsgBox(String.Format(ClsGlobal.GetLang("ThumbNotFound", "Die Miniaturansicht für {0} wurde nicht gefunden", "general"), F))
                            tmp = My.Resources.DELETE
                            Exit Do
                        Else
                            RetryCount += 1
                            sTmpPath = ClsGlobal.getTmpFile(F, ".jpg", "", True)
                        End If

                    End If
                Else
                    ' On a timeout the converter is killed, logged and reported, and Nothing is
                    ' returned rather than the DELETE image.
                    tmp = Nothing
                    myProcess.Kill()
                    ClsGlobal.gStatus = ClassName & ".GetImageRawThumb" & clsGrafics.RawProgram & " timeout: " & vbCrLf & err & vbCrLf & output
                    ClsGlobal.gLog.WriteEntry(RawProgram & " timeout: " & err & vbCrLf & output)
                    MsgBox(String.Format(ClsGlobal.GetLang("CouldNotCreateRawThumbfor", "Miniaturansicht für {0} konnte nicht generiert werden!", "general"), F))
                    Exit Do
                End If
            Loop
            If myProcess IsNot Nothing Then myProcess.Dispose()
            ClsGlobal.gStatus = ClassName & ".GetImageRawThumb Finished"
            Return tmp
        End Function
        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Nothing is held that needs releasing; the flag only records that Dispose ran.
            If Not Me.disposedValue Then
                If disposing Then
                End If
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
    ''' Places img centred on a size x size canvas. An image that still fits after multiplying by
    ''' fakt is enlarged by exactly fakt; one that does not is fitted to size, keeping its ratio. A
    ''' 16 x 16 icon with size 48 and fakt 2 is drawn 32 x 32 at (8, 8); with fakt 4 it would be 64
    ''' wide, so it is fitted to 48 x 48. An image already size x size is returned as the same
    ''' instance.
    ''' </summary>
    Public Shared Function GetIcon(ByVal size As Integer, ByRef img As Image, Optional ByVal fakt As Integer = 1) As Image

        ClsGlobal.gStatus = "clsGrafics.GetThumb Start"
        If img.Size = New Size(size, size) Then
            Return img
        End If

        Dim newimg As Bitmap
        Dim g As Graphics
        Dim format As System.Drawing.Imaging.PixelFormat
        Dim newwidth As Integer
        Dim newheight As Integer

        If System.Enum.GetName(GetType(System.Drawing.Imaging.PixelFormat), img.PixelFormat).ToLower.IndexOf("indexed") <> -1 Then
            format = Imaging.PixelFormat.Format32bppArgb
        Else
            format = img.PixelFormat
        End If

        newimg = New Bitmap(size, size, format)
        g = Graphics.FromImage(newimg)

        Dim ratio_image As Double = img.Width / img.Height


        If img.Width * fakt > size OrElse img.Height * fakt > size Then
            If ratio_image > 1 Then
                newwidth = size
                newheight = CInt(size / ratio_image)
            Else
                newwidth = CInt(size * ratio_image)
                newheight = size
            End If
        Else
            newwidth = img.Width * fakt
            newheight = img.Height * fakt
        End If
        g.DrawImage(img, CInt((size - newwidth) / 2), CInt((size - newheight) / 2) _
            , newwidth, newheight)
        g.Dispose()
        Return newimg
    End Function


    ''' <summary>
    ''' Works like GetThumb but scales through Image.GetThumbnailImage, which uses a thumbnail
    ''' embedded in the file when there is one. If that call fails, it falls back to GetThumb. An
    ''' image already size x size is copied, and the copy is also stored into the caller's ByRef
    ''' variable. A zero width or height returns Nothing.
    ''' </summary>
    Public Shared Function GetThumbFastFromImg(ByVal Size As Integer, ByRef img As Image, Optional ByVal blnTransparent As Boolean = False) As Image
        ClsGlobal.gStatus = "clsGrafics.GetThumbFastFromImg Start"
        Dim NewHeight As Integer
        Dim NewWidth As Integer
        Try
            If img Is Nothing OrElse img.Size = New Size(Size, Size) Then
                If img IsNot Nothing Then
                    img = New Bitmap(img)
                End If
                Return img
            End If
            If img.Width = 0 OrElse img.Height = 0 Then Return Nothing
        Catch ex As Exception
            ClsGlobal.gStatus = "clsGrafics.GetThumbFastFromImg Invalid Picture!"
            clsErrorHandling.HandleError(ex, "clsGrafics.GetThumbFastFromImg")
        End Try
        Dim outimg As Bitmap
        Dim g As Graphics

        Dim format As System.Drawing.Imaging.PixelFormat
        Dim iAspectRation As Double
        If blnTransparent = True OrElse _
        System.Enum.GetName(GetType(System.Drawing.Imaging.PixelFormat), img.PixelFormat).ToLower.IndexOf("indexed") <> -1 Then
            format = Imaging.PixelFormat.Format32bppArgb
        Else
            format = img.PixelFormat
        End If
        ClsGlobal.gStatus = "clsGrafics.GetThumbFastFromImg Resizing Image"
        outimg = New Bitmap(Size, Size, format)
        Try
            g = Graphics.FromImage(outimg)
            Try
                If blnTransparent = True Then g.Clear(System.Drawing.Color.Transparent)
                Dim newimage As Image
                Dim ret As Image
                iAspectRation = CType(img.Width / img.Height, Double)

                If iAspectRation > 1 Then
                    NewWidth = Size
                    NewHeight = CInt(Size / iAspectRation)
                Else
                    NewWidth = CInt(Size * iAspectRation)
                    NewHeight = Size
                End If
                ' Each side is at least 10 pixels, so very wide or tall images still give a
                ' visible strip. A 5000 x 100 image at 96 would be 96 x 2 and is raised to 96 x
                ' 10.
                If NewHeight < 10 Then NewHeight = 10
                If NewWidth < 10 Then NewWidth = 10
                Try
                    newimage = img.GetThumbnailImage(NewWidth, NewHeight, Nothing, Nothing)
                    g.DrawImage(newimage, CInt((Size - NewWidth) / 2), CInt((Size - NewHeight) / 2) _
                        , NewWidth, NewHeight)
                    newimage.Dispose()
                    ret = outimg
                Catch ex As Exception
                    ret = Nothing
                End Try

                If ret Is Nothing Then
                    ret = GetThumb(Size, img, False)
                End If
                Return ret
            Finally
                If g IsNot Nothing Then g.Dispose()
            End Try
        Catch ex As System.OutOfMemoryException
            Return outimg
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "clsGrafics.GetThumbFastFromImg")
            Return outimg
        End Try
    End Function


    ''' <summary>
    ''' Creates a tumbnail from a File, with no check if the File is really a picture. If the file is a jpg, march will try to use the embedded 
    ''' thumbnail with the is stored within the file.
    ''' </summary>
    ''' <param name="Size">The Size (sidelength) of the thumbnail</param>
    ''' <param name="path">The full path to the image</param>
    ''' <param name="LVItem">if a reference for a listviewitem is given then march  will try to read the size of the original image</param>
    ''' <param name="blnTransparent">Should the thumbnail have a transparent background?</param>
    ''' <returns>the thumbnail of the image</returns>
    ''' <remarks></remarks>
    Public Shared Function GetThumbnailFast(ByVal Size As Integer, ByVal path As String, Optional ByRef LVItem As ListViewItem = Nothing, Optional ByVal blnTransparent As Boolean = False) As Image
        ClsGlobal.gStatus = "clsGrafics.GetThumbnailFast Start"
        ' An empty path throws before the Try, so that case reaches the caller. Every later
        ' failure returns the DELETE resource image and is logged at Information level.
        If String.IsNullOrEmpty(path) Then Throw New ApplicationException("Path is empty or nothing!")

        Try
            Dim Ext As String = IO.Path.GetExtension(path).ToLower
            If Not String.IsNullOrEmpty(Ext) Then
                ' Only the listed extensions are loaded, matched on the lowercased extension with
                ' the same dot rule as hasPictureFiles but without RAW. A name with no extension
                ' is still tried.
                If ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm.".IndexOf(Ext & ".") = -1 Then
                    Return Nothing
                End If
            End If

            Dim ret As Image
            ' FileShare.ReadWrite lets the file be read while another process has it open for
            ' writing.
            Using stream As Stream = New FileStream(path.Trim(), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                ' Image data is not validated on load, and embedded colour profiles are applied
                ' only when UseEmbeddedColorProfile is set. SetLVItemProps receives the full image
                ' size and the file length; with no LVItem it returns at once.
                Using img As Image = Image.FromStream(stream, UseEmbeddedColorProfile, False)
                    SetLVItemProps(LVItem, Nothing, img.Size, stream.Length, Nothing, -1, False, False)
                    ret = GetThumbFastFromImg(Size, img, blnTransparent)
                End Using
                stream.Close()
            End Using
            Return ret
        Catch ex As Exception
            Dim ret As Image = My.Resources.DELETE
            Try
                ClsGlobal.gLog.WriteException(ex, TraceEventType.Information, "GethumNailFastError Loading file " & path)
            Catch
            End Try
            Return ret
        End Try

    End Function
    ''' <summary>
    ''' Predicate that matches a property ID against SearchedPropID.
    ''' </summary>
    Public Shared Function FindPropIndex(ByVal ID As Integer) As Boolean
        If ID = SearchedPropID Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Saves pic as JPEG with the Transformation encoder parameter set to Value. When a property
    ''' item is passed, its value becomes the two bytes BitConverter gives for Int16 1, and it is
    ''' set on pic first. Failures there are ignored so the save still runs.
    ''' </summary>
    Public Shared Sub RotateJPG(ByRef pic As Image, ByVal FileName As String, ByVal Value As Imaging.EncoderValue, Optional ByVal BakUpFileName As String = "", Optional ByRef p As System.Drawing.Imaging.PropertyItem = Nothing)
        Dim TransformationEncoder As System.Drawing.Imaging.Encoder = Encoder.Transformation
        Dim myEncoderParameters As New EncoderParameters(1)

        Dim jgpEncoder As ImageCodecInfo = GetEncoderInfo("image/jpeg")
        Dim myEncoderParameter As New EncoderParameter(TransformationEncoder, CType(Value, Int64))

        myEncoderParameters.Param(0) = myEncoderParameter
        If p IsNot Nothing Then
            Try
                p.Value = BitConverter.GetBytes(CType(1, Int16))
                SetImgPropertyItem(pic, p)
            Catch
            End Try
        End If
        pic.Save(FileName, jgpEncoder, myEncoderParameters)

    End Sub
    ''' <summary>
    ''' Same as RotateJPG, except the encoder is chosen from FileName's extension by GetEncoderByExt
    ''' and errors from setting the property item are not caught.
    ''' </summary>
    Public Shared Sub RotateImg(ByRef pic As Image, ByVal FileName As String, ByVal Value As Imaging.EncoderValue, Optional ByVal BakUpFileName As String = "", Optional ByRef RotationProp As System.Drawing.Imaging.PropertyItem = Nothing)
        ClsGlobal.gStatus = "clsGrafics.RotateImg Start"
        Dim TransformationEncoder As System.Drawing.Imaging.Encoder = Encoder.Transformation
        Dim myEncoderParameters As New EncoderParameters(1)
        Dim jgpEncoder As ImageCodecInfo = GetEncoderByExt(IO.Path.GetExtension(FileName))
        Dim myEncoderParameter As New EncoderParameter(TransformationEncoder, CType(Value, Int64))

        myEncoderParameters.Param(0) = myEncoderParameter
        If RotationProp IsNot Nothing Then
            RotationProp.Value = BitConverter.GetBytes(CType(1, Int16))
            SetImgPropertyItem(pic, RotationProp)
        End If

        ClsGlobal.gStatus = "clsGrafics.RotateImg Save file " & FileName & " CodecInfo " & jgpEncoder.ToString & " Parms " & myEncoderParameter.ToString
        pic.Save(FileName, jgpEncoder, myEncoderParameters)

    End Sub


    ''' <summary>
    ''' Encodes img as JPEG into memory, whatever its source format, one call at a time through the
    ''' Static semaphore. Any encoding error is swallowed and a zero-length array is returned.
    ''' </summary>
    Public Shared Function ImageToByte(ByVal img As Image) As Byte()
        Dim ByteImage() As Byte
        Static d As New System.Threading.Semaphore(1, ClsGlobal.gmaxThreadCount + 2)
        Try
            d.WaitOne()
            ReDim ByteImage(-1)
            Try
                Using stream As MemoryStream = New MemoryStream()
                    img.Save(CType(stream, IO.Stream), System.Drawing.Imaging.ImageFormat.Jpeg)
                    ByteImage = stream.ToArray()
                    stream.Close()
                End Using
            Catch
            End Try
            Return ByteImage
        Finally
            d.Release()
        End Try

    End Function

    ''' <summary>
    ''' An image loaded from a stream needs that stream for its lifetime. The loaded image is
    ''' therefore copied to a new Bitmap, with its EXIF properties through clsExif.Copy, and both
    ''' the original and the stream are then disposed.
    ''' </summary>
    Public Shared Function ImageFROMByte(ByVal byteArray() As Byte) As Image

        Using stream As New IO.MemoryStream(byteArray.Length)
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Position = 0
            Using loadedImg As Image = Image.FromStream(CType(stream, IO.Stream), UseEmbeddedColorProfile)
                Dim imgCopy As New Bitmap(loadedImg)
                clsExif.Copy(loadedImg, imgCopy)
                Return imgCopy
            End Using
        End Using
    End Function

#End Region
    ''' <summary>
    ''' Draws up to Number randomly chosen pictures from folder F as a square grid onto BackImage
    ''' and returns that same, modified image. It returns Nothing when F holds no picture files.
    ''' Thumbnails come from the RAW converter, GetThumbnailFast or GetThumb, depending on the
    ''' extension and ThumbsFast.
    ''' </summary>
    Public Shared Function GetPictureFolderImage(ByVal Size As Integer, ByVal F As String, ByVal BackImage As Image, ByVal Number As Integer, ByVal Border As Integer) As Image

        ClsGlobal.gStatus = "clsGrafics.GetPictureFolderImage Start"
        Dim actPic As Integer
        Dim NumberSqrt As Integer

        Dim x As Integer
        Dim PicThumbs(Number - 1) As Image
        Dim imgItem As Image
        Dim PicExtensions As String = ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm" & If(ShowRaw = True, RawExtension, "")
        Dim ImgFiles() As String
        imgItem = GetThumb(Size, BackImage, False)
        Dim picCount As Integer

        ImgFiles = System.IO.Directory.GetFiles(F)
        Dim X3 As Integer

        Dim PicFiles As StringCollection = GetPictureFiles(ImgFiles, PicExtensions)

        If PicFiles.Count <= 0 Then Return Nothing


        If PicFiles.Count < Number Then
            Number = PicFiles.Count
        End If
        ' Adding 0.99 before Int rounds the root up for non-square counts: 5 pictures give 3 and 4
        ' give 2. Number then becomes the full grid, such as 9 slots for 5 pictures, of which only
        ' 5 are filled.
        NumberSqrt = CInt(Int(Math.Sqrt(Number) + 0.99))

        Number = CInt(NumberSqrt ^ 2)
        ReDim PicThumbs(Number - 1)
        Dim pRND() As Integer = New Integer(Number) {}
        Dim RND As Integer
        ' Example: Size 256, Number 4 (grid side 2) and Border 4 give 256 \ 2 - (2 x 8) \ 4 = 128
        ' - 4 = 124 pixels per thumbnail.
        Dim PicThumbSize As Integer = Size \ NumberSqrt - ((NumberSqrt * (Border * 2)) \ Number)
        ClsGlobal.gStatus = "clsGrafics.GetPictureFolderImage Found PicFiles: " & PicFiles.Count
        ' Picks random indices from 1 to Count. pRND remembers those already used, and its unused
        ' zero entries never match because indices start at 1. actPic counts every draw; after ten
        ' times the file count, the loop stops with fewer thumbnails.
        While picCount < Number AndAlso picCount < PicFiles.Count
            'IT IS TO AVOID THAT march has hangs up if a jpg can not be displayed
            'AND NO THumb is Found
            actPic += 1
            If actPic > PicFiles.Count * 10 Then Exit While

            RND = CInt(Int(Microsoft.VisualBasic.VBMath.Rnd(1) * PicFiles.Count)) + 1
            ClsGlobal.gStatus = "clsGrafics.GetPictureFolderImage RANDOMIZING iRND = " & RND

            Dim PicName As String = PicFiles.Item(RND - 1)
            If Array.IndexOf(pRND, RND) = -1 Then
                ClsGlobal.gStatus = "clsGrafics.GetPictureFolderImage Found Picture " & PicName
                pRND(picCount) = RND
                ' Only an exact lowercase match with RawExtension goes through the RAW converter;
                ' the temp path it reports is not used here.
                If Path.GetExtension(PicName).ToLower = RawExtension Then
                    Dim tmp As String = ""
                    PicThumbs(picCount) = GetImageRawThumb(PicName, tmp, PicThumbSize)
                    picCount += 1
                Else
                    If clsGrafics.ThumbsFast = True Then
                        PicThumbs(picCount) = GetThumbnailFast(PicThumbSize, PicName, Nothing, True)

                        picCount += 1

                    Else
                        PicThumbs(picCount) = GetThumb(PicThumbSize, PicName, True)
                        picCount += 1
                    End If

                End If
            Else
                ClsGlobal.gStatus = "clsGrafics.GetPictureFolderImage File is already Selected " & PicName
            End If

        End While


        x = NumberSqrt - 1
        X3 = NumberSqrt - 1
        ClsGlobal.gStatus = "clsGrafics.GetPictureFolderImage Draw Images"
        ' Thumbnails are drawn straight onto the caller's BackImage, with x2 as the column and y2
        ' as the row, each offset by Border. Each thumbnail is disposed right after it is drawn.
        Dim g As Graphics = Graphics.FromImage(BackImage)
        Try
            For x2 As Integer = 0 To x
                For y2 As Integer = 0 To X3
                    actPic = (x2 * NumberSqrt) + y2

                    If PicThumbs(actPic) IsNot Nothing AndAlso actPic < Number Then
                        g.DrawImage(PicThumbs(actPic), (x2 * PicThumbSize) + Border, (y2 * PicThumbSize) + Border, PicThumbSize, PicThumbSize)

                        PicThumbs(actPic).Dispose()
                        PicThumbs(actPic) = Nothing
                    End If

                Next

            Next
        Finally
            If g IsNot Nothing Then g.Dispose()

        End Try

        Return BackImage

    End Function
    ''' <summary>
    ''' Keeps the files whose lowercased extension appears in PicExt, using the same dot-delimited
    ''' matching as hasPictureFiles, and leaves out names matched by ClsGlobal.RegExThumb. Nothing
    ''' as input returns Nothing.
    ''' </summary>
    Public Shared Function GetPictureFiles(ByVal files() As String, ByVal PicExt As String) As StringCollection

        If files Is Nothing Then Return Nothing

        Dim filelist As New StringCollection
        Dim ext As String
        ' The trailing dot lets the last extension in PicExt match as a whole.
        PicExt &= "."
        Dim s2 As String
        For Each s2 In files

            ext = Path.GetExtension(s2).ToLower
            If Not String.IsNullOrEmpty(ext) AndAlso PicExt.IndexOf(ext & ".") <> -1 AndAlso Not ClsGlobal.RegExThumb.Match(s2).Success Then
                filelist.Add(s2)
            End If
        Next

        Return filelist

    End Function

#End Region
#End Region

End Class
