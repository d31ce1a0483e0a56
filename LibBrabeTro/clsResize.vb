' Scales an image to fit inside a square of IntSize pixels while keeping its aspect ratio. This
' happens either directly through SizeImage or as a worker via clsResize.Size, which stores
' SizedImage, sets the AutoResetEvent passed as state and then marks itself finished.
' clsThreadResize owns one clsResize and forwards its Finished flag.
Imports System
Imports System.Threading

Public Class clsThreadResize
    Private _clsResize As New clsResize
    Public Sub New()

    End Sub
    Public Property Finished() As Boolean
        Get
            Return _clsResize.Finished
        End Get
        Set(ByVal Value As Boolean)
            _clsResize.Finished = Value
        End Set
    End Property
    Public ReadOnly Property clsResize() As clsResize
        Get
            Return _clsResize
        End Get
    End Property
End Class
Public Class clsResize
    Private _finished As Boolean
    Public ImageIn As Drawing.Image
    Public SizedImage As Drawing.Image
    Public IntSize As Integer
    Property Finished() As Boolean
        Get
            Return _finished
        End Get
        Set(ByVal Value As Boolean)
            _finished = Value
        End Set
    End Property
    ''' <summary>
    ''' stateInfo must be an AutoResetEvent. Finished becomes True only after SizedImage has been
    ''' stored.
    ''' </summary>
    Public Sub Size(ByVal stateInfo As Object)
        SizedImage = SizeImage(IntSize, ImageIn)
        CType(stateInfo, AutoResetEvent).Set()
        _finished = True
    End Sub

    Public Function SizeImage(ByVal size As Integer, ByRef img As Drawing.Image) As Drawing.Image
        Dim bm As Drawing.Bitmap
        Dim gr As Drawing.Graphics
        Dim intHeight As Integer
        Dim intWidth As Integer
        Dim dblRatio As Double
        ClsGlobal.gStatus = "clsGrafics.SizeImage Start"

        Dim ImgSize As Drawing.Size = img.Size
        Dim DestSize As New Drawing.Size(size, size)
        ' An image that is already size × size is returned as the same object, so SizedImage can
        ' then be ImageIn itself.
        If ImgSize = DestSize Then Return img

        ' Landscape 4000×3000 with size 200 gives a ratio of 1.333 and a result of 200×150.
        ' Portrait 3000×4000 gives 150×200. The Double results are rounded into the Integer sizes.
        dblRatio = img.Width / img.Height
        If dblRatio > 1 Then
            intWidth = size
            intHeight = size / dblRatio
        Else
            intWidth = size * dblRatio
            intHeight = size
        End If

        ' Keeps the source pixel format, except indexed formats, which Graphics.FromImage cannot draw on.
        Dim fmt As Drawing.Imaging.PixelFormat = img.PixelFormat
        If (fmt And Drawing.Imaging.PixelFormat.Indexed) <> 0 Then fmt = Drawing.Imaging.PixelFormat.Format32bppArgb
        bm = New Drawing.Bitmap(intWidth, intHeight, fmt)
        gr = Drawing.Graphics.FromImage(bm)
        gr.DrawImage(img, 0, 0, intWidth, intHeight)
        gr.Dispose()

        ' The source and the new bitmap are both passed to clsExif.Copy before the new bitmap is
        ' returned.
        clsExif.Copy(img, CType(bm, Drawing.Image))
        Return bm
    End Function
End Class
