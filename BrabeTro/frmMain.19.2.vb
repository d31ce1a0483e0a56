' Runs the main form's startup and the update check. The startup chooses writable places for the
' log, the settings file and the language file, falling back to a BrabeTro folder under the user's
' Personal folder. It then reads command-line switches, links the list view, tree and viewer to
' each other, builds the menus, loads settings and asks for the license. Each stage is timed with
' Now.Ticks and Debug.Print, and the total is shown in the status label. The update check runs
' UpdateAvailableDel on another thread while pumping messages, and turns on the update menu from
' its result.
Option Compare Text
Option Explicit On
Option Strict On
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal
Imports System.Drawing.Printing

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements LibBrabeTro.IFrmLang

#Region "Member"

#End Region

#Region "Edit Menu"

#End Region

#Region "Update Menu"

#End Region

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ts As New TimeSpan
        Dim start As Long
        ' start is reset after each stage, start1 measures up to the license step, and start2
        ' measures the whole load.
        Dim start1 As Long = Now.Ticks
        Dim start2 As Long = Now.Ticks
        start = Now.Ticks

        Try
            gStatus = "frmMain.frmMain_Load SetLogfile"
            Try
                gLog = My.Application.Log
                Dim blnFirstLoop As Boolean = True
                Dim strLOGFile As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "BrabeTro")
                ' Each pass runs only if the pass before it failed. Pass 0 tries the program
                ' folder; on an access error the path moves to Personal\BrabeTro\BrabeTro and the
                ' next pass retries. A third failure (i = 2) rethrows, and the catch below only
                ' shows a message, so the load goes on without a working log.
                For i As Integer = 0 To 2
                    If blnFirstLoop = False Then Exit For
                    blnFirstLoop = False
                    Try
                        gLog.DefaultFileLogWriter.BaseFileName = strLOGFile
                        gLog.WriteEntry("BrabeTro started. Version: " & AppVersion & ". Date: " & Now.ToString)
                    Catch exUnauthorizedAccessException As UnauthorizedAccessException
                        strLOGFile = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "BrabeTro")
                        If IO.Directory.Exists(strLOGFile) = False Then My.Computer.FileSystem.CreateDirectory(strLOGFile)
                        strLOGFile = IO.Path.Combine(strLOGFile, "BrabeTro")
                        blnFirstLoop = True
                        If i = 2 Then Throw exUnauthorizedAccessException
                    End Try
                Next 'i
            Catch ex As Exception
                MsgBox(GetLang("OpenLogErr", "Error opening Log! ", "general") & clsErrorHandling.MakeErrText(ex, "", False))
            End Try
            ts = New TimeSpan(Now.Ticks - start)
            Debug.Print("Init Log: " & ts.TotalSeconds)
            start = Now.Ticks
            gStatus = " Set Commandline Options"
            ' Each switch is set only when an argument equals it exactly as a whole word; for
            ' example, "-debug" does not turn on gDebug.
            gDebug = My.Application.CommandLineArgs.Contains("-d")
            gMsgBox = My.Application.CommandLineArgs.Contains("-m")
            gWIN32 = My.Application.CommandLineArgs.Contains("-w32")
            gThrowEx = My.Application.CommandLineArgs.Contains("-ex")
            ts = New TimeSpan(Now.Ticks - start)
            Debug.Print("Set Commandline Options: " & ts.TotalSeconds)
            start = Now.Ticks

            gStatus = "frmMain.frmMain_Load Set SettingsPath"
            gPhotoPrinterSettingsPath = IO.Path.Combine(My.Application.Info.DirectoryPath, "BrabeTroSettings.XML")
            Dim blnDir As Boolean
            Try
                ' Trial write: if SaveSetting throws, the settings XML moves to the
                ' Personal\BrabeTro folder, which is created if needed.
                SaveSetting("Test", "Test", "Test", "Test")
            Catch ex As Exception
                blnDir = True
            End Try
            If blnDir Then

                gPhotoPrinterSettingsPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "BrabeTro")
                If IO.Directory.Exists(gPhotoPrinterSettingsPath) = False Then My.Computer.FileSystem.CreateDirectory(gPhotoPrinterSettingsPath)
                gPhotoPrinterSettingsPath = IO.Path.Combine(gPhotoPrinterSettingsPath, "BrabeTroSettings.XML")
                If gDebug Then MsgBox("New SettingsPath: " & gPhotoPrinterSettingsPath)
            End If
            ts = New TimeSpan(Now.Ticks - start)
            Debug.Print("Set Settings Path: " & ts.TotalSeconds)
            start = Now.Ticks


            ' Prints usage to the console and ends the program at once, before any form setup
            ' runs.
            If My.Application.CommandLineArgs.Contains("-h") OrElse My.Application.CommandLineArgs.Contains("--help") Then
                Console.WriteLine("BrabeTro " & AppVersion & vbNewLine & _
                 "Usage: BrabeTro.exe <Options> <Folder/File>" & vbNewLine & _
                    "-d Debug Mode" & vbNewLine & _
                      "-nodb no Database" & vbNewLine & _
                        "-w32 Win32 Bit Mode (for mono version)" & vbNewLine & _
                          "-ex Show Menu to throw exception" & vbNewLine & _
                            "-h and --help Show help")

                End


            End If


            gApplication = My.Application
            gStatus = "frmMain.frmMain_Load Start"
            Dim blnerr As Boolean
            LangSettingsPath = IO.Path.Combine(My.Application.Info.DirectoryPath, "BrabeTroLangSettings.XML")
            Try
                ' Saving the language file doubles as a write test. An access error, or a
                ' read-only file, moves LangSettingsPath to Personal\BrabeTro.
                LangSettings.Save(LangSettingsPath)
            Catch ex As UnauthorizedAccessException
                blnerr = True
                LangSettings = Nothing
            End Try
            If blnerr OrElse (IO.File.GetAttributes(LangSettingsPath) And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly Then
                Dim strOldLangSettingsPath As String = LangSettingsPath
                LangSettingsPath = IO.Path.Combine(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "BrabeTro"), "BrabeTroLangSettings.XML")
                If IO.Directory.Exists(IO.Path.GetDirectoryName(LangSettingsPath)) = False Then My.Computer.FileSystem.CreateDirectory(IO.Path.GetDirectoryName(LangSettingsPath))
                ' The per-user copy is written when it is missing or was created before the copy
                ' in the program folder. LangSettingsPath briefly points back at the old file
                ' during Save and ends up on the new one.
                If IO.File.Exists(LangSettingsPath) = False OrElse IO.File.GetCreationTime(LangSettingsPath) < IO.File.GetCreationTime(strOldLangSettingsPath) Then
                    Dim strTEMP As String = LangSettingsPath
                    LangSettingsPath = strOldLangSettingsPath
                    LangSettings.Save(strTEMP)
                    LangSettingsPath = strTEMP
                End If
            End If


            CheckForPreviousVersion()


            ts = New TimeSpan(Now.Ticks - start)
            Debug.Print("Set LangSettingspath: " & ts.TotalSeconds)
            start = Now.Ticks


            gStatus = "frmMain.frmMain_Load Set Language"
            ' Defaults to "Deutsch"; the Language setter is called only when the stored value
            ' differs.
            Dim strLang As String = GetSetting("PhotoPrinter", "Settings", "Language", "Deutsch", "")
            If Language(True) <> strLang Then Language(True) = strLang
            frmInfo.lfrmMain = Me
            ' The list view and tree hold references to each other.
            Listview.tvFTP = clsTV
            clsTV.lvFTP = Listview
            Listview.blnCheckRawItems = True

            ts = New TimeSpan(Now.Ticks - start)
            Debug.Print("Set Language: " & ts.TotalSeconds)
            start = Now.Ticks

            ShowInfo()

            ts = New TimeSpan(Now.Ticks - start)
            Debug.Print("Show Info: " & ts.TotalSeconds)
            start = Now.Ticks

            ' The stored setting can only be turned on by -nodb, never turned off by it.
            gNoDB = CBool(GetSetting("PhotoPrinter", "Settings", "gNoDB", CStr(False), ""))
            If gNoDB = False Then gNoDB = My.Application.CommandLineArgs.Contains("-nodb")
            Me.mnuDataBase.Enabled = False
            Me.mnuDataBase.Checked = Not gNoDB
            Me.mnuDataBase.Enabled = True

            ts = New TimeSpan(Now.Ticks - start)
            Debug.Print("Enable DataBASE: " & ts.TotalSeconds)
            start = Now.Ticks

            If gThrowEx Then Me.mnuThrowEx.Visible = True

            AddHandler UndoChanged, AddressOf UpdateUndo
            AddHandler RedoChanged, AddressOf UpdateRedo
            AddHandler ClsGlobal.CloseAllOpenFiles, AddressOf CloseAllOpenFiles
            AddHandler ClsGlobal.FolderAdded, AddressOf AddFolderEvent


            ' The tree's and the list's context-menu Undo/Redo share the main menu's handlers.
            AddHandler clsTV.cmnuUndo.Click, AddressOf UndoToolStripMenuItem_Click
            AddHandler clsTV.cmnuRedo.Click, AddressOf RedoToolStripMenuItem_Click
            AddHandler Listview.cmnuUndo.Click, AddressOf UndoToolStripMenuItem_Click
            AddHandler Listview.cmnuRedo.Click, AddressOf RedoToolStripMenuItem_Click


            gStatus = "frmMain.frmMain_Load Create frmViewer"
            ' One viewer instance is shared by this form, frmResizePictures and modGrafics.
            _frmViewer = New frmViewer
            _frmViewer.lFrmMain = Me
            frmResizePictures._frmViewer = Me._frmViewer
            modGrafics._frmViewer = Me._frmViewer


            gStatusLabel = Me.TSSLbl

            ' The global and list-view progress wrappers both drive the same sbpbar1 control.
            gStatusProgressbar = New NonErrorToolStripProgressBar(Me.sbpbar1)
            Listview.StatusLabel = Me.TSSLbl
            Listview.StatusProgressbar = New NonErrorToolStripProgressBar(Me.sbpbar1)
            Listview.Application = My.Application
            clsTV.Application = My.Application
            gStatus = "frmMain.frmMain_Load SetupListviewColumns"
            Listview.SetUpListViewColumns()

            ' The item name is built from the language, e.g. "Deutsch" gives "mnuLangDeutsch". If
            ' no item has that name, this line throws, and the outer catch skips the rest of the
            ' load.
            CType(Me.mnuLanguage.DropDownItems("mnuLang" & Language(True)), ToolStripMenuItem).Checked = True


            Me.PrintDocument1.DocumentName = "PhotoPrinter"

            gStatus = "frmMain.frmMain_Load InitPicturesPerPrintMenu"
            InitPicturesPerPrintMenu()


            gStatus = "frmMain.frmMain_Load Add CreateNewFolderMenu"
            ' A copy of the New menu item, with its tag, name, enabled state and click handler,
            ' goes into cmnuB, followed by a separator.
            cmnuNewT = CType(cmnuB.Items.Add(Me.NewToolStripMenuItem.Text, Me.NewToolStripMenuItem.Image, AddressOf NewToolStripMenuItem_Click), ToolStripMenuItem)
            cmnuNewT.Tag = Me.NewToolStripMenuItem.Tag
            cmnuNewT.Name = Me.NewToolStripMenuItem.Name
            cmnuNewT.Enabled = Me.NewToolStripMenuItem.Enabled
            cmnuB.Items.Add(New ToolStripSeparator)

            ts = New TimeSpan(Now.Ticks - start)
            Debug.Print("Init Forms and Controls: " & ts.TotalSeconds)
            start = Now.Ticks

            gStatus = "frmMain.frmMain_Load InitCMenu EditToolStripMenu"
            InitCMenu(Me.EditToolStripMenuItem.DropDownItems, cmnuB.Items)


            ts = New TimeSpan(Now.Ticks - start)
            Debug.Print("InitCMenu: " & ts.TotalSeconds)
            start = Now.Ticks

            gStatus = "frmMain.frmMain_Load InitRegApps"
            InitRegApps()

            ts = New TimeSpan(Now.Ticks - start)
            Debug.Print("InitRegApps: " & ts.TotalSeconds)
            start = Now.Ticks


            gStatus = "frmMain.frmMain_Load LoadSettings"
            LoadSettings()

            ts = New TimeSpan(Now.Ticks - start)
            Debug.Print("LoadSettings: " & ts.TotalSeconds)
            start = Now.Ticks

            gStatus = "frmMain.frmMain_Load Update Undo/ Redo"
            ' Called directly so the Undo and Redo menus start out matching the current stacks.
            UpdateUndo(Me, New System.EventArgs)
            UpdateRedo(Me, New System.EventArgs)


            ts = New TimeSpan(Now.Ticks - start)
            Debug.Print("UpdateUndo/Redo: " & ts.TotalSeconds)
            start = Now.Ticks

            gStatus = "frmMain.frmMain_Load Enable Menus"
            Me.CutToolStripMenuItem.Enabled = False
            Me.CopyToolStripMenuItem.Enabled = False
            Try
                ' Paste is offered only for a file drop list. Clipboard access can throw while
                ' another process holds the clipboard; that is reported and the load continues.
                If Clipboard.ContainsFileDropList = True Then
                    Me.PasteToolStripMenuItem.Enabled = True
                Else
                    Me.PasteToolStripMenuItem.Enabled = False
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

            Me.OpenwithautoMenu = Me._OpenWithAutoMenu

            If _blnPrintingEnabled = True Then
                PageSetupDialog1.PageSettings.Landscape = False
                PageSetupDialog1.EnableMetric = True
                If Me._blnMarginSet = False Then
                    ts = New TimeSpan(Now.Ticks - start)
                    Debug.Print("Enable Menus1: " & ts.TotalSeconds)
                    start = Now.Ticks

                    ' Margins(left, right, top, bottom): the sides take HardMarginX and the top
                    ' and bottom take HardMarginY, rounded to whole hundredths of an inch by CInt.
                    PageSetupDialog1.PageSettings.Margins = New Margins(CInt(PageSetupDialog1.PageSettings.HardMarginX), CInt(PageSetupDialog1.PageSettings.HardMarginX), CInt(PageSetupDialog1.PageSettings.HardMarginY), CInt(PageSetupDialog1.PageSettings.HardMarginY))
                    ts = New TimeSpan(Now.Ticks - start)
                    Debug.Print("Enable Menus Margins: " & ts.TotalSeconds)
                    start = Now.Ticks

                End If
            End If
            ts = New TimeSpan(Now.Ticks - start)
            Debug.Print("Enable Menus final: " & ts.TotalSeconds)
            start = Now.Ticks
            gStatus = "frmMain.frmMain_Load InitLang"
            Initlang("")

            ts = New TimeSpan(Now.Ticks - start)
            Debug.Print("InitLang: " & ts.TotalSeconds)
            start = Now.Ticks

            ' Skipped under a debugger unless -sl is given. The dialog appears again whenever the
            ' stored accepted version differs from AppVersion.
            If System.Diagnostics.Debugger.IsAttached = False OrElse My.Application.CommandLineArgs.Contains("-sl") Then
                If GetSetting("PhotoPrinter", "Settings", "LicenseAcceptedVersion", "", "") <> AppVersion Then
                    Dim dlgres As DialogResult = frmLicense.ShowDialog()
                    If dlgres = Windows.Forms.DialogResult.Yes Then
                        SaveSetting("PhotoPrinter", "Settings", "LicenseAcceptedVersion", AppVersion)
                    Else
                        ' Close is requested here, but the statements after this If still run.
                        Me.Close()
                    End If
                End If
            End If

            ts = New TimeSpan(Now.Ticks - start1)
            Debug.Print("Start Prelimaries: " & ts.TotalSeconds)
            start1 = Now.Ticks
            Me.mnuOptionsMono.Visible = False
            ' Called with zero handles so the clipboard-dependent menus get their first state
            ' without a real clipboard event.
            frmClip_ClipboardChanged(sender, New ClipBoardEventArgs(IntPtr.Zero, IntPtr.Zero))
            InitFinal()


        Catch ex As Exception
            ' Any exception in the stages above is reported here, and the timing below still runs.
            clsErrorHandling.HandleError(ex, "frmMain.frmMain_Load")
        End Try

        ' Thrown outside the Try, so HandleError does not catch it.
        If My.Application.CommandLineArgs.Contains("-err") Then Throw New ApplicationException("Test Error")
        ts = New TimeSpan(Now.Ticks - start2)
        Debug.Print("TOTAL TIME: " & ts.TotalSeconds.ToString)

        ' The localized format fills {0} with the seconds, e.g. "Gesamtzeit: 2.5 Sekunden".
        SetStatusLabel(String.Format(GetLang("TotalTime", "Gesamtzeit: {0} Sekunden", "general"), ts.TotalSeconds))
    End Sub


    Private Sub checkForUpdate()
        Try
            Dim dlg As UpdateAvailableDelegate
            dlg = AddressOf UpdateAvailableDel
            ' The check runs on a pool thread while DoEvents keeps the form responding; EndInvoke
            ' then returns its result.
            Dim ir As IAsyncResult = dlg.BeginInvoke(Nothing, Nothing)
            While ir.IsCompleted = False
                My.Application.DoEvents()
            End While
            Dim u As EnumUpdate = dlg.EndInvoke(ir)
            gblnUpdateAvailable = (u = EnumUpdate.Available)
            ' An error result is thrown so that it takes the same fallback path as a real
            ' exception.
            If u = EnumUpdate.Error Then Throw New ApplicationException("UpdateAvailableError")
        Catch ex As Exception
            MessageBox.Show(GetLang("NotClickOnce", "Die Anwendung wurde nicht vom Start-Menü aus gestartet. " & vbNewLine & _
                            "Sie müssen manuell updaten! " & vbNewLine & _
                             "Bitte starten Sie die Anwendung nach dem Update neu vom Start-Menü aus!", "general"), "Update", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Dim strLocal As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            ' Programs installed under LocalApplicationData check the per-user deployment
            ' manifest, others check the installer package. Within each, clsApi.Is64Bit picks the
            ' 32- or 64-bit file.
            If My.Application.Info.DirectoryPath.IndexOf(strLocal) <> -1 Then
                If clsApi.Is64Bit = False Then
                    CheckForUpdateHttp("http://updates.example/Publish/BrabeTro.application", "BrabeTro.application")
                Else
                    CheckForUpdateHttp("http://updates.example/Publish64_02/BrabeTro64.application", "BrabeTro.application")
                End If
            Else
                If clsApi.Is64Bit = False Then
                    CheckForUpdateHttp("http://updates.example/Windows/SetupBrabeTro.msi", "SetupBrabeTro.msi")
                Else
                    CheckForUpdateHttp("http://updates.example/Windows64/SetupBrabeTro64.msi", "SetupBrabeTro64.msi")
                End If
            End If

            ' After the fallback check the menu stays off, whatever CheckForUpdateHttp found.
            gblnUpdateAvailable = False

        End Try
        If gblnUpdateAvailable = True Then
            Me.mnuUpdate.Enabled = True
        Else
            Me.mnuUpdate.Enabled = False

        End If

    End Sub

    ''' <summary>
    ''' Runs on the pool thread started by checkForUpdate. CheckForUpdate throws when the program
    ''' was not deployed over the network, and that case becomes EnumUpdate.Error.
    ''' </summary>
    Private Function UpdateAvailableDel() As EnumUpdate
        Try
            If My.Application.Deployment.CheckForUpdate() = True Then
                Return EnumUpdate.Available
            Else
                Return EnumUpdate.NotAvailable
            End If
        Catch ex As Exception

            Return EnumUpdate.Error
        End Try
    End Function

End Class
