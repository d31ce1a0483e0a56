' Initializes the main window on load and checks for newer releases. The load handler runs a fixed
' sequence. It chooses writable locations for the log, settings and language files, falling back
' to the user's Personal folder when the program folder refuses writes. It reads command-line
' switches into globals, links the list view, tree view and viewer, restores settings and menus,
' and asks for license acceptance once per application version. The update check asks ClickOnce
' deployment on a delegate while pumping messages; on failure it calls CheckForUpdateHttp, which
' downloads and starts a newer server file. Results reach other code through gblnUpdateAvailable
' and gblnUpdateHTTP.
Option Compare Text

Imports LibBrabeTro
Imports System.IO
Imports System.ComponentModel
Imports LibBrabeTro.ClsGlobal
Imports System.Drawing.Printing
Imports prjFTP
Imports LibBrabeTro.clsErrorHandling
Imports System.Net
Imports System.Deployment
Imports BrabeTro.modGrafics


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IFrmLang

    ''' <summary>
    ''' Context-menu twin of NewToolStripMenuItem, built during load; its Tag, Name and Enabled are
    ''' copied from the main item once, at that moment.
    ''' </summary>
    Public cmnuNewT As ToolStripMenuItem

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs)

        ' ts1 receives each phase's elapsed time, and lngTicks is reset after every phase, so ts1
        ' only ever holds the latest phase. lngTicksStartProc is left untouched and measures the
        ' whole handler for the final status text.
        Dim ts1 As New TimeSpan(0)
        Dim lngTicksStart As Long = Now.Ticks
        Dim lngTicksStartProc As Long = Now.Ticks
        Dim lngTicks As Long = Now.Ticks

        Try
            gStatus = "frmMain.frmMain_Load SetLogfile"
            Try
                gLog = My.Application.Log
                Dim blnFirstTry As Boolean = True
                Dim strPath As String = Path.Combine(My.Application.Info.DirectoryPath, "BrabeTro")
                ' At most three attempts. A successful attempt leaves blnFirstTry False, so the
                ' next pass exits. An access-denied failure points strPath at
                ' Personal\BrabeTro\BrabeTro and sets blnFirstTry again, forcing a retry. Trace:
                ' program folder denied at i=0, Personal folder works at i=1, loop exits at i=2.
                For i As Integer = 0 To 2
                    If blnFirstTry Then
                        blnFirstTry = False
                        Try 'First try
                            If Not Directory.Exists(strPath) Then
                                Directory.CreateDirectory(strPath)
                            End If

                            gLog.DefaultFileLogWriter.BaseFileName = strPath
                            gLog.WriteEntry("BrabeTro started. Version: " & AppVersion & ". Date: " & Now.ToString)
                        Catch ex As UnauthorizedAccessException 'In case of an Access denied Exception try the User\Document folder

                            strPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "BrabeTro")
                            If Not Directory.Exists(strPath) Then
                                My.Computer.FileSystem.CreateDirectory(strPath)
                            End If
                            strPath = Path.Combine(strPath, "BrabeTro")
                            blnFirstTry = True

                            ' A third access failure is rethrown to the outer catch below, which
                            ' only shows a message, so loading continues without a working log.
                            ' Exceptions other than UnauthorizedAccessException skip the retry and
                            ' land there directly.
                            If i = 2 Then 'On 2 trie throw exception
                                Throw ex
                            End If
                        End Try
                    Else
                        Exit For
                    End If
                Next
            Catch ex As Exception
                MsgBox(GetLang("OpenLogErr", "Error opening Log! ", "general") & MakeErrText(ex, "", False))
            End Try
            ts1 = New TimeSpan(Now.Ticks - lngTicks)
            lngTicks = Now.Ticks

            gStatus = " Set Commandline Options"
            ' Contains matches whole arguments exactly, so "-d" is recognised but "-debug" is not.
            gDebug = My.Application.CommandLineArgs.Contains("-d")
            'Activate messagebox output
            gMsgBox = My.Application.CommandLineArgs.Contains("-m")
            gWIN32 = My.Application.CommandLineArgs.Contains("-w32")
            gThrowEx = My.Application.CommandLineArgs.Contains("-ex")

            ts1 = New TimeSpan(Now.Ticks - lngTicks)
            lngTicks = Now.Ticks

            gStatus = "frmMain.frmMain_Load Set SettingsPath"
            gPhotoPrinterSettingsPath = Path.Combine(My.Application.Info.DirectoryPath, "BrabeTroSettings.XML")

            'Check for Write access
            Dim blnException As Boolean
            Try
                ' Write probe: any exception while saving a dummy value at the program-folder path
                ' moves the settings file to Personal\BrabeTro\BrabeTroSettings.XML. The new
                ' location is not probed again.
                ClsGlobal.SaveSetting("Test", "Test", "Test", "Test")
            Catch ex As Exception
                blnException = True
            End Try

            If blnException Then 'If the program folder is write protected, try the Personal Folder
                gPhotoPrinterSettingsPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "BrabeTro")
                If Not Directory.Exists(gPhotoPrinterSettingsPath) Then
                    My.Computer.FileSystem.CreateDirectory(gPhotoPrinterSettingsPath)
                End If
                gPhotoPrinterSettingsPath = Path.Combine(gPhotoPrinterSettingsPath, "BrabeTroSettings.XML")
                If gDebug Then MsgBox("New SettingsPath: " & gPhotoPrinterSettingsPath)
            End If

            ts1 = New TimeSpan(Now.Ticks - lngTicks)
            lngTicks = Now.Ticks

            If My.Application.CommandLineArgs.Contains("-h") OrElse _
                    My.Application.CommandLineArgs.Contains("--help") Then
                ' Help is printed only after the log and settings paths are fixed. End then stops
                ' the process at once, so none of the later initialization runs.
                Console.WriteLine("BrabeTro " & AppVersion & vbCrLf & _
                                  "Usage: BrabeTro.exe <Options> <Folder/File>" & vbCrLf & _
                                  "-d Debug Mode" & vbCrLf & _
                                  "-nodb no Database" & vbCrLf & _
                                  "-w32 Win32 Bit Mode (for mono version)" & vbCrLf & _
                                  "-ex Show Menu to throw exception" & vbCrLf & _
                                  "-h and --help Show help")
                End
            End If

            'set convenience proerties
            gApplication = My.Application

            gStatus = "frmMain.frmMain_Load Start"

            Dim blnLangSaveError As Boolean = False
            LangSettingsPath = Path.Combine(My.Application.Info.DirectoryPath, "BrabeTroLangSettings.XML")
            ' Only UnauthorizedAccessException is caught here. Any other failure while saving
            ' jumps to the outer HandleError and skips every remaining load step.
            Try
                LangSettings.Save(LangSettingsPath)
            Catch ex As UnauthorizedAccessException
                blnLangSaveError = True
                LangSettings = Nothing

            End Try
            ' The language file moves to the Personal folder when saving failed or the
            ' program-folder copy is read-only.
            If blnLangSaveError OrElse _
                (File.GetAttributes(LangSettingsPath) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then 'If the program folder is not accessible try the Personal Folder
                Dim strOldFile As String = LangSettingsPath
                LangSettingsPath = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "BrabeTro"), _
                                                "BrabeTroLangSettings.XML")
                If Not Directory.Exists(Path.GetDirectoryName(LangSettingsPath)) Then
                    My.Computer.FileSystem.CreateDirectory(Path.GetDirectoryName(LangSettingsPath))
                End If
                ' Content is carried over when the Personal copy is missing or was created earlier
                ' than the program-folder file. During the Save, LangSettingsPath still names the
                ' old file and is switched to the new path afterwards.
                If Not File.Exists(LangSettingsPath) OrElse _
                    File.GetCreationTime(LangSettingsPath) < File.GetCreationTime(strOldFile) Then
                    Dim strNewLangSettingsPath As String = LangSettingsPath
                    LangSettingsPath = strOldFile
                    LangSettings.Save(strNewLangSettingsPath)
                    LangSettingsPath = strNewLangSettingsPath
                End If

            End If

            CheckForPreviousVersion()

            ts1 = New TimeSpan(Now.Ticks - lngTicks)
            lngTicks = Now.Ticks

            ''''''''''''''''''''''''''
            '   Sprachdefinitionen   '
            ''''''''''''''''''''''''''
            gStatus = "frmMain.frmMain_Load Set Language"
            ' Defaults to "Deutsch" when nothing is stored. Under Option Compare Text the
            ' comparison below ignores case, so a stored value differing only in case does not
            ' call the setter.
            Dim Spr As String = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "Language", "Deutsch", "")
            If Not Language(True) = Spr Then
                Language(True) = Spr
            End If
            '''''''''''''''''''''''''

            frmInfo.lfrmMain = Me

            ' Two-way link, so the list view and the tree view can each reach the other.
            Listview.tvFTP = clsTV
            clsTV.lvFTP = Listview

            Listview.blnCheckRawItems = True

            ts1 = New TimeSpan(Now.Ticks - lngTicks)
            lngTicks = Now.Ticks

            ShowInfo()
            ts1 = New TimeSpan(Now.Ticks - lngTicks)
            lngTicks = Now.Ticks
            '''''''''''''''''''''''''
            '   Databaseinterface   '
            '''''''''''''''''''''''''
            gNoDB = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "gNoDB", False, "")
            ' The -nodb switch can only turn the database off. When the stored setting already
            ' disables it, the command line cannot turn it back on.
            If Not gNoDB Then
                gNoDB = My.Application.CommandLineArgs.Contains("-nodb")
            End If

            mnuDataBase.Enabled = False
            mnuDataBase.Checked = Not gNoDB

            mnuDataBase.Enabled = True

            ts1 = New TimeSpan(Now.Ticks - lngTicks)
            lngTicks = Now.Ticks

            If gThrowEx Then
                mnuThrowEx.Visible = True
            End If

            ' Handlers are added on every run of this method; the same handler would be added
            ' again if load ran twice.
            AddHandler UndoChanged, AddressOf UpdateUndo
            AddHandler RedoChanged, AddressOf UpdateRedo
            AddHandler ClsGlobal.CloseAllOpenFiles, AddressOf Me.CloseAllOpenFiles
            AddHandler FolderAdded, AddressOf AddFolderEvent

            AddHandler clsTV.cmnuUndo.Click, AddressOf Me.UndoToolStripMenuItem_Click
            AddHandler clsTV.cmnuRedo.Click, AddressOf Me.RedoToolStripMenuItem_Click

            AddHandler Listview.cmnuUndo.Click, AddressOf Me.UndoToolStripMenuItem_Click
            AddHandler Listview.cmnuRedo.Click, AddressOf Me.RedoToolStripMenuItem_Click

            gStatus = "frmMain.frmMain_Load Create frmViewer"
            'create frmViewer
            _frmViewer = New frmViewer()
            _frmViewer.lFrmMain = Me
            frmResizePictures._frmViewer = _frmViewer
            modGrafics._frmViewer = _frmViewer

            gStatusLabel = TSSLbl
            ' The global status bar and the list view each get their own
            ' NonErrorToolStripProgressBar wrapper around the same sbpbar1.
            gStatusProgressbar = New NonErrorToolStripProgressBar(sbpbar1)
            Listview.StatusLabel = TSSLbl
            Listview.StatusProgressbar = New NonErrorToolStripProgressBar(sbpbar1)

            Listview.Application = My.Application
            clsTV.Application = My.Application

            gStatus = "frmMain.frmMain_Load SetupListviewColumns"

            Listview.SetUpListViewColumns()

            'Check Language
            CType(mnuLanguage.DropDownItems("mnuLang" & _
                    ClsGlobal.Language(True)), ToolStripMenuItem).Checked = True

            PrintDocument1.DocumentName = "PhotoPrinter"

            gStatus = "frmMain.frmMain_Load InitPicturesPerPrintMenu"
            InitPicturesPerPrintMenu()

            gStatus = "frmMain.frmMain_Load Add CreateNewFolderMenu"
            cmnuNewT = cmnuB.Items.Add(NewToolStripMenuItem.Text, _
                                       NewToolStripMenuItem.Image, AddressOf NewToolStripMenuItem_Click)
            cmnuNewT.Tag = NewToolStripMenuItem.Tag
            cmnuNewT.Name = NewToolStripMenuItem.Name
            cmnuNewT.Enabled = NewToolStripMenuItem.Enabled

            ' Order matters: the New item and this separator come first, then InitCMenu appends
            ' the Edit items after them.
            cmnuB.Items.Add(New ToolStripSeparator)

            ts1 = New TimeSpan(Now.Ticks - lngTicks)
            lngTicks = Now.Ticks

            gStatus = "frmMain.frmMain_Load InitCMenu EditToolStripMenu"
            InitCMenu(EditToolStripMenuItem.DropDownItems, _
                    cmnuB.Items)

            ts1 = New TimeSpan(Now.Ticks - lngTicks)
            lngTicks = Now.Ticks

            gStatus = "frmMain.frmMain_Load InitRegApps"
            InitRegApps()

            ts1 = New TimeSpan(Now.Ticks - lngTicks)
            lngTicks = Now.Ticks

            gStatus = "frmMain.frmMain_Load LoadSettings"
            LoadSettings()

            ts1 = New TimeSpan(Now.Ticks - lngTicks)
            lngTicks = Now.Ticks

            gStatus = "frmMain.frmMain_Load Update Undo/ Redo"
            ' Called directly so the undo and redo menus match the current state before any
            ' UndoChanged or RedoChanged event arrives.
            UpdateUndo(Me, New System.EventArgs)
            UpdateRedo(Me, New System.EventArgs)
            ts1 = New TimeSpan(Now.Ticks - lngTicks)
            lngTicks = Now.Ticks

            gStatus = "frmMain.frmMain_Load Enable Menus"
            CutToolStripMenuItem.Enabled = False
            CopyToolStripMenuItem.Enabled = False
            ' Paste is enabled only when the clipboard holds a file drop list. A clipboard access
            ' error is shown but does not stop loading.
            Try
                If Clipboard.ContainsFileDropList Then
                    PasteToolStripMenuItem.Enabled = True
                Else
                    PasteToolStripMenuItem.Enabled = False
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

            'Open With
            OpenwithautoMenu = _OpenWithAutoMenu
            ''''''''''''''''''''''

            'Check if Printing is enabled
            If _blnPrintingEnabled Then
                'Set Pagesetup values
                PageSetupDialog1.PageSettings.Landscape = False
                PageSetupDialog1.EnableMetric = True

                'Set Margins
                If Not _blnMarginSet Then
                    ts1 = New TimeSpan(Now.Ticks - lngTicks)
                    lngTicks = Now.Ticks

                    ' Margins takes left, right, top, bottom, so HardMarginX fills both sides and
                    ' HardMarginY fills top and bottom. CInt rounds half to even, so a hard margin
                    ' of 16.5 becomes 16.
                    PageSetupDialog1.PageSettings.Margins = New Printing.Margins(CInt(PageSetupDialog1.PageSettings.HardMarginX), _
                                                                                 CInt(PageSetupDialog1.PageSettings.HardMarginX), _
                                                                                 CInt(PageSetupDialog1.PageSettings.HardMarginY), _
                                                                                 CInt(PageSetupDialog1.PageSettings.HardMarginY))

                    ts1 = New TimeSpan(Now.Ticks - lngTicks)
                    lngTicks = Now.Ticks
                End If
            End If

            ts1 = New TimeSpan(Now.Ticks - lngTicks)
            lngTicks = Now.Ticks

            gStatus = "frmMain.frmMain_Load InitLang"
            Initlang("")

            ts1 = New TimeSpan(Now.Ticks - lngTicks)
            lngTicks = Now.Ticks

            ' The license check is skipped under a debugger unless -sl is given.
            If Not Debugger.IsAttached OrElse My.Application.CommandLineArgs.Contains("-sl") Then

                ' A stored version that differs from AppVersion, including the empty default on
                ' first run, shows the dialog. Only Yes records acceptance; any other result ends
                ' the process.
                If ClsGlobal.GetSetting("PhotoPrinter", "Settings", "LicenseAcceptedVersion", "", "") <> AppVersion Then
                    Select Case frmLicense.ShowDialog()
                        Case DialogResult.Yes
                            ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "LicenseAcceptedVersion", AppVersion)

                        Case Else
                            End
                    End Select
                End If
            End If

            ts1 = New TimeSpan(Now.Ticks - lngTicksStart)
            lngTicksStart = Now.Ticks

            mnuOptionsMono.Visible = False
            ' Zero handles stand for an empty clipboard-change notification, run once so the
            ' clipboard-dependent state is refreshed before InitFinal.
            frmClip_ClipboardChanged(sender, New ClipBoardEventArgs(IntPtr.Zero, IntPtr.Zero))
            InitFinal()

        Catch ex As Exception
            ' Any uncaught exception above lands here, and every step after the failing one is
            ' skipped.
            HandleError(ex, "frmMain.frmMain_Load")
        End Try

        ' Thrown outside the Try, so this test exception leaves the handler instead of going to
        ' HandleError.
        If My.Application.CommandLineArgs.Contains("-err") Then
            Throw New ApplicationException("Test Error")
        End If

        ' Total covers the whole handler, including time spent in the license dialog. With the
        ' default text, 2.5 seconds shows "Gesamtzeit: 2.5 Sekunden".
        ts1 = New TimeSpan(Now.Ticks - lngTicksStartProc)
        'set last status text
        SetStatusLabel(String.Format(GetLang("TotalTime", "Gesamtzeit: {0} Sekunden", "general"), ts1.TotalSeconds))

    End Sub

    Private Sub checkForUpdate()
        Try
            ' BeginInvoke runs UpdateAvailableDel on a pool thread. The loop pumps messages so the
            ' window stays responsive while it waits, and EndInvoke then returns the result.
            Dim IsUpdateAvailable As New UpdateAvailableDelegate(AddressOf UpdateAvailableDel)
            Dim IAsyncResult As System.IAsyncResult = IsUpdateAvailable.BeginInvoke(Nothing, Nothing)
            While Not IAsyncResult.IsCompleted
                My.Application.DoEvents()
            End While
            Dim result As EnumUpdate = IsUpdateAvailable.EndInvoke(IAsyncResult)
            gblnUpdateAvailable = result = EnumUpdate.Available
            ' An Error result is turned into an exception so it takes the same HTTP fallback path
            ' as any other failure.
            If result = EnumUpdate.Error Then
                Throw New ApplicationException("UpdateAvailableError")
            End If
        Catch ex As Exception
            MessageBox.Show(GetLang("NotClickOnce", "Die Anwendung wurde nicht vom Start-Menü aus gestartet. " & vbCrLf & _
                                    "Sie müssen manuell updaten! " & vbCrLf & _
                                    "Bitte starten Sie die Anwendung nach dem Update neu vom Start-Menü aus!", "general"), "Update", _
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Dim lclApp As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
            ' An install path inside LocalApplicationData selects the .application manifest; any
            ' other location selects the MSI. Each case has a separate 64-bit URL.
            If My.Application.Info.DirectoryPath.IndexOf(lclApp) <> -1 Then
                If Not clsApi.Is64Bit Then
                    CheckForUpdateHttp("http://downloads.example/app/BrabeTro.application", "BrabeTro.application")
                Else
                    CheckForUpdateHttp("http://downloads.example/app64/BrabeTro64.application", "BrabeTro.application")
                End If
            Else
                If Not clsApi.Is64Bit Then
                    CheckForUpdateHttp("http://downloads.example/setup/SetupBrabeTro.msi", "SetupBrabeTro.msi")
                Else
                    CheckForUpdateHttp("http://downloads.example/setup64/SetupBrabeTro64.msi", "SetupBrabeTro64.msi")
                End If
            End If
            ' Cleared whatever the HTTP check did. That path starts any downloaded installer
            ' itself and reports through gblnUpdateHTTP.
            gblnUpdateAvailable = False
        End Try
        If gblnUpdateAvailable Then
            mnuUpdate.Enabled = True
        Else
            mnuUpdate.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Runs on the delegate's pool thread. Every exception, such as the one
    ''' My.Application.Deployment raises when the application was not deployed through ClickOnce, is
    ''' collapsed into EnumUpdate.Error.
    ''' </summary>
    Private Function UpdateAvailableDel() As EnumUpdate
        Try
            If My.Application.Deployment.CheckForUpdate() Then
                Return EnumUpdate.Available
            Else
                Return EnumUpdate.NotAvailable
            End If
        Catch
            Return EnumUpdate.Error
        End Try
    End Function

    ''' <summary>
    ''' Downloads Url and starts it when the server copy is newer by calendar day than this
    ''' executable. gblnUpdateHTTP is True only after the downloaded file was started.
    ''' </summary>
    Public Sub CheckForUpdateHttp(ByVal Url As String, Optional ByVal SetupFile As String = "BrabeTro.application")
        Dim httpReq As HttpWebRequest = Nothing
        Dim lastMod, lastModLocal As New Date
        Dim httpResponse As HttpWebResponse = Nothing
        Dim strem As System.IO.Stream = Nothing
        Dim strSetup As String = Nothing

        gblnUpdateHTTP = False
        Try
            'get the time on the server
            httpReq = CType( _
                WebRequest.Create(Url), _
                System.Net.HttpWebRequest)
            httpReq.Method = "GET"
            httpResponse = CType( _
                httpReq.GetResponse(), _
                System.Net.HttpWebResponse)
            lastMod = httpResponse.LastModified

            lastModLocal = File.GetLastWriteTime(Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.AssemblyName & ".exe"))

            ' Only dates are compared, times are ignored. A server file from the same day as the
            ' local executable is not downloaded; one from the next day is.
            If lastModLocal.Date < lastMod.Date Then
                'Save the setup
                Try
                    strem = httpResponse.GetResponseStream()
                    ' The response body is written to the path getTmpFile returns. FileMode.Create
                    ' replaces any file already there.
                    strSetup = getTmpFile(SetupFile, "", "", False)
                    Using write As New System.IO.FileStream(strSetup, FileMode.Create)
                        Try
                            'Write the setup to the file
                            strem.CopyTo(write)

                        Finally
                            write.Close()
                        End Try
                    End Using
                Finally
                    ' Errors while closing the stream are swallowed, so the download result still
                    ' decides what happens next.
                    Try
                        'release the resources 
                        strem.Close()
                        strem.Dispose()

                    Catch
                    End Try
                End Try

                Try

                    ' Process.Start opens the file through its shell association. Exit Sub still
                    ' runs the outer Finally, so the response is closed.
                    Process.Start(strSetup)

                    gblnUpdateHTTP = True

                    Exit Sub

                Catch ex As Exception
                    MsgBox(ex.Message)
                    Exit Sub
                End Try

            Else
                gblnUpdateHTTP = False
            End If
        Catch ex As Exception
            ' Request failures, e.g. a WebException for an unreachable URL, are reported here and
            ' leave gblnUpdateHTTP False.
            HandleError(ex, "frmMain.CheckForUpdateHttp")
        Finally
            ' Runs on every path, including the early Exit Sub, so the HTTP response is always
            ' released.
            If Not httpResponse Is Nothing Then
                httpResponse.Close()
            End If
            httpReq = Nothing
        End Try

    End Sub


End Class
