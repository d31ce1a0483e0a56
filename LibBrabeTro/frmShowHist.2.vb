''' <summary>
''' Shows the red, green, blue and grey histograms of a bitmap and lets the user drag the low and
''' high correction values, drawn as a curve over the bars. ShowHist must run before the form
''' paints, because Paint reads h, which ShowHist fills. A left-button press records the start point
''' and StartHC. Each move then applies the horizontal offset to StartHC's values and writes the
''' result into hc. Paint redraws from h and hc.
''' </summary>
Public Class frmShowHist

    ' Variables
    Private h As Histogram
    Private hc As HistCorr
    Private StartHC As HistCorr

    ''' <summary>
    ''' An alpha of 32 makes the bars translucent, so overlapping channels blend instead of hiding
    ''' each other.
    ''' </summary>
    Private cRed As Color = Color.FromArgb(32, 255, 0, 0)
    Private cGreen As Color = Color.FromArgb(32, 0, 255, 0)
    Private cBlue As Color = Color.FromArgb(32, 0, 0, 255)
    Private cGrey As Color = Color.FromArgb(32, 255, 255, 255)

    Private m_StartPoint As Point
    Private m_EndPoint As Point

    Private _PicBackup As Bitmap
    Private _picOrig As Bitmap


    Public Sub ShowHist(ByRef b As Bitmap)

        h = clsGrafics.GetHistogram(b)
        ClsGlobal.gStatus = "Hist Loaded Length: " & h.HistRed.Length
        _picOrig = b
        ' The previous backup is disposed before it is replaced, so repeated calls do not keep old
        ' bitmaps alive.
        If _PicBackup IsNot Nothing Then _PicBackup.Dispose()
        _PicBackup = New Bitmap(b)
        Me.Show()
        Me.Invalidate()
    End Sub

    Private Sub frmShowHist_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Starting at 0 to 255 spans the whole level range, so the curve begins as a straight
        ' diagonal.
        hc.LowValue = 0
        hc.HighValue = 255
    End Sub

    Private Sub frmShowHist_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            m_StartPoint = e.Location
            StartHC = hc
        End If
    End Sub

    Private Sub frmShowHist_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Dim Dx, NewValue As Integer
            Dim Scale As Single
            ' Scale is pixels per level. For example, at a width of 512, a 50-pixel drag moves the
            ' value by 25 levels.
            Scale = Me.ClientRectangle.Width / 256.0
            Dx = e.Location.X - m_StartPoint.X
            If Dx <> 0 Then
                ' A press in the lower half of the form drags the low value; a press in the upper
                ' half drags the high value.
                If m_StartPoint.Y > Me.ClientRectangle.Height \ 2 Then
                    NewValue = StartHC.LowValue + CInt(Dx / Scale)
                    If NewValue > 255 Then
                        NewValue = 255
                    ElseIf NewValue < 0 Then
                        NewValue = 0
                    End If
                    ' Low must stay below high, so an overshoot is pinned to one under high, but
                    ' never below 0.
                    If NewValue > hc.HighValue Then NewValue = Math.Max(CInt(hc.HighValue) - 1, 0)
                    hc.LowValue = CByte(NewValue)
                    Me.Invalidate()
                Else
                    NewValue = StartHC.HighValue + CInt(Dx / Scale)
                    If NewValue > 255 Then
                        NewValue = 255
                    ElseIf NewValue < 0 Then
                        NewValue = 0
                    End If
                    ' High must stay above low, so an undershoot is pinned to one over low, but
                    ' never above 255.
                    If NewValue < hc.LowValue Then NewValue = Math.Min(CInt(hc.LowValue) + 1, 255)
                    hc.HighValue = CByte(NewValue)
                    Me.Invalidate()
                End If
            End If
        End If
    End Sub

    Private Sub frmShowHist_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        ' Replaying the release position as a move applies the final offset. MouseUp reports the
        ' released button, so the left-button check still passes.
        frmShowHist_MouseMove(sender, e)
        If hc.HighValue = 0 AndAlso hc.LowValue <> 0 Then

        End If
    End Sub

    Private Sub frmShowHist_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Dim g As Graphics

        Dim rRed, rGreen, rBlue As Pen         ' The Pen
        Dim rGray As Pen
        Dim rBg As Pen                      ' The Background-Pen

        Dim RRange As Rectangle

        ' Getting the scaling factor
        Dim RHist As Single

        ' Define curve points
        Dim A, B, C, D As PointF
        Dim points() As PointF

        RRange = Me.ClientRectangle
        RHist = RRange.Width / 256.0

        ' The red pen. One level wide in world units, so bars meet without gaps
        rRed = New Pen(cRed, 1.0F)
        rGreen = New Pen(cGreen, 1.0F)
        rBlue = New Pen(cBlue, 1.0F)
        rGray = New Pen(cGrey, 1.0F)

        rBg = New Pen(Color.Black, 3.0F)

        ' Correction-Curve
        A = New PointF(0, 0)
        ' Points are in level and count units. The curve stays flat at zero up to LowValue, rises
        ' to the maximum count at HighValue, then stays flat.
        B = New PointF(hc.LowValue, 0)
        C = New PointF(hc.HighValue, -h.maxValue)
        D = New PointF(255, -h.maxValue)

        points = New PointF(3) {A, B, C, D}

        g = e.Graphics
        g.PageUnit = GraphicsUnit.Pixel
        ' The origin moves to the bottom-left corner. Because counts are negated, they draw
        ' upward.
        g.TranslateTransform(0, Me.ClientRectangle.Height)
        ' X fits 256 levels across the width, and Y fits maxValue+1 counts into the height. For
        ' example, a height of 300 with maxValue 299 gives one pixel per count.
        g.ScaleTransform(RHist, Me.ClientRectangle.Height / (h.maxValue + 1))

        ' The curve is drawn first, so the bars paint over it.
        g.DrawLines(rBg, points)

        Dim i As Integer
        For i = 0 To 255
            g.DrawLine(rRed, CSng(i), 0.0F, CSng(i), CSng(-h.HistRed(i)))
            g.DrawLine(rGreen, CSng(i), 0.0F, CSng(i), CSng(-h.HistGreen(i)))
            g.DrawLine(rBlue, CSng(i), 0.0F, CSng(i), CSng(-h.HistBlue(i)))
            g.DrawLine(rGray, CSng(i), 0.0F, CSng(i), CSng(-h.HistGrey(i)))
        Next

        rRed.Dispose()
        rGreen.Dispose()
        rBlue.Dispose()
        rGray.Dispose()
        rBg.Dispose()

    End Sub

    Private Sub frmShowHist_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' Both scale factors come from the client size, so any resize needs a repaint.
        Me.Invalidate()
    End Sub

    Private Sub frmShowHist_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        If _PicBackup IsNot Nothing Then _PicBackup.Dispose()
        _PicBackup = Nothing
    End Sub

End Class
