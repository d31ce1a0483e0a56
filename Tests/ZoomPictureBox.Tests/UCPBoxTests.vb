' Exercises the UCPBox zoomable picture control on a real form, feeding it synthetic mouse events
' through Control's protected handlers by reflection. Host fits a 200x100 gradient into a 400x200
' client, so every picture pixel covers 2x2 client pixels and client (x, y) maps to picture (x/2,
' y/2). Gradient stores each pixel's x in red and y in green, so a crop's origin can be read back
' from its colours. The tests cover the selection event, a fixed aspect ratio, moving and
' resetting a selection, zoom scrolling, loading a file and the modal editor.
Imports System.IO
Imports System.Reflection

Public Class UCPBoxTests
    ''' <summary>A left-button drag on the inner picture box, then the paint that reports it.</summary>
    Friend Shared Sub Drag(c As Control, x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer)
        Send(c, "OnMouseDown", x1, y1)
        ' A move is sent only when the points differ, so an unmoved drag reaches the control as a
        ' plain click.
        If x1 <> x2 OrElse y1 <> y2 Then Send(c, "OnMouseMove", x2, y2)
        Send(c, "OnMouseUp", x2, y2)
        ' Refresh paints at once and DoEvents pumps what is pending, so the selection event has
        ' fired before Drag returns.
        c.Refresh()
        Application.DoEvents()
    End Sub

    Private Shared Sub Send(c As Control, method As String, x As Integer, y As Integer)
        ' The On… handlers are protected on Control, so they are found with NonPublic and
        ' Instance; Invoke still calls any override on c.
        GetType(Control).GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, New Object() {New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
    End Sub

    ''' <summary>200x100 picture whose pixel (x, y) has red x and green y.</summary>
    Friend Shared Function Gradient() As Bitmap
        Dim b As New Bitmap(200, 100)
        For x As Integer = 0 To 199
            For y As Integer = 0 To 99
                ' x up to 199 and y up to 99 both fit a colour channel.
                b.SetPixel(x, y, Color.FromArgb(x, y, 0))
            Next
        Next
        Return b
    End Function

    ''' <summary>Shown at twice its size: 400x200 client, fitted.</summary>
    Private Shared Function Host(f As Form) As UCPBox
        Dim u As New UCPBox With {.Dock = DockStyle.Fill}
        f.ClientSize = New Size(400, 200)
        f.Controls.Add(u)
        f.Show()
        ' The image is set only after Show, once the control has its docked size, so Fit scales it
        ' to the 400x200 client.
        u.Image = Gradient()
        u.Fit()
        Application.DoEvents()
        Return u
    End Function

    <Fact>
    Public Sub Selection_RaisesPicSelectedWithImageRectangleAndCrop()
        Using f As New Form
            Dim u = Host(f)
            Dim got As UCPBox.PictureSelectedEventArgs = Nothing
            AddHandler u.PicSelected, Sub(s As Object, ByRef e As UCPBox.PictureSelectedEventArgs) got = e
            ' The drag runs backwards; client x 20..120 and y 40..100 become picture (10,20) with
            ' size 50x30.
            Drag(u.Pbox, 120, 100, 20, 40)
            Assert.Equal(New Rectangle(10, 20, 50, 30), got.r)
            Assert.Equal(New Size(50, 30), got.img.Size)
            ' The crop's first pixel carries red 10 and green 20, so it starts at the rectangle's
            ' origin.
            Assert.Equal(Color.FromArgb(10, 20, 0).ToArgb, DirectCast(got.img, Bitmap).GetPixel(0, 0).ToArgb)
            ' The last pixel is (59,49), one short of the rectangle's exclusive right and bottom
            ' edges.
            Assert.Equal(Color.FromArgb(59, 49, 0).ToArgb, DirectCast(got.img, Bitmap).GetPixel(49, 29).ToArgb)
        End Using
    End Sub

    <Fact>
    Public Sub Selection_KeepsXYRelation()
        Using f As New Form
            Dim u = Host(f)
            Dim got As Rectangle
            AddHandler u.PicSelected, Sub(s As Object, ByRef e As UCPBox.PictureSelectedEventArgs) got = e.r
            ' With width twice the height, a free drag of 50x40 picture pixels is held to 50x25.
            u.XYRelation = 2
            Drag(u.Pbox, 20, 20, 120, 100)
            Assert.Equal(New Rectangle(10, 10, 50, 25), got)
        End Using
    End Sub

    <Fact>
    Public Sub DragInsideSelection_MovesItAndClickOutsideResetsIt()
        Using f As New Form
            Dim u = Host(f)
            Dim got As UCPBox.PictureSelectedEventArgs = Nothing
            Dim resets As Integer
            AddHandler u.PicSelected, Sub(s As Object, ByRef e As UCPBox.PictureSelectedEventArgs) got = e
            AddHandler u.SelectionReset, Sub(s, e) resets += 1
            Drag(u.Pbox, 20, 40, 120, 100)
            ' A drag inside the selection moves it: client offset (20,10) is picture (10,5), so
            ' (10,20) becomes (20,25) at the same size.
            Drag(u.Pbox, 50, 50, 70, 60)
            Assert.Equal(New Rectangle(20, 25, 50, 30), got.r)
            Assert.Equal(0, resets)
            ' An unmoved click at picture (150,75), outside the selection, resets it once, and the
            ' last reported arguments then hold no image.
            Drag(u.Pbox, 300, 150, 300, 150)
            Assert.Equal(1, resets)
            Assert.Null(got.img)
        End Using
    End Sub

    <Fact>
    Public Sub ZoomAfterFit_CanScroll()
        Using f As New Form
            Dim u = Host(f)
            ' At scale 4 the picture needs 800x400 client pixels, more than the 400x200 client.
            u.Scale = 4
            Assert.True(u.AutoScroll)
        End Using
    End Sub

    <Fact>
    Public Sub Load_ShowsLocalPictureAndKeepsItsStream()
        Dim file As String = Path.Combine(Path.GetTempPath(), "ucpbox_load.png")
        Gradient().Save(file, Imaging.ImageFormat.Png)
        Using f As New Form
            Dim u = Host(f)
            u.Load(file, Nothing, Nothing)
            Assert.Equal(New Size(200, 100), u.Image.Size)
            Assert.Equal(file, u.path)
            Assert.Equal(file, u.Stream.Name)
            ' The image is cleared and the form disposed before the file is deleted, because the
            ' control keeps a stream on that file.
            u.Image = Nothing
        End Using
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub Edit_BrightnessRaisesPixelValues()
        Using f As New Form
            Dim u = Host(f)
            u.Image = New Bitmap(20, 20)
            Using g = Graphics.FromImage(u.Image)
                g.Clear(Color.FromArgb(100, 100, 100))
            End Using
            ' The editor is modal: a timer works it once it is open.
            Dim t As New Timer With {.Interval = 200}
            AddHandler t.Tick, Sub()
                                   ' The timer polls until the editor is among the open forms,
                                   ' since Edit blocks while it is shown.
                                   Dim fe = Application.OpenForms("frmEdit")
                                   If fe Is Nothing Then Exit Sub
                                   t.Stop()
                                   DirectCast(fe.Controls("tbarBrightness"), TrackBar).Value = 40
                                   DirectCast(fe.Controls("btnOK"), Button).PerformClick()
                               End Sub
            t.Start()
            Dim edited As Bitmap = u.Edit()
            ' Brightness 40 lifts each channel from 100 to 140.
            Assert.Equal(Color.FromArgb(140, 140, 140).ToArgb, edited.GetPixel(5, 5).ToArgb)
            ' The control's own image is unchanged, so Edit returns a new bitmap.
            Assert.Equal(Color.FromArgb(100, 100, 100).ToArgb, DirectCast(u.Image, Bitmap).GetPixel(5, 5).ToArgb)
        End Using
    End Sub
End Class
