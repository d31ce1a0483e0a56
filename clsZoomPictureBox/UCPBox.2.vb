' Shows an image in the inner picture box Pbox, either at a free zoom factor or fitted to the
' client area, and saves it to disk in a format picked by file extension. Setting Image goes
' through SetImage, which moves the call onto the UI thread, clears the selection, closes any held
' FileStream and computes a starting scale. Scale, Resize and pboxUpdate all lead into
' ScalePicture, which hands over to Fit while fit mode is on. Mouse-up records the selection end
' point unless full-screen mode is on. Two timers work in turn: tScroll nudges the scroll bars by
' a stored offset, then starts tScroll2, which replays the last mouse event.
Option Strict On
Option Explicit On
Imports System.Drawing.Drawing2D
Imports LibBrabeTro

Public Class UCPBox

    ''' <summary>
    ''' Carries a rectangle and an image to PicSelected handlers; the constructor takes its
    ''' arguments ByRef but only copies them into the public fields.
    ''' </summary>
    Public Class PictureSelectedEventArgs
        Inherits EventArgs
        Public r As Rectangle
        Public img As Image

        Public Sub New(ByRef pr As Rectangle, ByRef pImg As Image)
            r = pr
            img = pImg
        End Sub
    End Class

    ''' <summary>
    ''' The event arguments are passed ByRef, so a handler can replace the whole
    ''' PictureSelectedEventArgs instance the raiser holds.
    ''' </summary>
    Public Delegate Sub PicSelectedEventHandler(ByVal Sender As Object, ByRef e As PictureSelectedEventArgs)
    Public Event PicSelected As PicSelectedEventHandler

    Public Delegate Sub SelectionResetEventHandler(ByVal Sender As Object, ByVal e As System.EventArgs)
    Public Event SelectionReset As SelectionResetEventHandler

    Public Delegate Sub StartViewerEventHandler(ByVal sender As System.Object, ByVal e As System.EventArgs)
    Public Event StartViewer As StartViewerEventHandler

    Public Delegate Sub PBMouseMoveEventHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event PBMouseMove As PBMouseMoveEventHandler

    ''' <summary>
    ''' Kept equal to Pbox.SizeMode by the SizeMode property.
    ''' </summary>
    Private _SizeMode As PictureBoxSizeMode = PictureBoxSizeMode.Zoom

    ''' <summary>
    ''' Zoom factor where 1 means image pixels; SetScale and Fit overwrite it.
    ''' </summary>
    Private _Scale As Single = 1
    ''' <summary>
    ''' True after Fit and cleared by the Scale setter; while it is true, ScalePicture fits the
    ''' image instead of zooming it.
    ''' </summary>
    Private _blnFit As Boolean
    ''' <summary>
    ''' Signed offsets added to the scroll values on each tScroll tick; negative values scroll left
    ''' or up.
    ''' </summary>
    Private _SrollRight As Integer
    Private _ScrollDown As Integer

    Private _Application As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase


#Region "Selection-Stuff"


    ''' <summary>
    ''' Drag points in Pbox coordinates, since m_EndPoint is taken from the picture box's own
    ''' MouseEventArgs.
    ''' </summary>
    Private m_StartPoint As Point
    Private last_StartPoint As Point
    Private m_HoverPoint As Point
    Private m_MovePoint As Point
    Private M_SizePoint As Point
    Private m_EndPoint As Point
    Private last_EndPoint As Point

    Private Loc_x, Loc_y As Integer
    Dim r, rLast As Rectangle
    Dim rLeftUpper, rRightUpper, rMiddleUpper, rMiddleLower, rLeftLower, rRightLower As Rectangle
    Dim rMiddleLeft, rMiddleRight As Rectangle
    Private ileft, itop, iwidth, iheight As Integer

    'lediglich zum Farben festlegen.

    Private PenColor As Color

    Private _blnDontRaiseEvent As Boolean
    Private _blnSel As Boolean
    Private _dblRelation As Double

    Private _blnMove As Boolean
    Private blnMouseMove As Boolean
    Private blnMouseUp As Boolean

    Private _path As String
    ''' <summary>
    ''' Last mouse event kept so that tScroll2 can replay it after a scroll step.
    ''' </summary>
    Private LastE As MouseEventArgs

    ''' <summary>
    ''' While true, mouse-up does nothing.
    ''' </summary>
    Private _FSMode As Boolean
    ''' <summary>
    ''' Zero means unset, and the getter then turns it into 95.
    ''' </summary>
    Private _PicCompression As Long
    ''' <summary>
    ''' Stream supplied by the caller; SetImage closes it when the next image is assigned.
    ''' </summary>
    Private _Stream As System.IO.FileStream

#End Region

    Private Sub Pbox_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Pbox.DoubleClick
        RaiseEvent StartViewer(Pbox, New EventArgs)
    End Sub

    ''' <summary>
    ''' Outside full-screen mode, any button release marks the selection as finished and stops both
    ''' scroll timers. Only the left button stores the end point and sets blnMouseUp. The forced
    ''' repaint redraws the selection with the red pen.
    ''' </summary>
    Private Sub Pbox_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Pbox.MouseUp
        If Not _FSMode Then

            PenColor = Color.Red

            _blnDontRaiseEvent = False
            _blnSel = True

            If e.Button = Windows.Forms.MouseButtons.Left Then
                m_EndPoint = e.Location
                ClsGlobal.gStatus = "UCPbox_Pbox_MouseUp.MouseButtonLeft"
                blnMouseUp = True
            End If

            tScroll.Enabled = False
            tScroll2.Enabled = False
            Pbox.Invalidate(True)

        End If
    End Sub


    ''' <summary>
    ''' Builds the rectangle the same way whatever the drag direction: start (50,80) and end (10,20)
    ''' give left 10, top 20, width 40 and height 60.
    ''' </summary>
    Private Sub GetRectCoordFromStartEnd()
        ileft = System.Math.Min(m_StartPoint.X, m_EndPoint.X)
        iwidth = System.Math.Abs(m_StartPoint.X - m_EndPoint.X)
        itop = System.Math.Min(m_StartPoint.Y, m_EndPoint.Y)
        iheight = System.Math.Abs(m_StartPoint.Y - m_EndPoint.Y)
    End Sub

    Public Property Application() As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase
        Get
            Return _Application
        End Get
        Set(ByVal value As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase)
            _Application = value
        End Set
    End Property

    ''' <summary>
    ''' Setting a zoom leaves fit mode. AutoScroll comes back on only if fit mode had switched it
    ''' off, and Zoom size mode is forced before the box is resized.
    ''' </summary>
    Public Property Scale() As Single
        Get
            Return _Scale
        End Get
        Set(ByVal value As Single)
            If _blnFit Then Me.AutoScroll = True
            _blnFit = False

            _Scale = value
            SizeMode = PictureBoxSizeMode.Zoom
            ScalePicture()
        End Set
    End Property

    ''' <summary>
    ''' AutoScroll is off while the box is sized and placed, and is turned back on only if it was on
    ''' before.
    ''' </summary>
    Private Sub ScalePicture()

        Dim blnResetScroll As Boolean = False

        If Me.AutoScroll Then
            Me.AutoScroll = False
            blnResetScroll = True
        End If

        If _blnFit Then
            Fit()
            Exit Sub
        End If

        If Pbox.Image IsNot Nothing Then

            ResetSelection()

            ' Image 1000x500 at scale 0.5 gives a 500x250 picture box.
            Dim w As Integer = CInt(Pbox.Image.Width * _Scale)
            Dim h As Integer = CInt(Pbox.Image.Height * _Scale)
            Pbox.Width = w
            Pbox.Height = h

            ' A box smaller than the control is centred: client width 800 and box width 500 give
            ' Left = (800-500)\2 = 150. A larger box starts at 0 and is reached by scrolling.
            If Pbox.Width < Me.Width Then
                Pbox.Left = ((CInt(Me.ClientRectangle.Width) - CInt(Pbox.Width)) \ 2)
            Else
                Pbox.Left = 0
            End If

            If Pbox.Height < Me.Height Then
                Pbox.Top = ((CInt(Me.ClientRectangle.Height) - CInt(Pbox.Height)) \ 2)
            Else
                Pbox.Top = 0
            End If
        End If
        If blnResetScroll Then Me.AutoScroll = True
    End Sub

    ''' <summary>
    ''' Picks the smaller ratio so the whole image fits: control 800x600 and image 1600x900 give
    ''' a=0.5 and b≈0.667, so the scale is 0.5.
    ''' </summary>
    Private Sub SetScale()

        If Pbox.Image IsNot Nothing Then
            Dim a As Double = CDbl(Me.Width / Pbox.Image.Width)
            Dim b As Double = CDbl(Me.Height / Pbox.Image.Height)

            If a < b Then 'Abbildung ist breiter als hoch
                _Scale = CSng(a)
            Else
                _Scale = CSng(b)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the arrow-key scroll step to a fiftieth of the client size, e.g. 800 wide gives 16. If
    ''' the vertical result rounds to 0, the current step is kept.
    ''' </summary>
    Private Sub SetMinScroll()
        If Pbox.Image IsNot Nothing Then
            Me.HorizontalScroll.SmallChange = CInt(Me.ClientRectangle.Width / 50)
            Me.VerticalScroll.SmallChange = If(CInt(Me.ClientRectangle.Height / 50) > 0, CInt(Me.ClientRectangle.Height / 50), Me.VerticalScroll.SmallChange)
        End If
    End Sub

    ''' <summary>
    ''' Turns on fit mode and drops the selection, then picks the smaller of the two size ratios:
    ''' client 800x600 and image 400x400 give x=2 and y=1.5, so the scale is 1.5. Pbox then fills
    ''' the client area, and Zoom mode letterboxes the image inside it.
    ''' </summary>
    Public Sub Fit()
        _blnFit = True
        Me.AutoScroll = False
        ResetSelection()

        If Pbox.Image Is Nothing Then Exit Sub

        ' Entweder Breite als Faktor nehmen, oder Höhe - kleineren Faktor nehmen
        Dim x, y As Double

        x = CDbl(Me.ClientRectangle.Width) / CDbl(Pbox.Image.Width)
        y = CDbl(Me.ClientRectangle.Height) / CDbl(Pbox.Image.Height)

        SizeMode = PictureBoxSizeMode.Zoom

        If x < y Then
            _Scale = CSng(x)
        Else
            _Scale = CSng(y)
        End If

        Pbox.Bounds = Me.ClientRectangle
    End Sub

    Public Sub ResetSelectionAndRefresh()
        ResetSelection()
        Pbox.Invalidate()
    End Sub

    Public Sub pboxUpdate()
        ScalePicture()
    End Sub

    Public Property Image() As System.Drawing.Image
        Get
            Return Pbox.Image
        End Get
        Set(ByVal value As System.Drawing.Image)
            SetImage(value)
        End Set
    End Property

    'ThreadSafe InvokeThing for ImageSetting

    Public Delegate Sub SetImageCallback(ByVal img As Image)

    ''' <summary>
    ''' Called off the UI thread, it re-runs itself on the UI thread through Invoke and waits for
    ''' that call to finish.
    ''' </summary>
    Private Sub SetImage(ByVal img As Image)
        If Me.InvokeRequired Then
            Dim d As SetImageCallback = New SetImageCallback(AddressOf SetImage)
            Me.Invoke(d, New Object() {img})
        Else
            ResetSelection()
            Pbox.Image = img

            ' The held stream is released after the new image is assigned, even when img is
            ' Nothing.
            If _Stream IsNot Nothing Then
                _Stream.Close()
                _Stream.Dispose()
                _Stream = Nothing
            End If

            If img IsNot Nothing Then
                SetScale()
                SetMinScroll()
            End If
        End If
    End Sub

    Public Property SizeMode() As PictureBoxSizeMode
        Get
            Return _SizeMode
        End Get
        Set(ByVal value As PictureBoxSizeMode)
            _SizeMode = value
            Pbox.SizeMode = value
        End Set
    End Property

    ''' <summary>
    ''' Every resize lays the picture out again, so a fitted image follows the control size.
    ''' </summary>
    Private Sub ucZoomPictureBox_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ScalePicture()
    End Sub

    Public Property XYRelation() As Double
        Get
            Return _dblRelation
        End Get
        Set(ByVal value As Double)
            _dblRelation = value
        End Set
    End Property


    Public Sub New()
        InitializeComponent()
    End Sub


#Region " Image Functions "

    Private Sub UCPBox_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles Me.Scroll
        Me.Invalidate(True)
    End Sub

    ''' <summary>
    ''' Adds the offsets and clamps each scroll value to its range: value 90, maximum 100 and offset
    ''' 20 give 100. The timer then stops itself and starts tScroll2, so each step is followed by
    ''' one replay.
    ''' </summary>
    Private Sub tScroll_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tScroll.Tick

        If Me.HorizontalScroll.Value + _SrollRight > Me.HorizontalScroll.Maximum Then
            Me.HorizontalScroll.Value = Me.HorizontalScroll.Maximum
        ElseIf Me.HorizontalScroll.Value + _SrollRight < Me.HorizontalScroll.Minimum Then
            Me.HorizontalScroll.Value = Me.HorizontalScroll.Minimum
        Else
            Me.HorizontalScroll.Value += _SrollRight
        End If

        If Me.VerticalScroll.Value + _ScrollDown > Me.VerticalScroll.Maximum Then
            Me.VerticalScroll.Value = Me.VerticalScroll.Maximum
        ElseIf Me.VerticalScroll.Value + _ScrollDown < Me.VerticalScroll.Minimum Then
            Me.VerticalScroll.Value = Me.VerticalScroll.Minimum
        Else
            Me.VerticalScroll.Value += _ScrollDown
        End If

        tScroll.Enabled = False
        tScroll2.Enabled = True
    End Sub

    ''' <summary>
    ''' Feeds the stored mouse event back into Pbox_MouseMove, so mouse-move handling runs at the
    ''' new scroll position without the mouse moving; the timer fires once.
    ''' </summary>
    Private Sub tScroll2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tScroll2.Tick
        If LastE IsNot Nothing Then Pbox_MouseMove(sender, LastE)
        tScroll2.Enabled = False
    End Sub


    Public Property Stream() As System.IO.FileStream
        Get
            Return _Stream
        End Get
        Set(ByVal value As System.IO.FileStream)
            _Stream = value
        End Set
    End Property


    Public Overrides Property Anchor() As AnchorStyles
        Get
            Return MyBase.Anchor
        End Get
        Set(ByVal value As AnchorStyles)
            MyBase.Anchor = value
        End Set
    End Property

    ''' <summary>
    ''' An unset value of 0 becomes 95, which Save passes as the JPEG quality.
    ''' </summary>
    Public Property PicCompression() As Long
        Get
            If _PicCompression = 0 Then _PicCompression = 95
            Return _PicCompression
        End Get
        Set(ByVal value As Long)
            _PicCompression = value
        End Set
    End Property

    Public Property path() As String
        Get
            Return _path
        End Get
        Set(ByVal Value As String)
            _path = Value
        End Set
    End Property

    Private _blnDrawCircle As Boolean
    Public Property DrawCircle() As Boolean
        Get
            Return _blnDrawCircle
        End Get
        Set(ByVal Value As Boolean)
            _blnDrawCircle = Value
        End Set
    End Property

    ''' <summary>
    ''' Entering full-screen mode first clears the selection and repaints; leaving it does neither.
    ''' </summary>
    Public Property FullScreenMode() As Boolean
        Get
            Return _FSMode
        End Get
        Set(ByVal value As Boolean)
            If value Then ResetSelectionAndRefresh()
            _FSMode = value
        End Set
    End Property

    ''' <summary>
    ''' Opens frmEdit with the same Application and returns whatever EditBitmap returns for the
    ''' current image cast to Bitmap; the form is disposed when the Using block ends.
    ''' </summary>
    Public Function Edit() As Bitmap
        Using o As New frmEdit
            o.Application = _Application
            Return o.EditBitmap(CType(Pbox.Image, Bitmap))
        End Using
    End Function

    ''' <summary>
    ''' With no file name, the image is saved back to path. The lowercased extension selects the
    ''' format, so ".JPG" counts as JPEG, and an unknown extension throws before anything is
    ''' written.
    ''' </summary>
    Sub Save(Optional ByVal FileName As String = Nothing)

        If String.IsNullOrEmpty(FileName) Then FileName = _path
        Dim EncoderParameters As System.Drawing.Imaging.EncoderParameters
        Dim Encoder_ As System.Drawing.Imaging.Encoder
        Dim EncoderParameter_ As System.Drawing.Imaging.EncoderParameter

        Dim ext As String = System.IO.Path.GetExtension(FileName).ToLower

        Dim jgpEncoder As System.Drawing.Imaging.ImageCodecInfo = Nothing
        Dim Format As System.Drawing.Imaging.ImageFormat
        Dim blnOK As Boolean

        Select Case ext
            Case ".jpg", ".jpeg", ".jpe"
                Format = Imaging.ImageFormat.Jpeg
            Case ".tif", ".tiff"
                Format = Imaging.ImageFormat.Tiff
            Case ".bmp"
                Format = Imaging.ImageFormat.Bmp
            Case ".png"
                Format = Imaging.ImageFormat.Png
            Case ".gif"
                Format = Imaging.ImageFormat.Gif
            Case ".wmf"
                Format = Imaging.ImageFormat.Wmf
            Case ".ico"
                Format = Imaging.ImageFormat.Icon
            Case Else
                Throw New ApplicationException("Unknown Image Format!")
        End Select

        EncoderParameters = Nothing
        ' Only JPEG gets an explicit encoder with a quality parameter; blnOK marks this path for
        ' the Save call below.
        If Format Is Imaging.ImageFormat.Jpeg Then
            jgpEncoder = clsGrafics.GetEncoderByExt(ext)
            If jgpEncoder Is Nothing Then
                Throw New ApplicationException("Unknown Image Format!")
            End If

            Encoder_ = Imaging.Encoder.Quality
            EncoderParameters = New Imaging.EncoderParameters(1)
            EncoderParameter_ = New Imaging.EncoderParameter(Encoder_, PicCompression)

            EncoderParameters.Param(0) = EncoderParameter_
            blnOK = True
        End If


        Try
            If Pbox.Image IsNot Nothing Then
                ' Creates the target folder if it does not exist, so the image can be saved to a
                ' new directory.
                If Not ClsGlobal.DirectoryExists(System.IO.Path.GetDirectoryName(FileName)) Then
                    System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(FileName))
                End If

                If blnOK Then
                    Pbox.Image.Save(FileName, jgpEncoder, EncoderParameters)
                Else
                    Pbox.Image.Save(FileName, Format)
                End If

                ' path changes only after a successful save, so a later Save() with no name writes
                ' to the same file.
                _path = FileName
            Else
                ' A missing image shows a message instead of throwing.
                MsgBox(ClsGlobal.GetLang("NoPicture", "Kein Bild vorhanden!", Me))
            End If
        Catch ex As Exception
            ' A failed save that left an empty file deletes it, then rethrows with the file name
            ' and the original exception inside.
            If System.IO.File.Exists(FileName) AndAlso FileLen(FileName) = 0 Then
                System.IO.File.Delete(FileName)
            End If

            Throw New ApplicationException("Error saving Image " & FileName, ex)
        End Try
    End Sub

#End Region


End Class
