' Restores the main window's saved preferences at startup and passes RAW image handling to an
' external converter program. LoadSettings reads each value through ClsGlobal.GetSetting under
' "PhotoPrinter"/"Settings", giving the current or built-in value as the default. It pushes the
' results into the listview, the settings forms, the viewer, the print setup and the shared
' ClsGlobal and clsGrafics fields, and ends by calling UpdateRawSettings. ConvertImageRaw fills in
' the stored conversion template, runs the converter and waits up to a minute for it.
#Const DEBUG = True
Option Strict On
Option Explicit On

Imports System.IO
Imports System.IO.File
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Security.Permissions
Imports System.Drawing.Drawing2D
Imports Microsoft.Win32
Imports System.Text.RegularExpressions
Imports LibBrabeTro.ClsGlobal
Imports LibBrabeTro.clsGrafics
Imports LibBrabeTro.frmSettings
Imports LibBrabeTro.clsCrypto
Imports prjFTP.frmFTP
Imports System.Deployment.Application
Imports clsPPData
Imports System.Text
Imports LibBrabeTro
Imports LibBrabeTro.ClsExif
Imports LibBrabeTro.clsHelp

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private f As System.Text.RegularExpressions.Regex

    ''' <summary>
    ''' Each stored string is converted with CDbl, CBool, CInt or CSng, so a value that does not
    ''' parse throws out of this method. _frmViewer must already exist, because its Bounds supply a
    ''' default below.
    ''' </summary>
    Private Sub LoadSettings()
        clsGrafics.AutoCorrectThreshhold = CDbl(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "AutoCorrectThreshhold", CStr(0.001), ""))
        Listview.blnDontDrawItemFTPWebDav = CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "blnDontDrawItemFTPWebDav", CStr(False), ""))
        ' The menu shows the inverse of the "don't draw" flag, so checked means FTP/WebDav
        ' pictures are drawn.
        mnuShowPicturesFTPWebDav.Checked = Not Listview.blnDontDrawItemFTPWebDav

        Listview.ThumbsFast = CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "ThumbsFast", CStr(True), ""))
        Listview.FolderPreview = CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "FolderPreview", CStr(True), ""))

        clsTV.InitialDir = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "InitialDir", Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "")
        _InitialPCatID = CLng(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "InitialPCatID", CStr(0), ""))
        ClsGlobal.SendToPathThunderBird = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "SendToPath", "", "")

        _InitialTVDataPath = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "clsTVDataPath", "", "")

        _blnSimpleMapi = CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "blnSimpleMapi", CStr(False), ""))

        ' Browsing starts in the initial tree directory.
        _curPath = clsTV.InitialDir
        ClsGlobal.gStatus = "frmMain.LoadSettings  InitialDir loaded: " & clsTV.InitialDir

        _picsPerPage = CInt(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "PicsPerPage", CStr(4), ""))
        ' -1 means "print by size" rather than "print by count", so it skips clamping. Any other
        ' count is forced into the NumericUpDown range, because setting Value outside
        ' Minimum..Maximum throws.
        If _picsPerPage <> -1 Then
            If _picsPerPage < frmSettings.nudPicsPerPage.Minimum Then
                _picsPerPage = CInt(frmSettings.nudPicsPerPage.Minimum)
            ElseIf _picsPerPage > frmSettings.nudPicsPerPage.Maximum Then
                _picsPerPage = CInt(frmSettings.nudPicsPerPage.Maximum)
            End If
        End If
        _PrintWidth = CSng(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "PrintWidth", CStr(1), ""))
        _PrintHeight = CSng(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "PrintHeight", CStr(1), ""))
        ' Only positive sizes reach the controls; the defaults of 1 pass this test.
        If _PrintHeight > 0 AndAlso _PrintWidth > 0 Then
            frmSettings.nudPicWidth.Value = CDec(_PrintWidth)
            frmSettings.nudPicHeight.Value = CDec(_PrintHeight)
        End If

        ClsGlobal.gStatus = "frmMain.LoadSettings  Set nudPicsPerPage: " & _picsPerPage

        ' With a count such as 4, count mode is selected. With -1, size mode is selected and the
        ' control shows the separately stored "nudPicsPerPage" value, which defaults to 1.
        If _picsPerPage <> -1 Then
            frmSettings.nudPicsPerPage.Value = CDec(_picsPerPage)
            frmSettings.optPrintNumber.Checked = True
            frmSettings.optPrintSize.Checked = False
        Else
            frmSettings.nudPicsPerPage.Value = CDec(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "nudPicsPerPage", CStr(1), ""))
            frmSettings.optPrintNumber.Checked = False
            frmSettings.optPrintSize.Checked = True
        End If

        _blnFitToPage = CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "FitToPage", CStr(False), ""))
        frmSettings.chkFitToPage.Checked = _blnFitToPage

        Listview.ThumbSize = CInt(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "ThumbSize", CStr(150), ""))
        frmImport.UcPictureListview.ThumbSize = Listview.ThumbSize
        ' Maximum is raised to 256 before Value is set, so a stored thumbnail size up to 256 is
        ' accepted. A larger value would throw.
        frmSettings2.nudThumbs.Maximum = 256
        frmSettings2.nudThumbs.Value = Listview.ThumbSize
        ' The view is stored as the integer of the View enum and defaults to the listview's
        ' current view.
        SetView(CType(CInt(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "View", CStr(CInt(Listview.View)), "")), View))
        Dim bounds As String = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "Bounds", My.Computer.Screen.WorkingArea.ToString, "")
        Debug.Print(bounds)

        Dim r As Rectangle
        r = ClsGlobal.strBoundsToRect(bounds)
        ' If the saved rectangle does not lie fully inside the primary screen, for example one
        ' saved on another monitor, the window takes the whole screen bounds instead.
        If Not My.Computer.Screen.Bounds.Contains(r) Then r = My.Computer.Screen.Bounds
        Debug.Print(r.ToString)
        Me.Bounds = r


        ' The viewer's saved bounds are applied without the screen check used above.
        bounds = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "frmViewer_Bounds", _frmViewer.Bounds.ToString, "")
        r = ClsGlobal.strBoundsToRect(bounds)
        _frmViewer.Bounds = r

        ' Printing is enabled only when a printer is installed and the document's printer settings
        ' are valid. Without a printer, the stored margins are not read.
        If PrinterSettings.InstalledPrinters.Count > 0 AndAlso PrintDocument1.PrinterSettings.IsValid Then
            blnPrintingEnabled = True
            Dim mgns As Margins

            mgns = strMarginsToMargins(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "PrintMargins", PageSetupDialog1.PageSettings.Margins.ToString, ""))
            Debug.Print(mgns.ToString)
            ' _blnMarginSet is raised only when the stored margins differ from the page setup's
            ' current margins.
            If Not mgns.Equals(PageSetupDialog1.PageSettings.Margins) Then
                _blnMarginSet = True
                PageSetupDialog1.PageSettings.Margins = mgns
            End If
        Else
            blnPrintingEnabled = False
        End If

        SetStatusBarVisible(CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "StatusStripVisible", CStr(True), "")))
        SetFoldersVisible(CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "FoldersVisible", CStr(True), "")))
        SetToolbarVisible(CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "ToolbarVisible", CStr(True), "")))
        mnuShowSubfolders.Checked = CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "ShowSubFolders", CStr(True), ""))
        ' Splitter positions are restored only while the folders pane is shown. SplitterDistance
        ' throws for an out-of-range value. The empty Catch then keeps the current layout, and if
        ' Split fails, Split2 is not applied either.
        If FoldersToolStripMenuItem.Checked Then
            Try
                SplitContainer.SplitterDistance = CInt(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "Split", CStr(SplitContainer.SplitterDistance), ""))
                SplitContainer1.SplitterDistance = CInt(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "Split2", CStr(SplitContainer1.SplitterDistance), ""))


            Catch ex As Exception
            End Try
        End If

        Listview.MultiThread = CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "MultiThread", CStr(Listview.MultiThread), ""))
        ClsGlobal.blnMultiThread = Listview.MultiThread

        Listview.FileMulti = CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "FileMulti", CStr(Listview.FileMulti), ""))

        Listview.MaxThreads = CInt(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "MaxThreads", CStr(Listview.MaxThreads), ""))
        ' The global thread limit is the larger of the setting and the processor count. For
        ' example, MaxThreads 2 on 8 processors gives 8.
        ClsGlobal.gmaxThreadCount = If(Listview.MaxThreads > Environment.ProcessorCount, Listview.MaxThreads, Environment.ProcessorCount)

        Listview.LastSortColumn = CInt(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "LastSortColumn", CStr(0), ""))

        Listview.cmnuUpdateExif.Checked = CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "cmnuUpdateExif", CStr(False), ""))
        clsTVData.blnUpdateExif = CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "TVData.cmnuUpdateExif", CStr(False), ""))

        ' LastSort holds one SortOrder integer per column. With the default "1,0,0,0,0,0" and
        ' eight columns, column 0 becomes Ascending (1), columns 1-5 None, and columns 6-7 None
        ' because they have no entry. Extra entries are ignored.
        Dim ss As String() = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "LastSort", "1,0,0,0,0,0", "").Split(CType(",", Char()), StringSplitOptions.None)
        For i As Integer = 0 To Listview.Columns.Count - 1
            If i <= ss.GetUpperBound(0) Then
                Listview.LastSort(i) = CType(CInt(ss(i)), SortOrder)
            Else
                Listview.LastSort(i) = SortOrder.None
            End If
        Next

        ' The sort runs only after LastSort is filled for every column.
        Listview.Sort(Listview.LastSortColumn, True)
        ' The command templates contain $Size, $Thumb and $RAWFiles, which are replaced before the
        ' converter is started.
        _RawFastCommand = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "RawFastCommand", "--embedded-image --wb=camera --base-curve=camera --curve=linear --exposure=auto --size=$Size --out-type=jpeg --output=$Thumb $RAWFiles", "")
        _RawCommand = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "RawCommand", "--wb=camera --base-curve=camera --curve=linear --exposure=auto --size=$Size --out-type=jpeg --output=$Thumb $RAWFiles", "")

        _RawConvertCommand = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "RawConvertCommand", "--wb=camera --base-curve=camera --curve=linear --exposure=auto --out-type=jpeg --output=$Thumb $RAWFiles", "")

        _ShowRaw = CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "ShowRaw", CStr(False), ""))
        _SaveRawThumbs = CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "SaveRawThumbs", CStr(False), ""))

        _LoadPicsOnScroll = CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "LoadPicsOnScroll", CStr(False), ""))
        Listview.LoadPicsOnScroll = _LoadPicsOnScroll


        _RawExt = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "RawExt", ".arw", "")
        _RawProgram = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "RawProgram", "", "")

        _OpenWithAutoMenu = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "OpenWithAutoMenuMain", "", "")

        _frmViewer.OpenWithautoMenu = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "OpenWithAutoMenuViewer", "", "")

        _frmViewer.SlideShowTimerMS = CInt(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "SlideShowTimerMS", "5000", ""))

        clsGrafics.jpgCompression = CInt(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "jpgCompression", "95", ""))
        PromptToSaveChanges = CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "PromptToSaveChanges", CStr(True), ""))

        ' The viewer saves JPEGs at the same quality as clsGrafics.
        _frmViewer.UcpB.PicCompression = clsGrafics.jpgCompression
        mnuVirtual.Checked = CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "VirtualMode", CStr(mnuVirtual.Checked), ""))
        ' This must come after ShowRaw, SaveRawThumbs, the RAW commands, the extension, the
        ' program and ThumbsFast are loaded, because UpdateRawSettings reads them all.
        UpdateRawSettings()

        clsGrafics.UseEmbeddedColorProfile = CBool(ClsGlobal.GetSetting("PhotoPrinter", "Settings", "UseEmbeddedColorProfile", CStr(True), ""))
        If _frmViewer IsNot Nothing Then
            _frmViewer.mnuUseEmbeddedColorProfile.Checked = clsGrafics.UseEmbeddedColorProfile
        End If

    End Sub

    ''' <summary>
    ''' Converts one RAW file to a JPEG in the same folder without overwriting anything. It returns
    ''' True when the converter ends within 60 seconds and throws otherwise; the exit code is not
    ''' examined.
    ''' </summary>
    Private Function ConvertImageRaw(ByVal F As String) As Boolean
        Dim sCom As String
        sCom = _RawConvertCommand

        ' The path is quoted so a path with spaces stays one argument.
        sCom = sCom.Replace("$RAWFiles", """" & F & """")
        Dim Count As Integer
        Dim sPath As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(F), System.IO.Path.GetFileNameWithoutExtension(F) & ".jpg")
        ' The free name is found by trial. If "photo.jpg" exists, "photo0.jpg" is tried, then
        ' "photo1.jpg", and so on, so the first numbered name is 0.
        Do While System.IO.File.Exists(sPath)

            sPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(F), System.IO.Path.GetFileNameWithoutExtension(F) & Count & ".jpg")
            Count += 1
        Loop
        sCom = sCom.Replace("$Thumb", """" & sPath & """")
        Dim pi As New ProcessStartInfo(_RawProgram, sCom)

        pi.CreateNoWindow = False
        pi.WindowStyle = ProcessWindowStyle.Normal
        Dim proc As Process
        Me.Cursor = Cursors.WaitCursor
        proc = Process.Start(pi)
        ' WaitForExit(60000) returns False if the process is still running after 60 seconds.
        If proc.WaitForExit(60000) Then

            Me.Cursor = Cursors.Default
            proc.Dispose()
            ConvertImageRaw = True
            ClsGlobal.DoEvents(0)
        Else
            Me.Cursor = Cursors.Default
            ' Kill runs only if the process is still alive, and Finally disposes the handle even
            ' if Kill throws, before the failure goes to the caller.
            Try
                If Not proc.HasExited Then proc.Kill()
            Finally
                proc.Dispose()
            End Try
            Throw New ApplicationException("Could Not Create Image for " & F)


        End If
    End Function

    ''' <summary>
    ''' The listview gets RAW settings only when all of these hold: RAW display is on, the converter
    ''' file exists, the command for the current ThumbsFast mode is not empty, and an extension is
    ''' set. For example, with ThumbsFast on, only _RawFastCommand must be non-empty. In every other
    ''' case its RAW fields are cleared, so the listview does no RAW work.
    ''' </summary>
    Private Sub UpdateRawSettings()

        If _ShowRaw AndAlso File.Exists(_RawProgram) Then
            If (Not Listview.ThumbsFast AndAlso Not String.IsNullOrEmpty(_RawCommand)) OrElse (Listview.ThumbsFast AndAlso Not String.IsNullOrEmpty(_RawFastCommand)) Then
                If Not String.IsNullOrEmpty(_RawExt) Then
                    Listview.RawFastCommand = _RawFastCommand
                    Listview.RawCommand = _RawCommand
                    Listview.RawProgram = _RawProgram
                    ' The listview's extension is lowercased; clsGrafics below gets it unchanged.
                    Listview.RawExtension = _RawExt.ToLower
                Else
                    Listview.RawFastCommand = ""
                    Listview.RawCommand = ""
                    Listview.RawExtension = ""
                    Listview.RawProgram = ""
                End If
            Else
                Listview.RawFastCommand = ""
                Listview.RawCommand = ""
                Listview.RawExtension = ""
                Listview.RawProgram = ""
            End If
        Else
            Listview.RawFastCommand = ""
            Listview.RawCommand = ""
            Listview.RawExtension = ""
            Listview.RawProgram = ""
        End If
        ' clsGrafics always receives the raw stored values, whatever the checks above decided for
        ' the listview.
        clsGrafics.RawCommand = _RawCommand
        clsGrafics.RawFastCommand = _RawFastCommand
        clsGrafics.RawExtension = _RawExt
        clsGrafics.RawProgram = _RawProgram
        clsGrafics.ShowRaw = _ShowRaw
        Listview.ShowRaw = _ShowRaw
        Listview.SaveRawThumbs = _SaveRawThumbs

    End Sub

End Class
