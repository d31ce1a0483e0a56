' Tests the picture rotation and its undo records, EXIF-based auto-rotation, shell links, two
' dialogs, a refused first program start, and a viewer timer range, all on files made in a private
' temporary folder. The constructor creates that folder and clears the shared Undo list, and
' Dispose deletes the folder, so each test starts without files or undo entries from earlier
' tests. Answer lets a modal dialog be driven by hooking its Shown event before showing it. The
' start test instead runs the program as a separate process and clicks its windows from outside.
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Drawing.Imaging

''' <summary>
''' Jobs of the viewer's helpers and the program's dialogs on made-up JPEG files, under Xvfb.
''' Dialogs are answered by their own buttons once they are shown.
''' </summary>
Public Class FormsTests
    Implements IDisposable

    ''' <summary>
    ''' Reflection needs NonPublic here so that members such as SlideShowTimerMS can be reached even
    ''' when they are not public.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance
    ''' <summary>
    ''' The GUID gives each test instance its own folder name, so two instances never share files.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "bft" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Dir)
        ' Undo is shared across tests; clearing it lets each test read Undo.Count and the last
        ' entry as its own.
        Undo.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes anything written into subfolders.
        Directory.Delete(Dir, True)
    End Sub

    ''' <summary>A JPEG of w x h; with orientation > 0 an Exif block with that orientation (tag 0x112) follows SOI.</summary>
    Private Function MakeJpeg(ByVal name As String, ByVal w As Integer, ByVal h As Integer, Optional ByVal orientation As Byte = 0) As String
        Dim f As String = Path.Combine(Dir, name)
        Dim ms As New MemoryStream
        ' A blank bitmap is enough, because the tests only compare sizes. It is encoded into
        ' memory so the bytes can be edited before the file is written.
        Using b As New Bitmap(w, h)
            b.Save(ms, ImageFormat.Jpeg)
        End Using
        Dim jpg As Byte() = ms.ToArray
        If orientation > 0 Then
            Dim exif As Byte() = {&HFF, &HE1, 0, 34, &H45, &H78, &H69, &H66, 0, 0, &H49, &H49, &H2A, 0, 8, 0, 0, 0, 1, 0, &H12, 1, 3, 0, 1, 0, 0, 0, orientation, 0, 0, 0, 0, 0, 0, 0}
            ' The block goes in after the first two bytes, the start-of-image marker, and the
            ' encoded image follows unchanged.
            jpg = jpg.Take(2).Concat(exif).Concat(jpg.Skip(2)).ToArray
        End If
        File.WriteAllBytes(f, jpg)
        Return f
    End Function

    Private Shared Function SizeOf(ByVal f As String) As Size
        ' Disposing the image releases the file, so later rotation or the folder delete can touch
        ' it.
        Using img As Image = Image.FromFile(f)
            Return img.Size
        End Using
    End Function

    ''' <summary>Shows the dialog through show() and presses the button that pick() names once it is shown.</summary>
    Private Shared Function Answer(Of T)(ByVal frm As Form, ByVal pick As Func(Of Form, IButtonControl), ByVal show As Func(Of T)) As T
        ' Shown fires once the modal loop is running, so the click closes the dialog and show()
        ' returns its result instead of blocking the test.
        AddHandler frm.Shown, Sub() pick(frm).PerformClick()
        Return show()
    End Function

    <Fact>
    Public Sub RotateFlipImage_TurnsFileAndKeepsOriginalForUndo()
        ' A 40x20 file rotated by 90 degrees must read back as 20x40, while the undo backup keeps
        ' the 40x20 original.
        Dim f As String = MakeJpeg("a.jpg", 40, 20)
        Dim lvi As New ListViewItem("a.jpg") With {.Name = f, .Tag = New LVItemProps}
        RotateFlipImage(lvi, RotateFlipType.Rotate90FlipNone)
        Assert.Equal(New Size(20, 40), SizeOf(f))
        Dim u As clsUndo = Undo(Undo.Count - 1)
        Assert.Equal(clsUndo.EnumActionType.RotateRight, u.ActionType)
        Assert.Equal(f, u.OrigPath)
        Assert.Equal(New Size(40, 20), SizeOf(u.BakPath))
    End Sub

    <Fact>
    Public Sub RotateFlipImage_UnsavedPictureIsTurnedInMemory()
        ' With an in-memory Img in the Tag, rotating by 270 degrees turns the bitmap only: the
        ' undo entry keeps the old bitmap, and no file is written.
        Dim old As New Bitmap(40, 20)
        Dim lvi As New ListViewItem("b.jpg") With {.Name = Path.Combine(Dir, "b.jpg"), .Tag = New LVItemProps With {.Img = old}}
        RotateFlipImage(lvi, RotateFlipType.Rotate270FlipNone)
        Assert.Equal(New Size(20, 40), DirectCast(lvi.Tag, LVItemProps).Img.Size)
        Dim u As clsUndo = Undo(Undo.Count - 1)
        Assert.Equal(clsUndo.EnumActionType.RotateLeftImg, u.ActionType)
        Assert.True(u.ImgCreated)
        Assert.Same(old, u.LastImage)
        Assert.False(File.Exists(lvi.Name))
    End Sub

    <Fact>
    Public Sub AutoRotate_TurnsByExifOrientation()
        ' Orientation 6 makes AutoRotate return True, turn the 40x20 file to 20x40 and record a
        ' RotateRight entry.
        Dim f As String = MakeJpeg("c.jpg", 40, 20, 6)
        Assert.True(AutoRotate(f, Nothing, f))
        Assert.Equal(New Size(20, 40), SizeOf(f))
        Assert.Equal(clsUndo.EnumActionType.RotateRight, Undo(Undo.Count - 1).ActionType)
    End Sub

    <Fact>
    Public Sub AutoRotate_LeavesUprightPictureAlone()
        ' Orientation 1 returns False and leaves the size unchanged, with no undo entry and no
        ' extra file in the folder.
        Dim f As String = MakeJpeg("d.jpg", 40, 20, 1)
        Assert.False(AutoRotate(f, Nothing, f))
        Assert.Equal(New Size(40, 20), SizeOf(f))
        Assert.Equal(0, Undo.Count)
        Assert.Single(Directory.GetFiles(Dir))
    End Sub

    <Fact>
    Public Sub ShellLink_SavedLinkReadsBackItsTarget()
        Dim lnk As String = Path.Combine(Dir, "BrabeTro.lnk")
        Dim target As String = Path.Combine(Dir, "Bilder", "Schöne Grüße.exe")
        Dim f As New ShellLink With {.Path = target, .IconPath = target, .WorkingDirectory = Dir}
        f.Save(lnk)
        Dim read As String = Nothing
        Assert.True(ShellLink.IsShellLink(lnk, read))
        Assert.Equal(target, read)
        ' For a file that is not a link, the out value is reset to "" rather than keeping the
        ' previous target.
        Assert.False(ShellLink.IsShellLink(MakeJpeg("e.jpg", 8, 8), read))
        Assert.Equal("", read)
    End Sub

    <Fact>
    Public Sub DlgSave_SaveHandsBackTheOptions_OtherAnswerDoesNotSave()
        ' The options are passed ByRef; after Save they must come back with the values given.
        Dim prompt As Boolean = True, overwrite As Boolean = False, show As Boolean = True
        Using dlg As New dlgSave
            Assert.Equal(dlgSave.enumSave.Save, Answer(dlg, Function(d) d.AcceptButton, Function() dlg.Alert("2 Bilder speichern?", prompt, overwrite, show)))
        End Using
        Assert.True(prompt) : Assert.False(overwrite) : Assert.True(show)
        Using dlg As New dlgSave
            Assert.Equal(dlgSave.enumSave.DontSave, Answer(dlg, Function(d) d.CancelButton, Function() dlg.Alert("2 Bilder speichern?", prompt, overwrite, show)))
        End Using
    End Sub

    <Fact>
    Public Sub FrmLicense_OnlyYesAccepts()
        Using f As New frmLicense
            Assert.Equal(DialogResult.Yes, Answer(f, Function(d) d.AcceptButton, Function() f.ShowDialog()))
        End Using
        Using f As New frmLicense
            Assert.Equal(DialogResult.No, Answer(f, Function(d) d.CancelButton, Function() f.ShowDialog()))
        End Using
        Using f As New frmLicense
            ' Closing without a button must not count as Yes.
            AddHandler f.Shown, Sub() f.Close()
            Assert.NotEqual(DialogResult.Yes, f.ShowDialog())
        End Using
    End Sub

    ''' <summary>
    ''' The program started from fresh settings as its own process on this display (its End would end the runner):
    ''' the first start's windows are answered by their buttons (language OK, notice Weiter, any question No) and
    ''' the licence window with Nein; the process then ends at once, without the "quit?" question.
    ''' </summary>
    <Fact>
    Public Sub Start_LicenceRefused_EndsTheProgram()
        Dim bin As String = Path.GetDirectoryName(GetType(frmLicense).Assembly.Location)
        ' Removing the settings file beside the assembly makes the program start as if for the
        ' first time.
        File.Delete(Path.Combine(bin, "BrabeTroSettings.XML"))
        Using p As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(bin, "BrabeTro.exe") & """") With {.UseShellExecute = False})
            Dim refused As Boolean, t As Date = Now.AddSeconds(60)
            ' The loop ends on refusal, when the process exits, or after the 60-second deadline.
            Do Until refused OrElse p.HasExited OrElse Now > t
                For Each b As String In {"OK", "Weiter", "No", "Nein"}
                    ' Each pass clicks 5,5 inside a visible window whose title is exactly b; exit
                    ' code 0 means such a window was found.
                    Dim x As Process = Process.Start(New ProcessStartInfo("xdotool", "search --onlyvisible --name ^" & b & "$ mousemove --window %1 5 5 click 1") With {.UseShellExecute = False})
                    x.WaitForExit()
                    ' AndAlso binds tighter than OrElse, so refused turns true only when a "Nein"
                    ' window was found and clicked.
                    refused = refused OrElse x.ExitCode = 0 AndAlso b = "Nein"
                Next
                Threading.Thread.Sleep(1000)
            Loop
            Dim ended As Boolean = refused AndAlso p.WaitForExit(10000)
            ' A process still running is killed so it cannot hold the display for later tests.
            If Not p.HasExited Then p.Kill()
            Assert.True(ended, If(refused, "runs on after No in the licence window", "no licence window"))
        End Using
    End Sub

    <Fact>
    Public Sub Viewer_SlideShowTimerTakesTheFreeValueRange()
        Using v As New frmViewer
            Dim p As PropertyInfo = GetType(frmViewer).GetProperty("SlideShowTimerMS", Flags)
            ' 100000 is accepted and 100001 is not; reflection wraps the setter's exception in
            ' TargetInvocationException.
            p.SetValue(v, 100000, Nothing)
            Assert.Equal(100000, p.GetValue(v, Nothing))
            Assert.Throws(Of TargetInvocationException)(Sub() p.SetValue(v, 100001, Nothing))
        End Using
    End Sub
End Class
