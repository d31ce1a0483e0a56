''' <summary>
''' clsGrafics and clsExif: thumbnails, EXIF, picture edits and histogram.
''' </summary>
Public Class GraficsTests
    Shared Function Px(b As Bitmap, x As Integer, y As Integer) As Color
        Return b.GetPixel(x, y)
    End Function

    <Fact> Public Sub Thumbs_FitTheLongerSide()
        Dim f = Path.Combine(TmpDir(), "p.jpg")
        Plain(200, 100, Color.Green).Save(f, Imaging.ImageFormat.Jpeg)
        ' Fitted and centred on a square: 64x32 from y 16.
        Using t As Bitmap = CType(clsGrafics.GetThumb(64, f, False), Bitmap)
            Assert.Equal(New Size(64, 64), t.Size)
            ' Row 5 lies in the empty band above the fitted picture, so its green stays low, while
            ' the centre is green.
            Assert.True(t.GetPixel(32, 32).G > 100 AndAlso t.GetPixel(32, 5).G < 20)
        End Using
        ' The fast thumbnail is only checked to stay within 50 on both sides.
        Using t = clsGrafics.GetThumbnailFast(50, f)
            Assert.True(t.Width <= 50 AndAlso t.Height <= 50)
        End Using
        ' A picture already of the thumbnail size comes back usable.
        Dim q = Path.Combine(Path.GetDirectoryName(f), "q.jpg")
        Plain(64, 64, Color.Green).Save(q, Imaging.ImageFormat.Jpeg)
        Using t As Bitmap = CType(clsGrafics.GetThumb(64, q, False), Bitmap)
            Assert.True(t.GetPixel(32, 32).G > 100)
        End Using
        ' The two JPEGs written above make the folder count as holding pictures.
        Assert.True(clsGrafics.hasPictureFiles(Path.GetDirectoryName(f)))
    End Sub

    <Fact> Public Sub SetLVItemProps_StoresPictureAndSizeColumns()
        Dim lvi As New ListViewItem({"a.jpg", "", "", "", "", ""}) With {.BackColor = Color.White}
        Dim img As Image = Plain(30, 20, Color.Red)
        ' 1572864 bytes is 1.5 × 1048576, shown as 1.5MB; commas are replaced so a German decimal
        ' comma matches too.
        clsGrafics.SetLVItemProps(lvi, img, img.Size, 1572864, "C:\a.jpg")
        Dim props = CType(lvi.Tag, LVItemProps)
        Assert.Same(img, props.Img)
        ' Column 1 holds the file size, column 5 the pixel size as width X height.
        Assert.Equal({"1.5MB", "30X20"}, {lvi.SubItems(1).Text.Replace(",", "."), lvi.SubItems(5).Text})
        Assert.Equal(Color.Pink.ToArgb, lvi.BackColor.ToArgb)
    End Sub

    <Fact> Public Sub Exif_IsReadFromFileAndWrittenToImage()
        ' Mono's Image.FromStream (used by Read(file)) drops EXIF, so the image comes from FromFile.
        Dim ex As New clsExif
        Using img = Image.FromFile(ExifJpeg(Path.Combine(TmpDir(), "e.jpg")))
            Dim i As Image = img
            ex.Read(i)
            Assert.Equal("Cam", ex.Make)
            ' The orientation text comes from the German tag table (EXIFD).
            Assert.Contains(ex.ExifProperties, Function(p) p.Name = "Ausrichtung" AndAlso p.Value = "Um 90° im Uhrzeigersinn gedreht")
            ' The comment is written into the image in memory and read back from it while the file
            ' is still open.
            clsExif.SetProperty(i, clsExif.ExifTag.UserComment, clsExif.GetBytes("Urlaub"), clsExif.ExifDataType.AsciiString)
            ex.Read(i)
        End Using
        Assert.Equal("Urlaub", ex.UserComment)
        ' EXIF dates separate the date parts with colons; the result must be the same moment as a
        ' Date.
        Assert.Equal(New Date(2020, 5, 17, 14, 3, 9), clsExif.DateTimeTakenToDate("2020:05:17 14:03:09"))
    End Sub

    <Fact> Public Sub Edits_ChangeThePixels()
        Dim b = Plain(20, 10, Color.FromArgb(100, 100, 100))
        ' Brightness 40 adds 40 to each channel: 100 becomes 140, checked at the far corner.
        clsGrafics.BrightNess(b, 40)
        Assert.Equal(Color.FromArgb(140, 140, 140).ToArgb, Px(b, 19, 9).ToArgb)
        ' Contrast 50 is expected to push 140, which lies above mid-grey, higher still.
        clsGrafics.Contrast(b, 50)
        Assert.True(Px(b, 0, 0).R > 140)
        ' Gamma 2 is expected to lighten the grey further.
        clsGrafics.Gamma(b, 2)
        Assert.True(Px(b, 0, 0).R > 160)
        ' AutoHist stretches the levels found (100 to 155) apart.
        Dim c As New Bitmap(56, 4, Imaging.PixelFormat.Format24bppRgb)
        For x = 0 To 55
            For y = 0 To 3 : c.SetPixel(x, y, Color.FromArgb(100 + x, 100 + x, 100 + x)) : Next
        Next
        clsGrafics.AutoHist(c, False)
        ' The first and last columns were 55 apart before; a spread of at least 56 shows the
        ' levels were stretched.
        Assert.InRange(CInt(Px(c, 55, 0).R) - Px(c, 0, 0).R, 56, 255)
    End Sub

    <Fact> Public Sub RedEyes_AreRemovedInsideTheCircleOnly()
        Dim b = Plain(40, 40, Color.FromArgb(220, 40, 40))
        ' Circle of radius 5 around (10,10): red there drops to 40, the level of green and blue,
        ' while (35,35) outside keeps 220.
        clsGrafics.RemoveRed(b, New Point(10, 10), 5)
        Assert.Equal(40, Px(b, 10, 10).R)
        Assert.Equal(220, Px(b, 35, 35).R)
    End Sub

    <Fact> Public Sub Histogram_CountsEachChannel()
        Dim b = Plain(10, 10, Color.FromArgb(10, 20, 30))
        Using g = Graphics.FromImage(b) : g.FillRectangle(Brushes.White, 0, 0, 10, 3) : End Using
        ' White rows 0 to 2 give 30 pixels of 255 in every channel; the other 70 keep red 10,
        ' green 20, blue 30.
        Dim h = clsGrafics.GetHistogram(b)
        Assert.Equal(100, h.Pixel)
        Assert.Equal(70, h.HistRed(10))
        Assert.Equal(30, h.HistBlue(255))
        ' maxValue is the largest count in any bin, here the 70 of the unchanged colour.
        Assert.Equal(70, h.maxValue)
    End Sub
End Class
