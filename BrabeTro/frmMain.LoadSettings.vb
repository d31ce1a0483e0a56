' Reads the form's saved options from the Visual Basic per-user settings store with GetSetting,
' supplying a default for each key, and pushes them onto the list view, the settings dialogs, the
' viewer form, the graphics helper and shared global state. LoadSettings reads every raw-related
' key before it calls UpdateRawSettings, which decides whether the list view receives the raw
' converter configuration or blank values. ConvertImageRaw later uses the stored program path and
' convert template to turn one file into a JPEG beside it, choosing a name that does not replace
' an existing file.
Option Explicit On
Option Infer Off

Imports LibBrabeTro


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IFrmLang

    'Settings
    Private _blnFitToPage As Boolean
    ''' <summary>
    ''' Starts out equal to the initial tree directory loaded in LoadSettings.
    ''' </summary>
    Private _curPath As String
    ''' <summary>
    ''' Argument templates for the external raw program, using the placeholders $Size, $Thumb and
    ''' $RAWFiles; ConvertImageRaw fills $RAWFiles and $Thumb in the convert template with quoted
    ''' paths.
    ''' </summary>
    Private _RawConvertCommand As String
    Private _RawCommand As String
    Private _RawFastCommand As String
    ''' <summary>
    ''' Defaults to ".arw" and is lowercased when passed to the list view.
    ''' </summary>
    Private _RawExt As String
    Private _RawProgram As String
    ''' <summary>
    ''' Together with an existing program file, this gates whether UpdateRawSettings gives the list
    ''' view the raw configuration.
    ''' </summary>
    Private _ShowRaw As Boolean
    Private _SaveRawThumbs As Boolean
    Private _LoadPicsOnScroll As Boolean
    Private _blnSimpleMapi As Boolean


#Region " Procedures "
    ''' <summary>
    ''' Each CBool, CInt, CLng, CSng or CDbl conversion throws if the stored text cannot be
    ''' converted, and only the splitter reads further down are wrapped in a Try.
    ''' </summary>
    Private Sub LoadSettings()

        clsGrafics.AutoCorrectThreshhold = CDbl(GetSetting("PhotoPrinter", "Settings", "AutoCorrectThreshhold", CStr(0.001)))
        Listview.blnDontDrawItemFTPWebDav = CBool(GetSetting("PhotoPrinter", "Settings", "blnDontDrawItemFTPWebDav", CStr(False)))
        ' The menu check shows the inverse of the stored "don't draw" flag.
        mnuShowPicturesFTPWebDav.Checked = Not Listview.blnDontDrawItemFTPWebDav
        Listview.ThumbsFast = CBool(GetSetting("PhotoPrinter", "Settings", "ThumbsFast", CStr(True)))
        Listview.FolderPreview = CBool(GetSetting("PhotoPrinter", "Settings", "FolderPreview", CStr(True)))
        clsTV.InitialDir = GetSetting("PhotoPrinter", "Settings", "InitialDir", Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop))
        _InitialPCatID = CLng(GetSetting("PhotoPrinter", "Settings", "InitialPCatID", CStr(0)))
        ClsGlobal.SendToPathThunderBird = GetSetting("PhotoPrinter", "Settings", "SendToPath", "")
        _InitialTVDataPath = GetSetting("PhotoPrinter", "Settings", "clsTVDataPath", "")
        _blnSimpleMapi = CBool(GetSetting("PhotoPrinter", "Settings", "blnSimpleMapi", CStr(False)))

        _curPath = clsTV.InitialDir
        ClsGlobal.gStatus = "frmMain.LoadSettings  InitialDir loaded: " & clsTV.InitialDir
        _picsPerPage = CInt(GetSetting("PhotoPrinter", "Settings", "PicsPerPage", CStr(4)))
        ' -1 marks print-by-size mode and is left alone; any other count is clamped into the range
        ' of nudPicsPerPage.
        If _picsPerPage <> -1 Then
            If _picsPerPage < frmSettings.nudPicsPerPage.Minimum Then
                _picsPerPage = CInt(frmSettings.nudPicsPerPage.Minimum)
            ElseIf _picsPerPage > frmSettings.nudPicsPerPage.Maximum Then
                _picsPerPage = CInt(frmSettings.nudPicsPerPage.Maximum)
            End If
        End If
        _PrintWidth = CSng(GetSetting("PhotoPrinter", "Settings", "PrintWidth", CStr(1)))
        _PrintHeight = CSng(GetSetting("PhotoPrinter", "Settings", "PrintHeight", CStr(1)))
        ' Sizes are written to the numeric controls only when both are positive; the default of 1
        ' by 1 passes.
        If _PrintHeight > 0 AndAlso _PrintWidth > 0 Then
            frmSettings.nudPicWidth.Value = CDec(_PrintWidth)
            frmSettings.nudPicHeight.Value = CDec(_PrintHeight)
        End If
        ClsGlobal.gStatus = "frmMain.LoadSettings  Set nudPicsPerPage: " & _picsPerPage

        ' Sets the mode radio buttons. In size mode _picsPerPage is -1, so the count control is
        ' filled from the separate key nudPicsPerPage instead, with a default of 1.
        If _picsPerPage <> -1 Then
            frmSettings.nudPicsPerPage.Value = CDec(_picsPerPage)
            frmSettings.optPrintNumber.Checked = True
            frmSettings.optPrintSize.Checked = False
        Else
            frmSettings.nudPicsPerPage.Value = CDec(GetSetting("PhotoPrinter", "Settings", "nudPicsPerPage", CStr(1)))
            frmSettings.optPrintNumber.Checked = False
            frmSettings.optPrintSize.Checked = True

        End If
        _blnFitToPage = CBool(GetSetting("PhotoPrinter", "Settings", "FitToPage", CStr(False)))
        frmSettings.chkFitToPage.Checked = _blnFitToPage
        Listview.ThumbSize = CInt(GetSetting("PhotoPrinter", "Settings", "ThumbSize", CStr(256)))
        frmImport.UcPictureListview.ThumbSize = Listview.ThumbSize
        ' Maximum is set before Value, because a NumericUpDown rejects a Value outside
        ' Minimum..Maximum; a stored ThumbSize above 256 still fails here.
        frmSettings2.nudThumbs.Maximum = 256
        frmSettings2.nudThumbs.Value = Listview.ThumbSize

        ' The default is the list view's current View, stored as its integer value.
        SetView(CType(CInt(GetSetting("PhotoPrinter", "Settings", "View", CStr(CInt(Listview.View)))), View))

        Dim strBounds As String
        ' The default is the working area in Rectangle.ToString form, which strBoundsToRect parses
        ' back.
        strBounds = GetSetting("PhotoPrinter", "Settings", "Bounds", My.Computer.Screen.WorkingArea.ToString)

        Dim myBounds As Rectangle
        myBounds = strBoundsToRect(strBounds)
        ' A rectangle not wholly inside the primary screen, for example one saved on a second
        ' monitor, is replaced by the full screen bounds.
        If My.Computer.Screen.Bounds.Contains(myBounds) = False Then
            myBounds = My.Computer.Screen.Bounds
        End If
        Me.Bounds = myBounds

        ' The viewer's bounds default to its current bounds and are applied exactly as parsed.
        strBounds = GetSetting("PhotoPrinter", "Settings", "frmViewer_Bounds", _frmViewer.Bounds.ToString)

        myBounds = strBoundsToRect(strBounds)

        _frmViewer.Bounds = myBounds

        ' Printing is enabled only when at least one printer is installed and the document's
        ' printer settings are valid; margins are restored only in that case.
        If System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count > 0 AndAlso _
            PrintDocument1.PrinterSettings.IsValid = True Then
            ClsGlobal.blnPrintingEnabled = True
            Dim myMargins As Printing.Margins
            myMargins = strMarginsToMargins(GetSetting("PhotoPrinter", "Settings", "PrintMargins", PageSetupDialog1.PageSettings.Margins.ToString))
            ' _blnMarginSet records that the saved margins differ from the dialog's defaults.
            If myMargins.Equals(PageSetupDialog1.PageSettings.Margins) = False Then
                _blnMarginSet = True
                PageSetupDialog1.PageSettings.Margins = myMargins
            End If
        Else
            ClsGlobal.blnPrintingEnabled = False
        End If
        SetStatusBarVisible(CBool(GetSetting("PhotoPrinter", "Settings", "StatusStripVisible", CStr(True))))
        SetFoldersVisible(CBool(GetSetting("PhotoPrinter", "Settings", "FoldersVisible", CStr(True))))
        SetToolbarVisible(CBool(GetSetting("PhotoPrinter", "Settings", "ToolbarVisible", CStr(True))))
        mnuShowSubfolders.Checked = CBool(GetSetting("PhotoPrinter", "Settings", "ShowSubFolders", CStr(True)))

        ' Splitter distances are restored only while the folders pane is shown. An unconvertible
        ' or out-of-range value is swallowed, and the current distance is kept.
        If FoldersToolStripMenuItem.Checked = True Then
            Try
                SplitContainer.SplitterDistance = CInt(GetSetting("PhotoPrinter", "Settings", "Split", CStr(SplitContainer.SplitterDistance)))
                SplitContainer1.SplitterDistance = CInt(GetSetting("PhotoPrinter", "Settings", "Split2", CStr(SplitContainer1.SplitterDistance)))
            Catch
            End Try
        End If


        Listview.MultiThread = CBool(GetSetting("PhotoPrinter", "Settings", _
                                                         "MultiThread", CStr(Listview.MultiThread)))

        ClsGlobal.blnMultiThread = Listview.MultiThread
        Listview.FileMulti = CBool(GetSetting("PhotoPrinter", "Settings", "FileMulti", CStr(Listview.FileMulti)))

        Listview.MaxThreads = CInt(GetSetting("PhotoPrinter", "Settings", _
                                                      "MaxThreads", CStr(Listview.MaxThreads)))
        ' The global thread count is the larger of MaxThreads and the processor count; for
        ' example, MaxThreads 2 on an 8-core machine gives 8.
        ClsGlobal.gmaxThreadCount = If(Listview.MaxThreads > Environment.ProcessorCount, Listview.MaxThreads, _
                                        Environment.ProcessorCount)

        Listview.LastSortColumn = CInt(GetSetting("PhotoPrinter", "Settings", _
                                               "LastSortColumn", CStr(0)))
        Listview.cmnuUpdateExif.Checked = CBool(GetSetting("PhotoPrinter", "Settings", "cmnuUpdateExif", CStr(False)))
        clsTVData.blnUpdateExif = CBool(GetSetting("PhotoPrinter", "Settings", "TVData.cmnuUpdateExif", CStr(False)))
        Dim LastSort() As String
        ' Holds one SortOrder integer per column, separated by commas. In the default, only the
        ' first column is 1 (Ascending).
        LastSort = GetSetting("PhotoPrinter", "Settings", _
                              "LastSort", "1,0,0,0,0,0").Split(New Char() {","c}, StringSplitOptions.None)
        ' Columns beyond the stored list get None. With 8 columns and the six default values,
        ' columns 6 and 7 become None.
        For i As Integer = 0 To Listview.Columns.Count - 1
            If i <= LastSort.GetUpperBound(0) Then
                Listview.LastSort(i) = CType(CInt(LastSort(i)), SortOrder)
            Else
                Listview.LastSort(i) = SortOrder.None
            End If
        Next
        ' The sort runs only after LastSort is filled for every column.
        Listview.Sort(Listview.LastSortColumn, True)

        _RawFastCommand = GetSetting("PhotoPrinter", "Settings", "RawFastCommand", _
                           "--embedded-image --wb=camera --base-curve=camera --curve=linear --exposure=auto --size=$Size --out-type=jpeg --output=$Thumb $RAWFiles")
        _RawCommand = GetSetting("PhotoPrinter", "Settings", "RawCommand", _
                           "--wb=camera --base-curve=camera --curve=linear --exposure=auto --size=$Size --out-type=jpeg --output=$Thumb $RAWFiles")
        ' Unlike the two thumbnail templates, the default convert template has no --size option.
        _RawConvertCommand = GetSetting("PhotoPrinter", "Settings", "RawConvertCommand", "--wb=camera --base-curve=camera --curve=linear --exposure=auto --out-type=jpeg --output=$Thumb $RAWFiles")
        _ShowRaw = CBool(GetSetting("PhotoPrinter", "Settings", "ShowRaw", CStr(False)))
        _SaveRawThumbs = CBool(GetSetting("PhotoPrinter", "Settings", "SaveRawThumbs", CStr(False)))
        _LoadPicsOnScroll = CBool(GetSetting("PhotoPrinter", "Settings", "LoadPicsOnScroll", CStr(False)))
        Listview.LoadPicsOnScroll = _LoadPicsOnScroll
        _RawExt = GetSetting("PhotoPrinter", "Settings", "RawExt", ".arw")
        _RawProgram = GetSetting("PhotoPrinter", "Settings", "RawProgram", "")
        _OpenWithAutoMenu = GetSetting("PhotoPrinter", "Settings", "OpenWithAutoMenuMain", "")
        _frmViewer.OpenWithautoMenu = GetSetting("PhotoPrinter", "Settings", "OpenWithAutoMenuViewer", "")
        _frmViewer.SlideShowTimerMS = CInt(GetSetting("PhotoPrinter", "Settings", "SlideShowTimerMS", "5000"))
        clsGrafics.jpgCompression = CInt(GetSetting("PhotoPrinter", "Settings", "jpgCompression", "95"))
        ClsGlobal.PromptToSaveChanges = CBool(GetSetting("PhotoPrinter", "Settings", "PromptToSaveChanges", CStr(True)))
        ' The viewer's picture compression follows jpgCompression, which defaults to 95.
        _frmViewer.UcpB.PicCompression = CLng(clsGrafics.jpgCompression)
        mnuVirtual.Checked = CBool(GetSetting("PhotoPrinter", "Settings", "VirtualMode", CStr(mnuVirtual.Checked)))

        ' Called after ThumbsFast and all raw fields have been read, because it depends on them.
        UpdateRawSettings()
        clsGrafics.UseEmbeddedColorProfile = CBool(GetSetting("PhotoPrinter", "Settings", "UseEmbeddedColorProfile", CStr(True)))
        If _frmViewer IsNot Nothing Then
            _frmViewer.mnuUseEmbeddedColorProfile.Checked = clsGrafics.UseEmbeddedColorProfile

        End If

    End Sub

    ''' <summary>
    ''' Returns True when the program exits within 60 seconds. On timeout it kills the process and
    ''' throws ApplicationException, so it never returns False.
    ''' </summary>
    Private Function ConvertImageRaw(ByVal F As String) As Boolean
        Dim s As String = _RawConvertCommand
        s = s.Replace("$RAWFiles", """" & F & """")
        Dim strJpgPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(F), System.IO.Path.GetFileNameWithoutExtension(F) & ".jpg")
        Dim i As Integer
        ' For photo.arw the output is photo.jpg. If that exists, the names tried are photo0.jpg,
        ' photo1.jpg and so on, since i starts at 0.
        Do While System.IO.File.Exists(strJpgPath)
            strJpgPath = IO.Path.Combine(IO.Path.GetDirectoryName(F), System.IO.Path.GetFileNameWithoutExtension(F) & i & ".jpg")
            i += 1
        Loop
        s = s.Replace("$Thumb", """" & strJpgPath & """")
        Dim p As Process

        ' The program path is the stored _RawProgram, and the filled template is its argument
        ' string.
        Dim psi As New ProcessStartInfo(_RawProgram, s)
        psi.CreateNoWindow = False
        psi.WindowStyle = ProcessWindowStyle.Normal
        Me.Cursor = Cursors.WaitCursor
        p = Process.Start(psi)
        Try
            ' 60000 ms is the timeout, after which the conversion is treated as failed.
            If p.WaitForExit(60000) Then
                Me.Cursor = Cursors.Default
                ConvertImageRaw = True
                DoEvents(0)
            Else
                Me.Cursor = Cursors.Default
                ' The process may have exited between the wait and the kill, so errors from Kill
                ' are ignored.
                Try
                    p.Kill()
                Catch
                End Try
                Throw New ApplicationException("Could Not Create Image for " & F)
            End If
        Finally
            ' The process is disposed whether the conversion succeeded or threw.
            p.Dispose()
        End Try

    End Function

    Private Sub UpdateRawSettings()
        'display the raw settings on all related screens
        Dim blnRawSet As Boolean = False
        If _ShowRaw = True AndAlso System.IO.File.Exists(_RawProgram) Then
            ' AndAlso binds tighter than OrElse, so the template that must be non-empty is the one
            ' for the current thumbnail mode: RawFastCommand when ThumbsFast is on, RawCommand
            ' otherwise.
            If Listview.ThumbsFast = False AndAlso Not String.IsNullOrEmpty(_RawCommand) OrElse (Listview.ThumbsFast AndAlso Not String.IsNullOrEmpty(_RawFastCommand)) Then
                If String.IsNullOrEmpty(_RawExt) = False Then
                    Listview.RawFastCommand = _RawFastCommand
                    Listview.RawCommand = _RawCommand
                    Listview.RawProgram = _RawProgram
                    Listview.RawExtension = _RawExt.ToLower
                    blnRawSet = True
                End If
            End If
        End If
        ' If any check failed, the list view's raw program, commands and extension are cleared.
        If Not blnRawSet Then
            Listview.RawFastCommand = ""
            Listview.RawCommand = ""
            Listview.RawExtension = ""
            Listview.RawProgram = ""
        End If

        ' clsGrafics receives the raw values unconditionally, whatever the checks above decided.
        clsGrafics.RawCommand = _RawCommand
        clsGrafics.RawFastCommand = _RawFastCommand
        clsGrafics.RawExtension = _RawExt
        clsGrafics.RawProgram = _RawProgram
        clsGrafics.ShowRaw = _ShowRaw
        Listview.ShowRaw = _ShowRaw
        Listview.SaveRawThumbs = _SaveRawThumbs
    End Sub
#End Region

End Class
