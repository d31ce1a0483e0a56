''' <summary>RAW thumbnails and RAW to JPEG through clsGrafics, with RawProgram pointing at the ufraw-batch
''' stand-in of this checkout (stubs/ufraw-batch, which hands on to dcraw and ImageMagick).
''' Data/red-blue.dng is a made-up 32x24 RAW file, red at the top and blue at the bottom: an ImageMagick
''' gradient saved as TIFF, made a DNG with libtiff's tiffset (Photometric 34892 LinearRaw, DNGVersion 1.4.0.0, AsShotNeutral 1 1 1).</summary>
Public Class RawTests
    Implements IDisposable

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath, "raw-" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' The saved thumbnail in the reuse test is named after this base name, followed by "_Thumb16".
    ''' </summary>
    Private ReadOnly raw As String = Path.Combine(dir, "IMG 0001.dng")

    Public Sub New()
        ' The RAW sample is copied from the Data folder next to the test assembly.
        Dim bin As String = Path.GetDirectoryName(GetType(RawTests).Assembly.Location)
        Directory.CreateDirectory(dir)
        File.Copy(Path.Combine(bin, "Data", "red-blue.dng"), raw)
        ClsGlobal.gNoMsgBox = True
        ' Walks five folders up from the test binaries to reach the stubs folder.
        clsGrafics.RawProgram = Path.GetFullPath(Path.Combine(bin, "..", "..", "..", "..", "..", "stubs", "ufraw-batch", "ufraw-batch"))
        ' The defaults of frmMain's settings RawCommand and RawFastCommand.
        clsGrafics.RawCommand = "--wb=camera --base-curve=camera --curve=linear --exposure=auto --size=$Size --out-type=jpeg --output=$Thumb $RAWFiles"
        ' The fast command is the full command with --embedded-image placed in front.
        clsGrafics.RawFastCommand = "--embedded-image " & clsGrafics.RawCommand
        clsGrafics.ThumbsFast = False
        clsGrafics.SaveRawThumbs = False
        ' 16 matches the size passed to every call, so the 32x24 RAW gives a 16x12 picture.
        clsGrafics.ThumbSize = 16
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' Checks the middle column: the top row must be mostly red and the bottom row mostly blue,
    ''' with loose limits to allow for JPEG drift.
    ''' </summary>
    Private Shared Sub AssertRedOverBlue(img As Image)
        Using b As New Bitmap(img)
            Assert.Equal(New Size(16, 12), b.Size)
            Assert.True(b.GetPixel(8, 0).R > 200 AndAlso b.GetPixel(8, 0).B < 60, b.GetPixel(8, 0).ToString)
            Assert.True(b.GetPixel(8, 11).B > 200 AndAlso b.GetPixel(8, 11).R < 60, b.GetPixel(8, 11).ToString)
        End Using
    End Sub

    <Fact>
    Public Sub GetImageRawThumb_ConvertsTheRawFileToATempThumbnail()
        Dim tmp As String = Nothing
        Using img As Image = clsGrafics.GetImageRawThumb(raw, tmp, 16)
            AssertRedOverBlue(img)
        End Using
        ' tmp receives the path of the temporary thumbnail, which lies outside the test folder.
        Assert.True(File.Exists(tmp))
        Assert.NotEqual(dir, Path.GetDirectoryName(tmp))
    End Sub

    <Fact>
    Public Sub GetImageRawThumb_SaveRawThumbs_ReusesTheSavedThumbOnlyWhileItIsNotOlderThanTheRaw()
        clsGrafics.SaveRawThumbs = True
        Dim saved As String = Path.Combine(dir, "IMG 0001_Thumb16.jpg")
        Using b As New Bitmap(5, 5)
            b.Save(saved, Imaging.ImageFormat.Jpeg)
        End Using
        Dim tmp As String = "unchanged"
        Using img As Image = clsGrafics.GetImageRawThumb(raw, tmp, 16)
            ' The 5x5 file is newer than the RAW, so it is returned as it is, and tmp is set to
            ' "".
            Assert.Equal(5, img.Width)
        End Using
        Assert.Equal("", tmp)
        ' Once it is one minute older than the RAW, the saved thumbnail is converted again and
        ' overwritten at 16 pixels wide.
        File.SetLastWriteTime(saved, File.GetLastWriteTime(raw).AddMinutes(-1))
        Using img As Image = clsGrafics.GetImageRawThumb(raw, tmp, 16)
            AssertRedOverBlue(img)
        End Using
        Using img As Image = Image.FromFile(saved)
            Assert.Equal(16, img.Width)
        End Using
    End Sub

    <Fact>
    Public Sub GetImageRawThumb_Fast_WithoutEmbeddedPicture_TriesTwiceThenReportsThumbNotFound()
        clsGrafics.ThumbsFast = True
        Dim shown As Integer = 0
        Dim tm As New Timer With {.Interval = 200}
        AddHandler tm.Tick, Sub()
                                For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToArray
                                    shown += 1
                                    f.Close()
                                Next
                            End Sub
        tm.Start()
        Dim tmp As String = "unchanged"
        Dim img As Image = clsGrafics.GetImageRawThumb(raw, tmp, 16)
        tm.Stop()
        ' One dialog is shown and closed by the timer. An image still comes back, tmp stays as
        ' passed, and no IMG 0001 files are left in the .tmp/RAW folder under the personal folder.
        Assert.Equal(1, shown)
        Assert.NotNull(img)
        Assert.Equal("unchanged", tmp)
        Assert.Empty(Directory.GetFiles(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), ".tmp", "RAW"), "IMG 0001*"))
    End Sub

    <Fact>
    Public Sub GetImageRawThumb_WithoutRawProgram_RunsNothing()
        clsGrafics.RawProgram = Path.Combine(dir, "ufraw-batch")
        Dim tmp As String = "unchanged"
        ' With no program at that path, an image is still returned and tmp stays untouched.
        Assert.NotNull(clsGrafics.GetImageRawThumb(raw, tmp, 16))
        Assert.Equal("unchanged", tmp)
    End Sub

    <Fact>
    Public Sub GetJPGFromRaw_WritesTheJpegInPlaceOfAnOldFile()
        Dim jpg As String = Path.Combine(dir, "out put.jpg")
        File.WriteAllText(jpg, "old")
        ' The return value is the output path, and the old text file is replaced by a real JPEG.
        Assert.Equal(jpg, clsGrafics.GetJPGFromRaw(raw, 16, jpg))
        Using img As Image = Image.FromFile(jpg)
            AssertRedOverBlue(img)
        End Using
    End Sub
End Class
