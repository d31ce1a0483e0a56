' Drives the main window and its viewer by invoking their event handlers by name, on small JPEGs
' written into a folder of their own for each test instance. Viewer makes any missing pictures,
' shows the folder with the first one selected, starts the viewer and checks that it shows that
' picture. A test sets Answer before a click so that its callback handles the modal windows the
' click raises; returning False leaves a window to the Yes/OK default. Dispose then hides the
' viewer and clears checks, edited images and unsaved entries, so the next test starts with an
' empty list.
Imports System.IO

''' <summary>
''' The viewer's jobs (zoom, full screen, slide show, crop, edit, histogram, red eyes, flip, auto-rotate,
''' save, properties), auto-rotate and numbering from the list, print preview, page setup and open with,
''' run from the main window as My.Application starts it (licence accepted through its dialog), on made-up
''' pictures under Xvfb. Each modal window is answered by Answer (a test sets it), else by its Yes/OK button.
''' </summary>
Public Class MainViewerTests
    Implements IDisposable, IClassFixture(Of EndOfRun)

    ''' <summary>
    ''' Each test instance gets a fresh folder next to the test assembly, named from a GUID in "N"
    ''' format (32 hex digits, no hyphens), so files never collide between tests.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetDirectoryName(GetType(MainViewerTests).Assembly.Location), "mvt" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Answer and Shown are reset here, so a callback or the recorded windows of an earlier test
    ''' cannot act on or leak into this one.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Dir)
        Answer = Nothing
        Shown.Clear()
    End Sub

    ''' <summary>
    ''' When no main window was started, there is nothing to clean up.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Answer = Nothing
        If _main Is Nothing Then Return
        ' Checked and unsaved pictures stay in the list across folders (the program's rule): drop them.
        CType(Mb(_main, "_frmViewer"), Form).Hide()
        ' File-watcher events of this test's pictures reach the hidden viewer, not the next test's.
        Pump(1500)
        ' Without this, checked items and edited images would stay in the list as unsaved pictures
        ' when the next test opens its own folder.
        For Each it As ListViewItem In CType(Mb(_main, "Listview"), ListView).Items
            it.Checked = False
            If TypeOf it.Tag Is LVItemProps Then CType(it.Tag, LVItemProps).Img = Nothing
        Next
        ' Reached late-bound through Object, since colUnsavedItems is not a member of ListView.
        CType(Mb(_main, "Listview"), Object).colUnsavedItems.Clear()
    End Sub

#Region "Helpers"
    ''' <summary>
    ''' Every click in these tests goes through here, so each one is followed by the same Pump(300)
    ''' before the next assertion.
    ''' </summary>
    Private Shared Sub Click(ByVal o As Object, ByVal name As String)
        MainHost.Click(o, name)
        Pump(300)
    End Sub

    ''' <summary>Answers a text prompt (InputBox, file dialog) with text through its first text box.</summary>
    Private Shared Function Typed(ByVal text As String) As Func(Of Form, Boolean)
        ' The callback returns True only when it has set the text and posted a click on the accept
        ' button; otherwise the window falls to the default answer.
        Return Function(f As Form)
                   ' Any TextBox anywhere in the control tree wins; only without one is the first
                   ' combo box that accepts typing (DropDown style) used.
                   Dim tb As Control = If(All(f).FirstOrDefault(Function(c) TypeOf c Is TextBox), All(f).OfType(Of ComboBox).FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown))
                   If tb Is Nothing Then Return False
                   tb.Text = text
                   ' Clicked from the dialog's own loop, not in the answering tick: a box that the click raises gets answered too.
                   If f.AcceptButton IsNot Nothing Then f.BeginInvoke(New MethodInvoker(AddressOf f.AcceptButton.PerformClick)) : Return True
                   ' The text has been set, but with no accept button the window is left to the
                   ' default Yes/OK handling.
                   Return False
               End Function
    End Function

    ''' <summary>
    ''' Flattens the tree depth-first, each control followed by all of its descendants; for example,
    ''' a form holding a panel that holds a button yields the panel, then the button. The result is
    ''' lazy and recursive.
    ''' </summary>
    Private Shared Function All(ByVal c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(All(x)))
    End Function

    Private Function MakeJpeg(ByVal name As String, ByVal w As Integer, ByVal h As Integer) As String
        Return MainHost.MakeJpeg(Dir, name, w, h)
    End Function

    Private Function Folder(ParamArray selected() As String) As ListView
        Return ShowFolder(Dir, selected)
    End Function

    ''' <summary>Opens the viewer on the first of the named pictures.</summary>
    Private Function Viewer(ParamArray names() As String) As Form
        ' Only missing files are made, at 80x60, so a picture a test has already written (such as
        ' a turned JPEG) is kept as it is.
        For Each n As String In names.Where(Function(x) Not File.Exists(Path.Combine(Dir, x)))
            MakeJpeg(n, 80, 60)
        Next
        ' Only the first name is selected; the other pictures are just present in the folder for
        ' moving forward.
        Folder(names(0))
        Click(Main(), "mnuStartViewer_Click")
        Dim v As Form = CType(Mb(Main(), "_frmViewer"), Form)
        Dim lv As Object = Mb(Main(), "Listview")
        ' The failure message carries the list's selection and item names, so a wrong start
        ' picture can be traced.
        Assert.True(Path.Combine(Dir, names(0)) = CStr(Mb(v, "PicPath")), CStr(Mb(v, "PicPath")) & " sel=" & If(lv.SelLVItem Is Nothing, "-", lv.SelLVItem.Name & " " & lv.SelLVItem.Index) & " items=" & String.Join(",", CType(lv, ListView).Items.Cast(Of ListViewItem).Select(Function(i) i.Name)) & " " & String.Join("|", Shown))
        Return v
    End Function

    ''' <summary>Waits, as a user would and for up to 10 seconds, until the viewer shows a picture other than the one given.</summary>
    Private Shared Sub WaitPast(ByVal v As Form, ByVal shown As String)
        ' The loop ends at the 10-second deadline even if the picture never changed; callers must
        ' check the result themselves.
        Dim t As Date = Now.AddSeconds(10)
        Do Until CStr(Mb(v, "PicPath")) <> shown OrElse Now > t
            Pump(100)
        Loop
    End Sub

    Private Shared Function Box(ByVal v As Form) As clsZoomPictureBox.UCPBox
        Return CType(Mb(v, "UcpB"), clsZoomPictureBox.UCPBox)
    End Function

    ''' <summary>Selects the rectangle r of the shown picture by a left-button drag over it in the box.</summary>
    Private Shared Sub SelectArea(ByVal v As Form, ByVal r As Rectangle)
        Dim pb As Control = CType(Mb(Box(v), "Pbox"), Control), img As Image = Box(v).Image
        ' The mapping assumes the box draws the picture zoomed to fit and centred. For a 400x200
        ' box and an 80x60 picture, s = min(5, 3.33) = 3.33, the offset is (66.7, 0), and the
        ' picture point (10,10) lands at (100,33).
        Dim s As Single = Math.Min(pb.ClientSize.Width / img.Width, pb.ClientSize.Height / img.Height)
        Dim o As New PointF((pb.ClientSize.Width - img.Width * s) / 2, (pb.ClientSize.Height - img.Height * s) / 2)
        ' The button goes down at the rectangle's top-left corner; move and up both use its
        ' bottom-right corner.
        For Each m As String In {"OnMouseDown", "OnMouseMove", "OnMouseUp"}
            Dim p As Point = If(m = "OnMouseDown", r.Location, New Point(r.Right, r.Bottom))
            ' Control's protected mouse methods are called through reflection, so the box's own
            ' mouse handlers run without real input.
            GetType(Control).GetMethod(m, Flags).Invoke(pb, New Object() {New MouseEventArgs(MouseButtons.Left, 1, CInt(o.X + p.X * s), CInt(o.Y + p.Y * s), 0)})
        Next
        pb.Refresh()
        Pump(300)
    End Sub

    Private Shared Function Props(ByVal v As Form) As LVItemProps
        ' Reads the tag of the viewer's selected list item, where edits are kept as Img until
        ' saved.
        Return CType(CType(Mb(v, "_SelLVItem"), ListViewItem).Tag, LVItemProps)
    End Function

    ''' <summary>Writes a JPEG whose EXIF block (APP1) holds orientation 6: the camera was turned right.</summary>
    Private Function MakeTurnedJpeg(ByVal name As String) As String
        ' Made as 80x60 so that a turn by the orientation shows up as 60x80 in the rotate tests.
        Dim f As String = MakeJpeg(name, 80, 60)
        Dim jpg As Byte() = File.ReadAllBytes(f)
        Dim app1 As Byte() = {&HFF, &HE1, 0, 34, &H45, &H78, &H69, &H66, 0, 0, &H49, &H49, &H2A, 0, 8, 0, 0, 0, 1, 0, &H12, 1, 3, 0, 1, 0, 0, 0, 6, 0, 0, 0, 0, 0, 0, 0}
        ' The APP1 block goes right after the JPEG's first two bytes, ahead of all its other
        ' segments.
        File.WriteAllBytes(f, jpg.Take(2).Concat(app1).Concat(jpg.Skip(2)).ToArray)
        Return f
    End Function
#End Region

#Region "Viewer"
    <Fact>
    Public Sub Viewer_Zoom_200PercentPlusTenThenFit()
        Dim v As Form = Viewer("a.jpg")

        ' The handler is given btnScale200 as sender, because it chooses the scale from the button
        ' that raised it.
        Run(v, "btnScale_Click", Mb(v, "btnScale200"), EventArgs.Empty)
        Assert.Equal(2.0F, Box(v).Scale)
        Click(v, "btnZoomPlus_Click")
        ' 200% plus ten percent gives 2.2, compared to 3 decimal places, and the title then shows
        ' 220%.
        Assert.Equal(2.2F, Box(v).Scale, 3)
        Assert.Contains("220%", v.Text)
        Click(v, "btnZoom_Click")
        ' The fit scale depends on the window size, so the test only checks that the scale left
        ' 2.2.
        Assert.NotEqual(2.2F, Box(v).Scale)
    End Sub

    <Fact>
    Public Sub Viewer_FullScreen_HidesMenuAndBorder_EscapeLeaves()
        Dim v As Form = Viewer("a.jpg")
        Click(v, "mnuFullScreen_Click")
        Assert.Equal(FormBorderStyle.None, v.FormBorderStyle)
        Assert.False(CType(Mb(v, "MenuStrip1"), Control).Visible)
        Run(v, "frmViewer_KeyUp", v, New KeyEventArgs(Keys.Escape))
        Assert.Equal(FormBorderStyle.Sizable, v.FormBorderStyle)
        Assert.True(CType(Mb(v, "MenuStrip1"), Control).Visible)
    End Sub

    <Fact>
    Public Sub Viewer_SlideShow_FreeValueAdvancesToNextPicture()
        Dim v As Form = Viewer("a.jpg", "b.jpg")
        ' (0.3).ToString uses the current culture's decimal separator, so the typed text parses
        ' back as 0.3 seconds, i.e. 300 ms.
        Answer = Typed((0.3).ToString)
        Click(v, "mnuSlideShowSecsFree_Click")
        Assert.Equal(300, CInt(Mb(v, "SlideShowTimerMS")))
        Assert.True(CType(Mb(v, "mnuSlideShowSecsFree"), ToolStripMenuItem).Checked)
        Click(v, "btnSlideShow_Click")
        ' Watched until the next picture shows, as a user would: a busy list can hold back the timer's tick.
        Dim t As Date = Now.AddSeconds(10)
        Do Until CStr(Mb(v, "PicPath")) = Path.Combine(Dir, "b.jpg") OrElse Now > t
            Pump(100)
        Loop
        Click(v, "btnSlideShowStop_Click")
        ' Not pinned to b.jpg: the show may already have moved on by the time it stops.
        Assert.NotEqual(Path.Combine(Dir, "a.jpg"), CStr(Mb(v, "PicPath")))
        Assert.NotEqual("", CStr(Mb(v, "PicPath")))
    End Sub

    <Fact>
    Public Sub Viewer_SlideShow_StoppedThenStartedAgain_AdvancesAgain()
        Dim v As Form = Viewer("a.jpg", "b.jpg", "c.jpg")
        Answer = Typed((0.3).ToString)
        Click(v, "mnuSlideShowSecsFree_Click")
        Click(v, "btnSlideShow_Click")
        WaitPast(v, Path.Combine(Dir, "a.jpg"))
        Click(v, "btnSlideShowStop_Click")
        ' The second start must move past the picture where the first show stopped.
        Dim stopped As String = CStr(Mb(v, "PicPath"))
        Click(v, "btnSlideShow_Click")
        WaitPast(v, stopped)
        Click(v, "btnSlideShowStop_Click")
        Assert.NotEqual(stopped, CStr(Mb(v, "PicPath")))
    End Sub

    <Fact>
    Public Sub Viewer_Rename_Cancelled_KeepsFileAndShowsNoError()
        Dim v As Form = Viewer("a.jpg")
        Answer = Function(f As Form)
                     ' Only a window with both a Cancel button and a text box, the rename prompt,
                     ' is cancelled; every other window falls to the default.
                     Dim cancel As Button = FindButton(f, DialogResult.Cancel)
                     If cancel Is Nothing OrElse Not All(f).Any(Function(c) TypeOf c Is TextBox) Then Return False
                     ' Posted so that the click runs from the dialog's own loop, not inside the
                     ' answering tick.
                     f.BeginInvoke(New MethodInvoker(AddressOf cancel.PerformClick))
                     Return True
                 End Function
        Click(v, "mnuRename_Click")
        Assert.True(File.Exists(Path.Combine(Dir, "a.jpg")))
        Assert.NotEmpty(Shown)
        ' Entries ending in ":Error" are taken as error boxes; a cancelled rename must raise none.
        Assert.False(Shown.Any(Function(s) s.EndsWith(":Error")), String.Join("|", Shown))
    End Sub

    <Theory>
    <InlineData("abc")>
    <InlineData("101")>
    Public Sub Viewer_SlideShow_FreeValueOutOfRange_KeepsInterval(ByVal text As String)
        Dim v As Form = Viewer("a.jpg")
        Dim before As Integer = CInt(Mb(v, "SlideShowTimerMS"))
        Answer = Typed(text)
        Click(v, "mnuSlideShowSecsFree_Click")
        Assert.Equal(before, CInt(Mb(v, "SlideShowTimerMS")))
    End Sub

    <Fact>
    Public Sub Viewer_CropThenSave_WritesSelectionToFile()
        Dim v As Form = Viewer("a.jpg")
        SelectArea(v, New Rectangle(10, 10, 40, 30))
        Click(v, "mnuClip_Click")
        Assert.Equal(New Size(40, 30), Box(v).Image.Size)
        ' After a crop, mnuClip's Tag turns to "Undo", so a second click takes the crop back (see
        ' the undo test).
        Assert.Equal("Undo", CStr(CType(Mb(v, "mnuClip"), ToolStripMenuItem).Tag))
        Click(v, "mnuSave_Click")
        Assert.Equal(New Size(40, 30), SizeOf(Path.Combine(Dir, "a.jpg")))
        ' Mono reports the save's rename of a.jpg to its backup as a deletion, which may arrive after the new file.
        Run(Main(), "FSWatcher_Deleted", New FileSystemWatcher(Dir), New FileSystemEventArgs(WatcherChangeTypes.Deleted, Dir, "a.jpg"))
        Assert.True(CType(Mb(Main(), "Listview"), ListView).Items.ContainsKey(Path.Combine(Dir, "a.jpg")))
    End Sub

    <Fact>
    Public Sub Viewer_CropThenUndoClip_ShowsFileAgain()
        Dim v As Form = Viewer("a.jpg")
        SelectArea(v, New Rectangle(10, 10, 40, 30))
        Click(v, "mnuClip_Click")
        Click(v, "mnuClip_Click")
        ' Undo drops the kept edit and shows the file's 80x60 picture again.
        Assert.Null(Props(v).Img)
        Assert.Equal(New Size(80, 60), Box(v).Image.Size)
    End Sub

    <Fact>
    Public Sub Viewer_SaveAs_WritesChangedPictureUnderNewName()
        Dim v As Form = Viewer("a.jpg")
        SelectArea(v, New Rectangle(0, 0, 20, 20))
        Click(v, "mnuClip_Click")
        Dim target As String = Path.Combine(Dir, "copy.jpg")
        ' The full path is typed into the save dialog's name field.
        Answer = Typed(target)
        Click(v, "mnuSaveAs_Click")
        Assert.True(File.Exists(target), String.Join("|", Shown))
        Assert.Equal(New Size(20, 20), SizeOf(target))
    End Sub

    <Fact>
    Public Sub Viewer_Edit_BrightnessKeptAsUnsavedPicture()
        Dim v As Form = Viewer("a.jpg")
        Dim before As Color = CType(Box(v).Image, Bitmap).GetPixel(70, 50)
        Answer = Function(f As Form)
                     ' Returns False once the trackbar is set, so the default Yes/OK accepts the
                     ' edit window.
                     If TypeOf f Is clsZoomPictureBox.frmEdit Then CType(Mb(f, "tbarBrightness"), TrackBar).Value = 60
                     Return False
                 End Function
        Click(v, "mnuEdit_Click")
        Assert.NotNull(Props(v).Img)
        Assert.True(CType(Box(v).Image, Bitmap).GetPixel(70, 50).GetBrightness > before.GetBrightness, String.Join("|", Shown))
    End Sub

    <Fact>
    Public Sub Viewer_Histogram_ShowsHistogramWindow()
        Dim v As Form = Viewer("a.jpg")
        Click(v, "mnuHist_Click")
        ' Looked up among the open forms, since the histogram window is still open after the click
        ' returns.
        Dim h As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) TypeOf f Is frmShowHist)
        Assert.NotNull(h)
        ' The Paint handler is called directly onto an offscreen bitmap of the window's client
        ' size.
        Using b As New Bitmap(h.ClientSize.Width, h.ClientSize.Height), g As Graphics = Graphics.FromImage(b)
            g.Clear(h.BackColor)
            Run(h, "frmShowHist_Paint", h, New PaintEventArgs(g, h.ClientRectangle))
            ' Only the curve, 3 pixels wide, is dark (pens widened by a scaled Graphics drew dark bands).
            Dim dark As Integer = Enumerable.Range(0, b.Width * b.Height).Count(Function(i) b.GetPixel(i Mod b.Width, i \ b.Width).GetBrightness < 0.3F)
            Assert.True(dark < 3 * (b.Width + b.Height), dark & " of " & b.Width * b.Height)
        End Using
        h.Close()
    End Sub

    <Fact>
    Public Sub Viewer_RedEyes_SelectionLosesRed()
        Dim v As Form = Viewer("a.jpg")
        Dim r As New Rectangle(0, 0, 40, 30)
        SelectArea(v, r)
        Answer = Function(f As Form)
                     If TypeOf f IsNot clsZoomPictureBox.frmRemoveRedEyes Then Return False
                     ' The dialog's whole source bitmap is passed as the selection at 0,0,40,30,
                     ' then Remove runs; returning False lets the default close the dialog.
                     Dim sel As Image = New Bitmap(CType(Mb(f, "_SourceBitmap"), Bitmap))
                     Run(f, "pBox_PicSelected", Mb(f, "pBox"), New clsZoomPictureBox.UCPBox.PictureSelectedEventArgs(New Rectangle(0, 0, 40, 30), sel))
                     Run(f, "btnRemove_Click", f, EventArgs.Empty)
                     Return False
                 End Function
        Click(v, "mnuRemoveRedEyes_Click")
        Dim c As Color = CType(Box(v).Image, Bitmap).GetPixel(20, 15)
        ' (20,15) is the centre of the selected 40x30 area.
        Assert.True(c.R < 150, c.ToString & String.Join("|", Shown))
        Assert.NotNull(Props(v).Img)
    End Sub

    <Fact>
    Public Sub Viewer_FlipHorizontal_OnCroppedPicture()
        Dim v As Form = Viewer("a.jpg")
        SelectArea(v, New Rectangle(0, 0, 40, 30))
        Click(v, "mnuClip_Click")
        Assert.True(CType(Mb(v, "mnuFlipHoriz"), ToolStripMenuItem).Enabled)
        Click(v, "mnuFlipHoriz_Click")
        Dim b As Bitmap = CType(Props(v).Img, Bitmap)
        ' The flip is checked on the kept Img, not on the file.
        Assert.True(b.GetPixel(35, 5).R > b.GetPixel(5, 5).R)
    End Sub

    <Fact>
    Public Sub Viewer_AutoRotate_TurnsByExifOrientation()
        MakeTurnedJpeg("t.jpg")
        Dim v As Form = Viewer("t.jpg")
        Click(v, "mnuAutoRotate_Click")
        ' The file on disk itself must now be 60x80, so auto-rotate writes the turned picture
        ' back.
        Assert.Equal(New Size(60, 80), SizeOf(Path.Combine(Dir, "t.jpg")))
    End Sub

#End Region

#Region "List"
    <Fact>
    Public Sub List_AutoRotate_TurnsSelectedFile()
        Dim f As String = MakeTurnedJpeg("t.jpg")
        Folder("t.jpg")
        Click(Main(), "mnuAutoRotate_Click")
        Assert.Equal(New Size(60, 80), SizeOf(f))
    End Sub

    <Fact>
    Public Sub List_AutoRotate_WithoutOrientation_LeavesFile()
        Dim f As String = MakeJpeg("a.jpg", 80, 60)
        Folder("a.jpg")
        Dim stamp As Date = File.GetLastWriteTime(f)
        Click(Main(), "mnuAutoRotate_Click")
        Assert.Equal(stamp, File.GetLastWriteTime(f))
        ' Neither the write time changed nor a backup file appeared.
        Assert.Single(Directory.GetFiles(Dir))
    End Sub

    <Fact>
    Public Sub List_Numbering_StartsAtEnteredNumber_CancelSwitchesOff()
        Dim lv As Object = Folder()
        Answer = Typed("5")
        Click(Main(), "mnuNumber_Click")
        ' Entering 5 switches numbering on, starting at 5.
        Assert.True(CBool(lv.Number))
        Assert.Equal(5, CInt(lv.NumberCount))
        ' The second click runs with the same Answer, yet it must switch numbering off.
        Click(Main(), "mnuNumber_Click")
        Assert.False(CBool(lv.Number))
    End Sub

    <Fact>
    Public Sub List_Numbering_TextThatIsNoNumber_SwitchesOff()
        Dim lv As Object = Folder()
        Answer = Typed("abc")
        Click(Main(), "mnuNumber_Click")
        Assert.False(CBool(lv.Number))
    End Sub
#End Region

#Region "Print preview, page setup"
    <Fact>
    Public Sub PrintPreview_FromViewer_ShowsPreviewOfCheckedPictures()
        Dim v As Form = Viewer("a.jpg", "b.jpg")
        ' Print preview works on checked pictures, so the selected one is checked first.
        CType(Mb(Main(), "Listview"), Object).SelLVItem.Checked = True
        Dim pages As Integer = -1
        Answer = Function(f As Form)
                     ' Starting at -1 and being read only when the preview window appears, pages
                     ' shows whether the preview came at all.
                     If TypeOf f Is BrabeTro.frmPrintPreview Then pages = CInt(Mb(Main(), "NumPages"))
                     Return False
                 End Function
        Click(v, "mnuPrintPreview_Click")
        Assert.True(pages > 0, String.Join("|", Shown))
    End Sub

    <Fact>
    Public Sub PageSetup_FromViewer_ShowsDialog()
        Dim v As Form = Viewer("a.jpg")
        Click(v, "mnuPageSetup_Click")
        Assert.NotEmpty(Shown)
    End Sub
#End Region

#Region "Open with"
    <Fact>
    Public Sub OpenWith_AddedApplication_StartsWithPictureAndIsSaved()
        Dim script As String = Path.Combine(Dir, "app.sh")
        ' The script writes its first argument to opened.txt; chmod makes it executable, so this
        ' test runs only on a Unix-like host.
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "echo ""$1"" > """ & Dir & "/opened.txt""" & vbLf)
        Process.Start("chmod", "+x """ & script & """").WaitForExit()
        Dim v As Form = Viewer("a.jpg")
        Answer = Typed(script)
        Click(v, "mnuAddApplication_Click")
        ' The newly added program is taken to be the last menu item under Open with.
        Dim m As ToolStripMenuItem = CType(Mb(v, "mnuOpenWith"), ToolStripMenuItem).DropDownItems.OfType(Of ToolStripMenuItem).Last
        Assert.Equal(script, CStr(m.Tag))
        Assert.Contains(script, File.ReadAllText(gPhotoPrinterSettingsPath))
        ' Right click marks it for auto-start: a double click in the viewer then starts it.
        Run(v, "mnuOpenWithApp_MouseDown", m, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))
        Assert.True(m.Checked)
        ' Type.EmptyTypes selects the parameterless overload of UcpB_StartViewer.
        v.GetType.GetMethod("UcpB_StartViewer", Flags, Nothing, Type.EmptyTypes, Nothing).Invoke(v, Nothing)
        Dim t As Date = Now.AddSeconds(5)
        ' Waits up to 5 seconds for the started script; if opened.txt never appears, the read
        ' below throws.
        Do Until File.Exists(Path.Combine(Dir, "opened.txt")) OrElse Now > t
            Pump(100)
        Loop
        Assert.Contains("a.jpg", File.ReadAllText(Path.Combine(Dir, "opened.txt")))
    End Sub
#End Region
End Class
