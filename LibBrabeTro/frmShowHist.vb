' Shows a bitmap's red, green, blue and grey histograms as translucent bars and lets the user drag
' the low and high ends of a black range line over them. ShowHist builds the histogram, keeps the
' bitmap plus its own copy, and shows the form. MouseDown records the press point and the current
' range in StartHC, MouseMove moves one end by the drag distance, and MouseUp applies the final
' position. Paint draws from h and hc, so h must be set through ShowHist before the first paint.
Imports System.Drawing
Imports System.Windows.Forms

Public Class frmShowHist

#Region "Member"

    Private h As Histogram
    ''' <summary>
    ''' hc holds the low and high tone levels being dragged; StartHC holds them as they were when
    ''' the left button went down.
    ''' </summary>
    Private hc As HistCorr
    Private StartHC As HistCorr

    ''' <summary>
    ''' An alpha of 32 makes the four channel bars translucent, so overlapping channels blend
    ''' instead of hiding each other.
    ''' </summary>
    Private cRed As Color = Color.FromArgb(32, 255, 0, 0)
    Private cGreen As Color = Color.FromArgb(32, 0, 255, 0)
    Private cBlue As Color = Color.FromArgb(32, 0, 0, 255)
    Private cGrey As Color = Color.FromArgb(32, 255, 255, 255)

    Private m_StartPoint As Point
    Private m_EndPoint As Point

    ''' <summary>
    ''' _picOrig refers to the caller's bitmap, while _PicBackup is a separate copy that this form
    ''' disposes.
    ''' </summary>
    Private _PicBackup As Bitmap
    Private _picOrig As Bitmap

#End Region

    Public Sub New()

        MyBase.New()

        ' Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Disposes any earlier backup before replacing it, so repeated calls do not leak bitmaps.
    ''' </summary>
    Public Sub ShowHist(ByRef b As Drawing.Bitmap)

        h = clsGrafics.GetHistogram(b)
        ClsGlobal.gStatus = "Hist Loaded Length: " & h.HistRed.Length
        _picOrig = b
        If _PicBackup IsNot Nothing Then _PicBackup.Dispose()
        _PicBackup = New Bitmap(b)
        Me.Show()
        Me.Invalidate()
    End Sub
    Private Sub frmShowHist_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Starts the range at the full 0–255 span.
        hc.LowValue = 0
        hc.HighValue = 255

    End Sub
    Private Sub frmShowHist_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed

        If _PicBackup IsNot Nothing Then
            _PicBackup.Dispose()
            _PicBackup = Nothing
        End If

    End Sub
    Private Sub frmShowHist_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown

        If e.Button = Windows.Forms.MouseButtons.Left Then

            m_StartPoint = e.Location
            ' Each move adds the whole drag distance to this snapshot, so small steps do not pile
            ' up rounding errors.
            StartHC = hc

        End If

    End Sub
    Private Sub frmShowHist_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove

        If e.Button = Windows.Forms.MouseButtons.Left Then
            Dim dx As Single
            Dim deltaX As Int32
            Dim newv As Int32
            ' dx is pixels per tone level; with a width of 512, dx is 2, and a 20-pixel drag moves
            ' the value by 10.
            dx = Me.ClientRectangle.Width / 256
            deltaX = e.Location.X - m_StartPoint.X
            If deltaX <> 0 Then
                ' A press in the lower half moves the low end, which sits on the bottom edge; a
                ' press in the upper half moves the high end, which sits on the top edge.
                If m_StartPoint.Y > Me.ClientRectangle.Height \ 2 Then
                    newv = StartHC.LowValue + CInt(deltaX / dx)
                    If newv > 255 Then
                        newv = 255
                    ElseIf newv < 0 Then
                        newv = 0
                    End If
                    ' Keeps low from passing high; an equal value is still allowed.
                    If newv > hc.HighValue Then
                        newv = Math.Max(hc.HighValue - 1, 0)
                    End If
                    hc.LowValue = CByte(newv)
                    Me.Invalidate()
                Else
                    newv = StartHC.HighValue + CInt(deltaX / dx)
                    If newv > 255 Then
                        newv = 255
                    ElseIf newv < 0 Then
                        newv = 0
                    End If
                    If newv < hc.LowValue Then
                        newv = Math.Min(hc.LowValue + 1, 255)
                    End If
                    hc.HighValue = CByte(newv)
                    Me.Invalidate()
                End If
            End If
        End If

    End Sub
    Private Sub frmShowHist_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp

        ' Runs the move logic once more so the release point sets the final value.
        frmShowHist_MouseMove(sender, e)

        If hc.HighValue = 0 AndAlso hc.LowValue <> 0 Then
        End If

    End Sub
    ''' <summary>
    ''' Scales the points to pixels before drawing (Px), so the pens keep their widths in pixels:
    ''' one tone level (0–255) is fScale pixels across and the tallest bar nearly fills the
    ''' height. Bars are given negative lengths so they rise from the bottom edge.
    ''' </summary>
    Private Sub frmShowHist_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

        Dim iX As Int32
        Dim fScale As Single = (Me.ClientRectangle.Width / 256)

        ' Adding 0.99 makes each pen slightly wider than one level's width, so neighbouring bars
        ' touch even when fScale is fractional.
        Dim penHistRed As New Pen(cRed, fScale + 0.99F)
        Dim penHistGreen As New Pen(cGreen, fScale + 0.99F)
        Dim penHistBlue As New Pen(cBlue, fScale + 0.99F)
        Dim penHistGrey As New Pen(cGrey, fScale + 0.99F)

        Dim penHC As New Pen(Color.Black, 3)
        ' For example, a height of 200 and a maxValue of 99 give sy = 2, so the tallest bar is 198
        ' pixels.
        Dim sy As Single = Me.ClientRectangle.Height / (h.maxValue + 1)
        Dim Px As Func(Of Single, Single, PointF) = Function(x, y) New PointF(x * fScale, Me.ClientRectangle.Height + y * sy)
        ' The range line runs along the bottom to the low level, rises to the high level at the
        ' top, then runs to the right edge.
        Dim P1 As PointF = Px(0, 0)
        Dim P2 As PointF = Px(hc.LowValue, 0)
        Dim P3 As PointF = Px(hc.HighValue, -h.maxValue)
        Dim P4 As PointF = Px(255, -h.maxValue)

        Dim arP() As PointF = {P1, P2, P3, P4}

        Dim p As Graphics
        p = e.Graphics

        p.PageUnit = GraphicsUnit.Pixel

        p.DrawLines(penHC, arP)

        For iX = 0 To 255

            'Draw red
            p.DrawLine(penHistRed, Px(iX, 0), Px(iX, -h.HistRed(iX)))
            'Draw green
            p.DrawLine(penHistGreen, Px(iX, 0), Px(iX, -h.HistGreen(iX)))
            'Draw blue
            p.DrawLine(penHistBlue, Px(iX, 0), Px(iX, -h.HistBlue(iX)))
            'Draw black
            p.DrawLine(penHistGrey, Px(iX, 0), Px(iX, -h.HistGrey(iX)))

        Next iX

        penHistRed.Dispose()
        penHistGreen.Dispose()
        penHistBlue.Dispose()
        penHistGrey.Dispose()
        penHC.Dispose()

    End Sub
    ''' <summary>
    ''' The scale depends on the client size, so every resize needs a repaint.
    ''' </summary>
    Private Sub frmShowHist_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

        Invalidate()

    End Sub


End Class
