' Shows one image inside a scrolling user control, zooms it by a scale factor or fits it to the
' client area, and lets the user drag a rectangular or circular selection with eight resize grips.
' Pbox_MouseDown decides whether a press starts a new selection, moves the current one or resizes
' it from a grip. Pbox_MouseMove updates the selection while the left button is held, and
' Pbox_MouseUp ends the drag and invalidates Pbox. The next Pbox_Paint draws the selection and
' raises PicSelected with the selection in image pixels and a cropped copy of that area. Near the
' control's edge two timers step the scroll position and replay the last mouse move, so a drag can
' reach parts of the image that are out of view.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsGrafics

Partial Public Class UCPBox
    Inherits System.Windows.Forms.UserControl

    'verwendete Klassen
    Public Class PictureSelectedEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' Set when Pbox_Paint raises PicSelected, to the selection in image pixels, already
        ''' clipped to the image bounds.
        ''' </summary>
        Public r As Rectangle
        ''' <summary>
        ''' Nothing when the selection covers at most one pixel in either direction; otherwise a new
        ''' Bitmap with a copy of that area.
        ''' </summary>
        Public img As Image

        Public Sub New(ByRef pr As Rectangle, ByRef pImg As Image)
            r = pr
            img = pImg
        End Sub
    End Class

    ''' <summary>
    ''' Raised from Pbox_Paint once per completed left-button drag, in the repaint that Pbox_MouseUp
    ''' requests.
    ''' </summary>
    Public Event PicSelected(ByVal Sender As Object, ByRef e As PictureSelectedEventArgs)
    ''' <summary>
    ''' Raised right after PicSelected when that selection held no image copy.
    ''' </summary>
    Public Event SelectionReset(ByVal Sender As Object, ByVal e As EventArgs)
    Public Event StartViewer(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Forwarded from every Pbox mouse move before any other check, also in full-screen mode and
    ''' without an image.
    ''' </summary>
    Public Event PBMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

    Private _SizeMode As PictureBoxSizeMode = PictureBoxSizeMode.Zoom
    ''' <summary>
    ''' Factor from image pixels to Pbox size used by ScalePicture; SetScale and Fit overwrite it
    ''' with the smaller of the width and height ratios.
    ''' </summary>
    Private _Scale As Single = 1.0F
    ''' <summary>
    ''' True after Fit until the Scale setter clears it; while set, ScalePicture hands over to Fit,
    ''' so a resize refits the image.
    ''' </summary>
    Private _blnFit As Boolean
    ''' <summary>
    ''' Scroll step for each tScroll tick: ScrollBorder, its negative or 0, set by Pbox_MouseMove
    ''' from the pointer's distance to each client edge.
    ''' </summary>
    Private _SrollRight, _ScrollDown As Integer
    Private _Application As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase
    Private m_StartPoint, last_StartPoint As Point
    Private m_HoverPoint As Point
    Private m_MovePoint As Point
    Private M_SizePoint As Point
    Private m_EndPoint, last_EndPoint As Point
    Private Loc_x As Integer
    Private Loc_y As Integer
    Private r As Rectangle
    Private rLast As Rectangle
    Private rLeftUpper As Rectangle
    Private rRightUpper As Rectangle
    Private rMiddleUpper As Rectangle
    Private rMiddleLower As Rectangle
    Private rLeftLower As Rectangle
    Private rRightLower As Rectangle
    Private rMiddleLeft As Rectangle
    Private rMiddleRight As Rectangle

    Private ileft As Integer
    Private itop As Integer
    Private iwidth As Integer
    Private iheight As Integer
    Private PenColor As System.Drawing.Color
    ''' <summary>
    ''' True only from an accepted left MouseDown until the next MouseUp; it lets Pbox_MouseMove
    ''' change the selection and keeps Pbox_Paint from raising events mid-drag.
    ''' </summary>
    Private _blnDontRaiseEvent As Boolean
    Private _blnSel As Boolean
    Private _dblRelation As Double
    Private _blnMove As Boolean
    Private blnMouseMove As Boolean
    ''' <summary>
    ''' Set by a left MouseUp and cleared by the next Pbox_Paint that raises the selection events,
    ''' so they fire once per drag.
    ''' </summary>
    Private blnMouseUp As Boolean
    Private _path As String
    ''' <summary>
    ''' Last left-button move, replayed by tScroll2 after an automatic scroll step.
    ''' </summary>
    Private LastE As System.Windows.Forms.MouseEventArgs
    Private _FSMode As Boolean
    Private _PicCompression As Long
    ''' <summary>
    ''' Stream the shown image was read from. It stays open because Image.FromStream needs its
    ''' stream for the image's lifetime; SetImage closes it when another image arrives.
    ''' </summary>
    Private _Stream As FileStream
    Private _blnDrawCircle As Boolean

    Public Delegate Sub SetImageCallback(ByVal img As Image)

#Region "Porperties"
    Public Overrides Property Anchor() As System.Windows.Forms.AnchorStyles
        Set(value As System.Windows.Forms.AnchorStyles)
            MyBase.Anchor = value
        End Set
        Get
            Return MyBase.Anchor
        End Get
    End Property

    Public Property Stream() As FileStream
        Set(ByVal value As FileStream)
            _Stream = value
        End Set

        Get
            Return _Stream
        End Get
    End Property

    Public Property XYRelation() As Double
        Set(ByVal Value As Double)
            _dblRelation = Value
        End Set
        Get
            Return _dblRelation
        End Get
    End Property
    Public Property PicCompression() As Long
        Set(ByVal Value As Long)
            _PicCompression = Value
        End Set
        Get
            ' A value of 0 means unset and becomes 95 on first read; Save passes this value as the
            ' JPEG quality encoder parameter.
            If _PicCompression = 0 Then
                _PicCompression = 95
            End If
            Return _PicCompression
        End Get
    End Property

    Public Property path() As String
        Get
            Return _path
        End Get
        Set(ByVal Value As String)
            _path = Value
            'Sets the path member variable 
        End Set
    End Property

    Public Property DrawCircle() As Boolean
        Set(ByVal Value As Boolean)
            _blnDrawCircle = Value
            'Sets the circle drawing mode
        End Set
        Get
            Return _blnDrawCircle
        End Get
    End Property

    Public Property FullScreenMode() As Boolean
        Set(ByVal Value As Boolean)
            ' Entering full-screen mode drops the selection, since the Pbox mouse handlers ignore
            ' input while the mode is on.
            If Value = True Then ResetSelectionAndRefresh()
            _FSMode = Value
        End Set
        Get
            Return _FSMode
        End Get
    End Property

    Public Function Edit() As Bitmap
        ' The Using disposes the form after EditBitmap returns. The CType needs the shown image to
        ' be a Bitmap or Nothing.
        Using frm As New frmEdit
            frm.Application = _Application
            Return frm.EditBitmap(CType(Pbox.Image, Bitmap))
        End Using
    End Function

    Public Sub Save(Optional ByVal FileName As String = vbNullString)
        Dim strExt As String
        Dim imageCI As ImageCodecInfo
        Dim params As EncoderParameters
        Dim enc1 As Encoder
        Dim ep1 As EncoderParameter
        Dim blnJpeg As Boolean

        ' Without a name, the image goes back to the path it was last loaded from or saved to.
        If String.IsNullOrEmpty(FileName) Then
            FileName = _path
        End If
        ' The lowercased extension picks the format, so Photo.JPG and photo.jpe both select JPEG;
        ' any other extension throws before anything is written.
        strExt = System.IO.Path.GetExtension(FileName).ToLower()

        imageCI = Nothing
        params = Nothing

        Dim ImageFormat As System.Drawing.Imaging.ImageFormat

        Select Case strExt

            Case ".jpg", ".jpeg", ".jpe"
                ImageFormat = System.Drawing.Imaging.ImageFormat.Jpeg
            Case ".tif", ".tiff"
                ImageFormat = System.Drawing.Imaging.ImageFormat.Tiff
            Case ".bmp"
                ImageFormat = System.Drawing.Imaging.ImageFormat.Bmp
            Case ".png"
                ImageFormat = System.Drawing.Imaging.ImageFormat.Png
            Case ".gif"
                ImageFormat = System.Drawing.Imaging.ImageFormat.Gif
            Case ".wmf"
                ImageFormat = System.Drawing.Imaging.ImageFormat.Wmf
            Case ".ico"
                ImageFormat = System.Drawing.Imaging.ImageFormat.Icon
            Case Else
                Throw New System.ApplicationException("Unknown Image Format!")
        End Select

        ' Formats without an installed encoder cannot be written in their own format.
        If Array.Find(ImageCodecInfo.GetImageEncoders(), Function(c) c.FormatID = ImageFormat.Guid) Is Nothing Then
            Throw New System.ApplicationException("Unknown Image Format!")
        End If

        ' Only JPEG is written through an encoder with parameters, so PicCompression affects JPEG
        ' files alone.
        If ImageFormat Is System.Drawing.Imaging.ImageFormat.Jpeg Then
            imageCI = clsGrafics.GetEncoderByExt(strExt)
            If imageCI Is Nothing Then
                Throw New System.ApplicationException("Unknown Image Format!")
            End If

            enc1 = System.Drawing.Imaging.Encoder.Quality
            params = New EncoderParameters(1)

            ep1 = New EncoderParameter(enc1, PicCompression)
            params.Param(0) = ep1
            blnJpeg = True
        End If

        Try
            If Pbox.Image IsNot Nothing Then
                ' Missing folders in the target path are created before writing.
                If DirectoryExists(System.IO.Path.GetDirectoryName(FileName)) = False Then
                    System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(FileName))
                End If
                If blnJpeg Then
                    Pbox.Image.Save(FileName, imageCI, params)
                Else
                    Pbox.Image.Save(FileName, ImageFormat)
                End If

                ' Only a successful write updates the path, so a later Save without a name reuses
                ' this file.
                _path = FileName
            Else
                MsgBox(GetLang("NoPicture", "Kein Bild vorhanden!", Me))
            End If
        Catch ex As Exception
            ' A failed write can leave an empty file behind. That file is deleted, and the error
            ' is rethrown wrapped with the file name.
            If File.Exists(FileName) AndAlso FileLen(FileName) = 0 Then File.Delete(FileName)
            Throw New System.ApplicationException("Error saving Image " + FileName, ex)
        End Try

    End Sub

    Private Sub Pbox_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Pbox.DoubleClick

        ' The picture box itself, not this control, is passed as the sender.
        RaiseEvent StartViewer(Pbox, New EventArgs)

    End Sub
#End Region
    Private Sub Pbox_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Pbox.MouseUp
        ' For any button the pen turns red and event raising is enabled again, but only a left
        ' release sets blnMouseUp, which Pbox_Paint needs before it raises the selection events.
        If _FSMode = True Then Exit Sub

        PenColor = Color.Red
        _blnDontRaiseEvent = False
        _blnSel = True

        If e.Button = MouseButtons.Left Then
            m_EndPoint = e.Location
            gStatus = "UCPbox_Pbox_MouseUp.MouseButtonLeft"

            blnMouseUp = True
        End If

        ' Stopping both timers ends any automatic scrolling started during the drag.
        tScroll.Enabled = False
        tScroll2.Enabled = False

        Pbox.Invalidate(True)

    End Sub

    ''' <summary>
    ''' Normalises the two drag points to a top-left corner and a positive size; e.g. start (50,40)
    ''' and end (20,90) give left 20, top 40, width 30, height 50.
    ''' </summary>
    Private Sub GetRectCoordFromStartEnd()
        ileft = Math.Min(m_StartPoint.X, m_EndPoint.X)
        iwidth = Math.Abs(m_StartPoint.X - m_EndPoint.X)
        itop = Math.Min(m_StartPoint.Y, m_EndPoint.Y)
        iheight = Math.Abs(m_StartPoint.Y - m_EndPoint.Y)
    End Sub
    Public Property Application() As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase
        Get
            Return _Application
        End Get
        Set(ByVal Value As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase)
            _Application = Value
        End Set
    End Property

    Public Property Scale() As Single
        Set(ByVal Value As Single)
            ' Fit mode is cleared first. Otherwise ScalePicture would call Fit and the new scale
            ' would be ignored. Fit switched scrolling off; a zoom needs it back.
            If _blnFit Then AutoScroll = True
            _blnFit = False
            _Scale = Value
            SizeMode = PictureBoxSizeMode.Zoom
            ScalePicture()
        End Set
        Get
            Return _Scale
        End Get
    End Property

    Private Sub ScalePicture()
        Dim newWidth As Integer
        Dim newHeight As Integer
        Dim blnDidSet As Boolean = False

        ' Scrolling is off while Pbox is resized and placed, and comes back at the end only if it
        ' was on before; the Fit branch returns early and leaves it off, as Fit does.
        If Me.AutoScroll Then
            Me.AutoScroll = False
            blnDidSet = True
        End If

        If _blnFit Then
            Fit()
            Exit Sub
        End If
        If Not Pbox.Image Is Nothing Then
            ' A size change moves Pbox coordinates, so the old selection would no longer match the
            ' image.
            ResetSelection()
            ' E.g. an 800x600 image at scale 0.5 gives a 400x300 Pbox; in a 1000-pixel-wide client
            ' its left edge goes to (1000-400)\2 = 300, centring it, while a wider Pbox starts at
            ' 0 and scrolls.
            newWidth = Pbox.Image.Width * _Scale
            newHeight = Pbox.Image.Height * _Scale
            Pbox.Width = newWidth
            Pbox.Height = newHeight
            If Pbox.Width < Me.Width Then
                Pbox.Left = (ClientRectangle.Width - Pbox.Width) \ 2
            Else
                Pbox.Left = 0
            End If
            If Pbox.Height < Me.Height Then
                Pbox.Top = (ClientRectangle.Height - Pbox.Height) \ 2
            Else
                Pbox.Top = 0
            End If
        End If
        If blnDidSet Then
            Me.AutoScroll = True
        End If
    End Sub
    ''' <summary>
    ''' Picks the scale at which the whole image fits: a 1000x500 control and a 2000x500 image give
    ''' ratios 0.5 and 1, so 0.5. Only _Scale is stored; a later ScalePicture applies it.
    ''' </summary>
    Private Sub SetScale()
        Dim ScaleWidth As Double
        Dim ScaleHeight As Double

        If Pbox.Image Is Nothing Then Exit Sub
        ScaleWidth = Me.Width / Pbox.Image.Width
        ScaleHeight = Me.Height / Pbox.Image.Height
        If ScaleWidth < ScaleHeight Then
            _Scale = ScaleWidth
        Else
            _Scale = ScaleHeight
        End If
    End Sub
    Private Sub SetMinScroll()

        If Not Pbox.Image Is Nothing Then
            ' One small step is a fiftieth of the client size, e.g. 12 for 600 pixels. The
            ' vertical step keeps its old value when CInt rounds to 0, i.e. for heights of 25
            ' pixels or less.
            HorizontalScroll.SmallChange = (ClientRectangle.Width / 50)
            VerticalScroll.SmallChange = If(CInt(ClientRectangle.Height / 50) > 0, CInt(ClientRectangle.Height / 50), VerticalScroll.SmallChange)
        End If

    End Sub
    ''' <summary>
    ''' Pbox fills the client area and PictureBox Zoom mode does the letterboxing; _Scale only
    ''' records the effective factor. Fit mode stays on until the Scale setter clears it, so each
    ''' resize refits through ScalePicture.
    ''' </summary>
    Public Sub Fit()
        Dim ScaleWidth As Double
        Dim ScaleHeight As Double
        ' The flag is set even with no image, so a picture shown later is fitted on the next
        ' ScalePicture.
        _blnFit = True
        AutoScroll = False
        ResetSelection()
        If Pbox.Image Is Nothing Then Exit Sub
        ScaleWidth = ClientRectangle.Width / Pbox.Image.Width
        ScaleHeight = ClientRectangle.Height / Pbox.Image.Height
        SizeMode = PictureBoxSizeMode.Zoom
        If ScaleWidth < ScaleHeight Then
            _Scale = ScaleWidth
        Else
            _Scale = ScaleHeight
        End If
        Pbox.Bounds = ClientRectangle
    End Sub

    Public Sub ResetSelectionAndRefresh()
        ResetSelection()
        ' ResetSelection only clears state; the invalidate removes the old selection from the
        ' screen.
        Pbox.Invalidate()
    End Sub

    Public Sub pboxUpdate()

        ScalePicture()

    End Sub

    Public Property Image() As Image
        Set(ByVal Value As Image)
            SetImage(Value)
        End Set
        Get
            Return Pbox.Image
        End Get
    End Property

    Private Sub SetImage(ByVal img As Image)
        ' Calls from other threads are passed to the UI thread with Invoke, which waits until
        ' SetImage has run there.
        If Me.InvokeRequired Then
            Dim d As New SetImageCallback(AddressOf SetImage)
            Me.Invoke(d, New Object() {img})
        Else
            ResetSelection()
            ' The new image is assigned before the old stream is closed, so the image that
            ' depended on that stream is no longer shown when it closes.
            Pbox.Image = img
            If Not _Stream Is Nothing Then
                _Stream.Close()
                _Stream.Dispose()
                _Stream = Nothing
            End If
            If Not img Is Nothing Then
                ' Only _Scale and the scroll steps are set here; Pbox is resized by a later
                ' ScalePicture, as Load does.
                SetScale()
                SetMinScroll()
            End If
        End If
    End Sub

    Public Property SizeMode() As PictureBoxSizeMode
        Get
            Return _SizeMode
        End Get
        Set(ByVal Value As PictureBoxSizeMode)
            _SizeMode = Value
            ' Pbox's mode is what GetImageRect reads to map selections to image pixels.
            Pbox.SizeMode = Value
        End Set
    End Property

    ''' <summary>
    ''' A resize recentres Pbox at the current scale or, in Fit mode, refits the image.
    ''' </summary>
    Private Sub ucZoomPictureBox_Resize(ByVal sender As Object, ByVal e As EventArgs) _
      Handles MyBase.Resize
        'The resize event handler
        ScalePicture()

    End Sub

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' These three handlers are attached here rather than with Handles; tScroll2_Tick also
        ' calls Pbox_MouseMove directly.
        AddHandler Pbox.Paint, AddressOf Pbox_Paint
        AddHandler Pbox.MouseMove, AddressOf Pbox_MouseMove
        AddHandler Pbox.MouseDown, AddressOf Pbox_MouseDown
    End Sub

    Private Sub UCPBox_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles Me.Scroll
        ' Repaints child controls too, so the selection is redrawn at the scrolled position.
        Invalidate(True)
    End Sub

    Private Sub tScroll_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tScroll.Tick

        ' Each scroll bar moves by one step, clamped to its range: Value 90, Maximum 100 and step
        ' 20 give 100.
        If HorizontalScroll.Value + _SrollRight > HorizontalScroll.Maximum Then
            HorizontalScroll.Value = HorizontalScroll.Maximum
        ElseIf HorizontalScroll.Value + _SrollRight < HorizontalScroll.Minimum Then
            HorizontalScroll.Value = HorizontalScroll.Minimum
        Else
            HorizontalScroll.Value += _SrollRight
        End If
        If VerticalScroll.Value + _ScrollDown > VerticalScroll.Maximum Then
            VerticalScroll.Value = VerticalScroll.Maximum
        ElseIf VerticalScroll.Value + _ScrollDown < VerticalScroll.Minimum Then
            VerticalScroll.Value = VerticalScroll.Minimum
        Else
            VerticalScroll.Value += _ScrollDown
        End If
        ' tScroll2 replays the last move so the selection follows into the newly visible area;
        ' that move re-enables tScroll while the pointer stays near an edge, so scrolling repeats
        ' until the pointer leaves the border or the button is released.
        tScroll.Enabled = False
        tScroll2.Enabled = True


    End Sub

    Private Sub tScroll2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tScroll2.Tick
        If Not LastE Is Nothing Then
            Pbox_MouseMove(sender, LastE)

        End If
        tScroll2.Enabled = False
    End Sub

#Region "Selection"
    Private _blnSize As Boolean
    Private _SizeLockX, _SizeLockY As Boolean
    ''' <summary>
    ''' Grips are 6-pixel squares centred on the selection's corners and edge midpoints.
    ''' </summary>
    Private Const GripSize As Integer = 6
    ''' <summary>
    ''' Width of the band along each client edge that starts automatic scrolling, and also the size
    ''' of one scroll step.
    ''' </summary>
    Private Const ScrollBorder As Integer = 20

    ''' <summary>
    ''' Clears the selection and its grips. It raises no event: its callers clear their own state.
    ''' </summary>
    Public Sub ResetSelection()
        ' Clearing r before SetGrips makes it empty all eight grips.
        r = Rectangle.Empty
        rLast = Rectangle.Empty
        SetGrips()
        _blnSel = False
        _blnMove = False
        _blnSize = False
        blnMouseUp = False
        m_StartPoint = Point.Empty
        m_EndPoint = Point.Empty
    End Sub

    ''' <summary>
    ''' Shows a local picture (kept open in Stream) or one from an FTP or WebDAV server.
    ''' </summary>
    Public Shadows Sub Load(ByVal path As String, Optional ByVal LVItem As ListViewItem = Nothing, Optional ByVal ftpProps As clsFTPWebDav.FTPProps = Nothing)
        Dim img As Image
        Dim fs As FileStream = Nothing
        ' A downloaded image has no local stream, so fs stays Nothing and the stored stream is
        ' cleared.
        If ftpProps IsNot Nothing Then
            img = clsFTPWebDav.DownloadImage(ftpProps)
        Else
            ' Sharing read-write and delete lets other programs change or remove the file while it
            ' stays open here.
            fs = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            img = Drawing.Image.FromStream(fs, clsGrafics.UseEmbeddedColorProfile)
        End If
        ' SetImage closes the previous stream, so the new one is kept only afterwards.
        SetImage(img)
        _Stream = fs
        _path = path
        ScalePicture()
    End Sub

    ''' <summary>
    ''' The area of Pbox where its image is drawn, for the current SizeMode.
    ''' </summary>
    Private Function GetImageRect() As RectangleF
        Dim img As Image = Pbox.Image
        If img Is Nothing Then Return RectangleF.Empty
        Dim cs As Size = Pbox.ClientSize
        ' Follows how PictureBox places its image. Zoom example: a 400x300 client and an 800x400
        ' image give s = min(0.5, 0.75) = 0.5, so a 400x200 area at (0, 50).
        Select Case Pbox.SizeMode
            Case PictureBoxSizeMode.Zoom
                Dim s As Single = Math.Min(CSng(cs.Width / img.Width), CSng(cs.Height / img.Height))
                Return New RectangleF((cs.Width - img.Width * s) / 2, (cs.Height - img.Height * s) / 2, img.Width * s, img.Height * s)
            Case PictureBoxSizeMode.StretchImage
                Return New RectangleF(0, 0, cs.Width, cs.Height)
            Case PictureBoxSizeMode.CenterImage
                Return New RectangleF((cs.Width - img.Width) \ 2, (cs.Height - img.Height) \ 2, img.Width, img.Height)
            Case Else
                ' Normal and AutoSize draw the image at its own size from the top-left corner.
                Return New RectangleF(0, 0, img.Width, img.Height)
        End Select
    End Function

    ''' <summary>
    ''' The selection in pixels of the image.
    ''' </summary>
    Private Function GetImageSelection() As Rectangle
        Dim ir As RectangleF = GetImageRect()
        ' An area with no width or height means no image or a zero-size Pbox, so Pbox.Image below
        ' is never Nothing.
        If ir.Width <= 0 OrElse ir.Height <= 0 OrElse r.IsEmpty Then Return Rectangle.Empty
        ' Continuing the Zoom example, fx = fy = 2, and r = (100,100,50,50) maps to x 200..300 and
        ' y (100-50)*2 = 100..200, i.e. (200,100,100,100); Intersect then cuts off anything
        ' outside the image.
        Dim fx As Double = Pbox.Image.Width / ir.Width
        Dim fy As Double = Pbox.Image.Height / ir.Height
        Dim x1 As Integer = CInt(Math.Round((r.Left - ir.X) * fx))
        Dim y1 As Integer = CInt(Math.Round((r.Top - ir.Y) * fy))
        Dim x2 As Integer = CInt(Math.Round((r.Right - ir.X) * fx))
        Dim y2 As Integer = CInt(Math.Round((r.Bottom - ir.Y) * fy))
        Return Rectangle.Intersect(Rectangle.FromLTRB(x1, y1, x2, y2), New Rectangle(0, 0, Pbox.Image.Width, Pbox.Image.Height))
    End Function

    Private Sub SetGrips()
        If r.IsEmpty Then
            rLeftUpper = Rectangle.Empty : rRightUpper = Rectangle.Empty : rMiddleUpper = Rectangle.Empty : rMiddleLower = Rectangle.Empty
            rLeftLower = Rectangle.Empty : rRightLower = Rectangle.Empty : rMiddleLeft = Rectangle.Empty : rMiddleRight = Rectangle.Empty
            Exit Sub
        End If
        ' E.g. r = (10,10,100,50) gives h = 3, rLeftUpper = (7,7,6,6) and rMiddleUpper =
        ' (57,7,6,6).
        Dim h As Integer = GripSize \ 2
        Dim xm As Integer = r.Left + r.Width \ 2
        Dim ym As Integer = r.Top + r.Height \ 2
        rLeftUpper = New Rectangle(r.Left - h, r.Top - h, GripSize, GripSize)
        rRightUpper = New Rectangle(r.Right - h, r.Top - h, GripSize, GripSize)
        rMiddleUpper = New Rectangle(xm - h, r.Top - h, GripSize, GripSize)
        rMiddleLower = New Rectangle(xm - h, r.Bottom - h, GripSize, GripSize)
        rLeftLower = New Rectangle(r.Left - h, r.Bottom - h, GripSize, GripSize)
        rRightLower = New Rectangle(r.Right - h, r.Bottom - h, GripSize, GripSize)
        rMiddleLeft = New Rectangle(r.Left - h, ym - h, GripSize, GripSize)
        rMiddleRight = New Rectangle(r.Right - h, ym - h, GripSize, GripSize)
    End Sub

    ''' <summary>
    ''' Builds r from m_StartPoint and m_EndPoint: square for a circle, else kept at XYRelation
    ''' (long side / short side) when that is set, and clipped to the image.
    ''' </summary>
    Private Sub SetSelectionFromPoints()
        GetRectCoordFromStartEnd()
        If _blnDrawCircle Then
            iwidth = Math.Max(iwidth, iheight)
            iheight = iwidth
        ElseIf _dblRelation > 0 Then
            ' The longer side follows the mouse and the shorter one is derived: a 200x80 drag with
            ' XYRelation 1.5 becomes 200x133.
            If iwidth >= iheight Then
                iheight = CInt(iwidth / _dblRelation)
            Else
                iwidth = CInt(iheight / _dblRelation)
            End If
        End If
        ' The selection grows away from the start point in the direction of the drag.
        If m_EndPoint.X < m_StartPoint.X Then ileft = m_StartPoint.X - iwidth
        If m_EndPoint.Y < m_StartPoint.Y Then itop = m_StartPoint.Y - iheight
        ' A drag completely outside the image area yields an empty r, so no selection or grips are
        ' drawn.
        r = Rectangle.Intersect(New Rectangle(ileft, itop, iwidth, iheight), Rectangle.Round(GetImageRect()))
    End Sub

    Private Sub Pbox_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Only a left press on a shown image outside full-screen mode starts anything; other
        ' presses leave the state untouched.
        If _FSMode OrElse e.Button <> MouseButtons.Left OrElse Pbox.Image Is Nothing Then Exit Sub
        blnMouseUp = False
        _blnMove = False
        _blnSize = False
        _SizeLockX = False
        _SizeLockY = False
        If Not r.IsEmpty Then
            ' A grip resizes from the opposite corner or edge; inside the selection it is moved.
            If rLeftUpper.Contains(e.Location) Then
                ' m_StartPoint becomes the fixed opposite corner and M_SizePoint the grabbed one.
                m_StartPoint = New Point(r.Right, r.Bottom) : M_SizePoint = New Point(r.Left, r.Top) : _blnSize = True
            ElseIf rRightUpper.Contains(e.Location) Then
                m_StartPoint = New Point(r.Left, r.Bottom) : M_SizePoint = New Point(r.Right, r.Top) : _blnSize = True
            ElseIf rLeftLower.Contains(e.Location) Then
                m_StartPoint = New Point(r.Right, r.Top) : M_SizePoint = New Point(r.Left, r.Bottom) : _blnSize = True
            ElseIf rRightLower.Contains(e.Location) Then
                m_StartPoint = New Point(r.Left, r.Top) : M_SizePoint = New Point(r.Right, r.Bottom) : _blnSize = True
            ElseIf rMiddleUpper.Contains(e.Location) Then
                ' Edge grips also use a corner pair but lock X at the far side, so only the height
                ' follows the mouse.
                m_StartPoint = New Point(r.Left, r.Bottom) : M_SizePoint = New Point(r.Right, r.Top) : _blnSize = True : _SizeLockX = True
            ElseIf rMiddleLower.Contains(e.Location) Then
                m_StartPoint = New Point(r.Left, r.Top) : M_SizePoint = New Point(r.Right, r.Bottom) : _blnSize = True : _SizeLockX = True
            ElseIf rMiddleLeft.Contains(e.Location) Then
                ' Here Y is locked instead, so only the width follows the mouse.
                m_StartPoint = New Point(r.Right, r.Top) : M_SizePoint = New Point(r.Left, r.Bottom) : _blnSize = True : _SizeLockY = True
            ElseIf rMiddleRight.Contains(e.Location) Then
                m_StartPoint = New Point(r.Left, r.Top) : M_SizePoint = New Point(r.Right, r.Bottom) : _blnSize = True : _SizeLockY = True
            ElseIf r.Contains(e.Location) Then
                _blnMove = True
                m_MovePoint = e.Location
                ' rLast keeps the rectangle as it was when the move began; each MouseMove offsets
                ' it by the total travel since m_MovePoint.
                rLast = r
            End If
        End If
        If Not _blnMove AndAlso Not _blnSize Then
            ' A new selection starts here; the old one is dropped.
            ResetSelection()
            m_StartPoint = e.Location
        End If
        ' No event is raised while the mouse is down; Pbox_MouseUp clears this again.
        _blnDontRaiseEvent = True
        ' For a resize the end point starts at the grabbed corner, so the rectangle is unchanged
        ' until the mouse moves.
        m_EndPoint = If(_blnSize, M_SizePoint, e.Location)
        ' The selection is drawn white while dragging and red again after MouseUp.
        PenColor = Color.White
    End Sub

    Private Sub Pbox_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        RaiseEvent PBMouseMove(sender, e)
        If _FSMode OrElse Pbox.Image Is Nothing Then Exit Sub
        m_HoverPoint = e.Location
        ' Without the left button only the cursor changes, tested in the same order as
        ' Pbox_MouseDown, so the cursor matches what a press would do.
        If e.Button <> MouseButtons.Left Then
            If rLeftUpper.Contains(e.Location) OrElse rRightLower.Contains(e.Location) Then
                Pbox.Cursor = Cursors.SizeNWSE
            ElseIf rRightUpper.Contains(e.Location) OrElse rLeftLower.Contains(e.Location) Then
                Pbox.Cursor = Cursors.SizeNESW
            ElseIf rMiddleUpper.Contains(e.Location) OrElse rMiddleLower.Contains(e.Location) Then
                Pbox.Cursor = Cursors.SizeNS
            ElseIf rMiddleLeft.Contains(e.Location) OrElse rMiddleRight.Contains(e.Location) Then
                Pbox.Cursor = Cursors.SizeWE
            ElseIf r.Contains(e.Location) Then
                Pbox.Cursor = Cursors.SizeAll
            Else
                Pbox.Cursor = Cursors.Default
            End If
            Exit Sub
        End If
        ' Left-button moves count only during a drag that Pbox_MouseDown accepted.
        If Not _blnDontRaiseEvent Then Exit Sub
        LastE = e
        blnMouseMove = True

        ' Near an edge of the visible area the view scrolls; tScroll2 then replays this move.
        Dim p As Point = Me.PointToClient(Pbox.PointToScreen(e.Location))
        _SrollRight = If(p.X > ClientSize.Width - ScrollBorder, ScrollBorder, If(p.X < ScrollBorder, -ScrollBorder, 0))
        _ScrollDown = If(p.Y > ClientSize.Height - ScrollBorder, ScrollBorder, If(p.Y < ScrollBorder, -ScrollBorder, 0))
        ' Automatic scrolling needs AutoScroll, which Fit switches off.
        If AutoScroll AndAlso (_SrollRight <> 0 OrElse _ScrollDown <> 0) Then tScroll.Enabled = True

        If _blnMove Then
            Dim ir As Rectangle = Rectangle.Round(GetImageRect())
            ' The moved rectangle keeps its size and is clamped inside the image area: with the
            ' image at (0,50,400,200) and rLast at x 300, width 80, a 50-pixel move right asks for
            ' 350 but stops at 400-80 = 320.
            Dim x As Integer = Math.Max(ir.Left, Math.Min(ir.Right - rLast.Width, rLast.X + e.X - m_MovePoint.X))
            Dim y As Integer = Math.Max(ir.Top, Math.Min(ir.Bottom - rLast.Height, rLast.Y + e.Y - m_MovePoint.Y))
            r = New Rectangle(x, y, rLast.Width, rLast.Height)
        Else
            m_EndPoint = New Point(If(_SizeLockX, M_SizePoint.X, e.X), If(_SizeLockY, M_SizePoint.Y, e.Y))
            SetSelectionFromPoints()
        End If
        SetGrips()
        Pbox.Invalidate()
    End Sub

    ''' <summary>
    ''' Draws the selection (rectangle or circle) with its grips. After a mouse-up it raises
    ''' PicSelected with the selection in image pixels and a copy of that part of the image; a
    ''' mouse-up that leaves no area (the user clears the selection) raises SelectionReset too.
    ''' </summary>
    Private Sub Pbox_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        If Not r.IsEmpty Then
            ' PenColor is Empty before the first press, so red is used then.
            Using pen As New Pen(If(PenColor.IsEmpty, Color.Red, PenColor))
                pen.DashStyle = Drawing2D.DashStyle.Dash
                ' A circle is drawn together with its bounding rectangle.
                If _blnDrawCircle Then e.Graphics.DrawEllipse(pen, r)
                e.Graphics.DrawRectangle(pen, r)
            End Using
            For Each g As Rectangle In New Rectangle() {rLeftUpper, rRightUpper, rMiddleUpper, rMiddleLower, rLeftLower, rRightLower, rMiddleLeft, rMiddleRight}
                e.Graphics.FillRectangle(Brushes.White, g)
                e.Graphics.DrawRectangle(Pens.Black, g)
            Next
        End If
        ' Runs only in the first repaint after a left MouseUp; clearing blnMouseUp here keeps
        ' later repaints from raising the events again.
        If blnMouseUp AndAlso Not _blnDontRaiseEvent Then
            blnMouseUp = False
            _blnMove = False
            _blnSize = False
            Dim ri As Rectangle = GetImageSelection()
            Dim img As Image = Nothing
            ' A selection of at most one image pixel in either direction, e.g. from a plain click,
            ' gets no copy.
            If ri.Width > 1 AndAlso ri.Height > 1 Then
                img = New Bitmap(ri.Width, ri.Height)
                Using g As Graphics = Graphics.FromImage(img)
                    ' Copies the selected source pixels 1:1 into the new bitmap, which goes to the
                    ' event receivers; this control keeps no reference to it.
                    g.DrawImage(Pbox.Image, New Rectangle(0, 0, ri.Width, ri.Height), ri, GraphicsUnit.Pixel)
                End Using
            End If
            RaiseEvent PicSelected(Me, New PictureSelectedEventArgs(ri, img))
            If img Is Nothing Then RaiseEvent SelectionReset(Me, EventArgs.Empty)
        End If
    End Sub
#End Region
End Class
