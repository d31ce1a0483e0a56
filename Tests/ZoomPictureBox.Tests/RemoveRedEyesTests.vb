''' <summary>
''' Drives the red-eye dialog from its own Shown handler: a mouse drag on its picture box selects a
''' circle, then its buttons are clicked, and EditBitmap's result and selRect are checked. Both
''' tests fill a 100x100 picture with a colour whose red outweighs green and blue. They map picture
''' pixels to client pixels by assuming the picture is fitted and centred. The first test expects
''' only red pixels inside the circle to change, with the source left as it was; the second expects
''' Undo before OK to make EditBitmap return Nothing.
''' </summary>
Public Class RemoveRedEyesTests
    <Fact>
    Public Sub Remove_ChangesOnlyRedPixelsInsideTheCircle()
        ' The host's status bar, which EditBitmap hides when it ends.
        ClsGlobal.gStatusProgressbar = New ClsGlobal.NonErrorToolStripProgressBar(New ToolStripProgressBar())
        Dim src As New Bitmap(100, 100)
        Using g = Graphics.FromImage(src)
            g.Clear(Color.FromArgb(200, 40, 40))
        End Using
        ' A grey pixel inside the selected circle: its channels are equal, so it is not red and
        ' must come back unchanged.
        src.SetPixel(45, 40, Color.FromArgb(90, 90, 90))
        Using f As New frmRemoveRedEyes
            ' EditBitmap does not return before the form is closed, so the drag and clicks must
            ' run from Shown, after the picture box has its size.
            AddHandler f.Shown, Sub()
                                    Dim pb = DirectCast(f.Controls("pBox"), UCPBox).Pbox
                                    ' Fit scale and centring offsets, e.g. a 400x300 client gives
                                    ' s = 3, ox = 50, oy = 0.
                                    Dim s As Double = Math.Min(pb.ClientSize.Width / 100, pb.ClientSize.Height / 100)
                                    Dim ox As Double = (pb.ClientSize.Width - 100 * s) / 2, oy As Double = (pb.ClientSize.Height - 100 * s) / 2
                                    ' Picture (20,20) to (60,60) gives a selection about 40 pixels
                                    ' wide; rounding through s allows 38 to 42.
                                    UCPBoxTests.Drag(pb, CInt(ox + 20 * s), CInt(oy + 20 * s), CInt(ox + 60 * s), CInt(oy + 60 * s))
                                    DirectCast(f.Controls("btnRemove"), Button).PerformClick()
                                    DirectCast(f.Controls("btnOK"), Button).PerformClick()
                                End Sub
            Dim res As Bitmap = f.EditBitmap(src)
            Dim r As Rectangle = f.selRect
            Dim c As New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2)
            Assert.InRange(r.Width, 38, 42)
            ' A pixel five left of the centre lies inside the circle, so its red of 200 drops to
            ' 40, the level of green and blue.
            Assert.Equal(40, res.GetPixel(c.X - 5, c.Y).R)
            Assert.Equal(Color.FromArgb(90, 90, 90).ToArgb, res.GetPixel(45, 40).ToArgb)
            ' Just inside the bounding square's corner but outside the circle, the red stays at
            ' 200.
            Assert.Equal(200, res.GetPixel(r.X + 1, r.Y + 1).R)
            Assert.Equal(200, res.GetPixel(80, 80).R)
            ' The source keeps its red, so the removal worked on a copy.
            Assert.Equal(200, src.GetPixel(c.X - 5, c.Y).R)
        End Using
    End Sub

    <Fact>
    Public Sub RemoveThenUndo_ReturnsNothing()
        ClsGlobal.gStatusProgressbar = New ClsGlobal.NonErrorToolStripProgressBar(New ToolStripProgressBar())
        Dim src As New Bitmap(100, 100)
        Using g = Graphics.FromImage(src)
            g.Clear(Color.FromArgb(200, 40, 40))
        End Using
        Using f As New frmRemoveRedEyes
            AddHandler f.Shown, Sub()
                                    Dim pb = DirectCast(f.Controls("pBox"), UCPBox).Pbox
                                    Dim s As Double = Math.Min(pb.ClientSize.Width / 100, pb.ClientSize.Height / 100)
                                    Dim ox As Double = (pb.ClientSize.Width - 100 * s) / 2, oy As Double = (pb.ClientSize.Height - 100 * s) / 2
                                    UCPBoxTests.Drag(pb, CInt(ox + 20 * s), CInt(oy + 20 * s), CInt(ox + 60 * s), CInt(oy + 60 * s))
                                    DirectCast(f.Controls("btnRemove"), Button).PerformClick()
                                    ' Undo reverts the removal before OK.
                                    DirectCast(f.Controls("btnUndo"), Button).PerformClick()
                                    DirectCast(f.Controls("btnOK"), Button).PerformClick()
                                End Sub
            Assert.Null(f.EditBitmap(src))
            ' The selection survives the undo.
            Assert.InRange(f.selRect.Width, 38, 42)
        End Using
    End Sub
End Class
