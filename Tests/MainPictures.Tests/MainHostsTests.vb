' Drives the main window's handling of command-line arguments and its jobs that write outside the
' program: copying a camera card's pictures, a connect transfer, mail through an external program
' chosen in the options, shortcut links and registry keys. StartWith puts arguments into the
' application's command-line collection by reflection, calls EvaluateCommandLine on the window
' that Main already started, and clears the collection again. Card builds a temporary folder tree
' of two small JPEGs, and ShowDir waits until the list shows the test folder Dir. Each modal
' window goes to Answer first, and the names in Shown go into assertion messages so that a failure
' lists the windows that appeared.
Imports System.IO
Imports System.Reflection

''' <summary>
''' The jobs that reach outside hosts: camera import from the command line (-i, -connect on the WIA
''' stand-in), the Thunderbird route of the mail job (stubs/Thunderbird) and the SendTo and desktop links.
''' </summary>
Partial Public Class MainPicturesTests

    ''' <summary>
    ''' Hands args to the program as its command line (My.Application.CommandLineArgs) and runs the start's
    ''' evaluation of it on the started window.
    ''' </summary>
    Private Shared Sub StartWith(ParamArray args() As String)
        Dim frm As BrabeTro.frmMain = Main()
        ' Reads the shared Application property of the program's generated My project type, so
        ' that the object whose arguments are replaced below belongs to the program's own assembly
        ' and not to the test's.
        Dim app As ApplicationServices.ConsoleApplicationBase = CType(GetType(BrabeTro.frmMain).Assembly.GetType("BrabeTro.My.MyProject").GetProperty("Application", Flags).GetValue(Nothing, Nothing), ApplicationServices.ConsoleApplicationBase)
        ' InternalCommandLine is a non-public property of ConsoleApplicationBase, and setting it
        ' changes what CommandLineArgs returns, so the program receives args as if it had been
        ' launched with them.
        Dim commandLine As PropertyInfo = GetType(ApplicationServices.ConsoleApplicationBase).GetProperty("InternalCommandLine", Flags)
        commandLine.SetValue(app, New ObjectModel.ReadOnlyCollection(Of String)(args), Nothing)
        Try
            ' Run finds the method by name with both public and non-public flags, so a private
            ' handler can be called; Pump(500) gives the timer time to answer the windows that the
            ' evaluation opens.
            Run(frm, "EvaluateCommandLine", app.CommandLineArgs)
            Pump(500)
        Finally
            ' Reset in Finally, so the injected arguments do not carry over into later tests, even
            ' when the evaluation throws.
            commandLine.SetValue(app, Nothing, Nothing)
        End Try
    End Sub

    ''' <summary>A made-up camera card under the temp folder, with a dash in its name (no option):
    ''' my-card…/DCIM/100CANON/img1.jpg, img2.jpg.</summary>
    Private Function Card() As String
        ' The "N" format gives 32 hex digits with no dashes, so the only dash in the name is the
        ' one in "my-card"; each call gets a new folder.
        Dim root As String = Path.Combine(Path.GetTempPath, "my-card" & Guid.NewGuid.ToString("N"))
        Dim pics As String = Path.Combine(root, "DCIM", "100CANON")
        Directory.CreateDirectory(pics)
        For Each n As String In {"img1.jpg", "img2.jpg"}
            ' MakeJpeg writes into Dir, and the file is then moved onto the card, so Dir holds no
            ' img1 or img2 afterwards; the connect test depends on this when it looks for them in
            ' Dir.
            File.Move(MakeJpeg(n, 40, 30), Path.Combine(pics, n))
        Next
        Return root
    End Function

    ''' <summary>Shows Dir. Right after the start, the tree's deferred selection of its first folder may still replace it.</summary>
    Private Sub ShowDir()
        ' The loop body is empty because the condition does the work: each pass calls Folder,
        ' which loads Dir and pumps messages, until the list's path stays at Dir or 10 seconds
        ' have passed.
        Dim t As Date = Now.AddSeconds(10)
        Do Until CStr(CType(Folder(), Object).path) = Dir OrElse Now > t
        Loop
    End Sub

    <Fact>
    Public Sub Start_RelativePictureOnCommandLine_ShowsItsFolderWithThePictureSelected()
        ShowDir()
        Dim sub1 As String = Path.Combine(Dir, "sub")
        Directory.CreateDirectory(sub1)
        Dim a As String = Path.Combine(sub1, "rel.jpg")
        File.Move(MakeJpeg("rel.jpg", 40, 30), a)
        ' The current directory belongs to the whole process, so it is saved here and restored in
        ' Finally; while it is Dir, the relative "sub/rel.jpg" resolves to the file made in sub1.
        Dim cwd As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = Dir
        Try
            StartWith(Path.Combine("sub", "rel.jpg"))
        Finally
            Environment.CurrentDirectory = cwd
        End Try
        Dim lv As Object = Mb(Main(), "Listview")
        ' TrimEnd drops a trailing "/" from the list's path before it is compared with sub1, which
        ' has none.
        Assert.True(sub1 = CStr(lv.path).TrimEnd("/"c), String.Join("|", Shown))
        Assert.Equal(a, CStr(lv.SelImagePath))
    End Sub

#Region "Camera import"
    <Fact>
    Public Sub Start_ImportOption_CopiesTheCardsCheckedPicturesIntoADatedFolder()
        ShowDir()
        Dim root As String = Card()
        Dim dest As String = Path.Combine(Dir, "imported")
        ' Sets the destination, ticks every card picture through the menu handler and presses the
        ' accept button; it returns True only for the import window, so the timer leaves that
        ' window alone while any other window gets its Yes or OK button.
        Answer = Function(f As Form)
                     If TypeOf f IsNot BrabeTro.frmImport Then Return False
                     CType(Mb(f, "txtPath"), TextBox).Text = dest
                     Click(f, "mnuCheckAll_Click")
                     f.AcceptButton.PerformClick()
                     Return True
                 End Function
        Try
            StartWith("-i", root)
        Finally
            ' Cleared in Finally, so windows opened after the start get the default answer even
            ' when the start throws.
            Answer = Nothing
        End Try
        Dim copied As String() = Directory.GetFiles(dest, "img*.jpg", SearchOption.AllDirectories)
        Assert.True(copied.Length = 2, String.Join("|", Shown))
        ' The Substring drops dest and its separator; the regex then requires a four-digit folder
        ' and below it a folder named by digit groups of 4, 2, 2, 4, 2 and 2 joined by
        ' underscores, with "/" as the separator.
        Dim folder As String = Path.GetDirectoryName(copied(0)).Substring(dest.Length + 1)
        Assert.Matches("^\d{4}/\d{4}_\d\d_\d\d_\d{4}_\d\d_\d\d$", folder)
        ' Copied, not moved, and the window shows the new folder.
        Assert.Equal(2, Directory.GetFiles(root, "*.jpg", SearchOption.AllDirectories).Length)
        Assert.Equal(Path.GetDirectoryName(copied(0)), CStr(CType(Mb(Main(), "Listview"), Object).path).TrimEnd("/"c))
        Directory.Delete(root, True)
    End Sub

    <Fact>
    Public Sub Start_ConnectOption_TransfersTheWIACamerasPicturesIntoTheShownFolder()
        ShowDir()
        Dim root As String = Card()
        ' The earlier value is restored afterwards; if the variable was unset, setting it to
        ' Nothing removes it again.
        Dim before As String = Environment.GetEnvironmentVariable("BRABETRO_WIA_CAMERA")
        Environment.SetEnvironmentVariable("BRABETRO_WIA_CAMERA", root)
        Try
            StartWith("-connect", root)
        Finally
            Environment.SetEnvironmentVariable("BRABETRO_WIA_CAMERA", before)
        End Try
        ' The pictures must arrive in Dir, the folder that ShowDir made the shown one.
        Assert.True(File.Exists(Path.Combine(Dir, "img1.jpg")) AndAlso File.Exists(Path.Combine(Dir, "img2.jpg")), String.Join("|", Shown))
        Directory.Delete(root, True)
    End Sub
#End Region

#Region "Thunderbird"
    <Fact>
    Public Sub SendSelection_ThunderbirdSetInOptions_ReceivesTheOriginalAsAttachment()
        Dim a As String = MakeJpeg("a.jpg", 120, 90)
        ' The repository root is five folders above the test assembly; the stub program is taken
        ' from its stubs folder.
        Dim repo As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(MainPicturesTests).Assembly.Location), "..", "..", "..", "..", ".."))
        Dim program As String = Path.Combine(repo, "stubs", "Thunderbird", "thunderbird")
        Dim outbox As String = Path.Combine(Dir, "thunderbird")
        Environment.SetEnvironmentVariable("BRABETRO_THUNDERBIRD_OUTBOX", outbox)
        ' The box opens the program's file dialog; it is ticked after the timer's tick, not inside it.
        Dim stage As Integer = 0
        Answer = Function(f As Form)
                     If TypeOf f Is BrabeTro.frmSettings2 Then
                         If stage = 2 Then Return False
                         If stage = 0 Then
                             stage = 1
                             ' BeginInvoke runs the tick on the settings window's message loop
                             ' after this timer handler has returned, because the file dialog it
                             ' opens is modal and must be answered by a later tick.
                             f.BeginInvoke(New MethodInvoker(Sub() CType(Mb(f, "chkSendTo"), CheckBox).Checked = True))
                         End If
                         Return True
                     ElseIf f.GetType.FullName.Contains("DialogForm") Then
                         ' Only a ComboBox of exactly that type whose style is DropDown qualifies,
                         ' so derived combo types and drop-down lists are skipped and the editable
                         ' file-name box is the one filled.
                         f.Controls.OfType(Of ComboBox).First(Function(c) c.GetType Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = program
                         f.AcceptButton.PerformClick()
                         stage = 2
                         Return True
                     End If
                     Return False
                 End Function
        Try
            Click(Main(), "mnuOptions_Click")
            ' Once the options window is closed, the global path must hold the program chosen in
            ' the file dialog.
            Assert.Equal(program, ClsGlobal.SendToPathThunderBird)
            Folder("a.jpg")
            ' A new Answer for the mail job presses Send in the send window; every other window
            ' gets the default answer.
            Answer = Function(f As Form)
                         If TypeOf f IsNot BrabeTro.frmSendPictures Then Return False
                         CType(Mb(f, "btnSend"), Button).PerformClick()
                         Return True
                     End Function
            Click(Main(), "mnuSendSelection_Click")
        Finally
            ' Cleared in Finally, so later mail tests take the other route even if this one fails.
            ClsGlobal.SendToPathThunderBird = ""
        End Try
        ' Single throws unless the outbox holds exactly one file, so a second or a missing mail
        ' fails the test.
        Dim mail As String = File.ReadAllText(Directory.GetFiles(outbox).Single)
        ' The attachment line must name the original path a, ended by a line feed, and not a
        ' resized copy.
        Assert.Contains("Attachment: " & a & vbLf, mail)
    End Sub
#End Region

#Region "SendTo and desktop links"
    <Fact>
    Public Sub Info_SendToAndDesktopLinkBoxes_WriteLinksToTheProgram()
        ' Mono has no SendTo folder (an empty path): that link goes into the current folder.
        Dim cwd As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = Dir
        ' On Mono the SendTo folder path is empty, so the combined path is just "BrabeTro.lnk",
        ' and GetFullPath resolves it against the current directory, which was set to Dir on the
        ' line before.
        Dim sendTo As String = Path.GetFullPath(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.SendTo), "BrabeTro.lnk"))
        Dim desktop As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), "BrabeTro.lnk")
        ' The desktop link is deleted first, so a link from an earlier run cannot make the
        ' assertion pass.
        File.Delete(desktop)
        Dim stage As Integer = 0, info As Form = Nothing
        ' info is kept for disposal in Finally; when stage is 2, which the queued clicks set only
        ' after both Yes/No boxes are answered, the next tick closes the info window.
        Answer = Function(f As Form)
                     If f.GetType.Name <> "frmInfo" Then Return False
                     info = f
                     If stage = 0 Then
                         stage = 1
                         ' A click on each box, as the user gives it; each asks Yes/No, which the timer answers.
                         f.BeginInvoke(New MethodInvoker(Sub()
                                                             For Each box As String In {"chkSendTo", "ChkAddLink"}
                                                                 ' OnClick is protected on Control, so it is called
                                                                 ' by reflection; it raises Click as a user's click
                                                                 ' would, and each click's Yes/No box blocks here
                                                                 ' until the timer presses Yes.
                                                                 GetType(Control).GetMethod("OnClick", Flags).Invoke(Mb(f, box), {EventArgs.Empty})
                                                             Next
                                                             stage = 2
                                                         End Sub))
                     End If
                     If stage = 2 Then f.Close()
                     Return True
                 End Function
        Try
            Click(Main(), "AboutToolStripMenuItem_Click")
        Finally
            Environment.CurrentDirectory = cwd
            ' Shown with the main window as its owner: disposed here, not by Mono's finalizer after the display is gone.
            If info IsNot Nothing Then info.Dispose()
        End Try
        ' Both links must be shell links whose target is BrabeTro.exe next to the program's
        ' assembly; the assertion message names the link and the windows that were seen.
        Dim exe As String = Path.Combine(Path.GetDirectoryName(GetType(BrabeTro.frmMain).Assembly.Location), "BrabeTro.exe")
        For Each link As String In {sendTo, desktop}
            Dim target As String = Nothing
            Assert.True(ShellLink.IsShellLink(link, target), link & " " & String.Join("|", Shown))
            Assert.Equal(exe, target)
        Next
        ' The RegSendTo setting must read back as True after the SendTo box has been ticked.
        Assert.True(CBool(GetSetting("PhotoPrinter", "Settings", "RegSendTo", "False", "")))
        File.Delete(desktop)
    End Sub
#End Region

#Region "Shell extension and AutoPlay"
    ''' <summary>A new user's Mono registry lacks the per-user keys a Windows profile has; the README's start step makes them,
    ''' then Help's registrations write their keys and what -u runs removes them.</summary>
    <Fact>
    Public Sub Registrations_InTheRegistryTheReadmesStartPrepares_WriteTheirKeys_UninstallRemovesThem()
        Dim autoPlay As String = "Software\Microsoft\Windows\CurrentVersion\Explorer\AutoPlayHandlers"
        ' throwOnMissingSubKey is False, so deleting a key that does not exist is no error, and
        ' the test starts from a per-user registry without these keys.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\Classes", False)
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(autoPlay, False)
        Dim repo As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(MainPicturesTests).Assembly.Location), "..", "..", "..", "..", ".."))
        ' Single needs exactly one README line that contains both "mkdir" and ".mono/registry";
        ' that line is wrapped in single quotes for bash -c, so it must contain none itself.
        Dim prepare As String = File.ReadAllLines(Path.Combine(repo, "README.md")).Single(Function(l) l.Contains("mkdir") AndAlso l.Contains(".mono/registry")).Trim
        Process.Start(New ProcessStartInfo("bash", "-c '" & prepare & "'") With {.UseShellExecute = False}).WaitForExit()
        ' OpenSubKey returns Nothing for a missing key, which is what the NotNull and Null checks
        ' test.
        Dim key = Function(k As String) Microsoft.Win32.Registry.CurrentUser.OpenSubKey(k)
        Click(Main(), "mnuRegisterShellExtension_Click")
        Click(Main(), "mnuAddAutoPlayHandler_Click")
        Assert.NotNull(key("Software\Classes\jpegfile\shell\OpenWithBrabeTro\command"))
        Assert.NotNull(key(autoPlay & "\Handlers\BrabeTroAutoPlay"))
        Click(Main(), "mnuRemoveAutoPlayHandler_Click")
        Click(Main(), "mnuRemoveShellExtension_Click")
        ' After removal, the OpenWithBrabeTro key itself must be gone and not only its command
        ' subkey.
        Assert.Null(key("Software\Classes\jpegfile\shell\OpenWithBrabeTro"))
        Assert.Null(key(autoPlay & "\Handlers\BrabeTroAutoPlay"))
    End Sub
#End Region
End Class
