Imports System.Drawing.Imaging

''' <summary>
''' The database, settings, help, acquisition and update jobs of the running main window under Xvfb.
''' frmMain is started once as My.Application starts it; its dialogs are answered as a user would.
''' The WIA and TWAIN stand-ins read their device folders from the environment, set before the start.
''' </summary>
Public Class MainDataTests
    Implements IClassFixture(Of EndOfRun)
    ''' <summary>Beside the test assembly: the shared temp folder is too busy for the tree's folder watchers.</summary>
    Private Shared ReadOnly Root As String = Path.Combine(Path.GetDirectoryName(GetType(MainDataTests).Assembly.Location), "maindata")
    ''' <summary>
    ''' The folder the window shows after start; Main writes a.jpg and b.jpg into it.
    ''' </summary>
    Private Shared ReadOnly Pics As String = Path.Combine(Root, "pics")
    ''' <summary>
    ''' Not created by Main; the camera test makes it later and expects the window to take its
    ''' picture in.
    ''' </summary>
    Private Shared ReadOnly Camera As String = Path.Combine(Root, "camera")
    ''' <summary>
    ''' Holds page1.jpg, the only page written for the WIA scanner variable.
    ''' </summary>
    Private Shared ReadOnly Scanner As String = Path.Combine(Root, "scanner")
    ''' <summary>The next dialog's answer: True when it handled the form. Texts of the message boxes seen.</summary>
    Private Shared _answer As Func(Of Form, Boolean)
    ''' <summary>
    ''' Filled from the message box's private msgbox_text field by Main's hook; cleared by Click and
    ''' by tests before their step.
    ''' </summary>
    Private Shared ReadOnly Seen As New List(Of String)

    Private Shared Function Run(ByVal name As String, ParamArray args() As Object) As Object
        Try
            ' Picks the first frmMain method of this name with as many parameters as arguments, so
            ' overloads are told apart only by count; the target's own exception is rethrown
            ' instead of the reflection wrapper.
            Return GetType(BrabeTro.frmMain).GetMethods(Flags).First(Function(m) m.Name = name AndAlso m.GetParameters.Length = args.Length).Invoke(_main, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Private Shared ReadOnly Property LV As Object
        Get
            Return Mb(_main, "Listview")
        End Get
    End Property

    Private Shared Sub Click(ByVal handler As String)
        Seen.Clear()
        ' Menu handlers take a sender and EventArgs; the window itself is passed as sender.
        Run(handler, _main, EventArgs.Empty)
    End Sub

    Private Shared Sub Picture(ByVal file As String, ByVal c As Color)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Using b As New Bitmap(80, 60), g As Graphics = Graphics.FromImage(b)
            g.Clear(c)
            b.Save(file, ImageFormat.Jpeg)
        End Using
    End Sub

    ''' <summary>Answers the next file dialog with this file name (Nothing = Cancel).</summary>
    Private Shared Sub AnswerFile(ByVal file As String)
        _answer = Function(f)
                      ' Only the file dialog is handled here; any other window falls through to
                      ' Main's fallback.
                      If Not f.GetType.FullName.Contains("DialogForm") Then Return False
                      If file Is Nothing Then f.CancelButton.PerformClick() : Return True
                      ' The name box is the ComboBox of exactly that type in drop-down style;
                      ' derived combo boxes are skipped.
                      Dim name As ComboBox = f.Controls.OfType(Of ComboBox).First(Function(c) c.GetType Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown)
                      name.Text = file
                      ' Clicked from the dialog's own loop, not in the answering tick: a box that the click raises gets answered too.
                      f.BeginInvoke(New MethodInvoker(AddressOf f.AcceptButton.PerformClick))
                      Return True
                  End Function
    End Sub

    ''' <summary>Answers the next stand-in device list (WIAStandInDialog, TwainStandInDialog) with OK or Cancel.</summary>
    Private Shared Sub AnswerList(ByVal ok As Boolean)
        _answer = Function(f)
                      If Not f.Name.EndsWith("StandInDialog") Then Return False
                      ' Setting DialogResult on a modal form closes it with that result.
                      f.DialogResult = If(ok, DialogResult.OK, DialogResult.Cancel)
                      Return True
                  End Function
    End Sub

    ''' <summary>Starts the program's main window once, from a fresh settings file and catalogue, on the pictures folder.
    ''' Its modal windows are answered by _answer first (dropped once it handled one), else Yes, else the accept button, else closed.</summary>
    Private Shared Function Main() As BrabeTro.frmMain
        ' Later calls return the running window without touching folders or environment again.
        If _main IsNot Nothing Then Return _main
        ' Clears whatever an earlier run left under Root.
        If Directory.Exists(Root) Then Directory.Delete(Root, True)
        Picture(Path.Combine(Pics, "a.jpg"), Color.Blue)
        Picture(Path.Combine(Pics, "b.jpg"), Color.Green)
        Picture(Path.Combine(Scanner, "page1.jpg"), Color.Red)
        Picture(Path.Combine(Root, "twain", "sheet.jpg"), Color.Yellow)
        Environment.SetEnvironmentVariable("BRABETRO_WIA_SCANNER", Scanner)
        Environment.SetEnvironmentVariable("BRABETRO_WIA_CAMERA", Camera)
        Environment.SetEnvironmentVariable("BRABETRO_TWAIN_SCANNER", Path.Combine(Root, "twain"))
        Answer = Function(f)
                     Dim text As FieldInfo = f.GetType.GetField("msgbox_text", Flags)
                     If text IsNot Nothing Then Seen.Add(CStr(text.GetValue(f)))
                     Dim a As Func(Of Form, Boolean) = _answer
                     ' The test's answer is tried first and cleared once it returns True, so it
                     ' never answers a second dialog.
                     If a IsNot Nothing AndAlso a(f) Then _answer = Nothing : Return True
                     ' A window with a Yes button, or without an accept button, is left to the
                     ' default set by Buttons below.
                     If FindButton(f, DialogResult.Yes) IsNot Nothing OrElse f.AcceptButton Is Nothing Then Return False
                     f.AcceptButton.PerformClick()
                     Return True
                 End Function
        Buttons = {DialogResult.Yes}
        StartMain(200)
        ' The window opens on the pictures folder.
        Run("LoadListView", Pics)
        Pump(1000)
        Return _main
    End Function

    <Fact>
    Public Sub Database_NewThenOpen_SwitchesTheWindowsCatalogue()
        Dim frm = Main()
        ' The catalogue open before the test, opened again in the second step.
        Dim before As String = CStr(Mb(frm, "WorkingDB"))
        Dim newDB As String = Path.Combine(Root, "new.sqlite")
        AnswerFile(newDB)
        Click("mnuNewDB_Click")
        Assert.True(File.Exists(newDB))
        ' The new path must reach both the stored setting and the window's connection.
        Assert.Equal(newDB, GetSetting("PhotoPrinter", "Settings", "DBPath", "", ""))
        Assert.Contains(newDB, frm.DBPP.ConPP.ConnectionString)
        AnswerFile(before)
        Click("mnuOpenDatabase_Click")
        Assert.Contains(before, frm.DBPP.ConPP.ConnectionString)
        ' Cancelling the dialog keeps the catalogue.
        AnswerFile(Nothing)
        Click("mnuOpenDatabase_Click")
        Assert.Contains(before, frm.DBPP.ConPP.ConnectionString)
    End Sub
    <Fact>
    Public Sub Database_OnOff_StoresTheChoiceAndAsksForARestart()
        Dim frm = Main()
        Dim db As ToolStripMenuItem = CType(Mb(frm, "mnuDataBase"), ToolStripMenuItem)
        Seen.Clear()
        ' Toggling the menu's check runs its handler: the stored gNoDB is the opposite of the
        ' checked state, and exactly one message is shown.
        db.Checked = Not db.Checked
        Assert.Equal(CStr(Not db.Checked), GetSetting("PhotoPrinter", "Settings", "gNoDB", "", ""))
        Assert.Single(Seen)
        db.Checked = Not db.Checked
        ' Toggling back stores the opposite again, leaving the setting as before.
        Assert.Equal(CStr(Not db.Checked), GetSetting("PhotoPrinter", "Settings", "gNoDB", "", ""))
    End Sub

    <Fact>
    Public Sub Settings_Options_OKAppliesTheThumbnailSize()
        Dim frm = Main()
        _answer = Function(f)
                      If f.GetType.Name <> "frmSettings2" Then Return False
                      CType(Mb(f, "nudThumbs"), NumericUpDown).Value = 120
                      ' Returns False after setting the size, so the fallback clicks the form's
                      ' accept button and OK applies 120.
                      Return False
                  End Function
        Click("mnuOptions_Click")
        Assert.Equal(120, LV.ThumbSize)
    End Sub

    <Fact>
    Public Sub Help_LogAboutAndMultitask_OpenTheirDialogs()
        Dim frm = Main()
        Dim shown As New List(Of String), shownForms As New List(Of Form)
        ' Each window is recorded but not handled, so the fallback closes it; shownForms keeps the
        ' objects for the check below.
        Dim answer As Func(Of Form, Boolean) = Function(f)
                                                   shown.Add(f.GetType.Name)
                                                   shownForms.Add(f)
                                                   Return False
                                               End Function
        _answer = answer : Click("mnuLog_Click")
        _answer = answer : Click("AboutToolStripMenuItem_Click")
        _answer = answer : Click("mnuMultiTask_Click")
        Pump(500)
        Assert.Contains("frmLog", shown)
        Assert.Contains("frmInfo", shown)
        Assert.Contains("frmMultitask", shown)
        ' frmInfo is searched among open and recorded forms; blnAboutClicked must still be False
        ' after the fallback answer.
        Assert.False(CBool(Mb(Application.OpenForms.Cast(Of Form).Concat(shownForms).First(Function(x) x.GetType.Name = "frmInfo"), "blnAboutClicked")))
    End Sub

    <Fact>
    Public Sub Acquire_WIAScan_SavesThePageIntoTheShownFolder_CancelAndNoDeviceSaveNothing()
        Dim frm = Main()
        Run("LoadListView", Pics)
        Pump(500)
        ' Cancel in the device list must save nothing.
        AnswerList(False)
        Click("mnuWIAScan_Click")
        Assert.Empty(Directory.GetFiles(Pics, "New_ScannedImage*.jpg"))
        AnswerList(True)
        Click("mnuWIAScan_Click")
        Dim scanned As String() = Directory.GetFiles(Pics, "New_ScannedImage*.jpg")
        Assert.Single(scanned)
        Dim env As String = Environment.GetEnvironmentVariable("BRABETRO_WIA_SCANNER")
        Dim cam As String = Environment.GetEnvironmentVariable("BRABETRO_WIA_CAMERA")
        Environment.SetEnvironmentVariable("BRABETRO_WIA_SCANNER", Nothing)
        Environment.SetEnvironmentVariable("BRABETRO_WIA_CAMERA", Nothing)
        Try
            Click("mnuWIAScan_Click")
        Finally
            Environment.SetEnvironmentVariable("BRABETRO_WIA_SCANNER", env)
            Environment.SetEnvironmentVariable("BRABETRO_WIA_CAMERA", cam)
        End Try
        Assert.Equal({"Kein Gerät verfügbar!"}, Seen.ToArray)
        ' The scan is deleted so the shared pictures folder again holds only a.jpg and b.jpg.
        File.Delete(scanned(0))
    End Sub

    <Fact>
    Public Sub Acquire_TwainAcquire_InsertsTheScanAsAnUnsavedItemWithUndo()
        Dim frm = Main()
        Run("LoadListView", Pics)
        Pump(800)
        Dim n As Integer = LV.Items.Count
        ' Undo is shared with other tests; cleared so index 0 is this acquisition.
        Undo.Clear()
        AnswerList(True)
        ' Choosing a source shows a device list too, so each click gets its own OK.
        Click("mnuTwainSelectSource_Click")
        AnswerList(True)
        Click("mnuTwainAcquire_Click")
        Assert.Equal(n + 1, LV.Items.Count)
        Assert.Equal(1, LV.colUnsavedItems.Count)
        Assert.Equal(clsUndo.EnumActionType.Create, Undo(0).ActionType)
        ' The inserted item is unsaved: no file exists yet at its path.
        Assert.False(File.Exists(LV.colUnsavedItems(0).lvItem.Name))
    End Sub

    <Fact>
    Public Sub Acquire_CameraConnected_TransfersItsPicturesIntoTheShownFolder()
        Dim frm = Main()
        Dim shown As String = Path.Combine(Root, "shown")
        Directory.CreateDirectory(shown)
        Run("LoadListView", shown)
        Pump(500)
        Seen.Clear()
        ' Written under Root and then moved, so the picture arrives in the camera folder as one
        ' finished file.
        Picture(Path.Combine(Root, "c.jpg"), Color.Pink)
        Directory.CreateDirectory(Camera)
        File.Move(Path.Combine(Root, "c.jpg"), Path.Combine(Camera, "c.jpg"))
        ' Three seconds for the window to notice the new device and copy the picture; no message
        ' may appear meanwhile.
        Pump(3000)
        Assert.Empty(Seen)
        Assert.NotEmpty(Directory.GetFiles(shown, "*.jpg"))
    End Sub

    <Fact>
    Public Sub Import_Camera_CopiesTheCheckedPicturesIntoADatedFolder()
        Dim frm = Main()
        Dim dcim As String = Path.Combine(Root, "card", "DCIM")
        Picture(Path.Combine(dcim, "100CAM", "img1.jpg"), Color.Red)
        Picture(Path.Combine(dcim, "100CAM", "img2.jpg"), Color.Blue)
        Dim dest As String = Path.Combine(Root, "imported")
        ' The import window checks all pictures and is accepted; True makes this a one-shot
        ' answer.
        _answer = Function(f)
                      If f.GetType.Name <> "frmImport" Then Return False
                      f.GetType.GetMethod("mnuCheckAll_Click", Flags).Invoke(f, {Nothing, Nothing})
                      f.AcceptButton.PerformClick()
                      Return True
                  End Function
        Assert.True(New BrabeTro.frmImport().ImportPicturesFromCamera(dcim, dest, frm))
        ' Searched in all subfolders because the copies land in a dated folder below dest.
        Assert.Equal(2, Directory.GetFiles(dest, "img*.jpg", SearchOption.AllDirectories).Length)
    End Sub

    <Fact>
    Public Sub Update_Http_OlderSetupIsIgnored_NewerIsSaved()
        Dim frm = Main()
        ' The folder served as the update site, taken from the environment or a default path.
        Dim serverRoot As String = If(Environment.GetEnvironmentVariable("BRABETRO_UPDATE_ROOT"), "/tmp/brabetro-update")
        ' Not installed by ClickOnce (stubs/ClickOnce), nor below the local application data: the setup route.
        Dim name As String = If(clsApi.Is64Bit, "SetupBrabeTro64.msi", "SetupBrabeTro.msi")
        Dim setup As String = Path.Combine(serverRoot, If(clsApi.Is64Bit, "setup64", "setup"), name)
        Directory.CreateDirectory(Path.GetDirectoryName(setup))
        File.WriteAllText(setup, "setup")
        ' Every web request of the process goes through this local proxy.
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy(If(Environment.GetEnvironmentVariable("BRABETRO_UPDATE_PROXY"), "http://127.0.0.1:8089/"))
        ' A setup five years old must count as no update.
        File.SetLastWriteTime(setup, Now.AddYears(-5))
        Click("mnuUpdate_Click")
        Assert.False(gblnUpdateHTTP)
        Assert.Equal(2, Seen.Count) ' not from the start menu, then no update found
        ' Two days ahead makes the setup newer than the running program.
        File.SetLastWriteTime(setup, Now.AddDays(2))
        ' Two seconds before the click, so the saved copy's write time falls after it.
        Dim started As Date = Now.AddSeconds(-2)
        Click("mnuUpdate_Click")
        ' Saved into the temp folder, then handed to the shell, which this machine lacks for a .msi.
        Assert.Contains(Directory.GetFiles(Path.GetTempPath, Path.GetFileNameWithoutExtension(name) & "*.msi"), Function(f) File.GetLastWriteTime(f) >= started AndAlso File.ReadAllText(f) = "setup")
        File.Delete(setup)
    End Sub
End Class
