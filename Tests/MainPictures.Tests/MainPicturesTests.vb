' Runs the main window's picture, print and mail jobs on pictures made in a fresh folder Dir,
' checking the files, sizes, PDFs or mail that result. Each test shows Dir in the list through
' ShowFolder and then calls the window's handlers by name through reflection. A handler that opens
' a modal window blocks until the host timer answers it, so a test sets Answer before the click,
' and the constructor and Dispose clear it. All tests share one started window, which the EndOfRun
' fixture ends; the constructor also empties Shown so that failure messages list only this test's
' windows.
Imports System.IO
Imports System.Drawing.Printing

''' <summary>
''' The picture, print, open-with and mail jobs of the main window, started once as My.Application starts it
''' (licence accepted through its dialog), on made-up pictures under Xvfb. Each modal window that a job shows
''' is answered by Answer (a test sets it), else by its Yes or OK button.
''' </summary>
Public Class MainPicturesTests
    Implements IDisposable, IClassFixture(Of EndOfRun)

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own folder beside the test
    ''' assembly.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetDirectoryName(GetType(MainPicturesTests).Assembly.Location), "mpt" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Dir)
        Answer = Nothing
        Shown.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The folder stays: the program watches it, and a deleted watched folder is not a job here.
        Answer = Nothing
        ' File-watcher events of this test's pictures are handled before the next test starts.
        If _main IsNot Nothing Then Pump(1500)
    End Sub

#Region "Helpers"
    ''' <summary>
    ''' Sets a field of the object's own type, at any visibility; used to set the window's
    ''' _picsPerPage directly, without the settings dialog.
    ''' </summary>
    Private Shared Sub SetMb(ByVal o As Object, ByVal name As String, ByVal value As Object)
        o.GetType.GetField(name, Flags).SetValue(o, value)
    End Sub

    ''' <summary>
    ''' Writes into Dir; Card in the other part of this class relies on this when it moves the files
    ''' onto the card.
    ''' </summary>
    Private Function MakeJpeg(ByVal name As String, ByVal w As Integer, ByVal h As Integer) As String
        Return MainHost.MakeJpeg(Dir, name, w, h)
    End Function

    ''' <summary>
    ''' The first name also becomes the list's SelImagePath, the picture that the viewer and the
    ''' other jobs start from.
    ''' </summary>
    Private Function Folder(ParamArray selected() As String) As ListView
        Return ShowFolder(Dir, selected)
    End Function

    ''' <summary>
    ''' Reads KEY=VALUE lines from the file named by BRABETRO_SERVERS_ENV, or from
    ''' /tmp/brabetro-servers.env when that variable is unset; ReadAllLines throws if the file is
    ''' missing.
    ''' </summary>
    Private Shared Function Env(ByVal name As String) As String
        For Each l As String In File.ReadAllLines(If(Environment.GetEnvironmentVariable("BRABETRO_SERVERS_ENV"), "/tmp/brabetro-servers.env"))
            ' The first matching line wins, and the value is everything after the first "=", so
            ' "K=/a=b" gives "/a=b"; a missing key gives Nothing.
            If l.StartsWith(name & "=") Then Return l.Substring(name.Length + 1)
        Next
        Return Nothing
    End Function
#End Region

#Region "Viewer"
    <Fact>
    Public Sub Viewer_NextPrevious_RotateRight_UndoRestoresFile()
        Dim a As String = MakeJpeg("a.jpg", 60, 40)
        MakeJpeg("b.jpg", 60, 40)
        Folder("a.jpg")
        Dim frm As BrabeTro.frmMain = Main()
        Click(frm, "mnuStartViewer_Click")
        Pump(500)
        Dim v As Form = CType(Mb(frm, "_frmViewer"), Form)
        ' The assertion message shows whether the list had a selected item, the usual reason for a
        ' viewer that does not appear.
        Assert.True(v.Visible, CStr(CType(Mb(frm, "Listview"), Object).SelLVItem Is Nothing))
        Assert.Equal(a, CStr(Mb(v, "PicPath")))
        Click(v, "btnRight_Click")
        Pump(300)
        ' In the list, b.jpg follows a.jpg, so Right moves to b and Left moves back to a.
        Assert.Equal(Path.Combine(Dir, "b.jpg"), CStr(Mb(v, "PicPath")))
        Click(v, "btnLeft_Click")
        Pump(300)
        Assert.Equal(a, CStr(Mb(v, "PicPath")))

        ' With Undo cleared, the undo below can only undo this rotation.
        Undo.Clear()
        Click(v, "mnuRotateRight_Click")
        Pump(300)
        ' The rotation is written to the file itself: 60 x 40 turned right reads back as 40 x 60,
        ' and the undo must restore 60 x 40 on disk.
        Assert.Equal(New Size(40, 60), SizeOf(a))
        Click(v, "UndoToolStripMenuItem_Click")
        Pump(300)
        Assert.Equal(New Size(60, 40), SizeOf(a))
        v.Hide()
    End Sub
#End Region

#Region "Resize, numbering, RAW"
    <Fact>
    Public Sub Resize_SelectedPicture_To640_WritesNewFile_MainWindowEnabledAfterOkAndCancel()
        Dim a As String = MakeJpeg("a.jpg", 1280, 960)
        Folder("a.jpg")
        ResizeTo640IntoNewFile()
        Dim made As String() = Directory.GetFiles(Dir, "*.jpg").Where(Function(x) x <> a).ToArray
        Assert.True(made.Length = 1, String.Join("|", Shown))
        ' The 640 preset keeps the 4:3 shape, so 1280 x 960 becomes 640 x 480, while the new-name
        ' option leaves the original at 1280 x 960.
        Assert.Equal(New Size(640, 480), SizeOf(made(0)))
        Assert.Equal(New Size(1280, 960), SizeOf(a))
        Assert.True(Main().Enabled)
        ' Cancel closes the reused window too, and the main window is enabled again.
        Answer = Function(f As Form)
                     If TypeOf f IsNot BrabeTro.frmResizePictures Then Return False
                     CType(Mb(f, "btnCancel"), Button).PerformClick()
                     Return True
                 End Function
        Click(Main(), "mnuResize_Click")
        Pump(500)
        Assert.Equal(2, Directory.GetFiles(Dir, "*.jpg").Length)
        Assert.True(Main().Enabled)
    End Sub

    <Fact>
    Public Sub Resize_PresetAboveFirstPictureSize_ResizesTheLargerPicture()
        MakeJpeg("a.jpg", 600, 400)
        Dim b As String = MakeJpeg("b.jpg", 1280, 960)
        Folder("a.jpg", "b.jpg")
        Dim err As Exception = Nothing
        Answer = Function(f As Form)
                     If TypeOf f Is BrabeTro.frmResizePictures Then
                         ' Returns False in every case, so after these settings the timer presses
                         ' OK; err holds any exception thrown by the preset's change and is
                         ' printed by the assertion.
                         CType(Mb(f, "optNewName"), RadioButton).Checked = True
                         ' The first picture's longer side (600) is the bar's Maximum; 640 lies above it.
                         Try
                             CType(Mb(f, "rb640"), RadioButton).Checked = True
                         Catch ex As Exception
                             err = ex
                         End Try
                     End If
                     Return False
                 End Function
        Click(Main(), "mnuResize_Click")
        Pump(500)
        Assert.True(err Is Nothing, If(err Is Nothing, "", err.ToString))
        ' Only b's output is counted, so the 640 x 480 result shows the larger picture was resized
        ' even though the preset lay above the first picture's 600.
        Dim made As String() = Directory.GetFiles(Dir, "b*.jpg").Where(Function(x) x <> b).ToArray
        Assert.True(made.Length = 1, String.Join("|", Shown))
        Assert.Equal(New Size(640, 480), SizeOf(made(0)))
    End Sub

    <Fact>
    Public Sub Resize_ClosedByWindowButtonAfterAnEarlierOk_ResizesNothing()
        MakeJpeg("a.jpg", 1280, 960)
        Folder("a.jpg")
        ' The Answer that ResizeTo640IntoNewFile leaves behind is replaced before the second open.
        ResizeTo640IntoNewFile()
        Assert.Equal(2, Directory.GetFiles(Dir, "*.jpg").Length)
        ' Closed as by the window's close button: no button of the dialog is pressed.
        Answer = Function(f As Form)
                     If TypeOf f IsNot BrabeTro.frmResizePictures Then Return False
                     ' BeginInvoke closes the window from its own message loop after this tick, as
                     ' the close button would, with no OK or Cancel pressed; a third file would
                     ' mean the earlier OK was taken again.
                     f.BeginInvoke(New MethodInvoker(AddressOf f.Close))
                     Return True
                 End Function
        Click(Main(), "mnuResize_Click")
        Pump(500)
        Assert.True(Directory.GetFiles(Dir, "*.jpg").Length = 2, String.Join("|", Shown))
        Assert.True(Main().Enabled)
    End Sub

    <Fact>
    Public Sub Properties_JpegWithExif_ShowsItsValuesAndTheCommentWithoutPrefix()
        ' exif.jpg lies in the Data folder three levels above the test assembly and is copied into
        ' Dir.
        File.Copy(Path.Combine(Path.GetDirectoryName(GetType(MainPicturesTests).Assembly.Location), "..", "..", "..", "Data", "exif.jpg"), Path.Combine(Dir, "exif.jpg"))
        Folder("exif.jpg")
        Dim values As New List(Of String)
        Dim asked As Integer
        Answer = Function(f As Form)
                     If TypeOf f Is BrabeTro.frmImgProp Then
                         ' Gone through once, from the message loop: moving through the boxes without typing asks nothing;
                         ' leaving an edited box asks to save it, answered No. Then the dialog is closed.
                         If values.Count = 0 Then
                             values.AddRange(f.Controls.OfType(Of TextBox).Select(Function(t) t.Text))
                             Dim boxes As TextBox() = f.Controls.OfType(Of TextBox).Where(Function(t) Not t.ReadOnly).ToArray
                             f.BeginInvoke(New MethodInvoker(Sub()
                                                                 For Each t As TextBox In boxes
                                                                     t.Focus()
                                                                 Next
                                                                 boxes(0).Focus()
                                                                 boxes(0).Text = "Edited"
                                                                 ' Setting Modified by hand marks the box as edited,
                                                                 ' and moving focus to the next box should then ask
                                                                 ' once whether to save.
                                                                 boxes(0).Modified = True
                                                                 boxes(1).Focus()
                                                                 f.Close()
                                                             End Sub))
                         End If
                         Return True
                     End If
                     ' The buttons of Mono's message box carry no DialogResult, so No is found by its text.
                     Dim no As Button = f.Controls.OfType(Of Button).FirstOrDefault(Function(b) {"No", "Nein"}.Contains(b.Text.Replace("&", "")))
                     ' asked counts the No answers; exactly one is expected, so moving through the
                     ' unedited boxes must ask nothing.
                     If no IsNot Nothing Then no.PerformClick() : asked += 1
                     Return no IsNot Nothing
                 End Function
        Click(Main(), "mnuProperties_Click")
        ' Assert.Contains on a list needs an element equal to the whole text, so the comment must
        ' appear as "Testkommentar" alone, with no prefix.
        Assert.Contains("TestMake", values)
        Assert.Contains("Testkommentar", values)
        Assert.Equal(1, asked)
    End Sub

    <Fact>
    Public Sub Properties_ClosedWithoutChange_LeavesThePictureWritable()
        Dim a As String = MakeJpeg("p.jpg", 60, 40)
        Folder("p.jpg")
        Answer = Function(f As Form)
                     If TypeOf f IsNot BrabeTro.frmImgProp Then Return False
                     ' Closed from the window's message loop with no change made.
                     f.BeginInvoke(New MethodInvoker(AddressOf f.Close))
                     Return True
                 End Function
        Click(Main(), "mnuProperties_Click")
        ' FileShare.None makes the open fail with an IOException while any handle to the file is
        ' still open, so the test passes only if the properties window let go of the picture.
        Using s As New FileStream(a, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        End Using
    End Sub

    <Fact>
    Public Sub ConvertRaw_RawProgramSetThroughSettingsForm_WritesJpeg()
        ' The repository root, five folders above the test assembly, holds both the stub RAW
        ' converter and the test DNG.
        Dim stubs As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(MainPicturesTests).Assembly.Location), "..", "..", "..", "..", ".."))
        Dim raw As String = Path.Combine(Dir, "rb.dng")
        File.Copy(Path.Combine(stubs, "Tests", "Stubs.Tests", "Data", "red-blue.dng"), raw)
        Answer = Function(f As Form)
                     If TypeOf f Is BrabeTro.frmSettings2 Then
                         CType(Mb(f, "txtRAWProgram"), TextBox).Text = Path.Combine(stubs, "stubs", "ufraw-batch", "ufraw-batch")
                         CType(Mb(f, "txtRAWExt"), TextBox).Text = ".dng"
                         CType(Mb(f, "chkShowRaw"), CheckBox).Checked = True
                     End If
                     ' Returns False so that the timer's OK confirms the three values typed into
                     ' the settings window.
                     Return False
                 End Function
        Click(Main(), "mnuOptions_Click")
        Folder("rb.dng")
        Click(Main(), "mnuConvertRaw_Click")
        ' The converted picture must sit next to the raw file, as rb.jpg.
        Assert.True(File.Exists(Path.ChangeExtension(raw, ".jpg")), String.Join("|", Shown))
    End Sub
#End Region

#Region "Print"
    ''' <summary>Shows a folder of four pictures, a.jpg to d.jpg, all checked for printing.</summary>
    ''' <summary>Resizes the selected pictures to 640 into new files, OK pressed by the dialog's own run.</summary>
    Private Sub ResizeTo640IntoNewFile()
        ' Returns False so that the timer presses OK; the Answer stays set after this method
        ' returns until a test replaces it or Dispose clears it.
        Answer = Function(f As Form)
                     If TypeOf f Is BrabeTro.frmResizePictures Then
                         CType(Mb(f, "rb640"), RadioButton).Checked = True
                         CType(Mb(f, "optNewName"), RadioButton).Checked = True
                     End If
                     Return False
                 End Function
        Click(Main(), "mnuResize_Click")
        Pump(500)
    End Sub

    Private Function FourCheckedPictures() As ListView
        ' Four 80 x 60 pictures, every one checked for printing, with a.jpg selected.
        For Each n As String In {"a", "b", "c", "d"}
            MakeJpeg(n & ".jpg", 80, 60)
        Next
        Dim lv As ListView = Folder("a.jpg")
        For Each it As ListViewItem In lv.Items
            it.Checked = True
        Next
        Return lv
    End Function
    <Fact>
    Public Sub Print_FourPicturesTwoPerPage_TwoPagesToPdfQueue()
        Dim lv As ListView = FourCheckedPictures()
        Dim frm As BrabeTro.frmMain = Main()
        Answer = Function(f As Form)
                     If TypeOf f Is BrabeTro.frmSettings Then
                         CType(Mb(f, "optPrintNumber"), RadioButton).Checked = True
                         CType(Mb(f, "nudPicsPerPage"), NumericUpDown).Value = 2
                     End If
                     Return False
                 End Function
        Click(frm, "OptionsToolStripMenuItem_Click")
        Assert.Equal(2, CInt(Mb(frm, "picsPerPage")))
        ' GetNumPages takes a ByRef flag; Invoke writes the new value back into args, and False
        ' there means checked pictures were found; 4 pictures at 2 per page give 2 pages.
        Dim args As Object() = {False}
        Assert.Equal(2, CInt(Run(frm, "GetNumPages", args)))
        Assert.False(CBool(args(0)))

        Dim pdfDir As String = Env("BRABETRO_PRINT_DIR")
        ' With no PDF folder configured or no valid printer, the test stops here and counts as
        ' passed, having checked only the page count.
        If pdfDir Is Nothing OrElse Not New PrinterSettings().IsValid Then Return
        Dim before As Integer = Directory.GetFiles(pdfDir, "*.pdf").Length
        Dim doc As PrintDocument = CType(Mb(frm, "PrintDocument1"), PrintDocument)
        Click(frm, "PrintToolStripMenuItem_Click")
        ' Checked pictures stay in the list when another folder is shown.
        For Each it As ListViewItem In lv.Items
            it.Checked = False
        Next
        Dim t As Date = Now.AddSeconds(20)
        Do While Directory.GetFiles(pdfDir, "*.pdf").Length = before AndAlso Now < t
            Pump(200)
        Loop
        ' The print must add exactly one PDF within the 20-second wait.
        Assert.Equal(before + 1, Directory.GetFiles(pdfDir, "*.pdf").Length)
    End Sub

    <Fact>
    Public Sub PrintPreview_TwoThenOnePerPage_ShowsPage1WithPictures_NextGoesToPage2_ItsPrintButtonPrintsOneJob()
        Dim lv As ListView = FourCheckedPictures()
        Dim pdfDir As String = Env("BRABETRO_PRINT_DIR")
        ' GetFiles throws when the PDF folder is not configured, since Env then gives Nothing.
        Dim before As String() = Directory.GetFiles(pdfDir, "*.pdf")
        Dim seen As New List(Of String)
        Dim printing As Boolean
        Answer = Function(f As Form)
                     If TypeOf f IsNot BrabeTro.frmPrintPreview Then Return False
                     If printing Then Return True
                     Dim ppc As PrintPreviewControl = CType(Mb(f, "PPC"), PrintPreviewControl)
                     Dim red As Integer
                     Using b As New Bitmap(ppc.Width, ppc.Height)
                         ppc.DrawToBitmap(b, New Rectangle(Point.Empty, b.Size))
                         For x As Integer = 0 To b.Width - 1 Step 3
                             For y As Integer = 0 To b.Height - 1 Step 3
                                 ' Sampling every third pixel, any strongly red one counts, since
                                 ' the red ellipse is the only such colour in the made pictures; a
                                 ' page drawn without them reads as "grey".
                                 If b.GetPixel(x, y).R > 200 AndAlso b.GetPixel(x, y).G < 80 Then red += 1
                             Next
                         Next
                     End Using
                     seen.Add(f.Text.Last & ppc.StartPage & If(red > 0, " pictures", " grey"))
                     ' The first preview is seen as 1 (page right), 2 (print, then read again) and
                     ' 3 (close); the second preview is seen as 4 (page right) and 5 (close).
                     Select Case seen.Count
                         Case 1, 4
                             CType(Mb(f, "btnPgRight"), Button).PerformClick()
                         Case 2
                             ' Clicked from the preview's message loop: the next timer ticks answer its print dialog.
                             printing = True
                             f.BeginInvoke(New MethodInvoker(Sub()
                                                                 CType(Mb(f, "btnPrint"), Button).PerformClick()
                                                                 printing = False
                                                             End Sub))
                         Case Else
                             f.Close()
                     End Select
                     Return True
                 End Function
        ' A second preview in the same run, as a user opens it again with another layout.
        For Each perPage As Integer In {2, 1}
            ' The layout is set by field, so each pass of the loop opens its own preview, first at
            ' 2 per page and then at 1.
            SetMb(Main(), "_picsPerPage", perPage)
            Click(Main(), "PrintPreviewToolStripMenuItem_Click")
        Next
        ' Checked pictures stay in the list when another folder is shown.
        For Each it As ListViewItem In lv.Items
            it.Checked = False
        Next
        ' The first preview is read again after its print.
        Assert.Equal({"10 pictures", "21 pictures", "21 pictures", "10 pictures", "21 pictures"}, seen)
        Dim t As Date = Now.AddSeconds(20)
        Do While Directory.GetFiles(pdfDir, "*.pdf").Length = before.Length AndAlso Now < t
            Pump(200)
        Loop
        ' The extra wait lets a second, unexpected PDF appear before the count is checked.
        Pump(3000)
        Dim made As String() = Directory.GetFiles(pdfDir, "*.pdf").Except(before).ToArray
        Assert.Equal(1, made.Length)
        ' The pattern counts "/Type /Page" entries not followed by "s", so the page-tree "/Pages"
        ' entry is left out; 2 pages means the four pictures were printed at 2 per page in one
        ' job.
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(File.ReadAllText(made(0)), "/Type\s*/Page[^s]").Count)
    End Sub

    <Fact>
    Public Sub PrintPreview_TwoPerPage_LeavesTheViewersUprightPictureUpright()
        Dim p As String = MakeJpeg("p.jpg", 40, 60)
        Dim lv As ListView = Folder("p.jpg")
        Dim frm As BrabeTro.frmMain = Main()
        Click(frm, "mnuStartViewer_Click")
        Pump(500)
        Dim v As Form = CType(Mb(frm, "_frmViewer"), Form)
        Assert.Equal(p, CStr(Mb(v, "PicPath")))
        ' Items is keyed by item Name, which ShowFolder matches against full paths, so p finds its
        ' item.
        lv.Items(p).Checked = True
        Answer = Function(f As Form)
                     If TypeOf f IsNot BrabeTro.frmPrintPreview Then Return False
                     ' Drawing the preview prints its page.
                     Dim ppc As PrintPreviewControl = CType(Mb(f, "PPC"), PrintPreviewControl)
                     Using b As New Bitmap(ppc.Width, ppc.Height)
                         ppc.DrawToBitmap(b, New Rectangle(Point.Empty, b.Size))
                     End Using
                     f.Close()
                     Return True
                 End Function
        SetMb(frm, "_picsPerPage", 2)
        Click(frm, "PrintPreviewToolStripMenuItem_Click")
        lv.Items(p).Checked = False
        ' The viewer's picture must still be 40 x 60, so the preview's drawing of the page left
        ' the viewer's image unrotated.
        Assert.Equal(New Size(40, 60), CType(CType(Mb(v, "UcpB"), Object).Image, Image).Size)
        v.Hide()
    End Sub

    <Fact>
    Public Sub Print_NothingChecked_ReportsNoPictures()
        MakeJpeg("a.jpg", 80, 60)
        Dim lv As ListView = Folder("a.jpg")
        ' The only picture is unchecked, so nothing is left to print.
        lv.Items(0).Checked = False
        Dim args As Object() = {False}
        Run(Main(), "GetNumPages", args)
        ' The ByRef flag written back into args must now be True, and ResetPrintPages must return
        ' True.
        Assert.True(CBool(args(0)))
        Assert.True(CBool(Run(Main(), "ResetPrintPages")))
    End Sub
#End Region

#Region "Mail"
    <Fact>
    Public Sub SendSelection_Resized_ReachesMapiClientAsAttachment()
        MakeJpeg("a.jpg", 1280, 960)
        Folder("a.jpg")
        Dim outbox As String = Path.Combine(Dir, "outbox")
        ' The outbox under Dir belongs to this test, so Single below finds only its mail.
        Environment.SetEnvironmentVariable("BRABETRO_MAPI_OUTBOX", outbox)
        Dim sent As String = Nothing
        Answer = Function(f As Form)
                     If TypeOf f Is BrabeTro.frmSendPictures Then
                         CType(Mb(f, "rb640"), RadioButton).Checked = True
                         ' The attachment is a temporary file that SendImages deletes after the call.
                         AddHandler CType(f, Form).FormClosed, Sub() sent = "closed"
                         CType(Mb(f, "btnSend"), Button).PerformClick()
                         Return True
                     End If
                     Return False
                 End Function
        Click(Main(), "mnuSendSelection_Click")
        ' The mail is read directly after the click, so it must already be written when the send
        ' handler returns.
        Dim mail As String = File.ReadAllText(Directory.GetFiles(outbox).Single)
        Assert.Contains("1 ", mail)
        Assert.Contains(".jpg", mail)
    End Sub

    <Fact>
    Public Sub SendMail_Smtp_ReachesLocalSinkWithAttachment()
        Dim a As String = MakeJpeg("a.jpg", 80, 60)
        ' The mail must land in the new subfolder of the mail folder named in the servers file.
        Dim box As String = Path.Combine(Env("BRABETRO_MAIL_DIR"), "new")
        ' The GUID makes the subject unique, so this mail is told apart from any earlier one in
        ' the same box.
        Dim subject As String = "Pictures " & Guid.NewGuid().ToString("N")
        ClsGlobal.SendMail("friend@test.org", subject, "two" & vbCrLf & "lines", {a})
        ' The box is read once with no wait, so delivery must be finished when SendMail returns;
        ' otherwise mail is Nothing and the test fails.
        Dim mail As String = Directory.GetFiles(box).Select(Function(f) File.ReadAllText(f)).FirstOrDefault(Function(m) m.Contains(subject))
        Assert.NotNull(mail)
        Assert.Contains("a.jpg", mail)
    End Sub
#End Region
End Class
